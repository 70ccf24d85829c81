''' <summary>
''' Marks the our_collections navigation entry on the first request only; postbacks leave the
''' navigation selection untouched.
''' </summary>
Public Class contemporary
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Dim my_events_controller As New events_controller
            Call my_events_controller.set_nav_selection("our_collections", e)
        End If
    End Sub

End Class
