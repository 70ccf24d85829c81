''' <summary>
''' A hidden button's click redirects to an admin page chosen by the request's target value: "yk"
''' goes to your_kitchens.aspx, "n" to news.aspx, and anything else, including no value, to
''' retailers.aspx.
''' </summary>
Public Class facebook_login : Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub btn_hidden_redirect_Click(sender As Object, e As EventArgs) Handles btn_hidden_redirect.Click

        Dim target As String = Request("target")

        Select Case target
            'all options
            Case "yk"
                Response.Redirect("~/admin/your_kitchens.aspx")
            Case "n"
                Response.Redirect("~/admin/news.aspx")
            Case Else
                Response.Redirect("~/admin/retailers.aspx")
        End Select

    End Sub

End Class
