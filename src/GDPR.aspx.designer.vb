Partial Public Class gdpr
    
    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''btn_view_all control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_view_all As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''btn_reset_test_records control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_reset_test_records As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''tb_view_key control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_view_key As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''btn_view_record_by_key control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_view_record_by_key As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''tb_view_uid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_view_uid As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''btn_view_record_by_uid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_view_record_by_uid As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''tb_update_key control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_update_key As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''btn_zero_optin_value_by_key control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_zero_optin_value_by_key As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''tb_update_key_guid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_update_key_guid As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''btn_new_uid_value_by_key control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_new_uid_value_by_key As Global.System.Web.UI.WebControls.Button
    
    '''<summary>
    '''lbl_feedback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_feedback As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''gv_test control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents gv_test As Global.System.Web.UI.WebControls.GridView
End Class
