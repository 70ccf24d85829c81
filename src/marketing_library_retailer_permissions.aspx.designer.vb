Option Strict On
Option Explicit On


Partial Public Class marketing_library_retailer_permissions

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''btn_set_permission_defaults control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_set_permission_defaults As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ph_permissions_set_complete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_permissions_set_complete As Global.System.Web.UI.WebControls.PlaceHolder
End Class
