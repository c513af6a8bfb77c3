' Stand-in for the outside TokenAuth library: a user's name, password, session and expiry,
' encrypted with AES (key derived from a fixed pass phrase shared by the service and the plug-in)
' into a URL-safe Base64 string.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class UserToken

    Private Shared ReadOnly _Key As Byte() = New Rfc2898DeriveBytes("TokenAuth.UserToken", Encoding.UTF8.GetBytes("TokenAuthSalt"), 1000).GetBytes(32)

    Public Property UserName As String
    Public Property Password As String
    Public Property SessionID As Long
    ''' <summary>UTC time after which the token is expired; Date.MaxValue when it never expires.</summary>
    Public Property ExpiresUtc As Date

    Public Sub New(userName As String, password As String)
        Me.New(userName, password, 0L)
    End Sub

    Public Sub New(userName As String, password As String, expiresInSeconds As Integer)
        Me.New(userName, password, CLng(expiresInSeconds))
    End Sub

    ''' <param name="expiresInSeconds">0 or less: the token does not expire.</param>
    Public Sub New(userName As String, password As String, expiresInSeconds As Long)
        Me.UserName = If(userName, "")
        Me.Password = If(password, "")
        SessionID = BitConverter.ToInt64(Guid.NewGuid().ToByteArray(), 0) And Long.MaxValue
        ExpiresUtc = If(expiresInSeconds > 0, Date.UtcNow.AddSeconds(expiresInSeconds), Date.MaxValue)
    End Sub

    Public ReadOnly Property IsTokenExpired As Boolean
        Get
            Return Date.UtcNow > ExpiresUtc
        End Get
    End Property

    Public Function Encrypt() As String
        Using ms As New MemoryStream(), w As New BinaryWriter(ms)
            w.Write(UserName)
            w.Write(Password)
            w.Write(SessionID)
            w.Write(ExpiresUtc.Ticks)
            Using aes As Aes = Aes.Create()
                aes.Key = _Key
                aes.GenerateIV()
                Dim cipher As Byte() = aes.CreateEncryptor().TransformFinalBlock(ms.ToArray(), 0, CInt(ms.Length))
                Dim all As Byte() = aes.IV.Concat(cipher).ToArray()
                Return Convert.ToBase64String(all).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
            End Using
        End Using
    End Function

    ''' <summary>Returns Nothing for a string that is not a token.</summary>
    Public Shared Function Decrypt(token As String) As UserToken
        Try
            If String.IsNullOrEmpty(token) Then Return Nothing
            Dim s As String = token.Trim().Trim(""""c).Replace("-"c, "+"c).Replace("_"c, "/"c).Replace(" "c, "+"c)
            s = s.PadRight(s.Length + (4 - s.Length Mod 4) Mod 4, "="c)
            Dim all As Byte() = Convert.FromBase64String(s)
            Using aes As Aes = Aes.Create()
                aes.Key = _Key
                aes.IV = all.Take(16).ToArray()
                Dim plain As Byte() = aes.CreateDecryptor().TransformFinalBlock(all, 16, all.Length - 16)
                Using r As New BinaryReader(New MemoryStream(plain))
                    Dim t As New UserToken(r.ReadString(), r.ReadString(), 0L)
                    t.SessionID = r.ReadInt64()
                    t.ExpiresUtc = New Date(r.ReadInt64(), DateTimeKind.Utc)
                    Return t
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

End Class
