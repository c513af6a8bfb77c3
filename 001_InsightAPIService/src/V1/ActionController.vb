Imports System.Web.Http
Imports System.Net.Http

Namespace V1
<RoutePrefix("api/v1/actions")> _
Public Class ActionController
    Inherits ApiController

    Private Const TRIGGER_ON As Integer = 1
    Private Const TRIGGER_OFF As Integer = 0

    Public Sub New()
        MyBase.New()
    End Sub

    ' GET api/v1/actions
    <Route("")>
    <HttpGet>
    Public Function GetActions() As List(Of Task)
        Return CacheManager.Tasks.Values.ToList()
    End Function

    ' POST api/v1/actions/5?token=XXX
    <Route("{id:int}")>
    <HttpPost>
    Public Function PerformTask(ByVal id As Integer, <FromUri> ByVal token As String) As HttpResponseMessage
        Dim response As New HttpResponseMessage()
        If Not CacheManager.Tasks.ContainsKey(id) Then ' Invalid Task ID
            response.StatusCode = Net.HttpStatusCode.InternalServerError
            response.ReasonPhrase = String.Format("The specified Task ID ({0}) was not found.", id.ToString())
            Return response
        End If

        response.StatusCode = Net.HttpStatusCode.InternalServerError
        response.ReasonPhrase = String.Format("The specified Task ID ({0}) has no trigger event on a known server.", id.ToString())
        Dim task As Task = Nothing
        Dim server As Server = Nothing
        If CacheManager.Tasks.TryGetValue(id, task) Then
            If CacheManager.Servers.TryGetValue(task.ServerID, server) Then
                If task.TaskConditions.Count > 0 Then
                    For Each condition As TaskCondition In task.TaskConditions.Values.ToList()
                        If condition.Type = InsightAPIService.TaskConditionTypes.Trigger_Event Then 'Trigger Event
                            response = TriggerEvent(server.NetworkProfiles(0).IPAddress, server.NetworkProfiles(0).CommandPort, condition.IntParameter1, token)
                        End If
                    Next
                End If
            End If
        End If
        Return response
    End Function


    ''' <summary>
    ''' Sends a generic message to the media server.
    ''' </summary>
    ''' <param name="type">The type of event being sent to the server. Please refer to the EventType enum.</param>
    ''' <param name="serverID">The unique ID of the server being targeted by this command.</param>
    ''' <param name="ip">The IP address of the target server.</param>
    ''' <param name="port">The command port on the target server.</param>
    ''' <param name="int1">The event's first integer parameter.</param>
    ''' <param name="int2">The event's second integer parameter.</param>
    ''' <param name="int3">The event's third integer parameter.</param>
    ''' <param name="str1">The event's first string parameter.</param>
    ''' <param name="str2">The event's second string parameter.</param>
    ''' <param name="str3">The event's third string parameter.</param>
    ''' <param name="token">The valid user token granting access to this method call.</param>
    <Route("")>
    <HttpPost>
    Public Function SendGenericMessage(<FromUri> ByVal type As Integer, <FromUri> ByVal serverID As Integer, <FromUri> ByVal ip As String, <FromUri> ByVal port As String, <FromUri> ByVal int1 As Integer, <FromUri> ByVal int2 As Integer, <FromUri> ByVal int3 As Integer, <FromUri> ByVal str1 As String, <FromUri> ByVal str2 As String, <FromUri> ByVal str3 As String, <FromUri> ByVal token As String) As HttpResponseMessage
        Dim response As New HttpResponseMessage()
        Dim u As TokenAuth.UserToken = TokenAuth.UserToken.Decrypt(token)
        ExceptionHandler.ThrowExceptionOnInvalidToken(u)
        Dim user As User = SecurityHandler.FastAuthenticate(token)
        ExceptionHandler.ThrowExceptionOnInvalidCredentials(user)
        Try
            Dim e As New Elvivex.LIB.ServerEventItem() With {.ServerUniqueID = serverID, .GetEvent = CType(type, Elvivex.LIB.ServerEventItem.EventType), .iData1 = int1, .iData2 = int2, .iData3 = int3, .strData1 = str1, .strData2 = str2, .strData3 = str3}
            Dim data As Byte() = Elvivex.LIB.VI.SetRequestHeaderObj(CType(0, Elvivex.LIB.VITypes.ClientType), Elvivex.LIB.VITypes.CommandCodes.CMD_SERVER_EVENT_MESSAGE, u.UserName, u.Password, u.SessionID, e)
            Elvivex.LIB.VI.SendRemoteRequest(ip, data, CInt(port))
            response.StatusCode = Net.HttpStatusCode.OK
        Catch ex As Exception
            response.StatusCode = Net.HttpStatusCode.InternalServerError
            response.ReasonPhrase = ex.Message
        End Try
        Return response
    End Function

    ''' <summary>
    ''' Sends a message to the media server to trigger an event on the specified channel.
    ''' </summary>
    ''' <param name="ip">The IP address of the target server.</param>
    ''' <param name="port">The command port of the target server.</param>
    ''' <param name="channel">The channel on the media server that matches the event.</param>
    ''' <param name="token">The valid user token granting access to this method call.</param>
    <Route("trigger")>
    <HttpPost>
    Public Function TriggerEvent(<FromUri> ByVal ip As String, <FromUri> ByVal port As Integer, <FromUri> ByVal channel As Integer, <FromUri> ByVal token As String) As HttpResponseMessage
        Dim response As New HttpResponseMessage()
        Dim user As User = SecurityHandler.FastAuthenticate(token)
        Dim t As TokenAuth.UserToken = TokenAuth.UserToken.Decrypt(token)
        ExceptionHandler.ThrowExceptionOnInvalidToken(t)
        ExceptionHandler.ThrowExceptionOnInvalidCredentials(user)

        Try
            Dim cmd As New Elvivex.LIB.CommonCMDHeader()
            cmd.IntParameter1 = channel
            cmd.IntParameter2 = TRIGGER_ON
            Dim requestBytes As Byte() = Elvivex.LIB.VI.SetRequestHeaderObj(Elvivex.LIB.VITypes.ClientType.NodeClient, Elvivex.LIB.VITypes.CommandCodes.CMD_TRIGGER_EXTERNAL_EVENT, t.UserName, t.Password, t.SessionID, cmd)
            Elvivex.LIB.VI.SendRemoteRequest(ip, requestBytes, port)

            System.Threading.Thread.Sleep(200)

            cmd.IntParameter2 = TRIGGER_OFF
            requestBytes = Elvivex.LIB.VI.SetRequestHeaderObj(Elvivex.LIB.VITypes.ClientType.NodeClient, Elvivex.LIB.VITypes.CommandCodes.CMD_TRIGGER_EXTERNAL_EVENT, t.UserName, t.Password, t.SessionID, cmd)
            Elvivex.LIB.VI.SendRemoteRequest(ip, requestBytes, port)
            response.StatusCode = Net.HttpStatusCode.OK
        Catch ex As Exception
            response.StatusCode = Net.HttpStatusCode.InternalServerError
            response.ReasonPhrase = ex.Message
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Sets the Force Record Mode of the target camera. 
    ''' </summary>
    ''' <param name="ip">The IP address of the target media server.</param>
    ''' <param name="port">The command port of the target server.</param>
    ''' <param name="id">The channel of the camera being recorded.</param>
    ''' <param name="mode">The target recording mode.</param>
    ''' <param name="token">The valid user token granting access to this method call.</param>
    <Route("record")>
    <HttpPost>
    Public Function SetCameraRecordMode(<FromUri> ByVal ip As String, <FromUri> ByVal port As String, <FromUri> ByVal id As Integer, <FromUri> ByVal mode As Elvivex.LIB.VITypes.ForcedRecordMode, <FromUri> ByVal token As String) As HttpResponseMessage
        Dim response As New HttpResponseMessage()
        Dim user As User = SecurityHandler.FastAuthenticate(token)
        Dim t As TokenAuth.UserToken = TokenAuth.UserToken.Decrypt(token)
        ExceptionHandler.ThrowExceptionOnInvalidToken(t)
        ExceptionHandler.ThrowExceptionOnInvalidCredentials(user)
        Try
            Dim cmd As New Elvivex.LIB.CommonCMDHeader()
            cmd.IntParameter1 = id
            cmd.IntParameter2 = CInt(mode)
            Dim requestBytes As Byte() = Elvivex.LIB.VI.SetRequestHeaderObj(Elvivex.LIB.VITypes.ClientType.NodeClient, Elvivex.LIB.VITypes.CommandCodes.CMD_SET_CAMERA_RECORDING_MODE, t.UserName, t.Password, t.SessionID, cmd)
            Elvivex.LIB.VI.SendRemoteRequest(ip, requestBytes, CInt(port))
            response.StatusCode = Net.HttpStatusCode.OK
        Catch ex As Exception
            response.StatusCode = Net.HttpStatusCode.InternalServerError
            response.ReasonPhrase = ex.Message
        End Try

        Return response
    End Function

End Class
End Namespace
