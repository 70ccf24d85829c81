Option Strict On
Option Explicit On

Partial Public Class admin_retailer_display_form

    '''<summary>
    '''updatePanel_retailer_display_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_retailer_display_edit As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''pnl_retailer_display_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_retailer_display_edit As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''hf_native_lock_timestamp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_native_lock_timestamp As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''lst_retailer_display_collections control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_retailer_display_collections As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''val_retailer_display_collection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_retailer_display_collection As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''lst_retailer_display_ranges control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_retailer_display_ranges As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''val_retailer_display_range control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_retailer_display_range As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''lst_retailer_display_products control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_retailer_display_products As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''val_retailer_display_product control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents val_retailer_display_product As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''custom_val_retailer_display_exists control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents custom_val_retailer_display_exists As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''btn_edit_retailer_display_add control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_retailer_display_add As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''rpt_retailer_displays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_retailer_displays As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''btn_edit_retailer_display_close control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_retailer_display_close As Global.System.Web.UI.WebControls.Button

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
