Imports Elvivex.LIB
Imports TokenAuth
Imports System.Net.Http
Imports System.Web.Http
Imports System.Net
Imports System.IO

Namespace V1
<RoutePrefix("api/v1/cameras")>
Public Class CamerasController
    Inherits ApiController

#Region "Enums"

    ' See DataAccess for other source code uses.
    ''' <summary>
    ''' Keeps track of when recording takes place per frame / minute of the day.
    ''' </summary>
    Private Enum RecordingType
        NoVideo
        RecordedVideoNoMotion
        RecordedVideoWithMotion
    End Enum

#End Region

#Region "GET"
    ''' <summary>
    ''' Gets a list of all cameras on the Insight Server.
    ''' </summary>
    ''' <returns>A list of Cameras.</returns>
    <Route("")>
    Public Function [Get]() As List(Of Camera)
        Return CacheManager.Cameras.Values.ToList()
    End Function

    ''' <summary>
    ''' Gets a list of cameras that a given user can access.
    ''' </summary>
    ''' <param name="token">The encrypted token containing
    ''' authentication information.</param>
    ''' <returns>A list of Cameras the user can access.</returns>
    <Route("")>
    <HttpGet()>
    Public Function GetCamerasByUser(<FromUri()> ByVal token As String) As List(Of Camera)

        Dim filteredCameras As New List(Of Camera)

        ' Inspect credentials
        Dim currentUser As User = SecurityHandler.FastAuthenticate(token)

        ' If no user is present, security check failed and empty list should be returned
        If (currentUser Is Nothing) Then Return filteredCameras

        For Each cam As Camera In CacheManager.Cameras.Values
            If currentUser.HasLivePermission(cam.ID) Then
                filteredCameras.Add(cam)
            End If
        Next

        Return filteredCameras

    End Function

    ''' <summary>
    ''' Gets a camera by the specified ID.
    ''' </summary>
    ''' <param name="id">The camera's system ID.</param>
    ''' <returns>The camera object if available, throws HttpException otherwise.</returns>
    <Route("{id:int}")>
    <HttpGet()>
    Public Function GetCameraByID(id As Integer) As Camera

        ExceptionHandler.ThrowExceptionOnInvalidCameraID(id)
        Return CacheManager.Cameras.Item(id)
    End Function

    ' http://www.onvif.org/specs/srv/ptz/ONVIF-PTZ-Service-Spec-v1712.pdf
    ' http://www.onvif.org/onvif/ver20/ptz/wsdl/ptz.wsdl
    <Route("{id:int}/ptz")>
    <HttpGet()>
    Public Function HandlePtzRequest(id As Integer,
                                     <FromUri()> ByVal action As Integer,
                                     <FromUri()> ByVal token As String) As HttpResponseMessage

        ExceptionHandler.ThrowExceptionOnInvalidCameraID(id)
        ExceptionHandler.ThrowExceptionOnNonPtzCamera(id)

        ' Inspect credentials
        Dim authToken As UserToken = UserToken.Decrypt(token)
        ExceptionHandler.ThrowExceptionOnInvalidToken(authToken)
        Dim currentUser As User = SecurityHandler.FastAuthenticate(token)
        Dim authenticated As Boolean = (currentUser IsNot Nothing)
        ExceptionHandler.ThrowExceptionOnInvalidCredentials(currentUser)

        ExceptionHandler.ThrowExceptionOnNoPtzPermission(id, currentUser)

        ' Process command and return success code
        Dim oCamera As Camera = CacheManager.Cameras.Item(id)
        Dim presets As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)

        Dim result As Boolean

        Try
            result = oCamera.ProcessPtzRequest(authToken.UserName, authToken.Password,
                                                    action, Nothing, Nothing, Nothing, 50, False)

        Catch oEx As Exception
            Throw New HttpResponseException(HttpStatusCode.InternalServerError)
        End Try

        Dim onvifPresets As New List(Of PtzPreset)

        For Each p In presets
            Dim ptzPreset As New PtzPreset(p.Key.ToString, p.Value)
            onvifPresets.Add(ptzPreset)
        Next

        Return New HttpResponseMessage()

    End Function

    ' PTZ is not possible by TTL instead it relies on custom settings
    ' http://www.onvif.org/specs/srv/ptz/ONVIF-PTZ-Service-Spec-v1712.pdf
    ' http://www.onvif.org/onvif/ver20/ptz/wsdl/ptz.wsdl
    <Route("{id:int}/ptz/{presetID:int}")>
    <HttpGet()>
    Public Function HandlePtzPresetRequest(id As Integer,
                                           presetID As Integer,
                                           <FromUri()> ByVal token As String) As HttpResponseMessage

        ExceptionHandler.ThrowExceptionOnInvalidCameraID(id)
        ExceptionHandler.ThrowExceptionOnNonPtzCamera(id)

        ' Inspect credentials
        Dim authToken As UserToken = UserToken.Decrypt(token)
        ExceptionHandler.ThrowExceptionOnInvalidToken(authToken)
        Dim currentUser As User = SecurityHandler.FastAuthenticate(token)
        Dim authenticated As Boolean = (currentUser IsNot Nothing)
        ExceptionHandler.ThrowExceptionOnInvalidCredentials(currentUser)

        ExceptionHandler.ThrowExceptionOnNoPtzPermission(id, currentUser)

        ' Process command and return success code
        Dim oCamera As Camera = CacheManager.Cameras.Item(id)

        Dim presets As List(Of PtzPreset) = GetPresets(id, token)
        If presets Is Nothing OrElse presets.Count = 0 Then
            Throw New HttpResponseException(HttpStatusCode.InternalServerError)
        End If


        Dim result As Boolean
        Try
            Dim presetName As String = ""

            For i As Integer = 0 To presets.Count - 1

                If (presets(i).PresetID = presetID.ToString) Then
                    presetName = presets(i).PresetName
                    Exit For
                End If

            Next i

            result = oCamera.ProcessPtzRequest(authToken.UserName, authToken.Password,
                                                    Camera.PtzRequest.PtzCommand_Preset, presetID.ToString, presetName, Nothing, 50, False)

        Catch oEx As Exception
            Throw New HttpResponseException(HttpStatusCode.InternalServerError)
        End Try

        Return New HttpResponseMessage()

    End Function

    ''' <summary>
    ''' Gets a list of PTZ presets for the camera selected.
    ''' </summary>
    ''' <param name="id">The camera's ID.</param>
    ''' <param name="token">The encrypted token containing credentials
    ''' that will be used to query this resource.</param>
    ''' <returns>A list of PTZ presets</returns>
    <Route("{id:int}/ptz/presets")>
    <HttpGet()>
    Public Function GetPresets(id As Integer, <FromUri()> ByVal token As String) As List(Of PtzPreset)

        ExceptionHandler.ThrowExceptionOnInvalidCameraID(id)
        ExceptionHandler.ThrowExceptionOnNonPtzCamera(id)

        ' Inspect credentials
        Dim authToken As UserToken = UserToken.Decrypt(token)
        ExceptionHandler.ThrowExceptionOnInvalidToken(authToken)
        Dim currentUser As User = SecurityHandler.FastAuthenticate(token)
        ExceptionHandler.ThrowExceptionOnInvalidCredentials(currentUser)

        ExceptionHandler.ThrowExceptionOnNoPtzPermission(id, currentUser)

        ' Grab PTZ options
        Dim oCamera As Camera = CacheManager.Cameras.Item(id)
        Dim presetList As New List(Of PtzPreset)

        Try
            presetList = oCamera.GetCameraPresets(currentUser.UserName, currentUser.Password)
        Catch oEx As Exception

            Throw New HttpResponseException(HttpStatusCode.InternalServerError)
        End Try


        Return presetList

    End Function

    ''' <summary>
    ''' Gets all the alarms for the specified camera. You can override
    ''' the time range to include, which decreases the number of
    ''' alarms that will be returned.
    ''' </summary>
    ''' <param name="id">The camera to return alarms from.</param>
    ''' <param name="unixStartTime">The unix start time.</param>
    ''' <param name="unixEndTime">The unix end time.</param>
    ''' <returns>A list of Alarm objects.</returns>
    <Route("{id:int}/alarms")>
    <HttpGet()>
    Public Function GetAlarmsByRange(id As Integer,
                                     <FromUri()> Optional unixStartTime As Long = Nothing,
                                     <FromUri()> Optional unixEndTime As Long = Nothing) As List(Of Alarm)

        If unixStartTime = Nothing And unixEndTime = Nothing Then
            Return DataAccess.GetAlarms(id, 5000)
        Else
            Return DataAccess.GetAlarmsByTimeRange(id, unixStartTime, unixEndTime, 5000)
        End If

    End Function

    ''' <summary>
    ''' Gets all files on disk for a specified camera. The
    ''' time parameters must be in unix time.
    ''' </summary>
    ''' <param name="id">
    ''' The camera to query video files from.
    ''' </param>
    ''' <param name="unixStartTime">
    ''' The beginning of the time range (represented in unix time)
    ''' to search for files, or leave empty to ignore start time.
    ''' </param>
    ''' <param name="unixEndTime">
    ''' The ending of the time range (represented in unix time) to
    ''' search for files, or leave empty to ignore end time.
    ''' </param>
    ''' <returns>A list of VideoFile objects.</returns>
    <Route("{id:int}/files")>
    <HttpGet()>
    Public Function GetVideoFiles(id As Integer,
        <FromUri()> Optional unixStartTime As Long = Nothing,
        <FromUri()> Optional unixEndTime As Long = Nothing) As List(Of VideoFile)

        If unixStartTime = Nothing And unixEndTime = Nothing Then

            Return DataAccess.GetVideoFiles(id, 5000)
        Else
            ' Convert unix time to timezone
            Dim startTime As DateTime = Utilities.GetDateFromUnixTime(unixStartTime)
            Dim endTime As DateTime = If(unixEndTime = Nothing, DateTime.MaxValue, Utilities.GetDateFromUnixTime(unixEndTime))

            Return DataAccess.GetVideoFilesByTimeRange(id, startTime, endTime, 5000)
        End If
    End Function

    ''' <summary>
    ''' Gets a result array that represents video files
    ''' matched with motion on each minute of the day you select.
    ''' Format:
    ''' byte (motion) + uint32 (file ID) + uint32 (frame index)
    ''' 9 bytes per record for 1440 records
    ''' </summary>
    ''' <param name="id">The system ID for the camera to retrieve motion data from.</param>
    ''' <param name="year">The year to retrieve motion data from.</param>
    ''' <param name="month">The month to retrieve motion data from.</param>
    ''' <param name="day">The day to retrieve motion data from.</param>
    <Route("{id:int}/motion")>
    <HttpGet()>
    Public Function GetMotionData(id As Integer,
                                  <FromUri()> ByVal year As Integer,
                                  <FromUri()> ByVal month As Integer,
                                  <FromUri()> ByVal day As Integer,
                                  <FromUri()> ByVal token As String) As HttpResponseMessage

        ExceptionHandler.ThrowExceptionOnInvalidCameraID(id)

        ' Inspect credentials
        Dim authToken As UserToken = UserToken.Decrypt(token)
        ExceptionHandler.ThrowExceptionOnInvalidToken(authToken)
        Dim currentUser As User = SecurityHandler.FastAuthenticate(token)
        Dim authenticated As Boolean = (currentUser IsNot Nothing)
        ExceptionHandler.ThrowExceptionOnInvalidCredentials(currentUser)
        ExceptionHandler.ThrowExceptionOnNoPlaybackPermission(id, currentUser)

        ' Prepare base data
        Dim dayOfMotion As DateTime = New DateTime(year, month, day)
        Dim startOfDay As New DateTime(year, month, day, 0, 0, 0)
        Dim endOfDay As New DateTime(year, month, day, 23, 59, 59)
        Dim vidFiles As List(Of VideoFile) = DataAccess.GetVideoFilesByTimeRange(id, startOfDay, endOfDay, 5000)
        Dim motionCheck As Integer() = DataAccess.GetMotionTimeline(id, dayOfMotion)
        Dim recording As VideoPerMinute = GetRecordingTimeline(id, dayOfMotion, currentUser.UserName, currentUser.Password, authToken.SessionID)

        For i As Integer = 0 To 1439
            If motionCheck(i) = False Then
                motionCheck(i) = Math.Abs(CInt(recording.DoesVideoExistFast(i)))
            End If
        Next

        ' Prepare new data
        Dim fileIDList(0 To 1439) As Integer
        Dim frameIndexList(0 To 1439) As Integer

        ' Set log file and streaming info information for each video file
        For Each v As VideoFile In vidFiles
            v.LIBUser = currentUser
            v.SessionID = authToken.SessionID
        Next

        ' Get streaming information
        Parallel.ForEach(vidFiles, Sub(oVideoFile)
                                       DataAccess.GetFileStreamingInfo(oVideoFile, oVideoFile.LIBUser, oVideoFile.SessionID)
                                   End Sub)
        ' Loop through each of those times
        ' With the timeObjects
        Dim oStartSearchDate As New DateTime(year, month, day, 0, 0, 0)

        ' Declaration
        Dim requestedTimeStamp As DateTime
        Dim fileID As Integer
        Dim frameIndex As Integer
        Dim strTimeLineOfFileAndFrameCharacters(0 To 1439) As String
        Dim index As Integer = 0

        Using output As New MemoryStream()
            Using writer As New BinaryWriter(output)
                For index = 0 To 1439

                    requestedTimeStamp = oStartSearchDate.Date.AddMinutes(index)
                    frameIndex = 0
                    If GetVideoFileAndIndexByTime(vidFiles, requestedTimeStamp, fileID, frameIndex) Then
                        fileIDList(index) = fileID
                        frameIndexList(index) = frameIndex

                        writer.Write(Convert.ToByte(motionCheck(index)))
                        writer.Write(Convert.ToUInt32(fileIDList(index)))
                        writer.Write(Convert.ToUInt32(frameIndexList(index)))
                    Else
                        writer.Write(Convert.ToByte(0))
                        writer.Write(Convert.ToUInt32(0))
                        writer.Write(Convert.ToUInt32(0))
                    End If
                Next

                Dim result As New ByteArrayContent(output.ToArray())

                Dim littleEndian As Boolean = BitConverter.IsLittleEndian

                Dim response As New HttpResponseMessage()

                With response
                    .Content = result
                    .StatusCode = HttpStatusCode.OK
                    .Content.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/octet-stream")
                    .Headers.CacheControl = New Headers.CacheControlHeaderValue()
                    .Headers.CacheControl.[Private] = True
                    .Headers.CacheControl.NoCache = True
                End With

                Return response
            End Using
        End Using

    End Function

    Private Function GetVideoFileAndIndexByTime(videoFiles As List(Of VideoFile), timestamp As DateTime, ByRef fileID As Integer, ByRef frameIndex As Integer) As Boolean

        If videoFiles.Count = 0 Then Return False

        Dim foundVf As VideoFile = Nothing

        If timestamp > videoFiles(0).StartTime Then
            If Not timestamp < videoFiles(videoFiles.Count - 1).EndTime Then
                ' It is bigger than the last time
                ' Check to see if it is today
                If timestamp.Date = Today.Date Then ' This will only match today's date
                    foundVf = Nothing
                    fileID = 0
                    frameIndex = 0
                Else
                    foundVf = videoFiles(videoFiles.Count - 1)
                    fileID = foundVf.FileID
                    frameIndex = foundVf.TotalFrames - 1

                End If
            Else
                ' Search...
                For ivf = 0 To videoFiles.Count - 1
                    foundVf = videoFiles(ivf)
                    If foundVf.StartTime <= timestamp Then
                        If Not foundVf.EndTime < timestamp Then
                            ' We Have a hit
                            fileID = foundVf.FileID
                            frameIndex = foundVf.GetFrameIndexByTimeStamp(timestamp)
                            Exit For
                        End If
                    Else
                        If foundVf.StartTime > timestamp Then

                            ' Use the start of the next file after this time.
                            fileID = foundVf.FileID
                            frameIndex = 0
                            Exit For
                        End If
                    End If
                Next
            End If
        Else
            ' Use the start of the first file.
            foundVf = videoFiles(0)
            fileID = foundVf.FileID
            frameIndex = 0

        End If
        Return True

    End Function


    Private Function GetRecordingTimeline(cameraID As Integer, requestedDate As Date, userName As String, password As String, sessionID As Long) As VideoPerMinute
        Dim oServer As Server

        Dim cmdHeader As New CommonCMDHeader()

        Dim byteReturned As Byte()
        Dim requestBytes As Byte()

        Dim vid As VideoPerMinute = Nothing

        cmdHeader.IntParameter1 = cameraID
        cmdHeader.StrParameter1 = requestedDate.ToString

        Dim oCamera As Camera = CacheManager.Cameras(cameraID)
        oServer = CacheManager.Servers(oCamera.ServerID)

        Dim oProfile As NetworkProfile = oServer.NetworkProfiles(0)

        If oProfile IsNot Nothing Then
            Dim sHostName As String = oProfile.IPAddress
            Dim iPort As Integer = oProfile.CommandPort
            requestBytes = VI.SetRequestHeaderObj(VITypes.ClientType.Viewer, VITypes.CommandCodes.CMD_GET_DAILY_RECORDED_FLAGS, userName, password, sessionID, cmdHeader)
            byteReturned = VI.GetRemoteRequest(sHostName, requestBytes, iPort)
            If byteReturned IsNot Nothing Then
                If byteReturned.Length = 192 Then
                    vid = New VideoPerMinute(byteReturned)
                    vid.CameraID = cameraID
                    vid.DayOfVideo = requestedDate.ToString
                End If
            End If
        End If

        If vid Is Nothing Then
            byteReturned = New Byte(192 - 1) {}

            vid = New VideoPerMinute(byteReturned)
            vid.CameraID = cameraID
            vid.DayOfVideo = requestedDate.ToString
        End If

        Return vid

    End Function
    Private Function GetBookmarkPositions(myDataSet As DataSet) As Integer()
        Dim strLogIDs(0) As String
        Dim strFileIDs(0) As String
        Dim strStartTimes(0) As String
        Dim strStartPoints(0) As String
        Dim strKeyFrames(0) As String
        Dim iStartPoints(0) As Integer

        Dim index As Integer = 0

        ' Add the time for any bookmarks
        For Each dataRow As DataRow In myDataSet.Tables(0).Rows
            ReDim Preserve strLogIDs(index)
            ReDim Preserve strFileIDs(index)
            ReDim Preserve strStartTimes(index)
            ReDim Preserve strStartPoints(index)
            ReDim Preserve strKeyFrames(index)

            strLogIDs(index) = Convert.ToString(dataRow("LogID"))
            strFileIDs(index) = Convert.ToString(dataRow("FileID"))
            strStartTimes(index) = "'" + Convert.ToString(dataRow("StartTime")) + "'"
            strStartPoints(index) = Convert.ToString(dataRow("StartPoint"))
            strKeyFrames(index) = Convert.ToString(dataRow("KeyFrame"))

            ' Build the array of the start points
            ReDim Preserve iStartPoints(index)
            iStartPoints(index) = Convert.ToInt32(dataRow("StartPoint"))
            index += 1
        Next

        Return iStartPoints

    End Function

#End Region

End Class
End Namespace
