Option Strict On
Option Explicit On


Partial Public Class news_story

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
    '''up_news_story_info control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents up_news_story_info As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lbl_news_headline control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_news_headline As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''bl_info_tabs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bl_info_tabs As Global.System.Web.UI.WebControls.BulletedList

    '''<summary>
    '''pnl_news_info_description control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnl_news_info_description As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lit_news_introduction control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_news_introduction As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_news_story control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_news_story As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_news_quote control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_news_quote As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_news_quote_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_news_quote_name As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ph_related_items_retailer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_related_items_retailer As Global.System.Web.UI.WebControls.PlaceHolder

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
    '''ph_related_items_ranges control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_related_items_ranges As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''bl_associated_ranges control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bl_associated_ranges As Global.System.Web.UI.WebControls.BulletedList

    '''<summary>
    '''ph_related_empty control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_related_empty As Global.System.Web.UI.WebControls.PlaceHolder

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
