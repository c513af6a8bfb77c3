' Carries one recorded clip (its ID, file, camera, start and end times, progress and user) as
' auto-properties that the full constructor fills and the empty one leaves at their defaults.
Imports System.Runtime.Serialization

Public Class Clip

    <DataMember()>
    Public Property ClipID() As Long

    <DataMember()>
    Public Property FileName() As String

    <DataMember()>
    Public Property CameraID() As Integer

    <DataMember()>
    Public Property StartTime() As DateTime

    <DataMember()>
    Public Property EndTime() As DateTime
    <DataMember()>
    Public Property Progress() As Integer

    <DataMember()>
    Public Property UserName() As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Arguments map one to one onto the properties with no checks, so an end time before the start
    ''' time is stored as given.
    ''' </summary>
    Public Sub New(ByVal clipIdentifier As Long, ByVal file As String, ByVal cameraIdentifier As Integer, ByVal dtStart As DateTime, ByVal dtEnd As DateTime, ByVal percentProgress As Integer, ByVal user As String)
        ClipID = clipIdentifier
        FileName = file
        CameraID = cameraIdentifier
        StartTime = dtStart
        EndTime = dtEnd
        Progress = percentProgress
        UserName = user
    End Sub
End Class
