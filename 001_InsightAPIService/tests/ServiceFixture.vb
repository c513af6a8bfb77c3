Imports InsightAPIService

''' <summary>Starts the service once for the tests, as APIService.OnStart does, and stops it at the end.</summary>
Public Class ServiceFixture
    Implements IDisposable

    Public ReadOnly Client As HttpClient

    Public Sub New()
        SampleDatabase.Create()
        ApplicationManager.StartService()
        Client = New HttpClient() With {.BaseAddress = New Uri(ApplicationManager.ListenAddress & "api/v1/")}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Dispose()
        ApplicationManager.StopService()
    End Sub
End Class

<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
