Partial Public Class admin_finish_form

    '''<summary>
    '''updatePanel_finish_edit control.
    '''</summary>
    Protected WithEvents updatePanel_finish_edit As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''pnl_finish_edit control.
    '''</summary>
    Protected WithEvents pnl_finish_edit As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''hf_native_lock_timestamp control.
    '''</summary>
    Protected WithEvents hf_native_lock_timestamp As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''cb_edit_finish_active control.
    '''</summary>
    Protected WithEvents cb_edit_finish_active As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_edit_finish_public_item control.
    '''</summary>
    Protected WithEvents cb_edit_finish_public_item As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''tb_edit_finish_name control.
    '''</summary>
    Protected WithEvents tb_edit_finish_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_finish_name control.
    '''</summary>
    Protected WithEvents val_finish_name As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''tb_edit_finish_code control.
    '''</summary>
    Protected WithEvents tb_edit_finish_code As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''val_finish_code control.
    '''</summary>
    Protected WithEvents val_finish_code As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''lst_finish_types control.
    '''</summary>
    Protected WithEvents lst_finish_types As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''val_finish_type control.
    '''</summary>
    Protected WithEvents val_finish_type As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''tb_edit_finish_SEO_phrase control.
    '''</summary>
    Protected WithEvents tb_edit_finish_SEO_phrase As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_r_value control.
    '''</summary>
    Protected WithEvents tb_edit_r_value As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_g_value control.
    '''</summary>
    Protected WithEvents tb_edit_g_value As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_b_value control.
    '''</summary>
    Protected WithEvents tb_edit_b_value As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_c_value control.
    '''</summary>
    Protected WithEvents tb_edit_c_value As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_m_value control.
    '''</summary>
    Protected WithEvents tb_edit_m_value As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_y_value control.
    '''</summary>
    Protected WithEvents tb_edit_y_value As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_edit_k_value control.
    '''</summary>
    Protected WithEvents tb_edit_k_value As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lst_finish_images control.
    '''</summary>
    Protected WithEvents lst_finish_images As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''cb_edit_finish_display_on_tab control.
    '''</summary>
    Protected WithEvents cb_edit_finish_display_on_tab As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''tb_edit_finish_display_order control.
    '''</summary>
    Protected WithEvents tb_edit_finish_display_order As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btn_edit_finish_close control.
    '''</summary>
    Protected WithEvents btn_edit_finish_close As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_edit_finish_revert control.
    '''</summary>
    Protected WithEvents btn_edit_finish_revert As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_cancel_add control.
    '''</summary>
    Protected WithEvents btn_cancel_add As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_edit_finish_delete control.
    '''</summary>
    Protected WithEvents btn_edit_finish_delete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_discontinue_finish control.
    '''</summary>
    Protected WithEvents btn_discontinue_finish As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnl_form_feedback control.
    '''</summary>
    Protected WithEvents pnl_form_feedback As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''validation_summary_popup control.
    '''</summary>
    Protected WithEvents validation_summary_popup As Global.System.Web.UI.WebControls.ValidationSummary

    '''<summary>
    '''lb_form_feedback_continue control.
    '''</summary>
    Protected WithEvents lb_form_feedback_continue As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lbl_preview_discontinue_finish_name control.
    '''</summary>
    Protected WithEvents lbl_preview_discontinue_finish_name As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_product_count control.
    '''</summary>
    Protected WithEvents lbl_preview_product_count As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_your_kitchen_count control.
    '''</summary>
    Protected WithEvents lbl_preview_your_kitchen_count As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_kos_count control.
    '''</summary>
    Protected WithEvents lbl_preview_kos_count As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_related_items_news control.
    '''</summary>
    Protected WithEvents lbl_preview_related_items_news As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_image_count control.
    '''</summary>
    Protected WithEvents lbl_preview_image_count As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_preview_retailer_display_count control.
    '''</summary>
    Protected WithEvents lbl_preview_retailer_display_count As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btn_confirm_discontinue control.
    '''</summary>
    Protected WithEvents btn_confirm_discontinue As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_cancel_discontinue control.
    '''</summary>
    Protected WithEvents btn_cancel_discontinue As Global.System.Web.UI.WebControls.Button
End Class
