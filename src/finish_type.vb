' Represents one finish type record and a list of them, copying data between databutler query
' tables and in-memory objects. A single record is loaded by id through populate_object, which
' copies fields only when the table holds exactly one row. Save, delete and the lock methods send
' state back through databutler. Editing is guarded by a per-record lock kept in lock_user_id and
' lock_timestamp: get_temp_record_id reuses or creates a blank record that is already locked to
' the editor, and request_edit_record_lock grants, renews, takes over or refuses a lock. The
' collection fills itself from query tables and adds display labels for the active and
' include_in_name flags.
Imports System.Web

Public Class finish_type
    Protected _ID As Integer
    Protected _active As Integer
    Protected _public_item As Integer
    Protected _name As String
    Protected _description As String
    Protected _SEO_phrase As String
    Protected _include_in_name As Integer

    Protected _display_on_site As Integer
    ''' <summary>
    ''' Filled only by refresh_audit_dataset, which the id constructor calls in audit mode; it stays
    ''' Nothing otherwise.
    ''' </summary>
    Protected _audit_dataset As DataSet

    ''' <summary>
    ''' These two labels are set only by finish_type_collection.populate_object; the single-record
    ''' loader leaves them unset.
    ''' </summary>
    Protected _readable_finish_type_active As String
    Protected _readable_finish_type_include_in_name As String

#Region "Standard Interface Function Properties"
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property

    Public Property active() As Integer
        Get
            Return _active
        End Get
        Set(ByVal Value As Integer)
            _active = Value
        End Set
    End Property

    Public Property public_item() As Integer
        Get
            Return _public_item
        End Get
        Set(ByVal Value As Integer)
            _public_item = Value
        End Set
    End Property

    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    Public Property SEO_phrase() As String
        Get
            Return _SEO_phrase
        End Get
        Set(ByVal Value As String)
            _SEO_phrase = Value
        End Set
    End Property

    Public Property include_in_name() As Integer
        Get
            Return _include_in_name
        End Get
        Set(ByVal Value As Integer)
            _include_in_name = Value
        End Set
    End Property

    Public Property display_on_site() As Integer
        Get
            Return _display_on_site
        End Get
        Set(ByVal Value As Integer)
            _display_on_site = Value
        End Set
    End Property

    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal Value As DataSet)
            _audit_dataset = Value
        End Set
    End Property

    Public Property readable_finish_type_active() As String
        Get
            Return _readable_finish_type_active
        End Get
        Set(ByVal Value As String)
            _readable_finish_type_active = Value
        End Set
    End Property

    Public Property readable_finish_type_include_in_name() As String
        Get
            Return _readable_finish_type_include_in_name
        End Get
        Set(ByVal Value As String)
            _readable_finish_type_include_in_name = Value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' File name of the ASP.NET user control tied to this type; it is a constant, not stored per
    ''' record.
    ''' </summary>
    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_finish_type_form.ascx"
        End Get
    End Property

    Private _list_title As String
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            _list_title = "Finish Type"
        End Set
    End Property

    ''' <summary>
    ''' Kept as text: populate_object stores an empty string when the database value is null, and
    ''' request_edit_record_lock parses it back to a Date when it judges lock age.
    ''' </summary>
    Private _lock_timestamp As String
    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal value As String)
            _lock_timestamp = value
        End Set
    End Property

    ''' <summary>
    ''' Zero means nobody holds the lock; request_edit_record_lock treats any non-zero value as a
    ''' lock.
    ''' </summary>
    Private _lock_user_id As Integer
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal value As Integer)
            _lock_user_id = value
        End Set
    End Property

    Public Sub New()
        _list_title = "Finish Type"
    End Sub

    ''' <summary>
    ''' Loads the record for finish_type_id. If the query does not return exactly one row, the
    ''' fields keep their defaults and ID stays 0. With audit_mode the snapshot is built after
    ''' loading, so it reflects the loaded values.
    ''' </summary>
    Public Sub New(ByVal finish_type_id As Integer, Optional audit_mode As Boolean = False)
        _list_title = "Finish Type"
        Dim dt_finish_type As DataTable = databutler.get_finish_type_by_id(finish_type_id)

        populate_object(dt_finish_type)

        If (audit_mode = True) Then
            refresh_audit_dataset()
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh one-row snapshot of the current field values and replaces any earlier
    ''' audit_dataset rather than adding to it.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        audit_dataset = New DataSet("Finish Type")

        Dim sub_dt As DataTable = New DataTable("finish_types")
        sub_dt.Columns.Add("id", GetType(Int32))
        sub_dt.Columns.Add("active", GetType(Int32))
        sub_dt.Columns.Add("public_item", GetType(Int32))
        sub_dt.Columns.Add("name", GetType(String))
        sub_dt.Columns.Add("description", GetType(String))
        sub_dt.Columns.Add("SEO_phrase", GetType(String))
        sub_dt.Columns.Add("include_in_name", GetType(String))

        sub_dt.Columns.Add("display_on_site", GetType(String))

        sub_dt.Columns.Add("lock_timestamp", GetType(DateTime))
        sub_dt.Columns.Add("lock_user_id", GetType(Int32))

        Dim sub_dr As DataRow = sub_dt.NewRow

        ' DataRow lookup by column name falls back to a case-insensitive match, so "ID" finds the
        ' "id" column.
        sub_dr("ID") = Me.ID
        sub_dr("active") = Me.active
        sub_dr("public_item") = Me.public_item
        sub_dr("name") = Me.name
        sub_dr("description") = Me.description
        sub_dr("SEO_phrase") = Me.SEO_phrase
        sub_dr("include_in_name") = Me.include_in_name
        sub_dr("display_on_site") = Me.display_on_site

        ' Only a parsable date goes into the DateTime column. The empty string held by an unlocked
        ' record would not convert, so it is stored as DBNull.
        If IsDate(Me.lock_timestamp) Then
            sub_dr("lock_timestamp") = Me.lock_timestamp
        Else
            'DB null here
            sub_dr("lock_timestamp") = DBNull.Value
        End If

        sub_dr("lock_user_id") = Me.lock_user_id

        sub_dt.Rows.Add(sub_dr)

        audit_dataset.Tables.Add(sub_dt)
    End Sub

    ''' <summary>
    ''' Copies one row into this object. With zero rows or several rows nothing changes, and
    ''' get_temp_record_id relies on this when it checks whether ID is still 0.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim dr As DataRow = dt_single_record.Rows(0)

            ' Each assignment converts the row's Object value implicitly, so a DBNull in any
            ' column other than lock_timestamp cannot be converted to the Integer or String
            ' property.
            ID = dr("ID")
            active = dr("active")
            public_item = dr("public_item")
            name = dr("name")
            include_in_name = dr("include_in_name")
            display_on_site = dr("display_on_site")
            description = dr("description")
            SEO_phrase = dr("SEO_phrase")

            If IsDBNull(dr("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                lock_timestamp = dr("lock_timestamp")
            End If

            lock_user_id = dr("lock_user_id")
        End If
    End Sub

    ''' <summary>
    ''' Returns whatever id databutler.save_finish_type reports; get_temp_record_id uses that id for
    ''' a newly created blank record.
    ''' </summary>
    Public Function Save() As Integer
        Dim save_id As Integer
        save_id = databutler.save_finish_type(Me)
        Return save_id
    End Function

    Public Function finish_type_name_duplicate_count(ByVal finish_type_name As String,
                                                     ByVal existing_id As Integer) As Integer

        ' Reads the duplicate_count column of the first returned row, so the query must return at
        ' least one row.
        Return databutler.finish_type_name_duplicate_count(finish_type_name, existing_id).Rows(0)("duplicate_count")

    End Function

    Public Sub delete()
        databutler.delete_finish_type(ID)
    End Sub

    ''' <summary>
    ''' Gives an editor the id of a blank record that is already locked to them. An expired unused
    ''' record is reused when one exists; otherwise a new inactive, non-public blank record is
    ''' saved. populate_object leaves the fields untouched when no single row comes back, so the
    ''' test on ID only works on an instance whose ID is still 0.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
        'NOTE: NEEDS TO BE RUN FROM_ A PARENT COLLECTION, I.E. DON'T RUN THIS IN THE LOAD METHOD OF THE NEW FORM!!!!!!!!!!!

        Dim empty_record_id As Integer = 0

        'First see if there is an available record
        Dim dt_temp_id As DataTable = databutler.get_expired_unused_finish_type_record

        'populate the object
        populate_object(dt_temp_id)

        ' A non-zero ID means an expired record was loaded. Stamping the lock and saving claims
        ' that record for this user.
        If ID <> 0 Then
            'we grabbed an existing empty record
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id

            Save()

            empty_record_id = ID
        Else
            ' there are no existing records, need to create one

            active = cSNC_ACTIVE_STATES.inactive
            public_item = cSNC_PUBLIC_STATES.not_public_item
            name = ""
            description = ""
            SEO_phrase = ""
            include_in_name = 0
            display_on_site = 0
            ' Uses the same text format as the reuse branch, which IsDate and CType can parse
            ' later when the lock age is checked.
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id

            ' The save runs with ID still 0, and the id it returns is what the caller receives.
            empty_record_id = databutler.save_finish_type(Me)
        End If

        Return empty_record_id
    End Function

    ''' <summary>
    ''' Tries to give edit_user_id the lock on target_record_id and returns three strings: a result
    ''' code, a lock timestamp and a lock user id. The lock is stamped with my_lock_timestamp, saved
    ''' and reported as success when the record is unlocked, already held by the same user, or held
    ''' by someone else for longer than auto_logout_interval. A newer lock held by someone else is
    ''' reported as locked, and a missing record as not_found.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer,
                                             ByVal target_record_id As Integer,
                                             ByVal my_lock_timestamp As String) As String()

        Dim current_lock_user_id As Integer = 0
        Dim current_lock_timestamp As String = String.Empty

        Dim lock_result As Integer = 0
        '0 = failure to get lock
        '1 = lock success
        '2 = lock but feedback that there already is a lock

        'Load the current record
        Dim dt_system_variable As DataTable = databutler.get_finish_type_by_id(target_record_id)

        'Populate the current object
        populate_object(dt_system_variable)

        'If there is a record returned then...
        If ID <> 0 Then
            'If there is no lock on this catalog record then...
            If lock_user_id = 0 Then
                'There's no lock in place, so let's put one
                lock_timestamp = my_lock_timestamp
                lock_user_id = edit_user_id

                Save()
                ' For a record that had no lock, the caller gets an empty timestamp and user id 0.
                lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success

                current_lock_timestamp = ""
                current_lock_user_id = 0
            Else

                'the record is locked

                'If this user is not the one with the lock, let them know that there is a lock
                'get the time limit first

                If lock_user_id <> edit_user_id Then
                    ' Reads the timeout from ASP.NET application state through HttpContext, so
                    ' this needs a current web request. A missing value converts to 0 minutes.
                    Dim temp_logout_in_minutes As Integer = CInt(HttpContext.Current.Application("auto_logout_interval"))

                    'convert minutes into seconds
                    Dim temp_logout_interval_in_seconds = temp_logout_in_minutes * 60

                    ' Age in whole seconds from the stored lock time to now. Example: with
                    ' auto_logout_interval 20 the limit is 1200 seconds, so a lock 1500 seconds
                    ' old is taken over and one 600 seconds old is refused.
                    Dim lock_age As Integer = DateDiff(DateInterval.Second, CType(lock_timestamp, Date), Now)

                    ' The comparison is strict, so a lock whose age equals the limit still counts
                    ' as live.
                    If lock_age > temp_logout_interval_in_seconds Then
                        'This is an old lock, let them take it over
                        'get the time limit, compare it to the current lock timestamp.  THEN let them take it over, saving the update, or not, and reporting the bad news.

                        'There's a lock in place, but it's timed out, so let them take it over
                        lock_timestamp = my_lock_timestamp
                        lock_user_id = edit_user_id
                        Save()
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success

                        current_lock_timestamp = ""
                        current_lock_user_id = 0
                    Else
                        'let them know there's a lock in place
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If


                Else
                    'there's already a lock in place, but it's THEM, so update the timestamp
                    lock_timestamp = my_lock_timestamp
                    ' Re-stamping renews the same user's lock, so its age restarts from
                    ' my_lock_timestamp.
                    lock_user_id = edit_user_id
                    Save()

                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success

                    current_lock_timestamp = ""
                    current_lock_user_id = 0
                End If

                ' In every path for an already-locked record, the caller gets the record's lock
                ' values as they stand after any change above, in place of the blanks set in the
                ' inner branches. On a refusal these are the other user's timestamp and id.
                current_lock_timestamp = lock_timestamp
                current_lock_user_id = lock_user_id
            End If
        Else
            'No record
            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found

            current_lock_timestamp = ""
            current_lock_user_id = 0
        End If

        ' An upper bound of 2 gives three elements: code, timestamp and user id.
        Dim return_array(2) As String

        ' The code is sent as the integer's decimal text, not as an enum member name.
        return_array(0) = lock_result.ToString
        return_array(1) = current_lock_timestamp
        return_array(2) = current_lock_user_id.ToString()

        Return return_array
    End Function

    ''' <summary>
    ''' Releases the user's finish type locks through the data layer; when target_lock_timestamp is
    ''' omitted, Nothing is passed on.
    ''' </summary>
    Public Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        'Give a user id, unlock all their records.  They've been gone to something that doesn't require any record lock, so unlock.


        databutler.finish_type_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub

End Class

''' <summary>
''' Typed list built on CollectionBase. Each loader appends to the existing items without clearing
''' them, so calling two loaders on one instance combines their results.
''' </summary>
Public Class finish_type_collection

    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As finish_type)
        List.Add(NewObj)
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Default property, so an item is read as collection(i) with a zero-based index.
    ''' </summary>
    Default Public ReadOnly Property finish_type(ByVal Index As Integer) As finish_type
        Get
            Return CType(List(Index), finish_type)
        End Get
    End Property

    ''' <summary>
    ''' Builds one finish_type per row in table order. Unlike the single-record loader it also fills
    ''' the readable labels: a value of 1 gives "Active" or "Show", and any other value gives
    ''' "Inactive" or "Hide", so an active value of 2 reads as Inactive.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each dr As DataRow In dt_all_records.Rows
            Dim finish_type As New finish_type
            With finish_type
                .ID = dr("ID")
                .active = dr("active")
                .public_item = dr("public_item")
                .name = dr("name")
                .description = dr("description")
                .SEO_phrase = dr("SEO_phrase")
                .include_in_name = dr("include_in_name")
                .display_on_site = dr("display_on_site")

                ' Same null handling as the single-record loader: an unlocked row gets an empty
                ' timestamp string.
                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If

                .lock_user_id = dr("lock_user_id")

                If dr("active") = 1 Then
                    .readable_finish_type_active = "Active"
                Else
                    .readable_finish_type_active = "Inactive"
                End If

                If dr("include_in_name") = 1 Then
                    .readable_finish_type_include_in_name = "Show"
                Else
                    .readable_finish_type_include_in_name = "Hide"
                End If
            End With

            Add(finish_type)
        Next
    End Sub

    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_all_index_items_finish_type_collection()

        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' include_seasonal defaults to False and is passed straight to the query.
    ''' </summary>
    Public Sub get_finish_types_by_products_in_range(ByVal target_range_id As Integer, Optional include_seasonal As Boolean = False)
        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_finish_types_by_products_in_range(target_range_id, include_seasonal)

        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' A blank or whitespace-only CSV skips the query and returns an empty DataTable with no
    ''' columns, so callers cannot count on any column names being present.
    ''' </summary>
    Public Function get_distinct_finish_types_by_products_id_csv_dt(ByVal product_id_csv As String) As DataTable
        Dim dt_finish_types As New DataTable

        If product_id_csv.Trim.Length <> 0 Then
            dt_finish_types = databutler.get_distinct_finish_types_by_products_id_csv_dt(product_id_csv)
        End If

        Return dt_finish_types
    End Function

    Public Sub get_active_finish_types()
        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_active_finish_types()

        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Both state filters default to 0 and are passed to the query unchanged.
    ''' </summary>
    Public Sub get_dos_active_finish_types(Optional target_active_state As Integer = 0, Optional target_public_state As Integer = 0)

        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_dos_active_finish_types(target_active_state, target_public_state)

        populate_object(dt_all_records)

    End Sub

    Public Sub get_dos_active_public_finish_types()
        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_dos_active_public_finish_types

        populate_object(dt_all_records)
    End Sub

    Public Function get_finishes_and_finish_types_by_finish_id_csv_dt(ByVal finish_id_csv As String,
                                                                      Optional target_active_state As Integer = 0,
                                                                      Optional target_public_state As Integer = 0) As DataTable
        Dim dt_finishes As New DataTable

        ' Same empty-CSV shortcut: a blank list returns an empty table without querying.
        If finish_id_csv.Trim.Length <> 0 Then
            dt_finishes = databutler.get_finishes_and_finish_types_by_finish_id_csv_dt(finish_id_csv, target_active_state, target_public_state)
        End If

        Return dt_finishes
    End Function

    Public Sub get_dos_active_public_finish_types_in_use_by_ranges(ByVal range_id_csv As String)
        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_dos_active_public_finish_types_in_use_by_ranges(range_id_csv)

        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Returns a raw table rather than objects. The filtered, ordered query result gets two text
    ''' columns filled with the same labels the collection uses, and is then passed to
    ''' class_tools.set_columns_order with the listed column names.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim sql_dt As DataTable = databutler.get_all_index_items_finish_type_collection(order_string, dt_list_filters)

        Dim dc_finish_type_active As New DataColumn("readable_finish_type_active", GetType(String))
        Dim dc_finish_type_include_in_name As New DataColumn("readable_finish_type_include_in_name", GetType(String))

        sql_dt.Columns.Add(dc_finish_type_active)
        sql_dt.Columns.Add(dc_finish_type_include_in_name)

        'Now loop through the datatable and populate the readable fields
        For Each dr As DataRow In sql_dt.Rows
            ' The active and include_in_name values of each row must be non-null numbers for the
            ' comparison with 1.
            If dr("active") = 1 Then
                dr("readable_finish_type_active") = "Active"
            Else
                dr("readable_finish_type_active") = "Inactive"
            End If

            If dr("include_in_name") = 1 Then
                dr("readable_finish_type_include_in_name") = "Show"
            Else
                dr("readable_finish_type_include_in_name") = "Hide"
            End If
        Next

        'from here we need to change the column order, as they are alpha from the SEP (or whatever)
        Dim my_class_tools As New class_tools
        ' Each readable column is listed just before the raw flag it is derived from.
        Dim target_order_array() As String = {"ID", "readable_finish_type_active", "active", "name", "readable_finish_type_include_in_name", "include_in_name"}

        ' The helper's result replaces sql_dt, so the returned table is whatever set_columns_order
        ' returns.
        sql_dt = my_class_tools.set_columns_order(sql_dt, target_order_array)

        Return sql_dt
    End Function

    Public Function get_range_finish_types_csv_by_range_dt(ByVal target_range_id As Integer) As DataTable
        Dim range_dt As New DataTable

        range_dt = databutler.get_range_finish_types_csv_by_range_dt(target_range_id)

        Return range_dt
    End Function

    Public Function get_range_finish_types_csv_by_range_and_permitted_finishes_dt(ByVal target_range_id As Integer, ByVal finish_id_csv As String) As DataTable
        Dim range_dt As New DataTable

        range_dt = databutler.get_range_finish_types_csv_by_range_and_permitted_finishes_dt(target_range_id, finish_id_csv)

        Return range_dt
    End Function

    Public Function get_redundant_range_finish_types_csv_by_range_dt(ByVal target_range_id As Integer) As DataTable
        Dim range_dt As New DataTable

        range_dt = databutler.get_redundant_range_finish_types_csv_by_range_dt(target_range_id)

        Return range_dt
    End Function

    Public Function get_redundant_finishes_and_finish_types_by_finish_id_csv_dt(ByVal finish_id_csv As String) As DataTable
        Dim dt_finishes As New DataTable

        ' As in the non-redundant variant, an empty CSV returns an empty table without running the
        ' query.
        If finish_id_csv.Trim.Length <> 0 Then
            dt_finishes = databutler.get_redundant_finishes_and_finish_types_by_finish_id_csv_dt(finish_id_csv)
        End If

        Return dt_finishes
    End Function

    Public Function get_redundant_range_finish_types_csv_by_range_and_permitted_finishes_dt(ByVal target_range_id As Integer, ByVal finish_id_csv As String) As DataTable
        Dim range_dt As New DataTable

        range_dt = databutler.get_redundant_range_finish_types_csv_by_range_and_permitted_finishes_dt(target_range_id, finish_id_csv)

        Return range_dt
    End Function

    Public Sub get_finish_types_linked_to_redundant_finishes()
        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_finish_types_linked_to_redundant_finishes

        populate_object(dt_all_records)
    End Sub


End Class
