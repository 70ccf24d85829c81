''' <summary>
''' Sends every request for this page straight to the external ordering site.
''' </summary>
Public Class _default3
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Redirect ends the response here, so nothing after it runs.
        Response.Redirect("https://orderonline.example")
    End Sub

End Class
