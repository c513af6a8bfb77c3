' Carries the camera, file, frame index, timestamp and frame rate of one video frame as a data
' contract, with read-write properties over plain fields. The timestamp can be read and written
' both as a DateTime and as Unix time through Utilities, and both views share one field.
Imports System.Runtime.Serialization
Imports System.Runtime.Caching

<DataContract()> _
Public Class FrameMetadata
    Private _CameraID As Integer
    Private _FileID As Integer
    Private _Index As Integer
    Private _Timestamp As DateTime
    Private _FrameRate As Integer
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Sets the timestamp through UnixTimestamp, so Utilities.GetDateFromUnixTime decides the
    ''' resulting DateTime; the other fields stay 0.
    ''' </summary>
    Public Sub New(timestamp As Long)
        UnixTimestamp = timestamp
    End Sub
    Public Sub New(cameraID As Integer, fileID As Integer, frameIndex As Integer, frameTimestamp As DateTime, rate As Integer)
        _CameraID = cameraID
        _FileID = fileID
        _Index = frameIndex
        _Timestamp = frameTimestamp
        _FrameRate = rate
    End Sub
    <DataMember()> _
     Public Property CameraID() As Integer
        Get
            Return _CameraID
        End Get
        Set(value As Integer)
            _CameraID = value
        End Set
    End Property
    <DataMember()> _
     Public Property FileID() As Integer
        Get
            Return _FileID
        End Get
        Set(value As Integer)
            _FileID = value
        End Set
    End Property
    <DataMember()> _
     Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            _Index = value
        End Set
    End Property
    <DataMember()> _
     Public Property Timestamp() As Date
        Get
            Return _Timestamp
        End Get
        Set(value As Date)
            _Timestamp = value
        End Set
    End Property
    <DataMember()> _
     Public Property FrameRate() As Integer
        Get
            Return _FrameRate
        End Get
        Set(value As Integer)
            _FrameRate = value
        End Set
    End Property

    ''' <summary>
    ''' Both Timestamp and this member write _Timestamp, so when a payload carries both, the one the
    ''' serializer applies last decides the value.
    ''' </summary>
    <DataMember()> _
     Public Property UnixTimestamp() As Long
        Get
            Return Utilities.GetUnixTime(_Timestamp)
        End Get
        Set(value As Long)
            _Timestamp = Utilities.GetDateFromUnixTime(value)
        End Set
    End Property
End Class
