Imports System.Configuration
Imports System.IO
Imports System.Web.Http
Imports Microsoft.Owin.Hosting
Imports Owin

''' <summary>
''' Starts and stops what the service runs: the self-hosted Web API on the configured address.
''' </summary>
Public Class ApplicationManager

    Private Shared _WebApp As IDisposable

    ''' <summary>The address the Web API listens on (appSettings ListenAddress).</summary>
    Public Shared ReadOnly Property ListenAddress As String
        Get
            Return ConfigurationManager.AppSettings("ListenAddress")
        End Get
    End Property

    Public Shared Sub StartService()
        CacheManager.InitApplicationCache()
        _WebApp = WebApp.Start(ListenAddress, AddressOf ConfigureWebApi)
    End Sub

    Public Shared Sub StopService()
        If _WebApp IsNot Nothing Then
            _WebApp.Dispose()
            _WebApp = Nothing
        End If
    End Sub

    ''' <summary>The folder clips are written to (appSettings ClipDirectory), with a trailing separator.</summary>
    Public Shared Function GetTempDirectory() As String
        Dim dir As String = ConfigurationManager.AppSettings("ClipDirectory")
        If String.IsNullOrEmpty(dir) Then dir = Path.Combine(Path.GetTempPath(), "InsightAPIService")
        Directory.CreateDirectory(dir)
        Return dir.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    End Function

    Private Shared Sub ConfigureWebApi(app As IAppBuilder)
        Dim config As New HttpConfiguration()
        config.MapHttpAttributeRoutes()
        app.UseWebApi(config)
        config.EnsureInitialized()
    End Sub

End Class
