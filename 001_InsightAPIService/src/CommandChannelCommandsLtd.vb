Imports Elvivex.LIB

Public Class CommandChannelCommandsLtd

    ''' <summary>
    ''' Requests the health monitor status from a server over its command channel.
    ''' </summary>
    ''' <param name="serverConn">The connection information of the server to query.</param>
    ''' <param name="oUser">The user whose credentials are sent with the request.</param>
    ''' <returns>The server's health monitor status, or Nothing if none was returned.</returns>
    Public Shared Function GetServerStatus(ByRef serverConn As ServerConnection, Optional oUser As User = Nothing) As HealthMonitorStatus

        Dim status As HealthMonitorStatus = Nothing
        Dim returnedObject As Object = Nothing
        Dim byteReturned As Byte()
        Dim userName As String = ""
        Dim password As String = ""

        If oUser IsNot Nothing Then
            userName = oUser.UserName
            password = oUser.Password
        End If

        Dim sessionID As Long = VI.GetUniqueLongID()
        Dim requestByte As Byte() = VI.SetRequestHeaderObj2(VITypes.ClientType.Viewer, VITypes.CommandCodes.CMD_GET_HEALTH_MONITOR_STATUS, userName,
                 password, sessionID, String.Empty, Nothing, 0L, False)

        byteReturned = VI.GetRemoteRequest(serverConn.IPAddress, requestByte, serverConn.CommandPort)

        If byteReturned IsNot Nothing Then

            ' Try the encrypted form of the response first
            If serverConn.EncrypReturnSpecial AndAlso serverConn.ServerKey IsNot Nothing Then
                Dim decryptedBytes As Byte() = VI.DecryptReturn(byteReturned, serverConn.ServerKey)
                If decryptedBytes IsNot Nothing Then
                    Try
                        returnedObject = VISerialization.DeserializeObject(decryptedBytes, 0, decryptedBytes.Length)
                    Catch oEx As Exception
                    End Try
                End If
            End If

            ' Fall back to the plain response, only from a server that does not encrypt its replies
            If returnedObject Is Nothing AndAlso Not serverConn.EncrypReturnSpecial Then
                Try
                    returnedObject = VISerialization.DeserializeObject(byteReturned, 0, byteReturned.Length)
                Catch oEx As Exception
                End Try
            End If

            If returnedObject Is Nothing Then Return Nothing

            If returnedObject.GetType() Is GetType(HealthMonitorStatus) Then status = DirectCast(returnedObject, HealthMonitorStatus)
        End If

        Return status

    End Function

End Class
