' A plain stand-in of a recording server, so the service's command-channel routes can run here.
' It is not a recording server: it records nothing and serves generated pictures.
'
' Usage:  mono RecordingServer.exe PORT [CAMERA_ID,CAMERA_ID,...]
'   Listens on 127.0.0.1:PORT, speaks the command-channel framing of the library stand-in
'   (stubs/Elvivex.LIB/CommandChannel.vb) and logs every command it receives, with its parameters,
'   to stdout. The camera ids are the cameras its health status lists.
'   Answers: CMD_GET_HEALTH_MONITOR_STATUS, CMD_TYPE_PTZ_COMMAND "GetPresets", CMD_GET_DAILY_RECORDED_FLAGS,
'   CMD_VIDEOFILEREQUEST_302SERVER, VS_GET_ALLCAMERA_SEARCHRESULT_FW, VS_GET_FILESTATS_RANGE1_FW,
'   VS_GET_FILESTATS_FW, VS_GET_FILESTREAMINGEX_FW; every other command (PTZ moves and presets,
'   trigger event, record mode, server event, plug-in alarm...) is logged and answered with no reply.
'
' What it pretends to have recorded: every camera has recorded continuously up to now, at 5 frames a
' second, 320x240 MJPG, in one file per clock hour (the current hour's file ends now). A file's name
' carries its camera, start and length: CAMERA_yyyyMMdd_HHmmss_SECONDS.mjpg (a leading folder is
' allowed), so a file named that way in the service's database is known here. Each frame is a JPEG
' showing the camera id and the frame's time.

Imports System.Drawing.Imaging
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program
    Const Fps As Integer = 5
    Const FrameWidth As Integer = 320
    Const FrameHeight As Integer = 240
    Const SegmentSeconds As Integer = 3600
    Const MaxCameras As Integer = 64
    Const StreamBatchFrames As Integer = 25
    ''' <summary>Added to a streamed frame's index to flag it as a key frame.</summary>
    Const KeyFrameMark As Integer = &H1000000

    Private _Port As Integer
    Private _CameraIDs As New List(Of Integer)
    Private ReadOnly _LogLock As New Object()

    Sub Main(args As String())
        If args.Length < 1 OrElse Not Integer.TryParse(args(0), _Port) Then
            Console.Error.WriteLine("usage: RecordingServer PORT [CAMERA_ID,CAMERA_ID,...]")
            Environment.Exit(2)
        End If
        If args.Length > 1 Then _CameraIDs = args(1).Split(","c).Select(Function(s) Integer.Parse(s)).ToList()
        Dim listener As New TcpListener(IPAddress.Loopback, _Port)
        listener.Start()
        Log($"listening on 127.0.0.1:{_Port}, cameras {String.Join(",", _CameraIDs)}")
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim req As CommandRequest = VI.ReadRequest(stream)
                If req Is Nothing Then Return
                Log(Describe(req))
                VI.WriteFrame(stream, Answer(req))
            End Using
        Catch ex As Exception
            Log("error: " & ex.Message)
        End Try
    End Sub

    Private Sub Log(message As String)
        SyncLock _LogLock
            Console.WriteLine($"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} {message}")
        End SyncLock
    End Sub

    Private Function Describe(req As CommandRequest) As String
        Dim text As String = $"{req.CommandCode} client={req.ClientType} user={req.UserName} session={req.SessionID}"
        Dim h As CommonCMDHeader = TryCast(req.Data, CommonCMDHeader)
        Dim e As ServerEventItem = TryCast(req.Data, ServerEventItem)
        If h IsNot Nothing Then
            text &= $" Int1={h.IntParameter1} Int2={h.IntParameter2} Int3={h.IntParameter3} Str1={h.StrParameter1} Str2={h.StrParameter2} Str3={h.StrParameter3}"
        ElseIf e IsNot Nothing Then
            text &= $" Server={e.ServerUniqueID} Event={CInt(e.GetEvent)} iData1={e.iData1} iData2={e.iData2} iData3={e.iData3} strData1={e.strData1} strData2={e.strData2} strData3={e.strData3}"
        End If
        Return text
    End Function

    ''' <summary>The reply to a request; Nothing for the commands that have none.</summary>
    Private Function Answer(req As CommandRequest) As Byte()
        Dim h As CommonCMDHeader = TryCast(req.Data, CommonCMDHeader)
        Select Case req.CommandCode
            Case VITypes.CommandCodes.CMD_GET_HEALTH_MONITOR_STATUS
                Return VISerialization.SerializeObject(GetHealthStatus())
            Case VITypes.CommandCodes.CMD_TYPE_PTZ_COMMAND
                If h.StrParameter1 = "GetPresets" Then Return VISerialization.SerializeObject(GetPresets(h.IntParameter1))
            Case VITypes.CommandCodes.CMD_GET_DAILY_RECORDED_FLAGS
                Return GetDailyRecordedFlags(DateTime.Parse(h.StrParameter1))
            Case VITypes.CommandCodes.CMD_VIDEOFILEREQUEST_302SERVER
                Return GetVideoFileInfo(RecordedFile.Parse(h.StrParameter1))
            Case VITypes.CommandCodes.VS_GET_ALLCAMERA_SEARCHRESULT_FW
                Return VISerialization.SerializeObject(GetFileList(h.IntParameter1, New DateTime(CLng(h.StrParameter1)), New DateTime(CLng(h.StrParameter2))))
            Case VITypes.CommandCodes.VS_GET_FILESTATS_RANGE1_FW
                Return GetFileStatsRange(h.StrParameter1.Split(";"c))
            Case VITypes.CommandCodes.VS_GET_FILESTATS_FW
                Return GetFileStats(RecordedFile.Parse(h.StrParameter1))
            Case VITypes.CommandCodes.VS_GET_FILESTREAMINGEX_FW
                Return GetFrames(RecordedFile.Parse(h.StrParameter1), h.IntParameter1, h.IntParameter2)
        End Select
        Return Nothing
    End Function

    Private Function GetHealthStatus() As HealthMonitorStatus
        Dim proc As Process = Process.GetCurrentProcess()
        Dim status As New HealthMonitorStatus() With {
            .MaxCameras = MaxCameras,
            .AvialableCameras = MaxCameras - _CameraIDs.Count,
            .TotalMemory = CLng(New Devices.ComputerInfo().TotalPhysicalMemory),
            .CPUUsage = proc.TotalProcessorTime.TotalMilliseconds * 100 / (DateTime.Now - proc.StartTime).TotalMilliseconds / Environment.ProcessorCount,
            .DiskSpace = $"{New DriveInfo(Path.GetPathRoot(AppDomain.CurrentDomain.BaseDirectory)).AvailableFreeSpace \ 1073741824L} GB free",
            .SerialNumber = $"STANDIN-{_Port}",
            .Version = GetType(Program).Assembly.GetName().Version.ToString()}
        status.MemoryUsage = proc.WorkingSet64 * 100.0 / status.TotalMemory
        Dim now As DateTime = DateTime.Now
        For Each id As Integer In _CameraIDs
            status.Cameras.Add(New HealthCamera() With {
                .ID = id, .CameraName = $"Camera {id}", .FourCC = "MJPG", .FrameRate = Fps,
                .FrameWidth = FrameWidth, .FrameHeight = FrameHeight,
                .NetworkBandwidth = MakeFrame(id, now).Length * 8.0 * Fps / 1000,
                .IsReceivingVideo = True, .IsWritingVideo = True, .LastRecievedTime = now, .LastWrite = now})
        Next
        Return status
    End Function

    Private Function GetPresets(cameraID As Integer) As ArrayList
        Dim presets As New ArrayList()
        For i As Integer = 1 To 3
            presets.Add(New IPCPreset() With {.PresetID = i, .PresetName = $"Camera {cameraID} preset {i}"})
        Next
        Return presets
    End Function

    ''' <summary>The 192-byte minute flags of a day (VideoPerMinute's layout): every minute before now.</summary>
    Private Function GetDailyRecordedFlags(day As DateTime) As Byte()
        Dim flags As New VideoPerMinute(New Byte(191) {})
        For m As Integer = 0 To 1439
            If day.Date.AddMinutes(m) < DateTime.Now Then flags.SetVideoExists(m)
        Next
        Return flags.Flags
    End Function

    ''' <summary>Width, height, fps, total frames (Int32 each), 8 unused bytes, then the frame timestamp table.</summary>
    Private Function GetVideoFileInfo(file As RecordedFile) As Byte()
        If file Is Nothing Then Return Nothing
        Using ms As New MemoryStream(), w As New BinaryWriter(ms)
            w.Write(FrameWidth)
            w.Write(FrameHeight)
            w.Write(Fps)
            w.Write(file.TotalFrames)
            w.Write(0L)
            w.Write(file.IndexTable())
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>The camera's files (one per clock hour, up to now) that overlap fromTime..toTime.</summary>
    Private Function GetFileList(cameraID As Integer, fromTime As DateTime, toTime As DateTime) As List(Of SP_VideoFile)
        Dim list As New List(Of SP_VideoFile)
        Dim now As DateTime = DateTime.Now
        Dim t As New DateTime(fromTime.Year, fromTime.Month, fromTime.Day, fromTime.Hour, 0, 0)
        While t <= toTime AndAlso t < now
            Dim file As New RecordedFile(cameraID, t, CInt(Math.Min(SegmentSeconds, Math.Floor((now - t).TotalSeconds))))
            If file.Seconds > 0 Then list.Add(New SP_VideoFile() With {.FileName = file.Name, .StartTime = t, .EndTime = file.FrameTime(file.TotalFrames - 1)})
            t = t.AddSeconds(SegmentSeconds)
        End While
        Return list
    End Function

    ''' <summary>
    ''' Per named file (by its position in the list): Int16 position, Int32 fps x 1000, width, height,
    ''' FourCC, a 0 byte (no audio). Names not of this server's form are left out.
    ''' </summary>
    Private Function GetFileStatsRange(names As String()) As Byte()
        Using ms As New MemoryStream(), w As New BinaryWriter(ms)
            For i As Integer = 0 To names.Length - 1
                If RecordedFile.Parse(names(i)) Is Nothing Then Continue For
                w.Write(CShort(i))
                w.Write(Fps * 1000)
                w.Write(FrameWidth)
                w.Write(FrameHeight)
                w.Write(CInt(MediaShare.FourCCValue.MJPG))
                w.Write(CByte(0))
            Next
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Width, height, fps x 1000, total frames, file format, GOP size (Int32 each), Int16 0 (no audio),
    ''' then the frame timestamp table.
    ''' </summary>
    Private Function GetFileStats(file As RecordedFile) As Byte()
        If file Is Nothing Then Return Nothing
        Using ms As New MemoryStream(), w As New BinaryWriter(ms)
            w.Write(FrameWidth)
            w.Write(FrameHeight)
            w.Write(Fps * 1000)
            w.Write(file.TotalFrames)
            w.Write(CInt(MediaShare.FileFormat.MJPG))
            w.Write(1)
            w.Write(CShort(0))
            w.Write(file.IndexTable())
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' A batch of up to StreamBatchFrames frames from firstFrame on (not past lastFrame): Int32 reply
    ''' length, Int16 frame count, then per frame Int32 record length (8 + JPEG length), Int32 frame
    ''' index + KeyFrameMark (every MJPG frame is a key frame), the JPEG.
    ''' </summary>
    Private Function GetFrames(file As RecordedFile, firstFrame As Integer, lastFrame As Integer) As Byte()
        If file Is Nothing Then Return Nothing
        lastFrame = Math.Min(Math.Min(lastFrame, file.TotalFrames - 1), firstFrame + StreamBatchFrames - 1)
        Using ms As New MemoryStream(), w As New BinaryWriter(ms)
            w.Write(0)
            w.Write(CShort(Math.Max(0, lastFrame - firstFrame + 1)))
            For i As Integer = firstFrame To lastFrame
                Dim jpeg As Byte() = MakeFrame(file.CameraID, file.FrameTime(i))
                w.Write(8 + jpeg.Length)
                w.Write(i + KeyFrameMark)
                w.Write(jpeg)
            Next
            w.Seek(0, SeekOrigin.Begin)
            w.Write(CInt(ms.Length))
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>GDI+ text drawing under Mono (libgdiplus) is not safe on two threads at once.</summary>
    Private ReadOnly _DrawLock As New Object()

    ''' <summary>One generated frame: a JPEG showing the camera id and the time.</summary>
    Private Function MakeFrame(cameraID As Integer, time As DateTime) As Byte()
        SyncLock _DrawLock
        Using bmp As New Bitmap(FrameWidth, FrameHeight), g As Graphics = Graphics.FromImage(bmp), ms As New MemoryStream(),
              font As New Font(FontFamily.GenericSansSerif, 16, FontStyle.Bold)
            g.Clear(Color.FromArgb(40 + (cameraID * 67) Mod 160, 40 + (cameraID * 131) Mod 160, 40 + (cameraID * 197) Mod 160))
            g.DrawString($"Camera {cameraID}", font, Brushes.White, 10, 10)
            g.DrawString(time.ToString("yyyy-MM-dd"), font, Brushes.White, 10, 100)
            g.DrawString(time.ToString("HH:mm:ss.fff"), font, Brushes.White, 10, 130)
            g.FillRectangle(Brushes.White, CInt((time.Second * 1000 + time.Millisecond) / 60000.0 * (FrameWidth - 20)), FrameHeight - 30, 20, 20)
            bmp.Save(ms, ImageFormat.Jpeg)
            Return ms.ToArray()
        End Using
        End SyncLock
    End Function

    ''' <summary>One recorded file: a camera's frames at Fps from StartTime for Seconds.</summary>
    Private Class RecordedFile
        Private Shared ReadOnly NamePattern As New Regex("(\d+)_(\d{8}_\d{6})_(\d+)\.mjpg$")
        Public CameraID As Integer
        Public StartTime As DateTime
        Public Seconds As Integer

        Public Sub New(cameraID As Integer, startTime As DateTime, seconds As Integer)
            Me.CameraID = cameraID
            Me.StartTime = startTime
            Me.Seconds = seconds
        End Sub

        ''' <summary>The file a name stands for; Nothing for a name not of this server's form.</summary>
        Public Shared Function Parse(name As String) As RecordedFile
            Dim m As Match = NamePattern.Match(If(name, ""))
            If Not m.Success OrElse CInt(m.Groups(3).Value) = 0 Then Return Nothing
            Return New RecordedFile(CInt(m.Groups(1).Value), DateTime.ParseExact(m.Groups(2).Value, "yyyyMMdd_HHmmss", Nothing), CInt(m.Groups(3).Value))
        End Function

        Public ReadOnly Property Name As String
            Get
                Return $"{CameraID}_{StartTime:yyyyMMdd_HHmmss}_{Seconds}.mjpg"
            End Get
        End Property

        Public ReadOnly Property TotalFrames As Integer
            Get
                Return Seconds * Fps
            End Get
        End Property

        Public Function FrameOffsetMs(frameIndex As Integer) As Integer
            Return frameIndex * 1000 \ Fps
        End Function

        Public Function FrameTime(frameIndex As Integer) As DateTime
            Return StartTime.AddMilliseconds(FrameOffsetMs(frameIndex))
        End Function

        Public Function IndexTable() As Byte()
            Return InxSequenceParser.Build(StartTime, Enumerable.Range(0, TotalFrames).Select(AddressOf FrameOffsetMs).ToArray())
        End Function
    End Class
End Module
