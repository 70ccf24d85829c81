''' <summary>
''' Edits one range record: Init loads it into the text boxes, check boxes and collection list, and
''' saves go out as an audit dataset to events_controller. save_mode 1 adds, and 2 edits under a
''' lock whose timestamp is kept in hf_native_lock_timestamp and must match the stored lock before
''' any write. external_save_controller_response_event is subscribed in Init and removed in Unload;
''' it writes the record and then releases or keeps the lock. Discontinuing takes two clicks: a
''' preview that counts affected items and keeps their IDs in view state, then a confirmation that
''' archives and deletes them.
''' </summary>
Public Class admin_range_form
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Set to false at the start of the Save click and of Page_Unload's save, and to true by their
    ''' validation; while true, no form values are written to the range.
    ''' </summary>
    Private _form_error As Boolean
    ''' <summary>
    ''' ID of the range being edited. It must be set before Init runs, because Init, revert, save,
    ''' discontinue and the response handler all reload the range from this value.
    ''' </summary>
    Public _item_id As Integer
    ''' <summary>
    ''' Lock timestamp supplied for this edit session. Init and revert copy it into
    ''' hf_native_lock_timestamp only when that field does not already hold a date.
    ''' </summary>
    Public _locked_timestamp As String

    ''' <summary>
    ''' A value of 1 means adding: Save reads "Add", cancel shows, discontinue is hidden and the
    ''' lock check is skipped. A value of 2 means editing: Save reads "Close" and every write first
    ''' checks the lock. Other values get no caption from setup_buttons and skip the lock check just
    ''' as 1 does.
    ''' </summary>
    Public _save_mode As Integer

    ''' <summary>
    ''' Product IDs of the range, filled by the discontinue preview and read by the confirmation
    ''' click on a later postback. When the key is missing, the getter returns a new list that is
    ''' not stored, so anything added to it is lost. The preview therefore assigns a new list
    ''' through the setter first, after which Add changes the stored list. The five lists below
    ''' follow the same rule.
    ''' </summary>
    Private Property list_product_ids() As List(Of Integer)
        Get
            If ViewState("list_product_ids") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("list_product_ids"), List(Of Integer))
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            ViewState("list_product_ids") = value
        End Set
    End Property

    ''' <summary>
    ''' Image IDs found for the range's products by the preview. The confirmation copies each one
    ''' into redundant_library_image and then deletes it.
    ''' </summary>
    Private Property list_image_ids() As List(Of Integer)
        Get
            If ViewState("list_image_ids") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("list_image_ids"), List(Of Integer))
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            ViewState("list_image_ids") = value
        End Set
    End Property

    ''' <summary>
    ''' IDs of projects tied to products in the range. The confirmation marks each one redundant
    ''' instead of deleting it, and the preview's related-items scan leaves them out.
    ''' </summary>
    Private Property list_your_kitchen_ids() As List(Of Integer)
        Get
            If ViewState("list_your_kitchen_ids") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("list_your_kitchen_ids"), List(Of Integer))
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            ViewState("list_your_kitchen_ids") = value
        End Set
    End Property

    ''' <summary>
    ''' IDs of project_of_the_season items that name one of those projects in any of their three
    ''' project slots. The confirmation marks each one redundant.
    ''' </summary>
    Private Property list_kos_ids() As List(Of Integer)
        Get
            If ViewState("list_kos_ids") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("list_kos_ids"), List(Of Integer))
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            ViewState("list_kos_ids") = value
        End Set
    End Property

    ''' <summary>
    ''' News IDs tied to products in the range. The confirmation marks each one redundant rather
    ''' than deleting it.
    ''' </summary>
    Private Property list_news_ids() As List(Of Integer)
        Get
            If ViewState("list_news_ids") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("list_news_ids"), List(Of Integer))
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            ViewState("list_news_ids") = value
        End Set
    End Property

    ''' <summary>
    ''' Retailer display IDs that reference the range. Unlike the other lists, these items are
    ''' deleted outright on confirmation, with no redundant copy.
    ''' </summary>
    Private Property list_retailer_display_ids() As List(Of Integer)
        Get
            If ViewState("list_retailer_display_ids") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("list_retailer_display_ids"), List(Of Integer))
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            ViewState("list_retailer_display_ids") = value
        End Set
    End Property

    Public Property form_error As Boolean
        Get
            Return _form_error
        End Get
        Set(ByVal Value As Boolean)
            _form_error = Value
        End Set
    End Property

    Public Property item_id As Integer
        Get
            Return _item_id
        End Get
        Set(ByVal Value As Integer)
            _item_id = Value
        End Set
    End Property

    Private _collection_id As String
    Public Property collection_id As String
        Get
            Return _collection_id
        End Get
        Set(ByVal Value As String)
            _collection_id = Value
        End Set
    End Property

    Public Property locked_timestamp As String
        Get
            Return _locked_timestamp
        End Get
        Set(ByVal Value As String)
            _locked_timestamp = Value
        End Set
    End Property

    Public Property save_mode As Integer
        Get
            Return _save_mode
        End Get
        Set(ByVal Value As Integer)
            _save_mode = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs on every request, first load and postback alike. On a postback, posted control values
    ''' are applied after Init, so the blanks and database values set here mainly show on the first
    ''' render. When no range loads for item_id, the controls stay blank and the parent panel is
    ''' hidden.
    ''' </summary>
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' The event is reached through the events_controller type itself, so a single subscription
        ' list serves every request. Page_Unload must remove this handler, or this instance stays
        ' referenced and is invoked for later requests.
        AddHandler events_controller.save_controller_response_event, AddressOf Me.external_save_controller_response_event

        lst_collections.ClearSelection()
        tb_edit_range_code.Text = String.Empty
        tb_edit_range_description.Text = String.Empty
        tb_edit_range_SEO_phrase.Text = String.Empty
        tb_edit_range_page_title.Text = String.Empty
        tb_edit_range_page_description.Text = String.Empty

        tb_edit_range_name.Text = String.Empty

        cb_edit_range_active.Checked = False
        cb_edit_range_public_item.Checked = False


        cb_edit_range_bespoke_painted.Checked = False
        cb_edit_range_simply_sydavia.Checked = False
        cb_edit_range_tailored_fit.Checked = False

        'Load the collections list
        Dim collections_collection As New coll_collection
        collections_collection.get_all_index_items()
        lst_collections.DataSource = collections_collection
        lst_collections.DataBind()
        ' The placeholder carries value "0". Page_Unload treats "0" as no collection chosen, and a
        ' range whose collection_id is 0 gets this item pre-selected by the loop below.
        Dim blank_item As ListItem = New ListItem
        blank_item.Value = "0"
        blank_item.Text = "Please choose …."
        lst_collections.Items.Insert(0, blank_item)

        If IsNumeric(item_id) Then
            Dim range_holder As range = New range(item_id, True)

            ' A range that fails to load comes back with ID 0. In that case the controls are not
            ' filled and the Else branch hides the panel.
            If range_holder.ID <> 0 Then

                ' Convert.ToInt16 yields a number that Visual Basic converts to Boolean for
                ' Checked, so a stored 1 (or any non-zero value) ticks the box and 0 clears it.
                ' Saving reverses this with Convert.ToInt32, which writes 1 or 0.
                cb_edit_range_active.Checked = Convert.ToInt16(range_holder.active)
                cb_edit_range_public_item.Checked = Convert.ToInt16(range_holder.public_item)

                cb_edit_range_bespoke_painted.Checked = Convert.ToInt16(range_holder.bespoke_painted)
                cb_edit_range_simply_sydavia.Checked = Convert.ToInt16(range_holder.simply_sydavia)
                cb_edit_range_tailored_fit.Checked = Convert.ToInt16(range_holder.tailored_fit)

                tb_edit_range_code.Text = range_holder.range_code
                tb_edit_range_description.Text = range_holder.range_description
                tb_edit_range_SEO_phrase.Text = range_holder.SEO_phrase
                tb_edit_range_page_title.Text = range_holder.page_title
                tb_edit_range_page_description.Text = range_holder.page_description

                tb_edit_range_name.Text = range_holder.range_name

                'Pre-select the collection in the listbox
                For lst_collections_index As Integer = 0 To lst_collections.Items.Count - 1
                    ' Every item value, the "0" placeholder included, must parse as an integer or
                    ' CInt throws. With collection_id 7 and items "0", "3" and "7", the third item
                    ' is selected and the loop stops; with no match, nothing is selected.
                    If CInt(lst_collections.Items(lst_collections_index).Value) = range_holder.collection_id Then
                        lst_collections.Items(lst_collections_index).Selected = True
                        Exit For
                    End If
                Next

                ' The hidden field holds the lock timestamp this page began editing under. It is
                ' filled only when it does not already hold a date, so a renewed value written by
                ' a save is not replaced. The save and unload paths compare it with the stored
                ' lock to the second.
                If Not IsDate(hf_native_lock_timestamp.Value) Then
                    hf_native_lock_timestamp.Value = locked_timestamp
                End If

                'Prepare for a possibly revert and delete action
                If save_mode = 2 Then
                    Dim holding_events_controller As New events_controller
                    holding_events_controller.prepare_save_controller(range_holder.audit_dataset, e)
                End If

                'Ensure that the revert button is visible and the discontinue button only shows when editing
                btn_edit_range_revert.Visible = True
                If save_mode = 1 Then
                    btn_discontinue_range.Visible = False
                Else
                    btn_discontinue_range.Visible = True
                End If
                ' Sets the Save caption and cancel visibility from save_mode, after the
                ' discontinue button has been set above.
                setup_buttons()

                Load_ViewState()

            Else

                ' Reached when no range loads for item_id. Parent.FindControl is searched for the
                ' parent's own ID and the result is cast to Panel, so that control must be a Panel
                ' or the cast fails.
                Dim panel_control As Panel = CType(Parent.FindControl(Parent.ID), Panel)
                panel_control.Visible = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Writes each list back under its key just before view state is saved. Reading a missing key
    ''' yields a new empty list, so after this step every key is present and the next postback finds
    ''' a stored list, even when it is empty.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ViewState.Add("list_product_ids", list_product_ids)
        ViewState.Add("list_image_ids", list_image_ids)
        ViewState.Add("list_your_kitchen_ids", list_your_kitchen_ids)
        ViewState.Add("list_kos_ids", list_kos_ids)
        ViewState.Add("list_news_ids", list_news_ids)
        ViewState.Add("list_retailer_display_ids", list_retailer_display_ids)
    End Sub


    ''' <summary>
    ''' Reassigns each list from view state through its setter, but only where the key already
    ''' exists. Missing keys are left absent rather than filled with empty lists.
    ''' </summary>
    Protected Sub Load_ViewState()

        If Not ViewState("list_product_ids") Is Nothing Then
            list_product_ids = CType(ViewState("list_product_ids"), List(Of Integer))
        End If

        If Not ViewState("list_image_ids") Is Nothing Then
            list_image_ids = CType(ViewState("list_image_ids"), List(Of Integer))
        End If

        If Not ViewState("list_your_kitchen_ids") Is Nothing Then
            list_your_kitchen_ids = CType(ViewState("list_your_kitchen_ids"), List(Of Integer))
        End If

        If Not ViewState("list_kos_ids") Is Nothing Then
            list_kos_ids = CType(ViewState("list_kos_ids"), List(Of Integer))
        End If

        If Not ViewState("list_news_ids") Is Nothing Then
            list_news_ids = CType(ViewState("list_news_ids"), List(Of Integer))
        End If

        If Not ViewState("list_retailer_display_ids") Is Nothing Then
            list_retailer_display_ids = CType(ViewState("list_retailer_display_ids"), List(Of Integer))
        End If

    End Sub

    ''' <summary>
    ''' Values of save_mode other than 1 and 2 match no case and leave both the caption and the
    ''' cancel button as they were.
    ''' </summary>
    Sub setup_buttons()

        Select Case save_mode
            Case Is = 1
                btn_cancel_add.Visible = True
                btn_edit_range_save.Text = "Add"
            Case Is = 2
                btn_cancel_add.Visible = False
                btn_edit_range_save.Text = "Close"
        End Select

    End Sub

    ''' <summary>
    ''' Passes the item ID as text to add_cancel_click; nothing is written to the range on this
    ''' path.
    ''' </summary>
    Private Sub btn_cancel_add_Click(sender As Object, e As EventArgs) Handles btn_cancel_add.Click
        Dim events_controller_holder As New events_controller
        Dim item_id_holder As String = item_id.ToString
        events_controller_holder.add_cancel_click(item_id_holder, e)
    End Sub

    ''' <summary>
    ''' Reloads the range and puts its stored values back into every control, discarding unsaved
    ''' edits. Unlike Init, it neither changes the discontinue button nor calls setup_buttons. When
    ''' no range loads for item_id, nothing changes.
    ''' </summary>
    Private Sub btn_edit_range_revert_Click(sender As Object, e As EventArgs) Handles btn_edit_range_revert.Click
        Dim range_holder As range = New range(item_id, True)
        If range_holder.ID <> 0 Then

            'Reset the controls to the original load values
            lst_collections.Items.Clear()
            Dim collections_collection As New coll_collection
            collections_collection.get_all_index_items()
            lst_collections.DataSource = collections_collection
            lst_collections.DataBind()
            Dim blank_item As ListItem = New ListItem
            blank_item.Value = "0"
            blank_item.Text = "Please choose …"
            lst_collections.Items.Insert(0, blank_item)

            cb_edit_range_active.Checked = Convert.ToInt16(range_holder.active)
            cb_edit_range_public_item.Checked = Convert.ToInt16(range_holder.public_item)
            cb_edit_range_bespoke_painted.Checked = Convert.ToInt16(range_holder.bespoke_painted)
            cb_edit_range_simply_sydavia.Checked = Convert.ToInt16(range_holder.simply_sydavia)
            cb_edit_range_tailored_fit.Checked = Convert.ToInt16(range_holder.tailored_fit)
            tb_edit_range_code.Text = range_holder.range_code
            tb_edit_range_description.Text = range_holder.range_description
            tb_edit_range_SEO_phrase.Text = range_holder.SEO_phrase
            tb_edit_range_page_title.Text = range_holder.page_title
            tb_edit_range_page_description.Text = range_holder.page_description
            tb_edit_range_name.Text = range_holder.range_name

            'Pre-select the collection in the listbox
            For lst_collections_index As Integer = 0 To lst_collections.Items.Count - 1
                If CInt(lst_collections.Items(lst_collections_index).Value) = range_holder.collection_id Then
                    lst_collections.Items(lst_collections_index).Selected = True
                    Exit For
                End If
            Next

            If Not IsDate(hf_native_lock_timestamp.Value) Then
                hf_native_lock_timestamp.Value = locked_timestamp
            End If

            'Prepare for a possibly delete action
            If save_mode = 2 Then
                Dim holding_events_controller As New events_controller
                holding_events_controller.prepare_save_controller(range_holder.audit_dataset, e)
            End If

            btn_edit_range_revert.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' Handles the Save, Add or Close button. In edit mode the write is allowed only while the
    ''' stored lock still carries the timestamp in hf_native_lock_timestamp, to the second, and
    ''' belongs to the user whose ID is held in the session; the lock is then renewed at once. A
    ''' failed lock check shows who holds the lock, and failed page validation shows the error popup
    ''' instead.
    ''' </summary>
    Private Sub btn_edit_range_save_Click(sender As Object, e As System.EventArgs) Handles btn_edit_range_save.Click

        ' Loaded only for the lock check and renewal. The values sent for saving are set on a
        ' second copy loaded after the renewal.
        Dim range_holder_temp As range = New range(item_id, False)

        Dim commit_bulk_settings As Boolean = False

        Dim sync_guid As String = Guid.NewGuid.ToString

        If save_mode = 2 Then
            'Determine whether the locked by and locked timestamps are still matched
            If IsDate(range_holder_temp.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                ' Example: a stored lock of 10:15:30 and a hidden field of 10:15:30 differ by 0,
                ' so the edit goes ahead if the lock user matches the session. A field of 10:15:31
                ' differs by 1 and the save is refused. Both values must parse as dates, otherwise
                ' commit_bulk_settings stays false.
                If DateDiff(DateInterval.Second, CType(range_holder_temp.lock_timestamp, Date), CType(hf_native_lock_timestamp.Value, Date)) = 0 And range_holder_temp.lock_user_id = Session(Application("user_session_id")) Then
                    'Then presently, the timestamp has not been interrupted since logging on to this page

                    commit_bulk_settings = True

                    ' The renewed stamp is written as yyyy-MM-dd HH:mm:ss to both the hidden field
                    ' and the record. Because neither side keeps fractions of a second, the next
                    ' second-level comparison matches.
                    Dim new_locked_timestamp = Now
                    hf_native_lock_timestamp.Value = new_locked_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                    range_holder_temp.lock_timestamp = new_locked_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                    range_holder_temp.Save()

                End If
            End If
        Else
            commit_bulk_settings = True
        End If

        'Perform validation
        form_error = False
        ' Page.IsValid reflects the validators already run for this postback. A false result takes
        ' the popup branch below, and nothing is written to the range.
        If Me.Page.IsValid = False Then
            form_error = True
        End If


        Dim range_holder As range = New range(item_id, True)

        If form_error = False Then
            If commit_bulk_settings = True Then

                range_holder.active = Convert.ToInt32(cb_edit_range_active.Checked)
                range_holder.public_item = Convert.ToInt32(cb_edit_range_public_item.Checked)
                range_holder.range_name = tb_edit_range_name.Text.Trim
                range_holder.range_code = tb_edit_range_code.Text.Trim

                range_holder.range_description = tb_edit_range_description.Text.Trim
                range_holder.SEO_phrase = tb_edit_range_SEO_phrase.Text.Trim
                range_holder.page_title = tb_edit_range_page_title.Text.Trim
                range_holder.page_description = tb_edit_range_page_description.Text.Trim

                ' CInt throws if SelectedValue is not numeric; every item in this list is numeric,
                ' and the placeholder is "0".
                range_holder.collection_id = CInt(lst_collections.SelectedValue.ToString)


                range_holder.bespoke_painted = Convert.ToInt32(cb_edit_range_bespoke_painted.Checked)
                range_holder.tailored_fit = Convert.ToInt32(cb_edit_range_tailored_fit.Checked)
                range_holder.simply_sydavia = Convert.ToInt32(cb_edit_range_simply_sydavia.Checked)

                ' Clears the lock in the data being sent, so a completed save releases the record.
                ' The response handler also clears it for silent mode 0.
                range_holder.lock_timestamp = ""
                range_holder.lock_user_id = 0

                range_holder.refresh_audit_dataset()

                ' Silent mode 0 is the interactive save. In
                ' external_save_controller_response_event it releases the lock and raises
                ' add_save_click or edit_save_click depending on save_mode, or
                ' no_changes_saved_click when the response carries false.
                Dim save_silent_mode_holder As Integer = 0
                Dim events_controller_holder As New events_controller
                events_controller_holder.action_save_controller(save_silent_mode_holder, range_holder.audit_dataset, e)

            Else

                ' range_holder was loaded after the failed check, so its lock_user_id is the user
                ' now holding the lock, and that user's screen name is shown in the denial popup.
                Dim range_locked_by_user As user_base = New user_base(range_holder.lock_user_id, False)
                ' Both casts need lock_timestamp to parse as a date, so the date part is added only
                ' when it does. The text is the screen name followed by "(on dd/MM/yyyy at HH:mm:ss)".
                Dim locked_by As String = range_locked_by_user.screen_name & If(IsDate(range_holder.lock_timestamp), " (on " & CType(range_holder.lock_timestamp, Date).ToString("dd/MM/yyyy") & " at " & CType(range_holder.lock_timestamp, Date).ToString("HH:mm:ss") & ")", "")

                'Pass the values to the feedback popup
                Dim events_controller_holder As New events_controller
                events_controller_holder.edit_save_denied_click(locked_by, e)

            End If

        ElseIf form_error = True Then

            'Show the validation error popup
            Dim popup_script As System.Text.StringBuilder = New System.Text.StringBuilder
            ' The script only changes the visibility of the element with id div_error_popup. If
            ' the page has no such element, the script fails in the browser. The key "show_error"
            ' and addScriptTags True make ScriptManager wrap the line in its own script block.
            popup_script.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ScriptManager.RegisterStartupScript(pnl_range_edit, pnl_range_edit.GetType(), "show_error", popup_script.ToString, True)

        End If

    End Sub

    Private Sub btn_edit_range_delete_Click(sender As Object, e As EventArgs) Handles btn_edit_range_delete.Click

    End Sub

    ''' <summary>
    ''' First of two steps. It resets the six ID lists, fills them with the items the
    ''' discontinuation would touch, writes the counts into the preview labels and makes the
    ''' overview div visible. btn_confirm_discontinue_Click acts on the products, images, projects,
    ''' season items, news and retailer displays stored here, so changes made between the two clicks
    ''' reach it only if the preview runs again.
    ''' </summary>
    Private Sub btn_discontinue_range_Click(sender As Object, e As EventArgs) Handles btn_discontinue_range.Click

        'Clear ViewState array list values
        list_product_ids = New List(Of Integer)
        list_image_ids = New List(Of Integer)
        list_your_kitchen_ids = New List(Of Integer)
        list_kos_ids = New List(Of Integer)
        list_news_ids = New List(Of Integer)
        list_retailer_display_ids = New List(Of Integer)

        'Retrieve the range object
        Dim range_holder As New range(item_id, False)
        lbl_preview_discontinue_range_name.Text = range_holder.range_name

        'Get the product and image affected counts
        Dim list_product_ids_csv As String = String.Empty
        Dim counter As Integer = 0
        Dim image_counter As Integer = 0
        Dim product_collection_holder As New product_collection
        product_collection_holder.get_all_products_by_range_id(item_id)
        For Each product_holder As product In product_collection_holder

            'Generate the list of product ids which will be used to retrieve the number of affected images
            If list_product_ids_csv.Trim.Length <> 0 Then
                list_product_ids_csv = list_product_ids_csv & ","
            End If
            list_product_ids_csv = list_product_ids_csv & CType(product_holder.ID, String)

            'Save the product ID to the viewstate array for use during the product and image copy and delete
            list_product_ids.Add(product_holder.ID)
        Next
        ' With no products, the image search is skipped, both counts stay 0 and list_image_ids
        ' stays empty.
        If product_collection_holder.Count <> 0 Then
            Dim image_search_tools_holder As New image_search_tools
            image_search_tools_holder.get_admin_images_by_product_ids(list_product_ids_csv, 2)
            counter = product_collection_holder.Count
            image_counter = image_search_tools_holder.dt_image_search_results.Rows.Count

            'Save the image IDs to the viewstate array for use during the product and image copy and delete
            For Each row In image_search_tools_holder.dt_image_search_results.Rows
                ' row is typed as Object here, so row("id") is resolved late at run time; a
                ' missing id column or a DBNull value makes the conversion throw.
                list_image_ids.Add(CType(row("id"), Integer))
            Next
        End If
        lbl_preview_product_count.Text = counter
        lbl_preview_image_count.Text = image_counter

        'Get the number of affected kitchens in various tabs
        'In addition, check if any retailer displays and project of the season items are affected
        'These items save project IDs to the ViewState array for copy and delete later

        'In each instance return the count and add the IDs to the ViewState list array for copy and delete later

        Dim your_kitchens_collection_holder As New your_project_collection
        your_kitchens_collection_holder.get_your_projects_by_associated_products_in_range(item_id, 0)
        lbl_preview_your_kitchen_count.Text = your_kitchens_collection_holder.Count
        For Each your_kitchen_holder As your_project In your_kitchens_collection_holder
            list_your_kitchen_ids.Add(your_kitchen_holder.ID)
        Next

        Dim kos_collection_holder As New project_of_the_season_collection
        kos_collection_holder.get_all_index_items()
        Dim kos_counter As Integer = 0
        ' Each season item is counted and stored at most once, because the inner loop exits on the
        ' first project that fills any of its three slots. Example: an item naming projects 8 and
        ' 9, both in the range, adds 1 to kos_counter and one ID to list_kos_ids.
        For Each kos_holder As project_of_the_season In kos_collection_holder
            'Check if either of the top three KOS projects are an item that will be deleted
            For Each your_kitchen_holder As your_project In your_kitchens_collection_holder
                If kos_holder.your_project_id_1 = your_kitchen_holder.ID Or kos_holder.your_project_id_2 = your_kitchen_holder.ID Or kos_holder.your_project_id_3 = your_kitchen_holder.ID Then
                    kos_counter = kos_counter + 1

                    list_kos_ids.Add(kos_holder.ID)

                    Exit For
                End If
            Next
        Next
        lbl_preview_kos_count.Text = kos_counter

        'Get a count of related items in the related items tab
        'This number includes those items which will end up being deleted
        Dim related_items_counter As Integer = 0

        'Find the projects associated with the selected range
        Dim all_projects_collection2 = New your_project_collection
        ' A project adds one to the count for each entry in its range list whose ID equals
        ' item_id. The total is only displayed, and no IDs are kept for the confirmation step.
        all_projects_collection2.get_all_index_items()

        For Each your_project_holder2 As your_project In all_projects_collection2

            'Check that the checked project isn't one that is already included for the copy and delete,
            'therefore new kitchens aren't identified as existing kitchens that return to Current
            'batches
            If list_your_kitchen_ids.IndexOf(your_project_holder2.ID) = -1 And your_project_holder2.redundant_record = 0 Then

                'For each project, read the associated products (recipe)
                Dim your_project_products_collection_holder As New your_project_product_collection
                your_project_products_collection_holder.get_active_your_project_products_by_your_project_id(your_project_holder2.ID)

                'Check whether the project has any associated products
                If your_project_products_collection_holder.Count <> 0 Then

                    'Compile the csv of product IDs
                    Dim your_project_products_csv As String = String.Empty
                    For Each your_project_product_holder As your_project_product In your_project_products_collection_holder
                        If your_project_products_csv.Trim.Length <> 0 Then
                            your_project_products_csv = your_project_products_csv & ","
                        End If
                        your_project_products_csv = your_project_products_csv & CType(your_project_product_holder.product_id, String)
                    Next

                    If your_project_products_csv.Trim.Length <> 0 Then

                        Dim ranges_collection As New range_collection
                        ranges_collection.get_active_current_range_associates_by_product_id_csv(your_project_products_csv)

                        For Each associated_range_holder As range In ranges_collection
                            If associated_range_holder.ID = item_id Then
                                related_items_counter = related_items_counter + 1
                            End If
                        Next

                    End If

                End If

            End If

        Next
        lbl_preview_related_items_your_kitchens.Text = related_items_counter

        'Check if any items in the related items tab list the selected item in their related items
        'This number includes those items which will end up being deleted

        Dim range_collection_holder As New range_collection
        range_collection_holder.get_all_index_items(0, 0)
        Dim related_items_our_kitchens_counter As Integer = 0
        ' Counts how many other ranges list this range among their associates; the range itself is
        ' skipped. Each listed range needs its own query, so the work grows with the number of
        ' ranges. No IDs are kept, because the confirmation fetches this range's associated_range
        ' rows by ID and deletes them.
        For Each listed_range_holder As range In range_collection_holder
            If listed_range_holder.ID <> item_id Then
                Dim associate_range_collection_holder As New range_collection
                associate_range_collection_holder.get_range_associates_by_range_id(listed_range_holder.ID)
                For Each associate_range_holder As range In associate_range_collection_holder
                    If associate_range_holder.ID = item_id Then
                        related_items_our_kitchens_counter = related_items_our_kitchens_counter + 1
                    End If
                Next
            End If
        Next
        lbl_preview_related_items_our_kitchens.Text = related_items_our_kitchens_counter

        'Get a count of related items in the news tab
        'also extract the list of ids for later copy and delete
        Dim news_collection_holder As New news_collection
        news_collection_holder.get_news_by_associated_products_in_range(item_id, 0)
        lbl_preview_related_items_news.Text = news_collection_holder.Count
        For Each news_holder As news In news_collection_holder
            list_news_ids.Add(news_holder.ID)
        Next

        'Get a count for the number of retailer display items referencing the selected range,
        'as well as the list of ids for later copy and delete
        Dim retailer_display_collection_holder As New retailer_display_collection
        retailer_display_collection_holder.get_retailer_displays_by_range_id_csv(item_id)
        lbl_preview_retailer_display_count.Text = retailer_display_collection_holder.Count
        For Each retailer_display_holder As retailer_display In retailer_display_collection_holder
            list_retailer_display_ids.Add(retailer_display_holder.ID)
        Next

        'Show the preview discontinue overview
        Dim panel_script As System.Text.StringBuilder = New System.Text.StringBuilder
        ' The key "show_overview" differs from the error popup's "show_error", so both scripts can
        ' be registered in one response without the second being ignored.
        panel_script.AppendLine(" document.getElementById(""discontinue_overview_div"").style.visibility = 'visible';")
        ScriptManager.RegisterStartupScript(pnl_range_edit, pnl_range_edit.GetType(), "show_overview", panel_script.ToString, True)


    End Sub


    ''' <summary>
    ''' Second step of discontinuing, reached from the overview shown by the preview. Using the ID
    ''' lists kept in view state plus fresh queries by item_id, it marks season items, projects and
    ''' news redundant and deletes retailer displays, range links, range images and range features.
    ''' Product links, products, images and the range itself are copied into redundant tables with
    ''' status 2 before being deleted. Collections, ranges, finishes and finish types met on the
    ''' removed links are copied with live = 1, and their live rows are kept.
    ''' </summary>
    Private Sub btn_confirm_discontinue_Click(sender As Object, e As EventArgs) Handles btn_confirm_discontinue.Click

        ' One timestamp, to the second, is put on every redundant record this click writes, which
        ' ties them together as one discontinuation. Only the images' discontinued_date reads the
        ' clock again.
        Dim redundant_timestamp_holder As Date = Now()
        Dim redundant_timestamp As String = redundant_timestamp_holder.ToString("yyyy-MM-dd HH:mm:ss")

        ' Sorts each stored list in place, so items are processed in ascending ID order.
        list_kos_ids.Sort()
        list_your_kitchen_ids.Sort()
        list_news_ids.Sort()
        list_retailer_display_ids.Sort()
        list_product_ids.Sort()
        list_image_ids.Sort()

        Dim class_tools_holder As New class_tools


        Dim range_fader_image_list_csv As String = String.Empty
        Dim finish_type_list_csv As String = String.Empty
        Dim collection_list_csv As String = String.Empty
        Dim range_list_csv As String = String.Empty

        ' Season items, projects and news are flagged with redundant_record = 1 and saved, not
        ' deleted. The preview's project scan skips any project flagged this way.
        For Each kos_id In list_kos_ids
            Dim kos_object As New project_of_the_season(kos_id, False)
            kos_object.redundant_record = 1
            kos_object.Save()
        Next

        For Each your_kitchen_id In list_your_kitchen_ids
            Dim your_kitchen_object As New your_project(your_kitchen_id, False)
            your_kitchen_object.redundant_record = 1
            your_kitchen_object.Save()
        Next

        For Each news_id In list_news_ids
            Dim news_object As New news(news_id, False)
            news_object.redundant_record = 1
            news_object.Save()
        Next

        For Each retailer_display_id In list_retailer_display_ids
            Dim retailer_display_object As New retailer_display(retailer_display_id, False)
            retailer_display_object.delete()
        Next


        ' Range links, range product images and range fader images are fetched fresh by range ID
        ' here, not taken from the preview, and are deleted without copies.
        Dim associated_range_collection_holder As New associated_range_collection
        associated_range_collection_holder.get_associated_ranges_by_range_id(item_id)
        For Each associated_range_holder As associated_range In associated_range_collection_holder
            associated_range_holder.delete()
        Next

        Dim range_product_image_collection_holder As New range_product_image_collection
        range_product_image_collection_holder.get_range_product_images_by_range_id(item_id)
        For Each range_product_image_holder As range_product_image In range_product_image_collection_holder
            range_product_image_holder.delete()
        Next

        Dim range_fader_image_collection_holder As New range_fader_image_collection
        range_fader_image_collection_holder.get_range_fader_images_by_range_id(item_id)
        For Each range_fader_image_holder As range_fader_image In range_fader_image_collection_holder
            range_fader_image_holder.delete()
        Next

        'If the range to be discontinued has products, then...
        If list_product_ids.Count > 0 Then

            Dim product_image_collection_holder As New product_image_collection
            ' String.Join over the integer list gives text such as "12,15,20". That text selects
            ' every product link row touching the discontinued products.
            product_image_collection_holder.get_all_image_links_affected_by_discontinued_product_csv(String.Join(",", list_product_ids))


            ' For each link, the collection, range, finish and finish type IDs are added to four
            ' CSV lists, each ID once; finish IDs go into range_fader_image_list_csv. Links with
            ' collections 4, 4 and 6 give "4,6". The link itself is copied into
            ' redundant_product_image and then deleted.
            For Each product_image_holder As product_image In product_image_collection_holder

                If class_tools_holder.found_in_csv(collection_list_csv, product_image_holder.collection_id.ToString) = False Then

                    If collection_list_csv.Trim.Length <> 0 Then
                        collection_list_csv = collection_list_csv & ","
                    End If
                    collection_list_csv = collection_list_csv & CType(product_image_holder.collection_id, String)

                End If

                If class_tools_holder.found_in_csv(range_list_csv, product_image_holder.range_id.ToString) = False Then

                    If range_list_csv.Trim.Length <> 0 Then
                        range_list_csv = range_list_csv & ","
                    End If
                    range_list_csv = range_list_csv & CType(product_image_holder.range_id, String)

                End If


                If class_tools_holder.found_in_csv(range_fader_image_list_csv, product_image_holder.finish_id.ToString) = False Then

                    If range_fader_image_list_csv.Trim.Length <> 0 Then
                        range_fader_image_list_csv = range_fader_image_list_csv & ","
                    End If
                    range_fader_image_list_csv = range_fader_image_list_csv & CType(product_image_holder.finish_id, String)

                End If

                If class_tools_holder.found_in_csv(finish_type_list_csv, product_image_holder.finish_type_id.ToString) = False Then

                    If finish_type_list_csv.Trim.Length <> 0 Then
                        finish_type_list_csv = finish_type_list_csv & ","
                    End If
                    finish_type_list_csv = finish_type_list_csv & CType(product_image_holder.finish_type_id, String)

                End If

                Dim redundant_product_image_holder As New redundant_product_image

                'Set its linked redundant timestamp in the same way it is generated for the new products and new images
                redundant_product_image_holder.redundant_timestamp = redundant_timestamp
                redundant_product_image_holder.redundant_status = 2

                ' The copy keeps the live link's own ID and all of its foreign keys.
                redundant_product_image_holder.ID = product_image_holder.ID
                redundant_product_image_holder.product_id = product_image_holder.product_id
                redundant_product_image_holder.image_id = product_image_holder.image_id
                redundant_product_image_holder.collection_id = product_image_holder.collection_id
                redundant_product_image_holder.range_id = product_image_holder.range_id
                redundant_product_image_holder.finish_type_id = product_image_holder.finish_type_id
                redundant_product_image_holder.finish_id = product_image_holder.finish_id

                redundant_product_image_holder.Save()

                ' Deleted only after the copy is saved, so if Save throws, the live link is still
                ' in place.
                product_image_holder.Delete()


            Next


            ' Each collection met on a removed link gets a copy with live = 1 only when no
            ' redundant copy with that ID exists yet (redundant_coll.ID is 0) and the collection
            ' still loads. The live collection is not deleted. Its product family join row is
            ' copied under the same two conditions.
            If collection_list_csv.Trim.Length <> 0 Then
                Dim collection_id_array = collection_list_csv.Split(",")
                For Each collection_id_holder In collection_id_array
                    Dim redundant_coll_holder = New redundant_coll(CInt(collection_id_holder), False)
                    If redundant_coll_holder.ID = 0 Then
                        Dim coll_holder = New coll(CInt(collection_id_holder), False)
                        If coll_holder.ID <> 0 Then
                            redundant_coll_holder.redundant_timestamp = redundant_timestamp
                            redundant_coll_holder.redundant_status = 2
                            redundant_coll_holder.ID = coll_holder.ID
                            redundant_coll_holder.active = coll_holder.active
                            redundant_coll_holder.public_item = coll_holder.public_item
                            redundant_coll_holder.live = 1
                            redundant_coll_holder.collection_name = coll_holder.collection_name
                            redundant_coll_holder.collection_full_name = coll_holder.collection_full_name
                            redundant_coll_holder.description = coll_holder.description
                            redundant_coll_holder.image_filename = coll_holder.image_filename
                            redundant_coll_holder.display_order = coll_holder.display_order
                            redundant_coll_holder.display_on_sydavia_site = coll_holder.display_on_sydavia_site
                            redundant_coll_holder.display_on_oblavik_site = coll_holder.display_on_oblavik_site
                            redundant_coll_holder.display_in_caption = coll_holder.display_in_caption
                            redundant_coll_holder.lock_timestamp = String.Empty
                            redundant_coll_holder.lock_user_id = 0
                            redundant_coll_holder.Save()

                            'Append Product family join record
                            Dim product_family_coll_holder As New product_family_coll()
                            product_family_coll_holder.get_product_family_coll_by_collection_id(coll_holder.ID)
                            If product_family_coll_holder.ID <> 0 Then
                                Dim redundant_product_family_coll_holder As New redundant_product_family_coll()
                                redundant_product_family_coll_holder.get_redundant_product_family_coll_by_collection_id(coll_holder.ID)
                                If redundant_product_family_coll_holder.ID = 0 Then

                                    redundant_product_family_coll_holder.redundant_timestamp = redundant_timestamp
                                    redundant_product_family_coll_holder.redundant_status = 2
                                    redundant_product_family_coll_holder.ID = product_family_coll_holder.ID
                                    redundant_product_family_coll_holder.active = product_family_coll_holder.active
                                    redundant_product_family_coll_holder.live = 1

                                    redundant_product_family_coll_holder.collection_id = product_family_coll_holder.collection_id
                                    redundant_product_family_coll_holder.product_family_id = product_family_coll_holder.product_family_id

                                    redundant_product_family_coll_holder.lock_timestamp = String.Empty
                                    redundant_product_family_coll_holder.lock_user_id = 0

                                    redundant_product_family_coll_holder.Save()

                                End If
                            End If

                        End If
                    End If
                Next
            End If

            ' Same pattern for ranges: a copy with live = 1 is written only when none exists and
            ' the range still loads, and the live range is left in place here.
            If range_list_csv.Trim.Length <> 0 Then
                Dim range_id_array = range_list_csv.Split(",")
                For Each range_id_holder In range_id_array
                    Dim redundant_range_holder = New redundant_range(CInt(range_id_holder), False)
                    If redundant_range_holder.ID = 0 Then
                        Dim range_holder = New range(CInt(range_id_holder), False)
                        If range_holder.ID <> 0 Then
                            redundant_range_holder.redundant_timestamp = redundant_timestamp
                            redundant_range_holder.redundant_status = 2
                            redundant_range_holder.ID = range_holder.ID
                            redundant_range_holder.active = range_holder.active
                            redundant_range_holder.public_item = range_holder.public_item
                            redundant_range_holder.live = 1
                            redundant_range_holder.range_name = range_holder.range_name
                            redundant_range_holder.range_code = range_holder.range_code
                            redundant_range_holder.collection_id = range_holder.collection_id
                            redundant_range_holder.range_description = range_holder.range_description
                            redundant_range_holder.SEO_phrase = range_holder.SEO_phrase
                            redundant_range_holder.page_title = range_holder.page_title
                            redundant_range_holder.page_description = range_holder.page_description
                            redundant_range_holder.bespoke_painted = range_holder.bespoke_painted
                            redundant_range_holder.tailored_fit = range_holder.tailored_fit
                            redundant_range_holder.simply_sydavia = range_holder.simply_sydavia
                            redundant_range_holder.lock_timestamp = String.Empty
                            redundant_range_holder.lock_user_id = 0
                            redundant_range_holder.Save()
                        End If
                    End If
                Next
            End If

            ' Same pattern for the finish IDs gathered in range_fader_image_list_csv. Each colour
            ' value is copied across, and an absent value is written as Nothing.
            If range_fader_image_list_csv.Trim.Length <> 0 Then
                Dim finish_id_array = range_fader_image_list_csv.Split(",")
                For Each finish_id_holder In finish_id_array
                    Dim redundant_finish_holder = New redundant_finish(CInt(finish_id_holder), False)
                    If redundant_finish_holder.ID = 0 Then
                        Dim finish_holder = New finish(CInt(finish_id_holder), False)
                        If finish_holder.ID <> 0 Then
                            With redundant_finish_holder
                                .redundant_timestamp = redundant_timestamp
                                .redundant_status = 2
                                .ID = finish_holder.ID
                                .active = finish_holder.active
                                .public_item = finish_holder.public_item
                                .live = 1
                                .finish_name = finish_holder.finish_name
                                .finish_code = finish_holder.finish_code
                                .finish_type_id = finish_holder.finish_type_id
                                .SEO_phrase = finish_holder.SEO_phrase
                                .image_filename = finish_holder.image_filename
                                If IsNothing(finish_holder.r_value) = False Then
                                    .r_value = finish_holder.r_value
                                Else
                                    .r_value = Nothing
                                End If
                                If IsNothing(finish_holder.g_value) = False Then
                                    .g_value = finish_holder.g_value
                                Else
                                    .g_value = Nothing
                                End If
                                If IsNothing(finish_holder.b_value) = False Then
                                    .b_value = finish_holder.b_value
                                Else
                                    .b_value = Nothing
                                End If
                                If IsNothing(finish_holder.c_value) = False Then
                                    .c_value = finish_holder.c_value
                                Else
                                    .c_value = Nothing
                                End If
                                If IsNothing(finish_holder.m_value) = False Then
                                    .m_value = finish_holder.m_value
                                Else
                                    .m_value = Nothing
                                End If
                                If IsNothing(finish_holder.y_value) = False Then
                                    .y_value = finish_holder.y_value
                                Else
                                    .y_value = Nothing
                                End If
                                If IsNothing(finish_holder.k_value) = False Then
                                    .k_value = finish_holder.k_value
                                Else
                                    .k_value = Nothing
                                End If
                                .display_on_tab = finish_holder.display_on_tab
                                .lock_timestamp = String.Empty
                                .lock_user_id = 0
                                .Save()
                            End With
                        End If
                    End If
                Next
            End If

            ' Same pattern for finish types: a copy with live = 1 is written only when none exists
            ' and the type still loads.
            If finish_type_list_csv.Trim.Length <> 0 Then
                Dim finish_type_id_array = finish_type_list_csv.Split(",")
                For Each finish_type_id_holder In finish_type_id_array
                    Dim redundant_finish_type_holder = New redundant_finish_type(CInt(finish_type_id_holder), False)
                    If redundant_finish_type_holder.ID = 0 Then
                        Dim finish_type_holder = New finish_type(CInt(finish_type_id_holder), False)
                        If finish_type_holder.ID <> 0 Then
                            redundant_finish_type_holder.redundant_timestamp = redundant_timestamp
                            redundant_finish_type_holder.redundant_status = 2
                            redundant_finish_type_holder.ID = finish_type_holder.ID
                            redundant_finish_type_holder.active = finish_type_holder.active
                            redundant_finish_type_holder.public_item = finish_type_holder.public_item
                            redundant_finish_type_holder.live = 1
                            redundant_finish_type_holder.name = finish_type_holder.name
                            redundant_finish_type_holder.description = finish_type_holder.description
                            redundant_finish_type_holder.SEO_phrase = finish_type_holder.SEO_phrase
                            redundant_finish_type_holder.include_in_name = finish_type_holder.include_in_name
                            redundant_finish_type_holder.display_on_site = finish_type_holder.display_on_site
                            redundant_finish_type_holder.lock_timestamp = String.Empty
                            redundant_finish_type_holder.lock_user_id = 0
                            redundant_finish_type_holder.Save()
                        End If
                    End If
                Next
            End If


        End If


        ' Every product of the range is copied into redundant_product with live = 0, status 2 and
        ' the shared timestamp, then deleted once its copy is saved. The product links were
        ' fetched above by these IDs before any product is removed here.
        For Each opr_item_id In list_product_ids
            Dim product_holder As New product(opr_item_id, False)
            Dim redundant_product_image_holder As New redundant_product
            redundant_product_image_holder.redundant_timestamp = redundant_timestamp
            redundant_product_image_holder.redundant_status = 2
            redundant_product_image_holder.live = 0
            redundant_product_image_holder.ID = product_holder.ID
            redundant_product_image_holder.active = product_holder.active
            redundant_product_image_holder.public_item = product_holder.public_item
            redundant_product_image_holder.range_id = product_holder.range_id
            redundant_product_image_holder.finish_id = product_holder.finish_id
            redundant_product_image_holder.stock = product_holder.stock
            redundant_product_image_holder.seasonal_finish = product_holder.seasonal_finish
            redundant_product_image_holder.new_finish = product_holder.new_finish
            redundant_product_image_holder.sample_door = product_holder.sample_door
            redundant_product_image_holder.sample_door_image_filename = product_holder.sample_door_image_filename
            redundant_product_image_holder.lock_timestamp = String.Empty
            redundant_product_image_holder.lock_user_id = 0
            redundant_product_image_holder.Save()
            product_holder.delete()
        Next

        ' Each image found by the preview is copied into redundant_library_image and then deleted.
        ' The copy gets redundant_image_file_processed 0, successor_image_id 0, and a
        ' discontinued_date taken from the current time rather than redundant_timestamp.
        For Each opr_item_id In list_image_ids
            Dim library_image_holder As New library_image(opr_item_id)
            Dim redundant_library_image_holder As New redundant_library_image
            With redundant_library_image_holder
                .redundant_timestamp = redundant_timestamp
                .redundant_status = 2
                .redundant_image_file_processed = 0
                .successor_image_id = 0
                .ID = library_image_holder.ID
                .original_filename = library_image_holder.original_filename
                .resolution = library_image_holder.resolution
                .photographer = library_image_holder.photographer
                .retouched = library_image_holder.retouched
                .description = library_image_holder.description
                .sydavia_premium = library_image_holder.sydavia_premium
                .real_kitchen = library_image_holder.real_kitchen
                .seasonal_content = library_image_holder.seasonal_content
                .publish = library_image_holder.publish
                .original_file_date = library_image_holder.original_file_date
                .shoot_date = library_image_holder.shoot_date
                .discontinued_date = Now().ToString("yyyy-MM-dd HH:mm:ss")
                .availability_date = library_image_holder.availability_date
                .Save()
            End With
            library_image_holder.Delete()
        Next

        ' Range features are deleted with no redundant copy.
        Dim range_feature_collection_holder As New range_feature_collection
        range_feature_collection_holder.get_range_features_by_range_id(item_id)
        For Each range_feature_holder As range_feature In range_feature_collection_holder
            range_feature_holder.delete()
        Next

        ' The range is reloaded and copied with live = 0 only after every dependent row above has
        ' been handled. Its name is read from this in-memory object after delete() to build the
        ' completion message.
        Dim range_holder_temp As range = New range(item_id, False)
        Dim redundant_range_holder_temp As New redundant_range
        With redundant_range_holder_temp
            .redundant_timestamp = redundant_timestamp
            .redundant_status = 2
            .ID = range_holder_temp.ID
            .active = range_holder_temp.active
            .public_item = range_holder_temp.public_item
            .live = 0
            .range_name = range_holder_temp.range_name
            .range_code = range_holder_temp.range_code
            .collection_id = range_holder_temp.collection_id
            .range_description = range_holder_temp.range_description
            .SEO_phrase = range_holder_temp.SEO_phrase
            .page_title = range_holder_temp.page_title
            .page_description = range_holder_temp.page_description
            .bespoke_painted = range_holder_temp.bespoke_painted
            .tailored_fit = range_holder_temp.tailored_fit
            .simply_sydavia = range_holder_temp.simply_sydavia
            .lock_timestamp = String.Empty
            .lock_user_id = 0
            .Save()
        End With
        range_holder_temp.delete()

        Dim events_controller_holder As New events_controller
        Dim edit_button_item_name = String.Format("{0} has been discontinued.", range_holder_temp.range_name)
        events_controller_holder.edit_discontinue_complete(edit_button_item_name, e)

    End Sub

    ''' <summary>
    ''' Runs at the end of every request, not only on save. It saves the form silently only when the
    ''' postback came from "bl_tabs", from a control whose ID is one character long, or from an ID
    ''' of exactly two underscore-separated parts ending in a number, and only in the form that the
    ''' click removes, before the page is written. The form the page shows, other postbacks, and
    ''' requests where no control is identified ("auto", four characters with no underscore), leave
    ''' the record untouched.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload

        ' The Finally block removes the handler even when a save below throws, so this instance
        ' never stays subscribed to the shared event after its request.
        Try
        Dim range_holder_temp As range = New range(item_id, False)

        Dim commit_bulk_settings As Boolean = False

        Dim post_back_control_id As String = getPostBackControlID()

        If post_back_control_id.Length = 1 Then
            commit_bulk_settings = True
        End If

        If commit_bulk_settings = False Then

            ' Example: "gv_3" splits into "gv" and "3", and 3 is numeric, so the save releases the
            ' lock. "btn_edit_range_save" splits into four parts and does not qualify.
            Dim control_name_array() As String = post_back_control_id.Split("_")

            If control_name_array.Count = 2 Then
                If IsNumeric(control_name_array(1)) = True Then
                    commit_bulk_settings = True
                End If
            End If
        End If

        ' "bl_tabs" starts a save but leaves commit_bulk_settings false, so the lock is kept and
        ' save state 1 is sent. The other triggers release the lock and send save state 2.
        If (post_back_control_id = "bl_tabs" Or commit_bulk_settings = True) And Context.Items("edit_form_shown") Is Nothing Then

            Dim activate_article_clicked As Boolean = False
            Dim sync_guid As String = Guid.NewGuid.ToString

            ' Same second-level lock comparison as the Save click. In add mode the check is
            ' skipped and the write is allowed.
            If save_mode = 2 Then
                'Determine whether the locked by and locked timestamps are still matched
                If IsDate(range_holder_temp.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                    If DateDiff(DateInterval.Second, CType(range_holder_temp.lock_timestamp, Date), CType(hf_native_lock_timestamp.Value, Date)) = 0 And range_holder_temp.lock_user_id = Session(Application("user_session_id")) Then
                        'Then presently, the timestamp has not been interrupted since logging on to this page

                        'Renew the lock of the object
                        activate_article_clicked = True

                        Dim new_locked_timestamp = Now
                        hf_native_lock_timestamp.Value = new_locked_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                        range_holder_temp.lock_timestamp = new_locked_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                        range_holder_temp.Save()


                    End If
                End If
            Else
                activate_article_clicked = True
            End If

            'Perform validation
            form_error = False
            Dim range_holder As range = New range(item_id, True)

            'Check that no required fields are empty
            If tb_edit_range_name.Text.Trim.Length = 0 Or tb_edit_range_code.Text.Trim.Length = 0 Or lst_collections.SelectedValue = "0" Then
                form_error = True
            End If

            If form_error = False Then

                If activate_article_clicked = True Then
                    With range_holder

                        .active = Convert.ToInt32(cb_edit_range_active.Checked)
                        .public_item = Convert.ToInt32(cb_edit_range_public_item.Checked)
                        .range_name = tb_edit_range_name.Text.Trim
                        .range_code = tb_edit_range_code.Text.Trim
                        .range_description = tb_edit_range_description.Text.Trim
                        .SEO_phrase = tb_edit_range_SEO_phrase.Text.Trim
                        .page_title = tb_edit_range_page_title.Text.Trim
                        .page_description = tb_edit_range_page_description.Text.Trim
                        .collection_id = CInt(lst_collections.SelectedValue.ToString)
                        .bespoke_painted = Convert.ToInt32(cb_edit_range_bespoke_painted.Checked)
                        .simply_sydavia = Convert.ToInt32(cb_edit_range_simply_sydavia.Checked)
                        .tailored_fit = Convert.ToInt32(cb_edit_range_tailored_fit.Checked)

                        ' Keeping the lock copies the timestamp renewed above, because
                        ' range_holder_temp was updated in place, so the record keeps this user's
                        ' fresh lock.
                        If commit_bulk_settings = True Then
                            .lock_timestamp = ""
                            .lock_user_id = 0
                        Else
                            .lock_timestamp = CType(range_holder_temp.lock_timestamp, Date).ToString("yyyy-MM-dd HH:mm:ss")
                            .lock_user_id = range_holder_temp.lock_user_id
                        End If

                    End With

                    range_holder.refresh_audit_dataset()

                    ' State 2 matches the response handler's release branch and state 1 its keep
                    ' branch. Neither is 0, so the response raises no add, edit or no-changes
                    ' click.
                    Dim save_state As Integer
                    If commit_bulk_settings = True Then
                        save_state = 2
                    Else
                        save_state = 1
                    End If

                    Dim events_controller_holder As New events_controller
                    events_controller_holder.action_save_controller(save_state, range_holder.audit_dataset, e)

                    ' clear_audit and lock_timestamp_update run after the save request.
                    ' lock_timestamp_update receives an empty string when the lock was released.
                    events_controller_holder.clear_audit(Nothing, e)
                    events_controller_holder.lock_timestamp_update(range_holder.lock_timestamp, e)
                End If

            ElseIf activate_article_clicked Then

                ' With an invalid form only the lock fields are written, when this user holds the
                ' lock. The edited values are discarded while the lock is released or kept as above.
                With range_holder
                    If commit_bulk_settings = True Then
                        .lock_timestamp = ""
                        .lock_user_id = 0
                    Else
                        .lock_timestamp = If(IsDate(range_holder_temp.lock_timestamp), CType(range_holder_temp.lock_timestamp, Date).ToString("yyyy-MM-dd HH:mm:ss"), range_holder_temp.lock_timestamp)
                        .lock_user_id = range_holder_temp.lock_user_id
                    End If
                    .Save()
                End With

            End If

        End If

        Finally
        RemoveHandler events_controller.save_controller_response_event, AddressOf Me.external_save_controller_response_event
        End Try

    End Sub

    ''' <summary>
    ''' Handles save_controller_response_event. sender carries whether anything needs saving, and
    ''' save_silent_mode decides the lock and UI behaviour: 0 and 2 release the lock, any other
    ''' value keeps it, and only 0 raises the add, edit or no-changes click. The range is reloaded
    ''' here, so a kept lock is whatever the database holds at this moment.
    ''' </summary>
    Private Sub external_save_controller_response_event(ByVal save_silent_mode As Integer, ByVal sender As Object, ByVal e As System.EventArgs)

        ' Only the control belonging to the request that raised the event responds.
        If System.Web.HttpContext.Current IsNot Me.Context Then
            Exit Sub
        End If

        ' The event passes the save decision in the sender argument, not a control, and CBool
        ' converts it.
        Dim save_requested As Boolean = CBool(sender)

        Dim events_controller_holder As New events_controller
        Dim item_id_holder As String = item_id.ToString

        Dim range_holder As New range(item_id, True)

        If save_requested = True Then

            'Check if the image page collection list has changed
            'If so, retrieve all images of the same collection id as the original
            'So that the images can be changed to the currently selected 
            Dim change_image_collection As Boolean = False
            Dim original_collection_id As Integer = range_holder.collection_id
            Dim new_collection_id As Integer = CInt(lst_collections.SelectedValue.ToString)
            ' Example: a stored collection of 4 with 7 selected moves this range's product images
            ' from collection 4 to 7 after the save. A stored 0 never triggers the move.
            If range_holder.collection_id <> 0 And Not (range_holder.collection_id = CInt(lst_collections.SelectedValue.ToString)) Then
                change_image_collection = True
            End If

            With range_holder

                .active = Convert.ToInt32(cb_edit_range_active.Checked)
                .public_item = Convert.ToInt32(cb_edit_range_public_item.Checked)
                .range_name = tb_edit_range_name.Text.Trim
                .range_code = tb_edit_range_code.Text.Trim
                .range_description = tb_edit_range_description.Text.Trim
                .SEO_phrase = tb_edit_range_SEO_phrase.Text.Trim
                .page_title = tb_edit_range_page_title.Text.Trim
                .page_description = tb_edit_range_page_description.Text.Trim
                .collection_id = CInt(lst_collections.SelectedValue.ToString)

                .bespoke_painted = Convert.ToInt32(cb_edit_range_bespoke_painted.Checked)
                .simply_sydavia = Convert.ToInt32(cb_edit_range_simply_sydavia.Checked)
                .tailored_fit = Convert.ToInt32(cb_edit_range_tailored_fit.Checked)

                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else
                    ' Keeping the lock rewrites the stored timestamp as yyyy-MM-dd HH:mm:ss; the
                    ' stored value must parse as a date or CType throws.
                    .lock_timestamp = CType(range_holder.lock_timestamp, Date).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = range_holder.lock_user_id
                End If

            End With

            range_holder.Save()

            If change_image_collection = True Then
                Dim image_collection_holder As New product_image_collection
                image_collection_holder.update_product_image_collection_id_by_collection_id_range_id(original_collection_id, new_collection_id, range_holder.ID)
            End If

            ' Mode 0 picks the click from save_mode; save_mode values other than 1 and 2 raise
            ' nothing.
            If save_silent_mode = 0 Then
                If save_mode = 1 Then
                    events_controller_holder.add_save_click(item_id_holder, e)
                ElseIf save_mode = 2 Then
                    events_controller_holder.edit_save_click(item_id_holder, e)
                End If
            End If

        Else

            ' Nothing to save: only the lock fields are set on the freshly loaded record before it
            ' is saved.
            With range_holder
                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else
                    .lock_timestamp = CType(range_holder.lock_timestamp, Date).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = range_holder.lock_user_id
                End If

            End With
            range_holder.Save()

            If save_silent_mode = 0 Then
                events_controller_holder.no_changes_saved_click(item_id_holder, e)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Finds the control that caused the postback and returns its short ID, which is what
    ''' Page_Unload compares. __EVENTTARGET is filled by the client-side __doPostBack used by link
    ''' buttons and auto-postback controls. Buttons instead post their own name, and image buttons
    ''' post name.x and name.y, so the form keys are scanned and the first that resolves to a Button
    ''' or ImageButton is taken.
    ''' </summary>
    Private Function getPostBackControlID() As String

        Try

            Dim holding_control As System.Web.UI.Control = Nothing

            Dim controlToFind As String = Me.Page.Request.Params("__EVENTTARGET")

            If controlToFind IsNot Nothing AndAlso controlToFind <> String.Empty Then
                ' Page.FindControl resolves the posted unique name, including its $-separated
                ' container path, to the control.
                holding_control = Me.Page.FindControl(controlToFind)

            Else
                Dim controlName As String = String.Empty

                Dim control As System.Web.UI.Control = Nothing

                For Each ctrlName As String In Page.Request.Form
                    If ctrlName.EndsWith(".x") OrElse ctrlName.EndsWith(".y") Then
                        ' Example: "btnGo.x" becomes "btnGo" before the lookup.
                        controlName = ctrlName.Substring(0, ctrlName.Length - 2)
                        control = Page.FindControl(controlName)
                    Else
                        control = Page.FindControl(ctrlName)
                    End If
                    If TypeOf control Is System.Web.UI.WebControls.Button OrElse TypeOf control Is System.Web.UI.WebControls.ImageButton Then
                        holding_control = control
                        Exit For

                    End If

                Next

            End If

            ' When no control was found, holding_control is still Nothing, so reading .ID throws
            ' and the Catch below supplies the result.
            Return holding_control.ID


        Catch ex As Exception
            Return "auto"
        End Try

    End Function

End Class
