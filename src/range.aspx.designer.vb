Option Strict On
Option Explicit On


Partial Public Class range1
    
    '''<summary>
    '''up_retailer_info control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_retailer_info As Global.System.Web.UI.UpdatePanel
    
    '''<summary>
    '''lbl_range_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_range_name As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''img_simply_sydavia_logo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents img_simply_sydavia_logo As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''pnl_range_info_description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_range_info_description As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lit_range_description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_range_description As Global.System.Web.UI.WebControls.Literal
    
    '''<summary>
    '''bl_features control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bl_features As Global.System.Web.UI.WebControls.BulletedList
    
    '''<summary>
    '''img_bespoke_painted control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents img_bespoke_painted As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''img_tailored_fit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents img_tailored_fit As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''pnl_range_info_finish_types control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_range_info_finish_types As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''pnl_seasonal_finishes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_seasonal_finishes As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''rpt_seasonal_finishes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_seasonal_finishes As Global.System.Web.UI.WebControls.Repeater
    
    '''<summary>
    '''rpt_finish_types control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_finish_types As Global.System.Web.UI.WebControls.Repeater
    
    '''<summary>
    '''pnl_range_info_doors control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_range_info_doors As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''rpt_doors control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_doors As Global.System.Web.UI.WebControls.Repeater
    
    '''<summary>
    '''pnl_range_info_handles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_range_info_handles As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''rpt_handles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_handles As Global.System.Web.UI.WebControls.Repeater
    
    '''<summary>
    '''lb_display_search control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_display_search As Global.System.Web.UI.WebControls.LinkButton
    
    '''<summary>
    '''lbl_display_search_text control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_display_search_text As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''rpt_related_literature_document_types control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_related_literature_document_types As Global.System.Web.UI.WebControls.Repeater
    
    '''<summary>
    '''rpt_slider_slides control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_slider_slides As Global.System.Web.UI.WebControls.Repeater
    
    '''<summary>
    '''hyp_back control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_back As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''lbl_back_link_text control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_back_link_text As Global.System.Web.UI.WebControls.Label
End Class
