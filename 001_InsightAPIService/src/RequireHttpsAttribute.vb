Imports System.Diagnostics.CodeAnalysis
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters

''' <summary>
''' Attribute that requires all incoming calls to the methods
''' that the attribute decorates to use the HTTPS protocol.
''' </summary>
Public Class RequireHttpsAttribute
    Inherits AuthorizationFilterAttribute

    Public Overrides Sub OnAuthorization(actionContext As HttpActionContext)

        ' Setting Response short-circuits the pipeline, so the action never runs for a non-HTTPS
        ' request. The client gets a 403 with the reason "HTTPS Required".
        If (actionContext.Request.RequestUri.Scheme <> Uri.UriSchemeHttps) Then
            actionContext.Response =
                   New HttpResponseMessage(HttpStatusCode.Forbidden) With {
                       .ReasonPhrase = "HTTPS Required"
                   }
        Else
            MyBase.OnAuthorization(actionContext)
        End If
    End Sub

End Class
