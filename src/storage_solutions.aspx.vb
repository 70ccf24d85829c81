''' <summary>
''' Serves its page with no server-side logic; Page_Load is empty.
''' </summary>
Public Class storage_solutions
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
