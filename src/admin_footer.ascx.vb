''' <summary>
''' The footer of admin_master.
''' </summary>
Public Class admin_footer
    Inherits System.Web.UI.UserControl
End Class
