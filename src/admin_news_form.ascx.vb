' Provides an admin form for adding or editing one news item, and guards edits with a record lock.
' Page_Init fills the fields from the stored record and attaches this instance to the shared
' events_controller.save_controller_response_event. Page_Unload detaches it on every exit path.
' Saving happens in three places. The Save button checks the lock and hands an audit dataset to
' events_controller. Page_Unload silently saves when a tab or similar control posts back.
' external_save_controller_response_event writes the fields once the controller answers. The
' hidden field hf_native_lock_timestamp carries the lock time this form saw between requests, and
' it must match the stored lock to the second before any edit is accepted.
Imports System.Web.UI.WebControls
Imports System.Text
Imports MySql.Data.MySqlClient
Imports System.Web.UI

Public Class admin_news_form
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Identifier of the news record shown; 0 or an unknown id makes Page_Init hide the form.
    ''' </summary>
    Public _item_id As Integer
    ''' <summary>
    ''' Lock time handed in by the host; it seeds the hidden lock field only when that field does
    ''' not already hold a date.
    ''' </summary>
    Public _locked_timestamp As String
    ''' <summary>
    ''' Per the code's own comments, 1 means a new item and 2 means editing; any other value leaves
    ''' the buttons as they are.
    ''' </summary>
    Public _save_mode As Integer
    ''' <summary>
    ''' Set by the save paths, so the host can read whether the last attempt failed validation.
    ''' </summary>
    Dim _form_error As Boolean

    Public Property form_error As Boolean
        Get
            Return _form_error
        End Get
        Set(value As Boolean)
            _form_error = value
        End Set
    End Property

    Public Property item_id As Integer
        Get
            Return _item_id
        End Get
        Set(value As Integer)
            _item_id = value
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

    Public Property save_mode As Integer
        Get
            Return _save_mode
        End Get
        Set(value As Integer)
            _save_mode = value
        End Set
    End Property

    ''' <summary>
    ''' Runs before view state and post data are applied. It resets every field, then refills them
    ''' from the stored record, so posted values can still override them later in the life cycle.
    ''' </summary>
    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init

        ' The event is shared, so every live instance is attached to it; Page_Unload removes this
        ' handler so the delegate does not outlive the request.
        AddHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event

        cb_edit_active.Checked = False
        cb_display_on_sydavia_site.Checked = False
        cb_display_on_oblavik_site.Checked = False
        tb_edit_headline.Text = String.Empty
        tb_edit_introduction.Text = String.Empty
        tb_edit_story.Text = String.Empty
        tb_edit_quote_name.Text = String.Empty
        tb_edit_quote.Text = String.Empty
        tb_edit_publish_date.Text = String.Empty
        tb_edit_introduction.Text = String.Empty

        lst_retailers.ClearSelection()

        ' Rebinds the retailer list on every request and adds a "Please choose" entry with value 0
        ' at the top. Index 0 is therefore the blank choice, and saving with it stores retailer_id
        ' 0.
        Dim _items As New retailer_collection()
        _items.get_all_index_items()
        lst_retailers.DataSource = _items
        lst_retailers.DataBind()
        Dim _blank_item As New ListItem()
        _blank_item.Value = "0"
        _blank_item.Text = "Please choose …"
        lst_retailers.Items.Insert(0, _blank_item)

        ' item_id is an Integer, so this test passes for every value, 0 included; the ID check on
        ' the loaded record is what actually decides.
        If IsNumeric(item_id) Then                                                  'We will only do work if there is a current item_id ...
            Dim _item As New news(item_id, True)
            If _item.ID <> 0 Then
                If _item.redundant_record = 1 Then
                    ph_edit_redundant_record.Visible = True
                Else
                    ph_edit_redundant_record.Visible = False
                End If
                cb_edit_active.Checked = Convert.ToBoolean(_item.active)
                cb_display_on_sydavia_site.Checked = Convert.ToBoolean(_item.display_on_sydavia_site)
                cb_display_on_oblavik_site.Checked = Convert.ToBoolean(_item.display_on_oblavik_site)
                tb_edit_headline.Text = _item.headline
                tb_edit_introduction.Text = _item.introduction
                tb_edit_story.Text = _item.story
                tb_edit_quote_name.Text = _item.quote_name
                tb_edit_quote.Text = _item.quote
                If IsDate(_item.publish_date) Then
                    ' The date is shown as dd/MM/yyyy but saved as yyyy-MM-dd. The round trip
                    ' depends on CDate reading the displayed form under the current culture.
                    tb_edit_publish_date.Text = CDate(_item.publish_date).ToString("dd/MM/yyyy")
                End If
                ' Selects the first entry whose value equals the stored retailer id; if no entry
                ' matches, the blank entry stays unselected as well.
                For Each _filter_item As ListItem In lst_retailers.Items
                    If CInt(_filter_item.Value) = _item.retailer_id Then
                        _filter_item.Selected = True
                        Exit For
                    End If
                Next
                If Not IsDate(hf_native_lock_timestamp.Value) Then
                    hf_native_lock_timestamp.Value = locked_timestamp
                End If
                ' Only edits hand the current audit dataset to the controller up front, so a later
                ' save has something to compare against.
                If save_mode = 2 Then                                                   'Edit item
                    Dim item_events As New events_controller()
                    item_events.prepare_save_controller(_item.audit_dataset, e)
                End If
                setup_buttons()
            Else
                ' A missing record hides the Panel that the parent holds under the parent's own
                ' ID. CType fails if that control is not a Panel.
                Dim _panel As Panel = CType(Parent.FindControl(Parent.ID), Panel)
                _panel.Visible = False
            End If
        End If

    End Sub

    Public Sub setup_buttons()

        ' Applied after the fields are loaded. A new item shows Cancel with an "Add" label; an
        ' edit hides Cancel and labels the button "Close".
        Select Case save_mode
            Case 1                                                                      'New item
                btn_cancel_add.Visible = True
                btn_edit_save.Text = "Add"
            Case 2                                                                      'Edit item
                btn_cancel_add.Visible = False
                btn_edit_save.Text = "Close"
        End Select

    End Sub

    Private Sub btn_cancel_add_Click(sender As Object, e As EventArgs) Handles btn_cancel_add.Click

        Dim item_events As New events_controller()
        ' The controller receives the id as a string, for example "42", and handles the cancelled
        ' add.
        item_events.add_cancel_click(item_id.ToString, e)

    End Sub

    ''' <summary>
    ''' Discards unsaved input by reloading the stored record. It repeats Page_Init's loading steps
    ''' but skips setup_buttons and does not hide the form when the record is gone.
    ''' </summary>
    Private Sub btn_edit_revert_Click(sender As Object, e As EventArgs) Handles btn_edit_revert.Click

        Dim _item As New news(item_id, True)
        If _item.ID <> 0 Then
            ' The list is cleared before rebinding, so the old selection and the blank entry are
            ' not duplicated.
            lst_retailers.Items.Clear()
            Dim _items As New retailer_collection()
            _items.get_all_index_items()
            lst_retailers.DataSource = _items
            lst_retailers.DataBind()
            Dim _blank_item As New ListItem()
            _blank_item.Value = "0"
            _blank_item.Text = "Please choose …"
            lst_retailers.Items.Insert(0, _blank_item)
            If _item.redundant_record = 1 Then
                ph_edit_redundant_record.Visible = True
            Else
                ph_edit_redundant_record.Visible = False
            End If
            cb_edit_active.Checked = Convert.ToBoolean(_item.active)
            cb_display_on_sydavia_site.Checked = Convert.ToBoolean(_item.display_on_sydavia_site)
            cb_display_on_oblavik_site.Checked = Convert.ToBoolean(_item.display_on_oblavik_site)
            tb_edit_headline.Text = _item.headline
            tb_edit_introduction.Text = _item.introduction
            tb_edit_story.Text = _item.story
            tb_edit_quote_name.Text = _item.quote_name
            tb_edit_quote.Text = _item.quote
            ' If the stored date does not parse, the posted text in the date box is left as it is
            ' rather than cleared.
            If IsDate(_item.publish_date) Then
                tb_edit_publish_date.Text = CDate(_item.publish_date).ToString("dd/MM/yyyy")
            End If
            For Each _filter_item As ListItem In lst_retailers.Items
                If CInt(_filter_item.Value) = _item.retailer_id Then
                    _filter_item.Selected = True
                    Exit For
                End If
            Next
            If Not IsDate(hf_native_lock_timestamp.Value) Then
                hf_native_lock_timestamp.Value = locked_timestamp
            End If
            If save_mode = 2 Then                                                   'Edit item
                Dim item_events As New events_controller()
                item_events.prepare_save_controller(_item.audit_dataset, e)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Accepts the save only if this browser still holds the lock. It then validates, copies the
    ''' fields onto a freshly loaded record and passes its audit dataset to the controller. A denied
    ''' lock reports who holds it.
    ''' </summary>
    Private Sub btn_edit_save_Click(sender As Object, e As EventArgs) Handles btn_edit_save.Click

        'Authenticate if locked 
        Dim _item As New news(item_id, False)
        Dim _authenticated As Boolean = False
        Dim _current_timestamp As String = Guid.NewGuid().ToString()

        If save_mode = 2 Then                                                               'Edit item
            ' For an edit, both lock times must parse; if either is blank, the user is treated as
            ' not holding the lock.
            If IsDate(_item.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                ' Example: a stored lock of 10:15:30 and a hidden field of 10:15:30 give a
                ' difference of 0 seconds. If the session's user id also equals lock_user_id, the
                ' edit is allowed; 10:15:31 would deny it.
                If DateDiff(DateInterval.Second, CDate(_item.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0 And _item.lock_user_id = Session(Application("user_session_id")) Then
                    _authenticated = True
                    ' Renews the lock right away in both the page and the store, so the next check
                    ' from this form compares equal times again.
                    Dim save_timestamp As DateTime = Now
                    hf_native_lock_timestamp.Value = save_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                    _item.lock_timestamp = save_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                    _item.Save()
                End If
            End If
        Else
            _authenticated = True
        End If

        'Validate data
        form_error = False
        ' Page.IsValid reflects the page's validators and must be read after validation has run,
        ' which is true inside a button click handler.
        If Page.IsValid = False Then
            form_error = True
        End If

        'Perform any database action 
        Dim _item_copy As New news(item_id, True)
        If form_error = False Then
            If _authenticated Then
                ' Fields are copied onto a copy reloaded from the store, so any column this form
                ' does not show keeps its stored value.
                With _item_copy
                    .redundant_record = _item_copy.redundant_record
                    .active = Convert.ToInt32(cb_edit_active.Checked)
                    .display_on_sydavia_site = Convert.ToInt32(cb_display_on_sydavia_site.Checked)
                    .display_on_oblavik_site = Convert.ToInt32(cb_display_on_oblavik_site.Checked)
                    .headline = tb_edit_headline.Text.Trim()
                    .introduction = tb_edit_introduction.Text.Trim()
                    .story = tb_edit_story.Text.Trim()
                    .quote_name = tb_edit_quote_name.Text.Trim()
                    .quote = tb_edit_quote.Text.Trim()
                    If IsDate(tb_edit_publish_date.Text.Trim) Then
                        .publish_date = CDate(tb_edit_publish_date.Text.Trim()).ToString("yyyy-MM-dd")
                    Else
                        .publish_date = ""
                    End If
                    ' The blank entry gives retailer_id 0.
                    .retailer_id = CInt(lst_retailers.SelectedValue.ToString)
                    ' The saved values release the lock, so other users may edit once the
                    ' controller commits.
                    .lock_timestamp = ""                                                                    'Remove lock post save
                    .lock_user_id = 0
                End With
                _item_copy.refresh_audit_dataset()
                Dim item_events As New events_controller()
                ' This local variable shadows the save_mode property, so mode 0 is passed whatever
                ' the form's mode is.
                Dim save_mode As Integer = 0
                item_events.action_save_controller(save_mode, _item_copy.audit_dataset, e)
            Else
                Dim _user As New user_base(_item_copy.lock_user_id, False)
                ' Builds the message as the lock holder's screen name plus " (on dd/MM/yyyy at
                ' HH:mm:ss)", or the name alone when the lock time does not parse.
                Dim denied_user As String = _user.screen_name & If(IsDate(_item_copy.lock_timestamp), " (on " & CDate(_item_copy.lock_timestamp).ToString("dd/MM/yyyy") & " at " & CDate(_item_copy.lock_timestamp).ToString("HH:mm:ss") & ")", "")
                Dim item_events As New events_controller()
                item_events.edit_save_denied_click(denied_user, e)
            End If
        Else                                                                        'Show any validation errors
            If form_error Then
                Dim _scrip As New StringBuilder()
                ' Shows the client-side error popup once the partial postback renders; the key
                ' "show_error" keeps it registered only once per response.
                _scrip.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
                ScriptManager.RegisterStartupScript(pnl_edit, pnl_edit.GetType(), "show_error", _scrip.ToString(), True)
            End If
        End If

    End Sub

    Private Sub btn_edit_delete_Click(sender As Object, e As EventArgs) Handles btn_edit_delete.Click

    End Sub

    ''' <summary>
    ''' When the postback came from the tab strip or a silent-save control, the form that the click
    ''' removes is saved here; the form the page shows and other postbacks save nothing.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        ' The Finally block detaches the shared-event handler even if loading or saving throws.
        Try

        ' Loaded without the second flag, unlike the copies that receive field values. It is used
        ' only for the lock check and for carrying the lock forward.
        Dim _item As New news(item_id, False)

        'Is this validated from a click event on a bottom bar tab item, otherwise unlock item, we do not save ...
        Dim _silent_save As Boolean = False
        Dim postBackControlId As String = getPostBackControlID()
        ' A one-character control ID counts as a silent-save trigger.
        If postBackControlId.Length = 1 Then
            _silent_save = True
        End If

        If Not _silent_save Then
            ' An ID of exactly two parts whose second part is numeric, such as "tab_3", also
            ' counts. "btn_edit_save" splits into three parts and does not, and neither does the
            ' fallback "auto".
            Dim _controlId_fragments() As String = postBackControlId.Split("_"c)
            If _controlId_fragments.Count = 2 Then
                If IsNumeric(_controlId_fragments(1)) Then
                    _silent_save = True
                End If
            End If
        End If

        ' A postback from "bl_tabs" or a silent trigger saves only while Context.Items holds no
        ' "edit_form_shown" marker for this request.
        If (postBackControlId = "bl_tabs" Or _silent_save) And Context.Items("edit_form_shown") Is Nothing Then

            'Authenticate if locked
            Dim _authenticated As Boolean = False
            Dim _current_timestamp As String = Guid.NewGuid().ToString()
            ' Repeats the Save button's lock check, including renewing the lock time in the hidden
            ' field and the store.
            If save_mode = 2 Then                                                   'Edit item
                If IsDate(_item.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                    If DateDiff(DateInterval.Second, CDate(_item.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0 And _item.lock_user_id = Session(Application("user_session_id")) Then
                        _authenticated = True
                        Dim save_timestamp As DateTime = Now
                        hf_native_lock_timestamp.Value = save_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                        _item.lock_timestamp = save_timestamp.ToString("yyyy-MM-dd HH:mm:ss")
                        _item.Save()
                    End If
                End If
            Else                                                                    'New item
                _authenticated = True
            End If
            form_error = False
            Dim _item_copy As New news(item_id, True)
            ' Unload validates by hand instead of through the page validators. It needs a
            ' non-blank headline and a publish date that parses, so an empty date blocks this save
            ' even though the Save button path allows it.
            If tb_edit_headline.Text.Trim.Length = 0 Or IsDate(tb_edit_publish_date.Text.Trim) = False Then
                form_error = True
            End If
            If form_error = False Then
                If _authenticated Then
                    With _item_copy
                        .redundant_record = _item_copy.redundant_record
                        .active = Convert.ToInt32(cb_edit_active.Checked)
                        .display_on_sydavia_site = Convert.ToInt32(cb_display_on_sydavia_site.Checked)
                        .display_on_oblavik_site = Convert.ToInt32(cb_display_on_oblavik_site.Checked)
                        .headline = tb_edit_headline.Text.Trim()
                        .introduction = tb_edit_introduction.Text.Trim()
                        .story = tb_edit_story.Text.Trim()
                        .quote_name = tb_edit_quote_name.Text.Trim()
                        .quote = tb_edit_quote.Text.Trim()
                        If IsDate(tb_edit_publish_date.Text.Trim) Then
                            .publish_date = CDate(tb_edit_publish_date.Text.Trim()).ToString("yyyy-MM-dd")
                        Else
                            .publish_date = ""
                        End If
                        .retailer_id = CInt(lst_retailers.SelectedValue.ToString)
                        ' A silent save releases the lock. A "bl_tabs" save keeps it, rewriting a
                        ' parseable time as yyyy-MM-dd HH:mm:ss; because of the check above, that
                        ' is the freshly renewed time.
                        If _silent_save Then                                                                    'Remove lock post save
                            .lock_timestamp = ""
                            .lock_user_id = 0
                        Else                                                                                    'Keep lock post save
                            .lock_timestamp = If(IsDate(_item.lock_timestamp), CDate(_item.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss"), _item.lock_timestamp)
                            .lock_user_id = _item.lock_user_id
                        End If
                    End With
                    _item_copy.refresh_audit_dataset()
                    ' This local variable again shadows the property: a silent save passes 2 and a
                    ' tab save passes 1, the modes the response handler uses to decide the lock.
                    Dim save_mode As Integer
                    If _silent_save Then
                        save_mode = 2
                    Else
                        save_mode = 1
                    End If
                    Dim item_events As New events_controller()
                    item_events.action_save_controller(save_mode, _item_copy.audit_dataset, e)
                    ' Afterwards the audit data is cleared and the controller is given the lock
                    ' time that was kept, or "" when it was released.
                    item_events.clear_audit(Nothing, e)
                    item_events.lock_timestamp_update(_item_copy.lock_timestamp, e)
                End If
            ElseIf _authenticated Then
                ' When the input is invalid but the lock checked out, no field changes are
                ' written; only the lock state is stored.
                With _item_copy                                                                                       'Restore an unlocked version, if that was the original status
                    If _silent_save Then                                                                              'Remove lock post save
                        .lock_timestamp = ""
                        .lock_user_id = 0
                    Else                                                                                              'Keep lock post save
                        .lock_timestamp = If(IsDate(_item.lock_timestamp), CDate(_item.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss"), _item.lock_timestamp)
                        .lock_user_id = _item.lock_user_id
                    End If
                    .Save()
                End With
            End If
        End If

        Finally
        ' Each request's Page_Init adds a handler; removing it here keeps delegates from piling up
        ' on the shared event.
        RemoveHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event
        End Try

    End Sub

    ''' <summary>
    ''' Applies the controller's answer. sender converts to a Boolean that says whether to write the
    ''' field values, and save_silent_mode decides whether the lock survives.
    ''' </summary>
    Private Sub external_save_controller_response_event(save_silent_mode As Integer, sender As Object, e As EventArgs)
        ' The event is shared, so an instance created for another request may also be attached.
        ' Only the instance serving the current request acts.
        If Context IsNot HttpContext.Current Then Exit Sub

        Dim save_changes As Boolean = CBool(sender)
        Dim item_events As New events_controller()
        Dim _item_id As String = item_id.ToString()
        Dim _item_copy As New news(item_id, True)

        If save_changes Then
            With _item_copy
                .redundant_record = _item_copy.redundant_record
                .active = Convert.ToInt32(cb_edit_active.Checked)
                .display_on_sydavia_site = Convert.ToInt32(cb_display_on_sydavia_site.Checked)
                .display_on_oblavik_site = Convert.ToInt32(cb_display_on_oblavik_site.Checked)
                .headline = tb_edit_headline.Text.Trim()
                .introduction = tb_edit_introduction.Text.Trim()
                .story = tb_edit_story.Text.Trim()
                .quote_name = tb_edit_quote_name.Text.Trim()
                .quote = tb_edit_quote.Text.Trim()
                If IsDate(tb_edit_publish_date.Text.Trim) Then
                    .publish_date = CDate(tb_edit_publish_date.Text.Trim()).ToString("yyyy-MM-dd")
                Else
                    .publish_date = ""
                End If
                .retailer_id = CInt(lst_retailers.SelectedValue.ToString)
                ' Modes 0 and 2 release the lock. Mode 1 keeps it, and CDate then expects the
                ' stored lock time to parse as a date.
                If save_silent_mode = 0 Or save_silent_mode = 2 Then                                                        'Remove lock post save or change is still locked for saving by user
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else                                                                                                        'Keep lock post save
                    .lock_timestamp = CDate(_item_copy.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = _item_copy.lock_user_id
                End If
            End With
            _item_copy.Save()
            ' Only mode 0, the Save button's path, reports back. It uses the property save_mode, 1
            ' for add or 2 for edit, to choose the notification.
            If save_silent_mode = 0 Then
                If save_mode = 1 Then item_events.add_save_click(_item_id, e)
                If save_mode = 2 Then item_events.edit_save_click(_item_id, e)
            End If
        Else
            ' When the changes are not saved, the record is still written back so that its lock
            ' state follows the same mode rule.
            With _item_copy                                                                                              'Restore an unlocked version, if that was the original status
                If save_silent_mode = 0 Or save_silent_mode = 2 Then                                                     'Remove lock post save or change is still locked for saving by user
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else                                                                                                     'Keep lock post save
                    .lock_timestamp = CDate(_item_copy.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = _item_copy.lock_user_id
                End If
                .Save()
            End With
            ' Again only the Save button's path tells the controller that nothing was saved.
            If save_silent_mode = 0 Then
                item_events.no_changes_saved_click(_item_id, e)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the short ID of the control that caused the postback, or "auto" when it cannot be
    ''' found.
    ''' </summary>
    Private Function getPostBackControlID() As String

        Try
            Dim ctl As Control = Nothing
            ' Get ID of the control from the request parameters
            Dim controlIdOrName As String = Me.Page.Request.Params("__EVENTTARGET")

            ' Check whether a valid control id/name exists in the request parameters
            If Not (controlIdOrName Is Nothing) AndAlso Not (controlIdOrName = String.Empty) Then
                ' __EVENTTARGET is filled when a postback goes through the client script, for
                ' example from link buttons or auto-postback controls.
                ctl = Me.Page.FindControl(controlIdOrName)
            Else
                ' Locate the control that triggered the postback
                Dim nameAsKey As String = String.Empty
                Dim formKey As String = Nothing

                ' Iterate through form keys
                Dim ctlAsButton As Control = Nothing

                ' Plain submit buttons leave __EVENTTARGET empty but post their own name as a form
                ' key, so the first key that resolves to a Button or ImageButton is taken.
                For Each formKey In Me.Page.Request.Form
                    ' An image button posts its click position as name.x and name.y; removing the
                    ' last two characters gives back the control's name.
                    If formKey.EndsWith(".x") OrElse formKey.EndsWith(".y") Then
                        ' Strip the postfix added to native browser buttons and image buttons
                        nameAsKey = formKey.Substring(0, formKey.Length - 2)
                        ctlAsButton = Me.Page.FindControl(nameAsKey)
                    Else
                        ctlAsButton = Me.Page.FindControl(formKey)
                    End If

                    If TypeOf ctlAsButton Is Button OrElse TypeOf ctlAsButton Is ImageButton Then
                        ctl = ctlAsButton
                        Exit For
                    End If
                Next
            End If

            ' If no control was found, ctl is Nothing; the resulting exception is caught below and
            ' becomes "auto".
            Return ctl.ID
        Catch ex As Exception
            Return "auto"
        End Try

    End Function

End Class
