Option Strict On
Option Explicit On


Partial Public Class import_retailers

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ph_data_source_preview control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_data_source_preview As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''gv_retailers_source_data_preview control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gv_retailers_source_data_preview As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''btn_import_retailers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_import_retailers As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ph_import_complete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_import_complete As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lit_import_complete_report control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_import_complete_report As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''gv_import_report control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gv_import_report As Global.System.Web.UI.WebControls.GridView
End Class
