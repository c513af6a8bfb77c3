Imports Elvivex.LIB
Imports TokenAuth
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports System.Net

Namespace V1
<RoutePrefix("api/v1/alarms")>
Public Class AlarmsController
    Inherits ApiController

#Region "GET"

    ''' <summary>
    ''' Gets alarms from all cameras within a time range.
    ''' </summary>
    ''' <param name="unixStartTime">The unix start time.</param>
    ''' <param name="unixEndTime">The unix end time.</param>
    ''' <returns>A list of Alarm objects.</returns>
    <Route("")>
    <HttpGet()>
    Public Function GetAlarmsByTimeRange(<FromUri()> ByVal unixStartTime As Long,
                                         <FromUri()> ByVal unixEndTime As Long) As List(Of Alarm)

        Return DataAccess.GetAlarmsByTimeRange(0, unixStartTime, unixEndTime, 5000)
    End Function

#End Region

#Region "POST"

    ''' <summary>
    ''' Notifies the Server that an alarm has been triggered in a plugin.
    ''' </summary>
    ''' <param name="id">The GUID of the plugin raising the alarm.</param>
    ''' <param name="vars">
    ''' Form data that contains the following keys: "data" used for storing the
    ''' description of the alarm and "token" which can be used to authenticate the user.
    ''' </param>
    ''' <returns>Whether or not the request was completed.</returns>
    <Route("plugin/{id:guid}")>
    <HttpPost()>
    Public Function NotifyOfPluginAlarm(id As Guid, vars As FormDataCollection) As Boolean

        ' Inspect required content
        Dim token As String = vars.Get("token")
        Dim data As String = vars.Get("data")
        Dim unixStartTime As String = vars.Get("unixStartTime")
        Dim unixEndTime As String = vars.Get("unixEndTime")

        ' Validate required content
        If String.IsNullOrEmpty(token) Then
            Throw New ArgumentException("Key 'token' has not be specified in the message body")
        End If

        If String.IsNullOrEmpty(data) Then
            Throw New ArgumentException("Key 'data' has not been specified in the message body")
        End If

        ' Validate token and user
        Dim user As User = SecurityHandler.FastAuthenticate(token)
        Dim authToken As UserToken = UserToken.Decrypt(token)
        ExceptionHandler.ThrowExceptionOnInvalidToken(authToken)
        ExceptionHandler.ThrowExceptionOnInvalidCredentials(user)

        ' Send command to first server
        Dim header As New CommonCMDHeader()
        header.StrParameter1 = id.ToString()
        header.StrParameter2 = data

        Dim server As Server = Nothing

        If (CacheManager.Servers.Values IsNot Nothing) AndAlso (CacheManager.Servers.Values.Count > 0) Then
            server = CacheManager.Servers.Values(0)

            Dim requestByte As Byte() = VI.SetRequestHeaderObj(VITypes.ClientType.Viewer, VITypes.CommandCodes.CMD_TRANSMIT_PLUGIN_ALARM, authToken.UserName,
                 authToken.Password, authToken.SessionID, header)

            Dim serverResponse As Byte() = VI.GetRemoteRequest(server.NetworkProfiles(0).IPAddress, requestByte, server.NetworkProfiles(0).CommandPort)

            Return True
        End If

        Return False

    End Function


#End Region


End Class
End Namespace
