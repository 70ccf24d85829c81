' A user control that shows a filtered, sorted list of records whose type is named at runtime. It
' renders one button per record and a row of jump buttons for first letters, and hosts a tabbed
' edit form for the record being added or edited. Settings and the built list live in ViewState
' through the properties. Page_Load rebuilds the list table when needed, recreates the buttons and
' recreates the edit form on every request. Handlers for shared events_controller events reset the
' edit state, rebuild the list and show a single result panel. A per-user, per-control cookie
' records each edit lock so that a lock left behind can be released on a later fresh visit.
Imports System.Web
Imports System.Web.UI

Public Class list_v2
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Plain field, not stored in ViewState, so it starts as False on every request. Handlers set
    ''' it to force Create_ViewState to rebuild the list table within the same request, and
    ''' Create_ViewState clears it again after the rebuild.
    ''' </summary>
    Dim apply_new_filter As Boolean
    ''' <summary>
    ''' Shared, so one object is used by every instance and every request in the application domain.
    ''' It makes the lock request calls in btn_list_item_Click run one at a time.
    ''' </summary>
    Private Shared ReadOnly edit_lock_sync As New Object
    ''' <summary>
    ''' Each property below reads and writes its own ViewState key. Most getters return a default
    ''' when the key is absent (empty string, 0, False, or True for control_active), so callers can
    ''' use them without null checks. This title also becomes the prefix of export file names and
    ''' the first line of the exported file.
    ''' </summary>
    Public Property list_title As String
        Get
            If Me.ViewState("list_title") Is Nothing Then
                Return String.Empty
            Else
                Return CType(Me.ViewState("list_title"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("list_title") = Value
        End Set
    End Property
    Public Property list_content_type As String
        Get
            If Me.ViewState("list_content_type") Is Nothing Then
                Return String.Empty
            Else
                Return CType(Me.ViewState("list_content_type"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("list_content_type") = Value
        End Set
    End Property
    ''' <summary>
    ''' Comma-separated extra type names. create_controls adds them as tabs after list_content_type
    ''' and skips blank entries, so a trailing comma is harmless.
    ''' </summary>
    Public Property list_family As String
        Get
            If Me.ViewState("list_family") Is Nothing Then
                Return String.Empty
            Else
                Return CType(Me.ViewState("list_family"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("list_family") = Value
        End Set
    End Property
    ''' <summary>
    ''' Comma-separated column names. A name's position is the number used in the item_N
    ''' placeholders of list_item_text_format and list_item_sort_order, so "surname,forename" maps
    ''' item_0 to surname and item_1 to forename.
    ''' </summary>
    Public Property list_item_text_values As String
        Get
            If Me.ViewState("list_item_text_values") Is Nothing Then
                Return String.Empty
            Else
                Return CType(Me.ViewState("list_item_text_values"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("list_item_text_values") = Value
        End Set
    End Property
    ''' <summary>
    ''' Template for each button's text, in which every item_N is replaced by the trimmed value of
    ''' the Nth column in list_item_text_values. With columns "surname,forename" and format "item_1
    ''' item_0", a row Smith/Ann shows as "Ann Smith".
    ''' </summary>
    Public Property list_item_text_format As String
        Get
            If Me.ViewState("list_item_text_format") Is Nothing Then
                Return String.Empty
            Else
                Return CType(Me.ViewState("list_item_text_format"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("list_item_text_format") = Value
        End Set
    End Property
    ''' <summary>
    ''' Sort spec written with item_N placeholders, for example "item_0 ASC, item_1". It is
    ''' rewritten into " ORDER BY surname ASC, forename". The number in its first space-separated
    ''' token also picks the column that supplies the index letters, so Create_ViewState needs that
    ''' token to have the form item_N whenever rows come back.
    ''' </summary>
    Public Property list_item_sort_order As String
        Get
            If Me.ViewState("list_item_sort_order") Is Nothing Then
                Return String.Empty
            Else
                Return CType(Me.ViewState("list_item_sort_order"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("list_item_sort_order") = Value
        End Set
    End Property
    ''' <summary>
    ''' Both click handlers act only on mode 1. Every other value, including the default 0, makes
    ''' them return without doing anything.
    ''' </summary>
    Public Property list_item_click_mode As Integer
        Get
            If Me.ViewState("list_item_click_mode") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("list_item_click_mode"), Integer)
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState("list_item_click_mode") = Value
        End Set
    End Property
    Public Property activate_add_button As Boolean
        Get
            If Me.ViewState("activate_add_button") Is Nothing Then
                Return False
            Else
                Return CType(Me.ViewState("activate_add_button"), Boolean)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("activate_add_button") = Value
        End Set
    End Property
    ''' <summary>
    ''' Has no default, so it stays Nothing until Create_ViewState builds it, and Nothing is one of
    ''' the two triggers for a rebuild. Its columns are id, display text, selected flag, locked flag
    ''' and the button ID called list_item_index_letter.
    ''' </summary>
    Public Property dt_current_list_content As DataTable
        Get
            Return CType(Me.ViewState("dt_current_list_content"), DataTable)
        End Get
        Set(ByVal Value As DataTable)
            Me.ViewState("dt_current_list_content") = Value
        End Set
    End Property
    ''' <summary>
    ''' 0 means nothing is open for editing. A positive value, while control_active is True, makes
    ''' create_controls load the form for that record on every request.
    ''' </summary>
    Public Property current_edit_id As Integer
        Get
            If Me.ViewState("current_edit_id") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("current_edit_id"), Integer)
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState("current_edit_id") = Value
        End Set
    End Property
    ''' <summary>
    ''' Lock time in "yyyy-MM-dd HH:mm:ss" form, set when an edit lock is requested. It is handed to
    ''' the edit form and cleared whenever the edit state is reset.
    ''' </summary>
    Public Property current_locked_timestamp As String
        Get
            If Me.ViewState("current_locked_timestamp") Is Nothing Then
                Return ""
            Else
                Return CType(Me.ViewState("current_locked_timestamp"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("current_locked_timestamp") = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True. external_session_terminated sets it to False, which stops both click
    ''' handlers and create_controls from opening any edit form.
    ''' </summary>
    Public Property control_active As Boolean
        Get
            If Me.ViewState("control_active") Is Nothing Then
                Return True
            Else
                Return CType(Me.ViewState("control_active"), Boolean)
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("control_active") = Value
        End Set
    End Property
    ''' <summary>
    ''' Comma-separated column names that are paired by position with inclusion_filter_values to
    ''' seed the default filter table.
    ''' </summary>
    Public Property inclusion_filter_column_names As String
        Get
            If Me.ViewState("inclusion_filter_column_names") Is Nothing Then
                Return String.Empty
            Else
                Return CType(Me.ViewState("inclusion_filter_column_names"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("inclusion_filter_column_names") = Value
        End Set
    End Property
    Public Property inclusion_filter_values As String
        Get
            If Me.ViewState("inclusion_filter_values") Is Nothing Then
                Return String.Empty
            Else
                Return CType(Me.ViewState("inclusion_filter_values"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("inclusion_filter_values") = Value
        End Set
    End Property
    ''' <summary>
    ''' Built lazily on first read when no table is stored. If both lists are non-blank and split
    ''' into equal counts, each pair becomes one row tagged with this control's ID. For example,
    ''' names "status,type" and values "1,2" give rows (ID,status,1) and (ID,type,2). Unequal counts
    ''' give an empty table with the three columns.
    ''' </summary>
    Public Property dt_list_filters As DataTable
        Get
            If IsNothing(Me.ViewState("dt_list_filters")) Then
                Dim dt As New DataTable
                dt.Columns.Add("instructor_id", System.Type.GetType("System.String"))
                dt.Columns.Add("filter_column", System.Type.GetType("System.String"))
                dt.Columns.Add("filter_value", System.Type.GetType("System.String"))
                If Me.inclusion_filter_column_names.Trim.Length <> 0 And Me.inclusion_filter_values.Trim.Length <> 0 Then
                    Dim col_names As String() = Me.inclusion_filter_column_names.Split(","c)
                    Dim col_values As String() = Me.inclusion_filter_values.Split(","c)
                    If col_names.Count = col_values.Count Then
                        Dim counter As Integer = 0
                        For Each col_name As String In col_names
                            Dim dt_row As DataRow = dt.NewRow
                            dt_row.Item("instructor_id") = Me.ID
                            dt_row.Item("filter_column") = col_names(counter).ToString.Trim
                            dt_row.Item("filter_value") = col_values(counter).ToString.Trim
                            dt.Rows.Add(dt_row)
                            counter += 1
                        Next col_name
                    End If

                End If
                ' Storing the new table means later reads return this same instance, so edits made
                ' by external_filter_changed_event land in the table that Create_ViewState passes
                ' to the query.
                Me.dt_list_filters = dt
                Return dt
            Else
                Return CType(Me.ViewState("dt_list_filters"), DataTable)
            End If
        End Get
        Set(ByVal Value As DataTable)
            Me.ViewState("dt_list_filters") = Value
        End Set
    End Property
    ''' <summary>
    ''' 1 is set when adding a new record and 2 when opening an existing one. It returns to 0
    ''' whenever the edit state is reset, and it is passed to the edit form.
    ''' </summary>
    Public Property current_save_mode As Integer
        Get
            If Me.ViewState("current_save_mode") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("current_save_mode"), Integer)
            End If
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState("current_save_mode") = Value
        End Set
    End Property
    ''' <summary>
    ''' Comma-separated IDs whose filter_changed_event messages this control accepts. Any other ID
    ''' is ignored.
    ''' </summary>
    Public Property instructor_ids As String
        Get
            If Me.ViewState("instructor_ids") Is Nothing Then
                Return String.Empty
            Else
                Return CType(Me.ViewState("instructor_ids"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("instructor_ids") = Value
        End Set
    End Property
    ''' <summary>
    ''' The events are referenced through the events_controller class name, so they are shared
    ''' events. Every live instance that has subscribed receives every raise, which is why each
    ''' handler checks its Context and Page_Unload removes every subscription.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        AddHandler events_controller.filter_changed_event, AddressOf external_filter_changed_event
        AddHandler events_controller.add_save_click_event, AddressOf external_add_save_event
        AddHandler events_controller.edit_save_click_event, AddressOf external_edit_save_event
        AddHandler events_controller.edit_save_denied_click_event, AddressOf external_edit_save_denied_event
        AddHandler events_controller.edit_delete_denied_click_event, AddressOf external_edit_delete_denied_event
        AddHandler events_controller.edit_cancel_click_event, AddressOf external_edit_cancel_event
        AddHandler events_controller.add_cancel_click_event, AddressOf external_add_cancel_event
        AddHandler events_controller.edit_delete_click_event, AddressOf external_edit_delete_event
        AddHandler events_controller.session_terminated_event, AddressOf external_session_terminated
        AddHandler events_controller.start_export_data_event, AddressOf external_start_export_data
        AddHandler events_controller.no_changes_saved_click_event, AddressOf external_no_changes_saved
        AddHandler events_controller.edit_discontinue_complete_event, AddressOf external_edit_discontinue_complete
    End Sub
    ''' <summary>
    ''' Order matters here. The list table must exist before its buttons are built, and both the
    ''' dynamic list buttons and the edit form are recreated on every request so that their click
    ''' events and view state are handled on postback.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Create_ViewState()
        Load_ViewState()
        construct_list_content()
        create_controls()
        ' On a fresh (non-postback) load, a cookie left by an earlier visit points to a lock this
        ' user may still hold. The lock is released only if the record still carries exactly that
        ' lock. The cookie is deleted whether or not anything is released.
        If Not IsPostBack Then
            If Request.Cookies("list_cookie_" & Session(Application("user_session_id")) & "_" & Me.ClientID.ToString) IsNot Nothing Then
                Dim lock_timestamp As String = String.Empty
                Dim lock_user_id As Integer = 0
                Dim lock_item_id As Integer = 0
                ' The sub-key spelling "lock_timetamp" has to match the one written by add_cookie.
                lock_timestamp = Request.Cookies("list_cookie_" & Session(Application("user_session_id")) & "_" & Me.ClientID.ToString)("lock_timetamp").ToString
                lock_user_id = CType(Request.Cookies("list_cookie_" & Session(Application("user_session_id")) & "_" & Me.ClientID.ToString)("lock_user_id").ToString, Integer)
                lock_item_id = CType(Request.Cookies("list_cookie_" & Session(Application("user_session_id")) & "_" & Me.ClientID.ToString)("lock_item_id").ToString, Integer)
                ' Only the user who wrote the cookie can release the lock through it.
                ' Session(Application("user_session_id")) holds the numeric user id used
                ' throughout this control.
                If lock_user_id = CType(Session(Application("user_session_id")), Integer) Then
                    Dim lock_item As Object = GetInstance(Me.list_content_type, lock_item_id)
                    ' A zero-second difference means the record's stored lock is the one that this
                    ' cookie recorded. A newer lock taken in between, by this user or any other,
                    ' is left alone.
                    If IsDate(lock_item.lock_timestamp) Then
                        'compare dates
                        If DateDiff(DateInterval.Second, CType(lock_item.lock_timestamp, DateTime), CType(lock_timestamp, DateTime)) = 0 And lock_item.lock_user_id = lock_user_id Then
                            'same user, unlock
                            lock_item.lock_timestamp = ""
                            lock_item.lock_user_id = 0
                            lock_item.Save()
                        End If
                    End If
                End If
                delete_cookie()
            End If
        End If
    End Sub
    ''' <summary>
    ''' ViewState.Add overwrites any existing key. Doing this last, after every handler has run,
    ''' stores the final values for the next postback. Reading dt_list_filters here also builds the
    ''' default filter table if none exists yet.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        'update viewstate before rendering
        'called after events, such as the click event of a submit button have occurred
        Me.ViewState.Add("list_title", Me.list_title)
        Me.ViewState.Add("list_content_type", Me.list_content_type)
        Me.ViewState.Add("list_item_text_values", Me.list_item_text_values)
        Me.ViewState.Add("list_item_text_format", Me.list_item_text_format)
        Me.ViewState.Add("list_item_sort_order", Me.list_item_sort_order)
        Me.ViewState.Add("list_item_click_mode", Me.list_item_click_mode)
        Me.ViewState.Add("dt_current_list_content", Me.dt_current_list_content)
        Me.ViewState.Add("activate_add_button", Me.activate_add_button)
        Me.ViewState.Add("current_edit_id", Me.current_edit_id)
        Me.ViewState.Add("current_save_mode", Me.current_save_mode)
        Me.ViewState.Add("dt_list_filters", Me.dt_list_filters)
        Me.ViewState.Add("current_locked_timestamp", Me.current_locked_timestamp)
        Me.ViewState.Add("instructor_ids", Me.instructor_ids)
        Me.ViewState.Add("control_active", Me.control_active)
        Me.ViewState.Add("list_family", Me.list_family)
    End Sub
    ''' <summary>
    ''' Runs on every request. On postbacks, including partial updates of this panel, it also queues
    ''' a client call to resize_body().
    ''' </summary>
    Private Sub updatePanel_list_v2_Init(sender As Object, e As EventArgs) Handles updatePanel_list_v2.Init
        System.Web.UI.ScriptManager.RegisterClientScriptInclude(Me, Me.GetType(), "list_v2_script", ("/script/list.js"))
        If IsPostBack Then
            System.Web.UI.ScriptManager.RegisterStartupScript(Me.Page, Me.GetType(), "resize_body_call", "resize_body();", True)
        End If

    End Sub
    ''' <summary>
    ''' The rebuild runs only when no table is stored yet or a handler has set apply_new_filter.
    ''' Otherwise the stored table is reused and the database is not queried.
    ''' </summary>
    Protected Sub Create_ViewState()
        'recreate whole dt_current_list_content
        If IsNothing(Me.dt_current_list_content) Or apply_new_filter Then
            Dim where_clause As String = String.Empty
            Dim lc_collection As Object
            Dim lc As Object
            Dim dt_filtered_list_content As DataTable
            ' A name ending in "_collection" with id 0 makes GetInstance call the parameterless
            ' constructor of the collection type for this content type.
            lc_collection = GetInstance(Me.list_content_type & "_collection", 0)
            Dim list_class_item_labels As String() = Me.list_item_text_values.Split(",")
            Dim order_by As String = Me.list_item_sort_order
            If Me.list_item_sort_order.Trim.Length <> 0 Then
                Dim counter As Integer = 0
                For Each list_class_item_label As String In list_class_item_labels
                    ' Each item_N is replaced by its column name. With columns "surname,forename",
                    ' "item_1 DESC" becomes "forename DESC".
                    order_by = order_by.Replace("item_" & CStr(counter), list_class_item_label)
                    counter += 1
                Next
                order_by = " ORDER BY " & order_by
            End If
            lc = GetInstance(Me.list_content_type, 0)
            ' The returned rows must contain id, lock_user_id, lock_timestamp and every column
            ' listed in list_item_text_values, because the loop below reads all of them.
            dt_filtered_list_content = lc_collection.get_all_index_items_dt(order_by, Me.dt_list_filters, lc)

            'setup new datatable to hold dt_current_list_content
            Dim dt_current_list_content As New DataTable
            dt_current_list_content.Columns.Add("list_item_id", System.Type.GetType("System.Int32"))
            dt_current_list_content.Columns.Add("list_item_text", System.Type.GetType("System.String"))
            dt_current_list_content.Columns.Add("list_item_selected", System.Type.GetType("System.Int32"))
            dt_current_list_content.Columns.Add("list_item_index_letter", System.Type.GetType("System.String"))
            dt_current_list_content.Columns.Add("list_item_locked", System.Type.GetType("System.Int32"))

            Dim index_letters As New List(Of String)
            Dim last_index_letter As String = String.Empty

            For Each dr As DataRow In dt_filtered_list_content.Rows
                Dim item_text As String = Me.list_item_text_format
                Dim counter As Integer = 0
                For Each list_class_item_label As String In list_class_item_labels
                    ' Column values are trimmed before they are inserted, so padded database
                    ' values do not widen the button text.
                    item_text = item_text.Replace("item_" & CStr(counter), dr.Item(list_class_item_label).ToString.Trim)
                    counter += 1
                Next
                'populate dt_current_list_content
                Dim dt_row As DataRow = dt_current_list_content.NewRow
                dt_row.Item("list_item_id") = dr.Item("id")
                dt_row.Item("list_item_text") = item_text
                dt_row.Item("list_item_selected") = 0
                dt_row.Item("list_item_locked") = 0
                'check for other system user lock - if locked by other user show locked status
                Dim lock_interval_seconds As Integer = CType(HttpContext.Current.Application("auto_logout_interval"), Integer) * 60
                ' A row shows as locked only when another user holds it and the lock is younger
                ' than the logout interval. With a 1200-second limit, a lock taken 300 seconds ago
                ' shows as locked, while one taken 1500 seconds ago shows as free.
                If dr.Item("lock_user_id") <> 0 And dr.Item("lock_user_id") <> Session(Application("user_session_id")) And IsDate(dr.Item("lock_timestamp")) Then
                    If CType(DateDiff(DateInterval.Second, CType(dr.Item("lock_timestamp"), DateTime), Now), Integer) < lock_interval_seconds Then
                        dt_row.Item("list_item_locked") = 1
                    End If
                End If
                ' The first token of the sort spec, such as "item_1" from "item_1 DESC", is split
                ' on "_" to get 1. The column at that position in list_class_item_labels supplies
                ' the index letters.
                Dim list_sort_string As String() = Me.list_item_sort_order.Split(" "c)
                Dim first_list_sort_string As String = list_sort_string(0)
                Dim primary_list_sort_string As String() = first_list_sort_string.Split("_"c)
                Dim primary_sort_index As Integer = CType(primary_list_sort_string(1), Integer)
                Dim locking_field_name As String = String.Empty
                Dim counter2 As Integer = 0
                For Each list_class_item_label As String In list_class_item_labels
                    If primary_sort_index = counter2 Then
                        locking_field_name = list_class_item_label
                        Exit For
                    End If
                    counter2 += 1
                Next
                ' The first character of the trimmed value is lowercased. Digits map to the bucket
                ' "0", and anything that is not an ASCII letter, including an empty value, maps to
                ' the bucket "1".
                Dim index_letter As String = LCase(get_first_alphanumeric_char(dr.Item(locking_field_name)))
                If IsNumeric(index_letter) Then
                    index_letter = "0"
                ElseIf Not index_letter Like "[A-Za-z]" Then
                    index_letter = "1"
                End If
                ' Within a run of rows sharing a letter, only the first row gets the bare letter
                ' as its button ID and the rest get letter_id so that IDs stay unique. For
                ' example, Adams (id 5), Allen (id 9) and Baker (id 3) become "a", "a_9" and "b".
                If last_index_letter.Trim.Length = 0 Or index_letter <> last_index_letter Then
                    dt_row.Item("list_item_index_letter") = index_letter
                    If index_letters.IndexOf(index_letter) = -1 Then index_letters.Add(index_letter)
                    last_index_letter = index_letter
                Else
                    dt_row.Item("list_item_index_letter") = index_letter & "_" & dt_row.Item("list_item_id")
                End If
                dt_current_list_content.Rows.Add(dt_row)
            Next
            ' Requires buttons with IDs index_0, index_1 and index_A through index_Z in the
            ' markup, because the cast and the Disabled assignment need each lookup to succeed.
            ' Codes 65 to 90 are A to Z. Every index button is disabled first, so only letters
            ' present in the new list end up enabled.
            CType(Me.FindControl("index_" & UCase("0")), HtmlControls.HtmlInputSubmit).Disabled = True
            CType(Me.FindControl("index_" & UCase("1")), HtmlControls.HtmlInputSubmit).Disabled = True
            For i As Integer = 65 To 90
                Dim ctl As HtmlControls.HtmlInputSubmit = CType(Me.FindControl("index_" & UCase(Chr(i))), HtmlControls.HtmlInputSubmit)
                ctl.Disabled = True
                ctl.Attributes("title") = ""
            Next

            For Each index_letter As String In index_letters
                Dim ctl As HtmlControls.HtmlInputSubmit = CType(Me.FindControl("index_" & UCase(index_letter)), HtmlControls.HtmlInputSubmit)
                ctl.Disabled = False
                ' Bucket "1" collects non-alphanumeric starts and is labelled "?" in its tooltip.
                If index_letter = "1" Then
                    ctl.Attributes("title") = "scroll to " & UCase("?")
                Else
                    ctl.Attributes("title") = "scroll to " & UCase(index_letter)
                End If
            Next
            Me.dt_current_list_content = dt_current_list_content
            ' Clearing the flag lets a later call in the same request reuse the table instead of
            ' querying again.
            Me.apply_new_filter = False
            ' Every rebuild switches to the default panel, which is why handlers that want a
            ' result panel call show_panel after rebuilding.
            show_panel("default")
        End If
    End Sub
    Protected Sub Load_ViewState()
        If Me.ViewState("list_title") IsNot Nothing Then
            Me.list_title = CType(Me.ViewState("list_title"), String)
        End If
        If Me.ViewState("list_content_type") IsNot Nothing Then
            Me.list_content_type = CType(Me.ViewState("list_content_type"), String)
        End If
        If Me.ViewState("list_item_text_values") IsNot Nothing Then
            Me.list_item_text_values = CType(Me.ViewState("list_item_text_values"), String)
        End If
        If Me.ViewState("list_item_text_format") IsNot Nothing Then
            Me.list_item_text_format = CType(Me.ViewState("list_item_text_format"), String)
        End If
        If Me.ViewState("list_item_sort_order") IsNot Nothing Then
            Me.list_item_sort_order = CType(Me.ViewState("list_item_sort_order"), String)
        End If
        If Me.ViewState("list_item_click_mode") IsNot Nothing Then
            Me.list_item_click_mode = CType(Me.ViewState("list_item_click_mode"), Integer)
        End If
        If Me.ViewState("dt_current_list_content") IsNot Nothing Then
            Me.dt_current_list_content = CType(Me.ViewState("dt_current_list_content"), DataTable)
        End If
        If Me.ViewState("activate_add_button") IsNot Nothing Then
            Me.activate_add_button = CType(Me.ViewState("activate_add_button"), Boolean)
        End If
        If Me.ViewState("current_edit_id") IsNot Nothing Then
            Me.current_edit_id = CType(Me.ViewState("current_edit_id"), Integer)
        End If
        If Me.ViewState("current_save_mode") IsNot Nothing Then
            Me.current_save_mode = CType(Me.ViewState("current_save_mode"), Integer)
        End If
        If Me.ViewState("current_locked_timestamp") IsNot Nothing Then
            Me.current_locked_timestamp = CType(Me.ViewState("current_locked_timestamp"), String)
        End If
        If Me.ViewState("instructor_ids") IsNot Nothing Then
            Me.instructor_ids = CType(Me.ViewState("instructor_ids"), String)
        End If
        If Me.ViewState("control_active") IsNot Nothing Then
            Me.control_active = CType(Me.ViewState("control_active"), Boolean)
        End If
    End Sub
    ''' <summary>
    ''' The add button's text comes from list_title of a fresh instance of the content type,
    ''' lowercased. It falls back to "item" when that title is blank.
    ''' </summary>
    Public Sub construct_list_content()
        If Me.activate_add_button Then
            btn_list_item_add.Visible = True
            btn_list_item_add.OnClientClick = "show_element('div_processing_popup');"
            Dim list_class As Object = GetInstance(Me.list_content_type, 0)
            'set up basic list components
            If list_class.list_title.ToString.Trim.Length <> 0 Then
                btn_list_item_add.Text = "Add a new " & LCase(list_class.list_title)
                btn_list_item_add.ToolTip = "Click here to add a new " & LCase(list_class.list_title)
            Else
                btn_list_item_add.Text = "Add a new item"
                btn_list_item_add.ToolTip = "Click here to add a new item"
            End If
        Else
            btn_list_item_add.Visible = False
        End If
        If Not IsNothing(Me.dt_current_list_content) Then
            ' Clearing first lets the method run several times in one request, as the handlers do,
            ' without duplicating buttons.
            ph_list_content.Controls.Clear()
            For Each dr As DataRow In Me.dt_current_list_content.Rows
                Dim new_button As New WebControls.Button
                ' Static ID mode makes the rendered HTML id exactly the list_item_index_letter
                ' value, such as "a" or "a_9".
                new_button.ClientIDMode = UI.ClientIDMode.Static
                new_button.ID = dr.Item("list_item_index_letter")
                new_button.Text = dr.Item("list_item_text")
                ' When a row is both selected and locked, the selected style wins.
                If dr.Item("list_item_selected") = 1 Then
                    new_button.CssClass = "e_state"
                ElseIf dr.Item("list_item_locked") = 1 Then
                    new_button.CssClass = "e_state_locked"
                Else
                    new_button.CssClass = ""
                End If
                ' The record id travels in CommandArgument, and btn_list_item_Click reads it back
                ' as the target of the lock request.
                new_button.CommandArgument = dr.Item("list_item_id")
                new_button.ToolTip = "Click here to edit " & dr.Item("list_item_text")
                new_button.OnClientClick = "setScrollValue();show_element('div_processing_popup');"
                ph_list_content.Controls.Add(new_button)
                AddHandler new_button.Click, AddressOf btn_list_item_Click
            Next
        End If
    End Sub
    ''' <summary>
    ''' The form's ID includes the record id, so opening a different record produces a control with
    ''' a different ID. Tabs are the content type itself followed by each non-blank list_family
    ''' entry.
    ''' </summary>
    Public Sub create_controls()
        If Me.current_edit_id > 0 And Me.control_active = True Then
            Dim ft_control As form_tabs_v1 = CType(Me.LoadControl("~/controls/form_tabs_v1.ascx"), form_tabs_v1)
            ft_control.EnableViewState = True
            ft_control.ID = "ft_control_" & Me.current_edit_id
            Dim item_list As New List(Of String)
            item_list.Add(Me.list_content_type)
            For Each s As String In Me.list_family.Split(","c)
                If s.Trim.Length <> 0 Then item_list.Add(s)
            Next
            ft_control.tab_item_list = item_list
            ft_control.current_parent_id = Me.current_edit_id
            ft_control.current_save_mode = Me.current_save_mode
            ft_control.current_locked_timestamp = Me.current_locked_timestamp
            ft_control.control_active = True
            Me.pnl_edit.Controls.Add(ft_control)
        End If

    End Sub
    ''' <summary>
    ''' Removes every subscription made in Page_Init. Without this, the shared events would keep
    ''' calling into this finished control on later requests.
    ''' </summary>
    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        RemoveHandler events_controller.filter_changed_event, AddressOf external_filter_changed_event
        RemoveHandler events_controller.add_save_click_event, AddressOf external_add_save_event
        RemoveHandler events_controller.edit_save_click_event, AddressOf external_edit_save_event
        RemoveHandler events_controller.edit_save_denied_click_event, AddressOf external_edit_save_denied_event
        RemoveHandler events_controller.edit_delete_denied_click_event, AddressOf external_edit_delete_denied_event
        RemoveHandler events_controller.edit_cancel_click_event, AddressOf external_edit_cancel_event
        RemoveHandler events_controller.add_cancel_click_event, AddressOf external_add_cancel_event
        RemoveHandler events_controller.edit_delete_click_event, AddressOf external_edit_delete_event
        RemoveHandler events_controller.session_terminated_event, AddressOf external_session_terminated
        RemoveHandler events_controller.start_export_data_event, AddressOf external_start_export_data
        RemoveHandler events_controller.no_changes_saved_click_event, AddressOf external_no_changes_saved
        RemoveHandler events_controller.edit_discontinue_complete_event, AddressOf external_edit_discontinue_complete

    End Sub
    ''' <summary>
    ''' Every panel is hidden first, so at most one is visible afterwards. An unrecognised mode
    ''' leaves all panels hidden.
    ''' </summary>
    Public Sub show_panel(panel_mode As String)
        Me.pnl_default_view.Visible = False
        Me.pnl_edit.Visible = False
        Me.pnl_save_add_view.Visible = False
        Me.pnl_save_edit_view.Visible = False
        Me.pnl_cancel_add_view.Visible = False
        Me.pnl_cancel_edit_view.Visible = False
        Me.pnl_delete_view.Visible = False
        Me.pnl_save_denied.Visible = False
        Me.pnl_delete_denied.Visible = False
        Me.pnl_in_use_other_user.Visible = False
        Me.pnl_no_changes.Visible = False
        Me.pnl_discontinue_complete.Visible = False
        Select Case panel_mode
            Case "default"
                Me.pnl_default_view.Visible = True
            Case "edit"
                Me.pnl_edit.Visible = True
            Case "save_add"
                Me.pnl_save_add_view.Visible = True
            Case "save_edit"
                Me.pnl_save_edit_view.Visible = True
            Case "cancel_add"
                Me.pnl_cancel_add_view.Visible = True
            Case "cancel_edit"
                Me.pnl_cancel_edit_view.Visible = True
            Case "delete"
                Me.pnl_delete_view.Visible = True
            Case "save_denied"
                Me.pnl_save_denied.Visible = True
            Case "delete_denied"
                Me.pnl_delete_denied.Visible = True
            Case "in_use_other"
                Me.pnl_in_use_other_user.Visible = True
            Case "no_changes"
                Me.pnl_no_changes.Visible = True
            Case "discontinue_complete"
                Me.pnl_discontinue_complete.Visible = True

        End Select

    End Sub
    Private Sub external_filter_changed_event(ByVal sender As Object, ByVal e As EventArgs)
        ' Because the event is shared, subscribers from other requests can also be invoked. The
        ' check makes only the control belonging to the request currently running respond.
        If Context IsNot HttpContext.Current Then Exit Sub
        ' The sender is a string array of instructor id, column name and value. A value of "-1"
        ' means the filter for that instructor should be removed.
        Dim params As String() = sender
        Dim instructor_checked As String = params(0).ToString
        Dim filter_column As String = params(1).ToString
        Dim checkbox_value As String = params(2).ToString
        ' Wrapping both sides in commas prevents partial matches. With instructor_ids "3,12", a
        ' checked id of "1" searches for ",1," in ",3,12," and is ignored.
        If InStr("," & instructor_ids & ",", "," & instructor_checked & ",") Then
            apply_new_filter = True
            Dim found As Boolean = False
            ' The search runs from the last row backwards and stops at the first match. That row
            ' is removed for "-1" or overwritten otherwise, so each instructor id is kept to a
            ' single filter row.
            For i As Integer = dt_list_filters.Rows.Count - 1 To 0 Step -1
                If dt_list_filters.Rows(i).Item("instructor_id").ToString = instructor_checked Then
                    found = True
                    If checkbox_value = "-1" Then
                        dt_list_filters.Rows.Remove(dt_list_filters.Rows(i))
                    Else
                        dt_list_filters.Rows(i).Item("filter_column") = filter_column
                        dt_list_filters.Rows(i).Item("filter_value") = checkbox_value
                    End If
                    Exit For
                End If
            Next
            ' A new row is added only when nothing matched and the value is not a removal, so
            ' unchecking a filter that was never set does nothing.
            If Not found And (checkbox_value <> -1) Then
                Dim dr As DataRow = dt_list_filters.NewRow
                dr.Item("instructor_id") = instructor_checked
                dr.Item("filter_column") = filter_column
                dr.Item("filter_value") = checkbox_value
                dt_list_filters.Rows.Add(dr)
            End If
            Me.dt_list_filters = dt_list_filters
            ' With apply_new_filter set, the list is requeried immediately so the filtered list
            ' appears in this same response.
            Create_ViewState()
            construct_list_content()
            show_panel("default")
        End If
    End Sub
    ''' <summary>
    ''' The sender carries the saved record's id. The edit state is reset and the form removed
    ''' before the rebuild, so the list shows no selection.
    ''' </summary>
    Private Sub external_add_save_event(ByVal sender As Object, ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        'set up save file/controls
        Dim saved_record_id As Integer = CType(sender.ToString, Integer)
        Me.current_save_mode = 0
        Me.current_edit_id = 0
        Me.current_locked_timestamp = ""
        Me.pnl_edit.Controls.Clear()
        apply_new_filter = True
        Create_ViewState()
        construct_list_content()
        delete_cookie()
        Dim saved_item_title As String = "-"
        ' The saved item's title is looked up in the rebuilt, filtered list. If the new record
        ' does not pass the current filters, the title stays "-".
        For Each dr As DataRow In Me.dt_current_list_content.Rows
            If dr.Item("list_item_id") = saved_record_id Then
                saved_item_title = dr.Item("list_item_text").ToString
                Exit For
            End If
        Next
        lit_save_add_item_name.Text = Server.HtmlEncode(saved_item_title)
        show_panel("save_add")
    End Sub
    ''' <summary>
    ''' Follows the same sequence as external_add_save_event but fills the edit-save literal and
    ''' panel.
    ''' </summary>
    Private Sub external_edit_save_event(ByVal sender As Object, ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        'set up save file/controls
        Dim saved_record_id As Integer = CType(sender.ToString, Integer)
        Me.current_save_mode = 0
        Me.current_edit_id = 0
        Me.current_locked_timestamp = ""
        Me.pnl_edit.Controls.Clear()
        apply_new_filter = True
        Create_ViewState()
        construct_list_content()
        delete_cookie()
        Dim saved_item_title As String = "-"
        For Each dr As DataRow In Me.dt_current_list_content.Rows
            If dr.Item("list_item_id") = saved_record_id Then
                saved_item_title = dr.Item("list_item_text").ToString
                Exit For
            End If
        Next
        lit_save_edit_item_name.Text = Server.HtmlEncode(saved_item_title)
        show_panel("save_edit")
    End Sub
    ''' <summary>
    ''' Follows the same sequence as the save handlers for a save that changed nothing, and shows
    ''' the no-changes panel.
    ''' </summary>
    Private Sub external_no_changes_saved(ByVal sender As Object, ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        'set up save file/controls
        Dim saved_record_id As Integer = CType(sender.ToString, Integer)
        Me.current_save_mode = 0
        Me.current_edit_id = 0
        Me.current_locked_timestamp = ""
        Me.pnl_edit.Controls.Clear()
        apply_new_filter = True
        Create_ViewState()
        construct_list_content()
        delete_cookie()
        Dim saved_item_title As String = "-"
        For Each dr As DataRow In Me.dt_current_list_content.Rows
            If dr.Item("list_item_id") = saved_record_id Then
                saved_item_title = dr.Item("list_item_text").ToString
                Exit For
            End If
        Next
        lit_no_changes.Text = Server.HtmlEncode(saved_item_title)
        show_panel("no_changes")
    End Sub
    ''' <summary>
    ''' The sender is display text about who holds the lock and since when. The edit state is kept
    ''' here and only reset by btn_save_denied_close_Click.
    ''' </summary>
    Private Sub external_edit_save_denied_event(ByVal sender As Object, ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        'save was denied due to locked record
        Dim locked_user_and_time As String = sender.ToString
        Me.pnl_edit.Controls.Clear()
        lit_save_denied_user_and_time.Text = Server.HtmlEncode(locked_user_and_time)
        show_panel("save_denied")

    End Sub
    ''' <summary>
    ''' Like external_edit_save_denied_event, the edit state stays set until
    ''' btn_delete_denied_close_Click resets it.
    ''' </summary>
    Private Sub external_edit_delete_denied_event(ByVal sender As Object, ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        'delete was denied due to locked record
        Dim locked_user_and_time As String = sender.ToString
        Me.pnl_edit.Controls.Clear()
        lit_delete_denied_user_and_time.Text = Server.HtmlEncode(locked_user_and_time)
        show_panel("delete_denied")
    End Sub
    ''' <summary>
    ''' The panel text is the content type's own title, lowercased, because a record that was never
    ''' saved has no entry in the list.
    ''' </summary>
    Private Sub external_add_cancel_event(ByVal sender As Object, ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        Dim cancelled_record_id As Integer = CType(sender.ToString, Integer)
        apply_new_filter = True
        Create_ViewState()
        construct_list_content()
        delete_cookie()
        Dim cancel_item_title As String = String.Empty
        ' A fresh instance is created only to read its list_title.
        cancel_item_title = LCase(GetInstance(Me.list_content_type, 0).list_title)
        lit_cancel_add_item_name.Text = cancel_item_title
        Me.current_save_mode = 0
        Me.current_edit_id = 0
        Me.current_locked_timestamp = ""
        Me.pnl_edit.Controls.Clear()
        show_panel("cancel_add")

    End Sub
    ''' <summary>
    ''' The rebuild comes before the edit state is reset. The title is still found because selection
    ''' does not affect the lookup.
    ''' </summary>
    Private Sub external_edit_cancel_event(ByVal sender As Object, ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        Dim cancelled_record_id As Integer = CType(sender.ToString, Integer)
        apply_new_filter = True
        Create_ViewState()
        construct_list_content()
        delete_cookie()
        Dim cancel_item_title As String = "-"
        For Each dr As DataRow In Me.dt_current_list_content.Rows
            If dr.Item("list_item_id") = cancelled_record_id Then
                cancel_item_title = dr.Item("list_item_text").ToString
                Exit For
            End If
        Next
        lit_cancel_edit_item_name.Text = Server.HtmlEncode(cancel_item_title)
        Me.current_save_mode = 0
        Me.current_edit_id = 0
        Me.current_locked_timestamp = ""
        Me.pnl_edit.Controls.Clear()
        show_panel("cancel_edit")

    End Sub
    ''' <summary>
    ''' The sender is the deleted item's title, since the record is no longer in the list to look
    ''' up.
    ''' </summary>
    Private Sub external_edit_delete_event(ByVal sender As Object, ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        Dim delete_item_title As String = sender.ToString
        Me.current_save_mode = 0
        Me.current_edit_id = 0
        Me.current_locked_timestamp = ""
        Me.pnl_edit.Controls.Clear()
        apply_new_filter = True
        Create_ViewState()
        construct_list_content()
        delete_cookie()
        lit_delete_edit_item_name.Text = Server.HtmlEncode(delete_item_title)
        show_panel("delete")
    End Sub
    ''' <summary>
    ''' Turning control_active off stops both click handlers and create_controls. Locks are released
    ''' only when a record is currently open for editing.
    ''' </summary>
    Private Sub external_session_terminated(ByVal sender As Object, ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        'ensure that lists can no longer be edited
        Me.control_active = False
        If Me.current_edit_id <> 0 Then
            If Not Request.Cookies(Application("user_session_cookie_name")) Is Nothing Then
                Dim user_session_id As String = CType(Session(Application("user_session_id")), String)
                Dim ub As New user_base(user_session_id, False)
                Dim unlock_p As Boolean = False
                ' Unlocking by user id alone happens only when the browser's session cookie
                ' matches the user's stored session id and the session start time equals
                ' login_timestamp to the second. Otherwise login_timestamp is passed along as
                ' well.
                If Request.Cookies(Application("user_session_cookie_name"))("session_id").ToString = ub.session_id.Trim And DateDiff(DateInterval.Second, CType(Request.Cookies(Application("user_session_cookie_name"))("session_start_timestamp").ToString, DateTime), CType(ub.login_timestamp, DateTime)) = 0 Then
                    unlock_p = True
                End If
                Dim cloned_item As Object = GetInstance(Me.list_content_type, 0)
                If unlock_p Then
                    cloned_item.unlock_all_session_records(ub.ID)
                Else
                    cloned_item.unlock_all_session_records(ub.ID, ub.login_timestamp)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The sender list holds the target control's ID and a comma-separated list of column names to
    ''' leave out. Only the instance whose ID matches writes a file.
    ''' </summary>
    Private Sub external_start_export_data(ByVal sender As List(Of String), ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        Dim control_name As String = sender(0).ToString
        Dim filters_to_exclude As String() = sender(1).ToString.Split(","c)
        Dim current_list_name As String
        Dim timestamp As String
        Dim filename As String
        Dim filename_and_path As String
        Dim sw As IO.StreamWriter
        If Me.ID = control_name Then
            'set file name
            current_list_name = Me.list_title
            timestamp = CStr(Now.ToString("dd-MM-yyyy HH.mm.ss "))
            ' The file name is the list title, the time as day-month-year hours.minutes.seconds
            ' followed by a space, the session user id, and ".csv". Files go under /exports/data.
            filename = current_list_name & " " & timestamp & Session(Application("user_session_id")) & ".csv"
            filename_and_path = CStr(HttpContext.Current.Server.MapPath("/exports/data/" & filename))
            'create file plus add headers
            sw = New System.IO.StreamWriter(filename_and_path, True, System.Text.Encoding.UTF8)
            sw.WriteLine(current_list_name & " " & timestamp)
            'add rows into file
            Dim lc_collection As Object = GetInstance(Me.list_content_type & "_collection", 0)
            Dim list_class_item_labels As String() = Me.list_item_text_values.Split(",")
            Dim order_by As String = Me.list_item_sort_order
            If Me.list_item_sort_order.Trim.Length <> 0 Then
                Dim counter As Integer = 0
                For Each list_class_item_label As String In list_class_item_labels
                    order_by = order_by.Replace("item_" & CStr(counter), list_class_item_label)
                    counter += 1
                Next
                order_by = " ORDER BY " & order_by
            End If
            Dim lc As Object = GetInstance(Me.list_content_type, 0)
            ' The export uses the same ORDER BY rewrite and the current filter table as
            ' Create_ViewState, so it holds the rows the list shows, with all columns returned by
            ' the query.
            Dim dt As DataTable = lc_collection.get_all_index_items_dt(order_by, Me.dt_list_filters, lc)

            'Create CSV file
            Dim sb As New System.Text.StringBuilder()
            'Create Header Row
            Dim headers As String = String.Empty
            ' Ordinals of excluded columns are recorded so that each data row can skip the same
            ' positions the header skipped. Matching is by exact, case-sensitive column name.
            Dim columnTobeExcluded As New List(Of Integer)
            Dim columnNo As Integer = 0
            For Each column As DataColumn In dt.Columns
                Dim flag As Boolean = True
                Dim field_name As String = column.ColumnName
                For Each s As String In filters_to_exclude
                    If s = field_name Then
                        flag = False
                        columnTobeExcluded.Add(columnNo)
                        Exit For
                    End If
                Next
                If flag Then
                    If headers.Length <> 0 Then headers &= ","
                    headers &= field_name
                End If
                columnNo += 1
            Next
            sb.AppendLine(headers)
            'Create Data Rows
            For Each row As DataRow In dt.Rows
                Dim rows As String = String.Empty
                columnNo = 0
                For Each column As DataColumn In dt.Columns
                    If Not columnTobeExcluded.Contains(columnNo) Then
                        If rows.Length <> 0 Then rows &= ","
                        ' Each data value is wrapped in quotes by QuoteValue, while header names
                        ' are written as they are.
                        rows &= QuoteValue(row(column).ToString)
                    End If
                    columnNo = columnNo + 1
                Next
                sb.AppendLine(rows)
            Next

            ' WriteLine after AppendLine leaves one extra blank line at the end of the file.
            sw.WriteLine(sb.ToString())
            sw.Close()
            ' The full physical path is sent back with the control ID through export_data_ready,
            ' so the listener can find the file.
            Dim export_complete_sender() As String = {Me.ID, CStr(HttpContext.Current.Server.MapPath("/exports/data/" & filename))}
            Dim parent_controls_events As New events_controller
            parent_controls_events.export_data_ready(export_complete_sender, e)
        End If
    End Sub
    Private Sub external_edit_discontinue_complete(ByVal sender As Object, ByVal e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub
        'edit discontinue
        Dim discontinue_item_title As String = sender.ToString
        Me.current_save_mode = 0
        Me.current_edit_id = 0
        Me.current_locked_timestamp = ""
        Me.pnl_edit.Controls.Clear()
        apply_new_filter = True
        Create_ViewState()
        construct_list_content()
        delete_cookie()
        lit_discontinue_complete.Text = discontinue_item_title
        show_panel("discontinue_complete")
    End Sub
    ''' <summary>
    ''' Any selection is cleared before the mode check. Only mode 1 opens a form, using a temporary
    ''' record id for this user and save mode 1.
    ''' </summary>
    Private Sub btn_list_item_add_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_list_item_add.Click
        'can only access if usercontrol is still active 
        If Me.control_active Then
            'Translate click mode into action
            'de-select any selected items in dt_current_list_content
            If Not IsNothing(Me.dt_current_list_content) Then
                For Each dr As DataRow In Me.dt_current_list_content.Rows
                    dr.Item("list_item_selected") = 0
                Next
            End If
            Select Case Me.list_item_click_mode
                Case 0 'edit record
                    Exit Sub
                Case 1 'add record
                    construct_list_content()
                    Me.pnl_edit.Controls.Clear()
                    Dim list_item_content_class As Object = GetInstance(list_content_type, 0)
                    Dim target_id As Integer = list_item_content_class.get_temp_record_id(Session(Application("user_session_id")))
                    Me.current_save_mode = 1
                    Me.current_edit_id = target_id
                    create_controls()
                    show_panel("edit")
                Case 2 'add branch
                    Exit Sub
                Case 3 'delete items
                    Exit Sub
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Registered in construct_list_content for every list button. The edit form is cleared before
    ''' the mode check. Case 1 is empty, so only mode 1 falls through the Select to the lock
    ''' request.
    ''' </summary>
    Protected Sub btn_list_item_Click(ByVal sender As Object, ByVal e As EventArgs)
        'can only access if usercontrol is still active 
        If Me.control_active Then
            Me.pnl_edit.Controls.Clear()
            'Translate click mode into action
            Select Case Me.list_item_click_mode
                Case 0
                    Exit Sub
                Case 1
                Case 2
                    Exit Sub
                Case 3
                    Exit Sub
                Case Else
                    Exit Sub
            End Select
            ' CommandArgument holds the record id set in construct_list_content.
            Dim target_id As Integer = CType(CType(sender, WebControls.Button).CommandArgument, Integer)
            Dim list_item_content_class As Object = GetInstance(Me.list_content_type, 0)
            Dim lock_datetime As DateTime = Now()
            ' The time is formatted to whole seconds, matching the one-second comparison Page_Load
            ' uses to decide whether a cookie's lock can be released.
            Dim lock_timestamp As String = lock_datetime.ToString("yyyy-MM-dd HH:mm:ss")
            ' The cookie is written before the lock is requested, so a lock taken and then
            ' abandoned can still be traced on a later fresh load.
            add_cookie(lock_timestamp, CType(Session(Application("user_session_id")), Integer), target_id)
            Me.current_locked_timestamp = lock_timestamp
            ' Element 0 of the result holds the status. For status 2, element 1 holds the lock
            ' time and element 2 the user id whose screen name appears on the in-use panel.
            ' One request at a time checks and takes a lock, so two users cannot both find a record free.
            Dim lock_result As String()
            SyncLock edit_lock_sync
                lock_result = CType(list_item_content_class.request_edit_record_lock(Session(Application("user_session_id")), target_id, lock_timestamp), String())
            End SyncLock
            'work out what to do after call
            lbl_other_admin_user_name.Text = String.Empty
            If CType(lock_result(0), Integer) = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found Then
                '0 indicates lock failed due to different user or user changes box
                '1 indicates lock succeeded
                '2 indicates lock failed because already current user
                'refresh list
                'deselect any selected items in dt_current_list_content
                For Each dr As DataRow In Me.dt_current_list_content.Rows
                    dr.Item("list_item_selected") = 0
                Next
                construct_list_content()
                show_panel("default")
                Exit Sub
            End If
            ' Save mode 2 and the edit id are set whether or not the lock was granted, and the row
            ' is marked selected either way. Only the success branch loads the edit form.
            Me.current_save_mode = 2
            Me.current_edit_id = target_id
            If Not IsNothing(Me.dt_current_list_content) Then
                For Each dr As DataRow In Me.dt_current_list_content.Rows
                    If dr.Item("list_item_id") = target_id Then
                        dr.Item("list_item_selected") = 1
                    Else
                        dr.Item("list_item_selected") = 0
                    End If
                Next
            End If
            construct_list_content()
            If CType(lock_result(0), Integer) = cREQUEST_EDIT_RECORD_LOCK_RESULT.success Then
                create_controls()
                show_panel("edit")
            ElseIf CType(lock_result(0), Integer) = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked Then
                Dim current_item_locked_by_user_object As New user_base(CType(lock_result(2), Integer), False)
                lbl_other_admin_user_name.Text = Server.HtmlEncode(current_item_locked_by_user_object.screen_name)
                lbl_other_user_lock_time.Text = "on " & CType(lock_result(1), DateTime).ToString("dd/MM/yyyy") & " at " & CType(lock_result(1), DateTime).ToString("HH:mm:ss")
                show_panel("in_use_other")
            End If

        End If
    End Sub
    ''' <summary>
    ''' Resets the edit state left after a denied save, deletes the lock cookie and requeries the
    ''' list.
    ''' </summary>
    Private Sub btn_save_denied_close_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_save_denied_close.Click
        Me.current_save_mode = 0
        Me.current_edit_id = 0
        Me.current_locked_timestamp = ""
        show_panel("default")
        apply_new_filter = True
        Create_ViewState()
        construct_list_content()
        delete_cookie()
    End Sub
    ''' <summary>
    ''' Same reset as btn_save_denied_close_Click, for the delete-denied panel.
    ''' </summary>
    Private Sub btn_delete_denied_close_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_delete_denied_close.Click
        Me.current_save_mode = 0
        Me.current_edit_id = 0
        Me.current_locked_timestamp = ""
        show_panel("default")
        apply_new_filter = True
        Create_ViewState()
        construct_list_content()
        delete_cookie()
    End Sub
    ''' <summary>
    ''' Same reset again, for the in-use-by-another-user panel.
    ''' </summary>
    Private Sub btn_current_user_locked_close_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_other_user_locked_close.Click
        Me.current_save_mode = 0
        Me.current_edit_id = 0
        Me.current_locked_timestamp = ""
        show_panel("default")
        apply_new_filter = True
        Create_ViewState()
        construct_list_content()
        delete_cookie()
    End Sub
    ''' <summary>
    ''' CSV quoting: inner quotes are doubled and the value is wrapped in quotes, so He said "hi"
    ''' becomes "He said ""hi""".
    ''' </summary>
    Private Function QuoteValue(ByVal value As String) As String
        Return String.Concat("""", value.Replace("""", """"""), """")
    End Function
    ''' <summary>
    ''' Because IsAlphaNumeric accepts every character, this returns the first character of the
    ''' trimmed input, or "" when the trimmed input is empty. Create_ViewState then puts "" into the
    ''' "1" bucket.
    ''' </summary>
    Function get_first_alphanumeric_char(ByVal OrigString As String) As String
        Dim Counter As Long
        Dim sChr As String
        OrigString = Trim(OrigString)
        ' loop thru the string until a valid character is found
        For Counter = 1 To Len(OrigString)
            sChr = Mid$(OrigString, Counter, 1)
            If IsAlphaNumeric(Mid(OrigString, Counter, 1)) = True Then
                get_first_alphanumeric_char = sChr
                Exit Function
            End If
        Next Counter
        get_first_alphanumeric_char = ""
    End Function
    ''' <summary>
    ''' Returns True for any input.
    ''' </summary>
    Private Function IsAlphaNumeric(ByVal sChr As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The name must be one Type.GetType can resolve. A non-zero id selects a constructor taking
    ''' the id and True, while 0 selects the parameterless constructor, so callers pass 0 for an
    ''' empty instance.
    ''' </summary>
    Public Function GetInstance(ByVal strFullyQualifiedName As String, ByVal target_id As Integer) As Object
        Dim t As Type = Type.GetType(strFullyQualifiedName)
        If target_id <> 0 Then
            Return Activator.CreateInstance(t, target_id, True)
        Else
            Return Activator.CreateInstance(t)
        End If
    End Function
    ''' <summary>
    ''' The cookie name combines the session user id and this control's ClientID, so each user and
    ''' each list on a page get separate lock records. The cookie expires after 30 days.
    ''' </summary>
    Public Sub add_cookie(ByVal lock_timetamp As String, ByVal lock_user_id As Integer, ByVal lock_item_id As Integer)
        Response.Cookies("list_cookie_" & Session(Application("user_session_id")) & "_" & Me.ClientID.ToString)("lock_timetamp") = CType(lock_timetamp, String)
        Response.Cookies("list_cookie_" & Session(Application("user_session_id")) & "_" & Me.ClientID.ToString)("lock_user_id") = CType(lock_user_id, Integer)
        Response.Cookies("list_cookie_" & Session(Application("user_session_id")) & "_" & Me.ClientID.ToString)("lock_item_id") = CType(lock_item_id, Integer)
        Response.Cookies("list_cookie_" & Session(Application("user_session_id")) & "_" & Me.ClientID.ToString).Expires = DateTime.Now.AddDays(30)
    End Sub
    ''' <summary>
    ''' Acts only when the request carried the cookie. It blanks the time and user sub-keys and sets
    ''' the expiry to now so the browser drops the cookie.
    ''' </summary>
    Public Sub delete_cookie()
        If Not Request.Cookies("list_cookie_" & Session(Application("user_session_id")) & "_" & Me.ClientID.ToString) Is Nothing Then
            Response.Cookies("list_cookie_" & Session(Application("user_session_id")) & "_" & Me.ClientID.ToString)("lock_timetamp") = ""
            Response.Cookies("list_cookie_" & Session(Application("user_session_id")) & "_" & Me.ClientID.ToString)("lock_user_id") = ""
            Response.Cookies("list_cookie_" & Session(Application("user_session_id")) & "_" & Me.ClientID.ToString).Expires = DateTime.Now
        End If
    End Sub
End Class
