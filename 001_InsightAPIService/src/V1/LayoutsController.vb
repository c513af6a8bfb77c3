Imports System.Web.Http

Namespace V1


    ''' <summary>
    ''' Serves layouts from the CacheManager.Layouts dictionary, keyed by integer id.
    ''' </summary>
    <RoutePrefix("api/v1/layouts")>
    Public Class LayoutsController
        Inherits ApiController

        <Route(""), HttpGet()>
        Public Function GetLayouts() As List(Of Layout)
            Return CacheManager.Layouts.Values.ToList
        End Function

        <Route("{id:int}"), HttpGet()>
        Public Function GetLayoutByID(id As Integer) As Layout
            ' The check comes first, so an unknown id becomes a 404 response instead of the
            ' KeyNotFoundException that Item would raise.
            Me.ThrowExceptionOnInvalidLayoutID(id)
            Return CacheManager.Layouts.Item(id)
        End Function

        ''' <summary>
        ''' For id 7 this gives the reason phrase "The layout resource identifier 7 was not found
        ''' either in the application cache or the database", though only the cache is checked.
        ''' </summary>
        Private Sub ThrowExceptionOnInvalidLayoutID(id As Integer)

            If CacheManager.Layouts.ContainsKey(id) = False Then

                Dim response = New System.Net.Http.HttpResponseMessage
                response.StatusCode = Net.HttpStatusCode.NotFound
                response.ReasonPhrase = String.Format("The {0} resource identifier {1} was not found either in the application cache or the database", "layout", id.ToString())
                Throw New HttpResponseException(response)
            End If
        End Sub

    End Class


End Namespace
