' Represents one redundant collection record, with loading, saving, name-duplicate counting and
' the same edit-lock workflow as range_unit, all backed by databutler. Loading always goes through
' populate_object, which fills the fields only when exactly one row is returned and tolerates a
' missing product_family_name column. get_temp_record_id and request_edit_record_lock both load
' into this instance and then save it, so they overwrite whatever the object held.
' refresh_audit_dataset copies the current fields into a one-row DataSet and has to follow any
' change that should appear there. unlock_all_session_records hands the release of a user's locks
' to databutler.
Imports System.Web

Public Class redundant_coll
    Protected _ID As Integer
    Protected _redundant_status As Integer
    ''' <summary>
    ''' Kept as text; an empty string stands for a null database value, and the audit snapshot turns
    ''' any unparseable value into DBNull.
    ''' </summary>
    Protected _redundant_timestamp As String
    Protected _active As Integer
    Protected _public_item As Integer
    Protected _live As Integer
    Protected _collection_name As String
    Protected _collection_full_name As String
    Protected _description As String
    Protected _image_filename As String
    Protected _display_order As Integer
    Protected _display_on_sydavia_site As Integer
    Protected _display_on_oblavik_site As Integer
    Protected _display_in_caption As Integer
    Protected _audit_dataset As DataSet
    Protected _product_family_name As String
    Protected _readable_collection_active As String
    ''' <summary>
    ''' Default heading returned by list_title.
    ''' </summary>
    Private _list_title As String = "Collection"
    ''' <summary>
    ''' Empty means no stored timestamp; request_edit_record_lock parses a non-empty one with CDate.
    ''' </summary>
    Private _lock_timestamp As String
    ''' <summary>
    ''' Zero means the record is unlocked.
    ''' </summary>
    Private _lock_user_id As Integer

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property

    Public Property redundant_status() As Integer
        Get
            Return _redundant_status
        End Get
        Set(ByVal Value As Integer)
            _redundant_status = Value
        End Set
    End Property

    Public Property redundant_timestamp() As String
        Get
            Return _redundant_timestamp
        End Get
        Set(ByVal Value As String)
            _redundant_timestamp = Value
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

    Public Property live() As Integer
        Get
            Return _live
        End Get
        Set(ByVal Value As Integer)
            _live = Value
        End Set
    End Property

    Public Property collection_name() As String
        Get
            Return _collection_name
        End Get
        Set(ByVal Value As String)
            _collection_name = Value
        End Set
    End Property

    Public Property collection_full_name() As String
        Get
            Return _collection_full_name
        End Get
        Set(ByVal Value As String)
            _collection_full_name = Value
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

    Public Property image_filename() As String
        Get
            Return _image_filename
        End Get
        Set(ByVal Value As String)
            _image_filename = Value
        End Set
    End Property

    Public Property display_order() As Integer
        Get
            Return _display_order
        End Get
        Set(ByVal Value As Integer)
            _display_order = Value
        End Set
    End Property

    Public Property display_on_sydavia_site() As Integer
        Get
            Return _display_on_sydavia_site
        End Get
        Set(ByVal Value As Integer)
            _display_on_sydavia_site = Value
        End Set
    End Property

    Public Property display_on_oblavik_site() As Integer
        Get
            Return _display_on_oblavik_site
        End Get
        Set(ByVal Value As Integer)
            _display_on_oblavik_site = Value
        End Set
    End Property

    Public Property display_in_caption() As Integer
        Get
            Return _display_in_caption
        End Get
        Set(ByVal Value As Integer)
            _display_in_caption = Value
        End Set
    End Property

    Public Property readable_collection_active() As String
        Get
            Return _readable_collection_active
        End Get
        Set(ByVal Value As String)
            _readable_collection_active = Value
        End Set
    End Property

    Public Property product_family_name As String
        Get
            Return _product_family_name
        End Get
        Set(ByVal Value As String)
            _product_family_name = Value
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

    Public ReadOnly Property edit_control As String
        Get
            ' Names the user control file used to edit this record; unlike list_title, it has no
            ' setter.
            Return "admin_collection_form.ascx"
        End Get
    End Property

    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            _list_title = "Collection"
        End Set
    End Property

    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(value As String)
            _lock_timestamp = value
        End Set
    End Property

    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(value As Integer)
            _lock_user_id = value
        End Set
    End Property

    Public Sub New()
        'empty constructor
    End Sub

    Public Sub New(ByVal coll_id As Integer, Optional audit_mode As Boolean = False)
        'single record constructor
        Dim dt_single_record As DataTable
        ' A lookup that does not yield exactly one row leaves the fields at their defaults, so ID
        ' remains 0.
        dt_single_record = databutler.get_redundant_coll_by_id(coll_id)
        populate_object(dt_single_record)
        ' Audit mode takes the snapshot of the loaded values immediately; the snapshot does not
        ' follow later property changes until refresh_audit_dataset runs again.
        If audit_mode = True Then refresh_audit_dataset()
    End Sub

    Public Sub refresh_audit_dataset()
        'this Sub REPLACES THE CONTENTS of the class audit_dataset with a new dataset derived from this class
        audit_dataset = New DataSet("redundant_Collection")
        ' Each call assigns a new DataSet, so any earlier reference to audit_dataset keeps
        ' pointing at the old snapshot.
        Dim dt_colls As New DataTable("redundant_collections")
        dt_colls.Columns.Add("id", GetType(Integer))
        dt_colls.Columns.Add("redundant_status", GetType(Integer))
        ' Both timestamp columns are DateTime while the properties are strings, which is why each
        ' one is guarded by IsDate below.
        dt_colls.Columns.Add("redundant_timestamp", GetType(DateTime))
        dt_colls.Columns.Add("active", GetType(Integer))
        dt_colls.Columns.Add("public_item", GetType(Integer))
        dt_colls.Columns.Add("live", GetType(Integer))
        dt_colls.Columns.Add("collection_name", GetType(String))
        dt_colls.Columns.Add("collection_full_name", GetType(String))
        dt_colls.Columns.Add("description", GetType(String))
        dt_colls.Columns.Add("image_filename", GetType(String))
        dt_colls.Columns.Add("display_order", GetType(Integer))
        dt_colls.Columns.Add("display_on_sydavia_site", GetType(Integer))
        dt_colls.Columns.Add("display_on_oblavik_site", GetType(Integer))
        dt_colls.Columns.Add("display_in_caption", GetType(Integer))
        dt_colls.Columns.Add("lock_timestamp", GetType(DateTime))
        dt_colls.Columns.Add("lock_user_id", GetType(Integer))
        Dim objRow As DataRow = dt_colls.NewRow()
        ' The column was created as id; DataTable's case-insensitive fallback lets ID resolve to
        ' it.
        objRow.Item("ID") = Me.ID
        objRow.Item("redundant_status") = Me.redundant_status
        ' An empty redundant_timestamp, as get_temp_record_id sets on new records, fails IsDate
        ' and is stored as DBNull.
        If IsDate(Me.redundant_timestamp) Then
            objRow.Item("redundant_timestamp") = Me.redundant_timestamp
        Else
            objRow.Item("redundant_timestamp") = DBNull.Value
        End If
        objRow.Item("active") = Me.active
        objRow.Item("public_item") = Me.public_item
        objRow.Item("live") = Me.live
        objRow.Item("collection_name") = Me.collection_name
        objRow.Item("collection_full_name") = Me.collection_full_name
        objRow.Item("description") = Me.description
        objRow.Item("image_filename") = Me.image_filename
        objRow.Item("display_order") = Me.display_order
        objRow.Item("display_on_sydavia_site") = Me.display_on_sydavia_site
        objRow.Item("display_on_oblavik_site") = Me.display_on_oblavik_site
        objRow.Item("display_in_caption") = Me.display_in_caption
        If IsDate(Me.lock_timestamp) Then
            objRow.Item("lock_timestamp") = Me.lock_timestamp
        Else
            objRow.Item("lock_timestamp") = DBNull.Value
        End If
        objRow.Item("lock_user_id") = Me.lock_user_id
        dt_colls.Rows.Add(objRow)
        'add table to dataset
        audit_dataset.Tables.Add(dt_colls)
    End Sub

    Public Sub populate_object(ByVal dt_single_record As DataTable)
        ' Zero rows or several rows leave every field as it was, which callers rely on when they
        ' test ID against 0.
        If dt_single_record.Rows.Count = 1 Then
            Dim dr As DataRow = dt_single_record.Rows(0)
            ID = dr("ID")
            redundant_status = dr("redundant_status")
            ' Only the two timestamps and product_family_name are null-checked; a DBNull in any
            ' other column read here fails the implicit conversion.
            If IsDBNull(dr("redundant_timestamp")) Then
                redundant_timestamp = String.Empty
            Else
                redundant_timestamp = dr("redundant_timestamp")
            End If
            active = dr("active")
            public_item = dr("public_item")
            live = dr("live")
            collection_name = dr("collection_name")
            collection_full_name = dr("collection_full_name")
            description = dr("description")
            image_filename = dr("image_filename")
            display_order = dr("display_order")
            display_on_sydavia_site = dr("display_on_sydavia_site")
            display_on_oblavik_site = dr("display_on_oblavik_site")
            display_in_caption = dr("display_in_caption")
            If IsDBNull(dr("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                lock_timestamp = dr("lock_timestamp")
            End If
            lock_user_id = dr("lock_user_id")
            ' Tables that lack product_family_name still load; the property then becomes an empty
            ' string, as it does for a null value.
            If dt_single_record.Columns.Contains("product_family_name") Then
                If Not IsDBNull(dr("product_family_name")) Then product_family_name = dr("product_family_name") Else product_family_name = String.Empty
            Else
                product_family_name = String.Empty
            End If
        End If
    End Sub

    Public Function Save() As Integer
        ' Returns what databutler.save_redundant_coll returns; get_temp_record_id uses that value
        ' as the new record's ID on insert.
        Save = databutler.save_redundant_coll(Me)
    End Function

    Public Function redundant_collection_name_duplicate_count(ByVal collection_name As String, ByVal existing_id As Integer) As Integer
        ' Reads duplicate_count from the first row, so the query must return at least one row with
        ' that column. The collection_name parameter shadows the property of the same name, and
        ' the object's fields are not consulted.
        Return CInt(databutler.redundant_collection_name_duplicate_count(collection_name, existing_id).Rows(0).Item("duplicate_count"))
    End Function

    Public Function get_temp_record_id(edit_user_id As Integer) As Integer
        'Finds a temporary record to be used; creates one if necesary
        'Returns the ID of the temp record
        Dim return_record_id As Integer = 0
        ' A found record is loaded into this instance, replacing its current field values.
        Dim dt_single_record As DataTable = databutler.get_expired_unused_redundant_coll_record
        populate_object(dt_single_record)
        ' The test relies on ID having been 0 before the lookup, as it is on an object built with
        ' the empty constructor.
        If Me.ID <> 0 Then
            'we have a record
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' Reusing a record claims it for the editor, stamped with the current time in
            ' yyyy-MM-dd HH:mm:ss, a form that CDate can parse back in request_edit_record_lock.
            Me.lock_user_id = edit_user_id
            Save()
            return_record_id = Me.ID
        Else
            'no record found - we create a new one
            Me.active = cSNC_ACTIVE_STATES.inactive
            ' Every field is reset, because this instance may still hold values from an earlier
            ' load; the new record starts inactive, not public and not live, with empty text and
            ' zero flags, and locked to the editor.
            Me.public_item = cSNC_PUBLIC_STATES.not_public_item
            Me.live = 0
            Me.redundant_timestamp = ""
            Me.redundant_status = 0
            Me.collection_name = ""
            Me.collection_full_name = ""
            Me.description = ""
            Me.image_filename = ""
            Me.display_order = 0
            Me.display_on_sydavia_site = 0
            Me.display_on_oblavik_site = 0
            Me.display_in_caption = 0
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            ' The new record's ID is taken from the save call's return value.
            return_record_id = databutler.save_redundant_coll(Me)
        End If
        'return the temp record to the calling object
        Return return_record_id
    End Function

    Public Function request_edit_record_lock(edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()
        'Note this code is  identical to that in other classes
        'check if request is successful: if so, lock the record and return 1 with empty locked_timestamp and  locked_user_id
        'otherwise returns 2 with record_locked_timestamp and record_locked_user_id
        '...unless no record is found in which case it returns zero with empty record_lock_timestamp and record_lock_user_id
        Dim locked_user_id As Integer = 0
        Dim locked_timestamp As String = String.Empty
        Dim lock_result As Integer = 0
        ' The target record is loaded into this instance before any decision, so even a refused
        ' request leaves the object holding that record's values.
        Dim dt_single_record As DataTable = databutler.get_redundant_coll_by_id(target_record_id)
        populate_object(dt_single_record)
        If Me.ID <> 0 Then
            'record exists
            If Me.lock_user_id = 0 Then
                'record is currently unlocked: lock ut and assign user id
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Save()
                lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                locked_timestamp = String.Empty
                locked_user_id = 0
            Else
                'record is currently locked: check if different user id
                If Me.lock_user_id <> edit_user_id Then
                    'locked by a different user: check for timeout
                    Dim auto_logout_interval As Integer = CInt(HttpContext.Current.Application("auto_logout_interval")) * 60
                    ' The application setting is read as minutes and needs a current HTTP request;
                    ' 30 becomes 1800 seconds. A lock stamped 31 minutes ago (1860 seconds) is
                    ' taken over, but one exactly 1800 seconds old is refused because the
                    ' comparison is strictly greater. An empty stored timestamp makes CDate throw.
                    If CInt(DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now)) > (auto_logout_interval) Then
                        'timeout period has  expired: we seize control of the record
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Save()
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        locked_timestamp = String.Empty
                        locked_user_id = 0
                    Else
                        'timeout period has not expired yet: do not allow take-over
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    'we already own the lock - just ensure that lock timestamp is up-to-date
                    Me.lock_timestamp = my_lock_timestamp
                    ' Renewing rewrites the timestamp with the caller's value, which restarts the
                    ' timeout window measured in the branch above.
                    Me.lock_user_id = edit_user_id
                    Save()
                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    locked_timestamp = String.Empty
                    locked_user_id = 0
                End If
                ' A result of 2 is the only case that reports the stored holder; the success
                ' branches have already replaced Me's lock fields with the caller's and leave the
                ' reply fields empty and 0.
                If lock_result = 2 Then
                    locked_timestamp = Me.lock_timestamp
                    locked_user_id = Me.lock_user_id
                End If
            End If
        Else
            'no record found: reset values
            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            locked_timestamp = String.Empty
            locked_user_id = 0
        End If
        ' The result code, timestamp and user ID are all returned as strings, so a caller must
        ' parse the first and the third.
        Return {lock_result.ToString, locked_timestamp, locked_user_id.ToString}
    End Function

    Public Sub unlock_all_session_records(target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        ' When target_lock_timestamp is omitted, Nothing is passed through to databutler
        ' unchanged.
        databutler.redundant_collection_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub

End Class
