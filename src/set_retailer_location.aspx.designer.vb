Partial Public Class set_retailer_location

    '''<summary>
    '''updatePanel_edit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updatePanel_edit As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lbl_feedback control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_feedback As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lst_retailers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_retailers As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''ph_retailer_location_details control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_retailer_location_details As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''tb_current_postcode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_current_postcode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_current_lat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_current_lat As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tb_current_long control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_current_long As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btn_set_location control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_set_location As Global.System.Web.UI.WebControls.Button
End Class
