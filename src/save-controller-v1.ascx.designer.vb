Option Strict On
Option Explicit On


Partial Public Class save_controller_v1
    
    '''<summary>
    '''updatePanel_save_controller_v1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_save_controller_v1 As Global.System.Web.UI.UpdatePanel
End Class
