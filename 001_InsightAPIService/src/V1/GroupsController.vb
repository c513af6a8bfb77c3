Imports System.Web.Http

Namespace V1


    ''' <summary>
    ''' Read-only group endpoints whose results come straight from CacheManager.
    ''' </summary>
    <RoutePrefix("api/v1/security/groups")>
    Public Class GroupsController
        Inherits ApiController

        <Route(""), HttpGet()>
        Public Function GetGroups() As List(Of Group)
            Return CacheManager.Groups
        End Function

        ''' <summary>
        ''' For one id this returns a list rather than a single group, as CacheManager.GetGroupByID
        ''' provides.
        ''' </summary>
        <Route("{id:long}"), HttpGet()>
        Public Function GetGroupByID(id As Long) As List(Of Group)
            Return CacheManager.GetGroupByID(id)
        End Function

        ''' <summary>
        ''' The alpha constraint matches only ASCII letters, so a name with digits, spaces or other
        ''' characters never reaches this route.
        ''' </summary>
        <Route("{name:alpha}"), HttpGet()>
        Public Function GetGroupByName(name As String) As Group
            Return CacheManager.GetGroupByName(name)
        End Function

    End Class


End Namespace
