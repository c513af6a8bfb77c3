Imports System.Web.Http

Namespace V1


    ''' <summary>
    ''' Every route here builds its answer from CacheManager lookups, and wherever both kinds are
    ''' combined, camera permissions come before resource permissions.
    ''' </summary>
    <RoutePrefix("api/v1/security/permissions")>
    Public Class PermissionsController
        Inherits ApiController


        ''' <summary>
        ''' Returns all cached camera permissions followed by all cached resource permissions,
        ''' joined in one list of the shared Permission type.
        ''' </summary>
        <Route(""), HttpGet()>
        Public Function GetPermissions() As List(Of Permission)
            Dim pl As New List(Of Permission)
            pl.AddRange(CacheManager.CameraPermissions)
            pl.AddRange(CacheManager.ResourcePermissions)
            Return pl
        End Function

        <Route("{id:long}"), HttpGet()>
        Public Function GetPermissionByID(id As Long) As Permission
            Dim cp As CameraPermission = CacheManager.GetCameraPermissionByID(id)
            Dim rp As ResourcePermission = CacheManager.GetResourcePermissionByID(id)

            ' Both caches are searched with the same id, so if each holds a match, the camera
            ' permission is returned and the resource one is ignored; with no match, the response
            ' body is empty.
            If cp IsNot Nothing Then
                Return cp
            ElseIf rp IsNot Nothing Then
                Return rp
            Else
                Return Nothing
            End If
        End Function


        ''' <summary>
        ''' The long and alpha route constraints split requests: a numeric segment reaches this
        ''' method and a letters-only segment reaches the name lookup below.
        ''' </summary>
        <Route("groups/{id:long}"), HttpGet()>
        Public Function GetPermissionsByGroupID(id As Long) As List(Of Permission)
            Dim pl As New List(Of Permission)
            pl.AddRange(CacheManager.GetCameraPermissionsByUserOrGroupID(id))
            pl.AddRange(CacheManager.GetResourcePermissionByUserOrGroupID(id))
            Return pl
        End Function

        <Route("groups/{name:alpha}"), HttpGet()>
        Public Function GetPermissionsByGroupName(name As String) As List(Of Permission)
            Dim g As Group = CacheManager.GetGroupByName(name)
            If g IsNot Nothing Then
                Return Me.GetPermissionsByGroupID(g.GroupID)
            Else
                ' An unknown group name gives Nothing here, while an unknown user name below gives
                ' an empty list.
                Return Nothing
            End If
        End Function


        <Route("users/{id:long}"), HttpGet()>
        Public Function GetPermissionsByUserID(id As Long) As List(Of Permission)
            Dim pl As New List(Of Permission)
            Dim cp As List(Of CameraPermission) = CacheManager.GetCameraPermissionsByUserOrGroupID(id)
            ' Both lookups match the group route, so for any id this result equals
            ' GetPermissionsByGroupID(id).
            If cp.Count > 0 Then
                pl.AddRange(cp)
            End If
            Dim rp As List(Of ResourcePermission) = CacheManager.GetResourcePermissionByUserOrGroupID(id)
            If rp.Count > 0 Then
                pl.AddRange(rp)
            End If

            Return pl
        End Function

        <Route("users/{name:alpha}"), HttpGet()>
        Public Function GetPermissionsByUserByName(name As String) As List(Of Permission)
            Dim pl As New List(Of Permission)
            Dim u As User = CacheManager.GetUserByName(name)
            If u IsNot Nothing Then
                ' An admin gets one AdminPermission tagged with their UserID instead of their
                ' stored camera and resource permissions.
                If u.IsAdmin Then
                    Dim p As New AdminPermission(False)
                    p.UserOrGroupID = u.UserID
                    pl.Add(p)
                Else
                    pl.AddRange(Me.GetPermissionsByUserID(u.UserID))
                End If
            End If
            Return pl
        End Function

    End Class


End Namespace
