''' <summary>
''' The menu of the admin_master header: shows the signed-in admin's name and marks the active
''' menu item (a HyperLink with the ID "hyp_" and the item name) and the container's CSS class.
''' </summary>
Public Class admin_main_menu
    Inherits System.Web.UI.UserControl

    Protected WithEvents lbl_admin_user_name As Global.System.Web.UI.WebControls.Label
    Protected WithEvents div_menu As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Public Property admin_user_name As String
        Get
            Return lbl_admin_user_name.Text
        End Get
        Set(value As String)
            lbl_admin_user_name.Text = value
        End Set
    End Property

    Public Sub set_active_menu_item(menu_item As String)
        Dim hyp_item As HyperLink = TryCast(div_menu.FindControl("hyp_" & menu_item), HyperLink)
        If hyp_item IsNot Nothing Then hyp_item.CssClass = "selected"
    End Sub

    Public Sub set_active_menu_container(css_class As String)
        div_menu.Attributes("class") = css_class
    End Sub
End Class
