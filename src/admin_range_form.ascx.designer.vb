Partial Public Class admin_range_form

    '''<summary>
    '''updatePanel_range_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_range_edit As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''pnl_range_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_range_edit As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''hf_native_lock_timestamp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_native_lock_timestamp As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''cb_edit_range_active control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_edit_range_active As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_edit_range_public_item control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_edit_range_public_item As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''tb_edit_range_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_range_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_range_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_range_name As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''custom_val_range_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_range_name As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''tb_edit_range_code control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_range_code As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_range_code control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_range_code As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''tb_edit_range_description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_range_description As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_range_SEO_phrase control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_range_SEO_phrase As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_range_page_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_range_page_title As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_range_page_description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_edit_range_page_description As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lst_collections control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_collections As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''val_collection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_collection As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''cb_edit_range_simply_sydavia control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_edit_range_simply_sydavia As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_edit_range_bespoke_painted control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_edit_range_bespoke_painted As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_edit_range_tailored_fit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_edit_range_tailored_fit As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btn_edit_range_save control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_range_save As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_edit_range_revert control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_range_revert As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_cancel_add control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_cancel_add As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_edit_range_delete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_range_delete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_discontinue_range control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_discontinue_range As Global.System.Web.UI.WebControls.Button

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
    '''lbl_preview_discontinue_range_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_preview_discontinue_range_name As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_product_count control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_preview_product_count As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_your_kitchen_count control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_preview_your_kitchen_count As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_kos_count control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_preview_kos_count As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_related_items_our_kitchens control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_preview_related_items_our_kitchens As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_related_items_your_kitchens control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_preview_related_items_your_kitchens As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_related_items_news control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_preview_related_items_news As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_image_count control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_preview_image_count As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_retailer_display_count control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_preview_retailer_display_count As Global.System.Web.UI.WebControls.Label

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
