' Stand-in for the external library's string encryption (Crypto), used for the passwords and
' camera credentials the database stores: AES-256-CBC with a key derived from a fixed pass
' phrase; the stored form is Base64 of the 16-byte IV followed by the cipher text.
Imports System.Security.Cryptography
Imports System.Text

Public Class Crypto

    Private Shared ReadOnly _Key As Byte() = New Rfc2898DeriveBytes("Elvivex.LIB.Crypto", Encoding.UTF8.GetBytes("ElvivexCryptoSalt"), 1000).GetBytes(32)

    ''' <summary>The plain text of a stored encrypted string; "" stays "".</summary>
    Public Shared Function DecryptString(value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Dim data = Convert.FromBase64String(value)
        Using aes As Aes = Aes.Create()
            aes.Key = _Key
            aes.IV = data.Take(16).ToArray()
            Using dec = aes.CreateDecryptor()
                Return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        End Using
    End Function

End Class
