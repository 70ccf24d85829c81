Option Strict On
Option Explicit On


Partial Public Class find_a_retailer

    '''<summary>
    '''ph_slider_and_intro control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_slider_and_intro As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''tb_find_retailer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_find_retailer As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btn_find_a_retailer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_find_a_retailer As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_use_current_location control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_use_current_location As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_auto_use_current_location control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_auto_use_current_location As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''hf_current_location_latitude control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_current_location_latitude As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hf_current_location_longitude control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_current_location_longitude As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''ph_results_content control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_results_content As Global.System.Web.UI.WebControls.PlaceHolder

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

    '''<summary>
    '''ph_no_retailers_found_in_area control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_no_retailers_found_in_area As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lit_no_retailers_near_location control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_no_retailers_near_location As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ph_search_area_too_wide control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_search_area_too_wide As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''ph_no_location_matches_for_search_term control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_no_location_matches_for_search_term As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lit_no_location_matches_for_search_term control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_no_location_matches_for_search_term As Global.System.Web.UI.WebControls.Literal
End Class
