Imports Newtonsoft.Json.Linq
Imports TokenAuth

''' <summary>Clip jobs through the started service and the stand-in recording servers.</summary>
<Collection("Service")>
Public Class ClipTests

    Private ReadOnly _Client As HttpClient
    ''' <summary>2026-12-01 10:00:00, inside camera 1's sample recordings.</summary>
    Private Const Start As Long = 1796119200

    Public Sub New(fixture As ServiceFixture)
        _Client = fixture.Client
    End Sub

    Private Shared Function Token(name As String) As String
        ' Sample users' passwords are their name followed by 123; the encrypted token is escaped
        ' so it survives the query string.
        Return Uri.EscapeDataString(New UserToken(name, name & "123", 600).Encrypt())
    End Function

    Private Function RequestClip(route As String, camera As Integer, seconds As Integer, user As String) As Long
        ' The reply body is the new clip's id; EnsureSuccessStatusCode makes a refused request
        ' fail the test here.
        Dim reply = _Client.PostAsync($"{route}?id={camera}&unixStartTime={Start}&unixEndTime={Start + seconds}&token={Token(user)}", Nothing).Result
        Return CLng(reply.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result)
    End Function

    Private Function Status(id As Long) As Integer
        ' The status route answers the clip's progress: 0 to 100 while it works, and −1 on error.
        Return CInt(_Client.GetStringAsync($"clips/{id}/status").Result)
    End Function

    Private Function Listed(id As Long) As JObject
        Return JArray.Parse(_Client.GetStringAsync("clips").Result).OfType(Of JObject).SingleOrDefault(Function(c) CLng(c("ClipID")) = id)
    End Function

    Private Shared Function Probe(file As String) As String
        ' With compact output, no section prefix and no keys, ffprobe prints the stream as
        ' codec|width|height and then a line with the duration, e.g. h264|320|240.
        Dim psi As New ProcessStartInfo("ffprobe", $"-v error -show_entries stream=codec_name,width,height:format=duration -of compact=p=0:nk=1 ""{file}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            Return p.StandardOutput.ReadToEnd().Trim()
        End Using
    End Function

    <Theory>
    <InlineData("clips/mp4", ".mp4", "h264")>
    <InlineData("clips", ".avi", "mjpeg")>
    Public Sub ClipIsMadeListedDownloadedAndDeleted(route As String, extension As String, codec As String)
        Dim id = RequestClip(route, 1, 10, "admin")
        Dim seen As New List(Of Integer) From {Status(id)}
        ' Polls every 100 ms, up to 600 reads (about a minute), until progress reaches 100.
        Do While seen.Last() < 100 AndAlso seen.Count < 600
            Threading.Thread.Sleep(100)
            seen.Add(Status(id))
        Loop
        Assert.Equal(100, seen.Last())
        ' Progress must never go back or drop below zero; the failure message lists every value
        ' read.
        Assert.True(seen.Zip(seen.Skip(1), Function(a, b) a <= b).All(Function(x) x) AndAlso seen.Min() >= 0, String.Join(",", seen))

        Dim name = _Client.GetStringAsync($"clips/{id}/name").Result.Trim(""""c)
        Assert.EndsWith(extension, name)
        Dim clip = Listed(id)
        Assert.Equal((1, 100, "admin"), (CInt(clip("CameraID")), CInt(clip("Progress")), CStr(clip("UserName"))))
        ' A 10-second request is listed as 12 seconds, and the probed duration below must fall
        ' between 11 and 13.
        Assert.Equal(12.0, (CDate(clip("EndTime")) - CDate(clip("StartTime"))).TotalSeconds)

        Dim download = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(download, _Client.GetByteArrayAsync($"clips/{id}?token={Token("admin")}").Result)
        Dim probed = Probe(download).Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        IO.File.Delete(download)
        Assert.Equal($"{codec}|320|240", probed(0))
        Assert.InRange(CDbl(probed(1)), 11.0, 13.0)

        Dim file = CStr(clip("FileName"))
        Assert.True(IO.File.Exists(file))
        Assert.Equal(HttpStatusCode.OK, _Client.DeleteAsync($"clips/{id}?token={Token("admin")}").Result.StatusCode)
        Assert.False(IO.File.Exists(file))
        Assert.Null(Listed(id))
    End Sub

    <Fact>
    Public Sub DownloadBeforeTheClipIsDoneFails()
        ' An hour-long clip stays in progress long enough to try the download once progress
        ' reaches 2.
        Dim id = RequestClip("clips/mp4", 1, 3600, "admin")
        Do While Status(id) < 2
            Threading.Thread.Sleep(100)
        Loop
        Dim reply = _Client.GetAsync($"clips/{id}?token={Token("admin")}").Result
        Assert.Equal(HttpStatusCode.InternalServerError, reply.StatusCode)
        Assert.StartsWith("The request could not be processed.  The clip is still being created.", reply.ReasonPhrase)
        Assert.Equal(HttpStatusCode.OK, _Client.DeleteAsync($"clips/{id}?token={Token("admin")}").Result.StatusCode)
    End Sub

    <Fact>
    Public Sub AClipIsRefusedWhenTheTokensUserDoesNotAuthenticate()
        Dim t = Uri.EscapeDataString(New UserToken("operator", "wrong", 600).Encrypt())
        Assert.Equal(HttpStatusCode.Unauthorized, _Client.PostAsync($"clips/mp4?id=1&unixStartTime={Start}&unixEndTime={Start + 10}&token={t}", Nothing).Result.StatusCode)
    End Sub

    <Fact>
    Public Sub ClipWhoseFileCannotBeWrittenReportsAnError()
        ' A folder where the clip file goes makes the writer fail.
        Dim first = RequestClip("clips/mp4", 1, 5, "admin")
        Do While Status(first) < 100
            Threading.Thread.Sleep(100)
        Loop
        Dim file = CStr(Listed(first)("FileName"))
        _Client.DeleteAsync($"clips/{first}?token={Token("admin")}").Result.EnsureSuccessStatusCode()
        ' The next identical request is expected to get the same file name, so a folder at that
        ' path makes its writer fail.
        IO.Directory.CreateDirectory(file)
        Try
            Dim id = RequestClip("clips/mp4", 1, 5, "admin")
            ' Stops on either 100 or −1, so a clip that completes fails at once instead of timing
            ' out; the status is read again a second later.
            Threading.SpinWait.SpinUntil(Function() {100, -1}.Contains(Status(id)), 60000)
            Threading.Thread.Sleep(1000)
            Assert.Equal(-1, Status(id))
            _Client.DeleteAsync($"clips/{id}?token={Token("admin")}").Result.EnsureSuccessStatusCode()
        Finally
            ' The folder is removed even when an assertion fails, so later clips can write that
            ' file again.
            IO.Directory.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ClipForAnExecutableIsCompleteAtTheEnd()
        Dim startTime = DateTimeOffset.FromUnixTimeSeconds(Start).LocalDateTime
        Dim clip As New AVIClipCreator(1, "admin", "admin123", 1, "127.0.0.1", 41001, startTime, startTime.AddSeconds(5),
                                       IO.Path.Combine(IO.Path.GetTempPath(), $"exe{Guid.NewGuid():N}.avi"), True, False, False)
        clip.StartClipProcessing()
        Threading.SpinWait.SpinUntil(Function() clip.Progress = 100, 60000)
        clip.Close()
        ' The file is deleted before the state check, so a failed assertion leaves no file behind.
        IO.File.Delete(clip.FileName)
        Assert.Equal(TimeRangeClipBase.ClipState.Complete, clip.ClipStatus)
    End Sub

    <Fact>
    Public Sub ClipOfAnUnknownCameraOrWithoutClipGrantFailsAndTheServiceGoesOn()
        ' The clip thread reports a failed clip on the console; an exception that escaped it would end the service.
        Dim output As New IO.StringWriter(), saved = Console.Out
        ' Counts the failure messages that the clip threads write to the redirected console.
        Dim failures = Function() Text.RegularExpressions.Regex.Matches(output.ToString(), "HTTP request resulted in an exception").Count
        Console.SetOut(output)
        ' Both requests are accepted with an id, and each fails later on its clip thread: the
        ' operator lacks clip rights on camera 3, and camera 999 does not exist.
        Dim denied = RequestClip("clips", 3, 10, "operator")
        Dim unknown = RequestClip("clips/mp4", 999, 10, "admin")
        Threading.SpinWait.SpinUntil(Function() failures() = 2, 5000)
        ' Console output is restored before asserting; the console is process-wide, so anything
        ' written during the window is counted too.
        Console.SetOut(saved)
        Assert.Equal(2, failures())
        Assert.Null(Listed(denied))
        Assert.Null(Listed(unknown))
        ' A failed clip is not listed, yet its status reads 0.
        Assert.Equal(0, Status(denied))
        ' The test route still answering shows the service survived both failures.
        Assert.Equal(HttpStatusCode.OK, _Client.GetAsync("test").Result.StatusCode)
    End Sub

End Class
