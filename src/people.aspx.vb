''' <summary>
''' On first load only, skipping postbacks, passes "users" and the load event arguments to
''' events_controller.set_nav_selection.
''' </summary>
Public Class people
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Dim sessionEvents As New events_controller
            sessionEvents.set_nav_selection("users", e)
        End If
    End Sub
End Class
