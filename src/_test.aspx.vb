''' <summary>
''' Web page code-behind whose load handler is empty, adding no behaviour.
''' </summary>
Public Class _test
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
