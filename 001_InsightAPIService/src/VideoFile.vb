' Describes one recorded video file, with its server, camera, frame count and time span, as a data
' contract. The object-typed constructor converts raw values into the typed fields, and callers
' assign the frame timestamps afterwards as an InxSequenceParser. Start and end times are also
' published as Unix times. GetFrameIndexByTimeStamp searches the parsed timestamps to map a moment
' to a frame number.
Imports System.Runtime.Serialization
Imports Elvivex.LIB

<DataContract()> _
Public Class VideoFile
    Public Sub New()
        ' FrameTimeStamps starts as Nothing in both constructors and must be assigned before
        ' anything reads frame timestamps.
        Me.FrameTimeStamps = Nothing
    End Sub

    ''' <summary>
    ''' Arguments arrive as Object and are converted with CType, so Nothing becomes 0 or the default
    ''' Date, while a value that cannot convert, such as DBNull, throws InvalidCastException.
    ''' FrameRate is not among them and stays 0 until set.
    ''' </summary>
    Public Sub New(fileID As Object, fileName As Object, serverID As Object, cameraID As Object, totalFrames As Object, startTime As Object, endTime As Object)
        Me.FrameTimeStamps = Nothing
        _FileID = CType(fileID, Integer)
        _FileName = CType(fileName, String)
        _ServerID = CType(serverID, Integer)
        _CameraID = CType(cameraID, Integer)
        _TotalFrames = CType(totalFrames, Integer)
        _StartTime = CType(startTime, Date)
        _EndTime = CType(endTime, Date)
    End Sub
    <DataMember()> _
    Public Property FileID() As Integer
        Get
            Return _FileID
        End Get
        Set(ByVal value As Integer)
            _FileID = value
        End Set
    End Property
    <DataMember()> _
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property
    <DataMember()> _
    Public Property CameraID() As Integer
        Get
            Return _CameraID
        End Get
        Set(ByVal value As Integer)
            _CameraID = value
        End Set
    End Property
    <DataMember()> _
Public Property ServerID() As Integer
        Get
            Return _ServerID
        End Get
        Set(ByVal value As Integer)
            _ServerID = value
        End Set
    End Property

    <DataMember()> _
    Public Property TotalFrames() As Integer
        Get
            Return _TotalFrames
        End Get
        Set(ByVal value As Integer)
            _TotalFrames = value
        End Set
    End Property
    <DataMember()> _
    Public Property FrameRate() As Integer
        Get
            Return _FrameRate
        End Get
        Set(ByVal value As Integer)
            _FrameRate = value
        End Set
    End Property
    <DataMember()> _
    Public Property StartTime() As Date
        Get
            Return _StartTime
        End Get
        Set(ByVal value As Date)
            _StartTime = value
        End Set
    End Property
    <DataMember()> _
    Public Property EndTime() As Date
        Get
            Return _EndTime
        End Get
        Set(ByVal value As Date)
            _EndTime = value
        End Set
    End Property


    ''' <summary>
    ''' This is private but still serialized because of DataMember; it carries StartTime as Unix
    ''' time through Utilities.GetUnixTime and discards any assigned value.
    ''' </summary>
    <DataMember()> _
    Private Property UnixStartTime() As Long
        Get
            Return Utilities.GetUnixTime(_StartTime)
        End Get
        Set(ByVal value As Long)

        End Set
    End Property

    <DataMember()> _
    Private Property UnixEndTime() As Long
        Get
            Return Utilities.GetUnixTime(_EndTime)
        End Get
        Set(ByVal value As Long)

        End Set
    End Property

    ''' <summary>
    ''' Lists the Unix time of every frame from 0 to TotalFrames - 1 by asking FrameTimeStamps for
    ''' each index. The parser must therefore be assigned first, unless TotalFrames is 0, which
    ''' yields an empty list. It has no DataMember, so it is not serialized.
    ''' </summary>
    Private Property TimeStamps() As ArrayList
        Get
            Dim unixTime As ArrayList = New ArrayList()

            Dim dt As DateTime

            For i = 0 To TotalFrames - 1
                dt = FrameTimeStamps.GetTimestampDate(i)
                unixTime.Add(Utilities.GetUnixTime(dt))

            Next

            Return unixTime
        End Get
        Set(value As ArrayList)
            ''nothing to do here since it is read only...
        End Set
    End Property

    ''' <summary>
    ''' These fields lack DataMember, so the data contract serializer leaves them out.
    ''' </summary>
    Friend LIBUser As User
    Friend SessionID As Long
    Public FrameWidth As Integer
    Public FrameHeight As Integer

    Public FrameTimeStamps As InxSequenceParser
    ''' <summary>
    ''' Binary search over frame timestamps, which must be ascending. Returns the index of the last
    ''' frame at or before targetTime; a target before the first frame gives 0. When TotalFrames is
    ''' 0 or 1 it returns 0 without reading timestamps.
    ''' </summary>
    Public Function GetFrameIndexByTimeStamp(targetTime As DateTime) As Integer
        Dim left As Integer = 0
        Dim right As Integer = Me.TotalFrames - 1
        Dim middle As Integer = 0

        While (right > left)
            ' The integer division rounds down, so middle stays below right and middle + 1 is a
            ' frame. With timestamps 10, 20, 30, 40 s and target 25, middle 1 (20..30) brackets
            ' the target and 1 is returned; target 30 moves left to 2, and middle 2 returns 2.
            middle = left + (right - left) \ 2

            Dim leftfTime As DateTime = FrameTimeStamps.GetTimestampDate(middle)
            Dim rightfTime As DateTime = FrameTimeStamps.GetTimestampDate(middle + 1)

            If (leftfTime <= targetTime) AndAlso (rightfTime > targetTime) Then
                Return middle
            End If

            ' If the middle frame is later than the target, the answer lies at or before middle,
            ' so the upper bound keeps middle. Otherwise the target is at or past frame middle +
            ' 1, so the search moves beyond middle.
            If (leftfTime > targetTime) Then
                right = middle
            Else
                left = middle + 1
            End If
        End While

        ' The loop ends when both bounds meet. A target after the last frame lands here: with 10,
        ' 20, 30, 40 s and target 50, left goes from 0 to 2 to 3, and 3 is returned.
        Return left
    End Function

    Private _ServerID As Integer
    Private _FileID As Integer
    Private _FileName As String
    Private _CameraID As Integer
    Private _TotalFrames As Integer
    Private _FrameRate As Integer
    Private _StartTime As Date
    Private _EndTime As Date


End Class
