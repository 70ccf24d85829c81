Option Strict On
Option Explicit On


Partial Public Class admin
    
    '''<summary>
    '''header control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents header As Global.System.Web.UI.WebControls.ContentPlaceHolder
    
    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''sm_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sm_1 As Global.System.Web.UI.ScriptManager
    
    '''<summary>
    '''login_control control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents login_control As Global.Sydavia.login_v3
    
    '''<summary>
    '''ul_navigation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ul_navigation As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''hyp_retailers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_retailers As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_users control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_users As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''ph_full_admin_links control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_full_admin_links As Global.System.Web.UI.WebControls.PlaceHolder
    
    '''<summary>
    '''hyp_collections control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_collections As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_ranges control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_ranges As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_finish_types control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_finish_types As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_finishes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_finishes As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_associated_ranges control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_associated_ranges As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_your_projects control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_your_projects As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_project_of_the_season control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_project_of_the_season As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_news control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_news As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_literature control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_literature As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_home_manager_sydavia control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_home_manager_sydavia As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_home_manager_oblavik control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_home_manager_oblavik As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_image_manager control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_image_manager As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_km_guarantee_registrations control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_km_guarantee_registrations As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''hyp_audit_browser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_audit_browser As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''cph_admin_header control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cph_admin_header As Global.System.Web.UI.WebControls.ContentPlaceHolder
    
    '''<summary>
    '''cph_admin_body control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cph_admin_body As Global.System.Web.UI.WebControls.ContentPlaceHolder
    
    '''<summary>
    '''cph_admin_footer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cph_admin_footer As Global.System.Web.UI.WebControls.ContentPlaceHolder
End Class
