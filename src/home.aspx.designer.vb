Option Strict On
Option Explicit On


Partial Public Class home

    '''<summary>
    '''rpt_home_your_kitchens control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_home_your_kitchens As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''rpt_home_news control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_home_news As Global.System.Web.UI.WebControls.Repeater
End Class
