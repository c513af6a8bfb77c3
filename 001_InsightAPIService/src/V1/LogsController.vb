Imports System.Web.Http

Namespace V1


    <RoutePrefix("api/v1/logs")>
    Public Class LogsController
        Inherits ApiController

        ''' <summary>
        ''' Returns the whole system log as DataAccess reads it.
        ''' </summary>
        <Route(""), HttpGet()>
        Public Function GetSystemLog() As List(Of SystemLog)
            Return DataAccess.GetSystemLog()
        End Function

        ''' <summary>
        ''' The server id is validated before the query. Omitted time bounds arrive as 0 and go to
        ''' DataAccess unchanged, exactly as in the servers log route.
        ''' </summary>
        <Route("{id:int}"), HttpGet()>
        Public Function GetServerLogByID(id As Integer, <FromUri()> Optional unixStartTime As Long = 0, <FromUri()> Optional unixEndTime As Long = 0) As List(Of SystemLog)
            ExceptionHandler.ThrowExceptionOnInvalidServerID(id)
            Return DataAccess.GetSystemLog(id, unixStartTime, unixEndTime)
        End Function
    End Class


End Namespace
