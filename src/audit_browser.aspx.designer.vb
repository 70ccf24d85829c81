Option Strict On
Option Explicit On


Partial Public Class audit_browser
    
    '''<summary>
    '''filter_v1_users control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents filter_v1_users As Global.Sydavia.filter_v1
    
    '''<summary>
    '''filter_v1_audit_items control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents filter_v1_audit_items As Global.Sydavia.filter_v1
    
    '''<summary>
    '''audit_browser_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents audit_browser_1 As Global.Sydavia.audit_browser_v1
End Class
