' Stand-in for the external video library: the recorded-file, wave-format, audio-sample and
' tamper types the clip pipeline (ClipLoader, MP4ClipCreator) uses. SP_VideoFile travels over
' the command channel (a List(Of SP_VideoFile) answers the clip file-list command).

''' <summary>A wave format block (the fields of the Windows WAVEFORMATEX header).</summary>
<Serializable>
Public Structure WAVEFORMATEX
    Public wFormatTag As Short
    Public nChannels As Short
    Public nSamplesPerSec As Integer
    Public nAvgBytesPerSec As Integer
    Public nBlockAlign As Short
    Public wBitsPerSample As Short
    Public cbSize As Short
End Structure

''' <summary>One recorded file of a camera as the recording server lists it.</summary>
<Serializable>
Public Class SP_VideoFile
    Public FileName As String
    Public StartTime As DateTime
    Public EndTime As DateTime
End Class

''' <summary>A listed file plus the stats the clip loader reads for it.</summary>
<Serializable>
Public Class SP_VideoFileEx
    Inherits SP_VideoFile
    Public Width As Integer
    Public Height As Integer
    ''' <summary>Frames per second.</summary>
    Public FrameRate As Double
    ''' <summary>Milliseconds between frames.</summary>
    Public FrameInterval As Double
    Public TotalFrames As Integer
    ''' <summary>The video FourCC (a MediaShare.FourCCValue).</summary>
    Public VideoFcc As Integer
    Public GopSize As Integer
    Public bIsRecording As Boolean
    Public bHasAudio As Boolean
    Public WaveFormat As WAVEFORMATEX
    Public TotalAudioSamples As Integer
    Public TotalDurationInMs As Integer
    Public NumDelayedFrames As Integer

    Public Sub DeepCopyFromBase(ByVal src As SP_VideoFile)
        FileName = src.FileName
        StartTime = src.StartTime
        EndTime = src.EndTime
    End Sub
End Class

''' <summary>One block of audio data with its time and format.</summary>
Public Class AudioSample
    Public StartTime As DateTime
    Public AudioData As Byte()
    Public AudioDataLen As Integer
    Public WFormat As WAVEFORMATEX
    Public SampleIndex As Integer

    Public Sub SetAudioDataDeepCopy(ByVal sTime As DateTime, ByVal data As Byte(), ByVal dataLen As Integer, ByVal wfx As WAVEFORMATEX, ByVal index As Integer)
        StartTime = sTime
        AudioDataLen = Math.Max(0, dataLen)
        AudioData = New Byte(AudioDataLen - 1) {}
        If AudioDataLen > 0 Then Array.Copy(data, AudioData, AudioDataLen)
        WFormat = wfx
        SampleIndex = index
    End Sub
End Class

''' <summary>
''' Recorded frames may be stored scrambled: such a frame starts with the 4 bytes "VTMP" and the
''' rest is the frame XOR 0x5A. DataDeTamper restores the plain frame in place.
''' </summary>
Public Class VideoDataTamper
    Private Shared ReadOnly Magic As Byte() = System.Text.Encoding.ASCII.GetBytes("VTMP")

    Public Function IsVideoTampering(ByVal data As Byte(), ByVal dataLen As Integer) As Boolean
        If data Is Nothing OrElse dataLen < 4 Then Return False
        For i As Integer = 0 To 3
            If data(i) <> Magic(i) Then Return False
        Next
        Return True
    End Function

    Public Sub DataDeTamper(ByVal data As Byte(), ByRef dataLen As Integer)
        For i As Integer = 4 To dataLen - 1
            data(i - 4) = data(i) Xor CByte(&H5A)
        Next
        dataLen -= 4
    End Sub
End Class
