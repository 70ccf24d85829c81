Option Strict On
Option Explicit On


Partial Public Class range_search

    '''<summary>
    '''up_range_search control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_range_search As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''ph_search_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_search_title As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''ph_search_results_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_search_results_title As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lbl_search_terms control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_search_terms As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ph_search_form control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_search_form As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''ph_checkboxes_finish_types control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_checkboxes_finish_types As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''ph_checkboxes_features control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_checkboxes_features As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''btn_range_search control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_range_search As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ph_no_criteria_selected control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_no_criteria_selected As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''ph_search_results control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_search_results As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lb_back control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_back As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''rpt_search_results control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_search_results As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''ph_no_results control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_no_results As Global.System.Web.UI.WebControls.PlaceHolder
End Class
