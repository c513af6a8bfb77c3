' Stand-in for the external video library's clip writers (GenWriter for .avi, VIMP4Writer for
' .mp4). Both hand the frames to Debian's ffmpeg (on the PATH) through its standard input:
' compressed frames of the source FourCC are copied into the file as they are; frames given as
' a pointer are packed bottom-up BGR24 of the writer's size and are encoded (AVI: Motion JPEG,
' MP4: H.264). Frames are written at the writer's constant rate; a null sample repeats the last
' frame. Audio is not written by this stand-in.

''' <summary>The ffmpeg process behind a clip writer.</summary>
Public MustInherit Class FfmpegClipWriter
    Private ReadOnly m_Proc As Process
    Private ReadOnly m_In As Stream
    Private ReadOnly m_Errors As New System.Text.StringBuilder
    Private ReadOnly m_Raw As Boolean
    Private ReadOnly m_Width, m_Height As Integer
    Private m_Last As Byte()
    Private m_FrameIndex As Integer
    Private ReadOnly m_FileName As String
    Public ReadOnly Property VideoCodecFcc As Integer

    Protected Sub New(ByVal fileName As String, ByVal width As Integer, ByVal height As Integer, ByVal rate As Integer, ByVal scale As Integer,
                      ByVal srcFcc As Integer, ByVal encodeArgs As String, ByVal encodedFcc As Integer, ByVal container As String)
        m_FileName = fileName
        m_Width = width
        m_Height = height
        m_Raw = (srcFcc = 0)
        VideoCodecFcc = If(m_Raw, encodedFcc, srcFcc)
        Dim input As String
        If m_Raw Then
            input = String.Format("-f rawvideo -pix_fmt bgr24 -s {0}x{1} -framerate {2}/{3} -i pipe:0 -vf vflip {4}", width, height, rate, scale, encodeArgs)
        Else
            input = String.Format("-f {0} -framerate {1}/{2} -i pipe:0 -c:v copy -r {1}/{2}", If(srcFcc = MediaShare.FourCCValue.H264, "h264", "mjpeg"), rate, scale)
        End If
        Dim psi As New ProcessStartInfo("ffmpeg", String.Format("-y -nostdin -loglevel error {0} -f {1} ""{2}""", input, container, fileName)) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardError = True, .CreateNoWindow = True}
        m_Proc = Process.Start(psi)
        AddHandler m_Proc.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then SyncLock m_Errors : m_Errors.AppendLine(e.Data) : End SyncLock
        m_Proc.BeginErrorReadLine()
        m_In = m_Proc.StandardInput.BaseStream
    End Sub

    Public ReadOnly Property FileName As String
        Get
            Return m_FileName
        End Get
    End Property

    ''' <summary>Number of video samples written so far.</summary>
    Public ReadOnly Property FrameIndex As Integer
        Get
            Return m_FrameIndex
        End Get
    End Property

    Public ReadOnly Property TotalAudioSampleIndex As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property FileSize As Long
        Get
            Return If(File.Exists(m_FileName), New FileInfo(m_FileName).Length, 0L)
        End Get
    End Property

    ''' <summary>What ffmpeg reported on its error output.</summary>
    Public ReadOnly Property Errors As String
        Get
            SyncLock m_Errors
                Return m_Errors.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>Writes a compressed frame (Byte()) or a raw frame (IntPtr, bottom-up BGR24).</summary>
    Protected Function WriteSample(ByVal data As Object, ByVal dataLen As Integer) As Boolean
        Dim buf As Byte()
        If TypeOf data Is IntPtr Then
            Dim n As Integer = m_Width * m_Height * 3
            If Not m_Raw OrElse dataLen < n Then Return False
            buf = New Byte(n - 1) {}
            Runtime.InteropServices.Marshal.Copy(CType(data, IntPtr), buf, 0, n)
        Else
            If m_Raw Then Return False
            buf = New Byte(dataLen - 1) {}
            Array.Copy(CType(data, Byte()), buf, dataLen)
        End If
        m_Last = buf
        Return InsertNullSample()
    End Function

    ''' <summary>Repeats the last frame (a sample with no new picture).</summary>
    Protected Function InsertNullSample() As Boolean
        If m_Last Is Nothing Then Return False
        m_In.Write(m_Last, 0, m_Last.Length)
        m_FrameIndex += 1
        Return True
    End Function

    ''' <summary>Ends the file; bDiscard drops it instead. True when ffmpeg wrote the file.</summary>
    Public Function Close(ByVal dEndTime As Double, ByVal bDiscard As Boolean) As Boolean
        Try
            m_In.Close()
        Catch ex As IOException
        End Try
        m_Proc.WaitForExit()
        Dim ok As Boolean = (m_Proc.ExitCode = 0)
        m_Proc.Close()
        If bDiscard AndAlso File.Exists(m_FileName) Then File.Delete(m_FileName)
        Return ok AndAlso Not bDiscard
    End Function
End Class

''' <summary>Writes an .avi clip.</summary>
Public Class GenWriter
    Inherits FfmpegClipWriter

    Public PanoramaOrientation As IPCType.CameraOrientation
    Public PanoramaModelType As Integer
    Public CenterX As Integer
    Public CenterY As Integer
    Public Radius As Integer

    ''' <param name="quality">1 fair, 2 good, 3 best (Motion JPEG quantiser 12, 6, 2).</param>
    Public Sub New(ByVal fileName As String, ByVal width As Integer, ByVal height As Integer, ByVal rate As Integer, ByVal scale As Integer,
                   ByVal targetFcc As Integer, ByVal bpp As Integer, ByVal format As MediaShare.FileFormat, ByVal fileType As MediaShare.FileTypeFormat,
                   ByVal quality As Integer, ByVal bHasAudio As Boolean, ByVal samplesPerSec As Integer, ByVal audioTag As Integer,
                   ByVal panoramaType As IPCType.PanoramaCameraType, ByVal panoramaParams As Object, ByVal bEncrypt As Boolean)
        MyBase.New(fileName, width, height, rate, scale, targetFcc,
                   "-c:v mjpeg -pix_fmt yuvj420p -q:v " & {12, 12, 6, 2}(Math.Max(0, Math.Min(3, quality))), MediaShare.FourCCValue.MJPG, "avi")
    End Sub

    Public Function WriteOneFrame(ByVal data As Object, ByVal dataLen As Integer, ByVal fcc As Integer, ByVal captureTime As DateTime,
                                 ByVal bKeyFrame As Boolean, ByVal frameIndex As Integer, ByVal reserved As Integer) As Boolean
        Return WriteSample(data, dataLen)
    End Function

    Public Function InsertNullVideoSample(ByVal sampleTime As DateTime) As Boolean
        Return InsertNullSample()
    End Function

    Public Function WriteAudioSamplesToAviFile(ByVal data As Byte(), ByVal dataLen As Integer, ByVal numSamples As Integer, ByVal wfx As WAVEFORMATEX) As Boolean
        Throw New NotSupportedException("Audio is not written by this stand-in.")
    End Function
End Class

''' <summary>Writes an .mp4 clip.</summary>
Public Class VIMP4Writer
    Inherits FfmpegClipWriter

    Public Sub New(ByVal fileName As String, ByVal width As Integer, ByVal height As Integer, ByVal rate As Integer, ByVal scale As Integer,
                   ByVal targetFcc As Integer, ByVal bpp As Integer, ByVal format As MediaShare.FileFormat, ByVal fileType As MediaShare.FileTypeFormat,
                   ByVal quality As Integer, ByVal bHasAudio As Boolean, ByVal samplesPerSec As Integer, ByVal audioTag As MediaShare.AudioFormatTag,
                   ByVal panoramaType As IPCType.PanoramaCameraType, ByVal panoramaParams As Object, ByVal bEncrypt As Boolean)
        MyBase.New(fileName, width, height, rate, scale, targetFcc,
                   "-c:v libx264 -preset veryfast -pix_fmt yuv420p -movflags +faststart", MediaShare.FourCCValue.H264, "mp4")
    End Sub

    Public Function WriteOneFrame(ByVal data As IntPtr, ByVal dataLen As Integer, ByVal fcc As Integer, ByVal captureTime As DateTime,
                                  ByVal bKeyFrame As Boolean, ByVal frameIndex As Integer, ByVal reserved As Integer) As Boolean
        Return WriteSample(data, dataLen)
    End Function

    Public Function WriteOneFrameToMP4File(ByVal data As Object, ByVal dataLen As Integer, ByVal captureTime As DateTime, ByVal bKeyFrame As Boolean, ByVal fcc As Integer) As Boolean
        Return WriteSample(data, dataLen)
    End Function

    Public Function InsertNullVideoSample() As Boolean
        Return InsertNullSample()
    End Function

    Public Function WriteAudioSamplesToMP4File(ByVal data As Byte(), ByVal dataLen As Integer, ByVal numSamples As Integer, ByVal wfx As WAVEFORMATEX) As Boolean
        Throw New NotSupportedException("Audio is not written by this stand-in.")
    End Function
End Class
