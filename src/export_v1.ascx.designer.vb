Option Strict On
Option Explicit On


Partial Public Class export_v1

    '''<summary>
    '''updatePanel_export_v1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_export_v1 As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''div_export_results control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_export_results As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btn_export control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_export As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ph_download_ready control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_download_ready As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''btn_auto_download control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_auto_download As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_close_download control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_close_download As Global.System.Web.UI.WebControls.Button
End Class
