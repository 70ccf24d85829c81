' Represents one project-of-the-season record and the editing workflow around it. The constructor
' and populate_object copy a single database row into the properties, Save and delete hand the
' object or its ID to databutler, and refresh_audit_dataset turns the current values back into a
' one-row DataSet. The season helpers build quarter-long date ranges whose boundaries fall on the
' 1st of March, June, September and December. The edit-locking routines load a row, inspect
' lock_user_id and lock_timestamp, and write a new lock through Save, so each lock decision
' depends on populate_object having just refreshed the object. project_of_the_season_collection
' builds many such objects from a table and produces the admin index table.
Imports System.Web
''' <summary>
''' The fields are Protected and the date values are held as strings, with an empty string standing
''' for a database null.
''' </summary>
Public Class project_of_the_season

    Protected _ID As Integer

    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Protected _redundant_record As Integer

    Public Property redundant_record As Integer
        Get
            Return _redundant_record
        End Get
        Set(value As Integer)
            _redundant_record = value
        End Set
    End Property

    Protected _active As Integer

    Public Property active As Integer
        Get
            Return _active
        End Get
        Set(value As Integer)
            _active = value
        End Set
    End Property
    Protected _project_type As Integer
    Public Property project_type As Integer
        Get
            Return _project_type
        End Get
        Set(value As Integer)
            _project_type = value
        End Set
    End Property
    Protected _season_title As String
    Public Property season_title As String
        Get
            Return _season_title
        End Get
        Set(value As String)
            _season_title = value
        End Set
    End Property

    ''' <summary>
    ''' Held as text rather than Date: populate_object stores an empty string for a null column, and
    ''' refresh_audit_dataset writes DBNull whenever the text is not a valid date.
    ''' </summary>
    Protected _season_start_date As String
    Public Property season_start_date As String
        Get
            Return _season_start_date
        End Get
        Set(value As String)
            _season_start_date = value
        End Set
    End Property

    Protected _your_project_id_1 As Integer
    Public Property your_project_id_1 As Integer
        Get
            Return _your_project_id_1
        End Get
        Set(value As Integer)
            _your_project_id_1 = value
        End Set
    End Property

    Protected _your_project_id_2 As Integer
    Public Property your_project_id_2 As Integer
        Get
            Return _your_project_id_2
        End Get
        Set(value As Integer)
            _your_project_id_2 = value
        End Set
    End Property

    Protected _your_project_id_3 As Integer
    Public Property your_project_id_3 As Integer
        Get
            Return _your_project_id_3
        End Get
        Set(value As Integer)
            _your_project_id_3 = value
        End Set
    End Property


    ''' <summary>
    ''' populate_object never sets this; get_all_index_items_dt fills a table column of the same
    ''' name directly.
    ''' </summary>
    Protected _readable_project_of_the_season_active As String
    Public Property readable_project_of_the_season_active As String
        Get
            Return _readable_project_of_the_season_active
        End Get
        Set(value As String)
            _readable_project_of_the_season_active = value
        End Set
    End Property
    Protected _audit_dataset As System.Data.DataSet
    Public Property audit_dataset As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(value As DataSet)
            _audit_dataset = value
        End Set
    End Property
    ''' <summary>
    ''' Returns a fixed control file name that nothing on the object can change.
    ''' </summary>
    Public ReadOnly Property edit_control As String
        Get
            Return "admin_project_of_the_season_form.ascx"
        End Get
    End Property
    Private _list_title As String = "project of the season"
    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            ' The setter discards its argument and reassigns the same fixed text, so list_title
            ' always reads "project of the season".
            _list_title = "project of the season"
        End Set
    End Property

    ''' <summary>
    ''' The text timestamp of the current edit lock. The locking routines either write it as
    ''' year-month-day text or copy the caller's value. request_edit_record_lock converts it to a
    ''' Date to test whether the lock has expired.
    ''' </summary>
    Private _lock_timestamp As String
    Public Property lock_timestamp As String
        Get
            Return _lock_timestamp
        End Get
        Set(value As String)
            _lock_timestamp = value
        End Set
    End Property

    ''' <summary>
    ''' The ID of the user holding the edit lock; request_edit_record_lock treats 0 as unlocked.
    ''' </summary>
    Private _lock_user_id As Integer
    Public Property lock_user_id As Integer
        Get
            Return _lock_user_id
        End Get
        Set(value As Integer)
            _lock_user_id = value
        End Set
    End Property


    ''' <summary>
    ''' Leaves every property at its default (ID 0, strings Nothing), which is the state the
    ''' collection and the temp-record logic start from.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' If the lookup does not return exactly one row, the object keeps its defaults, so callers can
    ''' test for ID = 0. With audit_mode set, the snapshot is built after loading and so reflects
    ''' the loaded values.
    ''' </summary>
    Public Sub New(ByVal project_of_the_season_id As Integer, Optional ByVal audit_mode As Boolean = False)
        'populate object on instantiation

        'get the record
        Dim s_dt_single_record As DataTable = databutler.get_project_of_the_season_by_id(project_of_the_season_id)
        'populate object with record data
        populate_object(s_dt_single_record)
        If audit_mode Then
            refresh_audit_dataset()
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds audit_dataset from scratch on each call, replacing any earlier snapshot with a
    ''' single-row table that mirrors the current property values.
    ''' </summary>
    Sub refresh_audit_dataset()
        'create a dataset from the current object and populate it
        audit_dataset = New DataSet("projectOfTheSeason")

        Dim dt_project_of_the_season As New DataTable("project_of_the_season")
        dt_project_of_the_season.Columns.Add("redundant_record", GetType(Integer))
        ' The column is created as "id" but the row is filled through "ID". DataRow column lookup
        ' falls back to a case-insensitive match, so both names refer to this column.
        dt_project_of_the_season.Columns.Add("id", GetType(Integer))
        dt_project_of_the_season.Columns.Add("active", GetType(Integer))
        dt_project_of_the_season.Columns.Add("project_type", GetType(Integer))
        dt_project_of_the_season.Columns.Add("season_title", GetType(String))
        dt_project_of_the_season.Columns.Add("season_start_date", GetType(Date))
        dt_project_of_the_season.Columns.Add("your_project_id_1", GetType(Integer))
        dt_project_of_the_season.Columns.Add("your_project_id_2", GetType(Integer))
        dt_project_of_the_season.Columns.Add("your_project_id_3", GetType(Integer))
        dt_project_of_the_season.Columns.Add("lock_timestamp", GetType(Date))
        dt_project_of_the_season.Columns.Add("lock_user_id", GetType(Integer))
        Dim s_new_row As System.Data.DataRow = dt_project_of_the_season.NewRow
        s_new_row.Item("redundant_record") = redundant_record
        s_new_row.Item("ID") = ID
        s_new_row.Item("active") = active
        s_new_row.Item("project_type") = project_type
        s_new_row.Item("season_title") = season_title

        ' A Date column rejects text it cannot convert. An empty or non-date string, which is what
        ' populate_object stores for a null, is therefore written as DBNull instead.
        If IsDate(season_start_date) Then
            s_new_row.Item("season_start_date") = season_start_date
        Else
            s_new_row.Item("season_start_date") = DBNull.Value
        End If
        s_new_row.Item("your_project_id_1") = your_project_id_1
        s_new_row.Item("your_project_id_2") = your_project_id_2
        s_new_row.Item("your_project_id_3") = your_project_id_3
        s_new_row.Item("lock_user_id") = lock_user_id
        If IsDate(lock_timestamp) Then
            s_new_row.Item("lock_timestamp") = lock_timestamp
        Else
            s_new_row.Item("lock_timestamp") = DBNull.Value
        End If
        dt_project_of_the_season.Rows.Add(s_new_row)
        audit_dataset.Tables.Add(dt_project_of_the_season)

    End Sub

    'populate object from dt row

    Sub populate_object(ByVal dt_single_record As System.Data.DataTable)
        ' Anything other than exactly one row, whether zero or several, leaves every property as
        ' it was. The locking routines then see the previous ID, which is 0 on a freshly
        ' constructed object.
        If dt_single_record.Rows.Count <> 1 Then
            Exit Sub
        End If
        'get the record
        Dim o_data_row As System.Data.DataRow = dt_single_record.Rows(0)
        'write the data to the object  
        redundant_record = o_data_row("redundant_record")
        ' Apart from the two date columns, every value is copied without a null check. The row
        ' must therefore hold non-null values that convert to the property types.
        ID = o_data_row("ID")
        active = o_data_row("active")
        project_type = o_data_row("project_type")
        season_title = o_data_row("season_title")
        ' A database null becomes an empty string, which refresh_audit_dataset later turns back
        ' into DBNull.
        If IsDBNull(o_data_row("season_start_date")) Then
            season_start_date = String.Empty
        Else
            season_start_date = o_data_row("season_start_date")
        End If

        your_project_id_1 = o_data_row("your_project_id_1")
        your_project_id_2 = o_data_row("your_project_id_2")
        your_project_id_3 = o_data_row("your_project_id_3")
        If IsDBNull(o_data_row("lock_timestamp")) Then
            lock_timestamp = String.Empty
        Else
            lock_timestamp = o_data_row("lock_timestamp")
        End If
        lock_user_id = o_data_row("lock_user_id")

    End Sub

    Public Function Save() As Integer

        ' Returns whatever databutler.save_project_of_the_season gives back for this object.
        ' get_temp_record_id takes that value as the record ID when it creates a new record.
        Return databutler.save_project_of_the_season(Me)
    End Function

    ''' <summary>
    ''' Without a target date, four consecutive quarters are listed, starting from the current
    ''' season's start. On 10/08/2021 the result is Summer 2021 (01/06–31/08/2021), Autumn 2021
    ''' (01/09–30/11/2021), Winter 2021 (01/12/2021–28/02/2022) and Spring 2022 (01/03–31/05/2022).
    ''' </summary>
    Function get_seasons_dt(Optional ByVal target_date As String = Nothing) As DataTable
        'creates a datatable with the season starting on the target date, or four seasons from today's date if no target date passed

        'initialise dt
        Dim season_dt As New DataTable
        ' Column defaults give new rows an empty name and null dates until they are filled.
        Dim season_name_column As New DataColumn("season_name", GetType(String))
        season_name_column.DefaultValue = ""
        season_dt.Columns.Add(season_name_column)
        Dim season_start_date_column As New DataColumn("season_start_date", GetType(DateTime))
        season_start_date_column.DefaultValue = DBNull.Value
        season_dt.Columns.Add(season_start_date_column)
        Dim season_end_date_column As New DataColumn("season_end_date", GetType(DateTime))
        season_end_date_column.DefaultValue = DBNull.Value
        season_dt.Columns.Add(season_end_date_column)

        'if target date given
        If IsDate(target_date) Then
            ' The target date is used as given and is not snapped to a season boundary: 15/04/2021
            ' yields "Spring 2021", running from 15/04/2021 to 14/07/2021. A value that IsDate
            ' rejects, including Nothing, takes the four-season branch instead.
            Dim s_date As Date = target_date
            'add base season
            Dim s_current_season_row As DataRow = season_dt.NewRow
            s_current_season_row.Item("season_name") = get_season_name(Month(s_date)) & " " & Year(s_date)
            s_current_season_row.Item("season_start_date") = s_date
            s_current_season_row.Item("season_end_date") = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 3, s_date))
            season_dt.Rows.Add(s_current_season_row)
        Else
            Dim s_date As Date = Now
            'get the subject season start month
            Dim s_season_start_date As Date = get_target_season_start_date(s_date)

            ' Row i starts i*3 months after the season start and ends the day before the next
            ' quarter begins. Each name uses the row's start month and start year, so a winter
            ' spanning two years carries the December year.
            For i = 0 To 3
                Dim s_cs_row As DataRow = season_dt.NewRow
                s_cs_row.Item("season_name") = get_season_name(Month(DateAdd(DateInterval.Month, i * 3, s_season_start_date))) & " " & Year(DateAdd(DateInterval.Month, i * 3, s_season_start_date))
                s_cs_row.Item("season_start_date") = DateAdd(DateInterval.Month, i * 3, s_season_start_date)
                s_cs_row.Item("season_end_date") = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 3, DateAdd(DateInterval.Month, i * 3, s_season_start_date)))
                season_dt.Rows.Add(s_cs_row)
            Next

        End If

        Return season_dt
    End Function


    Function get_target_season_start_date(target_date As Date) As Date
        'determines the start date of the season based on the passed date
        'for a given date, seasons are based from the 1st of the following months: Dec/March/June/Sept
        'this function will accept a date and will return the equivalent start date e.g. for 04/01/2020 it will return 01/12/2019
        Dim d_return_date As Date = Nothing
        ' Each result is built as day/month/year text and converted implicitly to Date. It
        ' therefore reads correctly only where the current culture parses dates day first.
        Select Case Month(target_date)
            Case 3 To 5
                'e.g. mar, apr or may
                d_return_date = "01/03/" & Year(target_date)
            Case 6 To 8
                'e.g. jun, jul or aug
                d_return_date = "01/06/" & Year(target_date)
            Case 9 To 11
                'e.g. sep, oct or nov
                d_return_date = "01/09/" & Year(target_date)
            Case 12
                d_return_date = "01/12/" & Year(target_date)
            ' The & operator binds more loosely than -, so the year is reduced by one before
            ' concatenation. January or February 2020 therefore gives 01/12/2019.
            Case 1, 2
                'e.g. jan or feb
                d_return_date = "01/12/" & Year(target_date) - 1
        End Select
        ' Month always returns 1 to 12, so one of the cases always matches and replaces the
        ' initial Nothing.
        Return d_return_date
    End Function

    ''' <summary>
    ''' Maps a month number to a season name using the same boundaries as
    ''' get_target_season_start_date. Any number outside 1 to 12 returns an empty string.
    ''' </summary>
    Function get_season_name(ByVal target_month_number As Integer) As String
        Dim s_return_string As String = String.Empty
        Select Case target_month_number
            Case 3 To 5
                s_return_string = "Spring"
            Case 6 To 8
                s_return_string = "Summer"
            Case 9 To 11
                s_return_string = "Autumn"
            Case 12, 1 To 2
                s_return_string = "Winter"

        End Select
        Return s_return_string
    End Function

    Sub get_nearest_pos_by_date(ByVal target_date As Date, ByVal redundant_record_status As Integer, ByVal project_type As Integer)
        'gets the nearest pos to a given date
        'looks into the future first then past if none
        Dim dt_result As DataTable = databutler.get_nearest_pos_by_date(target_date, redundant_record_status, project_type)
        ' Unless exactly one row comes back, the object keeps its previous values.
        populate_object(dt_result)
    End Sub

    ''' <summary>
    ''' Returns vote_count from the first row of the query, or 0 when no rows come back. The current
    ''' object is passed along with the ID.
    ''' </summary>
    Public Function get_pos_votes_by_yk(ByVal yk_id As Integer) As Integer
        Dim dt_votes As DataTable = databutler.get_pos_votes_by_yk(yk_id, Me)
        Dim s_vote_count As Integer = 0
        If dt_votes.Rows.Count <> 0 Then
            s_vote_count = dt_votes.Rows(0).Item("vote_count")
        End If
        Return s_vote_count
    End Function


    ''' <summary>
    ''' Deletes by the current ID, so the object must be loaded before this is called.
    ''' </summary>
    Sub delete()
        'perform a hard delete
        databutler.delete_pos(ID)
    End Sub

    '##########################EDIT LOCKING ROUTINES################################
    Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer

        ' Returns the ID of a record reserved for edit_user_id. That is either an expired record
        ' that has been relocked and saved, or a new record with blank defaults whose ID comes
        ' from the save call.
        Dim return_id As Integer = 0
        'search for an unused expired temp record
        'if one is found, clean it, assign it to the temp page user and show it.

        'if one is not found, create one, assign it to the temp page user and show it.
        Dim dt_result As DataTable = databutler.get_expired_unused_project_of_the_season_record
        populate_object(dt_result)
        ' Relies on the object starting with ID 0: if the lookup finds no single row,
        ' populate_object leaves ID untouched and the create branch runs.
        If ID <> 0 Then
            ' The lock time is stored as year-month-day text so that request_edit_record_lock can
            ' convert it back to a Date.
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            Save()
            return_id = ID
        Else 'create a temp record
            ' A new record starts inactive, with a blank title, no start date and all three
            ' project slots at 0, so it holds no content until edited.
            redundant_record = 0
            active = cSNC_ACTIVE_STATES.inactive  'start inactive
            project_type = cProject_type.our_project
            season_title = String.Empty
            season_start_date = String.Empty
            your_project_id_1 = 0
            your_project_id_2 = 0
            your_project_id_3 = 0
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id

            return_id = databutler.save_project_of_the_season(Me)
        End If
        Return return_id

    End Function

    ''' <summary>
    ''' Returns three strings: the result code, a lock timestamp and a lock user ID. The lock is
    ''' granted when the record is unlocked, when the caller already holds it, or when another
    ''' user's lock is older than the auto-logout interval; otherwise the result is locked.
    ''' </summary>
    Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        'called when clicking on an 'edit this item' button for the lock function
        Dim s_return_user_id As Integer = 0
        Dim s_return_lock_timestamp As String = String.Empty
        Dim s_return_value As Integer = 0
        Dim dt_result As DataTable = databutler.get_project_of_the_season_by_id(target_record_id)
        populate_object(dt_result)
        ' The not_found result depends on this object being fresh, because a failed lookup leaves
        ' any earlier ID in place.
        If ID <> 0 Then 'target record check
            If lock_user_id = 0 Then 'locked check
                lock_timestamp = my_lock_timestamp
                lock_user_id = edit_user_id
                Save()
                s_return_value = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                s_return_lock_timestamp = String.Empty
                s_return_user_id = 0
            Else 'already locked
                'is the lock expired?
                If lock_user_id <> edit_user_id Then 'not us

                    ' The application setting is read as minutes and converted to seconds. For
                    ' example, 20 gives 1200, so a lock stamped 1250 seconds ago counts as expired
                    ' while one exactly 1200 seconds old does not. This step needs a current HTTP
                    ' request and a lock_timestamp that parses as a date.
                    Dim s_auto_logout_time As Integer = CInt(HttpContext.Current.Application("auto_logout_interval")) * 60
                    If CInt(DateDiff(DateInterval.Second, CType(lock_timestamp, Date), Now)) > s_auto_logout_time Then  'expired
                        'the lock timestamp has expired
                        lock_timestamp = my_lock_timestamp
                        lock_user_id = edit_user_id
                        Save()
                        s_return_value = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        s_return_lock_timestamp = String.Empty
                        s_return_user_id = 0
                    Else 'not expired
                        ' Nothing is saved in this case, and the object still carries the other
                        ' user's lock values.
                        s_return_value = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    're-entrant
                    lock_timestamp = my_lock_timestamp
                    lock_user_id = edit_user_id
                    Save()
                    s_return_value = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    s_return_lock_timestamp = String.Empty
                    s_return_user_id = 0

                End If
                ' In every already-locked branch, the returned timestamp and user come from the
                ' object after the branch has run. That is the caller's own lock after a takeover
                ' or re-entry, and the holder's lock when the record is still locked.
                s_return_lock_timestamp = lock_timestamp
                s_return_user_id = lock_user_id
            End If
        Else 'not the target record
            s_return_value = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            s_return_lock_timestamp = String.Empty
            s_return_user_id = 0
        End If

        Return {s_return_value.ToString, s_return_lock_timestamp, s_return_user_id.ToString}
    End Function

    ''' <summary>
    ''' Passes the user and the optional timestamp to databutler; when no timestamp is given,
    ''' Nothing is passed on.
    ''' </summary>
    Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        'unlock all session records only
        databutler.pos_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub


End Class

''' <summary>
''' A typed wrapper over CollectionBase for project_of_the_season objects. The loading methods
''' append to the list and never clear it first, so loading twice duplicates the items.
''' </summary>
Public Class project_of_the_season_collection
    Inherits CollectionBase


    Public Sub Add(ByVal NewObj As project_of_the_season)
        List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' Items come back from the untyped inner list and are converted on return; an index out of
    ''' range throws.
    ''' </summary>
    Default Public ReadOnly Property project_of_the_season(ByVal Index As Integer) As project_of_the_season
        Get
            Return List(Index)
        End Get

    End Property

    'populate object from dt row
    Sub populate_object(ByVal dt_all_records As System.Data.DataTable)
        'loop through the records adding each object to the collection
        For Each row As DataRow In dt_all_records.Rows
            ' Uses the same column mapping and null handling as
            ' project_of_the_season.populate_object, but with no row-count check. Zero rows add
            ' nothing, and every row present becomes an item.
            Dim new_project_of_the_season As New project_of_the_season

            With new_project_of_the_season
                .redundant_record = row("redundant_record")
                .ID = row("ID")
                .active = row("active")
                .project_type = row("project_type")
                .season_title = row("season_title")
                If IsDBNull(row("season_start_date")) Then
                    .season_start_date = String.Empty
                Else
                    .season_start_date = row("season_start_date")
                End If

                .your_project_id_1 = row("your_project_id_1")
                .your_project_id_2 = row("your_project_id_2")
                .your_project_id_3 = row("your_project_id_3")
                If IsDBNull(row("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = row("lock_timestamp")
                End If
                .lock_user_id = row("lock_user_id")

            End With
            Add(new_project_of_the_season)
        Next

    End Sub

    Sub get_all_index_items()
        'populate the collection with all index_items using a database call that returns a datatable
        'and populating the object from this using populate_object above
        'create a datatable for the records to go in
        Dim s_all_index_items_dt As New DataTable
        'get the records from the db
        s_all_index_items_dt = databutler.get_all_index_items_project_of_the_season_collection()
        'call to populate

        populate_object(s_all_index_items_dt)

    End Sub

    Sub get_all_non_redundant_pos_by_retailer_id(target_retailer_id As Integer)
        'get all non redundant pos data for this retailer id
        Dim new_dt As New DataTable
        new_dt = databutler.get_all_non_redundant_pos_by_retailer_id(target_retailer_id)
        populate_object(new_dt)


    End Sub

    'gets an index table for most of the index lists
    Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As System.Data.DataTable, ByVal target_class As Object) As DataTable

        'get a dataset for all items
        Dim all_records_dt As DataTable = databutler.get_all_index_items_project_of_the_season_collection_dt(order_string, dt_list_filters)

        ' The display column is added after the query so each row can be labelled from its active
        ' value: 1 gives "Active" and anything else gives "Inactive".
        all_records_dt.Columns.Add(New DataColumn("readable_project_of_the_season_active", GetType(String)))

        For Each RW As DataRow In all_records_dt.Rows
            If RW.Item("active") = 1 Then
                RW.Item("readable_project_of_the_season_active") = "Active"
            Else
                RW.Item("readable_project_of_the_season_active") = "Inactive"
            End If

        Next

        'set the order of the columns
        Dim s_ct As New class_tools
        ' The three names, at indexes 0 to 2, are handed to class_tools.set_columns_order, and the
        ' table it returns replaces all_records_dt.
        Dim s_cols_order(2) As String
        s_cols_order(0) = "ID"
        s_cols_order(1) = "active"
        s_cols_order(2) = "readable_project_of_the_season_active"

        all_records_dt = s_ct.set_columns_order(all_records_dt, s_cols_order)

        Return all_records_dt


    End Function
End Class
