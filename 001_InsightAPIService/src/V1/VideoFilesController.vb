' Exposes a GET endpoint at api/v1/files that turns Unix start and end times into dates and
' returns the matching video files from the data layer.
Imports System.Web.Http
Imports InsightAPIService.V1

Namespace V1
    <RoutePrefix("api/v1/files")>
    Public Class VideoFilesController
        Inherits ApiController

        <Route("")>
        <HttpGet()>
        Public Function GetVideoFilesByCameraIDAndTimeRange(<FromUri> unixStartTime As Long, <FromUri> unixEndTime As Long) As List(Of VideoFile)

            Dim dteStartTime As DateTime = Utilities.GetDateFromUnixTime(unixStartTime)
            Dim dteEndTime As DateTime = Utilities.GetDateFromUnixTime(unixEndTime)

            ' Only the two converted times vary per request; the other two arguments are fixed.
            Return DataAccess.GetVideoFilesByTimeRange(0, dteStartTime, dteEndTime, 5000)
        End Function

    End Class
End Namespace
