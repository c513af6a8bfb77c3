Imports System.Threading.Tasks
Imports System.Web.Http
Imports Elvivex.LIB

Namespace V1


    ''' <summary>
    ''' Server endpoints that read CacheManager.Servers; of these routes, only the status route
    ''' takes a token.
    ''' </summary>
    <RoutePrefix("api/v1/servers")>
    Public Class ServersController
        Inherits ApiController

        <Route(""), HttpGet()>
        Public Function GetServers() As List(Of Server)
            Return CacheManager.Servers.Values.ToList
        End Function

        <Route("{id:int}"), HttpGet()>
        Public Function GetServerByID(id As Integer) As Server
            ' Validated first, so Item is reached only for ids the check accepts.
            ExceptionHandler.ThrowExceptionOnInvalidServerID(id)
            Return CacheManager.Servers.Item(id)
        End Function

        ''' <summary>
        ''' Omitted time bounds arrive as 0 and are passed to DataAccess unchanged.
        ''' </summary>
        <Route("{id:int}/log"), HttpGet()>
        Public Function GetServerLogByID(id As Integer, <FromUri()> Optional unixStartTime As Long = 0, <FromUri()> Optional unixEndTime As Long = 0) As List(Of SystemLog)
            ExceptionHandler.ThrowExceptionOnInvalidServerID(id)
            Return DataAccess.GetSystemLog(id, unixStartTime, unixEndTime)
        End Function

        ''' <summary>
        ''' The server id and the credentials are checked on the request thread before anything is
        ''' queued. The health lookup then runs as a thread pool task, which frees the request
        ''' thread while it waits.
        ''' </summary>
        <Route("{id:int}/status"), HttpGet()>
        Public Async Function GetServerStatusAsync(id As Integer, <FromUri()> token As String) As Threading.Tasks.Task(Of ServerStatus)

            ExceptionHandler.ThrowExceptionOnInvalidServerID(id)
            Dim u As User = SecurityHandler.FastAuthenticate(token)
            ExceptionHandler.ThrowExceptionOnInvalidCredentials(u)
            Return Await Threading.Tasks.Task.Run(Function()
                                      ' The first lookup is made with the calling user and acts as
                                      ' a gate: a Nothing result makes the route return Nothing.
                                      ' Otherwise the status is built from a second lookup made
                                      ' without a user, so the health data is fetched twice.
                                      Dim hms As HealthMonitorStatus = CacheManager.ServerHealth.GetHealthServer(id, True, u)
                                      If hms Is Nothing Then
                                          Return Nothing
                                      Else
                                          Return New ServerStatus(CacheManager.ServerHealth.GetHealthServer(id, True, Nothing))
                                      End If
                                  End Function)
        End Function

    End Class


End Namespace
