Partial Public Class retailer_update_details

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
    '''up_update_retailer_details control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_update_retailer_details As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''pnl_invalid_request control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_invalid_request As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnl_update_details_form control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_update_details_form As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''tb_edit_retailer_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_retailer_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_retailer_name As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''custom_val_retailer_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_retailer_name As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''tb_edit_retailer_trading_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_trading_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_address_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_address_1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_address_2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_address_2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_address_3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_address_3 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_address_4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_address_4 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_postcode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_postcode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_country control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_country As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_email control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_email As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_regex_email control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_regex_email As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''tb_edit_retailer_telephone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_telephone As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_hours_Mon control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_hours_Mon As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_hours_Tue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_hours_Tue As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_hours_Wed control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_hours_Wed As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_hours_Thur control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_hours_Thur As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_hours_Fri control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_hours_Fri As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_hours_Sat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_hours_Sat As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_hours_Sun control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_hours_Sun As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_retailer_description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_retailer_description As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btn_submit_details control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_submit_details As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnl_form_feedback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_form_feedback As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''validation_summary_popup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents validation_summary_popup As Global.System.Web.UI.WebControls.ValidationSummary

    '''<summary>
    '''lb_form_feedback_continue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_form_feedback_continue As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''pnl_update_details_confirmation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_update_details_confirmation As Global.System.Web.UI.WebControls.Panel
End Class
