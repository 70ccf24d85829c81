Partial Public Class display_search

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
    '''lbl_search_term_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_search_term_1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_search_term_2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_search_term_2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ph_search_form control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_search_form As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''tb_display_search_postcode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_display_search_postcode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ph_no_criteria_selected control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_no_criteria_selected As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''rpt_collections control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_collections As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''btn_display_search control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_display_search As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ph_search_results control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_search_results As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lb_search_again control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_search_again As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ph_premium_results control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_premium_results As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''rpt_search_results_premium control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_search_results_premium As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''ph_non_premium_results control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_non_premium_results As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''rpt_search_results_non_premium control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_search_results_non_premium As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''ph_no_results control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_no_results As Global.System.Web.UI.WebControls.PlaceHolder
End Class
