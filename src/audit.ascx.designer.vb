Option Strict On
Option Explicit On


Partial Public Class audit_v1

    '''<summary>
    '''updatePanel_list_v2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_list_v2 As Global.System.Web.UI.UpdatePanel
End Class
