' Manages the retailer displays attached to one retailer, identified by item_id. Existing displays
' appear in a repeater, and each row has a delete button. A new display is added by picking a
' collection, then a range in that collection, then a product in that range, through three
' cascading dropdowns. Page_Load works out which control caused the postback and uses it to decide
' whether to reset the dropdown selections kept in session under keys suffixed with item_id, or to
' rebuild the lists and keep them; the SelectedIndexChanged handlers write new choices into those
' keys before refilling the lists further down the chain. Adds and deletes are wrapped in
' events_controller audit calls, and closing the form or a final unload clears the retailer's lock
' fields.
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class admin_retailer_display_form
    Inherits UserControl
    ''' <summary>
    ''' Reset and set only by the add handler; when it ends true, a startup script makes the error
    ''' popup visible.
    ''' </summary>
    Public Property form_error As Boolean
    ''' <summary>
    ''' Backing field for item_id, the retailer's ID, which is also appended to every session key so
    ''' each retailer's dropdown choices are kept apart within one session.
    ''' </summary>
    Public _item_id As Integer
    Public Property item_id() As Integer
        Get
            Return _item_id
        End Get
        Set(ByVal value As Integer)
            _item_id = value
        End Set
    End Property
    Private _collection_id As String
    Public Property collection_id() As String
        Get
            Return _collection_id
        End Get
        Set(ByVal value As String)
            _collection_id = value
        End Set
    End Property
    ''' <summary>
    ''' Copied into hf_native_lock_timestamp on load, but only while that hidden field does not
    ''' already hold a date, so the first value survives later postbacks.
    ''' </summary>
    Public _locked_timestamp As String
    Public Property locked_timestamp() As String
        Get
            Return _locked_timestamp
        End Get
        Set(ByVal value As String)
            _locked_timestamp = value
        End Set
    End Property
    ''' <summary>
    ''' Page_Load assigns 1 to this on every load before its Select Case reads it.
    ''' </summary>
    Public _save_mode As Integer
    Public Property save_mode() As Integer
        Get
            Return _save_mode
        End Get
        Set(ByVal value As Integer)
            _save_mode = value
        End Set
    End Property
    ''' <summary>
    ''' Filled at the start of Page_Load; the SelectedIndexChanged handlers compare it with their
    ''' own list ID so that each acts only when its own list raised the postback.
    ''' </summary>
    Public current_postback_control_id As String
    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        save_mode = 1
        current_postback_control_id = getPostBackControlID()
        If IsNumeric(item_id) Then
            populate_existing_retailer_displays()
            Select Case Me.save_mode
                Case 1
                    ' Any other postback, including a first load where getPostBackControlID
                    ' returns "auto", resets the collection, range and product choices to 0 and
                    ' refills the lists from those zeros.
                    If current_postback_control_id <> "lst_retailer_display_collections" And current_postback_control_id <> "lst_retailer_display_ranges" And current_postback_control_id <> "lst_retailer_display_products" And current_postback_control_id <> "btn_edit_retailer_display_add" And current_postback_control_id <> "btn_edit_retailer_display_close" Then
                        ' refresh form, set all correct session values
                        Session.Item("retailer_display_retailer_" & item_id) = item_id
                        Session.Item("retailer_display_collection_" & item_id) = 0
                        Session.Item("retailer_display_range_" & item_id) = 0
                        Session.Item("retailer_display_product_" & item_id) = 0

                        populate_collections_list(True)
                        populate_ranges_list(True)
                        populate_retailer_display_products_list(True)
                    End If
                    ' For the cascade lists and the add/close buttons the session values are left
                    ' alone; because the populate methods skip items already in a list, existing
                    ' entries and their posted selections stay in place.
                    If current_postback_control_id = "lst_retailer_display_collections" Or current_postback_control_id = "lst_retailer_display_ranges" Or current_postback_control_id = "lst_retailer_display_products" Or current_postback_control_id = "btn_edit_retailer_display_add" Or current_postback_control_id = "btn_edit_retailer_display_close" Then
                        ' we need to repopulate fields and dropdowns and keep selected values
                        populate_collections_list(False)
                        populate_ranges_list(False)
                        populate_retailer_display_products_list(False)
                    End If

                Case 2 ' Edit

                    If current_postback_control_id <> "lst_retailer_display_collections" And current_postback_control_id <> "lst_retailer_display_ranges" And current_postback_control_id <> "lst_retailer_display_products" And current_postback_control_id <> "btn_edit_retailer_display_add" And current_postback_control_id <> "btn_edit_retailer_display_close" Then
                        ' refresh form, set all correct session values
                        Session.Item("retailer_display_retailer_" & item_id) = item_id
                        Session.Item("retailer_display_collection_" & item_id) = 0
                        Session.Item("retailer_display_range_" & item_id) = 0
                        Session.Item("retailer_display_product_" & item_id) = 0

                        populate_collections_list(True)
                        populate_ranges_list(True)
                        populate_retailer_display_products_list(True)
                    End If
                    If current_postback_control_id = "lst_retailer_display_collections" Or current_postback_control_id = "lst_retailer_display_ranges" Or current_postback_control_id = "lst_retailer_display_products" Or current_postback_control_id = "btn_edit_retailer_display_add" Or current_postback_control_id = "btn_edit_retailer_display_close" Then
                        ' we need to repopulate fields and dropdowns and keep selected values
                        populate_collections_list(False)
                        populate_ranges_list(False)
                        populate_retailer_display_products_list(False)
                    End If

            End Select
            ' Keeps a timestamp already held in the hidden field instead of overwriting it with
            ' the property on each postback.
            If Not (IsDate(hf_native_lock_timestamp.Value)) Then
                hf_native_lock_timestamp.Value = locked_timestamp
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebinds the repeater to this retailer's displays; it runs on every load and again after an
    ''' add or delete so the list shows the change.
    ''' </summary>
    Sub populate_existing_retailer_displays()
        Dim _rds As New retailer_display_collection
        _rds.get_retailer_displays_by_retailer_id(item_id)
        rpt_retailer_displays.DataSource = _rds
        rpt_retailer_displays.DataBind()
    End Sub
    Private Sub rpt_retailer_displays_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_retailer_displays.ItemDataBound
        Dim general_tools As New general_tools()
        ' With an empty data source the repeater renders no item rows, so only the footer is
        ' handled, to show the empty-list label.
        If CType(rpt_retailer_displays.DataSource, IEnumerable).Cast(Of Object)().Count() = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                Dim lbl_empty As Label = e.Item.FindControl("lbl_retailer_displays_empty")
                lbl_empty.Visible = True
            End If
        Else
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                Dim _rd As retailer_display = e.Item.DataItem
                Dim lab_retailer_display As Label = e.Item.FindControl("lbl_retailer_display")
                ' Example: range "Oak", finish type "Matt", finish "Natural" gives "Oak Matt
                ' Natural"; a blank or whitespace-only finish type gives "Oak Natural" with a
                ' single space.
                Dim display_label_string As String = _rd.range_name & " "
                If _rd.finish_type_name.Trim.Length <> 0 Then
                    display_label_string &= _rd.finish_type_name & " "
                End If
                display_label_string &= _rd.finish_name
                lab_retailer_display.Text = display_label_string

                Dim btn_delete As Button = e.Item.FindControl("btn_delete_retailer_display")
                ' Carries the display ID to btn_delete_retailer_display_Click, which reads it back
                ' with CInt.
                btn_delete.CommandArgument = _rd.ID
            End If
        End If
    End Sub
    Sub populate_collections_list(first_load As Boolean)
        Dim first_item As New ListItem
        first_item.Value = "0"
        first_item.Text = "Please choose …"
        ' ListItem equality compares both Value and Text, so the placeholder and each collection
        ' are added only once even though this runs on every postback.
        If lst_retailer_display_collections.Items.IndexOf(first_item) = -1 Then
            lst_retailer_display_collections.Items.Add(first_item)
        End If
        Dim _collections As New coll_collection()
        _collections.get_all_index_items()
        For Each _collection As coll In _collections
            Dim item As New ListItem()
            item.Value = _collection.ID
            item.Text = _collection.collection_name
            If lst_retailer_display_collections.Items.IndexOf(item) = -1 Then
                lst_retailer_display_collections.Items.Add(item)
            End If
        Next
    End Sub
    Sub populate_ranges_list(first_load As Boolean)
        ' The chosen collection comes from session rather than from the dropdown; an unset key
        ' gives Nothing, which CInt turns into 0, the placeholder's value.
        Dim _current_collection As Integer = CInt(Session.Item("retailer_display_collection_" & item_id))
        Dim _ranges As New range_collection
        _ranges.get_ranges_by_collection_id(_current_collection)
        Dim first_item As New ListItem
        first_item.Value = "0"
        first_item.Text = "Please choose …"
        If lst_retailer_display_ranges.Items.IndexOf(first_item) = -1 Then
            ' Insert at position 0 keeps the placeholder at the top even when the list already
            ' holds ranges.
            lst_retailer_display_ranges.Items.Insert(0, first_item)
        End If
        For Each _range As range In _ranges
            Dim item As New ListItem()
            item.Value = _range.ID
            item.Text = _range.range_name
            If lst_retailer_display_ranges.Items.IndexOf(item) = -1 Then
                lst_retailer_display_ranges.Items.Add(item)
            End If
        Next
    End Sub
    Sub populate_retailer_display_products_list(first_load As Boolean)
        ' Products are filtered by the range stored in session, so a range of 0 asks for the
        ' products of range 0.
        Dim _current_range As Integer = CInt(Session.Item("retailer_display_range_" & item_id))
        Dim first_item As New ListItem
        first_item.Value = "0"
        first_item.Text = "Please choose …"
        If lst_retailer_display_products.Items.IndexOf(first_item) = -1 Then
            lst_retailer_display_products.Items.Insert(0, first_item)
        End If
        Dim _products As New product_collection
        _products.get_available_products_by_range_id(_current_range)
        For Each _product As product In _products
            Dim item As New ListItem()
            item.Value = _product.ID
            ' Example: finish type "Matt" and finish "Natural" show as "Matt Natural"; a blank
            ' finish type leaves a leading space.
            item.Text = _product.finish_type_name & " " & _product.finish_name
            If lst_retailer_display_products.Items.IndexOf(item) = -1 Then
                lst_retailer_display_products.Items.Add(item)
            End If
        Next
    End Sub
    Private Sub lst_retailer_display_collections_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_retailer_display_collections.SelectedIndexChanged
        ' This runs after Page_Load has already refilled the lists while keeping their selections,
        ' so it only has to record the new choice and rebuild the lists further down the chain.
        If current_postback_control_id = "lst_retailer_display_collections" Then
            ' set selected values
            Session.Item("retailer_display_collection_" & item_id) = lst_retailer_display_collections.SelectedValue
            ' A new collection makes the stored range meaningless, so the range is reset to 0; the
            ' product key takes whatever the products list currently has selected.
            Session.Item("retailer_display_range_" & item_id) = 0
            Session.Item("retailer_display_product_" & item_id) = lst_retailer_display_products.SelectedValue

            ' refresh ranges and product dropdowns
            lst_retailer_display_ranges.ClearSelection()
            ' The list is emptied before refilling so that ranges from the previous collection do
            ' not stay behind the skip-if-present check; products are then rebuilt for range 0.
            lst_retailer_display_ranges.Items.Clear()
            populate_ranges_list(False)
            lst_retailer_display_products.ClearSelection()
            lst_retailer_display_products.Items.Clear()
            populate_retailer_display_products_list(False)
        End If
    End Sub
    Private Sub lst_retailer_display_ranges_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_retailer_display_ranges.SelectedIndexChanged
        If current_postback_control_id = "lst_retailer_display_ranges" Then

            ' set selected values
            Session.Item("retailer_display_collection_" & item_id) = lst_retailer_display_collections.SelectedValue
            ' The collection is written again from its list so that all three keys match what is
            ' on screen.
            Session.Item("retailer_display_range_" & item_id) = lst_retailer_display_ranges.SelectedValue
            Session.Item("retailer_display_product_" & item_id) = lst_retailer_display_products.SelectedValue

            ' refresh product dropdowns
            lst_retailer_display_products.ClearSelection()
            lst_retailer_display_products.Items.Clear()
            populate_retailer_display_products_list(False)
        End If
    End Sub
    Protected Sub btn_delete_retailer_display_Click(sender As Object, e As EventArgs)
        ' delete retailer display
        Dim btn As Button = CType(sender, Button)
        ' The display is loaded by the ID stored in CommandArgument; its audit dataset is captured
        ' before delete so the record of the deleted row is taken while it still exists.
        Dim _retailer_display As New retailer_display(CInt(btn.CommandArgument), True)
        Dim _events As New events_controller
        _events.prepare_audit(_retailer_display.audit_dataset(), e)
        _retailer_display.delete()
        _events.action_audit(Nothing, e)
        _events.clear_audit(Nothing, e)
        ' then refresh rpt
        populate_existing_retailer_displays()
    End Sub
    Private Sub btn_edit_retailer_display_add_Click(sender As Object, e As EventArgs) Handles btn_edit_retailer_display_add.Click
        ' Cleared on each click and then set by page validation or by the duplicate check; either
        ' one stops the save.
        form_error = False

        If (Not (Page.IsValid)) Then
            form_error = True
        End If
        'add new retailer display
        Dim _retailer_display As New retailer_display(0, True)
        Dim _events As New events_controller
        _events.prepare_audit(Nothing, e)
        If Not (form_error) Then
            ' Counts existing displays of the chosen product for this retailer, passing the new
            ' object's ID; any nonzero count blocks the save.
            Dim _conflicting_retailer_displays As Integer = _retailer_display.retailer_display_product_retailer_duplicate_count(CInt(item_id), CInt(lst_retailer_display_products.SelectedValue), _retailer_display.ID)
            If _conflicting_retailer_displays <> 0 Then
                ' If there are conflicting retailer displays…
                form_error = True

                ' A failing CustomValidator is added to the page in the form_group group so its
                ' message is reported along with the other validation errors, and the declared
                ' existence validator is marked invalid as well.
                Dim validator As New CustomValidator()
                validator.IsValid = False
                validator.ErrorMessage = "The selected display already exists for this retailer"
                validator.ValidationGroup = "form_group"
                Me.Page.Validators.Add(validator)
                custom_val_retailer_display_exists.IsValid = False
            End If
        End If
        If Not (form_error) Then

            ' The new display is saved active and with no lock holder.
            _retailer_display.active = 1
            _retailer_display.retailer_id = item_id
            _retailer_display.product_id = CInt(lst_retailer_display_products.SelectedValue)
            _retailer_display.lock_timestamp = ""
            _retailer_display.lock_user_id = 0

            ' The ID returned by Save is stored before the audit refresh so the refreshed audit
            ' dataset describes the saved row.
            _retailer_display.ID = _retailer_display.Save()

            _retailer_display.refresh_audit_dataset()
            _events.action_audit(_retailer_display.audit_dataset, e)
            _events.clear_audit(Nothing, e)

            ' then refresh list
            populate_existing_retailer_displays()

        End If

        If form_error Then
            Dim _error_script As New StringBuilder
            _error_script.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ' Registered against the edit panel so the script is sent out with that panel's
            ' update, showing the error popup.
            ScriptManager.RegisterStartupScript(Me.pnl_retailer_display_edit, Me.pnl_retailer_display_edit.GetType, "show_error", _error_script.ToString, True)

        End If
    End Sub
    ''' <summary>
    ''' Closing clears any pending audit, releases the retailer's lock by blanking its lock
    ''' timestamp and user, then records that no changes were saved, passing the ID as a string.
    ''' </summary>
    Private Sub btn_edit_retailer_display_close_Click(sender As Object, e As EventArgs) Handles btn_edit_retailer_display_close.Click
        Dim _locked_retailer_id As String = CStr(item_id)

        Dim _events As New events_controller
        _events.clear_audit(Nothing, e)
        Dim _current_retailer As New retailer(item_id, False)
        _current_retailer.lock_timestamp = ""
        _current_retailer.lock_user_id = 0
        _current_retailer.Save()

        _events.no_changes_saved_click(_locked_retailer_id, e)
    End Sub
    ''' <summary>
    ''' Releases the retailer's lock when the postback source looks final: an ID of length 1, or
    ''' exactly two underscore-separated parts where the second is numeric, such as "x_12"; "auto"
    ''' and "lst_retailer_display_ranges" do not match.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        Dim is_final As Boolean = False
        Dim post_back_string As String = getPostBackControlID()
        If (post_back_string.Length = 1) Then
            is_final = True
        End If
        If Not (is_final) Then
            Dim post_back_id_array As String() = post_back_string.Split("_")
            If (post_back_id_array.Count = 2) Then
                If (IsNumeric(post_back_id_array(1))) Then
                    is_final = True
                End If
            End If
        End If
        If (is_final = True) Then
            Dim _current_retailer As New retailer(item_id, False)
            _current_retailer.lock_timestamp = ""
            _current_retailer.lock_user_id = 0
            _current_retailer.Save()
        End If
    End Sub
    ''' <summary>
    ''' Controls that post back through __doPostBack, such as auto-postback dropdowns, name
    ''' themselves in __EVENTTARGET; a clicked button instead sends its own name as a form key, so
    ''' the form keys are searched for a Button or ImageButton.
    ''' </summary>
    Private Function getPostBackControlID() As String
        Try
            Dim control As Control = Nothing
            Dim ctrlname As String = Page.Request.Params("__EVENTTARGET")
            If ctrlname IsNot Nothing AndAlso ctrlname <> [String].Empty Then
                control = Page.FindControl(ctrlname)
            Else
                ' Handle the Button control postbacks
                Dim ctrlStr As String = [String].Empty
                Dim ctl As Control = Nothing
                For Each key As String In Page.Request.Form
                    ' image buttons post their name with ".x" and ".y" suffixes
                    If key.EndsWith(".x") OrElse key.EndsWith(".y") Then
                        ctrlStr = key.Substring(0, key.Length - 2)
                        ctl = Page.FindControl(ctrlStr)
                    Else
                        ctl = Page.FindControl(key)
                    End If
                    If TypeOf ctl Is Button OrElse TypeOf ctl Is ImageButton Then
                        control = ctl
                        Exit For
                    End If
                Next
            End If
            ' When no control is found, control is Nothing, reading .ID throws, and the Catch
            ' returns "auto"; any other failure gives the same result.
            Return control.ID
        Catch ex As Exception
            Return "auto"
        End Try
    End Function
End Class
