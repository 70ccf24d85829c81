' Edits or adds one user record in a web form. Page_Init fills the user type and retailer lists
' and the fields from the stored user. The save button checks lock ownership and validation, and
' the unload step repeats that work when the form is left by a tab or a modal control. Saving goes
' through events_controller: the user's audit dataset is handed over, and the answer comes back
' through a shared event whose handler writes the record, releases or keeps the lock and, when
' adding, emails an activation link. The handler is attached in Page_Init, detached in
' Page_Unload, and ignores raises whose HttpContext is not its own.
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports System.Web.UI

''' <summary>
''' Each handler reloads the user from item_id instead of keeping the record between requests.
''' </summary>
Public Class user_edit
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' The save and unload steps reset it to False and then set it True on any failed check; True
    ''' makes the save click show the error popup.
    ''' </summary>
    Private _form_error As Boolean
    Public Property form_error() As Boolean
        Get
            Return _form_error
        End Get
        Set(ByVal value As Boolean)
            _form_error = value
        End Set
    End Property

    ''' <summary>
    ''' When the record loaded for this key has ID 0, Page_Init and Revert hide the host panel
    ''' instead of filling the form.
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

    Private _company_id As String
    Public Property company_id() As String
        Get
            Return _company_id
        End Get
        Set(ByVal value As String)
            _company_id = value
        End Set
    End Property

    ''' <summary>
    ''' Seeds hf_native_lock_timestamp, the form's copy of the lock time that is compared with the
    ''' stored lock on save. It is copied only when the hidden field does not already hold a
    ''' parseable date.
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
    ''' 1 means add and 2 means edit. In the lock checks, any value other than 2 takes the add
    ''' branch, and setup_buttons leaves the buttons unchanged for it.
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

    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' The event belongs to the events_controller type, so this instance stays subscribed until
        ' Page_Unload removes it. The Context check in the handler skips raises from other
        ' requests.
        AddHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event

        ' REVERT LISTS
        Me.lst_user_types.Items.Clear()
        Me.lst_retailers.Items.Clear()
        ' USER TYPES
        Dim var_user_type_collection As New user_type_collection
        var_user_type_collection.get_all_index_items()
        lst_user_types.DataSource = var_user_type_collection
        lst_user_types.DataBind()
        ' The value "0" entries are inserted after DataBind, so binding cannot drop them and they
        ' sit at index 0. The lists are cleared first on every Init, so items never pile up across
        ' postbacks.
        Dim var_user_type_not_selected_li As New System.Web.UI.WebControls.ListItem
        var_user_type_not_selected_li.Value = "0"
        var_user_type_not_selected_li.Text = "Please choose …"
        lst_user_types.Items.Insert(0, var_user_type_not_selected_li)
        ' RETAILERS
        Dim var_retailer_collection As New retailer_collection
        var_retailer_collection.get_all_index_items()
        lst_retailers.DataSource = var_retailer_collection
        lst_retailers.DataBind()
        Dim var_retailer_not_selected_li As New System.Web.UI.WebControls.ListItem
        var_retailer_not_selected_li.Value = "0"
        var_retailer_not_selected_li.Text = "Not Applicable"
        lst_retailers.Items.Insert(0, var_retailer_not_selected_li)

        '.... on load, read the data into the controls ....
        If IsNumeric(Item_id) Then
            ' Item_id is an Integer, so the IsNumeric test always passes; what decides the branch
            ' is whether the loaded user has a nonzero ID.
            Dim var_user_base As New user_base(Item_id, True)
            If var_user_base.ID <> 0 Then

                ' active
                cb_edit_user_active.Checked = Convert.ToInt16(var_user_base.active)

                ' first name
                tb_edit_user_first_name.Text = var_user_base.first_name

                ' email address
                tb_edit_user_email_address.Text = var_user_base.email

                ' surname
                tb_edit_user_last_name.Text = var_user_base.surname

                ' select the current user type
                Dim var_user_type_top As Integer = lst_user_types.Items.Count - 1
                ' A linear search selects the first item whose Value equals the stored user_type
                ' and then stops. For example, user_type 3 selects the item with Value "3". If
                ' nothing matches, nothing is selected. CInt throws if any Value is not numeric.
                For var_index As Integer = 0 To var_user_type_top
                    If CInt(lst_user_types.Items(var_index).Value) = var_user_base.user_type Then
                        lst_user_types.Items(var_index).Selected = True
                        Exit For
                    End If
                Next var_index

                ' select the current retailer id
                Dim var_retailer_type_top As Integer = lst_retailers.Items.Count - 1
                ' The same search for retailer_id. A user with retailer_id 0 matches the "Not
                ' Applicable" entry at index 0.
                For var_index As Integer = 0 To var_retailer_type_top
                    If CInt(lst_retailers.Items(var_index).Value) = var_user_base.retailer_id Then
                        lst_retailers.Items(var_index).Selected = True
                        Exit For
                    End If
                Next var_index

                ' password state
                Dim var_password_state As String = String.Empty
                Select Case save_mode
                    Case 1 ' add
                        var_password_state = "CREATION PENDING"
                    Case 2 ' edit
                        ' A reset_token that is blank after Trim counts as a set password; any
                        ' other token means a reset is outstanding.
                        If var_user_base.reset_token.Trim.Length = 0 Then
                            var_password_state = "SET"
                        Else
                            var_password_state = "RESET PENDING"
                        End If
                End Select
                lbl_password_state.Text = var_password_state

                ' hidden field native lock timestamp
                If Not IsDate(hf_native_lock_timestamp.Value) Then
                    hf_native_lock_timestamp.Value = locked_timestamp
                End If

                ' set up stage data for save controller
                If save_mode = 2 Then
                    Dim var_events_controller As New events_controller
                    ' Only edit mode stages the loaded audit dataset with the save controller; add
                    ' mode stages nothing.
                    var_events_controller.prepare_save_controller(var_user_base.audit_dataset, e)
                End If

                ' Buttons are set up only when a user was found; the hidden-panel path leaves them
                ' as declared.
                setup_buttons()
            Else
                Dim var_panel_access As System.Web.UI.WebControls.Panel
                ' Looks up a control by the parent's own ID through the parent's FindControl and
                ' hides it. DirectCast requires that control to be a Panel.
                var_panel_access = DirectCast(Me.Parent.FindControl(Me.Parent.ID), System.Web.UI.WebControls.Panel)
                var_panel_access.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Add mode shows Cancel, labels the save button Add and hides Delete. Edit mode hides Cancel,
    ''' labels it Close and shows Delete.
    ''' </summary>
    Public Sub setup_buttons()
        Select Case save_mode
            Case 1 ' add
                btn_cancel_add.Visible = True
                btn_edit_user_save.Text = "Add"
                btn_edit_user_delete.Visible = False
            Case 2 ' edit
                btn_cancel_add.Visible = False
                btn_edit_user_save.Text = "Close"
                btn_edit_user_delete.Visible = True
        End Select
    End Sub

    Private Sub btn_cancel_add_Click(sender As Object, e As EventArgs) Handles btn_cancel_add.Click
        Dim var_events_controller As New events_controller
        ' Cancelling an add writes nothing here; the item id is handed to events_controller as
        ' text.
        Dim var_panel_access_item_id As String = Item_id.ToString
        var_events_controller.add_cancel_click(var_panel_access_item_id, e)
    End Sub

    ''' <summary>
    ''' Drops unsaved edits by rebuilding both lists and reloading every field from the store, in
    ''' the same steps as Page_Init. Unlike Init, it does not call setup_buttons. The hidden lock
    ''' timestamp is kept whenever it already holds a date, so reverting leaves lock ownership
    ''' unchanged.
    ''' </summary>
    Private Sub btn_edit_user_revert_Click(sender As Object, e As EventArgs) Handles btn_edit_user_revert.Click

        ' REVERT LISTS
        Me.lst_user_types.Items.Clear()
        Me.lst_retailers.Items.Clear()
        Me.lst_user_types.ClearSelection()
        Me.lst_retailers.ClearSelection()
        ' USER TYPES
        Dim var_user_type_collection As New user_type_collection
        var_user_type_collection.get_all_index_items()
        lst_user_types.DataSource = var_user_type_collection
        lst_user_types.DataBind()
        Dim var_user_type_not_selected_li As New System.Web.UI.WebControls.ListItem
        var_user_type_not_selected_li.Value = "0"
        var_user_type_not_selected_li.Text = "Please choose …"
        lst_user_types.Items.Insert(0, var_user_type_not_selected_li)
        ' RETAILERS
        Dim var_retailer_collection As New retailer_collection
        var_retailer_collection.get_all_index_items()
        lst_retailers.DataSource = var_retailer_collection
        lst_retailers.DataBind()
        Dim var_retailer_not_selected_li As New System.Web.UI.WebControls.ListItem
        var_retailer_not_selected_li.Value = "0"
        var_retailer_not_selected_li.Text = "Not Applicable"
        lst_retailers.Items.Insert(0, var_retailer_not_selected_li)

        Dim var_user_base As New user_base(item_id, True)
        If var_user_base.ID <> 0 Then

            ' active
            cb_edit_user_active.Checked = Convert.ToInt16(var_user_base.active)

            ' first name
            tb_edit_user_first_name.Text = var_user_base.first_name

            ' email address
            tb_edit_user_email_address.Text = var_user_base.email

            ' surname
            tb_edit_user_last_name.Text = var_user_base.surname

            ' select the current user type
            Dim var_user_type_top As Integer = lst_user_types.Items.Count - 1
            For var_index As Integer = 0 To var_user_type_top
                If CInt(lst_user_types.Items(var_index).Value) = var_user_base.user_type Then
                    lst_user_types.Items(var_index).Selected = True
                    Exit For
                End If
            Next var_index

            ' select the current retailer id
            Dim var_retailer_type_top As Integer = lst_retailers.Items.Count - 1
            For var_index As Integer = 0 To var_retailer_type_top
                If CInt(lst_retailers.Items(var_index).Value) = var_user_base.retailer_id Then
                    lst_retailers.Items(var_index).Selected = True
                    Exit For
                End If
            Next var_index

            ' password state
            Dim var_password_state As String = String.Empty
            Select Case save_mode
                Case 1 ' add
                    var_password_state = "CREATION PENDING"
                Case 2 ' edit
                    If var_user_base.reset_token.Trim.Length = 0 Then
                        var_password_state = "SET"
                    Else
                        var_password_state = "RESET PENDING"
                    End If
            End Select
            lbl_password_state.Text = var_password_state

            ' hidden field native lock timestamp
            If Not IsDate(hf_native_lock_timestamp.Value) Then
                hf_native_lock_timestamp.Value = locked_timestamp
            End If

            ' set up stage data for save controller
            If save_mode = 2 Then
                ' Stages the freshly reloaded audit dataset again, so the staged data matches the
                ' reverted form.
                Dim var_events_controller As New events_controller
                var_events_controller.prepare_save_controller(var_user_base.audit_dataset, e)
            End If

        Else
            Dim var_panel_access As System.Web.UI.WebControls.Panel
            var_panel_access = DirectCast(Me.Parent.FindControl(Me.Parent.ID), System.Web.UI.WebControls.Panel)
            var_panel_access.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Order matters here. The lock check and timestamp refresh run first, then validation, then
    ''' the working copy is loaded, so the copy already carries the refreshed lock time. The
    ''' record's fields are written only through events_controller, not here.
    ''' </summary>
    Private Sub btn_edit_user_save_Click(sender As Object, e As EventArgs) Handles btn_edit_user_save.Click
        ' load user base object
        Dim var_user_base As New user_base(Item_id, False)

        ' initialise lock owner path for edit save
        Dim var_lock_owner As Boolean = False

        ' generate random password reset token
        Dim var_uuid As String = Guid.NewGuid.ToString()

        If save_mode = 2 Then ' edit
            ' Both timestamps must parse as dates, or the user is treated as not owning the lock.
            ' The non-short-circuit And evaluates both tests.
            If IsDate(var_user_base.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                ' DateDiff counts whole seconds and must be 0, so the stored lock and the hidden
                ' copy must name the same second. Both sides are written in the yyyy-MM-dd
                ' HH:mm:ss format, so two copies of one write compare equal, while a lock taken
                ' again later differs.
                Dim var_lock_timestamps_match As Boolean = (DateDiff(DateInterval.Second, CDate(var_user_base.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0)
                ' The session key itself is held in Application("user_session_id"); the session
                ' value under that key is what lock_user_id must equal.
                Dim var_logged_in_user_session_id = Session.Item(Application("user_session_id"))
                Dim var_lock_is_owned_by_user As Boolean = (var_user_base.lock_user_id = var_logged_in_user_session_id)
                If var_lock_timestamps_match And var_lock_is_owned_by_user Then
                    ' we own the current lock
                    var_lock_owner = True
                    ' refresh native lock timestamp
                    Dim var_now As DateTime = Now()
                    ' One Now value, cut to the second, goes to both the hidden field and the
                    ' stored record, so the next comparison still finds them equal. Save persists
                    ' it before validation runs.
                    hf_native_lock_timestamp.Value = var_now.ToString("yyyy-MM-dd HH:mm:ss")
                    ' refresh native lock timestamp on parent collection
                    var_user_base.lock_timestamp = var_now.ToString("yyyy-MM-dd HH:mm:ss")
                    var_user_base.Save()
                End If
            End If

        Else ' add
            ' Adding never checks a lock.
            var_lock_owner = True

        End If ' save mode

        '.... perform form validation ....
        ' reset form error
        form_error = False

        ' are the customvalidators okay?
        If Me.Page.IsValid = False Then
            ' Any declared validator failing blocks the save and leads to the popup at the end.
            form_error = True
        End If

        ' create a working copy of user base
        Dim var_working_user_base As New user_base(Item_id, True)

        ' check duplicate email doesn't exist
        If Not form_error Then
            ' check duplicate email registration in active user group minus working instance
            Dim var_email_address_duplicate_count As Integer = var_working_user_base.email_address_duplicate_count(tb_edit_user_email_address.Text.Trim, var_working_user_base.ID)

            ' The count excludes the working user's own ID, so keeping one's own email is not a
            ' duplicate.
            If var_email_address_duplicate_count <> 0 Then
                form_error = True

                ' A dynamic validator with IsValid False is added so its message appears among the
                ' "form_group" errors. custom_val_email is also set invalid to mark the email
                ' field itself.
                Dim var_custom_validator As New System.Web.UI.WebControls.CustomValidator
                With var_custom_validator
                    .IsValid = False
                    .ErrorMessage = "Email address is already used by another person"
                    .ValidationGroup = "form_group"
                End With

                ' add custom validator to validators collection
                Page.Validators.Add(var_custom_validator)

                ' add error indication to custom control
                custom_val_email.IsValid = False
            End If
        End If

        ' validation pass, save changes
        If Not form_error Then
            If var_lock_owner = True Then
                ' Text fields are copied trimmed. SelectedValue goes through CInt, so the
                ' placeholders give user_type 0 and retailer_id 0.
                With var_working_user_base
                    .active = Convert.ToInt32(cb_edit_user_active.Checked)
                    .first_name = tb_edit_user_first_name.Text.Trim
                    .surname = tb_edit_user_last_name.Text.Trim
                    .email = tb_edit_user_email_address.Text.Trim
                    .user_type = CInt(lst_user_types.SelectedValue.ToString)
                    .retailer_id = CInt(lst_retailers.SelectedValue.ToString)
                    ' New users get a GUID reset token, an empty reset request time, and an empty
                    ' password and salt.
                    If save_mode = 1 Then ' add
                        .reset_token = var_uuid
                        .reset_request_timestamp = String.Empty
                        ' issue dummy password to stave off security complaints
                        .password = ""
                        .salt = ""
                    End If
                    ' A save from this button always releases the lock in the data handed to the
                    ' controller.
                    .lock_timestamp = ""
                    .lock_user_id = 0
                End With

                ' refresh working instance audit dataset ready for live save compare
                var_working_user_base.refresh_audit_dataset()

                ' hold a background check on the modification silently
                Dim var_save_silent_mode As Integer = 0 ' background check and save
                Dim var_save_controller As New events_controller
                ' The response handler treats silent mode 0 as a button save: it releases the lock
                ' and then reports the add or edit save.
                var_save_controller.action_save_controller(var_save_silent_mode, var_working_user_base.audit_dataset, e)
                ' Leaves before the error-popup step, which only applies when form_error is True.
                Exit Sub
            Else
                ' someone else owns the lock
                Dim var_working_user_base_current_lock_owner As New user_base(var_working_user_base.lock_user_id, False)
                ' Loads the lock holder by lock_user_id to name them. The text is screen_name
                ' followed by " (on dd/MM/yyyy at HH:mm:ss)" only when the stored lock time parses
                ' as a date; otherwise it is just the name.
                Dim var_current_lock_owner_info As String = var_working_user_base_current_lock_owner.screen_name & If(IsDate(var_working_user_base.lock_timestamp), " (on " & CDate(var_working_user_base.lock_timestamp).ToString("dd/MM/yyyy") & " at " & CDate(var_working_user_base.lock_timestamp).ToString("HH:mm:ss") & ")", "")
                Dim var_save_controller As New events_controller
                ' A denied save writes nothing; the controller is only told who holds the lock.
                var_save_controller.edit_save_denied_click(var_current_lock_owner_info, e)
            End If
        End If

        ' validation fail, display error panel
        If form_error Then

            Dim var_js_string = New System.Text.StringBuilder()
            var_js_string.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ' Registering on pnl_user_edit with the key "show_error" makes the script run when the
            ' page or partial update loads, revealing div_error_popup. A second registration of
            ' that key in one request does not run it again.
            System.Web.UI.ScriptManager.RegisterStartupScript(pnl_user_edit, pnl_user_edit.GetType, "show_error", var_js_string.ToString, True)

        End If
    End Sub

    Private Sub btn_edit_user_delete_Click(sender As Object, e As EventArgs) Handles btn_edit_user_delete.Click
        ' Cleared first so that a user who is not found leaves no earlier name in the label.
        lbl_delete_confirmation_user_name.Text = String.Empty

        ' load user base object
        Dim var_user_base As New user_base(item_id, False)

        If var_user_base.ID <> 0 Then
            ' The screen name is HTML-encoded before it goes into the label.
            lbl_delete_confirmation_user_name.Text = Server.HtmlEncode(var_user_base.screen_name)
            pnl_confirm_delete_user.Visible = True
        End If
    End Sub

    Private Sub btn_delete_confirmation_delete_user_Click(sender As Object, e As EventArgs) Handles btn_delete_confirmation_delete_user.Click

        ' load user base object
        Dim var_user_base As New user_base(Item_id, False)

        If var_user_base.ID <> 0 Then

            ' Read before delete() so the name can still be passed to edit_delete_click after the
            ' record is gone.
            Dim var_user_screen_name As String = var_user_base.screen_name

            Dim var_events_controller As New events_controller
            var_user_base.delete()

            ' clear down confirmation panel
            pnl_confirm_delete_user.Visible = False

            ' transfer focus from access panel to index panel
            var_events_controller.edit_delete_click(var_user_screen_name, e)

        End If

    End Sub

    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        ' Try/Finally makes RemoveHandler run even when this leave-time save throws. Without it,
        ' the shared event would keep calling this finished instance.
        Try
        ' trigger save controller save or closure (in event code unknown)

        ' load user base object
        Dim var_user_base As New user_base(item_id, False)

        ' initialise lock owner path for edit save
        Dim var_lock_owner As Boolean = False

        ' Returns "auto" when no posting control can be found.
        Dim var_post_back_control_id As String = getPostBackControlID()

        ' A postback counts as a modal control when the control ID is exactly one character long
        ' or has the form name_number. For example, "rb_2" splits into {"rb","2"} and counts.
        ' "btn_edit_user_save" splits into four parts and does not, and "auto" has no underscore
        ' and does not.
        Dim var_modal_close_control_postback As Boolean = False
        ' check for modal radio postbacks
        If var_post_back_control_id.Length = 1 Then
            var_modal_close_control_postback = True
        End If
        If var_modal_close_control_postback = False Then
            Dim var_control_id_array() As String = var_post_back_control_id.Split("_"c)
            If var_control_id_array.Count = 2 Then
                If IsNumeric(var_control_id_array(1)) Then
                    var_modal_close_control_postback = True
                End If
            End If
        End If

        ' check for tab postbacks or modal close button postbacks, in the form being left
        If (var_post_back_control_id = "bl_tabs" Or var_modal_close_control_postback = True) And Context.Items("edit_form_shown") Is Nothing Then

            ' generate random password reset token
            Dim var_uuid As String = Guid.NewGuid.ToString()

            ' This block runs only when the form is left by the tab list "bl_tabs" or by a modal
            ' control, and only if nothing put "edit_form_shown" into Context.Items during this
            ' request. Otherwise unload writes nothing. The lock check is the same as in the save
            ' click.
            If save_mode = 2 Then ' edit
                If IsDate(var_user_base.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                    Dim var_lock_timestamps_match As Boolean = (DateDiff(DateInterval.Second, CDate(var_user_base.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0)
                    Dim var_logged_in_user_session_id = Session.Item(Application("user_session_id"))
                    Dim var_lock_is_owned_by_user As Boolean = (var_user_base.lock_user_id = var_logged_in_user_session_id)
                    If var_lock_timestamps_match And var_lock_is_owned_by_user Then
                        ' we own the current lock
                        var_lock_owner = True
                        ' refresh native lock timestamp
                        Dim var_now As DateTime = Now()
                        hf_native_lock_timestamp.Value = var_now.ToString("yyyy-MM-dd HH:mm:ss")
                        ' refresh native lock timestamp on parent collection
                        var_user_base.lock_timestamp = var_now.ToString("yyyy-MM-dd HH:mm:ss")
                        var_user_base.Save()
                    End If
                End If

            Else ' add
                var_lock_owner = True

            End If ' save mode

            '.... perform form validation ....
            ' reset form error
            form_error = False

            ' create a working copy of user base
            Dim var_working_user_base As New user_base(item_id, True)

            ' check user input
            If tb_edit_user_first_name.Text.Trim.Length = 0 Or tb_edit_user_last_name.Text.Trim.Length = 0 Or tb_edit_user_email_address.Text.Trim.Length = 0 Then
                ' Page validators are not consulted here, so the required-field, format and
                ' duplicate checks are redone by hand. A blank first name, surname or email fails.
                form_error = True
            End If

            If Not form_error Then
                ' The pattern is anchored, so the whole text must match it.
                If Not Regex.Match(tb_edit_user_email_address.Text.Trim, "^\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*$").Success Then
                    form_error = True
                End If
            End If

            ' check duplicate email doesn't exist
            If Not form_error Then
                ' check duplicate email registration in active user group minus working instance
                Dim var_email_address_duplicate_count As Integer = var_working_user_base.email_address_duplicate_count(tb_edit_user_email_address.Text.Trim, var_working_user_base.ID)
                ' issue validation feedback
                If var_email_address_duplicate_count <> 0 Then
                    form_error = True
                End If
            End If

            ' validation pass, save changes
            If Not form_error Then
                ' Passing validation without holding the lock writes nothing.
                If var_lock_owner = True Then
                    With var_working_user_base
                        .active = Convert.ToInt32(cb_edit_user_active.Checked)
                        .first_name = tb_edit_user_first_name.Text.Trim
                        .surname = tb_edit_user_last_name.Text.Trim
                        .email = tb_edit_user_email_address.Text.Trim
                        .user_type = CInt(lst_user_types.SelectedValue.ToString)
                        .retailer_id = CInt(lst_retailers.SelectedValue.ToString)
                        If save_mode = 1 Then ' add
                            .reset_token = var_uuid
                            .reset_request_timestamp = String.Empty
                            ' issue dummy password to stave off security complaints
                            .password = ""
                            .salt = ""
                        End If
                        ' A modal close releases the lock. A tab switch keeps the current lock
                        ' time and holder, so editing can go on.
                        If var_modal_close_control_postback Then ' background check
                            .lock_timestamp = ""
                            .lock_user_id = 0
                        Else ' local dialog control
                            .lock_timestamp = CDate(var_user_base.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                            .lock_user_id = var_user_base.lock_user_id
                        End If
                    End With

                    ' refresh working instance audit dataset ready for live save compare
                    var_working_user_base.refresh_audit_dataset()

                    ' hold a background check on the modification silently
                    Dim var_save_silent_mode As Integer
                    ' Mode 2 asks for a check that closes when nothing changed, and mode 1 asks
                    ' for a check and save. The response handler releases the lock for 2 and keeps
                    ' it for 1.
                    If var_modal_close_control_postback Then
                        var_save_silent_mode = 2 ' background check with close on no change
                    Else
                        var_save_silent_mode = 1 ' background check and save
                    End If

                    Dim var_save_controller As New events_controller
                    var_save_controller.action_save_controller(var_save_silent_mode, var_working_user_base.audit_dataset, e)
                    ' After the save controller call, the staged audit is cleared and the
                    ' controller is given the working copy's lock time, which is empty after a
                    ' modal close.
                    var_save_controller.clear_audit(Nothing, e)
                    var_save_controller.lock_timestamp_update(var_working_user_base.lock_timestamp, e)
                End If

            ElseIf var_lock_owner Then ' validation fail, store the lock state only
                ' Invalid input is not saved. Only the lock fields are written, onto values
                ' freshly loaded from the store, so the form's edits are dropped while the lock is
                ' released or kept as above.
                With var_working_user_base
                    If var_modal_close_control_postback Then
                        .lock_timestamp = ""
                        .lock_user_id = 0
                    Else
                        ' A stored time that does not parse is kept as it is, instead of going
                        ' through CDate.
                        .lock_timestamp = If(IsDate(var_user_base.lock_timestamp), CDate(var_user_base.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss"), var_user_base.lock_timestamp)
                        .lock_user_id = var_user_base.lock_user_id
                    End If
                    .Save()
                End With

            End If ' validation pass save changes
        End If ' modal close or tab click
        Finally
        RemoveHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event
        End Try
    End Sub

    ''' <summary>
    ''' Handles the controller's answer. sender carries a Boolean that says whether to write the
    ''' form's values. save_silent_mode uses the same values this control passes to
    ''' action_save_controller: 0 for the save button, 1 for a tab switch and 2 for a modal close.
    ''' </summary>
    Private Sub external_save_controller_response_event(save_silent_mode As Integer, ByVal sender As Object, ByVal e As System.EventArgs)
        ' The event is shared by all subscribed instances, so an instance whose Context is not the
        ' current request's returns without acting.
        If Context IsNot HttpContext.Current Then Exit Sub
        ' The late-bound conversion throws if sender cannot be turned into a Boolean.
        Dim var_save_changes As Boolean = sender
        Dim var_events_controller As New events_controller

        Dim var_panel_access_item_id As String = Item_id.ToString

        ' Reloads the record and copies the form onto it again, instead of using the unload step's
        ' working copy.
        Dim var_user_base As New user_base(Item_id, True)

        If var_save_changes Then

            Dim var_uuid As String
            Dim var_guid As System.Guid = System.Guid.NewGuid()
            var_uuid = var_guid.ToString

            ' resave changes
            With var_user_base
                .active = Convert.ToInt32(cb_edit_user_active.Checked)
                .first_name = tb_edit_user_first_name.Text.Trim
                .surname = tb_edit_user_last_name.Text.Trim
                .email = tb_edit_user_email_address.Text.Trim
                .user_type = CInt(lst_user_types.SelectedValue.ToString)
                .retailer_id = CInt(lst_retailers.SelectedValue.ToString)
                If save_mode = 1 Then ' add
                    ' Adds also set generic_user to 0.
                    .generic_user = 0
                    .reset_token = var_uuid
                    .reset_request_timestamp = String.Empty
                    ' issue dummy password to stave off security complaints
                    .password = ""
                    .salt = ""
                End If
                ' Modes 0 and 2 release the lock. Any other mode keeps the stored time, which
                ' CDate requires to be a date.
                If save_silent_mode = 0 Or save_silent_mode = 2 Then ' background check or background save
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else ' local dialog control
                    .lock_timestamp = CDate(var_user_base.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = var_user_base.lock_user_id
                End If
            End With

            ' The record is written here, once, for both adds and edits.
            var_user_base.Save()

            ' issue access notice to new user
            If save_mode = 1 Then ' prevent this portion from executing as soon as the form has been closed
                ' Errors from loading the actioning user, building the email or sending it are
                ' caught and dropped, so a failed email never undoes the save above.
                Try
                    Dim var_session_actioned_by_user_id = Session.Item(Application("user_session_id"))

                    ' The actioning user is loaded from the session value so they can be named in
                    ' the email.
                    Dim var_actioned_by_user As New user_base(var_session_actioned_by_user_id, False)

                    Dim var_access_url_suffix As String = String.Empty

                    ' establish introduction email
                    Dim var_email As New emailer

                    ' User types 1 and 4 get the main-system template and type 3 the
                    ' marketing-library one. Any other type builds no body, but the send is still
                    ' attempted. Each template gets three values in order: the new user's full
                    ' name, the actioning user's screen name and the link carrying the reset
                    ' token.
                    Select Case CInt(lst_user_types.SelectedValue.ToString)
                        Case 1, 4 ' main system
                            ' A GUID string holds only hex digits and hyphens, so HtmlEncode
                            ' leaves the token unchanged. It is the same token saved on the record
                            ' above.
                            var_access_url_suffix = "https://www.portal.example/login/?vm=1&rt=" & Server.HtmlEncode(var_uuid).ToString
                            Dim var_replacements() As String = {tb_edit_user_first_name.Text.Trim & " " & tb_edit_user_last_name.Text.Trim, var_actioned_by_user.screen_name, var_access_url_suffix}
                            var_email.construct_email_body_main_system_account_activation(Server.MapPath("/email_templates/account_activation_main_system.html"), var_replacements)
                        Case 3 ' marketing library
                            var_access_url_suffix = "https://images.portal.example/login/?vm=1&rt=" & Server.HtmlEncode(var_uuid).ToString
                            Dim var_replacements() As String = {tb_edit_user_first_name.Text.Trim & " " & tb_edit_user_last_name.Text.Trim, var_actioned_by_user.screen_name, var_access_url_suffix}
                            var_email.construct_email_body_marketing_library_account_activation(Server.MapPath("/email_templates/account_activation_marketing_library.html"), var_replacements)
                    End Select

                    var_email.recipients = tb_edit_user_email_address.Text.Trim

                    Try
                        var_email.send_email(0)
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                End Try
            End If ' save mode


            ' Only the save-button mode reports back to the controller; modes 1 and 2 finish
            ' without a report.
            If save_silent_mode = 0 Then ' background check
                If save_mode = 1 Then
                    var_events_controller.add_save_click(var_panel_access_item_id, e)
                ElseIf save_mode = 2 Then
                    var_events_controller.edit_save_click(var_panel_access_item_id, e)
                End If
            End If

        Else

            ' no changes modified unlock panel access entry
            With var_user_base
                ' With no changes, the form values are not written. Only the lock is released or
                ' kept by the same rule, then saved.
                If save_silent_mode = 0 Or save_silent_mode = 2 Then ' background check or background save
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else ' local dialog control
                    .lock_timestamp = CDate(var_user_base.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = var_user_base.lock_user_id
                End If
            End With

            var_user_base.Save()

            ' As with a save, only mode 0 tells the controller the outcome.
            If save_silent_mode = 0 Then ' background check
                var_events_controller.no_changes_saved_click(var_panel_access_item_id, e)
            End If

        End If

    End Sub


    ''' <summary>
    ''' Finds the ID of the control that posted. For script-driven postbacks, __EVENTTARGET names
    ''' it. Otherwise the posted form keys are scanned for the first Button or ImageButton.
    ''' </summary>
    Private Function getPostBackControlID() As String
        ' provides the control ID that caused the postback
        Dim var_control As Control = Nothing
        Try
            ' handle the Button click scenario
            Dim ctrlname As String = Page.Request.Params("__EVENTTARGET")
            If Not ctrlname Is Nothing AndAlso ctrlname <> String.Empty Then
                var_control = Page.FindControl(ctrlname)
            Else
                ' handle the other scenarios
                Dim ctrlStr As String = String.Empty
                Dim c As Control = Nothing
                For Each ctl As String In Page.Request.Form
                    ' handle ImageButton controls
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ' An ImageButton posts its click point as name.x and name.y, so the
                        ' two-character suffix is dropped to find the control.
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If
                    If TypeOf c Is System.Web.UI.WebControls.Button OrElse TypeOf c Is System.Web.UI.WebControls.ImageButton Then
                        var_control = c
                        Exit For
                    End If
                Next
            End If
            ' If no button is found, var_control stays Nothing and this line throws. Like any
            ' other failure, that lands in the Catch and returns "auto".
            Return var_control.ID
        Catch ex As Exception
            Return "auto"
        End Try
    End Function
End Class
