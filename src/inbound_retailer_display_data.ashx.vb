' HTTP handler that answers every request with a fixed plain-text greeting, reads nothing from the
' request, and reports itself as not reusable across requests.
Imports System
Imports System.Web

Public Class inbound_retailer_display_data
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Response.ContentType = "text/plain"
        context.Response.Write("Hello World!")
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
