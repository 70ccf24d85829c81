Option Strict On
Option Explicit On


Partial Public Class admin_retailer_user_form

    '''<summary>
    '''updatePanel_retailer_user_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_retailer_user_edit As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''pnl_retailer_user_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_retailer_user_edit As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''hf_native_lock_timestamp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_native_lock_timestamp As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''rpt_retailer_users control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_retailer_users As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''btn_edit_retailer_user_close control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_edit_retailer_user_close As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnl_confirm_delete_popup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_confirm_delete_popup As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lbl_confirm_delete_full_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_confirm_delete_full_name As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_confirm_delete_email control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_confirm_delete_email As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lb_confirm_delete_retailer_user control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_confirm_delete_retailer_user As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lb_cancel_delete_retailer_user control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_cancel_delete_retailer_user As Global.System.Web.UI.WebControls.LinkButton
End Class
