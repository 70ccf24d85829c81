' Adds or edits one finish type record from an admin page while holding a row lock made of a lock
' timestamp and a lock user. Page_Init subscribes to the shared save response event, fills the
' inputs from the stored record and sets up the buttons by save_mode (1 add, 2 edit). The hidden
' field keeps the lock timestamp this browser started with, and each save path checks it against
' the database before writing. Saves hand the audit dataset and a silent mode to
' events_controller.action_save_controller. external_save_controller_response_event receives a
' success flag and a silent mode, writes the inputs and decides whether to release the lock.
' Page_Unload autosaves when certain postbacks leave the form, and the discontinue buttons copy
' the record to the redundant table before deleting it.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class admin_finish_type_form
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Set by the save handlers when validation or the duplicate-name check fails, and reset to
    ''' False at the start of each check.
    ''' </summary>
    Dim _form_error As Boolean
    ''' <summary>
    ''' Record key supplied by the host; every handler reloads the finish_type from it, so it must
    ''' be set before Init runs.
    ''' </summary>
    Public _item_id As Integer
    ''' <summary>
    ''' Lock timestamp handed in by the host; it is copied into hf_native_lock_timestamp only on the
    ''' first load, when the hidden field doesn't yet hold a date.
    ''' </summary>
    Public _locked_timestamp As String
    ''' <summary>
    ''' 1 means add and 2 means edit; the lock check, audit preparation and discontinue setup run
    ''' only in mode 2, while mode 1 treats every save as permitted.
    ''' </summary>
    Public _save_mode As Integer

    Property form_error As Boolean
        Get
            Return _form_error
        End Get
        Set(value As Boolean)
            _form_error = value
        End Set
    End Property
    Property item_id As Integer
        Get
            Return _item_id
        End Get
        Set(value As Integer)
            _item_id = value
        End Set
    End Property
    Property locked_timestamp As String
        Get
            Return _locked_timestamp
        End Get
        Set(value As String)
            _locked_timestamp = value
        End Set
    End Property
    Property save_mode As Integer
        Get
            Return _save_mode
        End Get
        Set(value As Integer)
            _save_mode = value
        End Set
    End Property

    ''' <summary>
    ''' Runs on every request, so the inputs are cleared and reloaded from the stored record each
    ''' time; posted values are applied after Init, which is why the click handlers still see what
    ''' the user typed.
    ''' </summary>
    Protected Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init

        ' save_controller_response_event is shared across all instances, so this subscription is
        ' paired with RemoveHandler in Page_Unload's Finally block to keep the control from
        ' outliving its request.
        AddHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event

        ' clear all user control inputs
        cb_edit_finish_type_active.Checked = False
        cb_edit_finish_type_public_item.Checked = False
        cb_edit_finish_type_include_in_name.Checked = False
        cb_edit_finish_type_display_on_site.Checked = False
        tb_edit_finish_type_name.Text = String.Empty
        tb_edit_finish_type_description.Text = String.Empty
        tb_edit_finish_type_SEO_phrase.Text = String.Empty

        If IsNumeric(item_id) Then

            Dim item As New finish_type(item_id, True)

            If item.ID = 0 Then
                ' not able to load item - exit
                Dim c As Control = Parent.FindControl(Parent.ID)
                Dim pnl As Panel = CType(c, Panel)
                pnl.Visible = False
            Else
                ' load item data
                cb_edit_finish_type_active.Checked = Convert.ToBoolean(item.active)
                cb_edit_finish_type_public_item.Checked = Convert.ToBoolean(item.public_item)
                cb_edit_finish_type_include_in_name.Checked = Convert.ToBoolean(item.include_in_name)
                cb_edit_finish_type_display_on_site.Checked = Convert.ToBoolean(item.display_on_site)
                tb_edit_finish_type_name.Text = item.name
                tb_edit_finish_type_description.Text = item.description
                tb_edit_finish_type_SEO_phrase.Text = item.SEO_phrase

                ' retrieve any form saved hidden field values
                If IsDate(hf_native_lock_timestamp.Value) = False Then  ' first load
                    ' Later postbacks keep the value saved here, so it records which lock this
                    ' browser holds; the save paths compare it with the database value and move
                    ' both forward together.
                    hf_native_lock_timestamp.Value = locked_timestamp
                End If

                If save_mode = 2 Then
                    Dim ec As New events_controller
                    ' In edit mode the record's audit dataset is handed to the controller before
                    ' any change is made.
                    ec.prepare_save_controller(item.audit_dataset, e)
                End If

                setup_buttons()

            End If
        End If

    End Sub


    Sub setup_buttons()


        ' Save modes other than 1 or 2 leave the buttons as declared in the markup.
        Select Case save_mode

            Case 1  ' add mode
                btn_cancel_add.Visible = True
                btn_edit_finish_type_close.Text = "Add"
                btn_discontinue_finish_type.Visible = False

            Case 2
                btn_cancel_add.Visible = False
                btn_edit_finish_type_close.Text = "Close"
                Dim fc As New finish_collection
                fc.get_all_finishes_by_finish_type_id(item_id)
                ' Discontinuing is offered only when no finish uses this finish type; a type used
                ' by three finishes gives Count 3, and the button stays hidden.
                If fc.Count <> 0 Then
                    btn_discontinue_finish_type.Visible = False
                Else
                    btn_discontinue_finish_type.Visible = True
                End If

        End Select


    End Sub

    Private Sub btn_cancel_add_Click(sender As Object, e As EventArgs) Handles btn_cancel_add.Click

        Dim ec As New events_controller
        ' The item key is passed as text, so 42 becomes "42".
        Dim item_name As String = item_id.ToString
        ec.add_cancel_click(item_name, e)

    End Sub

    ''' <summary>
    ''' Repeats the Init load so the inputs return to the stored record and unsaved edits are
    ''' dropped; the buttons are not set up again.
    ''' </summary>
    Private Sub btn_edit_finish_type_revert_Click(sender As Object, e As EventArgs) Handles btn_edit_finish_type_revert.Click

        ' clear all user control inputs
        cb_edit_finish_type_active.Checked = False
        cb_edit_finish_type_public_item.Checked = False
        cb_edit_finish_type_include_in_name.Checked = False
        cb_edit_finish_type_display_on_site.Checked = False
        tb_edit_finish_type_name.Text = String.Empty
        tb_edit_finish_type_description.Text = String.Empty
        tb_edit_finish_type_SEO_phrase.Text = String.Empty

        If IsNumeric(item_id) Then


            Dim item As New finish_type(item_id, True)

            If item.ID = 0 Then
                ' not able to load item - exit
                Dim c As Control = Parent.FindControl(Parent.ID)
                Dim pnl As Panel = CType(c, Panel)
                pnl.Visible = False
            Else


                ' load item data
                cb_edit_finish_type_active.Checked = Convert.ToBoolean(item.active)
                cb_edit_finish_type_public_item.Checked = Convert.ToBoolean(item.public_item)
                cb_edit_finish_type_include_in_name.Checked = Convert.ToBoolean(item.include_in_name)
                cb_edit_finish_type_display_on_site.Checked = Convert.ToBoolean(item.display_on_site)
                tb_edit_finish_type_name.Text = item.name
                tb_edit_finish_type_description.Text = item.description
                tb_edit_finish_type_SEO_phrase.Text = item.SEO_phrase

                ' retrieve any form saved hidden field values
                If IsDate(hf_native_lock_timestamp.Value) = False Then  ' first load
                    hf_native_lock_timestamp.Value = locked_timestamp
                End If

                If save_mode = 2 Then

                    ' set audit on edit form
                    Dim ec As New events_controller
                    ec.prepare_save_controller(item.audit_dataset, e)

                End If


            End If


        End If
    End Sub

    Private Sub btn_edit_finish_type_close_Click(sender As Object, e As EventArgs) Handles btn_edit_finish_type_close.Click


        ' Loaded with False, which the code treats as the native copy and uses only for the lock
        ' fields; the copy loaded with True further down receives the form values.
        Dim native_active_item As New finish_type(item_id, False)   ' get native copy
        Dim save_ok As Boolean = False

        Dim item_name As String = Guid.NewGuid.ToString

        If save_mode = 2 Then

            ' Both timestamps must parse as dates, otherwise save_ok stays False and the save is
            ' denied.
            If IsDate(native_active_item.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                ' The lock holds only if the stored timestamp equals the hidden field to the
                ' second and the lock user matches the session's user id; stored 10:15:30 against
                ' hidden 10:15:30 gives a difference of 0 and passes.
                Dim lock_timestamp_check = (DateDiff(DateInterval.Second, CDate(native_active_item.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0) And native_active_item.lock_user_id = Session(Application("user_session_id"))
                If lock_timestamp_check Then

                    save_ok = True


                    ' Writing the same new time to the hidden field and to the record keeps them
                    ' equal, so the next check from this form passes, while a form holding an
                    ' older timestamp fails.
                    Dim save_time As Date = Now
                    hf_native_lock_timestamp.Value = save_time.ToString("yyyy-MM-dd HH:mm:ss")
                    native_active_item.lock_timestamp = save_time.ToString("yyyy-MM-dd HH:mm:ss")
                    native_active_item.Save()

                End If

            End If
        Else  ' new item
            save_ok = True

        End If


        form_error = False
        If Me.Page.IsValid = False Then
            form_error = True
        End If

        Dim item As New finish_type(item_id, True)

        ' Runs only after the page validators pass; any nonzero count for the trimmed name,
        ' checked with the record's own ID, is treated as a duplicate.
        If form_error = False AndAlso item.finish_type_name_duplicate_count(tb_edit_finish_type_name.Text.Trim, item.ID) <> 0 Then
            form_error = True
            ' A failed CustomValidator in form_group makes the message show with the form's other
            ' validation errors, and the name's own validator is also marked invalid.
            Dim cv As New CustomValidator
            cv.IsValid = False
            cv.ErrorMessage = "Finish type name is already in use"
            cv.ValidationGroup = "form_group"
            Page.Validators.Add(cv)
            custom_val_finish_type_name.IsValid = False

        End If

        If form_error = False Then

            If save_ok Then
                item.active = Convert.ToInt32(cb_edit_finish_type_active.Checked)
                item.public_item = Convert.ToInt32(cb_edit_finish_type_public_item.Checked)
                item.name = tb_edit_finish_type_name.Text.Trim
                item.description = tb_edit_finish_type_description.Text.Trim
                item.SEO_phrase = tb_edit_finish_type_SEO_phrase.Text.Trim
                item.include_in_name = Convert.ToInt32(cb_edit_finish_type_include_in_name.Checked)
                item.display_on_site = Convert.ToInt32(cb_edit_finish_type_display_on_site.Checked)
                ' Clearing the lock fields in the saved values releases the lock once the save
                ' goes through.
                item.lock_timestamp = ""
                item.lock_user_id = 0

                item.refresh_audit_dataset()

                ' In the response handler, mode 0 is the only mode that shows a save or no-changes
                ' message, and like mode 2 it releases the lock.
                Dim silent_mode As Integer = 0

                Dim ec As New events_controller
                ec.action_save_controller(silent_mode, item.audit_dataset, e)


            Else
                ' When the lock is denied, the message names the lock holder and, if the lock time
                ' is a date, appends it formatted as dd/MM/yyyy and HH:mm:ss.
                Dim u As New user_base(item.lock_user_id, False)
                Dim screen_name As String = u.screen_name & If(IsDate(item.lock_timestamp), " (on " & CDate(item.lock_timestamp).ToString("dd/MM/yyyy") & " at " & CDate(item.lock_timestamp).ToString("HH:mm:ss") & ")", "")
                Dim ec As New events_controller
                ec.edit_save_denied_click(screen_name, e)

            End If

        Else
            If form_error = True Then

                ' A form error makes div_error_popup visible once the response loads; the key
                ' show_error registers the script only once per panel type.
                Dim str_script As New System.Text.StringBuilder
                str_script.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
                ScriptManager.RegisterStartupScript(pnl_finish_type_edit, pnl_finish_type_edit.GetType(), "show_error", str_script.ToString, True)


            End If
        End If


    End Sub

    Private Sub btn_edit_finish_type_delete_Click(sender As Object, e As EventArgs) Handles btn_edit_finish_type_delete.Click

    End Sub

    ''' <summary>
    ''' Only loads a preview; nothing changes until the confirm button is pressed.
    ''' </summary>
    Private Sub btn_discontinue_finish_type_Click(sender As Object, e As EventArgs) Handles btn_discontinue_finish_type.Click

        ' show discontinue warning modal / preview
        Dim native_active_item As New finish_type(item_id, False)   ' get native copy

        lbl_preview_discontinue_finish_type_name.Text = String.Empty

        ' A missing record leaves the label empty and the confirmation panel hidden.
        If native_active_item.ID <> 0 Then
            lbl_preview_discontinue_finish_type_name.Text = native_active_item.name
            pnl_discontinue_finish_type_confirmation.Visible = True

        End If

    End Sub

    Private Sub btn_cancel_discontinue_Click(sender As Object, e As EventArgs) Handles btn_cancel_discontinue.Click
        ' cancel discontinue item warning modal / preview

        lbl_preview_discontinue_finish_type_name.Text = String.Empty
        pnl_discontinue_finish_type_confirmation.Visible = False


    End Sub

    Private Sub btn_confirm_discontinue_Click(sender As Object, e As EventArgs) Handles btn_confirm_discontinue.Click

        ' confirm discontinue item 
        Dim native_active_item As New finish_type(item_id, False)   ' get native copy

        If native_active_item.ID <> 0 Then
            ' move to tbl_redundant
            Dim rec_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")

            Dim redundant_item = New redundant_finish_type(native_active_item.ID, False)
            redundant_item.redundant_timestamp = rec_timestamp
            redundant_item.redundant_status = 2  ' 2=discontinued, 1=deleted, 0=active
            redundant_item.ID = native_active_item.ID


            ' The active record's values are copied field by field, with live set to 0 and the
            ' lock cleared.
            redundant_item.active = native_active_item.active
            redundant_item.public_item = native_active_item.public_item
            redundant_item.live = 0
            redundant_item.name = native_active_item.name
            redundant_item.description = native_active_item.description
            redundant_item.SEO_phrase = native_active_item.SEO_phrase
            redundant_item.include_in_name = native_active_item.include_in_name
            redundant_item.display_on_site = native_active_item.display_on_site
            redundant_item.lock_timestamp = String.Empty
            redundant_item.lock_user_id = 0

            ' The redundant copy is saved before the active row is deleted, so if the save throws,
            ' the delete is never reached and the record stays active.
            redundant_item.Save()

            ' remove from active tbl_finish_type
            native_active_item.delete()


        End If

        If native_active_item.ID <> 0 Then
        Dim ec As New events_controller

        Dim msg As String
        msg = String.Format("{0} has been discontinued", native_active_item.name)
        ec.edit_discontinue_complete(msg, e)
        End If

    End Sub
    ''' <summary>
    ''' Runs at the end of every request but saves only for the postback sources tested below, and
    ''' only when no edit form has been marked as shown in Context.Items for this request.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As System.EventArgs) Handles Me.Unload
        Try

        Dim native_active_item As New finish_type(item_id, False)   ' get native copy
        Dim save_ok As Boolean = False
        ' Gets "auto" when no posting control is found, which passes neither test below.
        Dim btn_pressed = getPostBackControlID()

        ' only trigger save if generic background clicked 
        If btn_pressed.Length = 1 Then
            save_ok = True
        End If
        If save_ok = False Then
            ' An ID made of exactly two underscore-separated parts with a numeric second part also
            ' counts, so "item_15" splits into "item" and "15"; "bl_tabs" splits too but fails the
            ' numeric test.
            Dim split_result() As String = btn_pressed.Split("_"c)
            If split_result.Count = 2 AndAlso IsNumeric(split_result(1)) Then
                save_ok = True
            End If
        End If
        ' "bl_tabs" saves too, but save_ok stays False, so the lock is kept and editing can carry
        ' on. Only the form being left saves, not the one the page shows.
        If (btn_pressed = "bl_tabs" Or save_ok) And Context.Items("edit_form_shown") Is Nothing Then
            Dim save_permitted As Boolean = False
            ' The same lock check as the close button; a passing check moves the lock timestamp
            ' forward here as well.
            If save_mode = 2 Then

                If IsDate(native_active_item.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                    Dim lock_timestamp_check = (DateDiff(DateInterval.Second, CDate(native_active_item.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0) And native_active_item.lock_user_id = Session(Application("user_session_id"))
                    If lock_timestamp_check Then

                        save_permitted = True


                        Dim save_time As Date = Now
                        hf_native_lock_timestamp.Value = save_time.ToString("yyyy-MM-dd HH:mm:ss")
                        native_active_item.lock_timestamp = save_time.ToString("yyyy-MM-dd HH:mm:ss")
                        native_active_item.Save()

                    End If

                End If
            Else  ' new item
                save_permitted = True

            End If


            form_error = False

            Dim item As New finish_type(item_id, True)

            ' Page validators are not consulted on this path, so the required-name rule is checked
            ' directly.
            If tb_edit_finish_type_name.Text.Trim.Length = 0 Then
                form_error = True
            End If
            If form_error = False AndAlso item.finish_type_name_duplicate_count(tb_edit_finish_type_name.Text.Trim, item.ID) <> 0 Then
                form_error = True
            End If

            If form_error = False Then

                If save_permitted Then

                    Dim silent_mode As Integer

                    With item
                        .active = Convert.ToInt32(cb_edit_finish_type_active.Checked)
                        .public_item = Convert.ToInt32(cb_edit_finish_type_public_item.Checked)
                        .name = tb_edit_finish_type_name.Text.Trim
                        .description = tb_edit_finish_type_description.Text.Trim
                        .SEO_phrase = tb_edit_finish_type_SEO_phrase.Text.Trim
                        .include_in_name = Convert.ToInt32(cb_edit_finish_type_include_in_name.Checked)
                        .display_on_site = Convert.ToInt32(cb_edit_finish_type_display_on_site.Checked)

                        ' remove active lock unless the tabs were clicked
                        If save_ok Then
                            .lock_timestamp = ""
                            .lock_user_id = 0
                        Else
                            .lock_timestamp = CDate(native_active_item.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                            .lock_user_id = native_active_item.lock_user_id
                        End If

                    End With

                    item.refresh_audit_dataset()

                    If save_ok Then
                        ' In the response handler, silent mode 2 releases the lock and mode 1
                        ' keeps it; neither shows a message.
                        silent_mode = 2
                    Else
                        silent_mode = 1
                    End If

                    Dim ec As New events_controller
                    ec.action_save_controller(silent_mode, item.audit_dataset, e)
                    ' After the save the audit is cleared, and the controller is given the lock
                    ' timestamp that was kept or cleared above.
                    ec.clear_audit(Nothing, e)
                    ec.lock_timestamp_update(item.lock_timestamp, e)

                End If
            ElseIf save_permitted Then
                ' With invalid input only the lock state is written; the record was loaded fresh,
                ' so the unsaved inputs are dropped while the lock is still released or kept as
                ' decided above.
                With item

                    If save_ok Then
                        .lock_timestamp = ""
                        .lock_user_id = 0
                    Else
                        .lock_timestamp = CDate(native_active_item.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                        .lock_user_id = native_active_item.lock_user_id
                    End If

                    .Save()
                End With
            End If
        End If

        Finally
        ' Runs even if a save throws, so the shared event never keeps a reference to this control
        ' after the request.
        RemoveHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event
        End Try

    End Sub


    Private Sub external_save_controller_response_event(ByVal save_silent_mode As Integer, ByVal sender As Object, ByVal e As System.EventArgs)
        ' Because the event is shared, still-subscribed controls from other requests would also be
        ' called; only the instance belonging to the current request acts.
        If Context IsNot HttpContext.Current Then Exit Sub

        ' sender carries the save outcome as a value CBool can convert; a value it can't convert
        ' throws.
        Dim save_ok As Boolean = CBool(sender)

        Dim ec As New events_controller
        Dim item_name As String = item_id.ToString

        Dim item As New finish_type(item_id, True)


        If save_ok Then


            With item

                .active = Convert.ToInt32(cb_edit_finish_type_active.Checked)
                .public_item = Convert.ToInt32(cb_edit_finish_type_public_item.Checked)
                .name = tb_edit_finish_type_name.Text.Trim
                .description = tb_edit_finish_type_description.Text.Trim
                .SEO_phrase = tb_edit_finish_type_SEO_phrase.Text.Trim
                .include_in_name = Convert.ToInt32(cb_edit_finish_type_include_in_name.Checked)
                .display_on_site = Convert.ToInt32(cb_edit_finish_type_display_on_site.Checked)

                ' remove active lock unless new button pressed
                If save_silent_mode = 0 Or save_silent_mode = 2 Then

                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else
                    ' Mode 1 keeps the stored lock, rewriting its timestamp in the yyyy-MM-dd
                    ' HH:mm:ss format used elsewhere.
                    .lock_timestamp = CDate(item.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = item.lock_user_id
                End If

            End With


            item.Save()

            ' Messages appear only for mode 0, and save_mode picks the add or the edit message.
            If save_silent_mode = 0 Then
                If save_mode = 1 Then
                    ec.add_save_click(item_name, e)
                ElseIf save_mode = 2 Then
                    ec.edit_save_click(item_name, e)
                End If
            End If


        Else
            ' On a failed save only the lock fields change; the inputs are not written.
            With item

                If save_silent_mode = 0 Or save_silent_mode = 2 Then

                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else
                    .lock_timestamp = CDate(item.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = item.lock_user_id
                End If

            End With
            item.Save()
            If save_silent_mode = 0 Then
                ec.no_changes_saved_click(item_name, e)
            End If


        End If


    End Sub


    ''' <summary>
    ''' Finds the ID of the control that caused the postback, used by Page_Unload to decide whether
    ''' to autosave.
    ''' </summary>
    Private Function getPostBackControlID() As String

        Try

            Dim postback_control As System.Web.UI.Control = Nothing


            ' handle the Button control postbacks
            Dim postbackControlName As String = Page.Request.Params("__EVENTTARGET")

            If (Not postbackControlName Is Nothing AndAlso postbackControlName <> String.Empty) Then

                postback_control = Page.FindControl(postbackControlName)

            Else


                ' handle the Image Button postbacks
                Dim ctrlStr As String = String.Empty

                Dim c As Control = Nothing
                ' Buttons submit without __EVENTTARGET, so the form field names are searched and
                ' the first Button or ImageButton found wins.
                For Each ctl As String In Page.Request.Form

                    ' handle ImageButton they having an additional "quasi-property"
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If

                    If TypeOf c Is Button OrElse TypeOf c Is ImageButton Then
                        postback_control = c
                        Exit For
                    End If
                Next

            End If


            ' If nothing was found, postback_control is Nothing and this line throws, which the
            ' Catch turns into "auto".
            Return postback_control.ID

        Catch ex As Exception
            Return "auto"

        End Try

    End Function

End Class
