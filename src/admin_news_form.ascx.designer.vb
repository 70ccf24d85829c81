Partial Public Class admin_news_form
    
    '''<summary>
    '''updatePanel_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_edit As Global.System.Web.UI.UpdatePanel
    
    '''<summary>
    '''pnl_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_edit As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''hf_native_lock_timestamp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_native_lock_timestamp As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''ph_edit_redundant_record control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_edit_redundant_record As Global.System.Web.UI.WebControls.PlaceHolder
    
    '''<summary>
    '''cb_edit_active control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_edit_active As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''cb_display_on_sydavia_site control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_display_on_sydavia_site As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''cb_display_on_oblavik_site control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_display_on_oblavik_site As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''tb_edit_headline control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_headline As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''val_headline control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_headline As Global.System.Web.UI.WebControls.RequiredFieldValidator
    
    '''<summary>
    '''tb_edit_introduction control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_introduction As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''tb_edit_story control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_story As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''tb_edit_quote control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_quote As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''tb_edit_quote_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_quote_name As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''tb_edit_publish_date control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_publish_date As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''val_publish_date control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_publish_date As Global.System.Web.UI.WebControls.RequiredFieldValidator
    
    '''<summary>
    '''comp_val_publish_date control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents comp_val_publish_date As Global.System.Web.UI.WebControls.CompareValidator
    
    '''<summary>
    '''lst_retailers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_retailers As Global.System.Web.UI.WebControls.ListBox
    
    '''<summary>
    '''btn_edit_save control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_save As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btn_edit_revert control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_revert As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btn_cancel_add control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_cancel_add As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btn_edit_delete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_delete As Global.System.Web.UI.WebControls.Button
    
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
