''' <summary>
''' Plays camera 1 through the started service's playback routes: a token from the authenticate
''' route, a GoToPlaybackTime, then GetNextImage steps, each checked by the time in the reply's
''' trailer. At the sample's 5 fps, a step scale of 10 moves the position 10 / 5 = 2 seconds, so the
''' next frame is at +2; stepping back 5 (1 second) from there puts the frame after at +1. A bad
''' token, or a camera the operator may not play back, must answer 401.
''' </summary>
<Collection("Service")>
Public Class PlaybackSessionTests

    ' 2026-12-01 10:00:00, inside camera 1's sample recording.
    Private Const TenOClock As Long = 1796119200

    Private ReadOnly _Client As HttpClient

    Public Sub New(fixture As ServiceFixture)
        _Client = fixture.Client
    End Sub

    Private Function Token(name As String, password As String) As String
        Dim form As New FormUrlEncodedContent({New KeyValuePair(Of String, String)("password", password)})
        ' The route answers the token as a JSON string, hence the quote trim; the password goes in
        ' the form body, not the query.
        Return _Client.PostAsync($"authenticate?name={name}&expiresInSeconds=600", form).Result.Content.ReadAsStringAsync().Result.Trim(""""c)
    End Function

    ''' <summary>The frame's unix time from the trailer, after checking the body is a JPEG.</summary>
    Private Function NextFrameTime(t As String, direction As String, scale As Integer) As Long
        Dim body = _Client.GetByteArrayAsync($"PlaybackSession/1/GetNextImage?direction={direction}&currentStepScale={scale}&token={t}").Result
        Assert.Equal(New Byte() {&HFF, &HD8}, body.Take(2).ToArray())
        ' The last 12 bytes must be zero, and the 4 before them, read with BitConverter as the
        ' service wrote them, give the frame's unix seconds.
        Assert.Equal(New Byte(11) {}, body.Skip(body.Length - 12).ToArray())
        Return BitConverter.ToUInt32(body, body.Length - 16)
    End Function

    <Fact>
    Public Sub FramesArePlayedFromThePositionInBothDirections()
        Dim t = Token("operator", "operator123")
        Dim moved = _Client.PostAsync($"PlaybackSession/1/GoToPlaybackTime?playDateTime={TenOClock}&token={t}", New ByteArrayContent({})).Result
        Assert.Equal(HttpStatusCode.OK, moved.StatusCode)
        ' 5 fps: ten frames forward are two seconds, five back one.
        Assert.Equal(TenOClock, NextFrameTime(t, "Forward", 10))
        Assert.Equal(TenOClock + 2, NextFrameTime(t, "Backward", 5))
        Assert.Equal(TenOClock + 1, NextFrameTime(t, "Forward", 5))
        Assert.Equal(HttpStatusCode.Unauthorized, _Client.GetAsync("PlaybackSession/1/GetNextImage?direction=Forward&currentStepScale=1&token=bad").Result.StatusCode)
        Assert.Equal(HttpStatusCode.Unauthorized, _Client.GetAsync($"PlaybackSession/3/GetNextImage?direction=Forward&currentStepScale=1&token={t}").Result.StatusCode)
    End Sub

End Class
