Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Editor for one collection record. The host sets item_id, save_mode and locked_timestamp before
''' Init runs, because Page_Init already reads them to fill the lists and load the record.
''' </summary>
Public Class admin_collection_form
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Set during a save or autosave. True when page validation, the empty name check or the
    ''' duplicate name check failed.
    ''' </summary>
    Private _form_error As Boolean
    Public Property form_error As Boolean
        Get
            Return _form_error
        End Get
        Set(value As Boolean)
            _form_error = value
        End Set
    End Property
    Public _item_id As Integer
    Public Property item_id As Integer
        Get
            Return _item_id
        End Get
        Set(value As Integer)
            _item_id = value
        End Set
    End Property
    ''' <summary>
    ''' Copied into the hidden field only while that field holds no date. Later postbacks therefore
    ''' compare against the first value, not a newer one.
    ''' </summary>
    Public _locked_timestamp As String
    Public Property locked_timestamp As String
        Get
            Return _locked_timestamp
        End Get
        Set(value As String)
            _locked_timestamp = value
        End Set
    End Property
    ''' <summary>
    ''' 1 is add and 2 is edit. Only 2 runs the lock comparison, prepares the audit controller and
    ''' can offer discontinuation.
    ''' </summary>
    Public _save_mode As Integer
    Public Property save_mode As Integer
        Get
            Return _save_mode
        End Get
        Set(value As Integer)
            _save_mode = value
        End Set
    End Property
    ''' <summary>
    ''' Subscribes to the controller's shared save-response event. Page_Unload removes the same
    ''' handler, and the two must stay paired or the event keeps a reference to this instance after
    ''' the request ends.
    ''' </summary>
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        ' Subscribe to an event controller for when a save request is completed
        '
        AddHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event
        '
        ' Clear out any selected items
        '
        lst_collection_images.ClearSelection()
        lst_product_family.ClearSelection()
        cb_edit_collection_active.Checked = False
        cb_edit_collection_public_item.Checked = False
        cb_edit_collection_display_on_sydavia_site.Checked = False
        cb_edit_collection_display_on_oblavik_site.Checked = False
        cb_edit_collection_display_in_caption.Checked = False
        tb_edit_collection_name.Text = String.Empty
        tb_edit_collection_full_name.Text = String.Empty
        tb_edit_collection_description.Text = String.Empty
        tb_edit_collection_display_order.Text = String.Empty
        '
        ' Insert the more common code here to avoid redundancy
        '
        ' Get a list of the available product families as a drop down list
        '
        Dim product_family_collection As New product_family_collection
        ' The placeholder is inserted at index 0 after this loop, so it stays first whatever order
        ' the families come in.
        product_family_collection.get_active_product_families()
        For Each product_family As product_family In product_family_collection
            Dim itemx As New System.Web.UI.WebControls.ListItem
            itemx.Value = product_family.ID
            itemx.Text = product_family.name
            lst_product_family.Items.Add(itemx)
        Next
        '
        ' Add the first item to the drop down list
        '
        Dim first_itemx As New System.Web.UI.WebControls.ListItem
        ' Value "0" marks nothing chosen. The response handler ignores a selected family or image
        ' of 0 when deciding what changed.
        first_itemx.Value = "0"
        first_itemx.Text = "Please choose …"
        lst_product_family.Items.Insert(0, first_itemx)
        '
        ' Now get the available images for this collection as a drop down list
        '
        ' Get a string list of the ranges attached to this collection
        '
        Dim str_ranges As String = ""
        ' Builds a comma list of range IDs: ranges 4, 7 and 9 give "4,7,9". With no ranges the
        ' string stays empty.
        Dim range_collection As New range_collection
        range_collection.get_active_current_ranges_by_collection_id(item_id, 0, 0)
        For Each range As range In range_collection
            ' The comma is added only once the string holds an ID, so there is never a leading
            ' comma.
            If str_ranges.Trim.Length <> 0 Then str_ranges = String.Concat([str_ranges], ",")
            str_ranges = String.Concat(str_ranges, range.ID)
        Next
        '
        ' Based on this string list get a list of the library images
        '
        Dim library_image_collection As New library_image_collection
        library_image_collection.get_library_images_by_range_csv(str_ranges)
        For Each library_image As library_image In library_image_collection
            Dim itemx As New System.Web.UI.WebControls.ListItem
            itemx.Value = library_image.ID
            ' Shows the ID as a file name, so ID 12 appears as "12.jpg". The value keeps the bare
            ' ID that is compared with image_filename.
            itemx.Text = String.Concat(library_image.ID, ".jpg")
            lst_collection_images.Items.Add(itemx)
        Next
        '
        ' Add the first item to the drop down list
        '
        Dim first_item As New System.Web.UI.WebControls.ListItem
        first_item.Value = "0"
        first_item.Text = "Please choose …"
        lst_collection_images.Items.Insert(0, first_item)
        '
        ' Load the form data
        '
        If IsNumeric(item_id) Then
            '
            ' Load the object
            '
            Dim collx As New coll(item_id, True)
            ' A collection that is not found (ID 0) hides the parent panel instead of showing an
            ' empty form.
            If collx.ID <> 0 Then
                ' Checked receives the numeric flag by implicit conversion, so any non-zero value
                ' ticks the box.
                cb_edit_collection_active.Checked = Convert.ToInt16(collx.active)
                cb_edit_collection_public_item.Checked = Convert.ToInt16(collx.public_item)
                cb_edit_collection_display_on_sydavia_site.Checked = Convert.ToBoolean(collx.display_on_sydavia_site)
                cb_edit_collection_display_on_oblavik_site.Checked = Convert.ToBoolean(collx.display_on_oblavik_site)
                cb_edit_collection_display_in_caption.Checked = Convert.ToBoolean(collx.display_in_caption)
                tb_edit_collection_name.Text = collx.collection_name
                tb_edit_collection_full_name.Text = collx.collection_full_name
                tb_edit_collection_description.Text = collx.description
                tb_edit_collection_display_order.Text = collx.display_order
                '
                ' Get the allocated product family
                '
                Dim product_family_coll As New product_family_coll
                product_family_coll.get_product_family_coll_by_collection_id(item_id)
                '
                ' Select the product family list items
                '
                ' 29/10/2019 - only loop through the list where it contains more than just 'Please choose …'
                '
                If lst_product_family.Items.Count > 1 Then
                    For intx As Integer = 0 To lst_product_family.Items.Count - 1
                        If CInt(lst_product_family.Items(intx).Value) = product_family_coll.product_family_id Then
                            lst_product_family.Items(intx).Selected = True
                            Exit For
                        End If
                    Next
                Else
                    lst_product_family.Items(0).Selected = True
                End If
                '
                ' Select the image list items
                '
                ' 06/08/2019 - only loop through the list where it contains more than just 'Please choose …'
                '
                If lst_collection_images.Items.Count > 1 Then
                    ' image_filename holds a library image ID and is compared numerically with
                    ' each item value.
                    For intx As Integer = 0 To lst_collection_images.Items.Count - 1
                        If CInt(lst_collection_images.Items(intx).Value) = collx.image_filename Then
                            lst_collection_images.Items(intx).Selected = True
                            Exit For
                        End If
                    Next
                Else
                    lst_collection_images.Items(0).Selected = True
                End If
                '
                ' Set a timer to detect form changes for the saving functions
                ' 18/05/2018
                '
                ' As subsequent page and control loading calls this load again,
                ' we need to protect the original timestamp so it is checked not the latest
                '
                If (Not IsDate(hf_native_lock_timestamp.Value)) Then hf_native_lock_timestamp.Value = locked_timestamp

                ' Only edit mode hands the record's audit dataset to the controller; add mode
                ' never prepares it.
                If save_mode = 2 Then
                    '
                    ' Prepare the controller
                    '
                    Dim events_controller As New events_controller
                    events_controller.prepare_save_controller(collx.audit_dataset, e)
                End If

                ' Buttons are configured only when the record loaded.
                setup_buttons()
            Else
                CType(Me.Parent.FindControl(Me.Parent.ID), Panel).Visible = False
            End If
        End If
        '
    End Sub

    ''' <summary>
    ''' Mode 1 shows Cancel and labels the save button "Add". Mode 2 labels it "Close". Any other
    ''' value leaves the buttons as declared in the markup.
    ''' </summary>
    Sub setup_buttons()
        '
        ' Setup the buttons based on whether we are adding or editing a collection
        '
        Select Case save_mode
            Case 1
                btn_cancel_add.Visible = True
                btn_edit_collection_save.Text = "Add"
                btn_discontinue_collection.Visible = False
            Case 2
                btn_cancel_add.Visible = False
                btn_edit_collection_save.Text = "Close"
                '
                ' See whether this collection has any ranges attached to it
                '
                Dim range_collection As New range_collection
                ' Discontinuing is offered only when no range at all is attached. This query is
                ' not limited to active current ranges, unlike the one that fills the image list.
                range_collection.get_ranges_by_collection_id(item_id)
                If range_collection.Count <> 0 Then
                    btn_discontinue_collection.Visible = False
                Else
                    btn_discontinue_collection.Visible = True
                End If
        End Select
    End Sub

    Private Sub btn_cancel_add_Click(sender As Object, e As EventArgs) Handles btn_cancel_add.Click
        '
        ' Cancel add button clicked
        '
        Dim events_controller As New events_controller
        Dim str_item_id As String = item_id.ToString
        events_controller.add_cancel_click(str_item_id, e)
    End Sub

    ''' <summary>
    ''' Rebuilds the form from the stored record and discards unsaved edits. Page_Init has already
    ''' filled both lists on this request, so they are cleared first; otherwise every item would
    ''' appear twice. The hidden lock timestamp is only set if it is not already a date, so a revert
    ''' does not renew it.
    ''' </summary>
    Private Sub btn_edit_collection_revert_Click(sender As Object, e As EventArgs) Handles btn_edit_collection_revert.Click
        Dim collx As New coll(item_id, True)
        If collx.ID <> 0 Then
            lst_product_family.ClearSelection()
            lst_product_family.Items.Clear()
            lst_collection_images.ClearSelection()
            lst_collection_images.Items.Clear()
            cb_edit_collection_active.Checked = Convert.ToInt16(collx.active)
            cb_edit_collection_public_item.Checked = Convert.ToInt16(collx.public_item)
            cb_edit_collection_display_on_sydavia_site.Checked = Convert.ToInt16(collx.display_on_sydavia_site)
            cb_edit_collection_display_on_oblavik_site.Checked = Convert.ToInt16(collx.display_on_oblavik_site)
            cb_edit_collection_display_in_caption.Checked = Convert.ToBoolean(collx.display_in_caption)
            tb_edit_collection_name.Text = collx.collection_name
            tb_edit_collection_full_name.Text = collx.collection_full_name
            tb_edit_collection_description.Text = collx.description
            tb_edit_collection_display_order.Text = collx.display_order
            '
            ' Now repopulate the data
            '
            ' Get a list of the available product families as a drop down list
            '
            Dim product_family_collection As New product_family_collection
            product_family_collection.get_active_product_families()
            For Each product_family As product_family In product_family_collection
                Dim itemx As New System.Web.UI.WebControls.ListItem
                itemx.Value = product_family.ID
                itemx.Text = product_family.name
                lst_product_family.Items.Add(itemx)
            Next
            '
            ' Add the first item to the drop down list
            '
            Dim first_itemx As New System.Web.UI.WebControls.ListItem
            first_itemx.Value = "0"
            first_itemx.Text = "Please choose …"
            lst_product_family.Items.Insert(0, first_itemx)
            '
            ' Now get the available images for this collection as a drop down list
            '
            ' Get a string list of the ranges attached to this collection
            '
            Dim str_ranges As String = ""
            Dim range_collection As New range_collection
            range_collection.get_active_current_ranges_by_collection_id(item_id, 0, 0)
            For Each range As range In range_collection
                If str_ranges.Trim.Length <> 0 Then str_ranges = String.Concat([str_ranges], ",")
                str_ranges = String.Concat(str_ranges, range.ID)
            Next
            '
            ' Based on this string list get a list of the library images
            '
            Dim library_image_collection As New library_image_collection
            library_image_collection.get_library_images_by_range_csv(str_ranges)
            For Each library_image As library_image In library_image_collection
                Dim itemx As New System.Web.UI.WebControls.ListItem
                itemx.Value = library_image.ID
                itemx.Text = String.Concat(library_image.ID, ".jpg")
                lst_collection_images.Items.Add(itemx)
            Next
            '
            ' Add the first item to the drop down list
            '
            Dim first_item As New System.Web.UI.WebControls.ListItem
            first_item.Value = "0"
            first_item.Text = "Please choose …"
            lst_collection_images.Items.Insert(0, first_item)
            '
            ' Get the allocated product family
            '
            Dim product_family_coll As New product_family_coll
            product_family_coll.get_product_family_coll_by_collection_id(item_id)
            '
            ' Select the product family list items
            '
            ' 29/10/2019 - only loop through the list where is contains more than just 'Please choose …'
            '
            If lst_product_family.Items.Count > 1 Then
                For intx As Integer = 0 To lst_product_family.Items.Count - 1
                    If CInt(lst_product_family.Items(intx).Value) = product_family_coll.product_family_id Then
                        lst_product_family.Items(intx).Selected = True
                        Exit For
                    End If
                Next
            Else
                lst_product_family.Items(0).Selected = True
            End If
            '
            ' Select the image list items
            '
            ' 06/08/2019 - only loop through the list where it contains more than just 'Please choose …'
            '
            If lst_collection_images.Items.Count > 1 Then
                For intx As Integer = 0 To lst_collection_images.Items.Count - 1
                    If CInt(lst_collection_images.Items(intx).Value) = collx.image_filename Then
                        lst_collection_images.Items(intx).Selected = True
                        Exit For
                    End If
                Next
            Else
                lst_collection_images.Items(0).Selected = True
            End If
            '
            ' Set a timer to detect form changes for the saving functions
            ' 18/05/2018
            '
            If (Not IsDate(hf_native_lock_timestamp.Value)) Then hf_native_lock_timestamp.Value = locked_timestamp
            '
            ' If we are in edit mode reload the audit controller
            '  
            If save_mode = 2 Then
                '
                ' Prepare the controller
                '
                Dim events_controller As New events_controller
                events_controller.prepare_save_controller(collx.audit_dataset, e)
            End If
        Else
            '
            ' If the collection has not been found, something must have gone very wrong
            ' so hide the control as the only sensible thing to do.
            '
            ' Again this should not happen
            '
            CType(Me.Parent.FindControl(Me.Parent.ID), Panel).Visible = False
        End If
    End Sub

    ''' <summary>
    ''' In edit mode the write goes ahead only when two things hold. The stored lock must match, to
    ''' the second, the timestamp captured on first load. The lock must also belong to the session's
    ''' user. Add mode skips the check entirely.
    ''' </summary>
    Private Sub btn_edit_collection_save_Click(sender As Object, e As EventArgs) Handles btn_edit_collection_save.Click
        '
        ' Check to see if the lock has already been set
        ' If it is different from the global time stamp, then someone else has saved the record since we last loaded the form
        '
        Dim blx As Boolean = False
        Dim collx As New coll(item_id, False)
        If save_mode = 2 Then
            ' Both values must parse as dates. A blank lock on either side leaves blx False, and
            ' the save is refused.
            If IsDate(collx.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                '
                ' We have two timestamps that need to be comapred
                ' If they are the same, the lock has not been changed by anyone else and we may change the data
                ' Note that these must be converted to date format to compare otherwise they will fail
                '
                If DateDiff(DateInterval.Second, CDate(collx.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0 _
                 And collx.lock_user_id = Session.Item(Application.Item("user_session_id")) Then
                    blx = True
                    '
                    ' This is where the timestamp is reset if it is the same
                    ' This should get written as near as possible to the save to make sure that it cannot have updated in the meantime
                    ' This should, with update panel, happen so fast that no one would be making a change in the meantime so
                    ' it just has to catch the very occasional change on autopostback etc.
                    '
                    ' Note that the format of the date needs to be set to ensure that it is the same as that stored in the database
                    '
                    ' 12/04/2018
                    '
                    ' As subsequent page and control loading calls this load again,
                    ' we need to protect the original timestamp so it is checked not the latest
                    '
                    Dim tsx As Date = Now
                    ' Both copies use the same second-precision format. This keeps the stored lock
                    ' and the hidden field identical, so the next DateDiff comparison gives 0.
                    hf_native_lock_timestamp.Value = tsx.ToString("yyyy-MM-dd HH:mm:ss")
                    '
                    ' This is where the lock is set
                    ' 18/05/2018
                    '
                    collx.lock_timestamp = tsx.ToString("yyyy-MM-dd HH:mm:ss")
                    ' The renewed lock is saved at once, ahead of the field changes.
                    collx.Save()
                End If
            End If
        Else
            blx = True
        End If

        form_error = False

        If Me.Page.IsValid = False Then
            form_error = True
        End If
        '
        ' We need a totally fresh copy of the data
        '
        collx = New coll(item_id, True)
        ' collx was just reloaded after the lock write, so the edits start from the stored copy
        ' including the new lock. The duplicate count passes this record's ID so that keeping the
        ' current name is not counted.
        If form_error = False Then
            '
            ' Check that the collection name isn't already taken either here or as a redundant version
            ' 03/01/2019 All other fields may be duplicated
            '
            If collx.collection_name_duplicate_count(tb_edit_collection_name.Text.Trim, collx.ID) <> 0 Then
                form_error = True
                '
                ' We do not want to keep the existing name
                '
                Dim validator As New CustomValidator
                ' A validator added at run time with IsValid False puts the message into the
                ' "form_group" summary. custom_val_collection_name is flagged as well so the field
                ' itself shows as invalid.
                validator.IsValid = False
                validator.ErrorMessage = "Collection name is already in use"
                validator.ValidationGroup = "form_group"
                Me.Page.Validators.Add(validator)
                custom_val_collection_name.IsValid = False
            End If
        End If

        If form_error = False Then
            ' blx is False only in edit mode after a failed lock check.
            If blx Then
                '
                ' If all is okay proceed to update the data
                '
                ' 06/08/2019 - note that the active field in the object is now an integer
                '
                collx.active = Convert.ToInt32(cb_edit_collection_active.Checked)
                collx.public_item = Convert.ToInt32(cb_edit_collection_public_item.Checked)
                collx.collection_name = tb_edit_collection_name.Text.Trim
                collx.collection_full_name = tb_edit_collection_full_name.Text.Trim
                collx.description = tb_edit_collection_description.Text.Trim
                collx.image_filename = CInt(lst_collection_images.SelectedValue)
                collx.display_order = tb_edit_collection_display_order.Text.Trim
                collx.display_on_sydavia_site = Convert.ToInt32(cb_edit_collection_display_on_sydavia_site.Checked)
                collx.display_on_oblavik_site = Convert.ToInt32(cb_edit_collection_display_on_oblavik_site.Checked)
                collx.display_in_caption = Convert.ToInt32(cb_edit_collection_display_in_caption.Checked)
                '
                ' Also do not forget to reset the lock timestamp if we are in autosave mode 0 or edit mode 2
                '
                collx.lock_timestamp = ""
                ' The lock is cleared in the copy handed to the controller, so a completed manual
                ' save releases the record.
                collx.lock_user_id = 0
                '
                ' Update the global database fields and then save
                '
                ' These are not necessary but are being left here to ilustrate the process
                ' The will be used later as the mainstay of the form for security logging
                ' Note that we have already pulled the global timestamp from the database
                ' so that a record can be created if in auto save
                '
                ' Only if there is a change to one of the saved fields do we want to update the
                ' global timestamp, yes we just blow away the whole object rather than
                ' saving zillions of times in the code
                '
                collx.refresh_audit_dataset()
                '
                ' In this case it is always an edit not an autosave
                '
                Dim save_mode As Integer = 0
                ' The local save_mode shadows the property for the rest of this block. The 0 tells
                ' the response handler this is a manual save, which releases the lock. The handler
                ' then raises add_save_click or edit_save_click according to the property.
                Dim events_controller As New events_controller
                events_controller.action_save_controller(save_mode, collx.audit_dataset, e)
            Else
                '
                ' Since we are no longer the owners of the lock, do not try and save
                '
                Dim user_base As New user_base(collx.lock_user_id, False)
                ' Builds text such as "screen name (on dd/MM/yyyy at HH:mm:ss)" for the current
                ' lock holder. CDate needs collx.lock_timestamp to be a date.
                Dim screen_name = user_base.screen_name & If(IsDate(collx.lock_timestamp), String.Concat(" (on ", CDate(collx.lock_timestamp).ToString("dd/MM/yyyy"), " at ", CDate(collx.lock_timestamp).ToString("HH:mm:ss"), ")"), "")
                Dim events_controller As New events_controller
                events_controller.edit_save_denied_click(screen_name, e)
            End If
        Else
            '
            ' Show the validation popup
            '
            If form_error Then
                ' Registering against the panel inside the UpdatePanel lets the script run after a
                ' partial postback. The key "show_error" keeps it to one registration per request.
                Dim sb As New Text.StringBuilder()
                sb.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
                ScriptManager.RegisterStartupScript(pnl_collection_edit, pnl_collection_edit.GetType(), "show_error", sb.ToString(), True)
            End If
        End If
    End Sub
    
    Private Sub btn_edit_collection_delete_Click(sender As Object, e As EventArgs) Handles btn_edit_collection_delete.Click

    End Sub

    ''' <summary>
    ''' Only shows the confirmation panel. Nothing changes until btn_confirm_discontinue is clicked.
    ''' </summary>
    Private Sub btn_discontinue_collection_Click(sender As Object, e As EventArgs) Handles btn_discontinue_collection.Click
        '
        ' Load the object
        '
        Dim collx As New coll(item_id, False)
        lbl_preview_discontinue_collection_name.Text = String.Empty
        If collx.ID <> 0 Then
            '
            ' Set the confirmation controls
            '
            lbl_preview_discontinue_collection_name.Text = collx.collection_name
            pnl_discontinue_collection_confirmation.Visible = True
        End If
    End Sub

    Private Sub btn_cancel_discontinue_Click(sender As Object, e As EventArgs) Handles btn_cancel_discontinue.Click
        lbl_preview_discontinue_collection_name.Text = String.Empty
        pnl_discontinue_collection_confirmation.Visible = False
    End Sub

    ''' <summary>
    ''' Copies the collection and its product family link into redundant records. It then deletes
    ''' the link, the permissions and the collection. The copies are written before any delete so
    ''' the data survives in redundant form.
    ''' </summary>
    Private Sub btn_confirm_discontinue_Click(sender As Object, e As EventArgs) Handles btn_confirm_discontinue.Click
        '
        ' Load the object and store
        ' Delete the main object
        '
        Dim collx As New coll(item_id, False)
        If collx.ID <> 0 Then
            '
            ' First insert the redundant version
            ' To do this we have to update the original object with the redundancy data
            '
            '
            ' If the discontinuation is called as a result of a save and/or edit discontinue
            ' then we must record that in the redundancy data
            '
            ' Also there is no audit stage ever required unless we want to roll back discontinuation by some
            ' other means of security log monitoring
            '
            Dim timestamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' Status 2 and live 0 mark this copy. The same timestamp goes on the link copy, so
            ' both records of one discontinuation carry the same value. The lock is cleared in the
            ' copy.
            Dim redundant_collx As New redundant_coll(collx.ID, False) With {
                .redundant_timestamp = timestamp,
                .redundant_status = 2,
                .ID = collx.ID,
                .active = collx.active,
                .public_item = collx.public_item,
                .live = 0,
                .collection_name = collx.collection_name,
                .collection_full_name = collx.collection_full_name,
                .description = collx.description,
                .image_filename = collx.image_filename,
                .display_order = collx.display_order,
                .display_on_sydavia_site = collx.display_on_sydavia_site,
                .display_on_oblavik_site = collx.display_on_oblavik_site,
                .display_in_caption = collx.display_in_caption,
                .lock_timestamp = String.Empty,
                .lock_user_id = 0
            }
            redundant_collx.Save()
            '
            ' Delete the product_family_coll link
            ' This in turn will delete the product_family_coll redundancy link
            '
            Dim product_family_coll As New product_family_coll
            product_family_coll.get_product_family_coll_by_collection_id(item_id)
            If product_family_coll.ID <> 0 Then
                '
                ' First the redundant object
                '
                Dim redundant_product_family_coll As New redundant_product_family_coll
                ' Any existing redundant link for this collection is loaded first, then every
                ' field is overwritten from the live link.
                redundant_product_family_coll.get_redundant_product_family_coll_by_collection_id(item_id)
                redundant_product_family_coll.redundant_timestamp = timestamp
                redundant_product_family_coll.redundant_status = 2
                redundant_product_family_coll.ID = product_family_coll.ID
                redundant_product_family_coll.active = product_family_coll.active
                redundant_product_family_coll.live = 0
                redundant_product_family_coll.collection_id = product_family_coll.collection_id
                redundant_product_family_coll.product_family_id = product_family_coll.product_family_id
                redundant_product_family_coll.lock_timestamp = String.Empty
                redundant_product_family_coll.lock_user_id = 0
                redundant_product_family_coll.Save()
                '
                ' Now the original
                '
                product_family_coll.delete()
            End If
            '
            ' Delete the permissions
            '
            Dim library_permission As New library_permission
            ' Permissions are removed before the collection itself.
            library_permission.delete_permissions_by_collection_id(collx.ID)
            '
            ' Now the main coll
            '
            ' Note that the range -> range_coll link will not of course be deleted since they may live on to other collections
            ' 
            collx.delete()
        End If
        '
        ' Send a message to the main screen to indicate that a collection has been deleted
        '
        Dim events_controller As New events_controller
        ' This local save_mode holds the message text, not a mode. The name comes from the object
        ' loaded before the delete.
        Dim save_mode As String = String.Format("{0} has been discontinued", collx.collection_name)
        events_controller.edit_discontinue_complete(save_mode, e)
    End Sub

    ''' <summary>
    ''' Runs at the end of every request. It autosaves only when the postback came from "bl_tabs",
    ''' from a control whose ID is one character long, or from one whose ID is a word, one
    ''' underscore and a number. For example, "item_3" splits into "item" and "3" and qualifies. On
    ''' a first load nothing is resolved, "auto" comes back, and no save happens. The form the page
    ''' shows does not save either; only the form that the click removes does.
    ''' </summary>
    Private Sub Page_Unload(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Unload
        '
        ' Check whether the event is a none-standard postback (not from the control as such but as a result of ajax or tabbing) or a delayed auto save submit
        ' If this is not here multiple saves may occur and the lock timestamps loaded/checked prematurely
        '
        ' Additional code added 01/10/2019 to check specifically that the postback is not a:
        '
        ' 1. Tab control postback
        ' 2. Any control with a number at the end of the ID created for numbered repeats of a control
        '
        Try
        Dim collx As New coll(item_id, False)
        Dim blx As Boolean = False
        Dim controlx As String = getPostBackControlID()
        If controlx.Length = 1 Then
            blx = True
        End If
        If Not blx Then
            Dim values() As String = controlx.Split("_"c)
            ' The ID must split into exactly two parts, so "a_b_3" gives three parts and does not
            ' qualify.
            If values.Count = 2 Then
                If IsNumeric(values(1)) Then
                    blx = True
                End If
            End If
        End If
        ' blx also decides the lock outcome further down. A one-character or numbered control
        ' releases the lock and reports mode 2. "bl_tabs" keeps the lock and reports mode 1.
        If (controlx = "bl_tabs" Or blx) And Context.Items("edit_form_shown") Is Nothing Then
            '
            ' Save the data if we are in auto save mode or in edit save mode and we have the lock
            '
            Dim blx1 As Boolean = False
            Dim guid_lock_timestamp As String = Guid.NewGuid().ToString()
            If save_mode = 2 Then
                '
                ' Check to see if the lock has already been set
                ' If it is different from the global time stamp, then someone else has saved the record since we last loaded the form
                '
                If IsDate(collx.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                    '
                    ' We have two timestamps that need to be comapred
                    ' If they are the same, the lock has not been changed by anyone else and we may change the data
                    ' Note that these must be converted to date format to compare otherwise they will fail
                    '
                    If DateDiff(DateInterval.Second, CDate(collx.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0 _
                            And collx.lock_user_id = Session.Item(Application.Item("user_session_id")) Then
                        blx1 = True
                        '
                        ' This is where the timestamp is reset if it is the same
                        ' This should get written as near as possible to the save to make sure that it cannot have updated in the meantime
                        ' This should, with update panel, happen so fast that no one would be making a change in the meantime so
                        ' it just has to catch the very occasional change on autopostback etc.
                        '
                        ' Note that the format of the date needs to be set to ensure that it is the same as that stored in the database
                        '
                        ' As subsequent page and control loading calls this load again,
                        ' we need to protect the original timestamp so it is checked not the latest
                        '
                        Dim tsx As Date = Now
                        hf_native_lock_timestamp.Value = tsx.ToString("yyyy-MM-dd HH:mm:ss")
                        '
                        ' This is where the lock is set
                        ' 18/05/2018
                        '
                        collx.lock_timestamp = tsx.ToString("yyyy-MM-dd HH:mm:ss")
                        collx.Save()
                    End If
                End If
            Else
                blx1 = True
            End If

            ' Only an empty name and a duplicate name stop an autosave here. The page validators
            ' are not consulted in this path.
            form_error = False

            '
            ' We need a totally fresh copy of the data
            '
            Dim collx1 As New coll(item_id, True)
            If tb_edit_collection_name.Text.Trim.Length = 0 Then
                form_error = True
            End If
            '
            ' Check that the collection name isn't already taken either here or as a redundant version
            ' 03/01/2019 Active field may now be duplicated
            '
            If form_error = False Then
                If collx1.collection_name_duplicate_count(tb_edit_collection_name.Text.Trim, collx1.ID) <> 0 Then
                    form_error = True
                End If
            End If
            '
            ' Now check the time locks to ensure that the data has not been updated in the meantime by another user (only relevant for edit mode 2)
            '
            If form_error = False Then
                '
                ' Surely we must always update, we cannot just update if never not changed anything
                ' because the server has no knowledge via ajax of what it has changed on the screen until it gets the postback?
                ' 05/02/2018
                '
                If blx1 Then
                    '
                    ' Self contained object so copy across the variable
                    '
                    With collx1
                        ' 06/08/2019 - note that the active field in the object is now an integer
                        .active = Convert.ToInt32(cb_edit_collection_active.Checked)
                        .public_item = Convert.ToInt32(cb_edit_collection_public_item.Checked)
                        .collection_name = tb_edit_collection_name.Text.Trim
                        .collection_full_name = tb_edit_collection_full_name.Text.Trim
                        .description = tb_edit_collection_description.Text.Trim
                        .image_filename = CInt(lst_collection_images.SelectedValue)
                        ' A display order box that does not hold a number keeps the stored
                        ' value.
                        If IsNumeric(tb_edit_collection_display_order.Text.Trim) Then .display_order = CInt(tb_edit_collection_display_order.Text.Trim)
                        .display_on_sydavia_site = Convert.ToInt32(cb_edit_collection_display_on_sydavia_site.Checked)
                        .display_on_oblavik_site = Convert.ToInt32(cb_edit_collection_display_on_oblavik_site.Checked)
                        .display_in_caption = Convert.ToInt32(cb_edit_collection_display_in_caption.Checked)
                        ' When the lock is kept, holder and time are copied from the record loaded
                        ' at the start of this handler. The time is rewritten in the stored
                        ' format, and CDate needs that value to be a date.
                        If blx Then
                            .lock_timestamp = ""
                            .lock_user_id = 0
                        Else
                            .lock_timestamp = CDate(collx.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                            .lock_user_id = collx.lock_user_id
                        End If
                    End With
                    '
                    ' Update the global database fields and then save
                    '
                    ' These are not necessary but are being left here to ilustrate the process
                    ' The will be used later as the mainstay of the form for security logging
                    ' Note that we have already pulled the global timestamp from the database
                    ' so that a record can be created if in auto save
                    '
                    ' Only if there is a change to one of the saved fields do we want to update the
                    ' global timestamp, yes we just blow away the whole object rather than
                    ' saving zillions of times in the code
                    '
                    collx1.refresh_audit_dataset()
                    '
                    ' Save the audit data in the controller
                    ' In this case this is always an autosave
                    ' Using sender is not enough since we want to know what operation we are in
                    '
                    Dim save_mode1 As Integer
                    If blx Then
                        save_mode1 = 2
                    Else
                        save_mode1 = 1
                    End If
                    Dim events_controller As New events_controller
                    events_controller.action_save_controller(save_mode1, collx1.audit_dataset, e)
                    ' After the dataset is handed over, the audit is cleared. The controller then
                    ' receives the lock value just set, which is empty when the lock was released.
                    events_controller.clear_audit(Nothing, e)
                    events_controller.lock_timestamp_update(collx1.lock_timestamp, e)
                End If
            Else
                '
                ' If it has failed for any reason then remove this lock if we have it or leave alone if we don't
                ' Note the server object already has this blanked out, we just need to save it
                '
                With collx1
                    ' A failed check still saves the record, so the lock is released or rewritten
                    ' by the same blx rule, but another user's lock is kept. No field values are
                    ' copied in this case.
                    If blx AndAlso (blx1 OrElse Not IsDate(collx.lock_timestamp)) Then
                        .lock_timestamp = ""
                        .lock_user_id = 0
                    Else
                        .lock_timestamp = If(IsDate(collx.lock_timestamp), CDate(collx.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss"), collx.lock_timestamp)
                        .lock_user_id = collx.lock_user_id
                    End If
                    .Save()
                End With
            End If
        End If
        Finally
        '
        ' Unsubscribe from the event controller
        '
        RemoveHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event
        End Try
    End Sub
    '
    ' This subroutine is launched after the event controller saves its audited data
    ' This is an asynchronous process but dependent on whether the database parent record was updated
    '
    Private Sub external_save_controller_response_event(save_silent_mode As Integer, sender As Object, e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        '
        ' Note that this sub gets called even if a language parent record is not changed or saved
        ' However, it will not have been inserted into the database audit log
        '
        Dim blx1 As Boolean = CBool(sender)
        Dim events_controller As New events_controller
        Dim str_item_id As String = item_id.ToString
        Dim collx As New coll(item_id, True)
        '
        ' Add the checks for the published and public flags here
        '
        Dim product_family_coll As New product_family_coll
        product_family_coll.get_product_family_coll_by_collection_id(item_id)
        ' A new product family choice forces the save even when the flag is False, since the
        ' family is stored in a separate link record. The placeholder value 0 never forces it.
        If product_family_coll.product_family_id <> CType(lst_product_family.SelectedValue, Integer) And CType(lst_product_family.SelectedValue, Integer) <> 0 Then
            blx1 = True
        End If
        If blx1 Then
            '
            ' The original image may only be deleted if we are replacing it with an alternative
            ' Note that some collections do not have images
            '
            Dim blx2 As Boolean = False
            ' blx2 is True only when a different, non-placeholder image is chosen. Only then is
            ' the published image regenerated.
            If collx.image_filename <> lst_collection_images.SelectedValue And CType(lst_collection_images.SelectedValue, Integer) <> 0 Then
                blx2 = True
            End If
            '
            ' Where the hidden field relates to no changes it should always also update
            '
            With collx
                ' 06/08/2019 - note that the active field in the object is now an integer
                .active = Convert.ToInt32(cb_edit_collection_active.Checked)
                .public_item = Convert.ToInt32(cb_edit_collection_public_item.Checked)
                .collection_name = tb_edit_collection_name.Text.Trim
                .collection_full_name = tb_edit_collection_full_name.Text.Trim
                .description = tb_edit_collection_description.Text.Trim
                .image_filename = CInt(lst_collection_images.SelectedValue)
                If IsNumeric(tb_edit_collection_display_order.Text.Trim) Then .display_order = CInt(tb_edit_collection_display_order.Text.Trim)
                .display_on_sydavia_site = Convert.ToInt32(cb_edit_collection_display_on_sydavia_site.Checked)
                .display_on_oblavik_site = Convert.ToInt32(cb_edit_collection_display_on_oblavik_site.Checked)
                .display_in_caption = Convert.ToInt32(cb_edit_collection_display_in_caption.Checked)
                '
                ' Also do not forget to reset the lock timestamp if we are in autosave mode 0 or edit mode 2
                '
                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else
                    .lock_timestamp = CDate(collx.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = collx.lock_user_id
                End If
            End With
            collx.Save()
            '
            ' Save the product_family_coll
            ' And no need to be bothered about which one got in first
            '
            product_family_coll.active = 1
            product_family_coll.collection_id = item_id
            If CInt(lst_product_family.SelectedValue) <> 0 Then product_family_coll.product_family_id = CInt(lst_product_family.SelectedValue)
            product_family_coll.Save()
            '
            ' If we are changing an image
            '
            If blx2 Then
                '
                ' Delete the existing physical file and then trigger the web scraper to generate the image again
                ' This will only ever happen on completion of an edit form and be triggered by the Javascript scraper
                ' Add the extra parameter to make the URI internal only
                '
                Dim general_tools As New general_tools
                ' Calls the configured generation address with the new image ID, giving for
                ' example "?iid=12" appended to that address.
                general_tools.make_web_request(String.Format("{0}?iid={1}", Application("generate_web_image_uri"), CInt(lst_collection_images.SelectedValue)))
            End If

            ' Only a manual save reports back to the host; autosaves stay silent.
            If save_silent_mode = 0 Then
                If save_mode = 1 Then
                    events_controller.add_save_click(str_item_id, e)
                ElseIf save_mode = 2 Then
                    events_controller.edit_save_click(str_item_id, e)
                End If
            End If
        Else
            '
            ' This applies when already a record when all the fields are equal
            '
            With collx
                ' With nothing changed, the record is still written so the lock follows the same
                ' release-or-keep rule.
                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else
                    .lock_timestamp = CDate(collx.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = collx.lock_user_id
                End If
            End With
            collx.Save()
            '
            ' If we have a manual save, pick up on no changes even though nothing is saved
            '
            If save_silent_mode = 0 Then events_controller.no_changes_saved_click(str_item_id, e)
        End If
    End Sub

    ''' <summary>
    ''' Returns the short ID of the control that raised the postback. It returns "auto" when none
    ''' can be resolved, because any exception is caught, including reading ID from a control that
    ''' was never found.
    ''' </summary>
    Private Function getPostBackControlID() As String
        Try
            Dim postback_control As Control = Nothing

            ' first we will check the "__EVENTTARGET" because if post back made by the controls
            ' which is used "_doPostBack" function also available in Request.Form collection.
            Dim controlName As String = Page.Request.Params("__EVENTTARGET")
            ' __doPostBack fills __EVENTTARGET for link buttons and autopostback controls. Plain
            ' buttons leave it empty and post their own name as a form field instead.
            If (controlName IsNot Nothing) AndAlso (controlName <> String.Empty) Then
                postback_control = Page.FindControl(controlName)
            Else
                ' if __EVENTTARGET is null, the control is a button type and we need to
                ' iterate over the form collection to find it

                ' ReSharper disable TooWideLocalVariableScope
                Dim ctrlStr As String = String.Empty
                Dim candidate_control As Control = Nothing
                ' ReSharper restore TooWideLocalVariableScope

                ' ReSharper disable once InconsistentNaming
                For Each ctl As String In Page.Request.Form

                    ' handle ImageButton they having an additional "quasi-property" 
                    ' in their Id which identifies mouse x and y coordinates
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ' An ImageButton posts "name.x" and "name.y", so dropping the last two
                        ' characters gives its name.
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        candidate_control = Page.FindControl(ctrlStr)
                    Else
                        candidate_control = Page.FindControl(ctl)
                    End If

                    ' The first Button or ImageButton met in form order is taken. Text boxes and
                    ' hidden fields also appear in the form and are skipped.
                    If TypeOf candidate_control Is Button OrElse TypeOf candidate_control Is ImageButton Then
                        postback_control = candidate_control
                        Exit For
                    End If
                Next
            End If

            ' ID is returned rather than UniqueID, so "bl_tabs" matches wherever the tabs sit in
            ' the naming hierarchy.
            Return postback_control.ID

        Catch ex As Exception
            Return "auto"
        End Try
    End Function

End Class
