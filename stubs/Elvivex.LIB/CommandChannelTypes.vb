' Stand-in for the external library's command-channel wire types (objects and byte layouts carried
' in recording-server replies and requests). Not the real library: written from the service's callers;
' the stand-in recording server (stubs/RecordingServer) builds its replies with these same types.

''' <summary>A recording server's health, as the server reports it.</summary>
<Serializable()>
Public Class HealthMonitorStatus
    Public AvialableCameras As Integer
    Public MaxCameras As Integer
    Public CPUUsage As Double
    Public MemoryUsage As Double
    ''' <summary>Total memory in bytes.</summary>
    Public TotalMemory As Long
    Public DiskSpace As String
    Public SerialNumber As String
    Public Version As String
    Public Cameras As New List(Of HealthCamera)

    Public Function GetTotalMemoryInMB() As Long
        Return TotalMemory \ (1024L * 1024L)
    End Function
End Class

''' <summary>One camera's health on a recording server.</summary>
<Serializable()>
Public Class HealthCamera
    Public ID As Integer
    Public CameraName As String
    Public FourCC As String
    Public Disabled As Boolean
    Public FrameRate As Double
    Public NetworkBandwidth As Double
    Public FrameWidth As Integer
    Public FrameHeight As Integer
    Public SecondFrameRate As Double
    Public SecondBandwidth As Double
    Public SecondFrameWidth As Integer
    Public SecondFrameHeight As Integer
    Public IsReceivingVideo As Boolean
    Public IsWritingVideo As Boolean
    Public LastRecievedTime As DateTime
    Public LastWrite As DateTime
End Class

''' <summary>A PTZ preset as a recording server lists it.</summary>
<Serializable()>
Public Class IPCPreset
    Public PresetID As Integer
    Public PresetName As String
End Class

''' <summary>A generic server event sent to a recording server.</summary>
<Serializable()>
Public Class ServerEventItem
    Public Enum EventType
        Generic = 0
    End Enum

    Public ServerUniqueID As Integer
    Public GetEvent As EventType
    Public iData1 As Integer
    Public iData2 As Integer
    Public iData3 As Integer
    Public strData1 As String
    Public strData2 As String
    Public strData3 As String
End Class

Partial Public Class VITypes
    Public Enum ForcedRecordMode
        Normal = 0
        AlwaysRecord = 1
        NeverRecord = 2
    End Enum
End Class

''' <summary>
''' A file's frame timestamp table. Layout: bytes 0-7 the Int64 tick count of frame 0's time, then one
''' Int32 millisecond offset from that time per frame, frame n (n >= 1) at byte 4*n+4 (frame 0 has no
''' slot of its own). A table for n frames is 4*n+4 bytes long.
''' </summary>
Public Class InxSequenceParser
    Private ReadOnly _Table As Byte()

    Public Sub New(table As Byte(), length As Integer)
        ReDim _Table(length - 1)
        Array.Copy(table, _Table, length)
    End Sub

    Public Function GetTimestampDate(frameIndex As Integer) As DateTime
        Dim start As New DateTime(BitConverter.ToInt64(_Table, 0))
        If frameIndex = 0 Then Return start
        Return start.AddMilliseconds(BitConverter.ToInt32(_Table, 4 * frameIndex + 4))
    End Function

    ''' <summary>Builds the table for frames at the given millisecond offsets from startTime.</summary>
    Public Shared Function Build(startTime As DateTime, offsetsMs As Integer()) As Byte()
        Dim table(4 * offsetsMs.Length + 3) As Byte
        BitConverter.GetBytes(startTime.Ticks).CopyTo(table, 0)
        For n As Integer = 1 To offsetsMs.Length - 1
            BitConverter.GetBytes(offsetsMs(n)).CopyTo(table, 4 * n + 4)
        Next
        Return table
    End Function
End Class

''' <summary>
''' Which minutes of a day hold recorded video: 192 bytes, minute m (0..1439, from midnight) is bit
''' (m Mod 8) of byte (m \ 8), least significant bit first.
''' </summary>
Public Class VideoPerMinute
    Public CameraID As Integer
    Public DayOfVideo As String
    Public ReadOnly Flags As Byte()

    Public Sub New(flags As Byte())
        Me.Flags = flags
    End Sub

    Public Function DoesVideoExistFast(minute As Integer) As Boolean
        Return (Flags(minute \ 8) And (1 << (minute Mod 8))) <> 0
    End Function

    Public Sub SetVideoExists(minute As Integer)
        Flags(minute \ 8) = CByte(Flags(minute \ 8) Or (1 << (minute Mod 8)))
    End Sub
End Class
