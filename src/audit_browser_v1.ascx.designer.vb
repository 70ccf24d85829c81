Option Strict On
Option Explicit On


Partial Public Class audit_browser_v1

    '''<summary>
    '''up_audit_browser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_audit_browser As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''ph_no_browser_content control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_no_browser_content As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''ph_browser_content control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_browser_content As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''gv_audit_contents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gv_audit_contents As Global.System.Web.UI.WebControls.GridView
End Class
