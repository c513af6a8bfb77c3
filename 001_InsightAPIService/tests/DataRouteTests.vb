Imports Newtonsoft.Json.Linq
Imports InsightAPIService

''' <summary>The read routes on the sample database (db/sample.sql).</summary>
<Collection("Service")>
Public Class DataRouteTests

    ' The sample day, 2026-12-01, in unix seconds.
    Private Const DayStart As Long = 1796083200
    ''' <summary>
    ''' DayStart plus 86399 seconds is the day's last second, so a DayStart..DayEnd range spans the
    ''' whole day inclusively.
    ''' </summary>
    Private Const DayEnd As Long = 1796169599

    Private ReadOnly _Client As HttpClient

    Public Sub New(fixture As ServiceFixture)
        _Client = fixture.Client
    End Sub

    Private Function GetJson(path As String) As JToken
        Return JToken.Parse(_Client.GetStringAsync(path).Result)
    End Function

    Private Function Ids(path As String, name As String) As Integer()
        ' Sorted, so the assertions do not depend on the order in which the route returns rows.
        Return GetJson(path).Select(Function(x) CInt(x(name))).OrderBy(Function(x) x).ToArray()
    End Function

    Private Function Status(path As String) As HttpStatusCode
        ' Unlike GetStringAsync, GetAsync does not throw on an error status, so a 404 can be
        ' asserted.
        Return _Client.GetAsync(path).Result.StatusCode
    End Function

    <Fact>
    Public Sub CamerasListTheActiveOnesAndAnswer404ForAnUnknownId()
        Assert.Equal({1, 2, 3, 4}, Ids("cameras", "ID"))
        Assert.True(CBool(GetJson("cameras/2")("IsPtz")))
        Assert.Equal(HttpStatusCode.NotFound, Status("cameras/99"))
        ' Camera 1 has alarms 1–5 in all; the first 37800 seconds (10.5 hours) of the day hold
        ' only 2 and 3.
        Assert.Equal({1, 2, 3, 4, 5}, Ids("cameras/1/alarms", "AlarmID"))
        Assert.Equal({2, 3}, Ids($"cameras/1/alarms?unixStartTime={DayStart}&unixEndTime={DayStart + 37800}", "AlarmID"))
        Assert.Equal(25, GetJson("cameras/1/files").Count())
        ' Camera 1 has 25 files in all, of which the day's first hour holds files 2 and 3.
        Assert.Equal({2, 3}, Ids($"cameras/1/files?unixStartTime={DayStart}&unixEndTime={DayStart + 3600}", "FileID"))
    End Sub

    <Fact>
    Public Sub FilesFromAStartTimeAloneRunToTheLastFile()
        ' With only a start time, the range runs to the last file; from 10 hours in, that is every
        ' file numbered 12 or more, which relies on file ids rising with time.
        Assert.Equal(Ids("cameras/1/files", "FileID").Where(Function(id) id >= 12), Ids($"cameras/1/files?unixStartTime={DayStart + 36000}", "FileID"))
    End Sub

    <Fact>
    Public Sub AlarmsAndFilesByTimeRangeCoverEveryCamera()
        ' Across all cameras the whole day holds alarms 2–6; alarm 1, listed for camera 1 when no
        ' range is given, falls outside it.
        Assert.Equal({2, 3, 4, 5, 6}, Ids($"alarms?unixStartTime={DayStart}&unixEndTime={DayEnd}", "AlarmID"))
        Dim files = GetJson($"files?unixStartTime={DayStart + 36000}&unixEndTime={DayStart + 39600}")
        ' Keys are camera:file strings sorted as text; 10 to 11 hours in gives two files each from
        ' cameras 1 and 3.
        Assert.Equal({"1:12", "1:13", "3:26", "3:27"}, files.Select(Function(f) $"{f("CameraID")}:{f("FileID")}").OrderBy(Function(x) x).ToArray())
    End Sub

    <Fact>
    Public Sub ServersListTheActiveOnesWithTheirLogs()
        Assert.Equal({1, 2}, Ids("servers", "ID"))
        Assert.Equal(41002, CInt(GetJson("servers/2")("CommandPort")))
        Assert.Equal(HttpStatusCode.NotFound, Status("servers/3"))
        Assert.Equal({1, 2}, Ids("servers/1/log", "LogID"))
        ' Between 9 and 10 hours into the day, only log 2 falls.
        Assert.Equal({2}, Ids($"servers/1/log?unixStartTime={DayStart + 32400}&unixEndTime={DayStart + 36000}", "LogID"))
        Assert.Equal({1, 2, 3, 4, 5}, Ids("logs", "LogID"))
        Assert.Equal({3, 4, 5}, Ids("logs/2", "LogID"))
    End Sub

    <Fact>
    Public Sub TasksLayoutsAndMaps()
        Assert.Contains(1, Ids("actions", "TaskID"))
        ' TaskActions comes back as a JSON object keyed by text, so the action is read with the
        ' key "2".
        Assert.Equal(2, CInt(GetJson("actions").Single(Function(t) CInt(t("TaskID")) = 1)("TaskActions")("2")("Type")))
        Dim layout = GetJson("layouts/1")
        ' By LayoutItemType, these are two cameras, a static image and a URL.
        Assert.Equal({2, 2, 4, 5}, layout("LayoutItems").Select(Function(i) CInt(i("ItemType"))).OrderBy(Function(x) x).ToArray())
        Assert.Equal({1, 2, 3}, Ids("layouts", "ID"))
        ' A layout built from the definition "0-99" yields a camera item for camera 99, though no
        ' listed camera has that id.
        Assert.Equal(99, CType(New Layout(9, 1, "Gone", 4, "0-99", "").LayoutItems(0), CameraLayoutItem).CameraID)
        Assert.Equal({1, 2}, Ids("maps", "ID"))
        Assert.Equal(3, GetJson("maps/1")("MapItems").Count())
        Assert.Equal(HttpStatusCode.NotFound, Status("maps/9"))
        Dim image = _Client.GetAsync("maps/1/image").Result
        Assert.Equal("image/jpeg", image.Content.Headers.ContentType.MediaType)
        ' A JPEG starts with the bytes FF D8.
        Assert.Equal(New Byte() {&HFF, &HD8}, image.Content.ReadAsByteArrayAsync().Result.Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub BookmarksOfTheEventDayUnderADayFirstCulture()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' en-GB reads dates day first, so the bookmark lookup must not depend on the thread's
        ' culture.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("en-GB")
        Try
            ' A VB date literal is month/day whatever the culture.
            Dim row = DataAccess.GetBookmarks(1, #12/1/2026#).Tables(0).Rows.Cast(Of Data.DataRow)().Single()
            Assert.Equal((4, 720), (CInt(row("LogID")), CInt(row("StartPoint"))))
        Finally
            ' Restores the thread's culture even when the test fails.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub UsersGroupsAndPermissions()
        Assert.Equal({1, 2, 3}, Ids("security/users", "UserID"))
        Assert.Equal("operator", GetJson("security/users/2")("UserName").ToString())
        Assert.Equal(2, CInt(GetJson("security/users/operator")("UserID")))
        Assert.Equal({10, 11}, Ids("security/groups", "GroupID"))
        ' Asked by id, the route answers a one-item list rather than a single object.
        Assert.Equal({11}, Ids("security/groups/11", "GroupID"))
        Assert.Equal(11, CInt(GetJson("security/groups/Operators")("GroupID")))
        Assert.Equal(11, CInt(GetJson("security/permissions/1")("UserOrGroupID")))
        ' Permissions by group id and by group name must serialize identically; the next line
        ' checks the same for users.
        Assert.Equal(GetJson("security/permissions/groups/11").ToString(), GetJson("security/permissions/groups/Operators").ToString())
        Assert.Equal(GetJson("security/permissions/users/2").ToString(), GetJson("security/permissions/users/operator").ToString())
        Assert.NotEmpty(GetJson("security/permissions"))
    End Sub

    <Fact>
    Public Sub XmlIsServedOnRequest()
        Dim request As New HttpRequestMessage(HttpMethod.Get, "servers/1")
        request.Headers.Accept.ParseAdd("application/xml")
        ' The Accept header alone switches the reply to XML.
        Dim xml = XDocument.Parse(_Client.SendAsync(request).Result.Content.ReadAsStringAsync().Result)
        ' Matched by LocalName, so any namespace on the elements is ignored.
        Assert.Equal("Recorder A", xml.Root.Elements().First(Function(e) e.Name.LocalName = "Name").Value)
    End Sub

    <Fact>
    Public Sub TheCacheRefreshReloadsAndLooksUp()
        ' Reloads the cache before the lookups below.
        Assert.True(CacheManager.RefreshApplicationCache())
        Assert.Equal("admin", CacheManager.GetAdminUser().UserName)
        Assert.Equal({10}, CacheManager.GetGroupIDsOfUser(1).ToArray())
        Assert.Null(CacheManager.GetUserByName("nobody"))
        Assert.Equal(2, CacheManager.GetCameraPermissionsByUserOrGroupID(1).Single().CameraID)
        Dim tour As New IO.MemoryStream()
        ' Serializes the cached guard tour with the data-contract serializer to check that its
        ' Name member is written.
        Call New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(GuardTourItem)).WriteObject(tour, CacheManager.GuardTours(1))
        Assert.Contains("""Name"":""Perimeter guard tour""", Text.Encoding.UTF8.GetString(tour.ToArray()))
    End Sub

End Class
