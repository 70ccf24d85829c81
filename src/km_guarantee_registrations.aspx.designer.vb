Option Strict On
Option Explicit On


Partial Public Class km_guarantee_registrations

    '''<summary>
    '''save_controller_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents save_controller_1 As Global.Sydavia.save_controller_v1

    '''<summary>
    '''adt_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents adt_1 As Global.Sydavia.audit_v1

    '''<summary>
    '''list_v2_km_guarantee_registrations control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents list_v2_km_guarantee_registrations As Global.Sydavia.list_v2

    '''<summary>
    '''exp_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents exp_1 As Global.Sydavia.export_v1
End Class
