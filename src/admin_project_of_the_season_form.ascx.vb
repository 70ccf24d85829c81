' Edits one project-of-the-season record: a project type, a season, three distinct entries chosen
' from lists, and an active flag. Page_Init fills the lists from the record and subscribes to the
' events controller's save response. In save_mode 1 the lists hold every active project not yet
' entered; in other modes they hold only the record's current projects. The save, delete and
' unload paths each check the edit lock before acting. That check compares the record's
' lock_timestamp and lock_user_id with hf_native_lock_timestamp and the session user, then renews
' the lock. Form values are written in external_save_controller_response_event, and Page_Unload
' also saves silently on a tab postback.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class admin_project_of_the_season_form
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Set by btn_edit_save_Click and Page_Unload when page validation fails, a required choice is
    ''' missing or entries repeat; True sends the save into its error path instead of the save
    ''' controller.
    ''' </summary>
    Private _form_error As Boolean
    ''' <summary>
    ''' Record key passed to every project_of_the_season load; a key whose loaded record has ID 0
    ''' makes Page_Init hide the parent panel.
    ''' </summary>
    Public _item_id As Integer
    ''' <summary>
    ''' Lock time handed in by the host; Page_Init copies it into hf_native_lock_timestamp only
    ''' while that field holds no date.
    ''' </summary>
    Public _locked_timestamp As String
    ''' <summary>
    ''' 1 builds the add form (full entry lists, placeholders, Add label, cancel button). Any other
    ''' value gets the single-item edit lists in Page_Init, but only 2 runs the lock checks,
    ''' prepare_save_controller and the Close label.
    ''' </summary>
    Public _save_mode As Integer

    Public Property form_error() As Boolean
        Get
            Return (_form_error)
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
    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' this event fires before load

        AddHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event

        ' Checkbox and selections are reset first so the values set below come only from the
        ' stored record; the handler added just above is removed in Page_Unload's Finally block,
        ' which ties the subscription to this request.
        cb_edit_active.Checked = False

        lst_project_types.ClearSelection()
        lst_season.ClearSelection()

        lst_entry_1.ClearSelection()
        lst_entry_2.ClearSelection()
        lst_entry_3.ClearSelection()


        ' AutoPostBack stays off unless the add branch turns it on, so outside add mode a type
        ' change causes no postback of its own.
        lst_project_types.AutoPostBack = False

        Dim this_project_of_the_season As Sydavia.project_of_the_season
        ' The record is loaded once here and drives every list; in save_mode 1 the type list
        ' ignores the project type passed to populate_project_types_list.
        this_project_of_the_season = New Sydavia.project_of_the_season(item_id, True)

        populate_project_types_list(this_project_of_the_season.project_type)

        ' Argument 0 is the value of the type list's placeholder, matching the call
        ' lst_project_types_SelectedIndexChanged makes with the chosen type. Each project becomes
        ' three separate ListItem objects, one per list, so each list's Selected state stays its
        ' own.
        If save_mode = 1 Then
            Dim all_active_your_projects As Sydavia.your_project_collection
            all_active_your_projects = New Sydavia.your_project_collection
            all_active_your_projects.get_all_active_your_projects_not_entered_by_date_ASC(0)
            For Each li As Sydavia.your_project In all_active_your_projects
                Dim all_actives_li_1 As New ListItem
                all_actives_li_1.Value = li.ID
                all_actives_li_1.Text = li.project_date & " " & li.retailer_name
                lst_entry_1.Items.Add(all_actives_li_1)

                Dim all_actives_li_2 As New ListItem
                all_actives_li_2.Value = li.ID
                all_actives_li_2.Text = li.project_date & " " & li.retailer_name
                lst_entry_2.Items.Add(all_actives_li_2)

                Dim all_actives_li_3 As New ListItem
                all_actives_li_3.Value = li.ID
                all_actives_li_3.Text = li.project_date & " " & li.retailer_name
                lst_entry_3.Items.Add(all_actives_li_3)
            Next
            ' The placeholders carry value 0 and go in at index 0 after the loop, so they head
            ' each list; Page_Unload treats 0 as no choice, and the save button's uniqueness rule
            ' rejects two lists left at 0.
            Dim first_li_1 As New ListItem
            first_li_1.Value = "0"
            first_li_1.Text = "Please choose …"

            Dim first_li_2 As New ListItem
            first_li_2.Value = "0"
            first_li_2.Text = "Please choose …"

            Dim first_li_3 As New ListItem
            first_li_3.Value = "0"
            first_li_3.Text = "Please choose …"


            lst_entry_1.Items.Insert(0, first_li_1)
            lst_entry_2.Items.Insert(0, first_li_2)
            lst_entry_3.Items.Insert(0, first_li_3)
            lst_project_types.AutoPostBack = True

        Else
            ' Each entry list receives only the record's current project, so the three entries
            ' shown cannot be changed in this form.
            Dim current_your_project_1 As Sydavia.your_project
            Dim current_your_project_2 As Sydavia.your_project
            Dim current_your_project_3 As Sydavia.your_project

            ' Each current project is loaded by the ID stored in the record; its date and retailer
            ' name form the item text, the same format as the add lists.
            current_your_project_1 = New Sydavia.your_project(this_project_of_the_season.your_project_id_1, False)
            current_your_project_2 = New Sydavia.your_project(this_project_of_the_season.your_project_id_2, False)
            current_your_project_3 = New Sydavia.your_project(this_project_of_the_season.your_project_id_3, False)

            Dim current_your_project_li_1 As New ListItem
            current_your_project_li_1.Value = current_your_project_1.ID
            current_your_project_li_1.Text = current_your_project_1.project_date & " " & current_your_project_1.retailer_name
            lst_entry_1.Items.Add(current_your_project_li_1)

            Dim current_your_project_li_2 As New ListItem
            current_your_project_li_2.Value = current_your_project_2.ID
            current_your_project_li_2.Text = current_your_project_2.project_date & " " & current_your_project_2.retailer_name
            lst_entry_2.Items.Add(current_your_project_li_2)

            Dim current_your_project_li_3 As New ListItem
            current_your_project_li_3.Value = current_your_project_3.ID
            current_your_project_li_3.Text = current_your_project_3.project_date & " " & current_your_project_3.retailer_name
            lst_entry_3.Items.Add(current_your_project_li_3)

            btn_edit_revert.Visible = False

            Dim pos_votes_1 As Integer
            Dim pos_votes_2 As Integer
            Dim pos_votes_3 As Integer

            ' Positive votes per entry gate deletion: delete shows only when all three counts are
            ' 0, and any vote shows lbl_voting_started instead. btn_edit_delete_Click repeats the
            ' same test on click.
            pos_votes_1 = this_project_of_the_season.get_pos_votes_by_yk(this_project_of_the_season.your_project_id_1)
            pos_votes_2 = this_project_of_the_season.get_pos_votes_by_yk(this_project_of_the_season.your_project_id_2)
            pos_votes_3 = this_project_of_the_season.get_pos_votes_by_yk(this_project_of_the_season.your_project_id_3)

            If pos_votes_1 = 0 And pos_votes_2 = 0 And pos_votes_3 = 0 Then
                lbl_voting_started.Visible = False
                btn_edit_delete.Visible = True
            Else
                lbl_voting_started.Visible = True
                btn_edit_delete.Visible = False
            End If

        End If

        If IsNumeric(item_id) Then
            ' ID 0 means no stored record matched item_id; then the enclosing panel is hidden
            ' instead of filling the form.
            If this_project_of_the_season.ID <> 0 Then
                If this_project_of_the_season.redundant_record = 1 Then
                    ph_edit_redundant_record.Visible = True
                Else
                    ph_edit_redundant_record.Visible = False
                End If
                ' A 0 clears the box and a nonzero number checks it, matching the Convert.ToInt32
                ' write in the save paths.
                cb_edit_active.Checked = Convert.ToBoolean(this_project_of_the_season.active)

                Dim dt As DataTable
                dt = New DataTable

                If IsDate(this_project_of_the_season.season_start_date) Then
                    'pass filter in case the current profile was made inactive
                    dt = this_project_of_the_season.get_seasons_dt(CDate(this_project_of_the_season.season_start_date))
                Else
                    dt = this_project_of_the_season.get_seasons_dt(Nothing)
                End If

                ' Each season row becomes an item whose value is season_start_date and whose text
                ' is season_name; the save paths later store that text as season_title and the
                ' value, reformatted, as season_start_date.
                For Each row As DataRow In dt.Rows
                    Dim li_season As New ListItem
                    li_season.Value = row("season_start_date")
                    li_season.Text = row("season_name")
                    lst_season.Items.Add(li_season)
                Next

                ' Selection compares parsed dates, not strings, so a stored date and a row value
                ' written in different formats still match. The placeholder isn't inserted yet, so
                ' every value checked here comes from a season row.
                If IsDate(this_project_of_the_season.season_start_date) Then
                    For i As Integer = 0 To lst_season.Items.Count - 1
                        If CDate(lst_season.Items(i).Value) = CDate(this_project_of_the_season.season_start_date) Then
                            lst_season.Items(i).Selected = True
                            Exit For
                        End If
                    Next
                End If

                ' The placeholder is inserted after the selection loop, and Insert at index 0
                ' leaves the chosen season selected.
                If save_mode = 1 Then
                    Dim first_li_season As New ListItem
                    first_li_season.Value = "0"
                    first_li_season.Text = "Please choose …"
                    lst_season.Items.Insert(0, first_li_season)
                End If


                ' CInt parses each value, so a stored project ID 0 selects the add-mode
                ' placeholder; in other modes the single item is the record's own project and is
                ' selected.
                For i As Integer = 0 To lst_entry_1.Items.Count - 1
                    If CInt(lst_entry_1.Items(i).Value) = this_project_of_the_season.your_project_id_1 Then
                        lst_entry_1.Items(i).Selected = True
                        Exit For
                    End If
                Next

                For i As Integer = 0 To lst_entry_2.Items.Count - 1
                    If CInt(lst_entry_2.Items(i).Value) = this_project_of_the_season.your_project_id_2 Then
                        lst_entry_2.Items(i).Selected = True
                        Exit For
                    End If
                Next

                For i As Integer = 0 To lst_entry_3.Items.Count - 1
                    If CInt(lst_entry_3.Items(i).Value) = this_project_of_the_season.your_project_id_3 Then
                        lst_entry_3.Items(i).Selected = True
                        Exit For
                    End If
                Next


                ' The hidden field is the browser's copy of the lock time: a date already in it is
                ' kept, otherwise it is seeded from locked_timestamp. Save, delete and unload
                ' compare it, to the second, with the stored lock_timestamp.
                If Not IsDate(hf_native_lock_timestamp.Value) Then
                    hf_native_lock_timestamp.Value = locked_timestamp
                End If

                ' Only edit mode hands the record's audit_dataset to the events controller here;
                ' the save paths later refresh that dataset from the form and pass it to
                ' action_save_controller.
                If save_mode = 2 Then
                    Dim events_controller As Sydavia.events_controller
                    events_controller = New Sydavia.events_controller

                    events_controller.prepare_save_controller(this_project_of_the_season.audit_dataset, e)

                End If

                setup_buttons()


            Else
                ' the current record no longer exists - possibly deleted in another browser window
                Dim pnl_close As Panel
                ' The parent is looked up through itself by its own ID and treated as a Panel;
                ' hiding it removes the whole form from the page.
                pnl_close = Me.Parent.FindControl(Me.Parent.ID)
                pnl_close.Visible = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' Add mode offers the placeholder (0) and both types (1 and 2) with nothing selected. Other
    ''' modes add only the record's own type, preselected, so a type other than 1 or 2 leaves the
    ''' list empty.
    ''' </summary>
    Public Sub populate_project_types_list(ByVal current_pos_project_type As Integer)
        If save_mode = 1 Then
            Dim first_li As New ListItem
            first_li.Value = "0"
            first_li.Text = "Please choose"
            lst_project_types.Items.Add(first_li)

            Dim li_1 As New ListItem
            li_1.Value = "1"
            li_1.Text = "Your Kitchen"
            lst_project_types.Items.Add(li_1)

            Dim li_2 As New ListItem
            li_2.Value = "2"
            li_2.Text = "Your Bathroom"
            lst_project_types.Items.Add(li_2)

        Else
            Select Case current_pos_project_type
                Case 1
                    Dim li_1 As New ListItem
                    li_1.Value = "1"
                    li_1.Text = "Your Kitchen"
                    li_1.Selected = True
                    lst_project_types.Items.Add(li_1)
                Case 2
                    Dim li_2 As New ListItem
                    li_2.Value = "2"
                    li_2.Text = "Your Bathroom"
                    li_2.Selected = True
                    lst_project_types.Items.Add(li_2)

            End Select

        End If
    End Sub
    ''' <summary>
    ''' Only modes 1 and 2 change the buttons; any other save_mode leaves the cancel button and save
    ''' label unchanged.
    ''' </summary>
    Sub setup_buttons()
        Select Case save_mode
            Case 1
                btn_cancel_add.Visible = True
                btn_edit_save.Text = "Add"

            Case 2
                btn_cancel_add.Visible = False
                btn_edit_save.Text = "Close"
        End Select
    End Sub

    ''' <summary>
    ''' Reached when the type list posts back, which only happens with AutoPostBack on in add mode.
    ''' The entry lists are rebuilt for the chosen type, dropping earlier entry choices, and the
    ''' placeholders go back at index 0.
    ''' </summary>
    Private Sub lst_project_types_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_project_types.SelectedIndexChanged
        If save_mode = 1 Then
            lst_entry_1.Items.Clear()
            lst_entry_2.Items.Clear()
            lst_entry_3.Items.Clear()

            Dim all_active_your_projects As Sydavia.your_project_collection
            all_active_your_projects = New Sydavia.your_project_collection
            ' The type's value is passed on, so the placeholder gives "0", the same value Init
            ' passes.
            all_active_your_projects.get_all_active_your_projects_not_entered_by_date_ASC(lst_project_types.SelectedValue)
            For Each li As Sydavia.your_project In all_active_your_projects
                Dim all_actives_li_1 As New ListItem
                all_actives_li_1.Value = li.ID
                all_actives_li_1.Text = li.project_date & " " & li.retailer_name
                lst_entry_1.Items.Add(all_actives_li_1)

                Dim all_actives_li_2 As New ListItem
                all_actives_li_2.Value = li.ID
                all_actives_li_2.Text = li.project_date & " " & li.retailer_name
                lst_entry_2.Items.Add(all_actives_li_2)

                Dim all_actives_li_3 As New ListItem
                all_actives_li_3.Value = li.ID
                all_actives_li_3.Text = li.project_date & " " & li.retailer_name
                lst_entry_3.Items.Add(all_actives_li_3)
            Next
            Dim first_li_1 As New ListItem
            first_li_1.Value = "0"
            first_li_1.Text = "Please choose …"

            Dim first_li_2 As New ListItem
            first_li_2.Value = "0"
            first_li_2.Text = "Please choose …"

            Dim first_li_3 As New ListItem
            first_li_3.Value = "0"
            first_li_3.Text = "Please choose …"


            lst_entry_1.Items.Insert(0, first_li_1)
            lst_entry_2.Items.Insert(0, first_li_2)
            lst_entry_3.Items.Insert(0, first_li_3)
            lst_project_types.AutoPostBack = True

        End If


    End Sub

    ''' <summary>
    ''' Cancel only forwards the record key, as text, to add_cancel_click.
    ''' </summary>
    Private Sub btn_cancel_add_Click(sender As Object, e As EventArgs) Handles btn_cancel_add.Click
        Dim events_controller As Sydavia.events_controller
        events_controller = New Sydavia.events_controller

        events_controller.add_cancel_click(item_id.ToString, e)

    End Sub

    ''' <summary>
    ''' Revert clears every list and rebuilds it from the stored record, discarding unsaved choices.
    ''' Unlike Init, it always loads the full active-project lists and always inserts the season
    ''' placeholder, whatever the save_mode.
    ''' </summary>
    Private Sub btn_edit_revert_Click(sender As Object, e As EventArgs) Handles btn_edit_revert.Click
        Dim this_project_of_the_season As Sydavia.project_of_the_season
        this_project_of_the_season = New Sydavia.project_of_the_season(item_id, True)

        If this_project_of_the_season.ID <> 0 Then

            lst_project_types.Items.Clear()
            lst_season.Items.Clear()

            lst_entry_1.Items.Clear()
            lst_entry_2.Items.Clear()
            lst_entry_3.Items.Clear()

            ' AutoPostBack is reset to match Init: off, then on only in add mode.
            lst_project_types.AutoPostBack = False
            If save_mode = 1 Then
                lst_project_types.AutoPostBack = True
            End If

            populate_project_types_list(this_project_of_the_season.project_type)

            Dim all_active_your_projects As Sydavia.your_project_collection
            all_active_your_projects = New Sydavia.your_project_collection
            all_active_your_projects.get_all_active_your_projects_not_entered_by_date_ASC(0)
            For Each li As Sydavia.your_project In all_active_your_projects
                Dim all_actives_li_1 As New ListItem
                all_actives_li_1.Value = li.ID
                all_actives_li_1.Text = li.project_date & " " & li.retailer_name
                lst_entry_1.Items.Add(all_actives_li_1)

                Dim all_actives_li_2 As New ListItem
                all_actives_li_2.Value = li.ID
                all_actives_li_2.Text = li.project_date & " " & li.retailer_name
                lst_entry_2.Items.Add(all_actives_li_2)

                Dim all_actives_li_3 As New ListItem
                all_actives_li_3.Value = li.ID
                all_actives_li_3.Text = li.project_date & " " & li.retailer_name
                lst_entry_3.Items.Add(all_actives_li_3)
            Next

            Dim first_li_1 As New ListItem
            first_li_1.Value = "0"
            first_li_1.Text = "Please choose …"

            Dim first_li_2 As New ListItem
            first_li_2.Value = "0"
            first_li_2.Text = "Please choose …"

            Dim first_li_3 As New ListItem
            first_li_3.Value = "0"
            first_li_3.Text = "Please choose …"


            lst_entry_1.Items.Insert(0, first_li_1)
            lst_entry_2.Items.Insert(0, first_li_2)
            lst_entry_3.Items.Insert(0, first_li_3)

            If this_project_of_the_season.redundant_record = 1 Then
                ph_edit_redundant_record.Visible = True
            Else
                ph_edit_redundant_record.Visible = False
            End If
            cb_edit_active.Checked = Convert.ToBoolean(this_project_of_the_season.active)

            Dim dt As DataTable
            dt = New DataTable

            If IsDate(this_project_of_the_season.season_start_date) Then
                'pass filter in case the current profile was made inactive
                dt = this_project_of_the_season.get_seasons_dt(CDate(this_project_of_the_season.season_start_date))
            Else
                dt = this_project_of_the_season.get_seasons_dt(Nothing)
            End If


            For Each row As DataRow In dt.Rows
                Dim li_season As New ListItem
                li_season.Value = row("season_start_date")
                li_season.Text = row("season_name")
                lst_season.Items.Add(li_season)
            Next

            Dim first_li_season As New ListItem
            first_li_season.Value = "0"
            first_li_season.Text = "Please choose …"
            lst_season.Items.Insert(0, first_li_season)


            ' The placeholder is already at index 0 here, so IsDate skips its value "0" before
            ' CDate is tried on it.
            If IsDate(this_project_of_the_season.season_start_date) Then
                For i As Integer = 0 To lst_season.Items.Count - 1
                    If IsDate(lst_season.Items(i).Value) AndAlso CDate(lst_season.Items(i).Value) = CDate(this_project_of_the_season.season_start_date) Then
                        lst_season.Items(i).Selected = True
                        Exit For
                    End If
                Next
            End If

            For i As Integer = 0 To lst_entry_1.Items.Count - 1
                If CInt(lst_entry_1.Items(i).Value) = this_project_of_the_season.your_project_id_1 Then
                    lst_entry_1.Items(i).Selected = True
                    Exit For
                End If
            Next

            For i As Integer = 0 To lst_entry_2.Items.Count - 1
                If CInt(lst_entry_2.Items(i).Value) = this_project_of_the_season.your_project_id_2 Then
                    lst_entry_2.Items(i).Selected = True
                    Exit For
                End If
            Next

            For i As Integer = 0 To lst_entry_3.Items.Count - 1
                If CInt(lst_entry_3.Items(i).Value) = this_project_of_the_season.your_project_id_3 Then
                    lst_entry_3.Items(i).Selected = True
                    Exit For
                End If
            Next

            If Not IsDate(hf_native_lock_timestamp.Value) Then
                hf_native_lock_timestamp.Value = locked_timestamp
            End If

            ' Edit mode re-registers the reloaded audit_dataset, as Init does.
            If save_mode = 2 Then
                Dim events_controller As Sydavia.events_controller
                events_controller = New Sydavia.events_controller

                events_controller.prepare_save_controller(this_project_of_the_season.audit_dataset, e)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Validates the form and then takes one of three paths. It sends the edited record to the save
    ''' controller with audit type 0, reports the lock holder through edit_save_denied_click, or
    ''' shows the error popup.
    ''' </summary>
    Private Sub btn_edit_save_Click(sender As Object, e As EventArgs) Handles btn_edit_save.Click
        Dim this_project_of_the_season As Sydavia.project_of_the_season
        this_project_of_the_season = New Sydavia.project_of_the_season(item_id, False)

        Dim lock_allowed As Boolean
        lock_allowed = False
        Dim new_lock_timestamp As String
        new_lock_timestamp = System.Guid.NewGuid.ToString
        Dim new_time As DateTime

        ' In save_mode 2 both times must be dates in the same second, and the stored lock_user_id
        ' must equal the session's user ID. Example: stored 10:15:30 and hidden 10:15:30 pass, and
        ' both become the current time. A hidden 10:15:29 gives DateDiff -1, so the save is
        ' denied. Other modes allow the save without a check.
        If save_mode = 2 Then
            If IsDate(this_project_of_the_season.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                If DateDiff(DateInterval.Second, CDate(this_project_of_the_season.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0 And this_project_of_the_season.lock_user_id = Session(Application("user_session_id")) Then
                    lock_allowed = True
                    new_time = Now
                    ' The renewed time goes to the hidden field and the record in one format, so
                    ' the next comparison, which works to the second, matches again.
                    hf_native_lock_timestamp.Value = new_time.ToString("yyyy-MM-dd HH:mm:ss")
                    this_project_of_the_season.lock_timestamp = new_time.ToString("yyyy-MM-dd HH:mm:ss")
                    this_project_of_the_season.Save()
                End If
            End If

        Else
            lock_allowed = True
        End If


        ' form_error is reset on each click; page validators run first and the uniqueness rule
        ' only if they pass.
        form_error = False
        If Not Page.IsValid Then
            form_error = True
        End If

        If Not form_error Then
            ' Any two equal values fail, including two lists both left on placeholder "0". The
            ' added CustomValidator, already invalid and in form_group, carries the message, and
            ' custom_val_entry_1 is marked invalid too.
            If lst_entry_1.SelectedValue = lst_entry_2.SelectedValue Or lst_entry_1.SelectedValue = lst_entry_3.SelectedValue Or _
               lst_entry_2.SelectedValue = lst_entry_3.SelectedValue Then
                form_error = True
                Dim val As New CustomValidator
                val.IsValid = False
                val.ErrorMessage = "Entry selections must be unique"
                val.ValidationGroup = "form_group"
                Page.Validators.Add(val)
                custom_val_entry_1.IsValid = False
            End If
        End If

        Dim this_project_of_the_season_upd As Sydavia.project_of_the_season
        ' A second load with True supplies the object whose fields are overwritten from the form.
        this_project_of_the_season_upd = New Sydavia.project_of_the_season(item_id, True)

        If Not form_error Then
            If lock_allowed Then
                ' The trimmed type value is copied, and the season item's text becomes
                ' season_title. Its value is stored as yyyy-MM-dd, or as an empty string when it
                ' isn't a date, as with the placeholder. Each entry is parsed with CInt, and
                ' clearing lock_timestamp and lock_user_id releases the lock in the data sent on.
                With this_project_of_the_season_upd
                    .redundant_record = .redundant_record
                    .active = Convert.ToInt32(cb_edit_active.Checked)
                    .project_type = lst_project_types.SelectedValue.ToString.Trim
                    .season_title = lst_season.SelectedItem.ToString.Trim

                    If IsDate(lst_season.SelectedValue) Then
                        .season_start_date = CDate(lst_season.SelectedValue).ToString("yyyy-MM-dd")
                    Else
                        .season_start_date = ""
                    End If

                    .your_project_id_1 = CInt(lst_entry_1.SelectedValue)
                    .your_project_id_2 = CInt(lst_entry_2.SelectedValue)
                    .your_project_id_3 = CInt(lst_entry_3.SelectedValue)

                    .lock_timestamp = ""
                    .lock_user_id = 0
                End With
                ' The audit dataset is refreshed after the fields change so action_save_controller
                ' receives the edited values; audit type 0 here differs from the 1 and 2 that
                ' Page_Unload uses.
                this_project_of_the_season_upd.refresh_audit_dataset()
                Dim audit_type As Integer
                audit_type = 0
                Dim events_controller As Sydavia.events_controller
                events_controller = New Sydavia.events_controller

                events_controller.action_save_controller(audit_type, this_project_of_the_season_upd.audit_dataset, e)

            Else
                ' The lock holder is loaded from the stored lock_user_id so its screen name can be
                ' shown.
                Dim user_base As Sydavia.user_base
                user_base = New Sydavia.user_base(this_project_of_the_season_upd.lock_user_id, False)
                Dim audit_note As String
                ' The denial note names the lock holder and, when a lock time is stored, the lock
                ' time as "dd/MM/yyyy" and "HH:mm:ss".
                audit_note = user_base.screen_name & If(IsDate(this_project_of_the_season_upd.lock_timestamp), " (on " & CDate(this_project_of_the_season_upd.lock_timestamp).ToString("dd/MM/yyyy") & " at " & CDate(this_project_of_the_season_upd.lock_timestamp).ToString("HH:mm:ss") & ")", "")
                Dim events_controller As Sydavia.events_controller
                events_controller = New Sydavia.events_controller
                events_controller.edit_save_denied_click(audit_note, e)
            End If
        Else
            ' error is due to fields in validators not being completed
            Dim error_script = New Text.StringBuilder
            ' The popup is shown by client script registered against pnl_edit, so it runs once the
            ' response is rendered; the key show_error registers it once per response.
            error_script.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ScriptManager.RegisterStartupScript(pnl_edit, pnl_edit.GetType, "show_error", error_script.ToString, True)
        End If
    End Sub
    ''' <summary>
    ''' Delete first requires no positive votes on any entry. The lock is then checked and renewed,
    ''' but only in save_mode 2; elsewhere lock_allowed stays False and the denial path runs. Only
    ''' after both does the delete happen.
    ''' </summary>
    Private Sub btn_edit_delete_Click(sender As Object, e As EventArgs) Handles btn_edit_delete.Click
        Dim delete_allowed As Boolean
        delete_allowed = False

        Dim this_project_of_the_season As Sydavia.project_of_the_season
        this_project_of_the_season = New Sydavia.project_of_the_season(item_id, True)

        Dim pos_votes_1 As Integer
        Dim pos_votes_2 As Integer
        Dim pos_votes_3 As Integer

        pos_votes_1 = this_project_of_the_season.get_pos_votes_by_yk(this_project_of_the_season.your_project_id_1)
        pos_votes_2 = this_project_of_the_season.get_pos_votes_by_yk(this_project_of_the_season.your_project_id_2)
        pos_votes_3 = this_project_of_the_season.get_pos_votes_by_yk(this_project_of_the_season.your_project_id_3)

        ' And evaluates all three comparisons; deletion is allowed only when every count is 0, so
        ' counts 0, 0 and 1 deny it with the voting message.
        If pos_votes_1 = 0 And pos_votes_2 = 0 And pos_votes_3 = 0 Then
            delete_allowed = True
        End If

        Dim lock_allowed As Boolean
        Dim this_project_of_the_season_upd As Sydavia.project_of_the_season
        this_project_of_the_season_upd = New Sydavia.project_of_the_season(item_id, False)
        lock_allowed = False
        Dim new_lock_timestamp As String
        new_lock_timestamp = System.Guid.NewGuid.ToString
        Dim new_time As DateTime

        ' The lock is checked and renewed even when votes already deny the delete.
        If save_mode = 2 Then
            If IsDate(this_project_of_the_season_upd.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                If DateDiff(DateInterval.Second, CDate(this_project_of_the_season_upd.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0 And this_project_of_the_season_upd.lock_user_id = Session(Application("user_session_id")) Then
                    lock_allowed = True
                    new_time = Now
                    hf_native_lock_timestamp.Value = new_time.ToString("yyyy-MM-dd HH:mm:ss")
                    this_project_of_the_season_upd.lock_timestamp = new_time.ToString("yyyy-MM-dd HH:mm:ss")
                    this_project_of_the_season_upd.Save()
                End If
            End If
        End If

        ' A third load with True reads the record after the lock renewal; its season_title is
        ' captured before delete() so the message can still name it.
        Dim this_project_of_the_season_2 As Sydavia.project_of_the_season
        this_project_of_the_season_2 = New Sydavia.project_of_the_season(item_id, True)

        If delete_allowed Then

            Dim delete_text As String

            If lock_allowed Then
                delete_text = this_project_of_the_season_2.season_title
                this_project_of_the_season_2.delete()
                Dim events_controller As Sydavia.events_controller
                events_controller = New Sydavia.events_controller

                ' this is very useful as it clears the cascade deleted audit records - unlike the cat events
                events_controller.action_audit(Nothing, e)
                events_controller.clear_audit(Nothing, e)
                ' A fresh controller instance raises the delete message after the audit calls.
                events_controller = New Sydavia.events_controller

                events_controller.edit_delete_click(delete_text, e)
            Else
                Dim user_base As Sydavia.user_base
                user_base = New Sydavia.user_base(this_project_of_the_season_2.lock_user_id, False)
                ' Same lock-holder note as in the save handler, passed to
                ' edit_delete_denied_click.
                delete_text = user_base.screen_name & If(IsDate(this_project_of_the_season_2.lock_timestamp), " (on " & CDate(this_project_of_the_season_2.lock_timestamp).ToString("dd/MM/yyyy") & " at " & CDate(this_project_of_the_season_2.lock_timestamp).ToString("HH:mm:ss") & ")", "")
                Dim events_controller As Sydavia.events_controller
                events_controller = New Sydavia.events_controller
                events_controller.edit_delete_denied_click(delete_text, e)
            End If
        Else
            Dim delete_text As String
            delete_text = "Voting has started - delete operation was denied"
            Dim events_controller As Sydavia.events_controller
            events_controller = New Sydavia.events_controller
            events_controller.edit_delete_denied_click(delete_text, e)
        End If
    End Sub
    ''' <summary>
    ''' Unload runs when a click removes the form, before the page is written, and after the
    ''' response is rendered, when the form the page shows writes nothing. Control values set here,
    ''' such as hf_native_lock_timestamp, are not sent back to the browser; the renewed lock time
    ''' reaches the next form through lock_timestamp_update.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        ' Finally removes the handler added in Page_Init even when the body throws.
        Try
        'examining current data as it will be at the end of this operation
        Dim this_project_of_the_season As Sydavia.project_of_the_season
        this_project_of_the_season = New Sydavia.project_of_the_season(item_id, False)

        Dim current_control_is_tabs As Boolean
        current_control_is_tabs = False
        Dim current_control_id As String
        ' Holds the ID of the control that caused the postback, or "auto" when none is found.
        current_control_id = getPostBackControlID()


        ' A one-character ID counts as a tab, as does an ID of exactly two underscore-separated
        ' parts ending in a number. Example: "tab_3" splits into "tab" and "3", so it is a tab.
        ' "btn_edit_save" has three parts, and "bl_tabs" ends in text, so neither is.
        If current_control_id.Length = 1 Then
            current_control_is_tabs = True
        End If

        If Not current_control_is_tabs Then
            Dim tab_array As String()
            tab_array = current_control_id.Split("_")
            If tab_array.Count = 2 Then
                If IsNumeric(tab_array(1)) Then
                    current_control_is_tabs = True
                End If
            End If

        End If

        ' Runs only for bl_tabs or a tab postback, and only when Context.Items("edit_form_shown")
        ' is unset for this request. For bl_tabs current_control_is_tabs stays False, so the lock
        ' is kept and audit type 1 is used. A tab releases the lock and uses audit type 2.
        If (current_control_id = "bl_tabs" Or current_control_is_tabs) And Context.Items("edit_form_shown") Is Nothing Then

            Dim lock_allowed As Boolean
            lock_allowed = False
            Dim new_lock_timestamp As String
            new_lock_timestamp = System.Guid.NewGuid.ToString
            Dim new_time As DateTime

            ' Same lock rule as the save button; when it passes, this_project_of_the_season
            ' carries the renewed time used below to keep the lock.
            If save_mode = 2 Then
                If IsDate(this_project_of_the_season.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                    If DateDiff(DateInterval.Second, CDate(this_project_of_the_season.lock_timestamp), CDate(hf_native_lock_timestamp.Value)) = 0 And this_project_of_the_season.lock_user_id = Session(Application("user_session_id")) Then
                        lock_allowed = True
                        new_time = Now
                        hf_native_lock_timestamp.Value = new_time.ToString("yyyy-MM-dd HH:mm:ss")
                        this_project_of_the_season.lock_timestamp = new_time.ToString("yyyy-MM-dd HH:mm:ss")
                        this_project_of_the_season.Save()
                    End If
                End If
            Else
                lock_allowed = True
            End If

            form_error = False

            Dim this_project_of_the_season_upd As Sydavia.project_of_the_season
            this_project_of_the_season_upd = New Sydavia.project_of_the_season(item_id, True)

            ' Page validators aren't consulted here; any list on its placeholder "0" counts as
            ' incomplete and nothing is saved.
            If lst_project_types.SelectedValue = "0" Or lst_season.SelectedValue = "0" Or lst_entry_1.SelectedValue = 0 Or lst_entry_2.SelectedValue = 0 Or lst_entry_3.SelectedValue = 0 Then
                form_error = True
            End If

            If Not form_error Then
                If lst_entry_1.SelectedValue = lst_entry_2.SelectedValue Or lst_entry_1.SelectedValue = lst_entry_3.SelectedValue Or _
            lst_entry_2.SelectedValue = lst_entry_3.SelectedValue Then
                    form_error = True
                End If
            End If

            If Not form_error Then
                If lock_allowed Then
                    With this_project_of_the_season_upd
                        .redundant_record = .redundant_record
                        .active = Convert.ToInt32(cb_edit_active.Checked)
                        .project_type = lst_project_types.SelectedValue.ToString.Trim
                        .season_title = lst_season.SelectedItem.ToString.Trim

                        If IsDate(lst_season.SelectedValue) Then
                            .season_start_date = CDate(lst_season.SelectedValue).ToString("yyyy-MM-dd")
                        Else
                            .season_start_date = ""
                        End If

                        .your_project_id_1 = CInt(lst_entry_1.SelectedValue)
                        .your_project_id_2 = CInt(lst_entry_2.SelectedValue)
                        .your_project_id_3 = CInt(lst_entry_3.SelectedValue)

                        .lock_timestamp = ""
                        .lock_user_id = 0

                        ' This choice decides the lock fields sent on: a tab switch leaves them
                        ' empty, and any other control copies the renewed lock time and holder
                        ' from this_project_of_the_season.
                        If current_control_is_tabs Then
                            .lock_timestamp = ""
                            .lock_user_id = 0
                        Else
                            .lock_timestamp = CDate(this_project_of_the_season.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                            .lock_user_id = this_project_of_the_season.lock_user_id
                        End If

                    End With
                    this_project_of_the_season_upd.refresh_audit_dataset()
                    Dim audit_type As Integer
                    If current_control_is_tabs Then
                        audit_type = 2
                    Else
                        audit_type = 1
                    End If

                    Dim events_controller As Sydavia.events_controller
                    events_controller = New Sydavia.events_controller
                    ' After the save controller runs, clear_audit is called and
                    ' lock_timestamp_update receives the lock time just set, which is empty after
                    ' a tab switch.
                    events_controller.action_save_controller(audit_type, this_project_of_the_season_upd.audit_dataset, e)
                    events_controller.clear_audit(Nothing, e)
                    events_controller.lock_timestamp_update(this_project_of_the_season_upd.lock_timestamp, e)


                End If
            ElseIf lock_allowed Then

                ' An incomplete or duplicate form is not saved, but the lock is still released on
                ' a tab switch or kept otherwise, when this user holds it.
                With this_project_of_the_season_upd
                    If current_control_is_tabs Then
                        .lock_timestamp = ""
                        .lock_user_id = 0
                    Else
                        ' A stored lock time that isn't a date is copied unchanged rather than
                        ' parsed.
                        .lock_timestamp = If(IsDate(this_project_of_the_season.lock_timestamp), CDate(this_project_of_the_season.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss"), this_project_of_the_season.lock_timestamp)
                        .lock_user_id = this_project_of_the_season.lock_user_id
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
    ''' Runs when the events controller raises save_controller_response_event, with a Boolean in
    ''' sender. True writes the form values and saves; False saves only the lock fields.
    ''' save_silent_mode 0 and 2 release the lock and other values keep it. Only mode 0 raises a
    ''' visible add, edit or no-changes message.
    ''' </summary>
    Private Sub external_save_controller_response_event(ByVal save_silent_mode As Integer, ByVal sender As Object, ByVal e As System.EventArgs)
        ' The Context check makes the handler return when the event is raised during a request
        ' other than this control's.
        If Context IsNot HttpContext.Current Then Exit Sub
        Dim save_enabled As Boolean
        save_enabled = CBool(sender)

        Dim this_events_controller As Sydavia.events_controller
        this_events_controller = New Sydavia.events_controller

        Dim parent_item_id As String
        parent_item_id = item_id.ToString

        'examining current data as it will be at the end of this operation
        Dim this_project_of_the_season As Sydavia.project_of_the_season
        this_project_of_the_season = New Sydavia.project_of_the_season(item_id, True)

        If save_enabled Then
            With this_project_of_the_season
                .redundant_record = .redundant_record
                .active = Convert.ToInt32(cb_edit_active.Checked)
                .project_type = lst_project_types.SelectedValue.ToString.Trim
                .season_title = lst_season.SelectedItem.ToString.Trim

                If IsDate(lst_season.SelectedValue) Then
                    .season_start_date = CDate(lst_season.SelectedValue).ToString("yyyy-MM-dd")
                Else
                    .season_start_date = ""
                End If

                .your_project_id_1 = CInt(lst_entry_1.SelectedValue)
                .your_project_id_2 = CInt(lst_entry_2.SelectedValue)
                .your_project_id_3 = CInt(lst_entry_3.SelectedValue)

                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else
                    ' Keeping the lock reformats the stored time as yyyy-MM-dd HH:mm:ss, the
                    ' format the lock comparisons and hidden field use.
                    .lock_timestamp = CDate(this_project_of_the_season.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = this_project_of_the_season.lock_user_id
                End If

            End With


            ' This Save writes the form values; the click handlers and Page_Unload set them on a
            ' separate object and pass its audit dataset to action_save_controller.
            this_project_of_the_season.Save()

            If save_silent_mode = 0 Then

                ' save_mode picks the message: 1 raises add_save_click and 2 edit_save_click, both
                ' with the record key as text; other modes raise nothing.
                If save_mode = 1 Then
                    this_events_controller.add_save_click(parent_item_id, e)
                ElseIf save_mode = 2 Then
                    this_events_controller.edit_save_click(parent_item_id, e)
                End If
            End If
        Else
            With this_project_of_the_season

                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    .lock_timestamp = ""
                    .lock_user_id = 0
                Else
                    .lock_timestamp = CDate(this_project_of_the_season.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = this_project_of_the_season.lock_user_id
                End If

            End With
            ' The record is saved even with no form changes, so the lock release or renewal
            ' reaches storage.
            this_project_of_the_season.Save()

            If save_silent_mode = 0 Then
                this_events_controller.no_changes_saved_click(parent_item_id, e)
            End If
        End If


    End Sub
    ''' <summary>
    ''' Checks __EVENTTARGET first, then takes the first Button or ImageButton whose name appears
    ''' among the posted form keys. Any failure returns "auto", including no control found, where
    ''' control_instance stays Nothing and reading its ID throws.
    ''' </summary>
    Private Function getPostBackControlID() As String
        Try
            Dim control_instance As Control = Nothing

            ' first we will check the "__EVENTTARGET" because if post back made by the controls
            ' which used "_doPostBack" function also available in Request.Form collection.
            Dim controlName As String = Page.Request.Params("__EVENTTARGET")
            If controlName IsNot Nothing AndAlso controlName <> String.Empty Then
                control_instance = Page.FindControl(controlName)
            Else
                ' if __EVENTTARGET is null, the control is a button type and we need to
                ' iterate over the form collection to find it

                ' ReSharper disable TooWideLocalVariableScope
                Dim control_id As String
                Dim control_object As System.Web.UI.Control
                ' ReSharper restore TooWideLocalVariableScope
                control_id = String.Empty
                control_object = Nothing

                For Each item As String In Page.Request.Form

                    ' handle INPUT type="image"
                    If item.EndsWith(".x") OrElse item.EndsWith(".y") Then
                        ' Image inputs post their name with .x and .y suffixes for the click
                        ' point; dropping the last two characters recovers it, so "btn_go.x"
                        ' becomes "btn_go".
                        control_id = item.Substring(0, item.Length - 2)
                        control_object = Page.FindControl(control_id)
                    Else
                        control_object = Page.FindControl(item)
                    End If

                    ' Only button types are taken because a submit button posts its name only when
                    ' it is the one clicked, while text boxes and lists post theirs on every
                    ' postback.
                    If ((TypeOf control_object Is Button) OrElse (TypeOf control_object Is ImageButton)) Then
                        control_instance = control_object
                        Exit For
                    End If
                Next
            End If
            Return control_instance.ID

        Catch ex As Exception
            Return "auto"
        End Try
    End Function
End Class
