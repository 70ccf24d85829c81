' Represents one range record and its editing workflow. The constructors and populate_object copy
' a single database row into the properties, Save and delete pass the object or its ID to
' databutler, and refresh_audit_dataset turns the current values back into a one-row DataSet. A
' duplicate-name check reads a count from the database. The edit-locking routines load a row,
' inspect lock_user_id and lock_timestamp, and write a new lock through Save. The lock is granted
' when the record is free, already held by the caller, or held longer than the auto-logout
' interval.
Imports System.Web
''' <summary>
''' The fields are Protected and the lock timestamp is held as a string, with an empty string
''' standing for a database null.
''' </summary>
Public Class range

    Protected _ID As Integer

    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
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

    Protected _public_item As Integer

    Public Property public_item As Integer
        Get
            Return _public_item
        End Get
        Set(value As Integer)
            _public_item = value
        End Set
    End Property

    Protected _range_name As String

    Public Property range_name As String
        Get
            Return _range_name
        End Get
        Set(value As String)
            _range_name = value
        End Set
    End Property

    Protected _range_code As String
    Public Property range_code As String
        Get
            Return _range_code
        End Get
        Set(value As String)
            _range_code = value
        End Set
    End Property

    Protected _collection_id As Integer
    Public Property collection_id As Integer
        Get
            Return _collection_id
        End Get
        Set(value As Integer)
            _collection_id = value
        End Set
    End Property

    Protected _range_description As String
    Public Property range_description As String
        Get
            Return _range_description
        End Get
        Set(value As String)
            _range_description = value
        End Set
    End Property

    Protected _SEO_phrase As String
    Public Property SEO_phrase As String
        Get
            Return _SEO_phrase
        End Get
        Set(value As String)
            _SEO_phrase = value
        End Set
    End Property

    Protected _page_title As String
    Public Property page_title As String
        Get
            Return _page_title
        End Get
        Set(value As String)
            _page_title = value
        End Set
    End Property

    Protected _page_description As String
    Public Property page_description As String
        Get
            Return _page_description
        End Get
        Set(value As String)
            _page_description = value
        End Set
    End Property

    Protected _bespoke_painted As Integer
    Public Property bespoke_painted As Integer
        Get
            Return _bespoke_painted
        End Get
        Set(value As Integer)
            _bespoke_painted = value
        End Set
    End Property

    Protected _tailored_fit As Integer
    Public Property tailored_fit As Integer
        Get
            Return _tailored_fit
        End Get
        Set(value As Integer)
            _tailored_fit = value
        End Set
    End Property

    Protected _simply_sydavia As Integer
    Public Property simply_sydavia As Integer
        Get
            Return _simply_sydavia
        End Get
        Set(value As Integer)
            _simply_sydavia = value
        End Set
    End Property


    ''' <summary>
    ''' Filled by populate_object from a collection_name column in the loaded row, with a null
    ''' becoming an empty string. It is left out of the audit table.
    ''' </summary>
    Protected _collection_name As String
    Public Property collection_name As String
        Get
            Return _collection_name
        End Get
        Set(value As String)
            _collection_name = value
        End Set
    End Property


    Protected _readable_range_active As String
    Public Property readable_range_active As String
        Get
            Return _readable_range_active
        End Get
        Set(value As String)
            _readable_range_active = value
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
    Public ReadOnly Property edit_control As String
        Get
            Return "admin_range_form.ascx"
        End Get
    End Property
    Private _list_title As String = "Range"
    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            ' The setter discards its argument and reassigns the fixed text, so list_title always
            ' reads "Range".
            _list_title = "Range"
        End Set
    End Property

    ''' <summary>
    ''' The text timestamp of the edit lock. It is written as year-month-day text or copied from the
    ''' caller, and converted to a Date when request_edit_record_lock checks for expiry.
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
    ''' The ID of the user holding the edit lock, where 0 means unlocked.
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

    Public Sub New()

    End Sub

    ''' <summary>
    ''' If the lookup does not return exactly one row, the object keeps its defaults and ID stays 0.
    ''' With audit_mode set, the snapshot is taken from the freshly loaded values.
    ''' </summary>
    Public Sub New(ByVal range_id As Integer, Optional ByVal audit_mode As Boolean = False)
        'populate object on instantiation

        'get the record
        Dim s_dt_single_record As DataTable = databutler.get_range_by_id(range_id)
        'populate object with record data
        populate_object(s_dt_single_record)
        If audit_mode Then
            refresh_audit_dataset()
        End If
    End Sub

    ''' <summary>
    ''' Works like the ID constructor, but the lookup also filters on the active and public states.
    ''' A record in another state yields no single row, so the object stays at ID 0.
    ''' </summary>
    Public Sub New(ByVal range_id As Integer, ByVal active_state As Integer, ByVal public_state As Integer)
        'populate object on instantiation based only on active funtion and public state
        'get the record
        Dim s_dt_single_record As DataTable = databutler.get_range_by_id_active_public_state(range_id, active_state, public_state)
        'populate object with record data
        populate_object(s_dt_single_record)

    End Sub

    ''' <summary>
    ''' Rebuilds audit_dataset on each call with a single-row table of the current values, replacing
    ''' any earlier snapshot.
    ''' </summary>
    Sub refresh_audit_dataset()
        'create a dataset from the current object and populate it
        audit_dataset = New DataSet("Range")

        Dim dt_ranges As New DataTable("ranges")
        ' The column is "id" while the row is filled through "ID"; the case-insensitive fallback
        ' of DataRow lookup makes both names refer to this column.
        dt_ranges.Columns.Add("id", GetType(Integer))
        dt_ranges.Columns.Add("active", GetType(Integer))
        dt_ranges.Columns.Add("public_item", GetType(Integer))
        dt_ranges.Columns.Add("range_name", GetType(String))
        dt_ranges.Columns.Add("range_code", GetType(String))
        dt_ranges.Columns.Add("collection_id", GetType(Integer))
        dt_ranges.Columns.Add("range_description", GetType(String))
        dt_ranges.Columns.Add("SEO_phrase", GetType(String))
        dt_ranges.Columns.Add("page_title", GetType(String))
        dt_ranges.Columns.Add("page_description", GetType(String))
        dt_ranges.Columns.Add("bespoke_painted", GetType(Integer))
        dt_ranges.Columns.Add("tailored_fit", GetType(Integer))
        dt_ranges.Columns.Add("simply_sydavia", GetType(Integer))
        dt_ranges.Columns.Add("lock_timestamp", GetType(Date))
        dt_ranges.Columns.Add("lock_user_id", GetType(Integer))

        Dim s_new_row As System.Data.DataRow = dt_ranges.NewRow
        s_new_row.Item("ID") = ID
        s_new_row.Item("active") = active
        s_new_row.Item("public_item") = public_item
        s_new_row.Item("range_name") = range_name
        s_new_row.Item("range_code") = range_code
        s_new_row.Item("collection_id") = collection_id
        s_new_row.Item("range_description") = range_description
        s_new_row.Item("SEO_phrase") = SEO_phrase
        s_new_row.Item("page_title") = page_title
        s_new_row.Item("page_description") = page_description
        s_new_row.Item("bespoke_painted") = bespoke_painted
        s_new_row.Item("tailored_fit") = tailored_fit
        s_new_row.Item("simply_sydavia") = simply_sydavia
        s_new_row.Item("lock_user_id") = lock_user_id
        ' Text that is not a valid date, including the empty string stored for a null, goes into
        ' the Date column as DBNull.
        If IsDate(lock_timestamp) Then
            s_new_row.Item("lock_timestamp") = lock_timestamp
        Else
            s_new_row.Item("lock_timestamp") = DBNull.Value
        End If

        dt_ranges.Rows.Add(s_new_row)
        audit_dataset.Tables.Add(dt_ranges)

    End Sub

    'populate object from dt row

    Sub populate_object(ByVal dt_single_record As System.Data.DataTable)

        ' Zero or several rows leave every property unchanged, which is why a failed lookup on a
        ' fresh object leaves ID at 0.
        If dt_single_record.Rows.Count <> 1 Then
            Exit Sub
        End If
        'get the record
        Dim o_data_row As System.Data.DataRow = dt_single_record.Rows(0)
        'write the data to the object        
        ID = o_data_row("ID")
        ' Unlike lock_timestamp and collection_name, these values are copied without a null check,
        ' so the row must hold non-null values that convert to the property types.
        active = o_data_row("active")
        public_item = o_data_row("public_item")
        range_name = o_data_row("range_name")
        range_code = o_data_row("range_code")
        collection_id = o_data_row("collection_id")
        range_description = o_data_row("range_description")
        SEO_phrase = o_data_row("SEO_phrase")
        page_title = o_data_row("page_title")
        page_description = o_data_row("page_description")
        bespoke_painted = o_data_row("bespoke_painted")
        tailored_fit = o_data_row("tailored_fit")
        simply_sydavia = o_data_row("simply_sydavia")
        If IsDBNull(o_data_row("lock_timestamp")) Then
            lock_timestamp = String.Empty
        Else
            lock_timestamp = o_data_row("lock_timestamp")
        End If
        lock_user_id = o_data_row("lock_user_id")

        ' The row must contain a collection_name column even if its value is null, because reading
        ' a column the table lacks throws.
        If IsDBNull(o_data_row("collection_name")) Then
            collection_name = String.Empty
        Else
            collection_name = o_data_row("collection_name")
        End If

    End Sub

    Public Function Save() As Integer

        Return databutler.save_range(Me)
    End Function

    ''' <summary>
    ''' The parameter shadows the range_name property, so the name passed in is checked, not the
    ''' object's own. The method reads duplicate_count from the first row, so the query must return
    ''' at least one row.
    ''' </summary>
    Public Function range_name_duplicate_count(ByVal range_name As String, ByVal existing_id As Integer) As Integer
        Dim dt As DataTable = databutler.range_name_duplicate_count(range_name, existing_id)
        Return dt.Rows(0)("duplicate_count")
    End Function

    ''' <summary>
    ''' Deletes by the current ID, so the object must be loaded before this is called.
    ''' </summary>
    Public Sub delete()
        'perform a hard delete
        databutler.delete_range(ID)
    End Sub


    '##########################EDIT LOCKING ROUTINES################################
    Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer

        ' Returns the ID of a record reserved for edit_user_id. That is either an expired record
        ' that has been relocked and saved, or a new blank record whose ID comes from
        ' databutler.save_range.
        Dim return_id As Integer = 0
        'search for an unused expired temp record
        'if one is found, clean it, assign it to the temp page user and show it.

        'if one is not found, create one, assign it to the temp page user and show it.
        Dim dt_result As DataTable = databutler.get_expired_unused_range_record
        populate_object(dt_result)
        ' The create branch runs only when ID is still 0, which relies on the object being fresh
        ' when no single row is found.
        If ID <> 0 Then
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            Save()
            return_id = ID
        Else 'create a temp record
            ' A new record starts inactive, not public, with blank text and all flags at 0.
            active = cSNC_ACTIVE_STATES.inactive  'start inactive
            public_item = cSNC_PUBLIC_STATES.not_public_item  'start not public_item
            range_name = ""  'start blank
            range_code = ""
            collection_id = 0
            range_description = ""
            SEO_phrase = ""
            page_title = ""
            page_description = ""
            bespoke_painted = 0
            tailored_fit = 0
            simply_sydavia = 0
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id

            return_id = databutler.save_range(Me)
        End If
        Return return_id

    End Function

    ''' <summary>
    ''' Returns three strings: the result code, a lock timestamp and a lock user ID. The lock is
    ''' granted when the record is free, already held by the caller, or held by someone else longer
    ''' than the auto-logout interval; otherwise the result is locked.
    ''' </summary>
    Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        'called when clicking on an 'edit this item' button for the lock function
        Dim s_return_user_id As Integer = 0
        Dim s_return_lock_timestamp As String = String.Empty
        Dim s_return_value As Integer = 0
        Dim dt_result As DataTable = databutler.get_range_by_id(target_record_id)
        populate_object(dt_result)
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
                    ' The setting is read as minutes and converted to seconds, so 20 gives 1200
                    ' and a lock stamped 1250 seconds ago has expired. This step needs a current
                    ' HTTP request and a lock_timestamp that parses as a date.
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
                        ' Nothing is saved in this case; the object keeps the other user's lock
                        ' values.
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
                ' In every already-locked branch, the returned values come from the object after
                ' the branch has run: the caller's lock after a takeover or re-entry, and the
                ' holder's lock when the record is still locked.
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
        databutler.range_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub


End Class
