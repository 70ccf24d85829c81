Option Strict On
Option Explicit On

Partial Public Class delete_retailer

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
    '''up_main control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_main As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''rpt_retailers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_retailers As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''pnl_confirm_delete_popup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_confirm_delete_popup As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnl_form_feedback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_form_feedback As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lit_id control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_id As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_sydavia_id control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_sydavia_id As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_name As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_trading_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_trading_name As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_account_number control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_account_number As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_postcode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_postcode As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_retailer_displays_count control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_retailer_displays_count As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_retailer_user_count control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_retailer_user_count As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_your_projects_count control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_your_projects_count As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_projects_of_the_season_count control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_projects_of_the_season_count As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_news_items_count control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_news_items_count As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''btn_confirm_delete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_confirm_delete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_cancel_delete_confirmation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_cancel_delete_confirmation As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnl_delete_results control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_delete_results As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnl_delete_results_content control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_delete_results_content As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''ph_delete_successful control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_delete_successful As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lit_retailer_id_delete_successful control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_retailer_id_delete_successful As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ph_delete_failed control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_delete_failed As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lit_retailer_id_delete_failed control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_retailer_id_delete_failed As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_failed_description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_failed_description As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''btn_results_close control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_results_close As Global.System.Web.UI.WebControls.Button
End Class
