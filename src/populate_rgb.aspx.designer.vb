Option Strict On
Option Explicit On


Partial Public Class populate_rgb
    
    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''btn_populate_finish_rgb_values control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_populate_finish_rgb_values As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btn_populate_redundant_finish_rgb_values control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_populate_redundant_finish_rgb_values As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''lbl_feedback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_feedback As Global.System.Web.UI.WebControls.Label
End Class
