''' <summary>
''' The header of admin_master: holds the main menu.
''' </summary>
Public Class admin_header_v1
    Inherits System.Web.UI.UserControl

    Public WithEvents ucMainMenu As Global.Sydavia.admin_main_menu
End Class
