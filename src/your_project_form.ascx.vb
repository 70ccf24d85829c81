Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Configuration
Imports System.Text
''' <summary>
''' Add/edit form for a retailer's project. In edit mode it locks the record, refuses saves when
''' another user holds the lock, audits changes, and saves silently when the user moves away.
''' </summary>
Public Class admin_your_project_form
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Set when validation fails or a placeholder is selected; when it is set, the save click shows
    ''' the error popup.
    ''' </summary>
    Public Property form_error As Boolean
    Public _item_id As Integer
    Public Property item_id As Integer
        Get
            Return _item_id
        End Get
        Set(value As Integer)
            _item_id = value
        End Set
    End Property
    Public Property retailer_id As String
    Public _locked_timestamp As String
    Public Property locked_timestamp As String
        Get
            Return _locked_timestamp
        End Get
        Set(value As String)
            _locked_timestamp = value
        End Set
    End Property
    ' 1 = add; 2 = edit; 3 = view 
    Public _save_mode As Integer
    Public Property save_mode As Integer
        Get
            Return _save_mode
        End Get
        Set(value As Integer)
            _save_mode = value
        End Set
    End Property
    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' This handler is removed again at the end of Page_Unload. Keep the two paired so each
        ' request leaves no subscription behind.
        AddHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event
        ' Clear the lists
        lst_project_types.ClearSelection()
        lst_retailers.ClearSelection()
        ' Reset the fields
        tb_edit_project_brief.Text = String.Empty
        tb_edit_project_date.Text = String.Empty
        cb_edit_project_active.Checked = False
        ' Retailer collection 
        Dim this_retailer_collection As New retailer_collection
        this_retailer_collection.get_all_index_items()
        ' Add personalised please choose item
        Dim retailer_please_choose As New ListItem
        retailer_please_choose.Value = "0"
        retailer_please_choose.Text = "Please choose …"
        ' Value "0" marks "no retailer chosen"; Page_Unload checks for it before saving.
        lst_retailers.Items.Insert(0, retailer_please_choose)
        For Each this_retailer As retailer In this_retailer_collection
            Dim this_list_item As New ListItem
            this_list_item.Value = this_retailer.ID
            this_list_item.Text = String.Format("{0} {1}, {2}", this_retailer.account_number, this_retailer.name, this_retailer.postcode)
            lst_retailers.Items.Add(this_list_item)
        Next
        ' Retrieve the item we wish to edit
        If IsNumeric(item_id) Then
            Dim this_item As New your_project(item_id, True)
            If this_item.ID Then
                If this_item.redundant_record = 1 Then
                    ph_edit_redundant_record.Visible = True
                Else
                    ph_edit_redundant_record.Visible = False
                End If
                ' Item Active Checkbox
                cb_edit_project_active.Checked = Convert.ToBoolean(this_item.active)
                ' Project Brief
                tb_edit_project_brief.Text = this_item.brief
                ' Project Date
                If IsDate(this_item.project_date) Then tb_edit_project_date.Text = CDate(this_item.project_date).ToString("dd/MM/yyyy")
                ' Retail Project
                For i = 0 To lst_project_types.Items.Count - 1
                    ' Every list value must convert with CInt, and only the first match is
                    ' selected.
                    If CInt(lst_project_types.Items(i).Value) = this_item.project_type Then
                        lst_project_types.Items(i).Selected = True
                        Exit For
                    End If
                Next
                ' Retailers
                For i = 0 To lst_retailers.Items.Count - 1
                    If CInt(lst_retailers.Items(i).Value) = this_item.retailer_id Then
                        lst_retailers.Items(i).Selected = True
                        Exit For
                    End If
                Next
                ' An existing date in the field is kept. The hidden field carries the lock stamp
                ' this page holds, and the save handlers compare it with the record.
                If Not IsDate(hf_native_lock_timestamp.Value) Then hf_native_lock_timestamp.Value = locked_timestamp
                ' Initiate audit
                If save_mode = 2 Then
                    ' Initiate auditing
                    Dim this_events_controller As New events_controller
                    this_events_controller.prepare_save_controller(this_item.audit_dataset, e)
                End If
                setup_buttons()
            Else
                ' A record with ID 0 hides the whole containing panel. The parent must be a Panel,
                ' or CType throws.
                Dim my_parent_id As String = Me.Parent.ID
                Dim my_parent As Panel = CType(Me.Parent.FindControl(my_parent_id), Panel)
                my_parent.Visible = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mode 1 (add) shows cancel and labels the save button "Add". Mode 2 (edit) hides cancel and
    ''' labels it "Close". Mode 3 leaves both buttons as they are.
    ''' </summary>
    Public Sub setup_buttons()
        ' Setup_buttons
        Select Case save_mode
            Case 1
                btn_cancel_add.Visible = True
                btn_edit_project_save.Text = "Add"
            Case 2
                btn_cancel_add.Visible = False
                btn_edit_project_save.Text = "Close"
        End Select
    End Sub
    Private Sub btn_cancel_add_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_cancel_add.Click
        Dim this_events_controller As New events_controller
        this_events_controller.add_cancel_click(item_id.ToString, e)
    End Sub
    Private Sub btn_edit_project_revert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_edit_project_revert.Click
        Dim this_item As New your_project(item_id, True)
        If this_item.ID Then
            ' The retailer list is emptied and rebuilt with the placeholder first, while project
            ' types only have their selection cleared.
            lst_retailers.Items.Clear()
            lst_project_types.ClearSelection()
            Dim this_retailer_collection As New retailer_collection
            this_retailer_collection.get_all_index_items()
            ' Add personalised please choose item
            Dim retailer_please_choose As New ListItem
            retailer_please_choose.Value = "0"
            retailer_please_choose.Text = "Please choose …"
            lst_retailers.Items.Insert(0, retailer_please_choose)
            For Each this_retailer As retailer In this_retailer_collection
                Dim this_list_item As New ListItem
                this_list_item.Value = this_retailer.ID
                this_list_item.Text = String.Format("{0} {1}, {2}", this_retailer.account_number, this_retailer.name, this_retailer.postcode)
                lst_retailers.Items.Add(this_list_item)
            Next
            If this_item.redundant_record = 1 Then
                ph_edit_redundant_record.Visible = True
            Else
                ph_edit_redundant_record.Visible = False
            End If
            ' Item Active Checkbox
            cb_edit_project_active.Checked = Convert.ToBoolean(this_item.active)
            ' Project Brief
            tb_edit_project_brief.Text = this_item.brief
            ' Project Date
            If IsDate(this_item.project_date) Then
                tb_edit_project_date.Text = CDate(this_item.project_date).ToString("dd/MM/yyyy")
            Else
                ' Unlike Page_Init, which blanks the date beforehand, revert must clear the date
                ' itself when the record has none.
                tb_edit_project_date.Text = String.Empty
            End If
            ' Retail Project
            For i = 0 To lst_project_types.Items.Count - 1
                If CInt(lst_project_types.Items(i).Value) = this_item.project_type Then
                    lst_project_types.Items(i).Selected = True
                    Exit For
                End If
            Next
            ' Retailers
            For i = 0 To lst_retailers.Items.Count - 1
                If CInt(lst_retailers.Items(i).Value) = this_item.retailer_id Then
                    lst_retailers.Items(i).Selected = True
                    Exit For
                End If
            Next
            If Not IsDate(hf_native_lock_timestamp.Value) Then hf_native_lock_timestamp.Value = locked_timestamp
            ' Initiate audit
            If save_mode = 2 Then
                ' Initiate auditing
                Dim this_events_controller As New events_controller
                this_events_controller.prepare_save_controller(this_item.audit_dataset, e)
            End If
        End If
    End Sub
    Private Sub btn_edit_project_save_Click(sender As Object, e As System.EventArgs) Handles btn_edit_project_save.Click
        Dim this_item As New your_project(item_id, False)
        ' Check if the item can be saved we have a lock timestamp, native lock timestamp, user ids match and timestamps match – otherwise drop claims
        Dim save_permitted As Boolean = False
        Dim this_unique_id = Guid.NewGuid().ToString()
        If save_mode = 2 Then
            ' A save is allowed only when the record's lock stamp and the page's hidden stamp are
            ' both dates and match to the second. The record's lock user must also be the session
            ' user, whose session key is held in Application("user_session_id"). For example,
            ' 10:15:30 against 10:15:30 gives 0 and is allowed, while 10:15:30 against 10:15:29
            ' gives 1 and is denied.
            If IsDate(this_item.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) = True Then
                Dim datediff_val = DateDiff(DateInterval.Second, CDate(this_item.lock_timestamp), CDate(hf_native_lock_timestamp.Value))
                If datediff_val = 0 And this_item.lock_user_id = Session(Application("user_session_id")) Then
                    save_permitted = True
                    ' Update lock stamp
                    Dim this_timestamp As Date = Now
                    hf_native_lock_timestamp.Value = this_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                    this_item.lock_timestamp = this_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                    this_item.Save()
                End If
            End If
        Else
            ' Add and view modes skip the lock check entirely.
            save_permitted = True
        End If
        form_error = False
        If Page.IsValid = False Then
            form_error = True
        End If
        ' Reload item from database
        Dim live_item As New your_project(item_id, True)
        If Not form_error Then
            If save_permitted Then
                With live_item
                    .redundant_record = live_item.redundant_record
                    .active = Convert.ToInt32(cb_edit_project_active.Checked)
                    .project_type = lst_project_types.SelectedValue.ToString
                    .retailer_id = lst_retailers.SelectedValue.ToString
                    .brief = tb_edit_project_brief.Text.Trim
                    If IsDate(tb_edit_project_date.Text.Trim) Then
                        ' The date is shown as dd/MM/yyyy and stored as yyyy-MM-dd. Text that is
                        ' not a date stores an empty string.
                        .project_date = CDate(tb_edit_project_date.Text.Trim).ToString("yyyy-MM-dd")
                    Else
                        .project_date = ""
                    End If
                    ' A hard save releases the lock.
                    .lock_timestamp = ""
                    .lock_user_id = 0
                End With
                ' Re-assemble audit stuff
                live_item.refresh_audit_dataset()
                ' Save via save controller
                Dim this_res As Integer = 0 'Execute
                Dim this_events_controller As New events_controller
                this_events_controller.action_save_controller(this_res, live_item.audit_dataset, e)
            Else
                Dim this_user_id As Integer = live_item.lock_user_id
                Dim this_user As New user_base(this_user_id, False)
                Dim this_user_details As String = this_user.screen_name & If(IsDate(live_item.lock_timestamp), " (on " & CDate(live_item.lock_timestamp).ToString("dd/MM/yyyy") & " at " & CDate(live_item.lock_timestamp).ToString("HH:mm:ss") & ")", "")
                ' Save denied
                Dim this_events_controller As New events_controller
                this_events_controller.edit_save_denied_click(this_user_details, e)
            End If
        End If
        ' If the model state returns errors and the user has not endeavoured to save the data, return to form, check the error profile
        If form_error = True Then
            Dim jscript As StringBuilder = New StringBuilder()
            jscript.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ScriptManager.RegisterStartupScript(pnl_edit, pnl_edit.GetType(), "show_error", jscript.ToString(), True)
        End If

    End Sub
    Private Sub btn_edit_project_delete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_edit_project_delete.Click
    End Sub
    ''' <summary>
    ''' Runs when a click removes the form and at the end of every request, after rendering. It saves
    ''' only in the form the user moved away from through a tab or a numbered control, then always
    ''' detaches the response handler added in Page_Init.
    ''' </summary>
    Private Sub Page_Unload(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Unload
        Try
        ' Larger event cycle is completed and we now need to release the event subscriptions
        ' Reload item from database in order to check for lock status
        Dim live_item As New your_project(item_id, False)
        ' Test for post back control ID
        Dim save_silent_mode = False
        Dim this_control_info As String = getPostBackControlID()
        ' The control's ID decides whether leaving the form saves silently. A one-character ID
        ' counts, and so does an ID of exactly two underscore-separated parts whose second part is
        ' numeric. For example, "x" and "tab_3" trigger a silent save, while
        ' "btn_edit_project_save" splits into four parts and does not.
        If this_control_info.Length = 1 Then
            save_silent_mode = True
        End If
        If Not save_silent_mode Then
            Dim this_array() As String = this_control_info.Split("_")
            If this_array.Count = 2 Then
                If IsNumeric(this_array(1)) Then
                    save_silent_mode = True
                End If
            End If
        End If
        ' "bl_tabs" splits into two parts, but "tabs" is not numeric, so it arrives here with
        ' save_silent_mode False. That gives a soft save (result 1) that keeps the lock, not a
        ' silent one that releases it.
        If (this_control_info = "bl_tabs" Or save_silent_mode) And Context.Items("edit_form_shown") Is Nothing Then
            ' Check if the item can be saved we have a lock timestamp, native lock timestamp, user ids match and timestamps match – otherwise drop claims
            Dim save_permitted As Boolean = False
            Dim this_unique_id = Guid.NewGuid().ToString()
            If save_mode = 2 Then
                If IsDate(live_item.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) = True Then
                    Dim datediff_val = DateDiff(DateInterval.Second, CDate(live_item.lock_timestamp), CDate(hf_native_lock_timestamp.Value))
                    If datediff_val = 0 And live_item.lock_user_id = Session(Application("user_session_id")) Then
                        save_permitted = True
                        ' Update lock stamp
                        Dim this_timestamp As Date = Now
                        hf_native_lock_timestamp.Value = this_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                        live_item.lock_timestamp = this_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                        live_item.Save()
                    End If
                End If
            Else
                save_permitted = True
            End If
            form_error = False
            ' If the user clicks the revert button the retailer fields are emtpy, so here we shall recreate the model state
            Dim revert_item As New your_project(item_id, True)
            ' The "0" value is the please-choose item, so a placeholder selection saves no field
            ' values.
            If lst_project_types.SelectedValue = "0" Or lst_retailers.SelectedValue = "0" Then form_error = True
            If Not form_error Then
                If save_permitted Then
                    With revert_item
                        .redundant_record = revert_item.redundant_record
                        .active = Convert.ToInt32(cb_edit_project_active.Checked)
                        .project_type = lst_project_types.SelectedValue.ToString
                        .retailer_id = lst_retailers.SelectedValue.ToString
                        .brief = tb_edit_project_brief.Text.Trim
                        If IsDate(tb_edit_project_date.Text.Trim) Then
                            .project_date = CDate(tb_edit_project_date.Text.Trim).ToString("yyyy-MM-dd")
                        Else
                            .project_date = ""
                        End If
                        ' A silent save releases the lock. A soft save keeps the current lock user
                        ' and the stamp refreshed above.
                        If save_silent_mode Then
                            .lock_timestamp = ""
                            .lock_user_id = 0
                        Else
                            .lock_timestamp = If(IsDate(live_item.lock_timestamp), CDate(live_item.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss"), live_item.lock_timestamp)
                            .lock_user_id = live_item.lock_user_id
                        End If
                    End With
                    ' Re-assemble audit stuff
                    revert_item.refresh_audit_dataset()
                    Dim this_res As Integer
                    If save_silent_mode Then
                        this_res = 2 'Silent
                    Else
                        this_res = 1 'Soft
                    End If
                    ' Save via save controller but flag silent mode...
                    Dim this_events_controller As New events_controller
                    this_events_controller.action_save_controller(this_res, revert_item.audit_dataset, e)
                    ' After saving, the audit is cleared and the controller is given the lock
                    ' stamp just written.
                    this_events_controller.clear_audit(Nothing, e)
                    this_events_controller.lock_timestamp_update(revert_item.lock_timestamp, e)
                End If
            ElseIf save_permitted Then
                ' This avoids the item still being locked by this user from a previous save attempt
                With revert_item
                    If save_silent_mode Then
                        .lock_timestamp = ""
                        .lock_user_id = 0
                    Else
                        .lock_timestamp = If(IsDate(live_item.lock_timestamp), CDate(live_item.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss"), live_item.lock_timestamp)
                        .lock_user_id = live_item.lock_user_id
                    End If
                    .Save()
                End With
            End If
        End If
        Finally
        RemoveHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event
        End Try
    End Sub
    ''' <summary>
    ''' The response handler receives the save result boxed in sender. True writes the form values
    ''' and the lock fields; False writes only the lock fields.
    ''' </summary>
    Private Sub external_save_controller_response_event(ByVal save_silent_mode As Integer, ByVal sender As Object, ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        ' CType throws if sender is not a Boolean.
        Dim boolean_result = CType(sender, Boolean)
        Dim this_events_controller As New events_controller
        Dim this_item_id As String = item_id.ToString
        Dim live_item As New your_project(item_id, True)
        If boolean_result Then
            ' Retrieve the values for the retailer list
            With live_item
                .redundant_record = live_item.redundant_record
                .active = Convert.ToInt32(cb_edit_project_active.Checked)
                .project_type = lst_project_types.SelectedValue.ToString
                .retailer_id = lst_retailers.SelectedValue.ToString
                .brief = tb_edit_project_brief.Text.Trim
                If IsDate(tb_edit_project_date.Text.Trim) Then
                    .project_date = CDate(tb_edit_project_date.Text.Trim).ToString("yyyy-MM-dd")
                Else
                    .project_date = ""
                End If
                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else
                    .lock_timestamp = CDate(live_item.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = live_item.lock_user_id
                End If
            End With
            live_item.Save()
            ' Here the commands must repair the system_state and model_state to match one another, again we are being
            ' mindful of the potential for values also being taken from _session
            If save_silent_mode = 0 Then
                '' Command repair the system and model states after a hard save
                If save_mode = 1 Then this_events_controller.add_save_click(this_item_id, e)
                If save_mode = 2 Then this_events_controller.edit_save_click(this_item_id, e)
            End If
        Else
            With live_item
                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else
                    .lock_timestamp = CDate(live_item.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = live_item.lock_user_id
                End If
            End With
            live_item.Save()
            If save_silent_mode = 0 Then
                '' Command repair the system and model states after a hard save
                this_events_controller.no_changes_saved_click(this_item_id, e)
            End If
        End If
    End Sub
    ''' <summary>
    ''' __EVENTTARGET is checked first, then the form keys, where the first Button or ImageButton
    ''' found is taken. If no control is found, ctrl.ID throws and "auto" is returned; that is four
    ''' characters and does not trigger a silent save.
    ''' </summary>
    Private Function getPostBackControlID() As String
        Try
            Dim ctrl As Control = Nothing
            'first we will check the "__EVENTTARGET" because if post back made by
            'the controls which used "_doPostBack" function also 
            'the contorl will registered here
            Dim ctrlName As String = Page.Request.Params("__EVENTTARGET")
            If (ctrlName IsNot Nothing AndAlso ctrlName <> String.Empty) Then
                ctrl = Page.FindControl(ctrlName)
            Else
                Dim controlName As String = String.Empty
                Dim foundControl As Control = Nothing

                'if the control is not used "_doPostBack" function
                'the we have to itereate the form control
                'that found in the Request.form
                'final we will have the last clicked clontrl id in the ctrlname variable 
                Dim ctl As String
                For Each ctl In Page.Request.Form
                    'handle ImageButton they having an additional "quirk"
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ' An ImageButton posts its name with ".x" and ".y" appended, so the
                        ' two-character suffix is stripped before lookup.
                        controlName = ctl.Substring(0, ctl.Length - 2)
                        foundControl = Page.FindControl(controlName)
                    Else
                        foundControl = Page.FindControl(ctl)
                    End If
                    'we start to iterate on the form controls, but please notice that
                    'we have to stop the iteration as soon as we find the control
                    'or all the object model will fill in the ctl variable and in this case the 
                    'last control on the form (in the object model)not the clicked control!
                    If TypeOf foundControl Is Button OrElse TypeOf foundControl Is ImageButton Then
                        ctrl = foundControl
                        Exit For
                    End If
                Next
            End If
            Return ctrl.ID
        Catch ex As Exception
            Return "auto"
        End Try
    End Function
End Class
