Option Strict Off
Option Explicit On


Partial Public Class list_v2
    
    '''<summary>
    '''updatePanel_list_v2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_list_v2 As Global.System.Web.UI.UpdatePanel
    
    '''<summary>
    '''hf_list_scroll_position control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_list_scroll_position As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''lbl_error control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_error As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''btn_list_item_add control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_list_item_add As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''index_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_1 As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_0 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_0 As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_A control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_A As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_B control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_B As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_C control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_C As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_D control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_D As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_E control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_E As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_F control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_F As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_G control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_G As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_H control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_H As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_I control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_I As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_J control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_J As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_K control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_K As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_L control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_L As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_M control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_M As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_N control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_N As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_O control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_O As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_P control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_P As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_Q control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_Q As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_R control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_R As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_S control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_S As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_T control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_T As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_U control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_U As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_V control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_V As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_W control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_W As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_X control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_X As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_Y control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_Y As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''index_Z control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents index_Z As Global.System.Web.UI.HtmlControls.HtmlInputSubmit
    
    '''<summary>
    '''ph_list_content control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_list_content As Global.System.Web.UI.WebControls.PlaceHolder
    
    '''<summary>
    '''pnl_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_edit As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''pnl_in_use_other_user control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_in_use_other_user As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lbl_other_admin_user_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_other_admin_user_name As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lbl_other_user_lock_time control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_other_user_lock_time As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''btn_other_user_locked_close control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_other_user_locked_close As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''pnl_save_denied control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_save_denied As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lit_save_denied_user_and_time control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_save_denied_user_and_time As Global.System.Web.UI.WebControls.Literal
    
    '''<summary>
    '''btn_save_denied_close control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_save_denied_close As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''pnl_delete_denied control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_delete_denied As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lit_delete_denied_user_and_time control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_delete_denied_user_and_time As Global.System.Web.UI.WebControls.Literal
    
    '''<summary>
    '''btn_delete_denied_close control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_delete_denied_close As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''pnl_default_view control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_default_view As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''pnl_save_add_view control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_save_add_view As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lit_save_add_item_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_save_add_item_name As Global.System.Web.UI.WebControls.Literal
    
    '''<summary>
    '''pnl_save_edit_view control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_save_edit_view As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lit_save_edit_item_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_save_edit_item_name As Global.System.Web.UI.WebControls.Literal
    
    '''<summary>
    '''pnl_cancel_add_view control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_cancel_add_view As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lit_cancel_add_item_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_cancel_add_item_name As Global.System.Web.UI.WebControls.Literal
    
    '''<summary>
    '''pnl_cancel_edit_view control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_cancel_edit_view As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lit_cancel_edit_item_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_cancel_edit_item_name As Global.System.Web.UI.WebControls.Literal
    
    '''<summary>
    '''pnl_delete_view control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_delete_view As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lit_delete_edit_item_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_delete_edit_item_name As Global.System.Web.UI.WebControls.Literal
    
    '''<summary>
    '''pnl_no_changes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_no_changes As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lit_no_changes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_no_changes As Global.System.Web.UI.WebControls.Literal
    
    '''<summary>
    '''pnl_discontinue_complete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_discontinue_complete As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lit_discontinue_complete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_discontinue_complete As Global.System.Web.UI.WebControls.Literal
End Class
