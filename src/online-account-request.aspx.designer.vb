Partial Public Class online_account_request

    '''<summary>
    '''up_online_account_request control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_online_account_request As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''ph_online_request_form control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_online_request_form As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lbl_email_send_error_message control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_email_send_error_message As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''tb_company_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_company_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_company_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_company_name As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''tb_account_number control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_account_number As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_account_number control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_account_number As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''tb_contact_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_contact_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_contact_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_contact_name As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''tb_email control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_email As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_email control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_email As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''val_regex_email control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_regex_email As Global.System.Web.UI.WebControls.RegularExpressionValidator

    '''<summary>
    '''tb_telephone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_telephone As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_telephone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_telephone As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''btn_submit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_submit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ph_confirmation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_confirmation As Global.System.Web.UI.WebControls.PlaceHolder
End Class
