' Keeps the latest health status reported by each monitored server and by each camera those
' servers report, and refreshes it by polling. A connection is registered through
' MonitorServerStatus, which also starts an immediate poll, or implicitly by any
' UpdateServerStatus call. A background thread started in the constructor polls every registered
' connection every five minutes until Shutdown is called. Each poll replaces the server's cached
' status and each reported camera's status, and the getters read these caches, optionally polling
' first.
Imports System.Collections.Concurrent
Imports vtortola.WebSockets
Imports Microsoft.VisualBasic.CallType
Imports System.Threading

Public Class HealthServerManager


    ''' <summary>
    ''' Keyed by server ID; an ID already present keeps its original connection, since registration
    ''' uses TryAdd.
    ''' </summary>
    Dim _ServerConnections As New ConcurrentDictionary(Of Int32, ServerConnection)
    ''' <summary>
    ''' Checked only between passes, so after Shutdown the thread can run for up to one more sleep.
    ''' </summary>
    Dim _IsClosing As Boolean = False
    Private _UpdateStatusThread As Thread
    Public Sub New()

        _UpdateStatusThread = New Thread(AddressOf Me.UpdateThread)
        _UpdateStatusThread.IsBackground = True
        _UpdateStatusThread.Start()

    End Sub

    Private _ServerStatus As New ConcurrentDictionary(Of Int32, Elvivex.LIB.HealthMonitorStatus)
    ''' <summary>
    ''' Keyed by camera ID across all servers; entries are never removed, so a camera missing from a
    ''' later report keeps its last status.
    ''' </summary>
    Private _CameraStatus As New ConcurrentDictionary(Of Int32, Elvivex.LIB.HealthCamera)

    Public Function GetHealthCamera(cameraID As Int32, Optional refresh As Boolean = False) As Elvivex.LIB.HealthCamera

        ' With refresh, the camera's server is polled before the cache is read, when that server's
        ' connection is in _ServerConnections.
        If refresh AndAlso CacheManager.Cameras.ContainsKey(cameraID) Then
            Dim serv As Server = CacheManager.Servers(CacheManager.Cameras(cameraID).ServerID)
            If serv IsNot Nothing AndAlso _ServerConnections.ContainsKey(serv.ID) Then
                UpdateServerStatus(_ServerConnections(serv.ID))
            End If
        End If

        If _CameraStatus.ContainsKey(cameraID) Then
            Return _CameraStatus.Item(cameraID)
        End If
        Return Nothing
    End Function

    Public Function GetHealthServer(serverID As Int32, Optional refresh As Boolean = False, Optional oUser As User = Nothing) As Elvivex.LIB.HealthMonitorStatus

        If refresh AndAlso _ServerConnections.ContainsKey(serverID) Then
            UpdateServerStatus(_ServerConnections(serverID), oUser)
        End If

        If _ServerStatus.ContainsKey(serverID) Then
            Return _ServerStatus.Item(serverID)
        End If
        Return Nothing
    End Function

    Public Sub Shutdown()
        _IsClosing = True
    End Sub

    Public Sub MonitorServerStatus(connection As ServerConnection)
        If connection Is Nothing Then Throw New ArgumentNullException("connection")
        ' TryAdd returns False for an ID already registered, so a repeat call starts no extra
        ' poll.
        If _ServerConnections.TryAdd(connection.ServerID, connection) Then
            Threading.Tasks.Task.Factory.StartNew(Sub() Me.UpdateServerStatus(connection), TaskCreationOptions.LongRunning)
        End If
    End Sub

    Public Function GetServerConnections() As ConcurrentDictionary(Of Int32, ServerConnection)
        Return _ServerConnections
    End Function


    Private Sub UpdateThread()
        Do Until _IsClosing
            If _ServerConnections IsNot Nothing Then
                ' An exception from one server is written to the console and the remaining
                ' servers are still polled in this pass.
                For Each conn As ServerConnection In _ServerConnections.Values
                    Try
                        UpdateServerStatus(conn)
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                    End Try
                Next
            End If

            ' 300000 ms is five minutes; the first pass runs at construction, usually before any
            ' connection is registered.
            Thread.Sleep(300000)
        Loop
    End Sub

    Public Sub UpdateServerStatus(serverConn As ServerConnection, Optional oUser As User = Nothing)
        _ServerConnections.TryAdd(serverConn.ServerID, serverConn)


        Dim status As Elvivex.LIB.HealthMonitorStatus = CommandChannelCommandsLtd.GetServerStatus(serverConn, oUser)

        ' A Nothing status leaves the previously cached server and camera entries in place.
        If status IsNot Nothing Then

            _ServerStatus.AddOrUpdate(serverConn.ServerID, status, Function(key, value) status)

            For Each camera As Elvivex.LIB.HealthCamera In status.Cameras
                _CameraStatus.AddOrUpdate(camera.ID, camera, Function(k, v) camera)
            Next

        End If

    End Sub
End Class
