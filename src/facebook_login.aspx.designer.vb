Option Strict On
Option Explicit On


Partial Public Class facebook_login

    '''<summary>
    '''btn_hidden_redirect control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btn_hidden_redirect As Global.System.Web.UI.WebControls.Button
End Class
