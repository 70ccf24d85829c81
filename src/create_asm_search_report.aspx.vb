''' <summary>
''' Empty page code-behind whose load handler does nothing.
''' </summary>
Public Class create_asm_search_report
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
