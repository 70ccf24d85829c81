Partial Public Class prospective_retailers

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''sm_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sm_1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''up_prospective_retailers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_prospective_retailers As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''ph_prospective_retailers_valid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_prospective_retailers_valid As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''rpt_prospective_retailers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_prospective_retailers As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''ph_prospective_retailers_invalid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_prospective_retailers_invalid As Global.System.Web.UI.WebControls.PlaceHolder
End Class
