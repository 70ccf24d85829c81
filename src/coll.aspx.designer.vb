Option Strict On
Option Explicit On


Partial Public Class collections1

    '''<summary>
    '''hyp_go_to_range_search control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hyp_go_to_range_search As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''rpt_collection_links control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rpt_collection_links As Global.System.Web.UI.WebControls.Repeater
End Class
