' Edits one associated-range record (a pair of ranges plus an active flag) inside an ASP.NET user
' control, guarded by a lock made of a timestamp and a user id. Page_Init and the revert button
' load the record by item_id, keep the two chosen range ids in ViewState and fill two drop-down
' lists, the second filtered by the first. The hidden field hf_native_lock_timestamp carries the
' lock time the form was opened with. Saving, and leaving the form by a tab switch or close
' postback in Page_Unload, compares that field and the session user with the record's lock before
' handing an audit dataset to events_controller. The handler for the shared
' save_controller_response_event is added in Init and removed in Unload, and it writes the final
' ranges and lock state when that event is raised for this request.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class admin_associated_range_form
    Inherits System.Web.UI.UserControl

#Region "Properties"

    Public _item_id As Integer
    Public _locked_timestamp As String
    Public _save_mode As Integer
    Private _range_1_id As String
    Private _range_2_id As String

    ''' <summary>
    ''' Set from Page.IsValid by the save click, and by Page_Unload when either list still shows the
    ''' placeholder; true stops the ranges being written.
    ''' </summary>
    Public Property form_error As Boolean
    Public Property item_id As Integer
        Get
            Return _item_id
        End Get
        Set(value As Integer)
            _item_id = value
        End Set
    End Property
    ''' <summary>
    ''' Reads back 0 when ViewState has no entry, because Nothing converts to 0 for Integer; 0 is
    ''' also the placeholder's value, so "unset" and "nothing chosen" look the same.
    ''' </summary>
    Public Overloads Property current_range_1_id As Integer
        Get
            If ViewState("current_range_1_id") Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(ViewState("current_range_1_id"), Integer)
            End If
        End Get
        Set(value As Integer)
            ViewState("current_range_1_id") = value
        End Set
    End Property
    ''' <summary>
    ''' Same 0-for-missing rule as current_range_1_id.
    ''' </summary>
    Public Overloads Property current_range_2_id As Integer
        Get
            If ViewState("current_range_2_id") Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(ViewState("current_range_2_id"), Integer)
            End If
        End Get
        Set(value As Integer)
            ViewState("current_range_2_id") = value
        End Set
    End Property
    Public Property locked_timestamp As String
        Get
            Return _locked_timestamp
        End Get
        Set(value As String)
            _locked_timestamp = value
        End Set
    End Property
    ''' <summary>
    ''' 1 shows Add and Cancel; 2 shows Close and Delete and turns on the lock checks in the save
    ''' click and Page_Unload.
    ''' </summary>
    Public Property save_mode As Integer 'this determines the initial nature of the buttons to be displayed on the form
        Get
            Return _save_mode
        End Get
        Set(value As Integer)
            _save_mode = value
        End Set
    End Property


#End Region

#Region "Load Events"
    ''' <summary>
    ''' Runs on every request, so the lists are rebuilt from the stored record each time. A record
    ''' with ID 0 hides the parent panel instead, which is found by looking up the parent's own ID
    ''' through the parent.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
        ' The handler is added on every request and removed in the Finally of Page_Unload, so each
        ' control instance is subscribed only for its own request.
        AddHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event

        If IsNumeric(item_id) Then
            Dim this_associated_range = New associated_range(item_id, True)
            If Not this_associated_range.ID = 0 Then
                cb_edit_associated_range_feature_active.Checked = Convert.ToInt16(this_associated_range.active)
                Me.current_range_1_id = this_associated_range.range_1_id
                Me.current_range_2_id = this_associated_range.range_2_id
                Me.populate_ranges_1_list()
                populate_ranges_2_list()
                ' A value the hidden field already holds as a date is kept; only otherwise is it
                ' seeded from locked_timestamp.
                If Not IsDate(hf_native_lock_timestamp.Value) Then
                    hf_native_lock_timestamp.Value = locked_timestamp
                End If

                If Me.save_mode = 2 Then
                    Dim temp_events_controller As New events_controller
                    temp_events_controller.prepare_save_controller(this_associated_range.audit_dataset, e)
                End If
                setup_buttons()
            Else
                CType(Me.Parent.FindControl(Me.Parent.ID), Panel).Visible = False

            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Any save_mode other than 1 or 2 leaves the three buttons as the markup defines them.
    ''' </summary>
    Sub setup_buttons()
        Select Case save_mode
            Case 1
                btn_cancel_add.Visible = True
                btn_edit_associated_range_save.Text = "Add"
                btn_edit_associated_range_delete.Visible = False
            Case 2
                btn_cancel_add.Visible = False
                btn_edit_associated_range_save.Text = "Close"
                btn_edit_associated_range_delete.Visible = True
        End Select

    End Sub


    ''' <summary>
    ''' Both lists are cleared because the second depends on the range chosen here, and callers
    ''' refill it with populate_ranges_2_list right after. Each entry reads "name code" and has the
    ''' range ID as its value, after a placeholder with value 0.
    ''' </summary>
    Sub populate_ranges_1_list()
        lst_ranges_1.Items.Clear()
        lst_ranges_2.Items.Clear()

        Dim range_collection As New range_collection
        range_collection.get_all_active_current_ranges_for_association()

        Dim list_item_to_add As New ListItem
        With list_item_to_add
            .Value = 0
            .Text = "Please choose …"
        End With
        If lst_ranges_1.Items.IndexOf(list_item_to_add) = -1 Then
            lst_ranges_1.Items.Add(list_item_to_add)
        End If


        For Each item As range In range_collection
            Dim list_item_to_add_2 As New ListItem
            With list_item_to_add_2
                .Value = item.ID
                .Text = item.range_name & " " & item.range_code
            End With
            ' ListItemCollection.IndexOf matches on both Value and Text, so a range already listed
            ' with the same id and text is not added twice.
            If lst_ranges_1.Items.IndexOf(list_item_to_add_2) = -1 Then
                lst_ranges_1.Items.Add(list_item_to_add_2)
            End If
        Next

        ' Selects the first item whose value equals the stored id. With id 0 this is the
        ' placeholder; an id not in the list leaves the selection unchanged.
        For r = 0 To lst_ranges_1.Items.Count - 1
            If CInt(lst_ranges_1.Items(r).Value) = current_range_1_id Then
                lst_ranges_1.Items(r).Selected = True
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Holds only the placeholder until a first range is chosen (current_range_1_id is 0). The
    ''' candidate query receives both current ids, and the stored second range is reselected below
    ''' if the query returns it.
    ''' </summary>
    Sub populate_ranges_2_list()
        lst_ranges_2.Items.Clear()

        Dim list_item_to_add As New ListItem
        With list_item_to_add
            .Value = 0
            .Text = "Please choose …"
        End With
        If lst_ranges_2.Items.IndexOf(list_item_to_add) = -1 Then
            lst_ranges_2.Items.Add(list_item_to_add)
        End If

        If Not Me.current_range_1_id = 0 Then
            Dim range_collection As New range_collection
            range_collection.get_active_current_ranges_available_for_association_with_r1(current_range_1_id, current_range_2_id)

            For Each item As range In range_collection
                Dim list_item_to_add_2 As New ListItem
                With list_item_to_add_2
                    .Value = item.ID
                    .Text = item.range_name & " " & item.range_code
                End With
                If lst_ranges_2.Items.IndexOf(list_item_to_add_2) = -1 Then
                    lst_ranges_2.Items.Add(list_item_to_add_2)
                End If
            Next

            For r = 0 To lst_ranges_2.Items.Count - 1
                If CInt(lst_ranges_2.Items(r).Value) = current_range_2_id Then
                    lst_ranges_2.Items(r).Selected = True
                    Exit For
                End If
            Next
        End If


    End Sub

#Region "Action Events"



    ''' <summary>
    ''' SelectedValue is a string and is converted implicitly to Integer. current_range_2_id is left
    ''' unchanged, so the previous second choice is reselected if it is still offered for the new
    ''' first range.
    ''' </summary>
    Private Sub lst_ranges_1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_ranges_1.SelectedIndexChanged
        Me.current_range_1_id = lst_ranges_1.SelectedValue
        Me.populate_ranges_2_list()
    End Sub

    Private Sub btn_cancel_add_Click(sender As Object, e As EventArgs) Handles btn_cancel_add.Click
        Dim events As New events_controller
        events.add_cancel_click(Me.item_id.ToString, e)
    End Sub

    ''' <summary>
    ''' Repeats the Page_Init load from the stored record, which discards the user's unsaved
    ''' choices; a missing record hides the parent panel.
    ''' </summary>
    Private Sub btn_edit_associated_range_revert_Click(sender As Object, e As EventArgs) Handles btn_edit_associated_range_revert.Click
        Dim associated_range = New associated_range(item_id, True)
        If Not associated_range.ID = 0 Then

            cb_edit_associated_range_feature_active.Checked = Convert.ToInt16(associated_range.active)
            Me.current_range_1_id = associated_range.range_1_id
            Me.current_range_2_id = associated_range.range_2_id
            Me.populate_ranges_1_list()
            populate_ranges_2_list()
            If Not IsDate(hf_native_lock_timestamp.Value) Then
                hf_native_lock_timestamp.Value = locked_timestamp
            End If
            If Me.save_mode = 2 Then
                Dim temp_events_controller As New events_controller
                temp_events_controller.prepare_save_controller(associated_range.audit_dataset, e)
            End If
            setup_buttons()
        Else
            CType(Me.Parent.FindControl(Me.Parent.ID), Panel).Visible = False

        End If
    End Sub

    ''' <summary>
    ''' In edit mode the save goes ahead only if the record's lock time equals the hidden-field time
    ''' to the second and the lock belongs to the session's user. On a match the lock time moves to
    ''' now in both places and is saved at once, so a copy of the form opened earlier no longer
    ''' matches. Any other save_mode lets the save go ahead.
    ''' </summary>
    Private Sub btn_edit_associated_range_save_Click(sender As Object, e As EventArgs) Handles btn_edit_associated_range_save.Click
        Dim this_associated_range_original = New associated_range(Me.item_id, False)
        Dim user_can_save As Boolean = False

        'get the latest timestamp
        Dim this_timestamp = Guid.NewGuid.ToString
        If Me.save_mode = 2 Then
            If IsDate(this_associated_range_original.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                'check to see if what is held in the list_timestamp on the server = what is held in the db
                If DateDiff(DateInterval.Second, CDate(this_associated_range_original.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0 And this_associated_range_original.lock_user_id = Session(Application("user_session_id")) Then
                    'the last save timestamp on the server is the same as the last save timestamp held in the db
                    'so userr should be able to save                        
                    user_can_save = True
                    Dim native_timestamp = Now
                    hf_native_lock_timestamp.Value = native_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                    this_associated_range_original.lock_timestamp = native_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                    this_associated_range_original.Save()

                Else
                    ''do nothing so user cannot save has been click on an old version of the form
                End If
            Else
                ''do nothing so user cannot save. but this should never happen
            End If
        Else
            user_can_save = True
        End If
        form_error = False
        If Page.IsValid = False Then
            form_error = True
        End If

        Dim this_associated_range = New associated_range(Me.item_id, True)


        If form_error = False Then
            If user_can_save Then
                Dim dic_uoms = New Dictionary(Of Short, String)
                ' Keys are the selected values converted to Short; Dictionary.Add throws an
                ' ArgumentException if both lists have the same value selected.
                dic_uoms.Add(lst_ranges_1.SelectedItem.Value, lst_ranges_1.SelectedItem.Text)
                dic_uoms.Add(lst_ranges_2.SelectedItem.Value, lst_ranges_2.SelectedItem.Text)
                ' Orders the pair by display text, so range_1_id gets the range whose text sorts
                ' first, whichever list it came from. Choosing "Beta B1" (7) first and "Alpha A2"
                ' (3) second stores range_1_id 3 and range_2_id 7.
                Dim ordered_dic_uoms = (From entry In dic_uoms
                                        Order By entry.Value
                                        Select entry).ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value)

                With this_associated_range
                    .active = Convert.ToInt32(cb_edit_associated_range_feature_active.Checked)
                    .range_1_id = ordered_dic_uoms.ElementAt(0).Key
                    .range_2_id = ordered_dic_uoms.ElementAt(1).Key
                    ' A completed save releases the lock.
                    .lock_timestamp = ""
                    .lock_user_id = 0
                End With
                this_associated_range.refresh_audit_dataset()
                ' This call passes 0; Page_Unload passes 1 or 2, and
                ' external_save_controller_response_event branches on these same values.
                Dim save_result = 0
                Dim events As New events_controller
                events.action_save_controller(save_result, this_associated_range.audit_dataset, e)

            Else
                ' The lock holder is read from the freshly loaded record, so the message names
                ' whoever holds the lock now.
                Dim temp_user = New user_base(this_associated_range.lock_user_id, False)
                ' Builds "name (on dd/MM/yyyy at HH:mm:ss)". The date part is left out if the stored
                ' lock timestamp is empty or not a date.
                Dim temp_screen_name = temp_user.screen_name & If(IsDate(this_associated_range.lock_timestamp), " (on " & CDate(this_associated_range.lock_timestamp).ToString("dd/MM/yyyy") & " at " & CDate(this_associated_range.lock_timestamp).ToString("HH:mm:ss") & ")", "")
                Dim events As New events_controller
                events.edit_save_denied_click(temp_screen_name, e)
            End If
        Else
            'form error
            Dim form_error_script As New Text.StringBuilder

            ' Registering against the panel lets the popup script run after a partial postback
            ' too; the key "show_error" keeps it from being added twice in one response.
            form_error_script.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ScriptManager.RegisterStartupScript(Me.pnl_associated_range_edit, Me.pnl_associated_range_edit.GetType(), "show_error", form_error_script.ToString, True)

        End If
    End Sub
    ''' <summary>
    ''' Deletes the stored record first, then reports the deletion using the texts of the two
    ''' selected items (ListItem.ToString returns the Text).
    ''' </summary>
    Private Sub btn_edit_associated_range_delete_Click(sender As Object, e As EventArgs) Handles btn_edit_associated_range_delete.Click
        Dim events As New events_controller
        Dim this_associated_range = New associated_range(item_id, False)
        this_associated_range.delete()

        Dim range_1_list_display = $"{lst_ranges_1.SelectedItem.ToString} {lst_ranges_2.SelectedItem.ToString}"
        events.edit_delete_click(range_1_list_display, e)
    End Sub


#End Region

    ''' <summary>
    ''' When the request leaves by a tab switch or a natural close, writes the form's state back, so
    ''' the lock is kept or released even though no save button was pressed. The Finally removes the
    ''' shared-event handler even if this logic throws.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles MyBase.Unload
        Try
        '1. get the associated_range last timestamp saved in the database, 
        'this avoides the user using an older version of the form to save
        Dim this_associated_range_original = New associated_range(Me.item_id, False)

        Dim natural_page_unload As Boolean = False
        'determine if unload event was a natural close button click
        Dim PostBackItemID As String = Me.getPostBackControlID 'this will name the control that triggered the self-postback
        'this will determine if cancel has been used, so it will exit here too to skip the evaluation below
        If PostBackItemID.Length = 1 Then natural_page_unload = True

        'need to this so that timestamp is cleared if tabs are used
        If natural_page_unload = False Then
            ' An ID of one character counts as a natural close, as does an ID that splits on "_"
            ' into two parts with a numeric second part, such as "x_12". The "auto" returned by
            ' getPostBackControlID has no "_" and does not count.
            Dim PostBackItemNameArray() As String = PostBackItemID.Split("_")
            If PostBackItemNameArray.Count = 2 Then
                If IsNumeric(PostBackItemNameArray(1)) Then natural_page_unload = True
            End If

        End If
        ' Only a tab switch ("bl_tabs") or a natural close writes here, in the form being left. Save,
        ' revert, delete and list-change postbacks, and the form the page shows, skip straight to
        ' removing the handler.
        If (PostBackItemID = "bl_tabs" Or natural_page_unload = True) And Context.Items("edit_form_shown") Is Nothing Then
            'this to avoid any saves/actions being spawned during the on unload event
            Dim user_can_save As Boolean = False
            'get the latest timestamp
            Dim this_timestamp = Guid.NewGuid.ToString

            ' Same lock check as the save click. On a match the record's lock time is moved to now
            ' and saved, and the tab-switch branch below carries that time forward.
            If Me.save_mode = 2 Then
                If IsDate(this_associated_range_original.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                    'check to see if what is held in the list_timestamp on the server = what is held in the db
                    If DateDiff(DateInterval.Second, CDate(this_associated_range_original.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0 And this_associated_range_original.lock_user_id = Session(Application("user_session_id")) Then
                        'the last save timestamp on the server is the same as the last save timestamp held in the db
                        'so userr should be able to save                        
                        user_can_save = True
                        Dim native_timestamp = Now
                        hf_native_lock_timestamp.Value = native_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                        this_associated_range_original.lock_timestamp = native_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                        this_associated_range_original.Save()
                    Else
                    End If
                Else
                    ''do nothing so user cannot save. but this should never happen
                End If
            Else
                user_can_save = True
            End If
            form_error = False
            ' Here a placeholder (value "0") in either list counts as the form error, in place of
            ' page validation.
            If lst_ranges_1.SelectedValue = "0" Or lst_ranges_2.SelectedValue = "0" Then form_error = True

            Dim this_associated_range = New associated_range(Me.item_id, True)
            If form_error = False Then
                If user_can_save = True Then
                    Dim dic_uoms = New Dictionary(Of Short, String)
                    dic_uoms.Add(lst_ranges_1.SelectedItem.Value, lst_ranges_1.SelectedItem.Text)
                    dic_uoms.Add(lst_ranges_2.SelectedItem.Value, lst_ranges_2.SelectedItem.Text)
                    Dim ordered_dic_uoms = (From entry In dic_uoms
                                            Order By entry.Value
                                            Select entry).ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value)

                    Dim save_result As Integer

                    With this_associated_range
                        .active = Convert.ToInt32(cb_edit_associated_range_feature_active.Checked)

                        .range_1_id = ordered_dic_uoms.ElementAt(0).Key
                        .range_2_id = ordered_dic_uoms.ElementAt(1).Key

                        ' A natural close releases the lock. A tab switch keeps the lock user and
                        ' the lock time just written, which matches the hidden field.
                        If natural_page_unload = True Then
                            .lock_timestamp = ""
                            .lock_user_id = 0
                        Else                            
                            .lock_timestamp = CDate(this_associated_range_original.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                            .lock_user_id = this_associated_range_original.lock_user_id
                        End If
                    End With

                    this_associated_range.refresh_audit_dataset()
                    ' 2 marks a natural close and 1 a tab switch; the response handler releases
                    ' the lock for 0 and 2 and keeps it for other values.
                    If natural_page_unload = True Then
                        save_result = 2
                    Else
                        save_result = 1
                    End If
                    Dim events As New events_controller()

                    events.action_save_controller(save_result, this_associated_range.audit_dataset, e)
                    events.clear_audit(Nothing, e)
                    events.lock_timestamp_update(this_associated_range.lock_timestamp, e)
                Else
                End If
            Else
                ' With a placeholder still selected the ranges are not written. Only the lock
                ' fields are saved, directly rather than through events_controller, and a lock
                ' time that isn't a date is written back unchanged.
                If user_can_save = True Then
                With this_associated_range

                    If natural_page_unload = True Then
                        .lock_timestamp = ""
                        .lock_user_id = 0
                    Else                        
                        .lock_timestamp = If(IsDate(this_associated_range_original.lock_timestamp), CDate(this_associated_range_original.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss"), this_associated_range_original.lock_timestamp)
                        .lock_user_id = this_associated_range_original.lock_user_id
                    End If
                    .Save()
                End With
                End If
            End If
        Else
        End If
        Finally
        ' The event is Shared, so it would keep a reference to this control instance after its
        ' request if the handler stayed attached.
        RemoveHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event
        End Try
    End Sub

    ''' <summary>
    ''' sender carries a Boolean that says whether there is audit data to write. Mode 0 or 2
    ''' releases the lock and other modes keep it. Only mode 0 shows a notice to the user: add
    ''' saved, edit saved, or no changes.
    ''' </summary>
    Private Sub external_save_controller_response_event(save_silent_mode As Integer, sender As Object, e As System.EventArgs)
        ' Only the request that raised the shared event is handled by this control.
        If Me.Context IsNot System.Web.HttpContext.Current Then Exit Sub
        Dim has_audit_data As Boolean = sender
        Dim events_controller As New events_controller
        Dim object_id_string = Me.item_id.ToString

        Dim this_associated_range_original = New associated_range(Me.item_id, True)

        ' With audit data, the active flag and the selected ranges (ordered by display text, as in
        ' the save click) are written together with the lock fields; without it, only the lock
        ' fields change.
        If has_audit_data Then            
            Dim dic_uoms = New Dictionary(Of Short, String)
            dic_uoms.Add(lst_ranges_1.SelectedItem.Value, lst_ranges_1.SelectedItem.Text)
            dic_uoms.Add(lst_ranges_2.SelectedItem.Value, lst_ranges_2.SelectedItem.Text)
            Dim ordered_dic_uoms = (From entry In dic_uoms
                                    Order By entry.Value
                                    Select entry).ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value)

            With this_associated_range_original
                .active = Convert.ToInt32(cb_edit_associated_range_feature_active.Checked)

                .range_1_id = ordered_dic_uoms.ElementAt(0).Key
                .range_2_id = ordered_dic_uoms.ElementAt(1).Key

                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    'if completely closing then just remove the timestamp from database
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else                    
                    ' Keeps the lock user and the stored lock time, reformatted to yyyy-MM-dd
                    ' HH:mm:ss.
                    .lock_timestamp = CDate(this_associated_range_original.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = this_associated_range_original.lock_user_id
                End If
            End With

            this_associated_range_original.Save()

            If save_silent_mode = 0 Then
                If Me.save_mode = 1 Then
                    events_controller.add_save_click(object_id_string, e)
                ElseIf Me.save_mode = 2 Then
                    events_controller.edit_save_click(object_id_string, e)
                End If
            End If
        Else
            With this_associated_range_original
                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    'if completely closing then just remove the timestamp from database
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else                    
                    .lock_timestamp = CDate(this_associated_range_original.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = this_associated_range_original.lock_user_id
                End If
            End With
            this_associated_range_original.Save()

            If save_silent_mode = 0 Then
                events_controller.no_changes_saved_click(object_id_string, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the ID (not the UniqueID) of the control that caused the postback, or "auto" when
    ''' none is found. On a first GET there is no __EVENTTARGET and no matching button, so control
    ''' stays Nothing, reading control.ID throws, and the Catch returns "auto".
    ''' </summary>
    Private Function getPostBackControlID() As String
        Try
            Dim control As System.Web.UI.Control = Nothing
            ' first we will check the "__EVENTTARGET" because if post back made by the controls
            ' which used "_doPostBack" function also available in Request.Form collection.
            Dim controlName As String = Page.Request.Params("__EVENTTARGET")
            If controlName IsNot Nothing AndAlso controlName <> [String].Empty Then
                control = Page.FindControl(controlName)
                ' if __EVENTTARGET is null, the control is a button type and we need to
                ' iterate over the form collection to find it
            Else
                Dim controlId As String = [String].Empty
                Dim foundControl As System.Web.UI.Control = Nothing

                ' Buttons post their name as a form key without setting __EVENTTARGET, so the
                ' first key that resolves to a Button or ImageButton is taken.
                For Each ctl As String In Page.Request.Form
                    ' image buttons post their coordinates as name.x and name.y
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        controlId = ctl.Substring(0, ctl.Length - 2)
                        foundControl = Page.FindControl(controlId)
                    Else
                        foundControl = Page.FindControl(ctl)
                    End If
                    If TypeOf foundControl Is Button OrElse TypeOf foundControl Is ImageButton Then
                        control = foundControl
                        Exit For
                    End If
                Next
            End If

            Return control.ID
        Catch ex As Exception
            Return "auto"
        End Try
    End Function
End Class
