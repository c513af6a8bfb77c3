Imports System.Web.Http

Namespace V1


    ''' <summary>
    ''' Serves facility maps from CacheManager.FacilityMaps; the metadata route and the image route
    ''' share one id check.
    ''' </summary>
    <RoutePrefix("api/v1/maps")>
    Public Class MapsController
        Inherits ApiController

        <Route(""), HttpGet()>
        Public Function GetMaps() As List(Of FacilityMap)
            Return CacheManager.FacilityMaps.Values.ToList
        End Function

        <Route("{id:int}"), HttpGet()>
        Public Function GetMap(id As Integer) As FacilityMap
            ' Validated first, so an unknown id gives 404 rather than the KeyNotFoundException
            ' from Item.
            Me.ThrowExceptionOnInvalidMapID(id)
            Return CacheManager.FacilityMaps.Item(id)
        End Function

        <Route("{id:int}/image"), HttpGet()>
        Public Function GetMapImage(id As Integer) As System.Net.Http.HttpResponseMessage
            Me.ThrowExceptionOnInvalidMapID(id)
            Dim response = New Net.Http.HttpResponseMessage
            With response
                ' The stored bytes are sent as they are and labelled image/jpeg whatever their
                ' actual format.
                .Content = New Net.Http.ByteArrayContent(CacheManager.FacilityMaps(id).ImageData)
                .StatusCode = Net.HttpStatusCode.OK
                .Content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("image/jpeg")
                ' Private keeps shared caches from storing the image, and no-cache makes a client
                ' revalidate before reusing its copy.
                .Headers.CacheControl = New System.Net.Http.Headers.CacheControlHeaderValue()
                .Headers.CacheControl.Private = True
                .Headers.CacheControl.NoCache = True
            End With
            Return response
        End Function

        ''' <summary>
        ''' Throws a 404 HttpResponseException with a "map" reason phrase when the id is not in the
        ''' cache.
        ''' </summary>
        Private Sub ThrowExceptionOnInvalidMapID(id As Integer)

            If CacheManager.FacilityMaps.ContainsKey(id) = False Then

                Dim response = New System.Net.Http.HttpResponseMessage
                response.StatusCode = Net.HttpStatusCode.NotFound
                response.ReasonPhrase = String.Format("The {0} resource identifier {1} was not found either in the application cache or the database", "map", id.ToString())
                Throw New HttpResponseException(response)
            End If
        End Sub


    End Class


End Namespace
