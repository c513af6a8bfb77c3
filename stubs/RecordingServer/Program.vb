' A plain stand-in of a recording server, so the service's command-channel routes can run here.
' It is not a recording server: it records nothing and serves generated pictures.
'
' Usage:  mono RecordingServer.exe PORT [CAMERA_ID,CAMERA_ID,...]
'   Listens on 127.0.0.1:PORT, speaks the command-channel framing of the library stand-in
'   (stubs/Elvivex.LIB/CommandChannel.vb) and logs every command it receives, with its parameters,
'   to stdout. The camera ids are the cameras its health status lists.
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

    ''' <summary>One generated frame: a JPEG showing the camera id and the time.</summary>
    Private Function MakeFrame(cameraID As Integer, time As DateTime) As Byte()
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
