' Stand-in for the external library's command-channel client (the binary request/reply channel to a
' recording server). Not the real library: a plain TCP request/reply of its own, written from the
' service's callers.
'
' Framing (one request per TCP connection, all integers little-endian):
'   client -> server: Int32 N, then N bytes: a BinaryFormatter image of a CommandRequest
'                     (client type, command code, user name, password, session id, text, data
'                     object, value, flag). SetRequestHeaderObj/SetRequestHeaderObj2 build this frame.
'   server -> client: Int32 M, then M bytes: the command's reply (a BinaryFormatter image of an
'                     object, or raw bytes, as each command defines). M = 0 means "no reply".
'   The server closes the connection after its reply.
' GetRemoteRequest returns the M reply bytes, or Nothing when M = 0, when nothing answers (2 s
' connect timeout) or on any error; it never throws. SendRemoteRequest sends the frame and waits
' for the reply frame (so the command has been handled when it returns), discarding the reply.

Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography

<Serializable()>
Public Class CommonCMDHeader
    Public IntParameter1 As Integer
    Public IntParameter2 As Integer
    Public IntParameter3 As Integer
    Public StrParameter1 As String
    Public StrParameter2 As String
    Public StrParameter3 As String
End Class

''' <summary>One request as it travels on the command channel (see the framing above).</summary>
<Serializable()>
Public Class CommandRequest
    Public ClientType As VITypes.ClientType
    Public CommandCode As VITypes.CommandCodes
    Public UserName As String
    Public Password As String
    Public SessionID As Long
    Public Text As String
    Public Data As Object
    Public Value As Long
    Public Flag As Boolean
End Class

Partial Public Class VITypes
    Public Enum ClientType
        Viewer = 1
        NodeClient = 2
        VICLIENT_IN = 3
        Outgoing_Video_Connection = 4
        eClientWinController = 5
    End Enum

    Public Enum CommandCodes
        CMD_GET_HEALTH_MONITOR_STATUS = 101
        CMD_TYPE_PTZ_COMMAND = 102
        CMD_GET_DAILY_RECORDED_FLAGS = 103
        CMD_VIDEOFILEREQUEST_302SERVER = 104
        CMD_TRIGGER_EXTERNAL_EVENT = 105
        CMD_SET_CAMERA_RECORDING_MODE = 106
        CMD_SERVER_EVENT_MESSAGE = 107
        CMD_TRANSMIT_PLUGIN_ALARM = 108
        VS_GET_ALLCAMERA_SEARCHRESULT_FW = 201
        VS_GET_FILESTATS_RANGE1_FW = 202
        VS_GET_FILESTATS_FW = 203
        VS_GET_FILESTREAMINGEX_FW = 204
    End Enum
End Class

Partial Public Class VISerialization
    Public Shared Function SerializeObject(obj As Object) As Byte()
        Using ms As New MemoryStream()
            Dim bf As New BinaryFormatter()
            bf.Serialize(ms, obj)
            Return ms.ToArray()
        End Using
    End Function

    Public Shared Function DeserializeObject(data As Byte(), offset As Integer, length As Integer) As Object
        Using ms As New MemoryStream(data, offset, length)
            Dim bf As New BinaryFormatter()
            Return bf.Deserialize(ms)
        End Using
    End Function
End Class

Partial Public Module VI
    Private Const ConnectTimeoutMs As Integer = 2000
    Private Const ReplyTimeoutMs As Integer = 60000

    Public Function SetRequestHeaderObj(clientType As VITypes.ClientType, commandCode As VITypes.CommandCodes, userName As String, password As String,
                                        sessionID As Long, data As Object) As Byte()
        Return SetRequestHeaderObj2(clientType, commandCode, userName, password, sessionID, String.Empty, data, 0L, False)
    End Function

    Public Function SetRequestHeaderObj2(clientType As VITypes.ClientType, commandCode As VITypes.CommandCodes, userName As String, password As String,
                                         sessionID As Long, text As String, data As Object, value As Long, flag As Boolean) As Byte()
        Dim req As New CommandRequest() With {.ClientType = clientType, .CommandCode = commandCode, .UserName = userName, .Password = password,
                                              .SessionID = sessionID, .Text = text, .Data = data, .Value = value, .Flag = flag}
        Dim body As Byte() = VISerialization.SerializeObject(req)
        Dim frame(body.Length + 3) As Byte
        BitConverter.GetBytes(body.Length).CopyTo(frame, 0)
        body.CopyTo(frame, 4)
        Return frame
    End Function

    ''' <summary>Sends a request frame and returns the reply bytes; Nothing for no reply or no answer.</summary>
    Public Function GetRemoteRequest(host As String, request As Byte(), port As Integer) As Byte()
        Try
            Using client As TcpClient = Connect(host, port)
                If client Is Nothing Then Return Nothing
                Dim stream As NetworkStream = client.GetStream()
                stream.ReadTimeout = ReplyTimeoutMs
                stream.WriteTimeout = ReplyTimeoutMs
                stream.Write(request, 0, request.Length)
                Dim reply As Byte() = ReadFrame(stream)
                If reply Is Nothing OrElse reply.Length = 0 Then Return Nothing
                Return reply
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Sends a request frame, waits for the server to answer and drops the reply. True when answered.</summary>
    Public Function SendRemoteRequest(host As String, request As Byte(), port As Integer) As Boolean
        Try
            Using client As TcpClient = Connect(host, port)
                If client Is Nothing Then Return False
                Dim stream As NetworkStream = client.GetStream()
                stream.ReadTimeout = ReplyTimeoutMs
                stream.Write(request, 0, request.Length)
                Return ReadFrame(stream) IsNot Nothing
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connects with the connect timeout, on the calling thread (no thread-pool work, so many requests
    ''' sent in parallel do not wait on each other); Nothing when the server does not answer.
    ''' </summary>
    Private Function Connect(host As String, port As Integer) As TcpClient
        Dim client As New TcpClient()
        Dim socket As Socket = client.Client
        socket.Blocking = False
        Try
            socket.Connect(New Net.IPEndPoint(Net.Dns.GetHostAddresses(host).First(Function(a) a.AddressFamily = AddressFamily.InterNetwork), port))
        Catch ex As SocketException When ex.SocketErrorCode = SocketError.WouldBlock OrElse ex.SocketErrorCode = SocketError.InProgress
        End Try
        If Not socket.Poll(ConnectTimeoutMs * 1000, SelectMode.SelectWrite) OrElse CInt(socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Error)) <> 0 Then
            client.Close()
            Return Nothing
        End If
        socket.Blocking = True
        Return client
    End Function

    ''' <summary>Reads one frame (Int32 length, then the bytes); Nothing when the stream ends early.</summary>
    Public Function ReadFrame(stream As Stream) As Byte()
        Dim lenBytes As Byte() = ReadExactly(stream, 4)
        If lenBytes Is Nothing Then Return Nothing
        Dim length As Integer = BitConverter.ToInt32(lenBytes, 0)
        If length < 0 Then Return Nothing
        Return ReadExactly(stream, length)
    End Function

    ''' <summary>Writes one frame: Int32 length, then the bytes (Nothing is written as an empty frame).</summary>
    Public Sub WriteFrame(stream As Stream, data As Byte())
        If data Is Nothing Then data = New Byte() {}
        stream.Write(BitConverter.GetBytes(data.Length), 0, 4)
        stream.Write(data, 0, data.Length)
        stream.Flush()
    End Sub

    ''' <summary>Reads one request frame as the server sees it; Nothing when the stream ends early.</summary>
    Public Function ReadRequest(stream As Stream) As CommandRequest
        Dim body As Byte() = ReadFrame(stream)
        If body Is Nothing Then Return Nothing
        Return DirectCast(VISerialization.DeserializeObject(body, 0, body.Length), CommandRequest)
    End Function

    Private Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = stream.Read(buf, got, count - got)
            If n <= 0 Then Return Nothing
            got += n
        End While
        Return buf
    End Function

    ''' <summary>
    ''' Decrypts a reply encrypted with the server's key: AES-256-CBC, key = SHA-256 of serverKey, the
    ''' first 16 bytes of the reply are the IV. Nothing when it does not decrypt.
    ''' </summary>
    Public Function DecryptReturn(data As Byte(), serverKey As Byte()) As Byte()
        Try
            If data Is Nothing OrElse serverKey Is Nothing OrElse data.Length <= 16 Then Return Nothing
            Using aes As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
                aes.Key = sha.ComputeHash(serverKey)
                aes.IV = data.Take(16).ToArray()
                Using dec As ICryptoTransform = aes.CreateDecryptor()
                    Return dec.TransformFinalBlock(data, 16, data.Length - 16)
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Module
