Partial Public Class retailer1

    '''<summary>
    '''p_premium_logo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents p_premium_logo As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''img_retailer_premium control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents img_retailer_premium As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''lbl_contact_details_retailer_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_contact_details_retailer_name As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lit_retailer_full_address control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_retailer_full_address As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lbl_retailer_telephone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_retailer_telephone As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''up_contact_retailer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_contact_retailer As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''ph_email_this_retailer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_email_this_retailer As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lb_email_this_retailer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_email_this_retailer As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''hyp_email_retailer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_email_retailer As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''ph_retailer_website_link control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_retailer_website_link As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''hyp_retailer_website control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_retailer_website As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''ph_opening_hours control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_opening_hours As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''lbl_retailer_opening_hours_mon control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_retailer_opening_hours_mon As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_retailer_opening_hours_tue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_retailer_opening_hours_tue As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_retailer_opening_hours_wed control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_retailer_opening_hours_wed As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_retailer_opening_hours_thur control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_retailer_opening_hours_thur As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_retailer_opening_hours_fri control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_retailer_opening_hours_fri As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_retailer_opening_hours_sat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_retailer_opening_hours_sat As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_retailer_opening_hours_sun control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_retailer_opening_hours_sun As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''up_retailer_info control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_retailer_info As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lbl_retailer_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_retailer_name As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_retailer_title_city control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_retailer_title_city As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''bl_info_tabs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bl_info_tabs As Global.System.Web.UI.WebControls.BulletedList

    '''<summary>
    '''pnl_retailer_info_about control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_retailer_info_about As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lit_retailer_description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_retailer_description As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''pnl_retailer_info_displays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_retailer_info_displays As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''rpt_retailer_displays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_retailer_displays As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''ph_related_content_empty control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_related_content_empty As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''ph_related_content control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_related_content As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''bl_associated_news control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bl_associated_news As Global.System.Web.UI.WebControls.BulletedList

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
