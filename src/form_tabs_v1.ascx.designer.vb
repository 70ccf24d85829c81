Option Strict On
Option Explicit On

Partial Public Class form_tabs_v1

    '''<summary>
    '''updatePanel_list_v2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_list_v2 As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''bl_tabs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bl_tabs As Global.System.Web.UI.WebControls.BulletedList

    '''<summary>
    '''ph_admin_form_control control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_admin_form_control As Global.System.Web.UI.WebControls.PlaceHolder
End Class
