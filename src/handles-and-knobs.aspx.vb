''' <summary>
''' Page class whose Load handler runs on each request but does no work.
''' </summary>
Public Class handles_and_knobs
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
