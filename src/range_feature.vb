''' <summary>
''' Represents one record linking a range to a feature, carrying display names for its collection,
''' range and feature. It loads, saves, deletes and locks that record through databutler. The id
''' constructor fetches one row and populate_object copies it in; audit mode then snapshots the
''' stored ids and lock fields with refresh_audit_dataset. get_temp_record_id hands the caller
''' either a reclaimed expired record or a newly saved inactive one, and request_edit_record_lock
''' grants, refreshes or refuses the edit lock based on the owner and on lock age against the auto
''' logout interval. Every lock change is written by Save, which passes the whole object to
''' databutler.
''' </summary>
Public Class range_feature

    Protected _ID As Integer
    Protected _active As Integer
    Protected _range_id As Integer
    Protected _feature_id As Integer
    ''' <summary>
    ''' Set only by refresh_audit_dataset; Nothing until then.
    ''' </summary>
    Protected _audit_dataset As DataSet
    Protected _collection_name As String
    Protected _range_name As String
    ''' <summary>
    ''' feature_name and feature_description are display values from the query and are not written
    ''' into the audit table.
    ''' </summary>
    Protected _feature_name As String
    Protected _feature_description As String
    Protected _readable_range_feature_active As String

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
    Public Property range_id() As Integer
        Get
            Return _range_id
        End Get
        Set(ByVal Value As Integer)
            _range_id = Value
        End Set
    End Property
    Public Property feature_id() As Integer
        Get
            Return _feature_id
        End Get
        Set(ByVal Value As Integer)
            _feature_id = Value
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
    Public Property range_name() As String
        Get
            Return _range_name
        End Get
        Set(ByVal Value As String)
            _range_name = Value
        End Set
    End Property
    Public Property feature_name() As String
        Get
            Return _feature_name
        End Get
        Set(ByVal Value As String)
            _feature_name = Value
        End Set
    End Property
    Public Property feature_description() As String
        Get
            Return _feature_description
        End Get
        Set(ByVal Value As String)
            _feature_description = Value
        End Set
    End Property
    Public Property readable_range_feature_active() As String
        Get
            Return _readable_range_feature_active
        End Get
        Set(ByVal Value As String)
            _readable_range_feature_active = Value
        End Set
    End Property
    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal value As DataSet)
            _audit_dataset = value
        End Set
    End Property
    ''' <summary>
    ''' Fixed name of the admin form control that edits this type.
    ''' </summary>
    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_range_feature_form.ascx"
        End Get
    End Property

    Private _list_title As String = "Features"
    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            _list_title = "Range feature"
        End Set
    End Property

#Region "Locking support"
    ''' <summary>
    ''' Text lock time: the database value, an empty string for null, or a yyyy-MM-dd HH:mm:ss stamp
    ''' written by the lock methods.
    ''' </summary>
    Private _lock_timestamp As String
    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal Value As String)
            _lock_timestamp = Value
        End Set
    End Property
    ''' <summary>
    ''' 0 means unlocked; any other value is treated as the user holding the edit lock.
    ''' </summary>
    Private _lock_user_id As Integer
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal Value As Integer)
            _lock_user_id = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Leaves ID at 0, which the temp-record and lock methods need so that a missing row can be
    ''' detected.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Fetches the record by id; without exactly one matching row ID stays 0. The audit snapshot,
    ''' when requested, is built from the values just loaded.
    ''' </summary>
    Sub New(ByVal range_feature_id As Integer, Optional ByVal audit_mode As Boolean = False)
        Dim dt_single_record As DataTable = databutler.get_range_feature_by_id(range_feature_id)
        populate_object(dt_single_record)
        If audit_mode Then refresh_audit_dataset()
    End Sub

    ''' <summary>
    ''' Discards any previous audit_dataset and builds a one-row table of the ids, active flag and
    ''' lock fields.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        audit_dataset = New DataSet("Range Feature")
        Dim dt_audit As DataTable = New DataTable("range_features")
        dt_audit.Columns.Add("id", GetType(Integer))
        dt_audit.Columns.Add("active", GetType(Integer))
        dt_audit.Columns.Add("range_id", GetType(Integer))
        dt_audit.Columns.Add("feature_id", GetType(Integer))
        dt_audit.Columns.Add("lock_timestamp", GetType(DateTime))
        dt_audit.Columns.Add("lock_user_id", GetType(Integer))
        Dim dr_audit As DataRow = dt_audit.NewRow()
        ' Matches the "id" column added above, because a single-match column name lookup ignores
        ' case.
        dr_audit.Item("ID") = ID
        dr_audit.Item("active") = active
        dr_audit.Item("range_id") = range_id
        dr_audit.Item("feature_id") = feature_id
        dr_audit.Item("lock_user_id") = lock_user_id
        ' A timestamp that IsDate rejects, including a missing one, goes in as DBNull, since the
        ' column is typed DateTime.
        If IsDate(lock_timestamp) Then dr_audit.Item("lock_timestamp") = lock_timestamp Else dr_audit.Item("lock_timestamp") = DBNull.Value
        dt_audit.Rows.Add(dr_audit)
        audit_dataset.Tables.Add(dt_audit)
    End Sub

    ''' <summary>
    ''' Only a single-row table is copied in; for zero or several rows every property keeps its
    ''' previous value.
    ''' </summary>
    Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then 'the query returned a single row
            Dim dr_single_record As DataRow = dt_single_record.Rows(0)
            ID = CType(dr_single_record.Item("ID"), Integer)
            active = CType(dr_single_record.Item("active"), Integer)
            range_id = CType(dr_single_record.Item("range_id"), Integer)
            feature_id = CType(dr_single_record.Item("feature_id"), Integer)
            If IsDBNull(dr_single_record.Item("lock_timestamp")) Then lock_timestamp = String.Empty Else lock_timestamp = CType(dr_single_record.Item("lock_timestamp"), String)
            ' No null check here, so lock_user_id must be numeric in the result, while the four
            ' name columns around it fall back to empty strings.
            lock_user_id = CType(dr_single_record.Item("lock_user_id"), Integer)
            If Not IsDBNull(dr_single_record.Item("collection_name")) Then collection_name = CType(dr_single_record.Item("collection_name"), String) Else collection_name = String.Empty
            If Not IsDBNull(dr_single_record.Item("range_name")) Then range_name = CType(dr_single_record.Item("range_name"), String) Else range_name = String.Empty
            If Not IsDBNull(dr_single_record.Item("feature_name")) Then feature_name = CType(dr_single_record.Item("feature_name"), String) Else feature_name = String.Empty
            If Not IsDBNull(dr_single_record.Item("feature_description")) Then feature_description = CType(dr_single_record.Item("feature_description"), String) Else feature_description = String.Empty
        Else
            'no data for you

        End If
    End Sub

    ''' <summary>
    ''' Returns databutler's integer result for saving the whole object; the lock methods use this
    ''' to persist changes.
    ''' </summary>
    Public Function Save() As Integer
        Save = databutler.save_range_feature(Me)
    End Function

    ''' <summary>
    ''' Removes the stored record with the current ID; the in-memory values remain.
    ''' </summary>
    Public Sub delete()
        databutler.delete_range_feature(ID)
    End Sub

    ''' <summary>
    ''' Gives the caller a record id to edit. On an object already holding a non-zero ID a miss
    ''' would go unnoticed, so call it on a fresh instance.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
        get_temp_record_id = 0
        Dim dt_temp_record As DataTable = databutler.get_expired_unused_range_feature_record()
        populate_object(dt_temp_record)
        If Not ID = 0 Then
            'expired unused record found; take it
            lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            Save()
            get_temp_record_id = ID
        Else
            'No expired records available for padding; create a new one
            active = cSNC_ACTIVE_STATES.inactive
            ' A new placeholder is saved inactive, with no range and no feature.
            range_id = 0
            feature_id = 0
            lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            ' The id comes from the save's return value; ID on this object is left as 0.
            get_temp_record_id = databutler.save_range_feature(Me)
        End If
    End Function

    ''' <summary>
    ''' Worked example: auto_logout_interval 15 gives a limit of 900 seconds. Another user's lock
    ''' stamped 16 minutes ago (960 seconds) is taken over, while one stamped 900 seconds ago is
    ''' refused, because the comparison is strictly greater.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        '   returns a 3-cell array: 
        '   cell 0: return code: 
        '           0: target record not found
        '           1: target record lock obtained, against record target_record_id
        '               locked against record edit_user_id and my_lock_timestame
        '           2: target record lock denied because lock already held by 
        '               someone else
        '   cells 1 and 2 are not defined if the return code is 0, and (denial) 
        '       identify the locking user and time if the return code is 2

        Dim lock_user_user_id As Integer = 0              '  return the user_id of the lock owner
        Dim lock_user_timestamp As String = String.Empty             '  return the timestamp of the lock owning record
        Dim request_lock_return_code As Integer = 0

        Dim dt_temp_record As DataTable = databutler.get_range_feature_by_id(target_record_id)
        ' Overwrites this object's properties with the target record, so ID must start at 0 for a
        ' missing record to be seen.
        populate_object(dt_temp_record)

        If Not ID = 0 Then        '  record ID = 0 in the data object means target record not found
            ' Nobody holds the lock, so the caller gets it and it is saved.
            If lock_user_id = 0 Then
                '   case 1: record editing was locked by nobody; lock it for edit_user_id
                lock_timestamp = my_lock_timestamp
                lock_user_id = edit_user_id
                Save()                     '  write the lock out to the database
                request_lock_return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.success       '   "success: lock obtained"
                lock_user_timestamp = ""
                lock_user_user_id = 0
            Else
                If Not lock_user_id = edit_user_id Then
                    '   case 2:  record editing was locked by someone else. See how long ago.
                    Dim auto_logout_interval As Integer = CType(System.Web.HttpContext.Current.Application("auto_logout_interval"), Integer) * 60
                    ' Age of the current lock in seconds; lock_timestamp must convert to a Date,
                    ' and the Application value in minutes was scaled to seconds above.
                    Dim timestamp_difference As Integer = DateDiff(DateInterval.Second, CType(lock_timestamp, Date), Now())
                    If timestamp_difference > auto_logout_interval Then
                        lock_timestamp = my_lock_timestamp
                        lock_user_id = edit_user_id
                        Save()
                        request_lock_return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.success       '  lock obtained on the stale lock
                        lock_user_timestamp = ""
                        lock_user_user_id = 0
                    Else
                        ' No save on refusal, so the stored owner and stamp are kept.
                        request_lock_return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked       ' lock attempt failed
                    End If
                Else
                    '   case 3: record editing was locked by edit_user_id. refresh the lock timestamp
                    lock_timestamp = my_lock_timestamp
                    lock_user_id = edit_user_id
                    Save()
                    request_lock_return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.success       '  lock obtained on refresh
                    lock_user_timestamp = ""
                    lock_user_user_id = 0
                End If
                ' Reached after takeover, refresh or refusal, so the returned cells show the lock
                ' as it now stands: the holder if refused, the caller if granted. The unlocked
                ' branch skips this and returns an empty string and 0.
                lock_user_timestamp = lock_timestamp
                lock_user_user_id = lock_user_id
            End If
        Else
            '   case 4: target record not found
            request_lock_return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            lock_user_timestamp = ""
            lock_user_user_id = 0
        End If

        ' All three cells are strings; the numeric code and user id need converting back by the
        ' caller.
        Return {request_lock_return_code.ToString, lock_user_timestamp, lock_user_user_id.ToString}
    End Function

End Class
