''' <summary>
''' Checks that the test route answers GET, POST, PUT and DELETE with 200, giving an XML string when
''' Accept asks for XML and a JSON string by default.
''' </summary>
<Collection("Service")>
Public Class TestRouteTests

    Private ReadOnly _Client As HttpClient

    Public Sub New(fixture As ServiceFixture)
        _Client = fixture.Client
    End Sub

    <Fact>
    Public Sub EachVerbAnswersOnTheTestRoute()
        For Each verb In {"GET", "POST", "PUT", "DELETE"}
            Dim request As New HttpRequestMessage(New HttpMethod(verb), "test")
            request.Headers.Accept.ParseAdd("application/xml")
            Dim response = _Client.SendAsync(request).Result
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Assert.Contains($"Http {verb} Success</string>", response.Content.ReadAsStringAsync().Result)
        Next
        Assert.Equal("""Http GET Success""", _Client.GetStringAsync("test").Result)
    End Sub

End Class
