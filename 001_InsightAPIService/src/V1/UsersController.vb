Imports System.Net.Http
Imports System.Web.Http

Namespace V1
''' <summary>
''' Read-only user endpoints whose results come straight from CacheManager.
''' </summary>
<RoutePrefix("api/v1/security/users")> _
Public Class UsersController
    Inherits ApiController

    ''' <summary>
    ''' Only calls the ApiController constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ' GET /api/v1/security/users
    <Route("")>
    <HttpGet>
    Public Function GetUsers() As List(Of User)
        Return CacheManager.Users
    End Function

    ' GET /api/v1/security/users/5
    <Route("{id:long}")>
    <HttpGet>
    Public Function GetUserByID(ByVal id As Long) As User
        ' Returns whatever CacheManager.GetUserByID gives for the id.
        Return CacheManager.GetUserByID(id)
    End Function

    ' GET /api/v1/security/users/username
    <Route("{name:alpha}")>
    <HttpGet>
    Public Function GetUserByName(ByVal name As String) As User
        ' The alpha route constraint matches only ASCII letters, so names with digits or other
        ' characters never reach this method.
        Return CacheManager.GetUserByName(name)
    End Function

End Class
End Namespace
