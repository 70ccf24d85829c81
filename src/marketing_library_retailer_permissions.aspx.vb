''' <summary>
''' Calls update_default_library_permissions for each retailer the index lookup returns, passing its
''' ID and its sydavia, km and oblavik flags. Page load only hides the completion panel, and the
''' click shows it once the loop finishes.
''' </summary>
Public Class marketing_library_retailer_permissions
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ph_permissions_set_complete.Visible = False

        End If
    End Sub

    Private Sub btn_set_permission_defaults_Click(sender As Object, e As EventArgs) Handles btn_set_permission_defaults.Click

        Dim all_rtls As New retailer_collection

        all_rtls.get_all_index_items()

        For Each itm As retailer In all_rtls

            Dim new_lib_perms As New library_permission_collection
            new_lib_perms.update_default_library_permissions(itm.ID, itm.sydavia_retailer, itm.km_retailer, itm.oblavik_retailer)

        Next

        ph_permissions_set_complete.Visible = True

    End Sub

End Class
