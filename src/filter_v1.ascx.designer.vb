Option Strict On
Option Explicit On


Partial Public Class filter_v1

    '''<summary>
    '''updatePanel_filter_v1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_filter_v1 As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lst_filter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_filter As Global.System.Web.UI.WebControls.ListBox
End Class
