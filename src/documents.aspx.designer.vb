Option Strict On
Option Explicit On


Partial Public Class documents

    '''<summary>
    '''ph_add_form control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_add_form As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''fu_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents fu_1 As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''custom_val_files control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_files As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''tb_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_title As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''custom_val_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_title As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''tb_file_date control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_file_date As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''custom_val_file_date control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_file_date As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''up_for_auto_postbacks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_for_auto_postbacks As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lst_product_family control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_product_family As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''custom_val_product_family control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_product_family As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''lst_collections control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_collections As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''custom_val_collection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_collection As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''lst_ranges control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_ranges As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''custom_val_range control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_range As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''cb_image_library control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_image_library As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_order_online control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_order_online As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_sydavia control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_sydavia As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_kitchen_makers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_kitchen_makers As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_oblavik control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_oblavik As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''up_add_form_document_options control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_add_form_document_options As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lst_document_type control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_document_type As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''custom_val_document_type control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_document_type As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''ph_document_category control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_document_category As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lst_document_category control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_document_category As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''custom_val_document_category control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_document_category As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''cb_sydavia_premium control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_sydavia_premium As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btn_upload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_upload As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_add_cancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_add_cancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ph_edit_form control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_edit_form As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''img_preview_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents img_preview_edit As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''tb_title_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_title_edit As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''custom_val_title_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_title_edit As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''tb_file_date_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_file_date_edit As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''custom_val_file_date_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_file_date_edit As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''UpdatePanel1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lst_product_family_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_product_family_edit As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''custom_val_product_family_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_product_family_edit As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''lst_collections_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_collections_edit As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''custom_val_collection_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_collection_edit As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''lst_ranges_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_ranges_edit As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''custom_val_range_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_range_edit As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''cb_image_library_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_image_library_edit As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_order_online_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_order_online_edit As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_sydavia_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_sydavia_edit As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_kitchen_makers_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_kitchen_makers_edit As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cb_oblavik_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_oblavik_edit As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''up_edit_form_document_options control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_edit_form_document_options As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lst_document_type_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_document_type_edit As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''custom_val_document_type_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_document_type_edit As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''ph_edit_document_category control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_edit_document_category As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lst_document_category_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_document_category_edit As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''custom_val_document_category_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_document_category_edit As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''cb_sydavia_premium_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cb_sydavia_premium_edit As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btn_edit_save control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_save As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_edit_cancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_cancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ph_existing_documents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_existing_documents As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lbl_feedback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_feedback As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btn_mode_add control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_mode_add As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''rpt_existing_documents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_existing_documents As Global.System.Web.UI.WebControls.Repeater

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
    '''validation_summary_popup_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents validation_summary_popup_edit As Global.System.Web.UI.WebControls.ValidationSummary

    '''<summary>
    '''lb_form_feedback_continue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_form_feedback_continue As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''pnl_confirm_delete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_confirm_delete As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lbl_confirm_delete_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_confirm_delete_title As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_confirm_delete_pdf_original_filename control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_confirm_delete_pdf_original_filename As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btn_confirm_delete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_confirm_delete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_confirm_delete_cancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_confirm_delete_cancel As Global.System.Web.UI.WebControls.Button

End Class
