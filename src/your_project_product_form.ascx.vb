''' <summary>
''' Edits the products attached to one project, identified by item_id. A repeater lists the products
''' already attached, each with a delete button. Three cascading drop-down lists (collection, then
''' range, then product) let the user pick a product to add. The current selections are kept in
''' Session under keys that end with item_id. Page_Load first finds which control caused the
''' postback. If it is not one of the cascade lists or the add or close button, the session
''' selections are reset and the lists filled fresh. Otherwise the lists are refilled from the
''' session values, which the SelectedIndexChanged handlers update afterwards. The close button and
''' Page_Unload clear the project's lock fields.
''' </summary>
Public Class admin_your_project_product_form
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Set by the add handler; true when page validation or the duplicate check failed, which also
    ''' triggers the error popup script.
    ''' </summary>
    Private _form_error As Boolean
    ''' <summary>
    ''' The project ID; it selects the existing products, suffixes every session key and becomes the
    ''' your_project_id of added products.
    ''' </summary>
    Public _item_id As Integer
    Public Property form_error() As Boolean
        Get
            Return Me._form_error
        End Get
        Set(ByVal Value As Boolean)
            Me._form_error = Value
        End Set
    End Property
    Public Property item_id() As Integer
        Get
            Return Me._item_id
        End Get
        Set(ByVal Value As Integer)
            Me._item_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Copied into hf_native_lock_timestamp by Page_Load until that hidden field holds a date.
    ''' </summary>
    Public _locked_timestamp As String
    Private _collection_id As String
    Public Property collection_id() As String
        Get
            Return Me._collection_id
        End Get
        Set(ByVal Value As String)
            Me._collection_id = Value
        End Set
    End Property
    Public Property locked_timestamp() As String
        Get
            Return Me._locked_timestamp
        End Get
        Set(ByVal Value As String)
            Me._locked_timestamp = Value
        End Set
    End Property
    ''' <summary>
    ''' Page_Load sets this to 1 on every load before branching on it.
    ''' </summary>
    Public _save_mode As Integer
    Public Property save_mode() As Integer
        Get
            Return Me._save_mode
        End Get
        Set(ByVal value As Integer)
            Me._save_mode = value
        End Set
    End Property
    ''' <summary>
    ''' Filled at the start of Page_Load so that the SelectedIndexChanged handlers, which run after
    ''' Page_Load, can check which control fired.
    ''' </summary>
    Public current_postback_control_id As String


    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Sets the enctype attribute on the hosting page's form on every load.
        Me.Page.Form.Attributes.Add("enctype", "multipart/form-data")

        save_mode = 1
        ' On a first request with no event target and no button in the form, this comes back as
        ' "auto", so the reset branch below runs.
        current_postback_control_id = getPostBackControlID()

        If IsNumeric(item_id) Then
            ' The repeater is rebound on every load, including postbacks, so it shows the current
            ' database rows; delete and add rebind again after their changes.
            populate_existing_project_products()

            Select Case save_mode
                Case 1
                    ' Any other source, including "auto" or a button outside this cascade, counts
                    ' as a fresh start of editing.
                    If current_postback_control_id <> "lst_retailer_display_collections" And _
                       current_postback_control_id <> "lst_retailer_display_ranges" And _
                       current_postback_control_id <> "lst_retailer_display_products" And _
                       current_postback_control_id <> "btn_edit_project_product_add" And _
                       current_postback_control_id <> "btn_edit_project_products_close" Then

                        'if user has choosed to edit an exisiting item or is adding a new item set up the session items and populate the 3 levels of lists
                        Session("project_product_project_" & item_id) = item_id
                        ' Keys carry the project ID, so for item 42 the collection is stored under
                        ' "project_product_collection_42" and separate projects in one session do
                        ' not share selections.
                        Session("project_product_collection_" & item_id) = 0
                        Session("project_product_range_" & item_id) = 0
                        Session("project_product_product_" & item_id) = 0
                        populate_collections_list(True)
                        populate_ranges_list(True)
                        populate_retailer_display_products_list(True)
                    End If
                    If current_postback_control_id = "lst_retailer_display_collections" Or _
                       current_postback_control_id = "lst_retailer_display_ranges" Or _
                       current_postback_control_id = "lst_retailer_display_products" Or _
                       current_postback_control_id = "btn_edit_project_product_add" Or _
                       current_postback_control_id = "btn_edit_project_products_close" Then
                        'a posted back drop down value has occured, refresh the list from the session value
                        populate_collections_list(False)
                        ' Ranges read the collection stored in session and products read the
                        ' stored range, so each list is rebuilt from the state saved on earlier
                        ' postbacks.
                        populate_ranges_list(False)
                        populate_retailer_display_products_list(False)
                    End If
                Case 2
                    If current_postback_control_id <> "lst_retailer_display_collections" And _
                       current_postback_control_id <> "lst_retailer_display_ranges" And _
                       current_postback_control_id <> "lst_retailer_display_products" And _
                       current_postback_control_id <> "btn_edit_project_product_add" And _
                       current_postback_control_id <> "btn_edit_project_products_close" Then

                        'if user has choosed to edit an exisiting item or is adding a new item set up the session items and populate the 3 levels of lists
                        Session("project_product_project_" & item_id) = item_id
                        Session("project_product_collection_" & item_id) = 0
                        Session("project_product_range_" & item_id) = 0
                        Session("project_product_product_" & item_id) = 0
                        populate_collections_list(True)
                        populate_ranges_list(True)
                        populate_retailer_display_products_list(True)
                    End If
                    If current_postback_control_id = "lst_retailer_display_collections" Or _
                       current_postback_control_id = "lst_retailer_display_ranges" Or _
                       current_postback_control_id = "lst_retailer_display_products" Or _
                       current_postback_control_id = "btn_edit_project_product_add" Or _
                       current_postback_control_id = "btn_edit_project_products_close" Then
                        'a posted back drop down value has occured, refresh the list from the session value
                        populate_collections_list(False)
                        populate_ranges_list(False)
                        populate_retailer_display_products_list(False)
                    End If
            End Select


            ' The hidden field is only written while it does not hold a date, so once set it keeps
            ' the first lock timestamp across later postbacks.
            If Not IsDate(hf_native_lock_timestamp.Value) Then
                hf_native_lock_timestamp.Value = locked_timestamp
            End If
        End If
    End Sub
    Public Sub populate_existing_project_products()
        Dim my_existing_project_products As New your_project_product_collection

        ' Loads the rows for this project into the collection that is then bound as the repeater's
        ' data source.
        my_existing_project_products.get_your_project_products_by_your_project_id(item_id)

        rpt_project_products.DataSource = my_existing_project_products
        rpt_project_products.DataBind()

    End Sub
    Private Sub rpt_project_products_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_project_products.ItemDataBound

        Dim my_gt As New general_tools

        ' The data source count is re-evaluated for every repeater row; when it is zero, only the
        ' footer row acts, showing the empty label.
        If CType(rpt_project_products.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then
            'no project_products, is footer row? display label "no project_products found"
            If e.Item.ItemType = ListItemType.Footer Then
                CType(e.Item.FindControl("lbl_project_products_empty"), Label).Visible = True
            End If
        Else
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                'project_product found, get relevant data from item in collection we are binding to the repeater
                Dim my_project_product As your_project_product = CType(e.Item.DataItem, your_project_product)

                'do a source join for the lbl_product label control, for easy editing
                Dim lbl_product As Label = CType(e.Item.FindControl("lbl_project_product"), Label)
                ' Builds the display name from range, optional finish type and finish, for example
                ' "Oak" + "Matt" + "Natural" gives "Oak Matt Natural", or "Oak Natural" when the
                ' finish type is blank.
                Dim actual_name As String = my_project_product.range_name & " "
                If my_project_product.finish_type_name.Trim.Length <> 0 Then
                    actual_name &= my_project_product.finish_type_name & " "
                End If
                actual_name &= my_project_product.finish_name
                lbl_product.Text = actual_name

                'do a source join in the arguments for the delete command btn
                CType(e.Item.FindControl("btn_delete_project_product"), Button).CommandArgument = my_project_product.ID


            End If
        End If
    End Sub
    Public Sub populate_collections_list(ByVal first_load As Boolean)
        'collections do not need to be dependant on anything, they can be populated without any change of session

        Dim empty_list_item As New ListItem
        empty_list_item.Value = "0"
        empty_list_item.Text = "Please choose …"
        ' ListItem equality compares both Text and Value, so the placeholder is not added again
        ' when the list still holds its items from view state.
        If lst_retailer_display_collections.Items.IndexOf(empty_list_item) = -1 Then
            lst_retailer_display_collections.Items.Add(empty_list_item)
        End If

        Dim s_collections As New coll_collection

        ' Collections are loaded in full every time; items already in the list are skipped by the
        ' IndexOf check below.
        s_collections.get_all_index_items()
        For Each my_record As coll In s_collections

            Dim new_list_item As New System.Web.UI.WebControls.ListItem
            new_list_item.Value = my_record.ID
            new_list_item.Text = my_record.collection_name
            If lst_retailer_display_collections.Items.IndexOf(new_list_item) = -1 Then
                lst_retailer_display_collections.Items.Add(new_list_item)
            End If

        Next
    End Sub
    Public Sub populate_ranges_list(ByVal first_load As Boolean)

        ' The session value is converted to Integer; a missing key gives Nothing, which becomes 0,
        ' and a stored SelectedValue such as "12" becomes 12.
        Dim collection_id As Integer = Session("project_product_collection_" & item_id)

        Dim s_ranges As New range_collection
        s_ranges.get_ranges_by_collection_id(collection_id)

        Dim empty_list_item As New ListItem
        empty_list_item.Value = "0"
        empty_list_item.Text = "Please choose …"
        If lst_retailer_display_ranges.Items.IndexOf(empty_list_item) = -1 Then
            ' Inserting at position 0 keeps the placeholder at the top even when the list already
            ' holds ranges.
            lst_retailer_display_ranges.Items.Insert(0, empty_list_item)
        End If

        For Each my_record As range In s_ranges

            Dim new_list_item As New System.Web.UI.WebControls.ListItem
            new_list_item.Value = my_record.ID
            new_list_item.Text = my_record.range_name
            If lst_retailer_display_ranges.Items.IndexOf(new_list_item) = -1 Then
                lst_retailer_display_ranges.Items.Add(new_list_item)
            End If

        Next
    End Sub
    Public Sub populate_retailer_display_products_list(ByVal first_load As Boolean)

        ' Same session-to-Integer conversion as for the collection; 0 is the reset value written
        ' by Page_Load and the collection handler.
        Dim range_id As Integer = Session("project_product_range_" & item_id)

        Dim empty_list_item As New ListItem
        empty_list_item.Value = "0"
        empty_list_item.Text = "Please choose …"
        If lst_retailer_display_products.Items.IndexOf(empty_list_item) = -1 Then
            lst_retailer_display_products.Items.Insert(0, empty_list_item)
        End If

        Dim my_product As New product_collection

        my_product.get_available_products_by_range_id(range_id)

        For Each session_item As product In my_product
            Dim new_list_item As New System.Web.UI.WebControls.ListItem
            new_list_item.Value = session_item.ID
            ' Unlike the repeater label, the finish type is always joined, so a blank finish type
            ' leaves two spaces, as in "Oak  Natural".
            new_list_item.Text = session_item.range_name & " " & session_item.finish_type_name & " " & session_item.finish_name
            If lst_retailer_display_products.Items.IndexOf(new_list_item) = -1 Then
                lst_retailer_display_products.Items.Add(new_list_item)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Runs after Page_Load has already refilled all lists from the old session values, so the
    ''' dependent lists are cleared and rebuilt here.
    ''' </summary>
    Private Sub lst_retailer_display_collections_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_retailer_display_collections.SelectedIndexChanged
        'since lst_retailer_display_collections is changed, the user wants to rewind the dependant session items below to 0
        If current_postback_control_id = "lst_retailer_display_collections" Then
            ' Session must be written before the populate calls, because they read the collection
            ' and range IDs from it; the range is reset to 0 so the product list falls back to
            ' range 0.
            Session("project_product_collection_" & item_id) = lst_retailer_display_collections.SelectedValue
            Session("project_product_range_" & item_id) = 0
            ' The product selection is read before the product list is cleared below.
            Session("project_product_product_" & item_id) = lst_retailer_display_products.SelectedValue

            lst_retailer_display_ranges.ClearSelection()
            ' Clear also removes the placeholder, which populate_ranges_list inserts again.
            lst_retailer_display_ranges.Items.Clear()
            populate_ranges_list(False)

            lst_retailer_display_products.ClearSelection()
            lst_retailer_display_products.Items.Clear()
            populate_retailer_display_products_list(False)
        End If
    End Sub
    Private Sub lst_retailer_display_ranges_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_retailer_display_ranges.SelectedIndexChanged
        If current_postback_control_id = "lst_retailer_display_ranges" Then
            'since lst_retailer_display_ranges is changed, the user wants to rewind the dependant session items below to 0
            Session("project_product_collection_" & item_id) = lst_retailer_display_collections.SelectedValue
            ' All three levels are re-stored from the lists' current selections before the product
            ' list is rebuilt for the new range.
            Session("project_product_range_" & item_id) = lst_retailer_display_ranges.SelectedValue
            Session("project_product_product_" & item_id) = lst_retailer_display_products.SelectedValue

            lst_retailer_display_products.ClearSelection()
            lst_retailer_display_products.Items.Clear()
            populate_retailer_display_products_list(False)
        End If
    End Sub
    ''' <summary>
    ''' Wired from the repeater markup; the button's CommandArgument holds the row ID set in
    ''' rpt_project_products_ItemDataBound.
    ''' </summary>
    Protected Sub btn_delete_project_product_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim btn_delete_product As Button = sender

        Dim my_project_product As New your_project_product(btn_delete_product.CommandArgument, True)
        Dim my_events As New events_controller

        ' The audit is prepared from the record's dataset before delete, so it captures the row as
        ' it was.
        my_events.prepare_audit(my_project_product.audit_dataset, e)
        my_project_product.delete()
        my_events.action_audit(Nothing, e)
        my_events.clear_audit(Nothing, e)

        ' Rebinding after the delete removes the row from the list shown to the user.
        populate_existing_project_products()

    End Sub

    Private Sub btn_edit_project_product_add_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_edit_project_product_add.Click

        form_error = False

        If Not Page.IsValid Then
            form_error = True
        End If

        ' ID 0 stands for a new record; its ID is also passed to the duplicate check as the one
        ' row to leave out of the count.
        Dim my_etc As New your_project_product(0, True)
        Dim my_events As New events_controller

        my_events.prepare_audit(Nothing, e)

        If Not form_error Then
            ' A nonzero count of rows with this project and the selected product means the product
            ' is already attached, so nothing is saved.
            If my_etc.your_project_product_duplicate_count(item_id, lst_retailer_display_products.SelectedValue, my_etc.ID) <> 0 Then
                form_error = True
                Dim custom_val_product_duplicate As New CustomValidator
                'A custom validator is used because the "Please choose..." option has a value of 0. A requiredfield validator will always validate this option as valid
                custom_val_product_duplicate.IsValid = False
                custom_val_product_duplicate.ErrorMessage = "The selected product already exists for this project"
                custom_val_product_duplicate.ValidationGroup = "form_group"
                Page.Validators.Add(custom_val_product_duplicate)
                ' Also marks the validator declared in the markup invalid, so its own message is
                ' shown.
                custom_val_project_product_exists.IsValid = False
            End If
        End If

        If Not form_error Then

            my_etc.active = 1
            my_etc.your_project_id = item_id
            my_etc.product_id = lst_retailer_display_products.SelectedValue
            my_etc.lock_timestamp = ""
            my_etc.lock_user_id = 0

            ' Save returns the record's new ID; refresh_audit_dataset then reloads the saved state
            ' that action_audit records.
            my_etc.ID = my_etc.Save
            my_etc.refresh_audit_dataset()

            my_events.action_audit(my_etc.audit_dataset, e)
            my_events.clear_audit(Nothing, e)

            populate_existing_project_products()
        End If

        If form_error Then

            Dim script_block As New Text.StringBuilder

            script_block.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")

            ' Registering through ScriptManager on pnl_edit makes the popup script run after both
            ' full and partial postbacks.
            ScriptManager.RegisterStartupScript(pnl_edit, pnl_edit.GetType(), "show_error", script_block.ToString, True)

        End If

    End Sub

    Private Sub btn_edit_project_products_close_Click(sender As Object, e As EventArgs) Handles btn_edit_project_products_close.Click

        ' The project ID is converted to a string for no_changes_saved_click.
        Dim my_parent_id As String = item_id
        Dim my_events As New events_controller

        my_events.clear_audit(Nothing, e)

        Dim my_parent As New your_project(item_id, False)
        ' Blanking the timestamp and setting the user to 0 releases the project's edit lock before
        ' the close is reported.
        my_parent.lock_timestamp = ""
        my_parent.lock_user_id = 0

        my_parent.Save()

        my_events.no_changes_saved_click(my_parent_id, e)

    End Sub
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload

        Dim clear_locks As Boolean = False
        ' The local variable hides the field and recomputes the source, since unload runs after
        ' every event handler.
        Dim current_postback_control_id As String = getPostBackControlID()

        ' A one-character source ID, for example "5", sets clear_locks.
        If current_postback_control_id.Length = 1 Then
            'Unique Edit! If the postback_id is 1 character, we are in edit mode so clear the locks
            clear_locks = True
        End If
        If Not clear_locks Then
            'Unique Edit! If the postback_id is one or more characters, but the second part is a number (check includes delimiters) we are in edit mode so clear the locks
            Dim split_key() As String = current_postback_control_id.Split("_")
            ' Splitting on "_" must give exactly two parts with a numeric second part: "row_12"
            ' clears the locks, while "btn_edit_project_product_add" splits into five parts and
            ' "auto" into one, so the lock is kept.
            If split_key.Count = 2 Then
                If IsNumeric(split_key(1)) Then
                    clear_locks = True
                End If
            End If
        End If
        If clear_locks Then
            ' Loads the parent project and blanks its lock fields, in the same way as the close
            ' button.
            Dim my_item_hierarchy As New your_project(item_id, False)
            my_item_hierarchy.lock_timestamp = ""
            my_item_hierarchy.lock_user_id = 0

            my_item_hierarchy.Save()

        End If

    End Sub
    Private Function getPostBackControlID() As String
        Try
            Dim control As System.Web.UI.Control = Nothing
            Dim ctrlname As String = Page.Request.Params("__EVENTTARGET")
            ' __EVENTTARGET is filled for postbacks raised by script, such as AutoPostBack lists;
            ' a plain submit button posts its name as a form key instead.
            If ctrlname IsNot Nothing AndAlso ctrlname <> String.Empty Then
                control = Page.FindControl(ctrlname)
            Else
                Dim ctrl As String = String.Empty
                Dim c As System.Web.UI.Control = Nothing
                For Each ctl As String In Page.Request.Form
                    ' An ImageButton posts its click coordinates as "name.x" and "name.y", so the
                    ' suffix is removed before looking up the control.
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ctrl = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrl)
                    Else
                        c = Page.FindControl(ctl)
                    End If
                    ' Only a Button or ImageButton counts as the source; other form fields are
                    ' passed over.
                    If TypeOf c Is System.Web.UI.WebControls.Button OrElse TypeOf c Is System.Web.UI.WebControls.ImageButton Then
                        control = c
                        Exit For
                    End If
                Next
            End If
            ' When no control was found, control is Nothing and reading ID throws, which the Catch
            ' turns into "auto".
            Return control.ID
        Catch ex As Exception
            Return "auto"
        End Try
    End Function
End Class
