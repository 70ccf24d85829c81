''' <summary>
''' On first load only, raises the shared nav event with "associated_ranges" as sender so the master
''' highlights its link.
''' </summary>
Public Class associated_ranges
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then

            Dim events As New events_controller
            events.set_nav_selection("associated_ranges", e)

        End If
    End Sub

End Class
