Partial Public Class admin_range_unit_form

    '''<summary>
    '''updatePanel_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_edit As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''pnl_range_unit_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_range_unit_edit As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''hf_native_lock_timestamp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_native_lock_timestamp As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''tb_unit_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_unit_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_unit_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_unit_name As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''lst_images control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_images As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''val_image control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_image As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''btn_edit_range_unit_add control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_range_unit_add As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''rpt_images control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_images As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''btn_edit_range_unit_close control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_range_unit_close As Global.System.Web.UI.WebControls.Button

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
