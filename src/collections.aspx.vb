''' <summary>
''' On the first request only, passes "collections" and the event args to
''' events_controller.set_nav_selection; postbacks do nothing.
''' </summary>
Public Class collections : Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            'nav selection
            Dim events As New events_controller
            events.set_nav_selection("collections", e)

        Else

        End If

    End Sub

End Class
