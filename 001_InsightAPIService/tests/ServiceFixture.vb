Imports InsightAPIService

''' <summary>
''' Starts the stand-in recording servers of the sample data and the service once for the tests, as
''' APIService.OnStart does, and stops them at the end.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Public ReadOnly Client As HttpClient
    ''' <summary>Every line the stand-in recording servers wrote, each as "PORT line".</summary>
    Public ReadOnly ServerLog As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly _RecordingServers As New List(Of Diagnostics.Process)

    Public Sub New()
        SampleDatabase.Create()
        StartRecordingServer(41001, "1,2")
        StartRecordingServer(41002, "3,4")
        ApplicationManager.StartService()
        Client = New HttpClient() With {.BaseAddress = New Uri(ApplicationManager.ListenAddress & "api/v1/")}
    End Sub

    ''' <summary>The first line the server on port logged that contains every text (waits up to 5 s); Nothing if none.</summary>
    Public Function WaitForLog(port As Integer, ParamArray texts As String()) As String
        Dim found As String = Nothing
        Threading.SpinWait.SpinUntil(Function()
                                         found = ServerLog.FirstOrDefault(Function(l) l.StartsWith(port & " ") AndAlso texts.All(Function(t) l.Contains(t)))
                                         Return found IsNot Nothing
                                     End Function, 5000)
        Return found
    End Function

    Private Sub StartRecordingServer(port As Integer, cameraIDs As String)
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RecordingServer.exe")
        Dim p As New Diagnostics.Process() With {.StartInfo = New Diagnostics.ProcessStartInfo("mono", $"""{exe}"" {port} {cameraIDs}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}}
        AddHandler p.OutputDataReceived, Sub(s, e)
                                             If e.Data IsNot Nothing Then ServerLog.Enqueue(port & " " & e.Data)
                                         End Sub
        p.Start()
        _RecordingServers.Add(p)
        p.BeginOutputReadLine()
        If WaitForLog(port, "listening on") Is Nothing Then Throw New InvalidOperationException($"The stand-in recording server did not start on port {port}.")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Dispose()
        ApplicationManager.StopService()
        For Each p In _RecordingServers
            p.Kill()
            p.WaitForExit()
        Next
    End Sub
End Class

<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
