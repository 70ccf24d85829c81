''' <summary>
''' On first load only, asks an events_controller to mark the "our_collections" navigation entry as
''' selected.
''' </summary>
Public Class classic
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

        If Not (Me.IsPostBack) Then

            Dim controller As New events_controller
            controller.set_nav_selection("our_collections", e)

        End If

    End Sub
End Class
