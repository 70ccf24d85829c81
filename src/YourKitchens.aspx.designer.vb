Partial Public Class yourkitchens

    '''<summary>
    '''ph_competitions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ph_competitions As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''div_winner_image_container control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_winner_image_container As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lbl_winner_season control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_winner_season As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_winner_year control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_winner_year As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_winner_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_winner_title As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rpt_project_squares control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_project_squares As Global.System.Web.UI.WebControls.Repeater
End Class
