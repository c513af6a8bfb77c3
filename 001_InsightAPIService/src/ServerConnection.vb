''' <summary>Where a recording server's command channel is reached, as the health poll keeps it.</summary>
Public Class ServerConnection
    Public Property ServerID As Integer
    Public Property IPAddress As String
    Public Property CommandPort As Integer
    ''' <summary>True when the server encrypts its replies with ServerKey.</summary>
    Public Property EncrypReturnSpecial As Boolean
    Public Property ServerKey As Byte()
End Class
