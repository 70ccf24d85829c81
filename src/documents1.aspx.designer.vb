Option Strict On
Option Explicit On


Partial Public Class documents1

    '''<summary>
    '''rpt_literature control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_literature As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''up_brochure_form control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_brochure_form As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''pnl_form control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_form As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''ph_brochure_form control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_brochure_form As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''hf_literature control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_literature As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''lst_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_title As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''val_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_title As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''tb_first_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_first_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_last_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_last_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_last_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_last_name As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''tb_email_address control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_email_address As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_regex_email control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_regex_email As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''tb_address_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_address_1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_address_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_address_1 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''tb_address_2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_address_2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_address_3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_address_3 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_city_town control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_city_town As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_city_town control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_city_town As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''tb_county control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_county As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_postcode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_postcode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_postcode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_postcode As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''cb_info control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_info As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btn_submit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_submit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ph_brochure_form_confirmation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_brochure_form_confirmation As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''ph_brochure_form_confirmation_find_retailer_link control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_brochure_form_confirmation_find_retailer_link As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lb_nearest_retailer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_nearest_retailer As Global.System.Web.UI.WebControls.LinkButton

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
End Class
