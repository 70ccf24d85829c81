Partial Public Class yourkitchen

    '''<summary>
    '''og_meta_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents og_meta_title As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''og_meta_image control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents og_meta_image As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''og_meta_url control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents og_meta_url As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''og_meta_type control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents og_meta_type As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''og_meta_description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents og_meta_description As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''fb_meta_app_id control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents fb_meta_app_id As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''up_retailer_info control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_retailer_info As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lbl_your_kitchen_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_your_kitchen_title As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''bl_info_tabs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bl_info_tabs As Global.System.Web.UI.WebControls.BulletedList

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
    '''bl_features control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bl_features As Global.System.Web.UI.WebControls.BulletedList

    '''<summary>
    '''pnl_range_info_finish_type control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_range_info_finish_type As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lit_finish_type_description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_finish_type_description As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''rpt_finish_type_products control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_finish_type_products As Global.System.Web.UI.WebControls.Repeater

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
    '''hyp_retailer_information control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_retailer_information As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lbl_retailer_information control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_retailer_information As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''bl_associated_ranges control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bl_associated_ranges As Global.System.Web.UI.WebControls.BulletedList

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
    '''ph_related_items_other_kitchens_by_products control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_related_items_other_kitchens_by_products As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lbl_other_your_kitchens_title_single_item control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_other_your_kitchens_title_single_item As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_other_your_kitchens_title_multiple_items control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_other_your_kitchens_title_multiple_items As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''bl_other_kitchens_by_product control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bl_other_kitchens_by_product As Global.System.Web.UI.WebControls.BulletedList

    '''<summary>
    '''ph_other_kitchens control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_other_kitchens As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lbl_other_kitchens_company_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_other_kitchens_company_name As Global.System.Web.UI.WebControls.Label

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
