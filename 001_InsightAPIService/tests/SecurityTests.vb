Imports InsightAPIService
Imports TokenAuth

''' <summary>Tokens, authentication and per-user camera access on the sample users.</summary>
<Collection("Service")>
Public Class SecurityTests

    ''' <summary>
    ''' Client of the shared fixture, with routes taken relative to api/v1/.
    ''' </summary>
    Private ReadOnly _Client As HttpClient

    Public Sub New(fixture As ServiceFixture)
        _Client = fixture.Client
    End Sub

    ''' <summary>
    ''' Returns the raw response so that a failed login's status can be checked; the password
    ''' travels in the form body, not the URL.
    ''' </summary>
    Private Function Login(name As String, password As String, Optional expiresInSeconds As Integer = 600) As HttpResponseMessage
        Dim form As New FormUrlEncodedContent({New KeyValuePair(Of String, String)("password", password)})
        Return _Client.PostAsync($"authenticate?name={name}&expiresInSeconds={expiresInSeconds}", form).Result
    End Function

    ''' <summary>
    ''' Strips the JSON quotes from the login reply body; a failed login still returns whatever body
    ''' came back.
    ''' </summary>
    Private Function Token(name As String, password As String, Optional expiresInSeconds As Integer = 600) As String
        Return Login(name, password, expiresInSeconds).Content.ReadAsStringAsync().Result.Trim(""""c)
    End Function

    ''' <summary>
    ''' Lists the camera IDs a token may see, read from the ID field of each JSON object.
    ''' </summary>
    Private Function CameraIds(tokenText As String) As Integer()
        Return Newtonsoft.Json.Linq.JArray.Parse(_Client.GetStringAsync("cameras?token=" & tokenText).Result).Select(Function(c) CInt(c("ID"))).ToArray()
    End Function

    <Fact>
    Public Sub ANameAndPasswordGiveATokenThatAuthenticates()
        Assert.Equal(HttpStatusCode.Unauthorized, Login("admin", "wrong").StatusCode)
        Dim t = Token("admin", "admin123")
        ' The token is accepted both in the query and as a JSON string body, and the reason phrase
        ' is checked too.
        Dim byUri = _Client.GetAsync("authenticate?token=" & t).Result
        Assert.Equal(HttpStatusCode.OK, byUri.StatusCode)
        Assert.Equal("User authenticated.", byUri.ReasonPhrase)
        Dim byBody = _Client.PostAsync("authenticate", New StringContent("""" & t & """", Text.Encoding.UTF8, "application/json")).Result
        Assert.Equal(HttpStatusCode.OK, byBody.StatusCode)
        Assert.Equal(HttpStatusCode.Unauthorized, _Client.GetAsync("authenticate?token=").Result.StatusCode)
    End Sub

    <Fact>
    Public Sub AnExpiredTokenIsRefused()
        ' A lifetime of 1 s followed by a 1.5 s sleep puts the token past expiry.
        Dim t = Token("admin", "admin123", 1)
        Threading.Thread.Sleep(1500)
        Assert.Equal(HttpStatusCode.Unauthorized, _Client.GetAsync("authenticate?token=" & t).Result.StatusCode)
        ' GetStringAsync throws on a failure status, so the camera list answers an expired or
        ' garbage token with an empty list rather than a refusal.
        Assert.Empty(CameraIds(t))
    End Sub

    <Fact>
    Public Sub EachUserSeesTheCamerasItMayView()
        ' Admin sees all four cameras; their order is not fixed, so the IDs are sorted first.
        Assert.Equal({1, 2, 3, 4}, CameraIds(Token("admin", "admin123")).OrderBy(Function(x) x).ToArray())
        Assert.Equal({1}, CameraIds(Token("operator", "operator123")))
        Assert.Empty(CameraIds("garbage"))
    End Sub

    <Fact>
    Public Sub TokenRules()
        ' FastAuthenticate returns Nothing for an unreadable token, for a wrong password and for
        ' the user retired.
        Assert.Null(SecurityHandler.FastAuthenticate("garbage"))
        Assert.Null(SecurityHandler.FastAuthenticate(New UserToken("operator", "wrong").Encrypt()))
        Assert.Null(SecurityHandler.FastAuthenticate(New UserToken("retired", "retired123").Encrypt()))
        Dim t As New UserToken("operator", "operator123")
        Dim user = SecurityHandler.FastAuthenticate(t.Encrypt())
        Assert.Equal(2, user.UserID)
        ' The token's session ID is carried into the user that FastAuthenticate returns.
        Assert.Equal(t.SessionID, user.SessionID)
    End Sub

    <Fact>
    Public Sub PermissionRules()
        ' Own grant (retired, camera 4: no clip) beside a group grant (Operators, camera 1: no PTZ).
        Dim retired As New User With {.UserID = 3}
        Assert.True(retired.HasPTZPermission(4))
        Assert.False(retired.HasClipPermission(4))
        Assert.True(retired.HasClipPermission(1))
        Assert.False(retired.HasPTZPermission(1))
        Assert.False(retired.HasLivePermission(3))
        ' An admin, and a member of an admin group, pass everywhere.
        Assert.True(New User With {.UserID = 2, .IsAdmin = True}.HasPTZPermission(3))
        ' User 1 has no IsAdmin flag here, so passing rests on membership of an admin group.
        Dim adminGroupMember As New User With {.UserID = 1}
        Assert.True(adminGroupMember.IsAdminOrAdminGroup())
        Assert.True(adminGroupMember.HasPlaybackPermission(3))
    End Sub

End Class
