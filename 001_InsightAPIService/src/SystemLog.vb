' Carries one log entry as a data contract made of public fields, each serialized directly. The
' parameterless constructor leaves every field at its default. The full constructor copies each
' argument into its matching field, including the component, line and message that locate the
' entry.
Imports System.Runtime.Serialization
<DataContract()> _
Public Class SystemLog
    Public Sub New()
    End Sub

    Public Sub New(ByVal logID_ As Int64, ByVal serverID_ As Integer, cameraID_ As Integer, errorCount_ As Integer, logTime_ As DateTime, appID_ As Integer, logType_ As Integer, _
                   component_ As String, line_ As Integer, message_ As String)
        LogID = logID_
        ServerID = serverID_
        CameraID = cameraID_
        ErrorCount = errorCount_
        LogTime = logTime_
        ApplicationID = appID_
        LogType = logType_
        Component = component_
        Line = line_
        Message = message_
    End Sub
    <DataMember()> _
Public LogID As Int64

    <DataMember()> _
Public ServerID As Integer

    <DataMember()> _
Public CameraID As Integer

    <DataMember()> _
Public ErrorCount As Integer

    <DataMember()> _
Public LogTime As DateTime

    <DataMember()> _
Public ApplicationID As Integer

    <DataMember()> _
Public LogType As Integer

    <DataMember()> _
Public Component As String

    <DataMember()> _
Public Line As Integer

    <DataMember()> _
Public Message As String

End Class
