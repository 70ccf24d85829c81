''' <summary>
''' Empty code-behind page: its load handler runs no code.
''' </summary>
Public Class range_slider
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub


End Class
