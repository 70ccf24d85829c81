Partial Public Class admin_finish_type_form

    '''<summary>
    '''updatePanel_collection_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_collection_edit As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''pnl_finish_type_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_finish_type_edit As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''hf_native_lock_timestamp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_native_lock_timestamp As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''cb_edit_finish_type_active control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_edit_finish_type_active As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_edit_finish_type_public_item control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_edit_finish_type_public_item As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''tb_edit_finish_type_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_finish_type_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_finish_type_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_finish_type_name As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''custom_val_finish_type_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_finish_type_name As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''tb_edit_finish_type_description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_finish_type_description As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_finish_type_SEO_phrase control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_finish_type_SEO_phrase As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''cb_edit_finish_type_include_in_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_edit_finish_type_include_in_name As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_edit_finish_type_display_on_site control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_edit_finish_type_display_on_site As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btn_edit_finish_type_close control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_finish_type_close As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_edit_finish_type_revert control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_finish_type_revert As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_cancel_add control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_cancel_add As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_edit_finish_type_delete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_finish_type_delete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_discontinue_finish_type control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_discontinue_finish_type As Global.System.Web.UI.WebControls.Button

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
    '''pnl_discontinue_finish_type_confirmation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_discontinue_finish_type_confirmation As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lbl_preview_discontinue_finish_type_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_preview_discontinue_finish_type_name As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btn_confirm_discontinue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_confirm_discontinue As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_cancel_discontinue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_cancel_discontinue As Global.System.Web.UI.WebControls.Button
End Class
