' Reads cameras, servers, network profiles, video files, alarms, bookmarks, system log entries,
' facility maps, view layouts, tasks and guard tours from the database and turns each result row
' into the matching object. Most public query methods first call InitializeDatabaseConnection,
' which loads the connection string from the registry once and hands it to SQLDB. They then build
' a SQL string, run it through SQLDB and map columns by name, returning an empty collection or
' Nothing when nothing matches. Video files also pass through a shared MemoryCache keyed "VF_"
' plus FileID with a ten-minute sliding expiration: list and lookup methods store what they load,
' and GetVideoFile reads the cache before querying. GetFileStreamingInfo asks the server that owns
' a file's camera for frame size, rate, count and per-frame timestamps over the network and writes
' them onto the VideoFile.
Imports System.Net
Imports Elvivex.LIB
Imports System.Runtime.Caching
Imports System.Text
Imports Elvivex.LIB.MediaShare
Imports System.Collections.Concurrent

''' <summary>
''' Every member is Shared, so the connection string and the video-file cache exist once per process
''' and are seen by every caller.
''' </summary>
Friend Class DataAccess

#Region " Fields "
    ''' <summary>
    ''' Name of the connection-string entry looked up during initialization; it is also quoted in
    ''' the exception text when that lookup yields nothing.
    ''' </summary>
    Private Const DATA_CONNECTION_STRING As String = "DataConnectionString"
    ''' <summary>
    ''' Connection string remembered after the first successful lookup; while it is still empty,
    ''' InitializeDatabaseConnection repeats the registry lookup on every call.
    ''' </summary>
    Private Shared _DataConnectionString As String = ""
#End Region

#Region "Cache Methods"
    'Video File Cache Management
    Private Shared _MemoryCache As MemoryCache = New MemoryCache("DataAccessCache")
    ''' <summary>
    ''' Ten minutes (hours 0, minutes 10, seconds 0) of sliding expiration: a cached VideoFile stays
    ''' as long as it is read or stored again at least once every ten minutes.
    ''' </summary>
    Private Shared ReadOnly _CacheExpiration As TimeSpan = New TimeSpan(0, 10, 0)
    ''' <summary>
    ''' Stores a VideoFile under "VF_" plus its FileID, so FileID 42 gives "VF_42"; GetVideoFile
    ''' must build exactly the same key to find it. Set replaces any entry already under that key,
    ''' so caching a file again refreshes both the object and its expiration.
    ''' </summary>
    Private Shared Sub CacheVideoFile(ByVal file As VideoFile)
        ' Lookups that found no row pass Nothing in here, which lets every caller cache its result
        ' without checking it first.
        If file Is Nothing Then Return
        Dim policy As CacheItemPolicy = New CacheItemPolicy
        policy.SlidingExpiration = _CacheExpiration
        Dim strKey = String.Format("VF_{0}", file.FileID.ToString)
        _MemoryCache.Set(strKey, file, policy, Nothing)
    End Sub

    ''' <summary>
    ''' Loads the connection string on first use and places it in SQLDB.glbConnectionString, ahead
    ''' of the SQLDB query calls that follow it in each method. Later calls find
    ''' _DataConnectionString already filled and skip the registry entirely.
    ''' </summary>
    Private Shared Sub InitializeDatabaseConnection()
        If String.IsNullOrEmpty(_DataConnectionString) Then
            ' Configuration is switched to a registry key under SOFTWARE\Wow6432Node before the
            ' connection-string lookup on the next line is made.
            VIConfig.SetConfigMode(VIConfig.ConfigSource.Registry, "SOFTWARE\Wow6432Node\Video Insight\Insight API", "")
            ' The result is kept in the shared field, so this lookup happens only until it first
            ' succeeds.
            _DataConnectionString = VI.GetConnectionString(DATA_CONNECTION_STRING, 10)
            ' An empty result is fatal: the exception propagates to whichever query triggered
            ' initialization, and because the field stays empty the next call tries the lookup
            ' again.
            If String.IsNullOrEmpty(_DataConnectionString) Then
                Throw New Exception(String.Format("The Registry key {0} is missing or contains an invalid value", DATA_CONNECTION_STRING))
            End If
        End If

        ' The global is written only while it is Nothing, so a connection string already placed
        ' there is left untouched.
        If SQLDB.glbConnectionString Is Nothing Then SQLDB.glbConnectionString = _DataConnectionString
    End Sub
#End Region

#Region "Bookmarks"
    ''' <summary>
    ''' Returns the bookmarks of the camera for the day of the event date.
    ''' </summary>
    ''' <param name="cameraID"></param>
    ''' <param name="eventDate"></param>
    ''' <returns>Dataset of bookmarks or Nothing if no camera is given.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetBookmarks(ByVal cameraID As Integer, ByVal eventDate As Date) As DataSet
        ' A camera ID of 0 returns Nothing before any SQL is built or run, rather than an empty
        ' DataSet.
        If cameraID = 0 Then Return Nothing

        Dim sqlStr As StringBuilder = New StringBuilder
        sqlStr.AppendLine("DECLARE @CameraID int;")
        sqlStr.AppendLine("DECLARE @EventDate nvarchar(50);")
        ' The camera ID is written into the batch as text; an Integer always formats as plain
        ' digits, e.g. "SET @CameraID = 17;".
        sqlStr.AppendLine("SET @CameraID = " & cameraID.ToString & ";")
        ' The event date is embedded as a quoted string and parsed inside the batch by CONVERT
        ' with SQL Server styles 101 and 102 below.
        sqlStr.AppendLine("SET @EventDate = '" & VI.ConvertUSDateTimeString(eventDate) & "';")
        sqlStr.AppendLine("SET NOCOUNT ON;")
        sqlStr.AppendLine("DECLARE @EndDate datetime;")
        sqlStr.AppendLine("DECLARE @dtEventDate datetime;")
        sqlStr.AppendLine("DECLARE @dtEndDate datetime;")
        ' @EndDate is the event date plus one day, so the query window spans 24 hours starting at
        ' the event date's value.
        sqlStr.AppendLine("SET @EndDate = DATEADD(DAY, 1, CONVERT(DATETIME, @EventDate, 101));")
        sqlStr.AppendLine("SET @dtEventDate = CONVERT(DATETIME, @EventDate, 102);")
        sqlStr.AppendLine("SET @dtEndDate = CONVERT(DATETIME, @EndDate, 102);")
        ' StartPoint is each entry's offset in minutes from @dtEventDate (DATEDIFF unit n is
        ' minutes); an entry starting 2 hours 30 minutes after it gets StartPoint 150.
        sqlStr.AppendLine("SELECT dbo.VideoFilesLog.*, DATEDIFF(n, @dtEventDate, dbo.VideoFilesLog.StartTime) AS StartPoint ")
        sqlStr.AppendLine("FROM VideoFilesLog ")
        ' Both time bounds are strict (> and <), so an entry starting exactly at @dtEventDate or
        ' @dtEndDate is left out; only one LogTypeID value is selected and rows come back oldest
        ' first.
        sqlStr.AppendLine("WHERE (dbo.VideoFilesLog.oCameraID = @CameraID) AND (dbo.VideoFilesLog.StartTime > @dtEventDate) ")
        sqlStr.AppendLine("AND (dbo.VideoFilesLog.StartTime < @dtEndDate) AND (dbo.VideoFilesLog.LogTypeID = 8) ")
        sqlStr.AppendLine("ORDER BY dbo.VideoFilesLog.StartTime;")

        ' The raw DataSet is returned without mapping to objects, so callers read the
        ' VideoFilesLog columns plus StartPoint by name.
        Return SQLDB.VIExecuteDatesetE(sqlStr.ToString, "", 0)
    End Function
#End Region

#Region "Camera"
    ''' <summary>
    ''' Returns a camera object based on the unique identifier as the parameter
    ''' </summary>
    ''' <param name="cameraID"></param>
    ''' <returns>Camera object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCamera(ByVal cameraID As Integer) As Camera
        InitializeDatabaseConnection()
        ' TOP 1 gives at most one row, which is why only Rows(0) is read below.
        Dim sqlStr As String = "SELECT TOP 1 * FROM Cameras WHERE CameraID = " & cameraID.ToString & ";"
        Dim oCamera As Camera = Nothing
        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)

        ' When the query returns no table or the ID matches no row, oCamera stays Nothing and that
        ' is what the caller receives.
        If Not oDataset Is Nothing AndAlso oDataset.Tables.Count > 0 AndAlso oDataset.Tables(0).Rows.Count > 0 Then
            Dim row As DataRow = oDataset.Tables(0).Rows(0)
            ' User name and password are stored encrypted and decrypted here, so the Camera
            ' receives them in plain form; Convert.ToString turns a DBNull column into an empty
            ' string before decryption.
            Dim ipUser As String = Crypto.DecryptString(Convert.ToString(row("IPUserName")))
            Dim ipPassword As String = Crypto.DecryptString(Convert.ToString(row("IPPassword")))
            Dim ipMetaType As String = row("IPTypeKey").ToString
            Dim cameraName As String = row("CameraName").ToString
            Dim cameraNumber As Integer = Convert.ToInt32(row("CameraNumber"))
            ' The stored capture rate is divided by one million in floating point, so a stored
            ' 15000000 becomes 15.0 and 7500000 becomes 7.5.
            Dim captureFPS As Double = Convert.ToDouble(row("IPCaptureFrameRate")) / 1000000
            Dim ipAddress As String = row("IPAddress").ToString
            Dim httpPort As Integer = Convert.ToInt32(row("IPHttpPort"))
            Dim serverID As Integer = Convert.ToInt32(row("ServerID"))
            Dim ptzPort As Integer = Convert.ToInt32(row("VSPtzPort"))
            Dim multiBroadcastService As String = row("MultiBroadCastIP").ToString
            Dim ipUrlPattern As String = row("IPUrlPattern").ToString
            Dim rtpPort As Integer = Convert.ToInt32(row("RTPPort"))
            Dim useMotionDetection As Boolean = Convert.ToBoolean(row("IPUseCameraMD"))
            Dim imageTransform As Integer = Convert.ToInt32(row("ImageTransform"))
            Dim recordingLocalDataPath As String = row("RecordingLocalDataPath").ToString
            Dim rtspStreamingMode As Integer = Convert.ToInt32(row("IPCameraVideoStreamingMode"))
            ' Stored modes 0, 1 and 2 pass through unchanged; larger values go through
            ' GetCameraVideoStreamingMode2FourCCValue, which yields Integer.MaxValue for anything
            ' FourCCValue does not define. The result is then cast to FourCCValue in the
            ' constructor call.
            If rtspStreamingMode > 2 Then rtspStreamingMode = DataAccess.GetCameraVideoStreamingMode2FourCCValue(rtspStreamingMode)
            Dim priority As Integer = Convert.ToInt32(row("Priority"))

            ' GetCameras builds Camera with the same argument order and the same fixed False, so a
            ' change to this constructor call must be made in both places.
            oCamera = New Camera(cameraID, cameraName, cameraNumber, captureFPS, ipAddress, httpPort, serverID, False, ipMetaType, ipUser, ipPassword, _
                                ptzPort, multiBroadcastService, ipUrlPattern, rtpPort, useMotionDetection, imageTransform, recordingLocalDataPath, _
                                CType(rtspStreamingMode, MediaShare.FourCCValue), priority)
        End If
        Return oCamera
    End Function

    ''' <summary>
    ''' Returns a collection of camera objects as a generic list.
    ''' </summary>
    ''' <param name="serverID"></param>
    ''' <param name="sort"></param>
    ''' <returns>Generic list of camera objects</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCameras(Optional ByVal serverID As Integer = 0, Optional ByVal sort As Boolean = False) As List(Of Camera)
        InitializeDatabaseConnection()
        Dim cameras As List(Of Camera) = New List(Of Camera)
        Dim sqlStr As String = String.Empty

        'Generate the SQL based on the parameters.
        If serverID = 0 Then
            ' serverID 0 means all servers, yet rows with ServerID 0 or below are still excluded;
            ' inactive cameras (Active = 0) never appear in either branch.
            If sort Then
                ' With sort the list is ordered by camera name; without it cameras are grouped by
                ' server and ordered by Priority within each server.
                sqlStr = "SELECT * FROM Cameras WHERE ServerID > 0 AND Active <> 0 ORDER BY CameraName ASC;"
            Else
                sqlStr = "SELECT * FROM Cameras WHERE ServerID > 0 AND Active <> 0 ORDER BY ServerID, Priority;"
            End If
        Else
            If sort Then
                sqlStr = "SELECT * FROM Cameras WHERE ServerID = " & serverID.ToString & " AND Active <> 0 ORDER BY CameraName ASC;"
            Else
                ' For a single server the unsorted order is Priority alone, since every row shares
                ' the same ServerID.
                sqlStr = "SELECT * FROM Cameras WHERE ServerID = " & serverID.ToString & " AND Active <> 0 ORDER BY Priority;"
            End If
        End If

        'Get the dataset and convert the rows to Camera objects.
        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)
        ' A failed query or no matching rows leaves the list empty; this method never returns
        ' Nothing.
        If Not oDataset Is Nothing AndAlso oDataset.Tables.Count > 0 AndAlso oDataset.Tables(0).Rows.Count > 0 Then
            For Each row As DataRow In oDataset.Tables(0).Rows
                Dim cameraID As Integer = Convert.ToInt32(row("CameraID"))
                Dim ipUser As String = Crypto.DecryptString(Convert.ToString(row("IPUserName")))
                Dim ipPassword As String = Crypto.DecryptString(Convert.ToString(row("IPPassword")))
                Dim ipMetaType As String = row("IPTypeKey").ToString

                Dim cameraName As String = row("CameraName").ToString
                Dim cameraNumber As Integer = Convert.ToInt32(row("CameraNumber"))
                Dim captureFPS As Double = Convert.ToDouble(row("IPCaptureFrameRate")) / 1000000
                Dim ipAddress As String = row("IPAddress").ToString
                Dim httpPort As Integer = Convert.ToInt32(row("IPHttpPort"))

                Dim camServerID As Integer = Convert.ToInt32(row("ServerID"))
                Dim ptzPort As Integer = Convert.ToInt32(row("VSPTZPort"))
                Dim multiBroadcastService As String = row("MultiBroadCastIP").ToString
                Dim ipUrlPattern As String = row("IPUrlPattern").ToString

                Dim rtpPort As Integer = Convert.ToInt32(row("RTPPort"))
                Dim useMotionDetection As Boolean = Convert.ToBoolean(row("IPUseCameraMD"))
                Dim imageTransform As Integer = Convert.ToInt32(row("ImageTransform"))
                Dim recordingLocalDataPath As String = row("RecordingLocalDataPath").ToString

                Dim rtspStreamingMode As Integer = Convert.ToInt32(row("IPCameraVideoStreamingMode"))
                ' Same streaming-mode mapping as GetCamera: 0 to 2 kept, larger values checked
                ' against FourCCValue.
                If rtspStreamingMode > 2 Then rtspStreamingMode = DataAccess.GetCameraVideoStreamingMode2FourCCValue(rtspStreamingMode)

                Dim priority As Integer = Convert.ToInt32(row("Priority"))

                Dim oCamera As Camera = New Camera(cameraID, cameraName, cameraNumber, captureFPS, ipAddress, httpPort, camServerID, False, ipMetaType, ipUser, ipPassword, _
                                  ptzPort, multiBroadcastService, ipUrlPattern, rtpPort, useMotionDetection, imageTransform, recordingLocalDataPath, _
                                  CType(rtspStreamingMode, MediaShare.FourCCValue), priority)

                ' Cameras are added in the SQL ORDER BY sequence, so the list keeps the requested
                ' sort.
                cameras.Add(oCamera)
            Next
        End If

        Return cameras
    End Function

    ''' <summary>
    ''' Returns the timeline motion breakdown array for the camera and date.
    ''' </summary>
    ''' <param name="cameraID"></param>
    ''' <param name="oDate"></param>
    ''' <returns>Array containing the timeline motion breakdown.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMotionTimeline(ByVal cameraID As Integer, ByVal oDate As Date) As Integer()
        InitializeDatabaseConnection()
        '0 - No Video
        '1 - Limited Motion
        '2 - Full Motion
        Dim timeline(1439) As Integer
        ' Filled by the stored procedure call below; each returned row marks one slot of the
        ' timeline.
        Dim ds As DataSet
        ' The procedure name leads the batch, which SQL Server runs as a procedure call without
        ' EXEC; the camera ID and the quoted date are its positional arguments.
        Dim sqlStr As String = "usp_WC_GetCameraTimeline " & cameraID & ",'" & VI.ConvertUSDateTimeString(oDate) & "'"
        ds = SQLDB.VIExecuteDateset(sqlStr, "", 0)
        If Not ds Is Nothing Then
            For Each oRow As DataRow In ds.Tables(0).Rows
                ' StartPoint is used directly as the array index, so it must fall within 0 to
                ' 1439; a row with StartPoint 600 sets timeline(600).
                Dim arrayIndex As Integer = Convert.ToInt32(oRow("StartPoint"))
                ' Every returned row marks its slot with 2; slots with no row keep Integer's
                ' default of 0.
                timeline(arrayIndex) = 2
            Next
        End If
        ' A fresh 1440-element array is returned even when the query gives Nothing, in which case
        ' every slot is 0.
        Return timeline
    End Function

    ''' <summary>
    ''' Converts the integer value into a FourCCValue. If the value is not defined within the CamerVideoStreamingMode then int.Max (Undefined) is returned.
    ''' </summary>
    ''' <param name="videoStreamingMode"></param>
    ''' <returns>FourCCValue</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCameraVideoStreamingMode2FourCCValue(ByVal videoStreamingMode As Integer) As FourCCValue
        ' Starts as Integer.MaxValue cast to FourCCValue, which is the result for any input not
        ' accepted below.
        Dim value As FourCCValue = CType(Integer.MaxValue, FourCCValue)
        'Prohibited values: 2
        If (videoStreamingMode <> 2) AndAlso System.Enum.IsDefined(GetType(FourCCValue), videoStreamingMode) Then
            ' Accepted only when the value is not 2 and Enum.IsDefined finds it among
            ' FourCCValue's members; an input of 2 yields Integer.MaxValue whether or not
            ' FourCCValue defines it.
            value = CType(videoStreamingMode, FourCCValue)
        End If
        Return value
    End Function

#End Region

#Region "Server"
    ''' <summary>
    ''' Creates a new Server object of the server indicated by the serverID parameter.
    ''' </summary>
    ''' <param name="serverID"></param>
    ''' <returns>Server object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetServer(ByVal serverID As Integer) As Server
        InitializeDatabaseConnection()
        Dim oServer As Server = Nothing
        ' The server ID is formatted straight into the query; TOP 1 limits the result to one row.
        Dim sqlStr As String = "SELECT TOP 1 * FROM Servers WHERE ServerID = " & serverID.ToString & ";"
        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)

        If Not oDataset Is Nothing AndAlso oDataset.Tables.Count > 0 AndAlso oDataset.Tables(0).Rows.Count > 0 Then
            ' The loop runs at most once because of TOP 1; with no row oServer stays Nothing.
            For Each oRow As DataRow In oDataset.Tables(0).Rows
                ' GetServers maps the same seven columns in the same order, so a change to
                ' Server's constructor must be made in both methods.
                oServer = New Server(Convert.ToInt32(oRow("ServerID")), _
                                     Convert.ToString(oRow("ServerName")), _
                                     Convert.ToBoolean(oRow("SecurityEnabled")), _
                                     Convert.ToString(oRow("IPAddress")), _
                                     Convert.ToInt32(oRow("DefaultPort")), _
                                     Convert.ToInt32(oRow("CommandPort")), _
                                     Convert.ToString(oRow("LocalDataPath")))
            Next
        End If

        Return oServer
    End Function

    ''' <summary>
    ''' Creates a collection of SystemLog objects as a generic list.
    ''' </summary>
    ''' <param name="serverID"></param>
    ''' <param name="unixStartTime"></param>
    ''' <param name="unixEndTime"></param>
    ''' <returns>Generic list of system log entries.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSystemLog(Optional ByVal serverID As Integer = 0, Optional ByVal unixStartTime As Long = 0, Optional ByVal unixEndTime As Long = 0) As List(Of SystemLog)
        InitializeDatabaseConnection()
        Dim logs As List(Of SystemLog) = New List(Of SystemLog)
        Dim sqlStr As StringBuilder = New StringBuilder

        ' Unix seconds are added to 1970-01-01 as in GetAlarmsByTimeRange. When either time is
        ' given, only entries with LogTime between them (both bounds inclusive) are returned.
        sqlStr.AppendLine("DECLARE @StartTime datetime;")
        sqlStr.AppendLine("DECLARE @EndTime datetime;")
        ' A time of 0 gives exactly 1970-01-01 00:00:00, and 3600 gives one hour later.
        sqlStr.AppendLine("SET @StartTime = DATEADD(S, " & unixStartTime.ToString & ", '1970-01-01');")
        sqlStr.AppendLine("SET @EndTime = DATEADD(S, " & unixEndTime.ToString & ", '1970-01-01');")
        sqlStr.AppendLine("SET NOCOUNT ON;")
        ' At most 5000 rows are returned, and with ORDER BY LogTime DESC these are the newest 5000
        ' matching entries.
        sqlStr.Append("SELECT TOP 5000 * FROM System_Log")
        ' serverID 0 or below adds no server filter.
        If serverID > 0 Then sqlStr.Append(" WHERE ServerID = " & serverID.ToString)
        ' The time clause is added when either bound is nonzero, joined with AND or WHERE
        ' depending on whether the server clause came first. A bound left at 0 stays at the epoch,
        ' so start 1000 with end 0 gives @StartTime later than @EndTime and no row can match.
        If unixStartTime <> 0 OrElse unixEndTime <> 0 Then sqlStr.Append(If(serverID > 0, " AND", " WHERE") & " LogTime >= @StartTime AND LogTime <= @EndTime")
        sqlStr.Append(" ORDER BY LogTime DESC;")

        Dim oLog As SystemLog = Nothing
        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr.ToString, "", 0)

        If Not oDataset Is Nothing AndAlso oDataset.Tables.Count > 0 AndAlso oDataset.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDataset.Tables(0).Rows
                ' SystemLogID is the only column read as Int64; a DBNull in any Convert.ToInt32
                ' column throws and aborts the whole call.
                oLog = New SystemLog(Convert.ToInt64(oRow("SystemLogID")), _
                                     Convert.ToInt32(oRow("ServerID")), _
                                     Convert.ToInt32(oRow("CameraID")), _
                                     Convert.ToInt32(oRow("ErrorCount")), _
                                     Convert.ToDateTime(oRow("LogTime")), _
                                     Convert.ToInt32(oRow("ApplicationID")), _
                                     Convert.ToInt32(oRow("LogType")), _
                                     oRow("Component").ToString, _
                                     Convert.ToInt32(oRow("Line")), _
                                     oRow("LogMsg").ToString)
                logs.Add(oLog)
            Next
        End If

        ' An empty list, not Nothing, is returned when no entries match.
        Return logs
    End Function

    ''' <summary>
    ''' Creates a collection of Server objects as a generic list.
    ''' </summary>
    ''' <param name="sort"></param>
    ''' <returns>Generic list of servers.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetServers(Optional ByVal sort As Boolean = False) As List(Of Server)
        InitializeDatabaseConnection()
        Dim servers As List(Of Server) = New List(Of Server)
        Dim sqlStr As String
        Dim oServer As Server

        'Get the dataset and convert the rows to server objects.
        If sort Then
            ' Only active servers are returned; sort orders them by ServerName, otherwise no ORDER
            ' BY is given and the database's own order applies.
            sqlStr = "SELECT * FROM Servers WHERE Active <> 0 ORDER BY ServerName ASC;"
        Else
            sqlStr = "SELECT * FROM Servers WHERE Active <> 0;"
        End If

        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)

        If Not oDataset Is Nothing AndAlso oDataset.Tables.Count > 0 AndAlso oDataset.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDataset.Tables(0).Rows
                oServer = New Server(Convert.ToInt32(oRow("ServerID")), _
                                     Convert.ToString(oRow("ServerName")), _
                                     Convert.ToBoolean(oRow("SecurityEnabled")), _
                                     Convert.ToString(oRow("IPAddress")), _
                                     Convert.ToInt32(oRow("DefaultPort")), _
                                     Convert.ToInt32(oRow("CommandPort")), _
                                     Convert.ToString(oRow("LocalDataPath")))
                ' Servers are added in query order, so a sorted request yields a name-sorted list.
                servers.Add(oServer)
            Next
        End If
        Return servers
    End Function

    ''' <summary>
    ''' Creates a collection of NetworkProfile objects as a generic list.
    ''' </summary>
    ''' <param name="serverID"></param>
    ''' <returns>List of network profiles </returns>
    ''' <remarks></remarks>
    Public Shared Function GetServerProfiles(ByVal serverID As Integer) As List(Of NetworkProfile)
        InitializeDatabaseConnection()
        Dim profiles As List(Of NetworkProfile) = New List(Of NetworkProfile)

        Dim sqlStr As StringBuilder = New StringBuilder
        ' The join yields one row per WA_Location linked to this server through
        ' WA_Location_Server, each carrying that link's own IP and ports.
        sqlStr.Append("SELECT WA_Location.LocationID, WA_Location.LocationName, ")
        ' WA_IP is aliased to ServerIP, the column name read below.
        sqlStr.Append("WA_Location.LocationFPS, WA_Location_Server.ServerID, WA_Location_Server.WA_IP AS ServerIP, ")
        sqlStr.Append("WA_Location_Server.DefaultPort, WA_Location_Server.CommandPort ")
        sqlStr.Append("FROM WA_Location INNER JOIN ")
        sqlStr.Append("WA_Location_Server ON WA_Location.LocationID = WA_Location_Server.LocationID ")
        sqlStr.Append("WHERE WA_Location_Server.ServerID = " & serverID.ToString & " ")
        ' Rows come ordered by LocationID, so the first profile in the list is the linked location
        ' with the lowest ID.
        sqlStr.Append("ORDER BY WA_Location.LocationID")

        Dim oDS As DataSet = SQLDB.VIExecuteDatesetE(sqlStr.ToString, "", 0)

        If Not oDS Is Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim profileID As Integer = Convert.ToInt32(oRow("LocationID"))
                Dim profileName As String = Convert.ToString(oRow("LocationName"))
                Dim profileFPS As Integer = Convert.ToInt32(oRow("LocationFPS"))
                Dim serverIP As String = Convert.ToString(oRow("ServerIP"))
                Dim defaultPort As Integer = Convert.ToInt32(oRow("DefaultPort"))
                Dim commandPort As Integer = Convert.ToInt32(oRow("CommandPort"))

                Dim oNetworkProfile As NetworkProfile = New NetworkProfile(profileID, _
                                                                           profileName, _
                                                                           profileFPS, _
                                                                           serverIP, _
                                                                           defaultPort, _
                                                                           commandPort)
                ' A server with no linked locations yields an empty list.
                profiles.Add(oNetworkProfile)
            Next
        End If

        Return profiles
    End Function

#End Region

#Region "Video Files"
    ''' <summary>
    ''' Returns a document object based on the unique identifier as the parameter
    ''' </summary>
    ''' <param name="fileID"></param>
    ''' <returns>VideoFile object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetVideoFile(ByVal fileID As Integer) As VideoFile
        Dim file As VideoFile
        ' fileID 0 returns Nothing without touching the cache or database; otherwise the cache is
        ' checked under "VF_" plus the ID, the same key CacheVideoFile writes.
        If fileID = 0 Then Return Nothing Else file = DirectCast(_MemoryCache.Get(String.Concat("VF_", fileID.ToString), Nothing), VideoFile)
        If file Is Nothing Then
            ' Queried only on a cache miss; TOP 1 means the loop below builds at most one
            ' VideoFile.
            Dim ds As DataSet = SQLDB.VIExecuteDatesetE("SELECT TOP 1 * FROM VideoFiles WHERE FileID = " & fileID.ToString & ";", "", 0)
            If Not ds Is Nothing Then
                For Each oRow As DataRow In ds.Tables(0).Rows
                    Dim fileName As String = oRow("FileName").ToString
                    Dim serverID As Integer = Convert.ToInt32(oRow("ServerID"))
                    Dim cameraID As Integer = Convert.ToInt32(oRow("CameraID"))
                    Dim totalFrames As Integer = Convert.ToInt32(oRow("TotalFrames"))
                    Dim startTime As Date = Convert.ToDateTime(oRow("StartTime"))
                    Dim endtime As Date = Convert.ToDateTime(oRow("EndTime"))
                    file = New VideoFile(fileID, fileName, serverID, cameraID, totalFrames, startTime, endtime)
                Next
            End If
        End If
        ' Runs on both paths: a cache hit is stored again, restarting its sliding expiration, and
        ' a miss that found nothing passes Nothing, which CacheVideoFile ignores.
        CacheVideoFile(file)
        Return file
    End Function

    ''' <summary>
    ''' Creates a new Videofiles object which contains a collection of VideoFile objects. If camera is passed as a parameter, then the list of files is for that camera.
    ''' </summary>
    ''' <param name="cameraID"></param>
    ''' <param name="numRows"></param>
    ''' <returns>A VideoFiles object.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetVideoFiles(ByVal cameraID As Integer, Optional ByVal numRows As Integer = 5000) As List(Of VideoFile)
        InitializeDatabaseConnection()
        Dim files As List(Of VideoFile) = New List(Of VideoFile)
        Dim sqlStr As String = String.Empty

        'Generate the SQL based on the parameters.
        If cameraID = 0 Then
            ' cameraID 0 means every camera; both branches put the newest files by FileID first,
            ' so numRows 10 returns the ten highest FileIDs.
            sqlStr = String.Format("SELECT TOP {0} * FROM VideoFiles ORDER BY FileID DESC", numRows.ToString)
        Else
            sqlStr = String.Format("SELECT TOP {0} * FROM VideoFiles WHERE CameraID = {1} ORDER BY FileID DESC", numRows.ToString, cameraID.ToString)
        End If

        'Get the dataset and convert the rows to VideoFile objects.
        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)

        If Not oDataset Is Nothing Then
            For Each oRow As DataRow In oDataset.Tables(0).Rows
                Dim fileID As Integer = Convert.ToInt32(oRow("FileID"))
                Dim fileName As String = oRow("FileName").ToString
                Dim serverID As Integer = Convert.ToInt32(oRow("ServerID"))
                Dim camID As Integer = Convert.ToInt32(oRow("CameraID"))
                Dim totalFrames As Integer = Convert.ToInt32(oRow("TotalFrames"))
                Dim startTime As Date = Convert.ToDateTime(oRow("StartTime"))
                Dim endtime As Date = Convert.ToDateTime(oRow("EndTime"))

                Dim oFile As VideoFile = New VideoFile(fileID, fileName, serverID, camID, totalFrames, startTime, endtime)
                files.Add(oFile)
                ' Every listed file is also cached, so a later GetVideoFile for any of them skips
                ' the database until ten minutes pass without use.
                CacheVideoFile(oFile)
            Next
        End If

        Return files
    End Function

    ''' <summary>
    ''' Returns a document object based on the camera id and date
    ''' </summary>
    ''' <param name="cameraID"></param>
    ''' <param name="year"></param>
    ''' <param name="month"></param>
    ''' <param name="day"></param>
    ''' <returns>VideoFile object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetVideoFilesByDate(cameraID As Integer, year As Integer, month As Integer, day As Integer) As List(Of VideoFile)
        ' Covers 00:00:00 through 23:59:59 of that day; an impossible year, month and day
        ' combination makes the Date constructor throw ArgumentOutOfRangeException.
        Dim startTime As Date = New Date(year, month, day, 0, 0, 0)
        Dim endTime As Date = New Date(year, month, day, 23, 59, 59)
        ' Always capped at 5000 files, and because the range query matches by overlap, a file that
        ' began the previous evening and ran past midnight is included.
        Return DataAccess.GetVideoFilesByTimeRange(cameraID, startTime, endTime, 5000)
    End Function

    ''' <summary>
    ''' Creates a new Videofiles object which contains a collection of VideoFile objects. If camera is passed as a parameter, then the list of files is filtered.
    ''' </summary>
    ''' <param name="cameraID"></param>
    ''' <param name="startTime"></param>
    ''' <param name="endTime"></param>
    ''' <param name="numRows"></param>
    ''' <returns>A VideoFiles object.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetVideoFilesByTimeRange(ByVal cameraID As Integer, ByVal startTime As Date, ByVal endTime As Date, Optional ByVal numRows As Integer = 5000) As List(Of VideoFile)
        InitializeDatabaseConnection()
        Dim files As List(Of VideoFile) = New List(Of VideoFile)

        Dim sqlStr As StringBuilder = New StringBuilder
        ' SET DATEFORMAT mdy makes SQL Server read the cast strings below as month-day-year when
        ' the text is ambiguous, so it has to come before the CASTs.
        sqlStr.AppendLine("SET DATEFORMAT mdy;")
        sqlStr.AppendLine("DECLARE @CameraID int;")
        sqlStr.AppendLine("DECLARE @StartTime datetime;")
        sqlStr.AppendLine("DECLARE @EndTime datetime;")
        sqlStr.AppendLine("SET @CameraID = " & cameraID.ToString & ";")
        ' Both bounds go through Utilities.GetFormattedDate and are cast to datetime inside the
        ' batch.
        sqlStr.AppendLine("SET @StartTime = CAST('" & Utilities.GetFormattedDate(startTime) & "' AS DATETIME);")
        sqlStr.AppendLine("SET @EndTime = CAST('" & Utilities.GetFormattedDate(endTime) & "' AS DATETIME);")
        sqlStr.AppendLine("SET NOCOUNT ON;")

        'Generate the SQL based on the parameters.
        If cameraID = 0 Then
            ' The four BETWEEN tests together select every file whose span overlaps the range: it
            ' starts inside it, ends inside it, or contains either end. For a 10:00 to 11:00
            ' range, a 09:50 to 10:10 file matches through EndTime and a 09:00 to 12:00 file
            ' through @StartTime. Without a camera rows are ordered by FileID.
            sqlStr.AppendLine(String.Format("SELECT TOP {0} * FROM VideoFiles WHERE ((StartTime BETWEEN @StartTime AND @EndTime) OR (EndTime BETWEEN @StartTime AND @EndTime) OR (@StartTime BETWEEN StartTime AND EndTime) OR (@EndTime BETWEEN StartTime AND EndTime)) ORDER BY FileID ASC;", numRows))
        Else
            ' The camera ID is concatenated into the text before String.Format runs, so only {0}
            ' (numRows) is substituted; with a camera the rows are ordered by StartTime.
            sqlStr.AppendLine(String.Format("SELECT TOP {0} * FROM VideoFiles WHERE CameraID = " & cameraID.ToString & " AND ((StartTime BETWEEN @StartTime AND @EndTime) OR (EndTime BETWEEN @StartTime AND @EndTime) OR (@StartTime BETWEEN StartTime AND EndTime) OR (@EndTime BETWEEN StartTime AND EndTime)) ORDER BY StartTime ASC;", numRows))
        End If

        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr.ToString, "", 0)
        If Not oDataset Is Nothing Then
            For Each oRow As DataRow In oDataset.Tables(0).Rows
                Dim fileID As Integer = Convert.ToInt32(oRow("FileID"))
                Dim fileName As String = oRow("FileName").ToString
                Dim serverID As Integer = Convert.ToInt32(oRow("ServerID"))
                Dim totalFrames As Integer = Convert.ToInt32(oRow("TotalFrames"))
                Dim oFile As VideoFile = New VideoFile(fileID, fileName, serverID, Convert.ToInt32(oRow("CameraID")), totalFrames, Convert.ToDateTime(oRow("StartTime")), Convert.ToDateTime(oRow("EndTime")))
                files.Add(oFile)
                ' Every file in the range is cached as it is built, as in GetVideoFiles.
                CacheVideoFile(oFile)
            Next
        End If

        Return files
    End Function

    ''' <summary>
    ''' Get the next Document based on the camera and document ids of the current object.
    ''' </summary>
    ''' <param name="cameraID"></param>
    ''' <param name="fileID"></param>
    ''' <returns>Next Document object of Nothing if no next document exists.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetNextVideoFile(ByVal cameraID As Integer, ByVal fileID As Integer) As VideoFile
        Dim oFile As VideoFile = Nothing
        ' The next file is the smallest FileID above the given one for the same camera: with files
        ' 5, 8 and 12, fileID 8 gives 12, and an absent fileID 6 still gives 8.
        Dim sqlStr As String = String.Format("SELECT TOP 1 * FROM VideoFiles WHERE CameraID = {0} AND FileID > {1} ORDER BY FileID ASC;", cameraID.ToString, fileID.ToString)
        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)

        If Not oDataset Is Nothing Then
            For Each oRow As DataRow In oDataset.Tables(0).Rows
                Dim nextFileID As Integer = Convert.ToInt32(oRow("FileID"))
                Dim fileName As String = oRow("FileName").ToString
                Dim serverID As Integer = Convert.ToInt32(oRow("ServerID"))
                Dim totalFrames As Integer = Convert.ToInt32(oRow("TotalFrames"))
                Dim startTime As Date = Convert.ToDateTime(oRow("StartTime"))
                Dim endTime As Date = Convert.ToDateTime(oRow("EndTime"))

                ' The VideoFile takes cameraID from the argument rather than the row; they agree
                ' because the query filters on it.
                oFile = New VideoFile(nextFileID, fileName, serverID, cameraID, totalFrames, startTime, endTime)
            Next
            ' With no next file oFile is still Nothing here, which CacheVideoFile ignores, and
            ' Nothing is returned.
            CacheVideoFile(oFile)
        End If

        Return oFile
    End Function

    ''' <summary>
    ''' Get the previous Document based on the camera and document ids of the current object.
    ''' </summary>
    ''' <param name="cameraID"></param>
    ''' <param name="fileID"></param>
    ''' <returns>Previous Document object of Nothing if no previous document exists.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPreviousVideoFile(ByVal cameraID As Integer, ByVal fileID As Integer) As VideoFile
        Dim oFile As VideoFile = Nothing
        ' Mirror of GetNextVideoFile: the largest FileID below the given one, so with files 5, 8
        ' and 12, fileID 8 gives 5.
        Dim sqlStr As String = String.Format("SELECT TOP 1 * FROM VideoFiles WHERE CameraID = {0} AND FileID < {1} ORDER BY FileID DESC;", cameraID.ToString, fileID.ToString)
        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)

        If Not oDataset Is Nothing Then
            For Each oRow As DataRow In oDataset.Tables(0).Rows
                Dim previousFileID As Integer = Convert.ToInt32(oRow("FileID"))
                Dim fileName As String = oRow("FileName").ToString
                Dim serverID As Integer = Convert.ToInt32(oRow("ServerID"))
                Dim totalFrames As Integer = Convert.ToInt32(oRow("TotalFrames"))
                Dim startTime As Date = Convert.ToDateTime(oRow("StartTime"))
                Dim endTime As Date = Convert.ToDateTime(oRow("EndTime"))

                oFile = New VideoFile(previousFileID, fileName, serverID, cameraID, totalFrames, startTime, endTime)
            Next
            ' Nothing is passed through harmlessly when no earlier file exists.
            CacheVideoFile(oFile)
        End If

        Return oFile
    End Function
#End Region

#Region "Alarm"
    ''' <summary>
    ''' Alarms are VideoFilesLog rows keyed by LogID, with camera and server IDs taken from the
    ''' oCameraID and oServerID columns; Nothing is returned when no row has that ID.
    ''' </summary>
    Public Shared Function GetAlarm(ByVal alarmID As Integer) As Alarm
        InitializeDatabaseConnection()
        Dim oAlarm As Alarm = Nothing
        ' TOP 1 means the loop below runs at most once.
        Dim ds As DataSet = SQLDB.VIExecuteDatesetE(String.Format("SELECT TOP 1 * FROM VideoFilesLog WHERE LogID = {0};", alarmID.ToString), "", 0)
        If Not ds Is Nothing Then
            For Each oRow As DataRow In ds.Tables(0).Rows
                Dim id As Integer = Convert.ToInt32(oRow("LogID"))
                Dim fileID As Integer = Convert.ToInt32(oRow("FileID"))
                Dim cameraID As Integer = Convert.ToInt32(oRow("oCameraID"))
                Dim serverID As Integer = Convert.ToInt32(oRow("oServerID"))
                Dim alarmTypeID As Integer = Convert.ToInt32(oRow("LogTypeID"))
                Dim startFrame As Integer = Convert.ToInt32(oRow("StartFrame"))
                Dim keyFrame As Integer = Convert.ToInt32(oRow("KeyFrame"))
                Dim endFrame As Integer = Convert.ToInt32(oRow("EndFrame"))
                Dim startTime As Date = Convert.ToDateTime(oRow("StartTime"))
                Dim keytime As Date = Convert.ToDateTime(oRow("KeyTime"))
                Dim endtime As Date = Convert.ToDateTime(oRow("EndTime"))

                ' The Alarm constructor takes the three times before the three frame numbers, the
                ' reverse of the order they are read above.
                oAlarm = New Alarm(id, fileID, cameraID, serverID, alarmTypeID, startTime, keytime, endtime, startFrame, keyFrame, endFrame)
            Next
        End If
        Return oAlarm
    End Function

    ''' <summary>
    ''' Creates a new Alarms object which contains a collection of Alarm objects. If a camera is passed as a parameter, then the list of alarms is for that camera.
    ''' </summary>
    ''' <param name="cameraID"></param>
    ''' <param name="numRows"></param>
    ''' <returns>An Alarms object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAlarms(ByVal cameraID As Integer, Optional ByVal numRows As Integer = 5000) As List(Of Alarm)
        InitializeDatabaseConnection()
        Dim alarms As List(Of Alarm) = New List(Of Alarm)
        Dim sqlStr As String

        'Generate the SQL based on the parameters.
        If cameraID = 0 Then
            ' Newest alarms first by StartTime; numRows caps the count and cameraID 0 drops the
            ' camera filter.
            sqlStr = String.Format("SELECT TOP {0} * FROM VideoFilesLog ORDER BY StartTime DESC", numRows.ToString)
        Else
            sqlStr = String.Format("SELECT TOP {0} * FROM VideoFilesLog WHERE oCameraID = {1} ORDER BY StartTime DESC", numRows.ToString, cameraID.ToString)
        End If

        'Get the dataset and convert the rows to Alarm objects.
        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)
        If Not oDataset Is Nothing Then
            For Each oRow As DataRow In oDataset.Tables(0).Rows
                Dim logID As Integer = Convert.ToInt32(oRow("LogID"))
                Dim fileID As Integer = Convert.ToInt32(oRow("FileID"))
                Dim camID As Integer = Convert.ToInt32(oRow("oCameraID"))
                Dim serverID As Integer = Convert.ToInt32(oRow("oServerID"))
                Dim logTypeID As Integer = Convert.ToInt32(oRow("LogTypeID"))
                Dim startFrame As Integer = Convert.ToInt32(oRow("StartFrame"))
                Dim keyFrame As Integer = Convert.ToInt32(oRow("KeyFrame"))
                Dim endFrame As Integer = Convert.ToInt32(oRow("EndFrame"))
                Dim startTime As Date = Convert.ToDateTime(oRow("StartTime"))
                Dim keyFrameTime As Date = Convert.ToDateTime(oRow("KeyTime"))
                Dim endTime As Date = Convert.ToDateTime(oRow("EndTime"))

                ' Same argument order as GetAlarm: times before frame numbers.
                Dim oAlarm As Alarm = New Alarm(logID, fileID, camID, serverID, logTypeID, startTime, keyFrameTime, endTime, startFrame, keyFrame, endFrame)
                alarms.Add(oAlarm)
            Next
        End If

        ' An empty list is returned when nothing matches.
        Return alarms
    End Function

    ''' <summary>
    ''' Creates a new Alarms object which contains a collection of Alarm objects. If a camera is passed as a parameter, then the list of alarms is filtered for that camera.
    ''' </summary>
    ''' <param name="cameraID"></param>
    ''' <param name="numRows"></param>
    ''' <returns>An Alarms object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAlarmsByTimeRange(ByVal cameraID As Integer, ByVal unixStartTime As Long, ByVal unixEndTime As Long, Optional ByVal numRows As Integer = 5000) As List(Of Alarm)
        InitializeDatabaseConnection()
        Dim alarms As List(Of Alarm) = New List(Of Alarm)
        Dim sqlStr As StringBuilder = New StringBuilder
        sqlStr.AppendLine("DECLARE @CameraID int;")
        sqlStr.AppendLine("DECLARE @StartTime datetime;")
        sqlStr.AppendLine("DECLARE @EndTime datetime;")
        sqlStr.AppendLine("SET @CameraID = " & cameraID.ToString & ";")
        ' Both bounds always apply and are inclusive; start 3600 and end 7200 select alarms
        ' starting from one to two hours after 1970-01-01 00:00:00, both ends included.
        sqlStr.AppendLine("SET @StartTime = DATEADD(S, " & unixStartTime.ToString & ", '1970-01-01');")
        sqlStr.AppendLine("SET @EndTime = DATEADD(S, " & unixEndTime.ToString & ", '1970-01-01');")
        sqlStr.AppendLine("SET NOCOUNT ON;")

        'Generate the SQL based on the parameters.
        If cameraID = 0 Then
            ' Oldest first within the window, unlike GetAlarms, so when more than numRows alarms
            ' match, the earliest numRows are returned.
            sqlStr.AppendLine(String.Format("SELECT TOP {0} * FROM VideoFilesLog WHERE StartTime >= @StartTime AND StartTime <= @EndTime ORDER BY StartTime ASC;", numRows))
        Else
            sqlStr.AppendLine(String.Format("SELECT TOP {0} * FROM VideoFilesLog WHERE oCameraID = {1} AND StartTime >= @StartTime AND StartTime <= @EndTime ORDER BY StartTime ASC;", numRows, cameraID))
        End If

        'Get the dataset and convert the rows to Alarm objects.
        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr.ToString, "", 0)
        If Not oDataset Is Nothing Then
            For Each oRow As DataRow In oDataset.Tables(0).Rows
                Dim logID As Integer = Convert.ToInt32(oRow("LogID"))
                Dim fileID As Integer = Convert.ToInt32(oRow("FileID"))
                Dim camID As Integer = Convert.ToInt32(oRow("oCameraID"))
                Dim serverID As Integer = Convert.ToInt32(oRow("oServerID"))
                Dim logTypeID As Integer = Convert.ToInt32(oRow("LogTypeID"))
                Dim startFrame As Integer = Convert.ToInt32(oRow("StartFrame"))
                Dim keyFrame As Integer = Convert.ToInt32(oRow("KeyFrame"))
                Dim endFrame As Integer = Convert.ToInt32(oRow("EndFrame"))
                Dim startTime As Date = Convert.ToDateTime(oRow("StartTime"))
                Dim keyFrameTime As Date = Convert.ToDateTime(oRow("KeyTime"))
                Dim endTime As Date = Convert.ToDateTime(oRow("EndTime"))

                Dim oAlarm As Alarm = New Alarm(logID, fileID, camID, serverID, logTypeID, startTime, keyFrameTime, endTime, startFrame, keyFrame, endFrame)
                alarms.Add(oAlarm)
            Next
        End If

        Return alarms
    End Function

#End Region

#Region "Facility Map"

    Public Shared Function GetFacilityMap(ByVal id As Integer) As FacilityMap
        InitializeDatabaseConnection()
        Dim map As FacilityMap = Nothing
        ' The ID is formatted straight into the query; TOP 1 limits the result to one map.
        Dim sqlStr As String = String.Format("SELECT TOP 1 * FROM FM_FacilityMap WHERE FaciMapID = {0};", id)
        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)

        If Not oDataset Is Nothing AndAlso oDataset.Tables.Count > 0 AndAlso oDataset.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDataset.Tables(0).Rows
                Dim faciMapID As Integer = Convert.ToInt32(oRow("FaciMapID"))
                Dim facilityName As String = oRow("FacilityName").ToString
                Dim serverID As Integer = Convert.ToInt32(oRow("ServerID"))
                Dim mapWidth As Integer = Convert.ToInt32(oRow("Width"))
                Dim mapHeight As Integer = Convert.ToInt32(oRow("Height"))
                ' MapData is cast directly to a Byte array, so a DBNull in that column makes
                ' DirectCast throw InvalidCastException.
                Dim mapData() As Byte = DirectCast(oRow("MapData"), Byte())

                'The profileID is always zero at this time unless we pull in the Profile support for the web client
                map = New FacilityMap(faciMapID, facilityName, mapData, mapHeight, mapWidth, serverID, 0)
            Next
        End If
        ' Nothing when no map has that ID.
        Return map
    End Function

    Public Shared Function GetFacilityMaps(ByVal profileID As Integer, Optional ByVal serverID As Integer = 0, Optional ByVal sortOrder As Integer = 0) As ConcurrentDictionary(Of Integer, FacilityMap)
        InitializeDatabaseConnection()
        Dim myMaps As New ConcurrentDictionary(Of Integer, FacilityMap)
        Dim sqlStr As String = String.Empty

        'Generate the SQL based on the parameters.
        If serverID = 0 Then
            ' sortOrder 1 sorts by name ascending, 2 by name descending, and any other value uses
            ' DisplayOrder; serverID 0 spans every server.
            If sortOrder = 1 Then
                sqlStr = "SELECT * FROM FM_FacilityMap ORDER BY FacilityName ASC;"
            ElseIf sortOrder = 2 Then
                sqlStr = "SELECT * FROM FM_FacilityMap ORDER BY FacilityName DESC;"
            Else
                sqlStr = "SELECT * FROM FM_FacilityMap ORDER BY DisplayOrder;"
            End If
        Else
            If sortOrder = 1 Then
                sqlStr = "SELECT * FROM FM_FacilityMap WHERE ServerID = " & serverID.ToString & " ORDER BY FacilityName ASC;"
            ElseIf sortOrder = 2 Then
                sqlStr = "SELECT * FROM FM_FacilityMap WHERE ServerID = " & serverID.ToString & " ORDER BY FacilityName DESC;"
            Else
                ' With a server filter the default order is ServerID then DisplayOrder, which for
                ' one server amounts to DisplayOrder alone.
                sqlStr = "SELECT * FROM FM_FacilityMap WHERE ServerID = " & serverID.ToString & " ORDER BY ServerID, DisplayOrder;"
            End If
        End If

        Dim oDataset As DataSet = SQLDB.VIExecuteDateset(sqlStr, "", 0)
        If Not oDataset Is Nothing AndAlso oDataset.Tables.Count > 0 AndAlso oDataset.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDataset.Tables(0).Rows
                Dim faciMapID As Integer = Convert.ToInt32(oRow("FaciMapID"))
                Dim facilityName As String = oRow("FacilityName").ToString
                Dim oServerID As Integer = Convert.ToInt32(oRow("ServerID"))
                Dim mapWidth As Integer = Convert.ToInt32(oRow("Width"))
                Dim mapHeight As Integer = Convert.ToInt32(oRow("Height"))
                Dim mapData() As Byte = DirectCast(oRow("MapData"), Byte())

                ' Unlike GetFacilityMap, the caller's profileID is stored on each map; it does not
                ' filter the query.
                Dim oMap As FacilityMap = New FacilityMap(faciMapID, facilityName, mapData, mapHeight, mapWidth, oServerID, profileID)
                ' Keyed by FaciMapID; TryAdd keeps the first map if an ID repeats.
                myMaps.TryAdd(faciMapID, oMap)
            Next
        End If

        Return myMaps
    End Function

    Public Shared Function GetFacilityMapItems(ByVal facilityMapID As Integer) As ConcurrentDictionary(Of Integer, FacilityMapItem)
        InitializeDatabaseConnection()
        Dim facilityMapItems As New ConcurrentDictionary(Of Integer, FacilityMapItem)
        Dim sqlStr As String = String.Empty

        ' Items belong to a single facility map and are read in DisplayOrder.
        sqlStr = "SELECT * FROM FM_FacilityMapItems WHERE FaciMapID = " & facilityMapID.ToString & " ORDER BY DisplayOrder;"

        Dim oDS As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)
        If Not oDS Is Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim itemID As Integer = Convert.ToInt32(oRow("ItemID"))
                Dim facilityMapIDValue As Integer = Convert.ToInt32(oRow("FaciMapID"))
                Dim linkID As Integer = Convert.ToInt32(oRow("LinkID"))
                Dim linkType As Integer = Convert.ToInt32(oRow("iLinkType"))
                Dim iX As Integer = Convert.ToInt32(oRow("iX"))
                Dim iY As Integer = Convert.ToInt32(oRow("iY"))
                Dim iDirection As Integer = Convert.ToInt32(oRow("iDirection"))
                Dim iLength As Integer = Convert.ToInt32(oRow("iLength"))
                Dim itemData As String = oRow("strData").ToString

                Dim points As String = String.Empty
                ' Coordinates is read only when the result has such a column, so the method works
                ' whether or not the table includes it.
                If (oDS.Tables(0).Columns.Contains("Coordinates")) Then points = oRow("Coordinates").ToString
                ' A missing or blank Coordinates value falls back to X, Y, direction and length
                ' joined by commas, so iX 10, iY 20, iDirection 90 and iLength 5 give
                ' "10,20,90,5".
                If (points Is Nothing) OrElse points.Trim = String.Empty Then points = iX.ToString & "," & iY.ToString & "," & iDirection.ToString & "," & iLength.ToString
                Dim myFacilityMapItem = New FacilityMapItem(itemID, facilityMapIDValue, linkID, linkType, iX, iY, iDirection, iLength, itemData, points)
                ' Keyed by ItemID; TryAdd keeps the first item if an ID repeats.
                facilityMapItems.TryAdd(itemID, myFacilityMapItem)
            Next
        End If
        Return facilityMapItems
    End Function

#End Region

#Region "View Layouts"

    Public Shared Function GetLayouts(Optional ByVal serverID As Integer = 0, Optional ByVal sortOrder As Integer = 0) As ConcurrentDictionary(Of Integer, Layout)
        InitializeDatabaseConnection()
        Dim layouts As New ConcurrentDictionary(Of Integer, Layout)
        Dim sqlStr As String = String.Empty

        'Generate the SQL based on the parameters.
        If serverID = 0 Then
            ' sortOrder applies only when serverID is 0: 1 is Name ascending, 2 is descending,
            ' anything else Priority; a server filter always orders by Priority.
            If sortOrder = 1 Then
                sqlStr = "SELECT * FROM Layout ORDER By [Name] ASC;"
            ElseIf sortOrder = 2 Then
                sqlStr = "SELECT * FROM Layout ORDER By [Name] DESC;"
            Else
                sqlStr = "SELECT * FROM Layout ORDER By Priority;"
            End If
        Else
            sqlStr = "SELECT * FROM Layout WHERE ServerID = " & serverID.ToString & " ORDER BY Priority;"
        End If

        'Get the dataset and convert the rows to Layout objects.
        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)
        If Not oDataset Is Nothing AndAlso oDataset.Tables.Count > 0 AndAlso oDataset.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDataset.Tables(0).Rows

                Dim layoutID As Integer = Convert.ToInt32(oRow("LayoutID"))
                Dim layoutServerID As Integer = Convert.ToInt32(oRow("ServerID"))
                Dim layoutType As Integer = Convert.ToInt32(oRow("LayoutType"))
                Dim name As String = oRow("Name").ToString
                Dim description As String = oRow("Description").ToString
                ' CameraList is handed to Layout as the stored text, without parsing.
                Dim cameraList As String = oRow("CameraList").ToString

                Dim layoutDefault As Integer = Convert.ToInt32(oRow("LayoutDefault"))
                Dim systemDefault As Integer = Convert.ToInt32(oRow("SystemDefault"))

                Dim oLayout As Layout = New Layout(layoutID, layoutServerID, name, layoutType, cameraList, description)
                ' Keyed by LayoutID; a repeated ID keeps the first row.
                layouts.TryAdd(layoutID, oLayout)
            Next
        End If

        Return layouts
    End Function

    Public Shared Function GetLayoutsByLayoutGroupID(layoutGroupID As Integer) As ConcurrentDictionary(Of Integer, Layout)
        InitializeDatabaseConnection()
        Dim layouts As New ConcurrentDictionary(Of Integer, Layout)
        ' Layouts are tied to a group through LayoutMapping; a layout mapped to the group twice is
        ' added once, since TryAdd keeps the first row per LayoutID.
        Dim sqlStr As String = "SELECT dbo.Layout.* FROM dbo.Layout INNER JOIN dbo.LayoutMapping ON dbo.Layout.LayoutID = dbo.LayoutMapping.LayoutID WHERE  (dbo.LayoutMapping.LayoutGroupID = " & layoutGroupID.ToString & ");"

        'Get the dataset and convert the rows to Layout objects.
        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)
        If Not oDataset Is Nothing AndAlso oDataset.Tables.Count > 0 AndAlso oDataset.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDataset.Tables(0).Rows

                ' Rows map to Layout exactly as in GetLayouts.
                Dim layoutID As Integer = Convert.ToInt32(oRow("LayoutID"))
                Dim layoutServerID As Integer = Convert.ToInt32(oRow("ServerID"))
                Dim layoutType As Integer = Convert.ToInt32(oRow("LayoutType"))
                Dim name As String = oRow("Name").ToString
                Dim description As String = oRow("Description").ToString
                Dim cameraList As String = oRow("CameraList").ToString

                Dim layoutDefault As Integer = Convert.ToInt32(oRow("LayoutDefault"))
                Dim systemDefault As Integer = Convert.ToInt32(oRow("SystemDefault"))

                Dim oLayout As Layout = New Layout(layoutID, layoutServerID, name, layoutType, cameraList, description)
                layouts.TryAdd(layoutID, oLayout)
            Next
        End If
        Return layouts
    End Function

    Public Shared Function GetLayoutGroups(Optional ByVal serverID As Integer = 0) As ConcurrentDictionary(Of Integer, LayoutGroup)
        InitializeDatabaseConnection()
        Dim layoutGroups As New ConcurrentDictionary(Of Integer, LayoutGroup)
        Dim sqlStr As String = String.Empty

        'Generate the SQL based on the parameters
        If serverID = 0 Then
            ' serverID 0 returns the groups of every server.
            sqlStr = "SELECT * FROM LayoutGroups;"
        Else
            sqlStr = "SELECT * FROM LayoutGroups WHERE ServerID = " & serverID.ToString & ";"
        End If

        Dim oDataset As DataSet = SQLDB.VIExecuteDatesetE(sqlStr, "", 0)
        For Each oRow As DataRow In oDataset.Tables(0).Rows
            Dim layoutGroupID As Integer = Convert.ToInt32(oRow("LayoutGroupID"))
            Dim layoutServerID As Integer = Convert.ToInt32(oRow("ServerID"))
            Dim name As String = oRow("Name").ToString
            ' LayoutGroup takes the name before the server ID; groups are keyed by LayoutGroupID
            ' and a repeated ID keeps the first row.
            Dim oLayoutGroup As LayoutGroup = New LayoutGroup(layoutGroupID, name, layoutServerID)
            layoutGroups.TryAdd(layoutGroupID, oLayoutGroup)
        Next

        Return layoutGroups
    End Function

#End Region

#Region "Task"

    Public Shared Function GetProfiles() As ConcurrentDictionary(Of Integer, String)
        InitializeDatabaseConnection()
        Dim profiles As ConcurrentDictionary(Of Integer, String) = New ConcurrentDictionary(Of Integer, String)
        ' Entry 0 named "Default" is always present; being added first, it makes TryAdd ignore a
        ' WA_Location row with LocationID 0, so that name stays "Default".
        profiles.TryAdd(0, "Default")

        Dim sqlStr As StringBuilder = New StringBuilder

        sqlStr.Append("SELECT * FROM WA_Location ORDER BY LocationID;")

        Dim oDS As DataSet = SQLDB.VIExecuteDatesetE(sqlStr.ToString, "", 0)

        If Not oDS Is Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim profileID As Integer = Convert.ToInt32(oRow("LocationID"))
                Dim profileName As String = Convert.ToString(oRow("LocationName"))
                ' Locations are added in LocationID order; a repeated ID keeps the first name.
                profiles.TryAdd(profileID, profileName)
            Next
        End If

        Return profiles
    End Function

    Public Shared Function GetDoors() As ConcurrentDictionary(Of Integer, Door)
        InitializeDatabaseConnection()
        Dim doors As ConcurrentDictionary(Of Integer, Door) = New ConcurrentDictionary(Of Integer, Door)
        Dim sqlStr As StringBuilder = New StringBuilder

        sqlStr.Append("SELECT * FROM Door;")

        Dim oDS As DataSet = SQLDB.VIExecuteDatesetE(sqlStr.ToString, "", 0)

        If Not oDS Is Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim doorID As Integer = Convert.ToInt32(oRow("DoorID"))
                Dim doorDescription As String = Convert.ToString(oRow("DoorDescription"))
                Dim serverID As Integer = Convert.ToInt32(oRow("ServerID"))
                Dim cameraID As Integer = Convert.ToInt32(oRow("CameraID"))
                Dim deviceAddressID As String = Convert.ToString(oRow("DeviceAddressID"))

                ' Each door carries the server and camera it is linked to; doors are keyed by
                ' DoorID and a repeated ID keeps the first row.
                Dim camDoor As Door = New Door(doorID, doorDescription, serverID, cameraID, deviceAddressID)
                doors.TryAdd(doorID, camDoor)
            Next
        End If

        Return doors
    End Function

    Public Shared Function GetTasks(Optional ByVal serverID As Integer = 0) As ConcurrentDictionary(Of Integer, Task)
        InitializeDatabaseConnection()
        Dim tasks As ConcurrentDictionary(Of Integer, Task) = New ConcurrentDictionary(Of Integer, Task)
        Dim sqlStr As StringBuilder = New StringBuilder

        If serverID = 0 Then
            ' Only enabled tasks are read. This branch uses AppendLine and the other Append; the
            ' ORDER BY added next begins with a space, so both give valid SQL.
            sqlStr.AppendLine("SELECT * FROM VITask WHERE Enabled = 1")
        Else
            sqlStr.Append("SELECT * FROM VITask WHERE Enabled = 1 AND ServerID = " & serverID.ToString)
        End If
        ' Name decides the order among tasks, since every selected row has Enabled = 1.
        sqlStr.Append(" ORDER BY Enabled DESC, Name;")

        Dim oDS As DataSet = SQLDB.VIExecuteDatesetE(sqlStr.ToString, "", 0)

        If Not oDS Is Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim taskID As Integer = CInt(oRow("TaskID"))
                Dim taskServerID As Integer = CInt(oRow("ServerID"))
                Dim name As String = Format(oRow("Name"), "")
                Dim enabled As Boolean = CBool(oRow("Enabled"))
                Dim conditionLogic As Integer = CInt(oRow("ConditionLogic"))
                ' Each task runs two more queries, one for its actions and one for its conditions,
                ' so loading N tasks runs 2N + 1 queries.
                tasks.TryAdd(taskID, New Task(taskID, taskServerID, name, enabled, conditionLogic, GetTaskActions(taskID), GetTaskConditions(taskID)))
            Next
        End If

        Return tasks
    End Function

    Private Shared Function GetTaskActions(taskID As Integer) As Dictionary(Of Integer, TaskAction)
        InitializeDatabaseConnection()
        Dim actions As Dictionary(Of Integer, TaskAction) = New Dictionary(Of Integer, TaskAction)
        Dim sqlStr As StringBuilder = New StringBuilder

        ' Only active actions are read, in RunOrder.
        sqlStr.AppendLine("SELECT * FROM TaskAction WHERE TaskID = " & taskID.ToString & " AND Active <> 0 ORDER BY RunOrder;")

        Dim oDS As DataSet = SQLDB.VIExecuteDatesetE(sqlStr.ToString, "", 0)

        If Not oDS Is Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim actionID As Integer = CInt(oRow("ActionID"))
                Dim name As String = Format(oRow("Name"), "")
                Dim type As Integer = CInt(oRow("Type"))
                Dim active As Boolean = CBool(oRow("Active"))
                Dim runOrder As Integer = CInt(oRow("RunOrder"))
                ' CInt throws on DBNull, so every IntParameter column of an active action must
                ' hold a value or the whole GetTasks call fails.
                Dim intParam1 As Integer = CInt(oRow("IntParameter_1"))
                Dim intParam2 As Integer = CInt(oRow("IntParameter_2"))
                Dim intParam3 As Integer = CInt(oRow("IntParameter_3"))
                Dim intParam4 As Integer = CInt(oRow("IntParameter_4"))
                Dim intParam5 As Integer = CInt(oRow("IntParameter_5"))
                Dim intParam6 As Integer = CInt(oRow("IntParameter_6"))
                Dim strParam1 As String = Format(oRow("StrParameter_1"), "")
                Dim strParam2 As String = Format(oRow("StrParameter_2"), "")
                Dim strParam3 As String = Format(oRow("StrParameter_3"), "")


                ' Dictionary.Add throws ArgumentException if an ActionID repeats, and the
                ' exception propagates through GetTasks.
                actions.Add(actionID, New TaskAction(actionID, taskID, name, type, active, runOrder, intParam1, intParam2, intParam3, intParam4, intParam5, intParam6, strParam1, strParam2, strParam3))
            Next
        End If

        Return actions
    End Function

    Private Shared Function GetTaskConditions(taskID As Integer) As Dictionary(Of Integer, TaskCondition)
        InitializeDatabaseConnection()
        Dim conditions As Dictionary(Of Integer, TaskCondition) = New Dictionary(Of Integer, TaskCondition)
        Dim sqlStr As StringBuilder = New StringBuilder

        ' Only active conditions are read, with no ordering requested.
        sqlStr.AppendLine("SELECT * FROM TaskCondition WHERE TaskID = " & taskID.ToString & " AND Active <> 0;")

        Dim oDS As DataSet = SQLDB.VIExecuteDatesetE(sqlStr.ToString, "", 0)

        If Not oDS Is Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim conditionID As Integer = CInt(oRow("ConditionID"))
                Dim name As String = Format(oRow("Name"), "")
                Dim type As Integer = CInt(oRow("Type"))
                Dim active As Boolean = CBool(oRow("Active"))
                Dim intParam1 As Integer = CInt(oRow("IntParameter_1"))
                Dim intParam2 As Integer = CInt(oRow("IntParameter_2"))
                Dim intParam3 As Integer = CInt(oRow("IntParameter_3"))
                Dim strParam1 As String = Format(oRow("StrParameter_1"), "")
                Dim strParam2 As String = Format(oRow("StrParameter_2"), "")


                ' Only two string parameters are read; the third constructor string is always
                ' String.Empty, and a repeated ConditionID makes Add throw.
                conditions.Add(conditionID, New TaskCondition(conditionID, taskID, name, type, active, intParam1, intParam2, intParam3, strParam1, strParam2, String.Empty))
            Next
        End If

        Return conditions
    End Function

    Public Shared Function GetGuardTours() As ConcurrentDictionary(Of Integer, GuardTourItem)
        Dim oGuardTours As ConcurrentDictionary(Of Integer, GuardTourItem) = New ConcurrentDictionary(Of Integer, GuardTourItem)
        Dim sqlStr As StringBuilder = New StringBuilder
        ' Only ClientTask rows with TaskType 1 are loaded.
        sqlStr.Append("SELECT * FROM ClientTask WHERE TaskType = 1;")

        Dim oDS As DataSet = SQLDB.VIExecuteDatesetE(sqlStr.ToString, "", 0)

        If Not oDS Is Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                ' Each row is converted inside its own Try, so a row that fails conversion, such
                ' as a DBNull in an integer column, is skipped silently and the remaining rows
                ' still load.
                Try
                    Dim clientTaskID As Integer = CInt(oRow("ClientTaskID"))
                    Dim tourServerID As Integer = CInt(oRow("ServerID"))
                    Dim name As String = oRow("Name").ToString
                    Dim type As Integer = CInt(oRow("TaskType"))
                    ' A null StartTime or EndTime defaults to the current local time at the moment
                    ' the row is read.
                    Dim startTime As Date = Date.Now
                    Dim endTime As Date = Date.Now
                    If Not oRow("StartTime") Is System.DBNull.Value Then startTime = CDate(oRow("StartTime"))
                    If Not oRow("EndTime") Is System.DBNull.Value Then endTime = CDate(oRow("EndTime"))
                    Dim targetType As Integer = CInt(oRow("DestinationType"))
                    Dim targetList As String = oRow("DestinationList").ToString
                    Dim strParam1 As String = oRow("strParameter1").ToString
                    Dim strParam2 As String = oRow("strParameter2").ToString
                    Dim strParam3 As String = oRow("strParameter3").ToString
                    Dim intParam1 As Integer = CInt(oRow("intParameter1"))
                    Dim intParam2 As Integer = CInt(oRow("intParameter2"))
                    Dim intParam3 As Integer = CInt(oRow("intParameter3"))

                    Dim oTour As GuardTourItem = New GuardTourItem(clientTaskID, tourServerID, name, type, startTime, endTime, targetType, targetList, strParam1, strParam2, strParam3, intParam1, intParam2, intParam3)
                    ' Keyed by the object's GuardTourID property; TryAdd drops later rows with the
                    ' same key.
                    oGuardTours.TryAdd(oTour.GuardTourID, oTour)
                Catch ex As Exception

                End Try
            Next
        End If

        ' Returns an empty dictionary when the query yields no rows.
        Return oGuardTours
    End Function

#End Region

#Region "File Streaming"

    ''' <summary>
    ''' Fills frame details on oVideoFile by asking the server that owns the file's camera. Returns
    ''' False when the file, camera or server is unknown, the request throws, or the reply has four
    ''' bytes or fewer; otherwise True.
    ''' </summary>
    Public Shared Function GetFileStreamingInfo(ByRef oVideoFile As VideoFile, ByVal oUser As User, ByVal sessionID As Long) As Boolean
        If oVideoFile Is Nothing Then Return False ' we could not locate the video file
        ' Non-null FrameTimeStamps marks a file filled by an earlier call, so no request is sent;
        ' a file whose reply carried no timestamps keeps FrameTimeStamps Nothing and is asked for
        ' again on each call.
        If oVideoFile.FrameTimeStamps IsNot Nothing Then Return True ' we already retrieved the file details.
        Dim oCamera As Camera = Nothing
        'Get the Camera object
        If Not CacheManager.Cameras.TryGetValue(oVideoFile.CameraID, oCamera) Then Return False ' we could not locate the camera
        Dim oServer As Server = Nothing
        'Get the Server object
        If Not CacheManager.Servers.TryGetValue(oCamera.ServerID, oServer) Then Return False 'we could not locate the server
        Dim f As String = oVideoFile.FileName
        ' The server's first network profile supplies the address and command port used for the
        ' request.
        Dim IP As String = oServer.NetworkProfiles.Item(0).IPAddress
        Dim Port As Integer = oServer.NetworkProfiles.Item(0).CommandPort
        Dim timestamps() As Byte = Nothing
        Dim resp() As Byte, req() As Byte
        Dim cmdHeader As New CommonCMDHeader
        Try
            cmdHeader.StrParameter1 = f
            cmdHeader.IntParameter1 = oVideoFile.CameraID
            ' The request carries the file name and camera ID in the command header, together with
            ' the user's name, password and session ID.
            req = VI.SetRequestHeaderObj(VITypes.ClientType.Outgoing_Video_Connection, VITypes.CommandCodes.CMD_VIDEOFILEREQUEST_302SERVER, oUser.UserName, oUser.Password, sessionID, cmdHeader)
            resp = VI.GetRemoteRequest(IP, req, Port)
            If resp IsNot Nothing Then
                ' Reply layout: Int32 values at offsets 0, 4, 8 and 12 for width, height, frame
                ' rate and total frames, bytes 16 to 23 unread, timestamp data from offset 24.
                ' BitConverter reads them in the machine's byte order.
                If resp.Length >= 24 Then
                    oVideoFile.FrameWidth = BitConverter.ToInt32(resp, 0)
                    oVideoFile.FrameHeight = BitConverter.ToInt32(resp, 4)
                    ' Frame rate is clamped to 1 through 30, so a reply of 0 gives 1 and 60 gives
                    ' 30.
                    oVideoFile.FrameRate = Math.Max(1, Math.Min(30, BitConverter.ToInt32(resp, 8)))
                    oVideoFile.TotalFrames = BitConverter.ToInt32(resp, 12)
                    If resp.Length > 24 Then
                        ' The timestamp buffer is everything after the 24-byte header: a 124-byte
                        ' reply gives 100 bytes, with ReDim's upper bound at 99.
                        ReDim timestamps(resp.Length - 24 - 1)
                        Array.Copy(resp, 24, timestamps, 0, timestamps.Length)
                        oVideoFile.FrameTimeStamps = New InxSequenceParser(timestamps, timestamps.Length)
                        ' Start and end times are replaced by the timestamps of the first and last
                        ' frames; Math.Max keeps the index at 0 when TotalFrames is 0.
                        oVideoFile.StartTime = oVideoFile.FrameTimeStamps.GetTimestampDate(0)
                        oVideoFile.EndTime = oVideoFile.FrameTimeStamps.GetTimestampDate(Math.Max(0, oVideoFile.TotalFrames - 1))
                    End If
                    ' This path returns before CacheVideoFile is reached, so the cache is
                    ' refreshed only on the short-reply paths below.
                    Return True
                Else
                    ' A reply of 5 to 23 bytes zeroes TotalFrames and falls through to caching and
                    ' True; 4 bytes or fewer returns False with TotalFrames already zeroed.
                    oVideoFile.TotalFrames = 0
                    If resp.Length <= 4 Then
                        Return False
                    End If
                End If
            Else
                ' No reply at all is handled like a short reply: TotalFrames becomes 0 and the
                ' method still caches the file and returns True.
                oVideoFile.TotalFrames = 0
            End If
        Catch ex As Exception
            ' Any exception while building or sending the request or parsing the reply returns
            ' False; fields already set on oVideoFile before the failure stay set.
            Return False
        End Try
        ' Reached only after a reply shorter than 24 bytes or no reply, storing the file with
        ' TotalFrames 0.
        CacheVideoFile(oVideoFile)
        Return True
    End Function

#End Region

End Class
