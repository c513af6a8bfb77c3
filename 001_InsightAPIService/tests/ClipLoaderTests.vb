Imports System.IO
Imports System.Net.Sockets
Imports Elvivex.LIB

''' <summary>ClipLoader's reading of the recording server's clip replies, against a scripted server.</summary>
Public Class ClipLoaderTests

    ''' <summary>
    ''' Base time for every scripted file and clip range: file times are given in minutes from it,
    ''' and frame times in milliseconds.
    ''' </summary>
    Private Shared ReadOnly T0 As New DateTime(2024, 5, 6, 10, 0, 0)

    ''' <summary>Answers each command with the given function's reply; records the requests.</summary>
    Private Class ScriptedServer
        Public ReadOnly Requests As New List(Of CommandRequest)
        Public ReadOnly Port As Integer

        Public Sub New(answer As Func(Of CommandRequest, Byte()))
            ' Port 0 lets the system pick a free loopback port, which is read back below so each
            ' test gets its own server.
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Port = CType(listener.LocalEndpoint, IPEndPoint).Port
            ' Serves one request per connection, in turn; IsBackground keeps the endless loop from
            ' holding the test process open.
            Dim th As New Threading.Thread(
                Sub()
                    Do
                        Using client = listener.AcceptTcpClient(), s = client.GetStream()
                            Dim req = VI.ReadRequest(s)
                            ' The test thread reads Requests while this thread adds to it, so each
                            ' addition is locked.
                            SyncLock Requests
                                Requests.Add(req)
                            End SyncLock
                            VI.WriteFrame(s, answer(req))
                        End Using
                    Loop
                End Sub) With {.IsBackground = True}
            th.Start()
        End Sub
    End Class

    ''' <summary>
    ''' Serializes the named files, with start and end times in minutes from T0, as the file search
    ''' reply.
    ''' </summary>
    Private Shared Function FileList(ParamArray files As (Name As String, StartMin As Double, EndMin As Double)()) As Byte()
        Return VISerialization.SerializeObject(files.Select(Function(f) New SP_VideoFile With {.FileName = f.Name, .StartTime = T0.AddMinutes(f.StartMin), .EndTime = T0.AddMinutes(f.EndMin)}).ToList())
    End Function

    <Fact>
    Public Sub KeepsTheFilesOverlappingTheRangeInStartTimeOrder()
        ' The range is T0 to T0+10 min. "before" (−20..−1) and "after" (11..20) fall outside it,
        ' while a (−10..0) touches the start and is kept. So the stats request names a, b, c in
        ' start order, though they are listed c, a, b. Other commands get Nothing.
        Dim server As New ScriptedServer(Function(r) If(r.CommandCode = VITypes.CommandCodes.VS_GET_ALLCAMERA_SEARCHRESULT_FW,
            FileList(("c", 8, 20), ("after", 11, 20), ("a", -10, 0), ("before", -20, -1), ("b", 2, 5)), Nothing))
        Dim loader As New ClipLoader(7, "127.0.0.1", server.Port, "u", "p", 1, Nothing, 0, T0, T0.AddMinutes(10), 320, 240)
        ' The constructor alone sends this request; no LoadData call comes before the check.
        Dim stats = server.Requests.Single(Function(r) r.CommandCode = VITypes.CommandCodes.VS_GET_FILESTATS_RANGE1_FW)
        Assert.Equal("a;b;c", CType(stats.Data, CommonCMDHeader).StrParameter1)
    End Sub

    <Fact>
    Public Sub SingleLayoutGivesTheClipRateBeforeAnyFileIsLoaded()
        ' File f at 5 fps by the stats reply.
        Dim stats As New MemoryStream(), w As New BinaryWriter(stats)
        w.Write(0S) : w.Write(5000) : w.Write(320) : w.Write(240) : w.Write(CInt(MediaShare.FourCCValue.MJPG)) : w.Write(CByte(0))
        ' Every command except the file search gets the stats bytes, and no LoadData is called
        ' before the rate is read.
        Dim server As New ScriptedServer(Function(r) If(r.CommandCode = VITypes.CommandCodes.VS_GET_ALLCAMERA_SEARCHRESULT_FW, FileList(("f", 0, 1)), stats.ToArray()))
        Dim loader As New ClipLoader(7, "127.0.0.1", server.Port, "u", "p", 1, Nothing, 0, T0, T0.AddSeconds(1), 320, 240) With {.bIsSingleLayout = True}
        Assert.Equal(5.0, loader.RoundedMaxFrameRate)
    End Sub

    <Fact>
    Public Sub StreamingReplyGivesFrameTimesFromTheIndexTableAndKeyFlagsFromTheIndex()
        ' File f: 10 frames, 300 ms apart by its timestamp table (its header claims 5 fps).
        Dim answer = Function(r As CommandRequest) As Byte()
                         Dim ms As New MemoryStream(), w As New BinaryWriter(ms)
                         Select Case r.CommandCode
                             Case VITypes.CommandCodes.VS_GET_ALLCAMERA_SEARCHRESULT_FW
                                 Return FileList(("f", 0, 1))
                             Case VITypes.CommandCodes.VS_GET_FILESTATS_RANGE1_FW
                                 w.Write(0S) : w.Write(5000) : w.Write(320) : w.Write(240) : w.Write(CInt(MediaShare.FourCCValue.MJPG)) : w.Write(CByte(0))
                             Case VITypes.CommandCodes.VS_GET_FILESTATS_FW
                                 w.Write(320) : w.Write(240) : w.Write(5000) : w.Write(10) : w.Write(CInt(MediaShare.FileFormat.MJPG)) : w.Write(1) : w.Write(0S)
                                 ' Frame times fall at 0, 300, ..., 2700 ms from T0, so frame n
                                 ' sits at n × 300 ms rather than the 200 ms spacing the header's
                                 ' rate would give.
                                 w.Write(InxSequenceParser.Build(T0, Enumerable.Range(0, 10).Select(Function(n) n * 300).ToArray()))
                             Case VITypes.CommandCodes.VS_GET_FILESTREAMINGEX_FW
                                 ' Frames 2 (key), 3 (not key), 4 (key, past the clip end).
                                 w.Write(0) : w.Write(3S)
                                 For Each index In {2 + &H1000000, 3, 4 + &H3000000}
                                     ' Each record holds size 8 + 2 (the size and index fields
                                     ' plus a 2-byte payload), then the index, then a payload of
                                     ' the index's low byte and 9, so data(0) tells which frame
                                     ' came back.
                                     w.Write(8 + 2) : w.Write(index) : w.Write(CByte(index And &HFF)) : w.Write(CByte(9))
                                 Next
                                 ' Overwrites the placeholder with the whole reply's byte count.
                                 w.Seek(0, SeekOrigin.Begin) : w.Write(CInt(ms.Length))
                         End Select
                         Return ms.ToArray()
                     End Function
        Dim loader As New ClipLoader(7, "127.0.0.1", New ScriptedServer(answer).Port, "u", "p", 1, Nothing, 0, T0, T0.AddSeconds(1), 320, 240)
        loader.LoadData()

        Dim data As Byte() = Nothing, len, wd, ht As Integer, time As DateTime, key, audio As Boolean, fcc As MediaShare.FourCCValue
        Assert.True(loader.GetOneOrigFrame(data, len, wd, ht, time, key, fcc, audio))
        ' Frame 2 comes back at 2 × 300 = 600 ms, marked key, with its 2-byte payload.
        Assert.Equal((T0.AddMilliseconds(600), True, 2, CByte(2)), (time, key, len, data(0)))
        Assert.True(loader.GetOneOrigFrame(data, len, wd, ht, time, key, fcc, audio))
        Assert.Equal((T0.AddMilliseconds(900), False, CByte(3)), (time, key, data(0)))
        ' Frame 4, at 1200 ms, is past the T0+1 s end, so no third frame is given and the loader
        ' reports the clip's end.
        Assert.False(loader.GetOneOrigFrame(data, len, wd, ht, time, key, fcc, audio))
        Assert.True(loader.bReachEndOfClip)
    End Sub

End Class
