Imports System.Net.Http
Imports System.Web.Http

Namespace V1
''' <summary>
''' Each HTTP verb on api/v1/test returns a fixed string naming that verb, so a client can check
''' that routing reaches this service with no other work done.
''' </summary>
<RoutePrefix("api/v1/test")> _
Public Class TestController
    Inherits ApiController

    Public Sub New()
        MyBase.New()
    End Sub

    ' GET api/v1/test
    <Route("")>
    <HttpGet>
    Public Function TestGet() As String
        Return "Http GET Success"
    End Function

    ' POST api/v1/test
    <Route("")>
    <HttpPost>
    Public Function TestPost() As String
        Return "Http POST Success"
    End Function

    ' DELETE api/v1/test
    <Route("")>
    <HttpDelete>
    Public Function TestDelete() As String
        Return "Http DELETE Success"
    End Function

    ' PUT api/v1/test
    <Route("")>
    <HttpPut>
    Public Function TestPut() As String
        Return "Http PUT Success"
    End Function

End Class
End Namespace
