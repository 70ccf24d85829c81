' Two-step retailer deletion page for logged-in users: the first load binds every retailer into a
' repeater, and each row's delete button carries that retailer's ID. Clicking it loads the
' retailer and counts its displays, users, projects, projects of the season and news items, then
' shows a confirmation popup. The popup's confirm button gets the same ID, and its handler removes
' the child records group by group before the retailer itself. It then rebinds the list and shows
' a success or failure panel with the collected error text.
Imports System.Web.UI.WebControls

Public Class delete_retailer
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'kick the user out if they shouldn't be here
        If Not Session.Item(Application.Item("user_logged_in")) Then
            Response.Redirect("/login")
            Exit Sub
        End If
        ' Binding only on the first request lets the repeater rebuild its rows from view state on
        ' postback, so the row buttons still exist when their click events are raised.
        If Not IsPostBack Then
            populate_retailers_list()
        End If
    End Sub

    Public Sub populate_retailers_list()
        'get all retailers
        Dim retailers_array As New retailer_collection
        ' Retailers are listed in ID order, and one repeater row is bound per retailer.
        retailers_array.get_all_retailers_order_by_id()
        'populate the retailer list
        rpt_retailers.DataSource = retailers_array
        rpt_retailers.DataBind()
    End Sub

    Private Sub rpt_retailers_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_retailers.ItemDataBound
        ' Header, footer and separator rows carry no retailer data item, so only data rows are
        ' filled.
        If (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem) Then
            'get the data item(which is a retailer object) and populate the item template with all the relevant data
            'populate controls
            Dim retailer As retailer = e.Item.DataItem
            DirectCast(e.Item.FindControl("lit_id"), Literal).Text = retailer.ID
            DirectCast(e.Item.FindControl("lit_sydavia_id"), Literal).Text = retailer.sydavia_id
            ' Only the free-text fields (name, trading name, postcode) are HTML-encoded; the ID,
            ' sydavia_id and account number are written as they are.
            DirectCast(e.Item.FindControl("lit_name"), Literal).Text = Server.HtmlEncode(retailer.name)
            DirectCast(e.Item.FindControl("lit_trading_name"), Literal).Text = Server.HtmlEncode(retailer.trading_name)
            DirectCast(e.Item.FindControl("lit_account_number"), Literal).Text = retailer.account_number
            DirectCast(e.Item.FindControl("lit_postcode"), Literal).Text = Server.HtmlEncode(retailer.postcode)
            'add retailer id to the delete button command argument
            DirectCast(e.Item.FindControl("btn_delete_retailer"), Button).CommandArgument = retailer.ID
        End If
    End Sub

    ''' <summary>
    ''' Raised by a row's delete button; it only previews the deletion by filling the popup, and
    ''' nothing is changed until the popup's confirm button is clicked.
    ''' </summary>
    Protected Sub btn_delete_retailer_Click(sender As Object, e As EventArgs)

        Dim btn_delete_retailer As Button = sender
        ' This is the ID that row binding put on the button.
        Dim retailer_id As String = btn_delete_retailer.CommandArgument


        'clear controls
        lit_retailer_id_delete_successful.Text = String.Empty
        ' Results from any earlier confirm are cleared so they are not shown next to a new popup.
        lit_retailer_id_delete_failed.Text = String.Empty
        lit_failed_description.Text = String.Empty
        ph_delete_successful.Visible = False
        ph_delete_failed.Visible = False
        pnl_confirm_delete_popup.Visible = False
        pnl_delete_results.Visible = False

        'verify retailer id is numeric
        If IsNumeric(retailer_id) Then

            'get the retailer being deleted
            Dim working_retailer As New retailer(retailer_id)

            'populate popup controls
            lit_id.Text = working_retailer.ID
            ' These are the popup's page-level literals; the same IDs in the repeater template are
            ' separate controls because each repeater item is its own naming container.
            lit_sydavia_id.Text = working_retailer.sydavia_id
            lit_name.Text = Server.HtmlEncode(working_retailer.name)
            lit_trading_name.Text = Server.HtmlEncode(working_retailer.trading_name)
            lit_account_number.Text = working_retailer.account_number
            lit_postcode.Text = Server.HtmlEncode(working_retailer.postcode)

            'initialise variables
            Dim retailer_display_count As Integer = 0
            Dim user_count As Integer = 0
            Dim your_project_count As Integer = 0
            Dim project_of_the_season_count As Integer = 0
            Dim news_count As Integer = 0

            'get retailer displays count
            Dim retailer_display_collection As New retailer_display_collection
            ' Each count matches a group that the confirm handler removes, so a retailer with 3
            ' users and 2 displays shows 3 and 2 in the popup.
            retailer_display_collection.get_retailer_displays_by_retailer_id(retailer_id)
            retailer_display_count = retailer_display_collection.Count

            'get user count
            Dim user_collection As New user_base_collection
            user_collection.get_all_users_by_retailer_id(working_retailer.ID)
            user_count = user_collection.Count

            'get your project count
            Dim your_project_collection As New your_project_collection
            ' Only non-redundant projects, projects of the season and news items are counted, the
            ' same filter the confirm step uses when flagging them.
            your_project_collection.get_all_non_redundant_your_projects_by_retailer_id(working_retailer.ID)
            your_project_count = your_project_collection.Count

            'get project of the season count
            Dim project_of_the_season_collection As New project_of_the_season_collection
            project_of_the_season_collection.get_all_non_redundant_pos_by_retailer_id(working_retailer.ID)
            project_of_the_season_count = project_of_the_season_collection.Count

            'get news count
            Dim news_collection As New news_collection
            news_collection.get_all_non_redundant_news_by_retailer_id(working_retailer.ID)
            news_count = news_collection.Count

            'populate affected records
            lit_retailer_displays_count.Text = retailer_display_count
            lit_retailer_user_count.Text = user_count
            lit_your_projects_count.Text = your_project_count
            lit_projects_of_the_season_count.Text = project_of_the_season_count
            lit_news_items_count.Text = news_count

            'add the retailer id to the delete button command argument on the popup
            btn_confirm_delete.CommandArgument = retailer_id

            'show the delete popup
            pnl_confirm_delete_popup.Visible = True
        Else
            ' A non-numeric argument clears the confirm button's ID and keeps the popup hidden.
            btn_confirm_delete.CommandArgument = ""
            pnl_confirm_delete_popup.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Confirms the deletion, using the ID that the preview step stored on this button's
    ''' CommandArgument and that came back with the postback.
    ''' </summary>
    Private Sub btn_confirm_delete_Click(sender As Object, e As EventArgs) Handles btn_confirm_delete.Click
        Dim errors As Boolean = False
        Dim error_report As String = String.Empty

        'get the retailer id from the confirm delete button command argument
        Dim btn_confirm_delete As Button = sender
        ' The ID is checked again here because it is read back from the posted page rather than
        ' from the preview step's variables.
        Dim retailer_id As String = btn_confirm_delete.CommandArgument

        'verify retailer id is numeric
        If IsNumeric(retailer_id) Then

            'get the retailer object
            Dim working_retailer As New retailer(retailer_id)

            'make sure we are working with a real retailer object
            If working_retailer.ID <> 0 Then

                'soft delete child news records
                Try
                    ' Each child group has its own Try, so a failure in one group is recorded and
                    ' the remaining groups are still processed; items saved before the failure
                    ' stay flagged.
                    Dim child_news_collection As New news_collection
                    child_news_collection.get_all_non_redundant_news_by_retailer_id(working_retailer.ID)
                    For Each child_news_instance As news In child_news_collection
                        ' News, projects of the season and your projects are soft-deleted by
                        ' setting redundant_record to 1 and saving, so the rows are kept but
                        ' excluded by the non-redundant lookups.
                        child_news_instance.redundant_record = 1
                        child_news_instance.Save()
                    Next
                Catch ex As Exception
                    errors = True
                    ' Each failure adds one HTML paragraph to error_report, so several failed
                    ' groups produce several paragraphs.
                    error_report = error_report & "<p>News item(s) failed to delete: " & ex.Message.ToString & "</p>"
                End Try

                'soft delete child project of the season records
                Try
                    Dim child_project_of_the_season_collection As New project_of_the_season_collection
                    child_project_of_the_season_collection.get_all_non_redundant_pos_by_retailer_id(working_retailer.ID)
                    For Each child_pos_instance As project_of_the_season In child_project_of_the_season_collection
                        child_pos_instance.redundant_record = 1
                        child_pos_instance.Save()
                    Next
                Catch ex As Exception
                    errors = True
                    error_report = error_report & "<p>Project of the season item(s) failed to delete: " & ex.Message.ToString & "</p>"
                End Try

                'soft delete child your project records
                Try
                    Dim child_your_project_collection As New your_project_collection
                    child_your_project_collection.get_all_non_redundant_your_projects_by_retailer_id(working_retailer.ID)
                    For Each child_your_project_instance As your_project In child_your_project_collection
                        child_your_project_instance.redundant_record = 1
                        child_your_project_instance.Save()
                    Next
                Catch ex As Exception
                    errors = True
                    error_report = error_report & "<p>Your project(s) failed to delete: " & ex.Message.ToString & "</p>"
                End Try

                'delete child user records
                Try
                    ' Users and retailer displays are removed by calling their delete methods
                    ' instead of being flagged.
                    Dim child_user_collection As New user_base_collection
                    child_user_collection.get_all_users_by_retailer_id(working_retailer.ID)
                    For Each child_user As user_base In child_user_collection
                        child_user.delete()
                    Next
                Catch ex As Exception
                    errors = True
                    error_report = error_report & "<p>User(s) failed to delete: " & ex.Message.ToString & "</p>"
                End Try

                'delete child retailer display records
                Try
                    Dim child_retailer_display_collection As New retailer_display_collection
                    ' The display lookup takes the string ID from the button, while the other
                    ' lookups use the loaded retailer's ID.
                    child_retailer_display_collection.get_retailer_displays_by_retailer_id(retailer_id)
                    For Each child_retailer_display_instance As retailer_display In child_retailer_display_collection
                        child_retailer_display_instance.delete()
                    Next
                Catch ex As Exception
                    errors = True
                    error_report = error_report & "<p>Retailer display(s) failed to delete: " & ex.Message.ToString & "</p>"
                End Try

                'delete the retailer record
                If Not errors Then
                    ' The retailer is deleted only if every child group succeeded; after any
                    ' failure it stays, even though some children may already be removed or
                    ' flagged.
                    Try
                        working_retailer.Delete()
                    Catch ex As Exception
                        errors = True
                        error_report = error_report & "<p>Retailer record failed to delete: " & ex.Message.ToString & "</p>"
                    End Try
                End If
            Else
                ' An ID of 0 after loading is treated as no matching retailer.
                errors = True
                error_report = error_report & "<p>Retailer record not found.</p>"
            End If
        Else
            errors = True
            error_report = error_report & "<p>Retailer id is not valid.</p>"
        End If

        ' The list is rebound so that a deleted retailer drops out of the repeater.
        populate_retailers_list()

        ' Clearing the argument and hiding the popup stops a second confirm from reusing this ID.
        btn_confirm_delete.CommandArgument = ""
        pnl_confirm_delete_popup.Visible = False

        'reset controls
        pnl_delete_results.Visible = True
        ' Both result placeholders are reset, and then exactly one of them is shown.
        lit_retailer_id_delete_successful.Text = String.Empty
        lit_retailer_id_delete_failed.Text = String.Empty
        lit_failed_description.Text = String.Empty
        ph_delete_successful.Visible = False
        ph_delete_failed.Visible = False
        If errors Then
            ph_delete_failed.Visible = True
            lit_retailer_id_delete_failed.Text = retailer_id
            ' error_report already holds paragraph markup and is placed into the literal as it is.
            lit_failed_description.Text = error_report
        Else
            ph_delete_successful.Visible = True
            lit_retailer_id_delete_successful.Text = retailer_id
        End If
    End Sub

End Class
