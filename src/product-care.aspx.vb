''' <summary>
''' Page with an empty load handler, so it adds no code-behind logic.
''' </summary>
Public Class product_care
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

End Class
