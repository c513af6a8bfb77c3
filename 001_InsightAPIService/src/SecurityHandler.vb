Imports TokenAuth

''' <summary>Checks a token's user against the users CacheManager holds.</summary>
Public Class SecurityHandler

    ''' <summary>The active user whose name and password the token carries, with the token's session id; otherwise Nothing.</summary>
    Public Shared Function AuthenticateUser(token As UserToken) As User
        If token Is Nothing Then Return Nothing
        Dim user As User = CacheManager.GetUserByName(token.UserName)
        If user Is Nothing OrElse Not user.IsActive OrElse user.Password <> token.Password Then Return Nothing
        user.SessionID = token.SessionID
        Return user
    End Function

    ''' <summary>The same from the encrypted token; Nothing, never an exception, for a bad or expired token.</summary>
    Public Shared Function FastAuthenticate(token As String) As User
        Dim userToken As UserToken = UserToken.Decrypt(token)
        If userToken Is Nothing OrElse userToken.IsTokenExpired Then Return Nothing
        Return AuthenticateUser(userToken)
    End Function

End Class
