Option Strict On
Option Explicit On


Partial Public Class admin_associated_range_form
    
    '''<summary>
    '''updatePanel_associated_range_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_associated_range_edit As Global.System.Web.UI.UpdatePanel
    
    '''<summary>
    '''pnl_associated_range_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_associated_range_edit As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''hf_native_lock_timestamp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_native_lock_timestamp As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''cb_edit_associated_range_feature_active control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_edit_associated_range_feature_active As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''lst_ranges_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_ranges_1 As Global.System.Web.UI.WebControls.ListBox
    
    '''<summary>
    '''val_range_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_range_1 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    
    '''<summary>
    '''lst_ranges_2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_ranges_2 As Global.System.Web.UI.WebControls.ListBox
    
    '''<summary>
    '''val_range_2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_range_2 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    
    '''<summary>
    '''btn_edit_associated_range_save control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_associated_range_save As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btn_edit_associated_range_revert control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_associated_range_revert As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btn_cancel_add control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_cancel_add As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btn_edit_associated_range_delete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_associated_range_delete As Global.System.Web.UI.WebControls.Button
    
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
