Imports System.Web
''' -----------------------------------------------------------------------------
''' Class	 : redundant_finish_type
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' A class storing information about redundant finish type
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
''' <summary>
''' One redundant finish type record, with its audit snapshot and edit-lock fields. Loaded and saved
''' through databutler. The readable_* properties have no column and are not set by this class's
''' populate_object.
''' </summary>
Public Class redundant_finish_type
    'declare instance variables supporting Public properties
    Protected _redundant_status As Integer
    ''' <summary>
    ''' Empty string stands for "no timestamp". refresh_audit_dataset stores DBNull for any value
    ''' IsDate rejects.
    ''' </summary>
    Protected _redundant_timestamp As String
    ''' <summary>
    ''' 0 means no record loaded. get_temp_record_id and request_edit_record_lock both test for it,
    ''' which relies on the object starting fresh.
    ''' </summary>
    Protected _ID As Integer
    Protected _active As Integer
    Protected _public_item As Integer
    Protected _live As Integer
    Protected _name As String
    Protected _description As String
    Protected _SEO_phrase As String
    Protected _include_in_name As Integer
    Protected _display_on_site As Integer
    Protected _audit_dataset As DataSet
    Protected _readable_redundant_finish_type_active As String
    Protected _readable_redundant_finish_type_include_in_name As String
    Private _list_title As String = "Finish Type"


    ''' <summary>
    ''' Indicates whether the record is live or redundant.
    ''' </summary>
    ''' <value>Long value with n character</value>
    ''' <returns>Long integer</returns>
    ''' <remarks>This is a mandatory field</remarks>
    Public Property redundant_status() As Integer
        Get
            Return _redundant_status
        End Get
        Set(ByVal Value As Integer)
            _redundant_status = Value
        End Set
    End Property
    ''' <summary>
    ''' Date and time of when record became redundant.
    ''' </summary>
    ''' <value>String value</value>
    ''' <returns>String value</returns>
    ''' <remarks>This property is filled out when record becomes redundant</remarks>
    Public Property redundant_timestamp() As String
        Get
            Return _redundant_timestamp
        End Get
        Set(ByVal Value As String)
            _redundant_timestamp = Value
        End Set
    End Property
    ''' <summary>
    ''' Database row id
    ''' </summary>
    ''' <value>Long value.</value>
    ''' <returns>Long integer</returns>
    ''' <remarks>This is a mandatory field</remarks>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property
    ''' <summary>
    ''' True/False value showing whether or not record is active.
    ''' </summary>
    ''' <value>Long value.</value>
    ''' <returns>Long integer</returns>
    ''' <remarks>This is a mandatory field</remarks>
    Public Property active() As Integer
        Get
            Return _active
        End Get
        Set(ByVal Value As Integer)
            _active = Value
        End Set
    End Property
    ''' <summary>
    ''' True/False value showing whether or not record is public. If not, it is only accessible via custom with code
    ''' </summary>
    ''' <value>Long value.</value>
    ''' <returns>Long integer</returns>
    ''' <remarks>This is a mandatory field</remarks>
    Public Property public_item() As Integer
        Get
            Return _public_item
        End Get
        Set(ByVal Value As Integer)
            _public_item = Value
        End Set
    End Property
    ''' <summary>
    ''' True/False value showing whether or not record is live. Before item is fully ready for access can be set to redundant
    ''' </summary>
    ''' <value>Long value.</value>
    ''' <returns>Long integer</returns>
    ''' <remarks>This is a mandatory field</remarks>
    Public Property live() As Integer
        Get
            Return _live
        End Get
        Set(ByVal Value As Integer)
            _live = Value
        End Set
    End Property
    ''' <summary>
    ''' False term
    ''' </summary>
    ''' <value>String value with 100 character</value>
    ''' <returns>String value</returns>
    ''' <remarks>This is a mandatory field</remarks>
    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property
    ''' <summary>
    ''' Description
    ''' </summary>
    ''' <value>String value with 100 character</value>
    ''' <returns>String value</returns>
    ''' <remarks>This is a mandatory field</remarks>
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property
    ''' <summary>
    ''' False term to pass the Google SEO rules
    ''' </summary>
    ''' <value>String value with 255 character</value>
    ''' <returns>String value</returns>
    ''' <remarks>This is a mandatory field</remarks>
    Public Property SEO_phrase() As String
        Get
            Return _SEO_phrase
        End Get
        Set(ByVal Value As String)
            _SEO_phrase = Value
        End Set
    End Property

    ''' <summary>
    ''' Indicator that name should be included in product name
    ''' </summary>
    ''' <value>Long value.</value>
    ''' <returns>Logical integer</returns>
    ''' <remarks>This is a mandatory field</remarks>
    Public Property include_in_name() As Integer
        Get
            Return _include_in_name
        End Get
        Set(ByVal Value As Integer)
            _include_in_name = Value
        End Set
    End Property
    ''' <summary>
    ''' Indicator that name should be displayed in product picking on site
    ''' </summary>
    ''' <value>Long value.</value>
    ''' <returns>Logical integer</returns>
    ''' <remarks>This is a mandatory field</remarks>
    Public Property display_on_site() As Integer
        Get
            Return _display_on_site
        End Get
        Set(ByVal Value As Integer)
            _display_on_site = Value
        End Set
    End Property
    ''' <summary>
    ''' The dataset containing data to be audited should this form be submitted
    ''' </summary>
    ''' <value>Dataset.</value>
    ''' <returns>Dataset</returns>
    ''' <remarks></remarks>
    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal Value As DataSet)
            _audit_dataset = Value
        End Set
    End Property
    ''' <summary>
    ''' Text that will show in interface. Indicates whether this record is active. No DB column.
    ''' </summary>
    ''' <value>String value.</value>
    ''' <returns>String value (text Active or Inactive)</returns>
    ''' <remarks></remarks>
    Public Property readable_redundant_finish_type_active() As String
        Get
            Return _readable_redundant_finish_type_active
        End Get
        Set(ByVal Value As String)
            _readable_redundant_finish_type_active = Value
        End Set
    End Property
    ''' <summary>
    ''' Text that will show in interface. Indicates whether this redundant finish type should be included in name. No DB column.
    ''' </summary>
    ''' <value>String value.</value>
    ''' <returns>String value (text Show or Hide)</returns>
    ''' <remarks></remarks>
    Public Property readable_redundant_finish_type_include_in_name() As String
        Get
            Return _readable_redundant_finish_type_include_in_name
        End Get
        Set(ByVal Value As String)
            _readable_redundant_finish_type_include_in_name = Value
        End Set
    End Property
    ''' <summary>
    ''' Name of the control used to edit this record
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_redundant_finish_type_form.ascx"
        End Get
    End Property
    ''' <summary>
    ''' Title shown in the list of records
    ''' </summary>
    ''' <remarks></remarks>
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal Value As String)
            _list_title = "Redundant Finish Type"
        End Set
    End Property
    ''' <summary>
    ''' Locked at user level
    ''' </summary>
    Private _lock_timestamp As String
    ''' <summary>
    ''' Locked at user level
    ''' </summary>
    ''' <remarks></remarks>
    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal Value As String)
            _lock_timestamp = Value
        End Set
    End Property
    ''' <summary>
    ''' Locked at user level
    ''' </summary>
    Private _lock_user_id As Integer
    ''' <summary>
    ''' Locked at user level
    ''' </summary>
    ''' <remarks></remarks>
    Public Property lock_user_id() As Integer
        Get
            ' 0 means unlocked to request_edit_record_lock; any other value is the id of the admin
            ' holding the lock.
            Return _lock_user_id
        End Get
        Set(ByVal Value As Integer)
            _lock_user_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Creates an empty object
    ''' </summary>
    ''' <remarks>n/a</remarks>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Populates class variables with values from table rows of the row selected by parameter, if such a record exists
    ''' </summary>
    ''' <param name="redundant_finish_type_id">The database row id of the record that class variables need to be filled with</param>
    ''' <remarks>Also populates audit dataset</remarks>
    Public Sub New(redundant_finish_type_id As Integer, Optional audit_mode As Boolean = False)
        ' The snapshot is taken after loading, so it holds the stored values before any edits to
        ' this object. If the id matches no single row, fields keep their defaults and the
        ' snapshot records those.
        Dim dt_record As DataTable
        dt_record = databutler.get_redundant_finish_type_by_id(redundant_finish_type_id)
        populate_object(dt_record)
        If audit_mode Then
            refresh_audit_dataset()
        End If

    End Sub
    ''' <summary>
    ''' Populates audit data with current data
    ''' </summary>
    ''' <remarks>n/a</remarks>
    Public Sub refresh_audit_dataset()
        ' Each call replaces the whole DataSet, so an earlier snapshot is discarded rather than
        ' merged.
        audit_dataset = New DataSet("Redundant Finish Type")
        'datatable 
        Dim my_datatable As DataTable
        my_datatable = New DataTable("redundant_finish_types")
        'each audit table should have the same structure as the main table except for redundancy status column
        With my_datatable
            .Columns.Add("redundant_status", GetType(Integer))
            .Columns.Add("redundant_timestamp", GetType(Date))
            ' The column is created as "id" while the row below writes "ID". DataTable column
            ' lookup ignores case when the name is unambiguous, so both reach this column.
            .Columns.Add("id", GetType(Integer))
            .Columns.Add("active", GetType(Integer))
            .Columns.Add("public_item", GetType(Integer))
            .Columns.Add("live", GetType(Integer))
            .Columns.Add("name", GetType(String))
            .Columns.Add("description", GetType(String))
            .Columns.Add("SEO_phrase", GetType(String))
            .Columns.Add("include_in_name", GetType(String))
            .Columns.Add("display_on_site", GetType(String))
            .Columns.Add("lock_timestamp", GetType(Date))
            .Columns.Add("lock_user_id", GetType(Integer))
        End With
        Dim my_datarow As DataRow
        my_datarow = my_datatable.NewRow
        With my_datarow
            .Item("redundant_status") = redundant_status
            ' IsDate rejects the empty string used for "no timestamp", so an unset time goes in as
            ' DBNull instead of failing conversion to Date.
            If IsDate(redundant_timestamp) Then
                .Item("redundant_timestamp") = redundant_timestamp
            Else
                .Item("redundant_timestamp") = DBNull.Value
            End If
            .Item("ID") = ID
            .Item("active") = active
            .Item("public_item") = public_item
            .Item("live") = live
            .Item("name") = name

            .Item("description") = description
            .Item("SEO_phrase") = SEO_phrase
            .Item("include_in_name") = include_in_name

            .Item("display_on_site") = display_on_site
            If IsDate(lock_timestamp) Then
                .Item("lock_timestamp") = lock_timestamp
            Else
                .Item("lock_timestamp") = DBNull.Value
            End If
            .Item("lock_user_id") = lock_user_id
        End With
        ' The dataset always ends up with exactly one table holding exactly one row.
        my_datatable.Rows.Add(my_datarow)
        audit_dataset.Tables.Add(my_datatable)
    End Sub
    ''' <summary>
    ''' Populates class variables with data from database
    ''' </summary>
    ''' <param name="dt_single_record">Datatable containing at max one record with which class variables are to be populated with</param>
    ''' <remarks>Function does not do anything in the case of more than one record in the datatable passed in</remarks>
    Public Sub populate_object(dt_single_record As DataTable)
        ' Zero rows leave every field unchanged, just as several rows do. On a fresh object, ID
        ' staying 0 is how callers detect a missing record.
        If dt_single_record.Rows.Count = 1 Then
            Dim dr As DataRow
            dr = dt_single_record.Rows(0)
            redundant_status = dr("redundant_status")
            ' Only the two timestamps are checked for DBNull; a null in any other column fails the
            ' assignment with a cast error.
            If IsDBNull(dr("redundant_timestamp")) Then
                redundant_timestamp = String.Empty
            Else
                redundant_timestamp = dr("redundant_timestamp")
            End If
            ID = dr("ID")
            active = dr("active")
            public_item = dr("public_item")
            live = dr("live")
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
    ''' Saves record to database
    ''' </summary>
    ''' <returns>Id of the saved record</returns>
    ''' <remarks>n/a</remarks>
    Public Function Save() As Integer
        ' The returned id is not written back to ID here. Callers that need it must read the
        ' return value.
        Return databutler.save_redundant_finish_type(Me)
    End Function
    ''' <summary>
    ''' Returns non-zero if the name passed in is a duplicate
    ''' </summary>
    ''' <param name="redundant_finish_type_name">The name to be checked against the names in the database</param>
    ''' <param name="existing_id">The id of the record to be excluded if the name is not an error</param>
    ''' <returns>Zero if name is OK, n if not</returns>
    ''' <remarks></remarks>
    Public Function redundant_finish_type_name_duplicate_count(redundant_finish_type_name As String, existing_id As Integer) As Integer
        ' Reads Rows(0) without a row-count check, so the query must always return one row
        ' containing duplicate_count.
        Dim dt_duplicates As DataTable = databutler.redundant_finish_type_name_duplicate_count(redundant_finish_type_name, existing_id)
        redundant_finish_type_name_duplicate_count = dt_duplicates.Rows(0).Item("duplicate_count")
    End Function
    ''' <summary>
    ''' Returns or creates temp record that can be populated and saved by the administrator
    ''' </summary>
    ''' <param name="edit_user_id">Id of the admin user locking the record to prevent others from simultaneous edit</param>
    ''' <returns>Id of the temp record</returns>
    ''' <remarks>n/a</remarks>
    Public Function get_temp_record_id(edit_user_id As Integer) As Integer
        Dim new_id As Integer = 0

        'create a new record if none is found
        Dim dt_record As DataTable = databutler.get_expired_unused_redundant_finish_type_record()
        ' Reuses an expired, unused record when exactly one row comes back. Otherwise ID stays 0
        ' on a fresh object, which selects the create branch.
        populate_object(dt_record)
        If ID <> 0 Then
            'existing record found
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            Save()
            new_id = ID
        Else
            'create and save new record
            active = cSNC_ACTIVE_STATES.inactive
            public_item = cSNC_PUBLIC_STATES.not_public_item
            live = 0
            redundant_timestamp = ""
            redundant_status = 0
            name = ""
            description = ""
            SEO_phrase = ""
            include_in_name = 0
            display_on_site = 0
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            ' ID is still 0 in this branch, so the new id is taken from the save result rather
            ' than from ID.
            new_id = databutler.save_redundant_finish_type(Me)
        End If
        Return new_id
    End Function
    ''' <summary>
    ''' Either locks record if successful or returns details of current record lock
    ''' </summary>
    ''' <param name="edit_user_id">Id of user requesting record lock on the record</param>
    ''' <param name="target_record_id">Id of the record requested to be locked</param>
    ''' <returns>As required by edit tool. Array containing the following elements in sequence: lock obtained (1 for success, 0 for failure, 2 for success due to lock has timed out), lock timestamp, lock user id</returns>
    ''' <remarks>n/a</remarks>
    Public Function request_edit_record_lock(edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()
        ' Result array per the code: element 0 is "1" when this user now holds the lock, "2" when
        ' another user holds an unexpired lock, and "0" when no record was found. Element 1 is the
        ' timestamp and element 2 is the owner id.
        Dim lock_owner_id As Integer = 0
        Dim current_lock_timestamp As String = String.Empty
        Dim lock_result As Integer = 0
        Dim my_lock_result(2) As String

        Dim dt_record As DataTable = databutler.get_redundant_finish_type_by_id(target_record_id)
        populate_object(dt_record)

        ' On a fresh object, ID stays 0 when target_record_id matches no single row.
        If ID <> 0 Then
            'record retrieved, now check lock status
            If lock_user_id = 0 Then
                'This record is not locked, so lock it
                lock_timestamp = my_lock_timestamp
                lock_user_id = edit_user_id
                Save()
                lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                ' Taking an unlocked record reports an empty timestamp and owner 0 alongside flag
                ' 1.
                current_lock_timestamp = ""
                lock_owner_id = 0
            Else
                'This record is currently locked. If someone else got the lock, apply timeout rule
                If lock_user_id <> edit_user_id Then
                    'someone else has got a lock, now check it hasn't timed out
                    Dim lock_timeout_interval_seconds As Integer = (CInt(Web.HttpContext.Current.Application("auto_logout_interval")) * 60)
                    ' auto_logout_interval is read from application state as minutes. For example,
                    ' 20 gives 1200 seconds. The comparison is strict, so a lock exactly 1200
                    ' seconds old still holds, and one 1201 seconds old is taken over.
                    If CInt(DateDiff(DateInterval.Second, (CType(lock_timestamp, Date)), Now)) > lock_timeout_interval_seconds Then
                        'Lock has timed out. Lock object for this user and save it again.
                        lock_timestamp = my_lock_timestamp
                        lock_user_id = edit_user_id
                        Save()
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        current_lock_timestamp = ""
                        lock_owner_id = 0
                    Else
                        'lock obtained by someone else within timeout interval, we have a null record to return
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    'lock has already been obtained by the current user
                    lock_timestamp = my_lock_timestamp
                    lock_user_id = edit_user_id
                    ' Re-saving with the caller's new timestamp restarts the timeout window for
                    ' the same owner.
                    Save()
                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    current_lock_timestamp = ""
                    lock_owner_id = 0
                End If
                ' Whenever the record was already locked, these overwrite the values set in the
                ' branches above. After a takeover or refresh the result reports the caller's own
                ' new lock; with flag 2 it reports the other user's timestamp and id.
                current_lock_timestamp = Me.lock_timestamp
                lock_owner_id = Me.lock_user_id
            End If
        Else
            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            current_lock_timestamp = ""
            lock_owner_id = 0
        End If
        my_lock_result(0) = lock_result.ToString
        my_lock_result(1) = current_lock_timestamp
        my_lock_result(2) = lock_owner_id.ToString
        request_edit_record_lock = my_lock_result
    End Function
    ''' <summary>
    ''' Takes lock of any record owned by the specified user
    ''' </summary>
    ''' <param name="target_user_id">Id of the user for whom records with locks need to be updated</param>
    ''' <remarks>as per use case above</remarks>
    Public Sub unlock_all_session_records(target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        ' Releases locks held by target_user_id through databutler. When omitted,
        ' target_lock_timestamp is passed on as Nothing.
        databutler.redundant_finish_type_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub
End Class
