Imports System.Net
Imports System.Web.Http
Imports TokenAuth
Imports vtortola.WebSockets
Imports Elvivex.LIB
Imports System.Net.Http

Namespace V1


    ''' <summary>
    ''' Clip endpoints share CacheManager.ClipTasks, a map from a generated long id to the clip
    ''' creator working on it. A POST starts a background worker and returns the id at once. Clients
    ''' then poll the status route, fetch the file through the download route, and remove the task
    ''' and its files with DELETE. Entries stay in the map after processing ends, so only DeleteClip
    ''' removes them.
    ''' </summary>
    <RoutePrefix("api/v1/clips")>
    Public Class ClipController
        Inherits ApiController


        <Route(""), HttpGet()>
        Public Function GetClipTasks() As List(Of Clip)
            ' Builds a snapshot of every task now in ClipTasks, copying the file name, camera,
            ' time range, progress and user name into a Clip for each; an empty map gives an empty
            ' list.
            Dim lstClips As New List(Of Clip)
            For Each entry As KeyValuePair(Of Long, IClipCreator) In CacheManager.ClipTasks
                Dim clipId As Long = entry.Key
                Dim clipTask As IClipCreator = entry.Value
                lstClips.Add(New Clip(clipId, clipTask.FileName, clipTask.CameraID, clipTask.ClipStart, clipTask.ClipEnd, clipTask.Progress, clipTask.UserName))
            Next
            Return lstClips
        End Function


        ''' <summary>
        ''' The id is returned before the worker has registered the task. Until CreateClip reaches
        ''' its TryAdd, the status route reports 0 for this id and Download reports that no clip
        ''' exists.
        ''' </summary>
        <Route(""), HttpPost()>
        Public Function RequestClip(<FromUri()> id As Integer, <FromUri()> unixStartTime As Long, <FromUri()> unixEndTime As Long, <FromUri()> token As String) As Long
            ' The user and the decrypted token are both validated before any work starts. Both are
            ' handed to the worker, which uses the user's credentials and the token's session to
            ' reach the recording server.
            Dim u As User = SecurityHandler.FastAuthenticate(token)
            Dim oToken As UserToken = UserToken.Decrypt(token)
            ExceptionHandler.ThrowExceptionOnInvalidToken(oToken)
            ExceptionHandler.ThrowExceptionOnInvalidCredentials(u)
            Dim thisClipID As Long = Elvivex.LIB.VI.GetUniqueLongID

            Dim clipThread As New Threading.Thread(
                Sub()
                    ' The lambda captures thisClipID, so the id returned to the client is the key
                    ' the worker stores under; this route always passes False for the watermark.
                    Me.CreateClip(thisClipID, id, unixStartTime, unixEndTime, False, oToken, u)
                End Sub)
            ' Below-normal priority keeps clip generation from competing with request handling,
            ' and a background thread does not keep the process alive at shutdown.
            clipThread.Priority = Threading.ThreadPriority.BelowNormal
            clipThread.IsBackground = True
            clipThread.Start()
            Return thisClipID
        End Function


        ''' <summary>
        ''' Same flow as RequestClip, but the worker builds an MP4 through CreateMP4Clip; ids from
        ''' both routes share one map, so status, name, download and delete work for either kind.
        ''' </summary>
        <Route("mp4"), HttpPost()>
        Public Function RequestMP4Clip(<FromUri()> id As Integer, <FromUri()> unixStartTime As Long, <FromUri()> unixEndTime As Long, <FromUri()> token As String) As Long
            Dim u As User = SecurityHandler.FastAuthenticate(token)
            Dim oToken As UserToken = UserToken.Decrypt(token)
            ExceptionHandler.ThrowExceptionOnInvalidToken(oToken)
            ExceptionHandler.ThrowExceptionOnInvalidCredentials(u)
            Dim thisClipID As Long = Elvivex.LIB.VI.GetUniqueLongID

            Dim clipThread As New Threading.Thread(
                Sub()
                    Me.CreateMP4Clip(thisClipID, id, unixStartTime, unixEndTime, oToken, u)
                End Sub)
            clipThread.Priority = Threading.ThreadPriority.BelowNormal
            clipThread.IsBackground = True
            clipThread.Start()
            Return thisClipID
        End Function


        ''' <summary>
        ''' Checks run in a fixed order: an unknown id gives 500, a missing file gives 404, progress
        ''' below 100 gives 500, and only then is clip permission on the task's camera checked.
        ''' Because the file test comes before the progress test, a clip whose file does not exist
        ''' yet is reported as not found rather than as still in progress.
        ''' </summary>
        <Route("{id:long}"), HttpGet()>
        Public Function Download(id As Long, <FromUri()> token As String) As HttpResponseMessage
            Dim ret As New HttpResponseMessage
            Dim u As User = SecurityHandler.FastAuthenticate(token)
            Dim oToken As UserToken = UserToken.Decrypt(token)
            ExceptionHandler.ThrowExceptionOnInvalidToken(oToken)
            ExceptionHandler.ThrowExceptionOnInvalidCredentials(u)

            Dim clipTask As IClipCreator = Nothing
            If Not CacheManager.ClipTasks.TryGetValue(id, clipTask) Then
                ret.StatusCode = HttpStatusCode.InternalServerError
                ret.ReasonPhrase = "The request could not be processed.  There are no clips with the specified ID {" & id.ToString & "}"
                Throw New HttpResponseException(ret)
            ElseIf IO.File.Exists(clipTask.FileName) = False Then
                ret.StatusCode = HttpStatusCode.NotFound
                ret.ReasonPhrase = "File not found"
                Throw New HttpResponseException(ret)
            ElseIf clipTask.Progress < 100 Then
                ret.StatusCode = HttpStatusCode.InternalServerError
                ret.ReasonPhrase = "The request could not be processed.  The clip is still being created.  You may wait longer or cancel the clip in progress by sending the appropriate command.  See API documentation for details."
                Throw New HttpResponseException(ret)
            Else
                ExceptionHandler.ThrowExceptionOnNoClipPermission(clipTask.CameraID, u)
                ' Strips the temp directory from the full path so the client sees only the file
                ' name; Replace removes every occurrence of the directory text, not just a leading
                ' one.
                Dim strFileName = clipTask.FileName.Replace(ApplicationManager.GetTempDirectory, "")
                Dim fs As IO.FileStream = Nothing
                Try
                    ' StreamContent takes the open stream and disposes it when the response is
                    ' disposed, so fs is disposed here only when building the response fails.
                    fs = IO.File.Open(clipTask.FileName, IO.FileMode.Open, IO.FileAccess.Read)
                    ret.StatusCode = HttpStatusCode.OK
                    Dim buffsize As Integer = 1024 * 1024 ' 1 MB of buffer
                    ret.Content = New StreamContent(fs, buffsize)

                    ret.Content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream")
                    ret.Content.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment") With {.FileName = strFileName}
                Catch ex As Exception
                    If fs IsNot Nothing Then fs.Dispose()
                    ret.Content = Nothing
                    ret.StatusCode = HttpStatusCode.InternalServerError
                    ret.ReasonPhrase = ex.Message
                End Try
            End If
            Return ret
        End Function


        ''' <summary>
        ''' Returns the task's percent complete. An unknown id returns 0, the same as a task that
        ''' has not advanced, and a task in the Error state returns -1. A non-empty StatusMessage
        ''' becomes a 500 error carrying that message, so StatusMessage must not be Nothing here.
        ''' </summary>
        <Route("{id:long}/status"), HttpGet()>
        Public Function GetClipProgress(id As Long) As Integer
            Dim clipTask As IClipCreator = Nothing
            Dim progress As Integer = 0
            Dim strFileName As String = ""
            If CacheManager.ClipTasks.TryGetValue(id, clipTask) Then
                If clipTask.StatusMessage.Length > 0 Then
                    ExceptionHandler.ThrowHttpResponseException(HttpStatusCode.InternalServerError, clipTask.StatusMessage)
                Else
                    progress = clipTask.Progress
                    strFileName = clipTask.FileName
                    ' Polling is what marks a finished task Complete; a task nobody polls keeps
                    ' whatever ClipStatus its creator set.
                    If progress = 100 Then clipTask.ClipStatus = TimeRangeClipBase.ClipState.Complete
                End If

                If clipTask.ClipStatus = TimeRangeClipBase.ClipState.Error Then progress = -1
            Else
                progress = 0
            End If
            Return progress
        End Function

        ''' <summary>
        ''' Returns the file name without the temp directory, or an empty string when the id is
        ''' unknown.
        ''' </summary>
        <Route("{id:long}/name"), HttpGet()>
        Public Function GetClipName(id As Long) As String
            Dim clipTask As IClipCreator = Nothing
            Dim strFileName As String = ""
            If CacheManager.ClipTasks.TryGetValue(id, clipTask) Then
                strFileName = clipTask.FileName.Replace(ApplicationManager.GetTempDirectory, "")
            End If
            Return strFileName
        End Function

        ''' <summary>
        ''' The clipTask argument is replaced by the entry looked up under clipID. Processing is
        ''' ended and the creator closed, and after a 5 second wait the output file and its .inx
        ''' companion are deleted. The entry is removed from ClipTasks only when all of that
        ''' succeeds, so any exception returns False and leaves the entry in place.
        ''' </summary>
        Private Function CancelClip(clipTask As IClipCreator, clipID As Long) As Boolean
            Dim Success As Boolean = False
            If CacheManager.ClipTasks.TryGetValue(clipID, clipTask) Then


                Try
                    clipTask.EndClipProcessing()
                    clipTask.Close()
                    ' This wait runs on the request thread, so every DELETE of an existing clip
                    ' takes at least 5 seconds.
                    System.Threading.Thread.Sleep(5000)
                    If IO.File.Exists(clipTask.FileName) Then
                        Dim aviFileName As String = clipTask.FileName
                        ' The .inx name comes from replacing ".avi"; for an MP4 nothing is
                        ' replaced, so the second Delete targets the file just deleted, which
                        ' File.Delete ignores.
                        Dim inxFileName As String = clipTask.FileName.Replace(".avi", ".inx")
                        IO.File.Delete(aviFileName)
                        IO.File.Delete(inxFileName)
                    End If
                Catch ex As Exception
                    Dim errMsg As String = ex.Message
                    Return Success
                End Try
                Success = CacheManager.ClipTasks.TryRemove(clipID, clipTask)
            End If
            Return Success
        End Function

        ''' <summary>
        ''' Runs on the worker thread started by RequestClip. It converts the times, resolves the
        ''' camera and its server, and registers an AVIClipCreator under clipID. It then starts the
        ''' creator and polls until it finishes, reports a message, fails, or 30 minutes pass. The
        ''' caller does not use its return value.
        ''' </summary>
        Private Function CreateClip(clipID As Long, cameraID As Integer, unixStartTime As Long, unixEndTime As Long, includeWatermark As Boolean, oUserToken As UserToken, oUser As User)
            Dim strServerIP As String = String.Empty
            Dim nPort As Integer = 0
            Dim dateStart As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim dateEnd As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            ' The epoch is built with unspecified kind, which ToLocalTime treats as UTC, so the
            ' local offset for the epoch date is applied before the seconds are added;
            ' unixStartTime 3600 in a UTC+2 zone gives 03:00 local on the epoch day.
            dateStart = dateStart.ToLocalTime.AddSeconds(unixStartTime)
            dateEnd = dateEnd.ToLocalTime.AddSeconds(unixEndTime)
            ' Only the winter offset was applied above, so a result that falls in daylight saving
            ' time is moved one more hour forward to match local clock time.
            If dateStart.IsDaylightSavingTime Then dateStart = dateStart.AddHours(1)
            If dateEnd.IsDaylightSavingTime Then dateEnd = dateEnd.AddHours(1)
            Dim aviClip As AVIClipCreator = Nothing

            Dim c As Camera = Nothing
            Try
            ' Everything from here runs inside the Try, so an unknown camera, a denied permission
            ' or a missing server lands in the Catch and is only written to the console. The id
            ' then never enters ClipTasks, and the status route keeps returning 0 for it.
            If CacheManager.Cameras.TryGetValue(cameraID, c) = False Then
                ExceptionHandler.ThrowExceptionOnInvalidResource(cameraID, "Camera", c)
            End If

            ExceptionHandler.ThrowExceptionOnNoClipPermission(c.ID, oUser)
            'Here’s the important news: any camera could be moved to any server (move record files, database entries and update the permissions).
            'It means that we have to access the Camera in Server’s hash to retrieve  the server ID of the current Camera’s server. So,  clip generate works only if current Camera’s server ID and Camera’s server ID in permissions are the same.
                strServerIP = CacheManager.Servers(c.ServerID).NetworkProfiles(0).IPAddress
                nPort = CacheManager.Servers(c.ServerID).NetworkProfiles(0).CommandPort
                ' Slashes in the camera name become spaces, and numbers are not zero padded. A
                ' camera "Gate/North" starting at 9:05:03 gives "Gate North", the start date,
                ' "9h5m3s to", then the end time and ".avi". The end contributes only its time of
                ' day.
                Dim strFileName As String = c.Name.Replace("/", " ") & " " & dateStart.Year.ToString & "-" & dateStart.Month.ToString & "-" & dateStart.Day.ToString & " " & dateStart.Hour.ToString & "h" & dateStart.Minute.ToString & "m" & dateStart.Second.ToString & "s" & " to " & dateEnd.Hour.ToString & "h" & dateEnd.Minute.ToString & "m" & dateEnd.Second.ToString & "s" & ".avi"

                ' The path is joined by plain concatenation, so GetTempDirectory must end with a
                ' directory separator for the file to land inside it.
                aviClip = New AVIClipCreator(c.ID, oUser.UserName, oUser.Password, oUserToken.SessionID, strServerIP, nPort, dateStart, dateEnd, ApplicationManager.GetTempDirectory & strFileName, False, includeWatermark, False)


                ' Registering before StartClipProcessing lets the other routes see the task while
                ' it runs. The TryAdd result is ignored, so if the id were already present,
                ' processing would still start while the map kept the earlier entry.
                CacheManager.ClipTasks.TryAdd(clipID, aviClip)
                aviClip.StartClipProcessing()

                Dim blnKeepGoing As Boolean = True
                Dim dateTimeout As DateTime = DateTime.Now.Add(New TimeSpan(0, 30, 0))
                Dim timeout As Boolean = False

                Dim status = aviClip.ClipStatus

                ' Polls every 100 ms. The loop ends on a negative ClipStatus, on progress reaching
                ' 100, on a non-empty StatusMessage, or once the 30 minute deadline passes; the
                ' deadline is checked only while progress is below 100.
                While blnKeepGoing And Not timeout
                    System.Threading.Thread.Sleep(100)
                    status = aviClip.ClipStatus
                    If status < 0 Then
                        ' Error
                        blnKeepGoing = False
                        ' Returning from inside the Try still runs the Finally, so the creator is
                        ' closed on this path too.
                        Return Nothing
                    Else
                        If aviClip.Progress = 100 Then
                            blnKeepGoing = False
                        Else
                            blnKeepGoing = String.IsNullOrEmpty(aviClip.StatusMessage) ' Keep going until you encounter a message or get to 100% progress
                            timeout = DateTime.Now.Ticks > dateTimeout.Ticks
                        End If
                    End If
                End While
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            Finally
                ' Close runs on every exit, but the entry stays in ClipTasks, so its progress,
                ' message and file stay readable until DeleteClip removes it.
                If aviClip IsNot Nothing Then aviClip.Close()
            End Try


        End Function

        ''' <summary>
        ''' Same steps as CreateClip, but with an MP4ClipCreator. Dots in the camera name become
        ''' underscores before slashes become spaces, the path is joined with Path.Combine, and the
        ''' camera goes in as a one-item list.
        ''' </summary>
        Private Function CreateMP4Clip(clipID As Long, cameraID As Integer, unixStartTime As Long, unixEndTime As Long, oUserToken As UserToken, oUser As User)

            Dim strServerIP As String = String.Empty
            Dim nPort As Integer = 0
            Dim dateStart As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim dateEnd As New DateTime(1970, 1, 1, 0, 0, 0, 0)
            Dim mp4Clip As MP4ClipCreator = Nothing
            dateStart = dateStart.ToLocalTime.AddSeconds(unixStartTime)
            dateEnd = dateEnd.ToLocalTime.AddSeconds(unixEndTime)
            If dateStart.IsDaylightSavingTime Then dateStart = dateStart.AddHours(1)
            If dateEnd.IsDaylightSavingTime Then dateEnd = dateEnd.AddHours(1)

            Dim cam As Camera = Nothing
            Try
            If CacheManager.Cameras.TryGetValue(cameraID, cam) = False Then
                ExceptionHandler.ThrowExceptionOnInvalidResource(cameraID, "Camera", cam)
            End If

            ExceptionHandler.ThrowExceptionOnNoClipPermission(cam.ID, oUser)
            'Here’s the important news: any camera could be moved to any server (move record files, database entries and update the permissions).
            'It means that we have to access the Camera in Server’s hash to retrieve  the server ID of the current Camera’s server. So,  clip generate works only if current Camera’s server ID and Camera’s server ID in permissions are the same.

                strServerIP = CacheManager.Servers(cam.ServerID).NetworkProfiles(0).IPAddress
                nPort = CacheManager.Servers(cam.ServerID).NetworkProfiles(0).CommandPort

                ' For example, "Dock.2/West" becomes "Dock_2 West".
                Dim strCameraName As String = cam.Name.Replace(".", "_")
                Dim strFileName As String = strCameraName.Replace("/", " ") & " " & dateStart.Year.ToString & "-" & dateStart.Month.ToString & "-" & dateStart.Day.ToString & " " & dateStart.Hour.ToString & "h" & dateStart.Minute.ToString & "m" & dateStart.Second.ToString & "s" & " to " & dateEnd.Hour.ToString & "h" & dateEnd.Minute.ToString & "m" & dateEnd.Second.ToString & "s" & ".mp4"
                strFileName = IO.Path.Combine(ApplicationManager.GetTempDirectory(), strFileName)
                Dim cams As New ArrayList
                cams.Add(cam.ID)

                mp4Clip = New MP4ClipCreator(strFileName, 0, cams, strServerIP, nPort, oUser.UserName, oUser.Password, oUserToken.SessionID, dateStart, dateEnd, MP4ClipCreator.SyncPlayerClipResolution.NORMAL, 3, False, False, False, Nothing, Nothing, Nothing, True, True, True)

                ' As in CreateClip, the task is registered before it starts, and the TryAdd result
                ' is ignored.
                CacheManager.ClipTasks.TryAdd(clipID, mp4Clip)
                mp4Clip.StartClipProcessing()

                Dim blnKeepGoing As Boolean = True
                Dim dateTimeout As DateTime = DateTime.Now.Add(New TimeSpan(0, 30, 0))
                Dim timeout As Boolean = False

                Dim status = mp4Clip.ClipStatus

                While blnKeepGoing And Not timeout
                    System.Threading.Thread.Sleep(100)
                    status = mp4Clip.ClipStatus
                    If status < 0 Then
                        ' Error
                        blnKeepGoing = False
                        Return Nothing
                    Else
                        If mp4Clip.Progress = 100 Then
                            blnKeepGoing = False
                        Else
                            blnKeepGoing = String.IsNullOrEmpty(mp4Clip.StatusMessage) ' Keep going until you encounter a message or get to 100% progress
                            timeout = DateTime.Now.Ticks > dateTimeout.Ticks
                        End If
                    End If
                End While
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            Finally
                If mp4Clip IsNot Nothing Then mp4Clip.Close()
            End Try


        End Function

        ''' <summary>
        ''' An unknown id returns a 500 response instead of throwing as Download does. Otherwise,
        ''' clip permission on the task's camera is checked, and CancelClip's result picks 200 or
        ''' 500.
        ''' </summary>
        <Route("{id:long}"), HttpDelete()>
        Public Function DeleteClip(id As Long, <FromUri()> token As String) As HttpResponseMessage
            Dim ret As New HttpResponseMessage
            Dim u As User = SecurityHandler.FastAuthenticate(token)
            Dim oToken As UserToken = UserToken.Decrypt(token)
            ExceptionHandler.ThrowExceptionOnInvalidToken(oToken)
            ExceptionHandler.ThrowExceptionOnInvalidCredentials(u)

            Dim clipTask As IClipCreator = Nothing

            If Not CacheManager.ClipTasks.TryGetValue(id, clipTask) Then
                ret.StatusCode = HttpStatusCode.InternalServerError
                ret.ReasonPhrase = "The request could not be processed.  There are no clips with the specified ID {" & id.ToString & "}"
            Else
                ExceptionHandler.ThrowExceptionOnNoClipPermission(clipTask.CameraID, u)
                Dim success As Boolean = False
                ' CancelClip looks the id up again, so it can still fail if another request
                ' removed the entry after the lookup above.
                success = Me.CancelClip(clipTask, id)
                If success Then
                    ret.StatusCode = HttpStatusCode.OK
                    ret.ReasonPhrase = "The clip has been successfully removed."
                Else
                    ret.StatusCode = HttpStatusCode.InternalServerError
                    ret.ReasonPhrase = "The request could not be processed."
                End If
            End If
            Return ret
        End Function

    End Class


End Namespace
