Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class admin_km_guarantee_registration_form
    Inherits System.Web.UI.UserControl

    'declare variables
    Private _form_error As Boolean

    'spawned from parent
    Public _item_id As Integer
    Public _locked_timestamp As String
    Public _save_mode As Integer

    'declare properties
    Public Property form_error() As Boolean
        Get
            Return _form_error
        End Get
        Set(ByVal value As Boolean)
            _form_error = value
        End Set
    End Property

    Public Property item_id() As Integer
        Get
            Return _item_id
        End Get
        Set(ByVal value As Integer)
            _item_id = value
        End Set
    End Property

    Public Property locked_timestamp() As String
        Get
            Return _locked_timestamp
        End Get
        Set(ByVal value As String)
            _locked_timestamp = value
        End Set
    End Property

    Public Property save_mode() As Integer
        Get
            Return _save_mode
        End Get
        Set(ByVal value As Integer)
            _save_mode = value
        End Set
    End Property

    ''' <summary>
    ''' Runs before posted form values are applied, so values set here are only defaults. On
    ''' postback the user's edits still overwrite them.
    ''' </summary>
    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init

        'wire up event listeners
        AddHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event

        'set initial statuses
        tb_first_name.Text = String.Empty
        tb_email.Text = String.Empty
        tb_street_address.Text = String.Empty
        tb_city.Text = String.Empty
        tb_postcode.Text = String.Empty
        tb_date_of_purchase.Text = String.Empty
        tb_order_reference.Text = String.Empty
        tb_feedback.Text = String.Empty
        cb_keep_me_up_to_date.Checked = False
        tb_last_name.Text = String.Empty
        tb_phone_number.Text = String.Empty
        tb_address_line_2.Text = String.Empty
        tb_county.Text = String.Empty
        tb_retailer.Text = String.Empty

        'load objects to controls
        If IsNumeric(item_id) Then

            'define the target object and set initial state
            Dim km_guarantee_registration_target As New km_guarantee_registration(item_id, True)

            'load up control if record exists
            If km_guarantee_registration_target.ID <> 0 Then

                'set controls
                tb_first_name.Text = km_guarantee_registration_target.first_name
                tb_email.Text = km_guarantee_registration_target.email
                tb_street_address.Text = km_guarantee_registration_target.street_address
                tb_city.Text = km_guarantee_registration_target.city
                tb_postcode.Text = km_guarantee_registration_target.postcode
                tb_order_reference.Text = km_guarantee_registration_target.order_reference
                tb_feedback.Text = km_guarantee_registration_target.feedback
                cb_keep_me_up_to_date.Checked = Convert.ToBoolean(km_guarantee_registration_target.keep_me_up_to_date)
                tb_last_name.Text = km_guarantee_registration_target.last_name
                tb_phone_number.Text = km_guarantee_registration_target.phone_number
                tb_address_line_2.Text = km_guarantee_registration_target.address_line_2
                tb_county.Text = km_guarantee_registration_target.county
                tb_retailer.Text = km_guarantee_registration_target.retailer

                'date of purchase
                If IsDate(km_guarantee_registration_target.date_of_purchase) Then
                    ' A stored value that is not a date leaves the field empty from the reset
                    ' above.
                    tb_date_of_purchase.Text = CDate(km_guarantee_registration_target.date_of_purchase).ToString("dd/MM/yyyy")
                End If

                'if invalid, set timestamp to current timestamp loaded from table
                If Not IsDate(hf_native_lock_timestamp.Value) Then
                    hf_native_lock_timestamp.Value = locked_timestamp
                End If

                'audit (edit only)
                If save_mode = 2 Then
                    Dim events_controller_instance As New events_controller()
                    events_controller_instance.prepare_save_controller(km_guarantee_registration_target.audit_dataset, e)
                End If

                'setup UI
                setup_buttons()

            Else

                'hide self if record not found
                CType(Parent.FindControl(Parent.ID), Panel).Visible = False

            End If

        End If

    End Sub

    ''' <summary>
    ''' This form only edits. The save button doubles as Close, and the add/revert buttons are
    ''' hidden.
    ''' </summary>
    Sub setup_buttons()
        btn_cancel_add.Visible = False
        btn_edit_save.Text = "Close"
        btn_edit_revert.Visible = False
    End Sub

    Private Sub btn_cancel_add_Click(sender As Object, e As EventArgs) Handles btn_cancel_add.Click

    End Sub

    Private Sub btn_edit_revert_Click(sender As Object, e As EventArgs) Handles btn_edit_revert.Click

    End Sub

    Private Sub btn_edit_save_Click(sender As Object, e As EventArgs) Handles btn_edit_save.Click

        'load the current state object
        Dim km_guarantee_registration_current As New km_guarantee_registration(item_id, False)

        'lock check, default false
        Dim lock_check_passed As Boolean = False
        Dim cached_timestamp As String = System.Guid.NewGuid.ToString

        'only run lock checks when editing
        If save_mode = 2 Then

            'check the lock timestamp in the DB for the record and the control are both dates
            If IsDate(km_guarantee_registration_current.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then

                'check if lock timestamps match exactly AND the lock user id matches the current user ID
                If DateDiff(DateInterval.Second, CDate(km_guarantee_registration_current.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0 And
                   km_guarantee_registration_current.lock_user_id = Session(Application("user_session_id")) Then

                    'pass lock check
                    lock_check_passed = True

                    'set lock timestamp in control
                    Dim lock_timestamp As DateTime = Now()
                    ' Writing the same new time to the control and the record is what lets this
                    ' session's next postback pass the check while others fail.
                    hf_native_lock_timestamp.Value = lock_timestamp.ToString("yyyy-MM-dd HH:mm:ss")

                    'set lock timestamp in object
                    km_guarantee_registration_current.lock_timestamp = lock_timestamp.ToString("yyyy-MM-dd HH:mm:ss")

                    'save updated lock status
                    km_guarantee_registration_current.Save()

                End If

            End If

        Else

            'other modes do not require a lock check
            lock_check_passed = True

        End If

        'set initial form error state
        form_error = False

        'set form error in case of bad inputs on submit
        If Not Page.IsValid Then
            form_error = True
        End If

        'refresh the record after the lock check
        Dim km_guarantee_registration_refreshed As New km_guarantee_registration(item_id, True)

        'if lock check passed -> save & audit
        'if lock check failed -> dont save, tell the user who holds the lock
        If Not form_error Then
            If lock_check_passed Then

                'allow save
                With km_guarantee_registration_refreshed

                    'release lock on save click so it has to be reacquired with a new timestamp
                    .lock_timestamp = ""
                    .lock_user_id = 0

                    'set audit object to current, post lock update, save state
                    km_guarantee_registration_refreshed.refresh_audit_dataset()

                    'run the save controller
                    Dim events_controller_instance As New events_controller()
                    ' Mode 0 marks an explicit save click. The response handler releases the lock
                    ' and audits the click.
                    events_controller_instance.action_save_controller(0, km_guarantee_registration_refreshed.audit_dataset, e)

                End With

            Else

                'deny save
                'pull details of the user holding the lock
                Dim user_instance_denying_save_current As New user_base(km_guarantee_registration_refreshed.lock_user_id, False)

                'other user has control, tell this user no
                Dim user_edit_denied_user_name As String =
                    user_instance_denying_save_current.screen_name &
                    If(IsDate(km_guarantee_registration_refreshed.lock_timestamp),
                    " (on " &
                    CDate(km_guarantee_registration_refreshed.lock_timestamp).ToString("dd/MM/yyyy") &
                    " at " &
                    CDate(km_guarantee_registration_refreshed.lock_timestamp).ToString("HH:mm:ss") &
                    ")", "")

                'tell user the save was denied due to another user having the edit lock
                Dim events_controller_instance As New events_controller()
                events_controller_instance.edit_save_denied_click(user_edit_denied_user_name, e)

            End If

        End If

    End Sub

    Private Sub btn_edit_delete_Click(sender As Object, e As EventArgs) Handles btn_edit_delete.Click

    End Sub

    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        Try

        'save any unsaved changes when closing or changing tabs

        'load the current state object
        Dim km_guarantee_registration_current As New km_guarantee_registration(item_id, False)

        'get the ID of the control which caused the postback
        Dim go_to_db_for_save As Boolean = False
        ' Any failure, including no control being found, returns "auto". That value is not one
        ' character, has no numeric suffix and is not bl_tabs, so it never triggers a save.
        Dim event_target_control_id As String = getPostBackControlID()

        'a one character control ID means a save is required
        If event_target_control_id.Length = 1 Then
            go_to_db_for_save = True
        End If

        'a control ID of a name and a number split by an underscore also means a save is required
        If Not go_to_db_for_save Then

            Dim control_id_parts As String() = event_target_control_id.Split("_"c)

            ' For example, "tab_3" splits into "tab" and "3" and triggers a save. "bl_tabs" also
            ' splits into two parts, but "tabs" is not numeric, so it only passes the check on the
            ' next test.
            If control_id_parts.Count = 2 AndAlso IsNumeric(control_id_parts(1)) Then
                go_to_db_for_save = True
            End If

        End If

        ' bl_tabs alone keeps the lock (mode 1). The save triggers above release it (mode 2). Only
        ' the form being left saves, not the one the page shows.
        If (event_target_control_id = "bl_tabs" Or go_to_db_for_save) And Context.Items("edit_form_shown") Is Nothing Then

            'lock check, default false
            Dim lock_check_passed As Boolean = False
            Dim cached_timestamp As String = System.Guid.NewGuid.ToString

            'only run lock checks when editing
            If save_mode = 2 Then

                'check the lock timestamp in the DB for the record and the control are both dates
                If IsDate(km_guarantee_registration_current.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then

                    'check if lock timestamps match exactly AND the lock user id matches the current user ID
                    If DateDiff(DateInterval.Second, CDate(km_guarantee_registration_current.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0 And
                       km_guarantee_registration_current.lock_user_id = Session(Application("user_session_id")) Then

                        'pass lock check
                        lock_check_passed = True

                        'set lock timestamp in control
                        Dim lock_timestamp As DateTime = Now()
                        hf_native_lock_timestamp.Value = lock_timestamp.ToString("yyyy-MM-dd HH:mm:ss")

                        'set lock timestamp in object
                        km_guarantee_registration_current.lock_timestamp = lock_timestamp.ToString("yyyy-MM-dd HH:mm:ss")

                        'save updated lock status
                        km_guarantee_registration_current.Save()

                    End If

                End If

            Else

                'other modes do not require a lock check
                lock_check_passed = True

            End If

            'set initial form error state
            form_error = False

            'refresh the record after the lock check
            Dim km_guarantee_registration_refreshed As New km_guarantee_registration(item_id, True)

            If Not form_error Then

                'save mode passed to the save controller
                Dim lock_timestamp_expired_save As Integer

                'if lock check passed -> save & audit
                If lock_check_passed Then

                    'allow save
                    With km_guarantee_registration_refreshed

                        ' Releasing here and in the response handler must agree. Both follow
                        ' go_to_db_for_save through modes 2 and 1.
                        If go_to_db_for_save Then

                            'release lock record
                            .lock_timestamp = ""
                            .lock_user_id = 0

                        Else

                            'keep the lock status from the current record
                            .lock_timestamp = CDate(km_guarantee_registration_current.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                            .lock_user_id = km_guarantee_registration_current.lock_user_id

                        End If

                    End With

                    'set audit object to current, post lock update, save state
                    km_guarantee_registration_refreshed.refresh_audit_dataset()

                    If go_to_db_for_save Then
                        lock_timestamp_expired_save = 2
                    Else
                        lock_timestamp_expired_save = 1
                    End If

                    'run the save controller, clear the audit and update the lock timestamp
                    Dim events_controller_instance As New events_controller()
                    ' The refreshed object already holds the intended lock state, so the audit
                    ' dataset reflects it before the controller compares it.
                    events_controller_instance.action_save_controller(lock_timestamp_expired_save, km_guarantee_registration_refreshed.audit_dataset, e)
                    events_controller_instance.clear_audit(Nothing, e)
                    ' Pushes the kept timestamp, or an empty one after a release, to whatever
                    ' tracks the lock outside this control.
                    events_controller_instance.lock_timestamp_update(km_guarantee_registration_refreshed.lock_timestamp, e)

                End If

            ElseIf lock_check_passed Then

                'no save, only set the lock status
                With km_guarantee_registration_refreshed

                    If go_to_db_for_save Then

                        'release lock record
                        .lock_timestamp = ""
                        .lock_user_id = 0

                    Else

                        'restore the lock status from the current record
                        .lock_timestamp = If(IsDate(km_guarantee_registration_current.lock_timestamp), CDate(km_guarantee_registration_current.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss"), km_guarantee_registration_current.lock_timestamp)
                        .lock_user_id = km_guarantee_registration_current.lock_user_id

                    End If

                    .Save()

                End With

            End If

        End If

        Finally
        'clean up event listeners
        RemoveHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event
        End Try

    End Sub

    ''' <summary>
    ''' Raised back by the save controller. Mode 0 comes from the save button; 1 and 2 come from
    ''' Page_Unload. Modes 0 and 2 release the lock and mode 1 keeps it, whether or not the lock was
    ''' acquired. Only the audit differs.
    ''' </summary>
    Private Sub external_save_controller_response_event(save_silent_mode As Integer, sender As Object, e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub

        'if true the save acquired the lock - if false it didnt
        Dim lock_check_passed As Boolean = CType(sender, Boolean)

        'declare a new events controller to handle the audits and user feedback
        Dim events_controller_instance As New events_controller
        Dim object_id As String = item_id.ToString

        'instance the current object state
        Dim km_guarantee_registration_current As New km_guarantee_registration(item_id, True)

        If lock_check_passed Then

            'set object to current state
            With km_guarantee_registration_current

                If save_silent_mode = 0 Or save_silent_mode = 2 Then

                    'release lock for save_silent_mode 0 or 2
                    .lock_timestamp = ""
                    .lock_user_id = 0

                Else

                    'keep the current lock
                    .lock_timestamp = CDate(km_guarantee_registration_current.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = km_guarantee_registration_current.lock_user_id

                End If

            End With

            'save the lock state
            km_guarantee_registration_current.Save()

            ' Only an explicit save click is audited. Silent modes 1 and 2 leave no click entry.
            If save_silent_mode = 0 Then

                'audit the save click
                If save_mode = 1 Then

                    'add - audit add
                    events_controller_instance.add_save_click(object_id, e)

                ElseIf save_mode = 2 Then

                    'edit - audit edit
                    events_controller_instance.edit_save_click(object_id, e)

                End If

            End If

        Else

            'set object to current state
            With km_guarantee_registration_current

                If save_silent_mode = 0 Or save_silent_mode = 2 Then

                    'release lock for save_silent_mode 0 or 2
                    .lock_timestamp = ""
                    .lock_user_id = 0

                Else

                    'keep the current lock
                    .lock_timestamp = CDate(km_guarantee_registration_current.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = km_guarantee_registration_current.lock_user_id

                End If

            End With

            'save the lock state
            km_guarantee_registration_current.Save()

            ' A failed lock on a save click is audited as no changes saved rather than as a
            ' denial.
            If save_silent_mode = 0 Then

                'audit that no changes were saved
                events_controller_instance.no_changes_saved_click(object_id, e)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the short ID of the posting control, not its UniqueID.
    ''' </summary>
    Private Function getPostBackControlID() As String

        Try

            'find the control which raised the postback
            'SOURCE - https://stackoverflow.com/questions/4734683/getting-the-id-of-a-control-raising-postback-event
            Dim postbackControlInstance As Control = Nothing

            'the event target is set by controls which post back themselves
            Dim postbackControlName As String = Me.Page.Request.Params("__EVENTTARGET")

            ' __EVENTTARGET is filled only by script-driven postbacks. Plain submit buttons leave
            ' it empty.
            If Not postbackControlName Is Nothing AndAlso postbackControlName <> String.Empty Then

                'Case 1: Event is triggered by pressing Enter inside TextBox or using controls having AutoPostback="true"
                postbackControlInstance = Me.Page.FindControl(postbackControlName)

            Else

                Dim _postbackControlID As String = String.Empty
                Dim found_control As Control = Nothing

                'Case 2: Event is triggered by <asp:Button>, <asp:ImageButton>
                For Each variableKey As String In Me.Page.Request.Form

                    ' Image buttons post their click coordinates as name.x and name.y, so the
                    ' suffix is removed before lookup. For example, "img.x" becomes "img".
                    If variableKey.EndsWith(".x") OrElse variableKey.EndsWith(".y") Then

                        _postbackControlID = variableKey.Substring(0, variableKey.Length - 2)
                        found_control = Me.Page.FindControl(_postbackControlID)

                    Else

                        found_control = Me.Page.FindControl(variableKey)

                    End If

                    ' Only the clicked submit button posts its name, so the first Button or
                    ' ImageButton found is the one that caused the postback.
                    If TypeOf found_control Is Button OrElse TypeOf found_control Is ImageButton Then

                        postbackControlInstance = found_control
                        Exit For

                    End If

                Next

            End If

            'return the control ID
            Return postbackControlInstance.ID

        Catch ex As Exception

            'no control found
            Return "auto"

        End Try

    End Function

End Class
