Option Strict On
Option Explicit On


Partial Public Class news2

    '''<summary>
    '''rpt_news_squares control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_news_squares As Global.System.Web.UI.WebControls.Repeater
End Class
