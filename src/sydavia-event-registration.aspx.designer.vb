Partial Public Class sydavia_event_registration

    '''<summary>
    '''up_event_registration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_event_registration As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''ph_event_heading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_event_heading As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lit_event_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_event_title As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_event_duration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_event_duration As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ph_registration_form control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_registration_form As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''tb_register_company_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_register_company_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_register_account_number control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_register_account_number As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_register_primary_contact_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_register_primary_contact_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_register_email_address control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_register_email_address As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''cb_register_confirm_t_c control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_register_confirm_t_c As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btn_submit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_submit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ph_registration_confirmation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_registration_confirmation As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lit_confirmation_company_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_confirmation_company_name As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_confirmation_account_number control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_confirmation_account_number As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_confirmation_primary_contact_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_confirmation_primary_contact_name As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_confirmation_email_address control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_confirmation_email_address As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ph_registration_not_yet_open control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_registration_not_yet_open As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lit_registration_opens_date control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_registration_opens_date As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ph_registration_now_closed control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_registration_now_closed As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''ph_invalid_request control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_invalid_request As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''ph_t_and_c control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_t_and_c As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lit_t_and_c_content control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_t_and_c_content As Global.System.Web.UI.WebControls.Literal
End Class
