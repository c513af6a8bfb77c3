Imports System.Reflection
Imports Elvivex.LIB
Imports InsightAPIService

''' <summary>The routes that command the recording servers, against the stand-in servers the fixture starts.</summary>
<Collection("Service")>
Public Class RecordingServerTests

    ''' <summary>
    ''' Kept for WaitForLog and ServerLog, which hold every output line of the two recording servers
    ''' the fixture starts.
    ''' </summary>
    Private ReadOnly _Fixture As ServiceFixture
    Private ReadOnly _Client As HttpClient

    Public Sub New(fixture As ServiceFixture)
        _Fixture = fixture
        _Client = fixture.Client
    End Sub

    ''' <summary>
    ''' Logs in through the authenticate route, with the name and lifetime in the query and the
    ''' password in a form body, and strips the quotes from the JSON string reply; each call blocks
    ''' on .Result and returns a new token.
    ''' </summary>
    Private Function Token(Optional name As String = "admin", Optional password As String = "admin123") As String
        Dim form As New FormUrlEncodedContent({New KeyValuePair(Of String, String)("password", password)})
        Return _Client.PostAsync($"authenticate?name={name}&expiresInSeconds=600", form).Result.Content.ReadAsStringAsync().Result.Trim(""""c)
    End Function

    ''' <summary>
    ''' Sends a request with no body using the given verb and keeps only the status code, for routes
    ''' whose reply body is not checked.
    ''' </summary>
    Private Function Status(method As HttpMethod, uri As String) As HttpStatusCode
        Return _Client.SendAsync(New HttpRequestMessage(method, uri)).Result.StatusCode
    End Function

    <Fact>
    Public Sub HealthPollRunsWhenTheServiceStarts()
        ' These are the two servers the fixture starts: 41001 with cameras 1 and 2, and 41002 with
        ' cameras 3 and 4.
        For Each port In {41001, 41002}
            Assert.NotNull(_Fixture.WaitForLog(port, "CMD_GET_HEALTH_MONITOR_STATUS"))
            ' The first line after the startup "listening on" line must be the health request, so
            ' each server is polled as the service starts, before any test sends a command; "user=
            ' " shows the request carries an empty user name.
            Dim first = _Fixture.ServerLog.First(Function(l) l.StartsWith(port & " ") AndAlso Not l.Contains("listening on"))
            Assert.Contains("CMD_GET_HEALTH_MONITOR_STATUS client=Viewer user= ", first)
        Next
    End Sub

    <Fact>
    Public Sub ServerStatusComesFromTheServer()
        ' Server 1 is the one on port 41001, and camera 2 is one of its cameras; the checks match
        ' exact JSON fragments, so property order and number format both matter.
        Dim json = _Client.GetStringAsync($"servers/1/status?token={Token()}").Result
        Assert.Contains("""SerialNumber"":""STANDIN-41001""", json)
        Assert.Contains("""CameraName"":""Camera 2"",""FrameRate"":5.0", json)
        Assert.Contains("""IsDisabled"":false", json)
        Assert.Equal(HttpStatusCode.Unauthorized, Status(HttpMethod.Get, "servers/1/status?token=bad"))
    End Sub

    <Fact>
    Public Sub StatusOfAServerThatDoesNotAnswerOrIsNotRegisteredIsNothing()
        ' A new manager with no polled state; server 3 points at port 41003, where the fixture
        ' starts no server, so no status can be read.
        Dim health As New HealthServerManager()
        health.UpdateServerStatus(New ServerConnection() With {.ServerID = 3, .IPAddress = "127.0.0.1", .CommandPort = 41003})
        Assert.Null(health.GetHealthServer(3, True))
        ' Camera 1's server 1 has no connection in this manager; camera 99 is not in the cache.
        Assert.Null(health.GetHealthCamera(1, True))
        Assert.Null(health.GetHealthCamera(99, True))
    End Sub

    <Fact>
    Public Sub APlainReplyIsNotTakenFromAServerThatEncryptsItsReplies()
        ' The server on 41001 replies unencrypted, so with EncrypReturnSpecial set the reply must
        ' not be accepted and GetServerStatus returns Nothing.
        Dim conn As New ServerConnection() With {.ServerID = 1, .IPAddress = "127.0.0.1", .CommandPort = 41001, .EncrypReturnSpecial = True, .ServerKey = New Byte() {1, 2, 3}}
        Assert.Null(CommandChannelCommandsLtd.GetServerStatus(conn))
    End Sub

    <Fact>
    Public Sub PtzActionsSendTheirCommands()
        Dim t = Token()
        ' Each pair is an action code and the PTZ command name it must send; all run against
        ' camera 2, since camera 1 is refused as fixed (see the refusal test below).
        For Each pair In {(2, "cmdTiltUp"), (5, "cmdHome"), (9, "cmdDownRight"), (11, "cmdZoomOut"), (203, "cmdPanRightStop")}
            Assert.Equal(HttpStatusCode.OK, Status(HttpMethod.Get, $"cameras/2/ptz?action={pair.Item1}&token={t}"))
            ' Every action is expected to log the same Int1=2 Int2=50 pair, so only Str2 tells the
            ' actions apart.
            Assert.NotNull(_Fixture.WaitForLog(41001, "CMD_TYPE_PTZ_COMMAND", "Int1=2 Int2=50", $"Str1=PTZAction Str2={pair.Item2} Str3="))
        Next
    End Sub

    <Fact>
    Public Sub PtzPresetsAreListedAndRecalled()
        Dim t = Token()
        Dim json = _Client.GetStringAsync($"cameras/2/ptz/presets?token={t}").Result
        ' Exact match: the presets come back in ID order 1 to 3, with the IDs as strings.
        Assert.Equal("[{""PresetID"":""1"",""PresetName"":""Camera 2 preset 1""},{""PresetID"":""2"",""PresetName"":""Camera 2 preset 2""},{""PresetID"":""3"",""PresetName"":""Camera 2 preset 3""}]", json)
        ' The last path segment is the preset ID; the recall command carries both the ID and the
        ' preset's name from the list above.
        Assert.Equal(HttpStatusCode.OK, Status(HttpMethod.Get, $"cameras/2/ptz/3?token={t}"))
        Assert.NotNull(_Fixture.WaitForLog(41001, "Int1=2 Int2=50", "Str1=RecallPreset Str2=3 Str3=Camera 2 preset 3"))
    End Sub

    <Fact>
    Public Sub PtzIsRefusedForAFixedCameraAndForAUserWithoutPtzGrant()
        ' The two refusals differ: a fixed camera gives 403 even for admin, while operator, whose
        ' token is valid but who has no PTZ grant on camera 2, gets 401.
        Assert.Equal(HttpStatusCode.Forbidden, Status(HttpMethod.Get, $"cameras/1/ptz?action=2&token={Token()}"))
        Assert.Equal(HttpStatusCode.Unauthorized, Status(HttpMethod.Get, $"cameras/2/ptz/presets?token={Token("operator", "operator123")}"))
    End Sub

    <Fact>
    Public Sub PerformingATaskTriggersItsEventOnItsServer()
        Dim t = Token()
        ' Task 1 is expected to send the trigger command to 41001 twice, with Int1=3 and Int2=1,
        ' then Int2=0; WaitForLog searches the whole shared log, so the order of the two lines is
        ' not checked.
        Assert.Equal(HttpStatusCode.OK, Status(HttpMethod.Post, $"actions/1?token={t}"))
        Assert.NotNull(_Fixture.WaitForLog(41001, "CMD_TRIGGER_EXTERNAL_EVENT", "Int1=3 Int2=1"))
        Assert.NotNull(_Fixture.WaitForLog(41001, "CMD_TRIGGER_EXTERNAL_EVENT", "Int1=3 Int2=0"))
        ' An unknown task ID answers 500, not 404.
        Assert.Equal(HttpStatusCode.InternalServerError, Status(HttpMethod.Post, $"actions/99?token={t}"))
    End Sub

    <Fact>
    Public Sub ATaskWithoutATriggerEventIsNotReportedAsPerformed()
        ' Task 98 goes straight into the cache with empty action and condition dictionaries and no
        ' trigger event, so the route must answer 500 rather than report success.
        CacheManager.Tasks(98) = New InsightAPIService.Task(98, 1, "No trigger", True, 0, New Dictionary(Of Integer, TaskAction), New Dictionary(Of Integer, TaskCondition))
        Assert.Equal(HttpStatusCode.InternalServerError, Status(HttpMethod.Post, $"actions/98?token={Token()}"))
        ' Removed again because the cache is shared by every test in the collection.
        CacheManager.Tasks.TryRemove(98, Nothing)
    End Sub

    <Fact>
    Public Sub CommandsAreRefusedWhenTheTokensUserDoesNotAuthenticate()
        ' Built locally, the token decrypts but its password does not match; it is escaped for the
        ' query strings and unescaped again for the form, which encodes its own values.
        Dim t = Uri.EscapeDataString(New TokenAuth.UserToken("operator", "wrong", 600).Encrypt())
        Assert.Equal(HttpStatusCode.Unauthorized, Status(HttpMethod.Post, $"actions/trigger?ip=127.0.0.1&port=41002&channel=6&token={t}"))
        Assert.Equal(HttpStatusCode.Unauthorized, Status(HttpMethod.Post, $"actions/record?ip=127.0.0.1&port=41002&id=4&mode=2&token={t}"))
        Dim form As New FormUrlEncodedContent({New KeyValuePair(Of String, String)("token", Uri.UnescapeDataString(t)), New KeyValuePair(Of String, String)("data", "Door forced")})
        ' The same token on a third command route must also be refused.
        Assert.Equal(HttpStatusCode.Unauthorized, _Client.PostAsync($"alarms/plugin/{Guid.NewGuid()}", form).Result.StatusCode)
    End Sub

    <Fact>
    Public Sub GenericServerEventReachesTheServer()
        ' type=0 shows up as Event=0 and serverID=2 as Server=2, while int1..int3 and str1..str3
        ' become iData1..iData3 and strData1..strData3 in the server's log line.
        Assert.Equal(HttpStatusCode.OK, Status(HttpMethod.Post, $"actions?type=0&serverID=2&ip=127.0.0.1&port=41002&int1=7&int2=8&int3=9&str1=a&str2=b&str3=c&token={Token()}"))
        Assert.NotNull(_Fixture.WaitForLog(41002, "CMD_SERVER_EVENT_MESSAGE", "Server=2 Event=0 iData1=7 iData2=8 iData3=9 strData1=a strData2=b strData3=c"))
    End Sub

    <Fact>
    Public Sub TriggerEventReachesTheServer()
        ' Here the server is named by ip and port rather than by server ID; channel 6 arrives as
        ' Int1=6, once with Int2=1 and once with Int2=0.
        Assert.Equal(HttpStatusCode.OK, Status(HttpMethod.Post, $"actions/trigger?ip=127.0.0.1&port=41002&channel=6&token={Token()}"))
        Assert.NotNull(_Fixture.WaitForLog(41002, "CMD_TRIGGER_EXTERNAL_EVENT", "Int1=6 Int2=1"))
        Assert.NotNull(_Fixture.WaitForLog(41002, "CMD_TRIGGER_EXTERNAL_EVENT", "Int1=6 Int2=0"))
    End Sub

    <Fact>
    Public Sub RecordModeReachesTheServer()
        ' id=4 and mode=2 arrive as Int1 and Int2 of the recording-mode command.
        Assert.Equal(HttpStatusCode.OK, Status(HttpMethod.Post, $"actions/record?ip=127.0.0.1&port=41002&id=4&mode=2&token={Token()}"))
        Assert.NotNull(_Fixture.WaitForLog(41002, "CMD_SET_CAMERA_RECORDING_MODE", "Int1=4 Int2=2"))
    End Sub

    <Fact>
    Public Sub PluginAlarmIsSentToTheFirstServer()
        Dim id = Guid.NewGuid()
        ' A lambda, so each post gets a fresh token and a new form content.
        Dim form = Function(data As String) New FormUrlEncodedContent({New KeyValuePair(Of String, String)("token", Token()), New KeyValuePair(Of String, String)("data", data)})
        ' The success body is the JSON literal true; the request names no server, yet the alarm
        ' must reach 41001 carrying the GUID and the data text.
        Assert.Equal("true", _Client.PostAsync($"alarms/plugin/{id}", form("Door forced")).Result.Content.ReadAsStringAsync().Result)
        Assert.NotNull(_Fixture.WaitForLog(41001, "CMD_TRANSMIT_PLUGIN_ALARM", $"Str1={id} Str2=Door forced"))
        ' Empty data with the same GUID answers 500.
        Assert.Equal(HttpStatusCode.InternalServerError, _Client.PostAsync($"alarms/plugin/{id}", form("")).Result.StatusCode)
    End Sub

    <Fact>
    Public Sub MotionDataMarksAlarmsVideoFilesAndFrames()
        Dim bytes = _Client.GetByteArrayAsync($"cameras/1/motion?year=2026&month=12&day=1&token={Token()}").Result
        ' One 9-byte record per minute of the day: 1440 × 9 = 12960 bytes.
        Assert.Equal(1440 * 9, bytes.Length)
        ' A minute's record starts at minute × 9: a flag byte, then two UInt32 values at +1 and
        ' +5; for example, 9:15 is minute 555, which covers bytes 4995 to 5003.
        Dim record = Function(minute As Integer) (bytes(minute * 9), BitConverter.ToUInt32(bytes, minute * 9 + 1), BitConverter.ToUInt32(bytes, minute * 9 + 5))
        Assert.Equal((CByte(1), 2UI, 0UI), record(0))
        ' Minutes with flag 2 carry a nonzero third value (4500, 9000, 13500 below), while minutes
        ' with flag 1 carry 0.
        Assert.Equal((CByte(2), 11UI, 4500UI), record(9 * 60 + 15))
        Assert.Equal((CByte(1), 12UI, 0UI), record(10 * 60))
        Assert.Equal((CByte(2), 12UI, 9000UI), record(10 * 60 + 30))
        Assert.Equal((CByte(2), 16UI, 13500UI), record(14 * 60 + 45))
        ' Four minutes have flag 2 (the three checked above plus one more) and 1436 have flag 1;
        ' together they make 1440, so no minute holds any other flag.
        Assert.Equal(4, Enumerable.Range(0, 1440).Count(Function(m) bytes(m * 9) = 2))
        Assert.Equal(1436, Enumerable.Range(0, 1440).Count(Function(m) bytes(m * 9) = 1))
    End Sub

    <Fact>
    Public Sub MotionDataIsRefusedForACameraTheUserMayNotPlayBack()
        ' Operator may not play back camera 2, so the request gets 401.
        Assert.Equal(HttpStatusCode.Unauthorized, Status(HttpMethod.Get, $"cameras/2/motion?year=2026&month=12&day=1&token={Token("operator", "operator123")}"))
    End Sub

    <Fact>
    Public Sub FileAndFrameAreFoundByTime()
        ' Two files of 50 frames at 5 fps: 10:00:00-10:00:09.8 and 10:01:00-10:01:09.8.
        Dim file = Function(id As Integer, start As DateTime) New VideoFile(id, "", 1, 1, 50, start, start.AddSeconds(9.8)) With {
            .FrameTimeStamps = New InxSequenceParser(InxSequenceParser.Build(start, Enumerable.Range(0, 50).Select(Function(n) n * 200).ToArray()), 204)}
        Dim files As New List(Of VideoFile) From {file(7, #2026-12-01 10:00:00#), file(8, #2026-12-01 10:01:00#)}
        ' The lookup is a private instance method reached by reflection; its last two ByRef
        ' parameters, the file ID and the frame index, come back through args(2) and args(3).
        Dim find = GetType(V1.CamerasController).GetMethod("GetVideoFileAndIndexByTime", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim at = Function(time As DateTime)
                     Dim args As Object() = {files, time, 0, 0}
                     ' A match must be reported for every time below, including times before,
                     ' between or after the files.
                     Assert.True(CBool(find.Invoke(New V1.CamerasController(), args)))
                     Return (CInt(args(2)), CInt(args(3)))
                 End Function
        ' A time before the first file gives that file's first frame.
        Assert.Equal((7, 0), at(#2026-12-01 09:59:00#))
        ' 10:00:05.1 lies between frame 25 (at 5000 ms) and frame 26 (at 5200 ms), so the frame at
        ' or before the time is chosen.
        Assert.Equal((7, 25), at(#2026-12-01 10:00:05#.AddMilliseconds(100)))
        ' A time in the gap between the files gives the next file's first frame.
        Assert.Equal((8, 0), at(#2026-12-01 10:00:30#))
        ' A time after the last file gives its last frame, 49, at 10:01:09.8.
        Assert.Equal((8, 49), at(#2026-12-01 10:05:00#))
        ' A time after the last frame of a file (its end time may be later): the last frame.
        Dim three As New VideoFile(9, "", 1, 1, 3, #2026-12-01 10:02:00#, #2026-12-01 10:02:01#) With {
            .FrameTimeStamps = New InxSequenceParser(InxSequenceParser.Build(#2026-12-01 10:02:00#, {0, 200, 400}), 16)}
        ' The frames are at 0, 200 and 400 ms; 500 ms is past the last frame yet before the 1 s
        ' end time, and it still gives index 2.
        Assert.Equal(2, three.GetFrameIndexByTimeStamp(#2026-12-01 10:02:00#.AddMilliseconds(500)))
    End Sub

    <Fact>
    Public Sub FileStreamingInfoIsReadFromTheServersReply()
        ' A shared method looked up by name through the service's assembly, so it is invoked with
        ' Nothing as its target.
        Dim getInfo = GetType(ApplicationManager).Assembly.GetType("InsightAPIService.DataAccess").GetMethod("GetFileStreamingInfo")
        Dim user As New User() With {.UserName = "admin", .Password = "admin123"}
        Dim file As New VideoFile(11, "1_20261201_090000_3600.mjpg", 1, 1, 0, #2026-12-01 09:00:00#, #2026-12-01 09:59:59#)
        ' The call fills the file's frame size, rate, frame count, times and frame stamps in place
        ' from the server's reply, and returns True.
        Assert.True(CBool(getInfo.Invoke(Nothing, {file, user, 0L})))
        ' 18000 frames is one hour at 5 fps.
        Assert.Equal((320, 240, 5, 18000), (file.FrameWidth, file.FrameHeight, file.FrameRate, file.TotalFrames))
        Assert.Equal(#2026-12-01 09:00:00#, file.StartTime)
        ' The end time is that of the last frame: 17999 frames × 200 ms = 3599.8 s after the
        ' start, which is 09:59:59.8, not the 09:59:59 passed in.
        Assert.Equal(#2026-12-01 09:59:59#.AddMilliseconds(800), file.EndTime)
        ' Frame 9000 at 5 fps lies 1800 s after 9:00, which is 9:30.
        Assert.Equal(#2026-12-01 09:30:00#, file.FrameTimeStamps.GetTimestampDate(9000))
        ' For this second file the call returns False.
        Assert.False(CBool(getInfo.Invoke(Nothing, {New VideoFile(1, "x", 1, 99, 0, Date.MinValue, Date.MinValue), user, 0L})))
    End Sub

End Class
