Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters
Imports TokenAuth
Imports Elvivex.LIB

''' <summary>
''' Class containing a set of methods used by the system to throw different
''' types of exceptions.
''' </summary>
Public Class ExceptionHandler
    ''' <summary>
    ''' Throws an HttpResponseException that can be interpreted by IIS and WebAPI.
    ''' This is used to create and provide consistant error handling.
    ''' </summary>
    ''' <param name="statusCode">System.Net.HttpStatusCode - status code for the error.</param>
    ''' <param name="reason">String - description of the error.</param>
    Public Shared Sub ThrowHttpResponseException(ByVal statusCode As HttpStatusCode, ByVal reason As String)

        ' Builds the response by hand so the client gets only a status code and a reason phrase,
        ' with no body. Throwing HttpResponseException makes Web API return that response as is,
        ' not as a generic 500.
        Dim resp As HttpResponseMessage = New HttpResponseMessage()
        resp.StatusCode = statusCode
        resp.ReasonPhrase = reason

        Throw New HttpResponseException(resp)

    End Sub

    ''' <summary>
    ''' Generates an Internal Server error if the object reference is null.
    ''' If generated, this exception occurs when a known resource has been requested but is no longer available
    ''' </summary>
    ''' <param name="resourceID">Integer - integer used to identify the resource.</param>
    ''' <param name="resourceDescription">String - resource type to be displayed to the end user.</param>
    ''' <param name="objectDefinition">Object - object definition to assess.    This is typically a cacheentry.</param>

    Public Shared Sub ThrowExceptionOnInvalidResource(resourceID As Integer, resourceDescription As String, objectDefinition As Object)

        ' Reports a missing resource as 500, not 404. The ID is expected to be known, so its
        ' absence is treated as a server-side failure.
        If (objectDefinition Is Nothing) Then

            Dim resp As HttpResponseMessage = New HttpResponseMessage()
            resp.StatusCode = HttpStatusCode.InternalServerError
            resp.ReasonPhrase = String.Format("The requested {0} resource with ID {1} was not found.",
                                              resourceDescription,
                                              resourceID.ToString)
            Throw New HttpResponseException(resp)

        End If

    End Sub

    ''' <summary>
    ''' Generates an exception based when the client token is missing or no longer valid.
    ''' </summary>
    ''' <param name="token">UserToken - object representing the token structure.</param>
    Public Shared Sub ThrowExceptionOnInvalidToken(token As UserToken)


        ' The Nothing check must come first. Reading IsTokenExpired on Nothing would raise a
        ' NullReferenceException and produce a 500 instead of this 401.
        If (token Is Nothing) Then
            Dim resp As HttpResponseMessage = New HttpResponseMessage()
            resp.StatusCode = HttpStatusCode.Unauthorized
            resp.ReasonPhrase = "Request not authorized.  User token is missing."
            Throw New HttpResponseException(resp)
        End If

        If token.IsTokenExpired Then
            Dim resp As HttpResponseMessage = New HttpResponseMessage()
            resp.StatusCode = HttpStatusCode.Unauthorized
            resp.ReasonPhrase = "Request not authorized.  User token is expired."
            Throw New HttpResponseException(resp)
        End If

    End Sub

    ''' <summary>
    ''' Throws an HttpResponseException with a status code of Unauthorized when the
    ''' the location for the requested user cannot be retrieved.
    ''' </summary>
    ''' <param name="user">User - user object.</param>
    Public Shared Sub ThrowExceptionOnInvalidCredentials(user As User)

        ' Only a Nothing user is rejected. Any non-Nothing User passes, so the lookup that
        ' produced it decides whether the credentials were valid.
        If (user Is Nothing) Then
            Dim resp As HttpResponseMessage = New HttpResponseMessage()
            resp.StatusCode = HttpStatusCode.Unauthorized
            resp.ReasonPhrase = "Request not authorized.  User credentials are invalid."
            Throw New HttpResponseException(resp)
        End If

    End Sub

    ''' <summary>
    ''' Throws an HttpResponseException with a status code of Unauthorized if the
    ''' provided user does not have access to view live video for the specified camera.
    ''' Creating an condition so that the System Admin and the Admin Group user can see all cameras.
    ''' </summary>
    ''' <param name="cameraID">Integer - camera identifier to assess.</param>
    ''' <param name="user">User - object representing the requesting user.</param>
    Public Shared Sub ThrowExceptionOnNoLivePermission(cameraID As Integer, user As User)

        ' Admins and admin-group users return before the per-camera check, so they never need
        ' explicit camera grants. The user must not be Nothing; ThrowExceptionOnInvalidCredentials
        ' is the check that rejects Nothing. A missing permission is reported as 401, the same
        ' code as a bad token.
        If (user.IsAdminOrAdminGroup) Then Return
        If Not user.HasLivePermission(cameraID) Then
            Dim resp As HttpResponseMessage = New HttpResponseMessage()
            resp.StatusCode = HttpStatusCode.Unauthorized
            resp.ReasonPhrase = "User does not have permission to view live video from this camera."
            Throw New HttpResponseException(resp)
        End If

    End Sub

    ''' <summary>
    ''' Same rule as the live check: admins bypass it, and other users need clip permission on this
    ''' camera or get a 401.
    ''' </summary>
    Public Shared Sub ThrowExceptionOnNoClipPermission(cameraID As Integer, user As User)

        If (user.IsAdminOrAdminGroup) Then Return
        If Not user.HasClipPermission(cameraID) Then
            Dim resp As HttpResponseMessage = New HttpResponseMessage()
            resp.StatusCode = HttpStatusCode.Unauthorized
            resp.ReasonPhrase = "User does not have permission to create clips from this camera."
            Throw New HttpResponseException(resp)
        End If

    End Sub

    ''' <summary>
    ''' Throws an HttpResponseException with a status code of Unauthorized if the
    ''' provided user does not have access to view recorded video for the specified camera.
    ''' Creating an condition so that the System Admin and the Admin Group user can see all cameras.
    ''' </summary>
    ''' <param name="cameraID">Integer - camera identifier to assess.</param>
    ''' <param name="user">User - object representing the requesting user.</param>
    Public Shared Sub ThrowExceptionOnNoPlaybackPermission(cameraID As Integer, user As User)

        ' Admins bypass the check; other users need playback permission on this camera or get a
        ' 401.
        If (user.IsAdminOrAdminGroup) Then Return
        If Not user.HasPlaybackPermission(cameraID) Then
            Dim resp As HttpResponseMessage = New HttpResponseMessage()
            resp.StatusCode = HttpStatusCode.Unauthorized
            resp.ReasonPhrase = "User does not have permission to view recorded video from this camera."
            Throw New HttpResponseException(resp)
        End If

    End Sub

    ''' <summary>
    ''' Throws an HttpResponseException with a status code of Unauthorized if the
    ''' provided user does not have access to use Just PTZ preset for the specified camera.
    ''' Creating an condition so that the System Admin and the Admin Group user can see all cameras.
    ''' </summary>
    ''' <param name="cameraID">Integer - camera identifier to assess.</param>
    ''' <param name="user">User - object representing the requesting user.</param>
    Public Shared Sub ThrowExceptionOnNoPtzPermission(cameraID As Integer, user As User)

        ' Admins bypass the check; other users need PTZ permission on this camera or get a 401.
        If (user.IsAdminOrAdminGroup) Then Return

        If Not user.HasPTZPermission(cameraID) Then
            Dim resp As HttpResponseMessage = New HttpResponseMessage()
            resp.StatusCode = HttpStatusCode.Unauthorized
            resp.ReasonPhrase = "User does not have permission to perform PTZ actions for this camera."
            Throw New HttpResponseException(resp)
        End If

    End Sub

    ''' <summary>
    ''' Generates an exception if the provided camera ID value is not present
    ''' in the cache.
    ''' </summary>
    ''' <param name="id">Integer - identifier for the camera.</param>
    Public Shared Sub ThrowExceptionOnInvalidCameraID(id As Integer)

        ' Only the camera cache is consulted, and an ID absent from it gives a 404.
        If (Not CacheManager.Cameras.ContainsKey(id)) Then
            Dim resp As HttpResponseMessage = New HttpResponseMessage()
            resp.StatusCode = HttpStatusCode.NotFound
            resp.ReasonPhrase = String.Format("The {0} resource identifier {1} was not found either in the application cache", "camera", id.ToString)
            Throw New HttpResponseException(resp)
        End If
    End Sub

    ''' <summary>
    ''' Generates an exception if the provided server ID value is not present
    ''' in the cache.
    ''' </summary>
    ''' <param name="id">Integer - identifier for the server.</param>
    Public Shared Sub ThrowExceptionOnInvalidServerID(id As Integer)

        ' Only CacheManager.Servers is consulted, and an ID absent from it gives a 404.
        If (Not CacheManager.Servers.ContainsKey(id)) Then
            Dim resp As HttpResponseMessage = New HttpResponseMessage()
            resp.StatusCode = HttpStatusCode.NotFound
            resp.ReasonPhrase = String.Format("The {0} resource identifier {1} was not found either in the application cache or the database", "server", id.ToString)
            Throw New HttpResponseException(resp)
        End If

    End Sub

    ''' <summary>
    ''' Generates an exception when a PTZ action is requested based on the 
    ''' camera ID and the camera is a non-PTZ camera.
    ''' </summary>
    ''' <param name="id">Integer - identifier for the camera.</param>
    Public Shared Sub ThrowExceptionOnNonPtzCamera(id As Integer)

        ' Reads the cache entry directly, so the ID must already be in the cache; run
        ' ThrowExceptionOnInvalidCameraID first. A non-PTZ camera gives 403, distinct from the 401
        ' used for missing user permissions.
        Dim cacheEntry As Camera = CacheManager.Cameras(id)

        If (Not cacheEntry.IsPtz) Then
            Dim resp As HttpResponseMessage = New HttpResponseMessage()
            resp.StatusCode = HttpStatusCode.Forbidden
            resp.ReasonPhrase = String.Format("The {0} resource identifier {1} does not support the requested function", "camera", id.ToString)
            Throw New HttpResponseException(resp)
        End If
    End Sub

End Class
