Imports Elvivex.LIB
Imports TokenAuth
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http

Namespace V1
<RoutePrefix("api/v1/authenticate")>
Public Class AuthenticationController
    Inherits ApiController

#Region "POST"

    ''' <summary>
    ''' Authenticates a user using a short-hand string token
    ''' that is set in the URL field. (very secure, NOT APPROVED, FOR TESTING ONLY)
    ''' 
    ''' To encrypt a token, execute the following in LINQPad to get
    ''' the encrypted string back:
    '''
    ''' New UserToken("guest","user").Encrypt()
    ''' </summary>
    ''' <param name="token">The token containing the authentication information.</param>
    ''' <returns>A response whose status tells whether the user was authenticated.</returns>
    <Route("")>
    <HttpGet()>
    Public Function AuthenticateUserTokenFromUri(<FromUri> ByVal token As String) As HttpResponseMessage

        Dim authToken As UserToken = UserToken.Decrypt(token)
        ExceptionHandler.ThrowExceptionOnInvalidToken(authToken)

        Dim user As User = SecurityHandler.AuthenticateUser(authToken)
        Dim authenticated As Boolean = (user IsNot Nothing)

        Dim oResponseMessage As New HttpResponseMessage()

        If (authenticated) Then
            oResponseMessage.StatusCode = HttpStatusCode.OK
            oResponseMessage.ReasonPhrase = "User authenticated."
        Else
            oResponseMessage.StatusCode = HttpStatusCode.Unauthorized
            oResponseMessage.ReasonPhrase = "Unable to authenticate the user with the supplied credentials."
        End If

        Return oResponseMessage

    End Function

    ''' <summary>
    ''' Authenticates a user using a short-hand string token
    ''' that is set in the message body. (very secure, NOT APPROVED, FOR TESTING ONLY)
    ''' 
    ''' To encrypt a token, execute the following in LINQPad to get
    ''' the encrypted string back:
    '''
    ''' New UserToken("guest","user").Encrypt()
    ''' </summary>
    ''' <param name="token">The JSON string containing the authentication information.</param>
    ''' <returns>A response whose status tells whether the user was authenticated.</returns>
    <Route("")>
    <HttpPost()>
    Public Function AuthenticateUserTokenFromBody(<FromBody> ByVal token As String) As HttpResponseMessage

        Dim authToken As UserToken = UserToken.Decrypt(token)
        ExceptionHandler.ThrowExceptionOnInvalidToken(authToken)

        Dim user As User = SecurityHandler.AuthenticateUser(authToken)
        Dim authenticated As Boolean = (user IsNot Nothing)

        Dim oResponseMessage As New HttpResponseMessage()

        If (authenticated) Then
            oResponseMessage.StatusCode = HttpStatusCode.OK
            oResponseMessage.ReasonPhrase = "User authenticated."
        Else
            oResponseMessage.StatusCode = HttpStatusCode.Unauthorized
            oResponseMessage.ReasonPhrase = "Unable to authenticate the user with the supplied credentials."
        End If

        Return oResponseMessage

    End Function

    ''' <summary>
    ''' Authenticates a user. If successful, returns
    ''' an encrypted token that contains session and timeout info.
    ''' </summary>
    ''' <param name="name">The user's account name.</param>
    ''' <param name="vars">The form data containing the user's raw password.</param>
    ''' <param name="expiresInSeconds">The number of seconds in which to expire the token</param>
    ''' <returns>An encrypted token string.</returns>
    <Route("")>
    <HttpPost()>
    Public Function AuthenticateUser(<FromUri> ByVal name As String,
                                     <FromBody> ByVal vars As FormDataCollection,
                                     <FromUri> ByVal expiresInSeconds As Integer) As String

        Dim userName As String = IIf(String.IsNullOrEmpty(name), String.Empty, name).ToString()

        Dim postedPassword As String() = If(vars Is Nothing, Nothing, vars.GetValues("password"))
        Dim rawPassword As String = String.Empty

        If (postedPassword IsNot Nothing) Then
            rawPassword = postedPassword(0)
        End If

        ' Create the encrypted token and send it back to the client
        Dim token As New UserToken(userName, rawPassword, expiresInSeconds)
        Dim user As User = SecurityHandler.AuthenticateUser(token)
        Dim authenticated As Boolean = (user IsNot Nothing)

        If Not authenticated Then
            Dim oResponseMessage As New HttpResponseMessage()
            oResponseMessage.StatusCode = HttpStatusCode.Unauthorized
            oResponseMessage.ReasonPhrase = "Unable to authenticate the user with the supplied credentials."
            Throw New HttpResponseException(oResponseMessage)
        End If

        Return token.Encrypt()
    End Function

#End Region

End Class
End Namespace
