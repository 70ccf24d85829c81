' Represents one range unit record and its edit-locking workflow, loading, saving and deleting it
' through databutler. The numbered constructor and request_edit_record_lock both fetch one row and
' pass it to populate_object, which fills the fields only when exactly one row comes back.
' get_temp_record_id gives an editor a locked scratch record, reusing an expired unused one when
' databutler finds one. request_edit_record_lock grants, renews or refuses the lock held in
' lock_user_id and lock_timestamp. refresh_audit_dataset copies the current field values into a
' one-row DataSet, so it has to be called after the fields are loaded or changed.
Imports System.Web

Public Class range_unit
    Protected _ID As Integer
    Protected _active As Integer
    Protected _range_id As Integer
    Protected _name As String
    Protected _image_filename As String
    Protected _display_order As Integer
    Protected _audit_dataset As DataSet
    Protected _collection_name As String
    Protected _range_name As String
    Protected _readable_range_unit_active As String
    Private _list_title As String = "Units"
    ''' <summary>
    ''' Holds the lock time as text; an empty string stands for a null database value, and
    ''' request_edit_record_lock parses a non-empty one with CDate.
    ''' </summary>
    Private _lock_timestamp As String
    ''' <summary>
    ''' Zero means unlocked; any other value is the ID of the user holding the edit lock.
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

    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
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

    Public Property collection_name As String
        Get
            Return _collection_name
        End Get
        Set(ByVal Value As String)
            _collection_name = Value
        End Set
    End Property

    Public Property range_name As String
        Get
            Return _range_name
        End Get
        Set(ByVal Value As String)
            _range_name = Value
        End Set
    End Property

    Public Property readable_range_unit_active() As String
        Get
            Return _readable_range_unit_active
        End Get
        Set(ByVal Value As String)
            _readable_range_unit_active = Value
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
            Return "admin_range_unit_form.ascx"
        End Get
    End Property

    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            _list_title = "Units"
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

    Public Sub New(ByVal range_image_id As Integer, Optional audit_mode As Boolean = False)
        'single record constructor
        Dim dt_single_record As DataTable
        ' If the lookup does not return exactly one row, the fields keep their defaults and ID
        ' stays 0.
        dt_single_record = databutler.get_range_unit_by_id(range_image_id)
        populate_object(dt_single_record)
        ' The snapshot is taken only after population, so it reflects the values just loaded.
        If audit_mode = True Then refresh_audit_dataset()
    End Sub

    Public Sub refresh_audit_dataset()
        'this Sub REPLACES THE CONTENTS of the class audit_dataset with a new dataset derived from this class
        audit_dataset = New DataSet("Range Units")
        Dim dt_range_images As New DataTable("range_units")
        dt_range_images.Columns.Add("id", GetType(Integer))
        dt_range_images.Columns.Add("active", GetType(Integer))
        dt_range_images.Columns.Add("range_id", GetType(Integer))
        dt_range_images.Columns.Add("name", GetType(String))
        dt_range_images.Columns.Add("image_filename", GetType(String))
        dt_range_images.Columns.Add("display_order", GetType(Integer))
        ' This column is typed DateTime although the property is a string, which is why the IsDate
        ' check below chooses between a converted value and DBNull.
        dt_range_images.Columns.Add("lock_timestamp", GetType(DateTime))
        dt_range_images.Columns.Add("lock_user_id", GetType(Integer))
        Dim objRow As DataRow = dt_range_images.NewRow()
        ' Item("ID") reaches the column created as id because DataTable column lookup falls back
        ' to a case-insensitive match.
        objRow.Item("ID") = Me.ID
        objRow.Item("active") = Me.active
        objRow.Item("range_id") = Me.range_id
        objRow.Item("name") = Me.name
        objRow.Item("image_filename") = Me.image_filename
        objRow.Item("display_order") = Me.display_order
        objRow.Item("lock_user_id") = Me.lock_user_id
        ' An empty or unparseable lock_timestamp is stored as DBNull instead of failing the
        ' DateTime conversion; for example, a record loaded with a null timestamp holds an empty
        ' string here.
        If IsDate(Me.lock_timestamp) Then
            objRow.Item("lock_timestamp") = Me.lock_timestamp
        Else
            objRow.Item("lock_timestamp") = DBNull.Value
        End If
        dt_range_images.Rows.Add(objRow)
        'add table to dataset
        audit_dataset.Tables.Add(dt_range_images)
    End Sub

    Public Sub populate_object(ByVal dt_single_record As DataTable)
        ' Zero rows or several rows leave every field unchanged; callers detect a miss by testing
        ' ID against 0, which works only while ID was still 0 beforehand.
        If dt_single_record.Rows.Count = 1 Then
            Dim dr As DataRow = dt_single_record.Rows(0)
            ID = dr("ID")
            active = dr("active")
            range_id = dr("range_id")
            name = dr("name")
            image_filename = dr("image_filename")
            display_order = dr("display_order")
            ' A null lock_timestamp, collection_name or range_name becomes an empty string; a
            ' DBNull in any other column read here fails the implicit conversion.
            If IsDBNull(dr("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                lock_timestamp = dr("lock_timestamp")
            End If
            lock_user_id = dr("lock_user_id")
            If Not IsDBNull(dr("collection_name")) Then collection_name = dr("collection_name") Else collection_name = String.Empty
            If Not IsDBNull(dr("range_name")) Then range_name = dr("range_name") Else range_name = String.Empty
        End If
    End Sub

    Public Function Save() As Integer
        ' Returns whatever databutler.save_range_unit returns; get_temp_record_id treats that
        ' value as the record ID when it inserts a new record.
        Save = databutler.save_range_unit(Me)
    End Function

    Public Sub delete()
        Call databutler.delete_range_unit(Me.ID)
    End Sub

    Public Function get_temp_record_id(edit_user_id As Integer) As Integer
        'Finds a temporary record to be used; creates one if necesary
        'Returns the ID of the temp record
        Dim return_record_id As Integer = 0
        ' Any record found is loaded into this same instance, overwriting its fields.
        Dim dt_single_record As DataTable = databutler.get_expired_unused_range_unit_record
        populate_object(dt_single_record)
        If Me.ID <> 0 Then
            'we have a record
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' Stamping the lock with the current time and the editor's ID claims the reused record
            ' for this user before its ID is returned.
            Me.lock_user_id = edit_user_id
            Save()
            return_record_id = Me.ID
        Else
            'no record found - we create a new one
            Me.active = cSNC_ACTIVE_STATES.inactive
            ' A new scratch record starts inactive, with zeroed range and order fields, and locked
            ' to the editor; its ID is taken from the save call's return value.
            Me.range_id = 0
            Me.range_name = String.Empty
            Me.image_filename = 0
            Me.display_order = 0
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            return_record_id = databutler.save_range_unit(Me)
        End If
        'return the temp record to the calling object
        Return return_record_id
    End Function

    ''' <summary>
    ''' The target is loaded into this instance first, so its fields are overwritten even when the
    ''' lock is refused.
    ''' </summary>
    Public Function request_edit_record_lock(edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()
        'Note this code is  identical to that in other classes
        'check if request is successful: if so, lock the record and return 1 with empty locked_timestamp and  locked_user_id
        'otherwise returns 2 with record_locked_timestamp and record_locked_user_id
        '...unless no record is found in which case it returns zero with empty record_lock_timestamp and record_lock_user_id
        Dim locked_user_id As Integer = 0
        Dim locked_timestamp As String = String.Empty
        Dim lock_result As Integer = 0
        Dim dt_single_record As DataTable = databutler.get_range_unit_by_id(target_record_id)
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
                    ' The application setting is read as minutes, and reading it needs a current
                    ' HTTP request; 20 gives 1200 seconds. A lock stamped 21 minutes ago is 1260
                    ' seconds old and is taken over, while one exactly 1200 seconds old is still
                    ' refused because the test is strictly greater. An empty stored timestamp
                    ' makes CDate throw.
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
                    Me.lock_user_id = edit_user_id
                    Save()
                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    locked_timestamp = String.Empty
                    locked_user_id = 0
                End If
                ' Only a result of 2 copies the stored lock values into the reply; in the success
                ' branches Me already holds the caller's values, so the reply keeps an empty
                ' timestamp and 0.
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
        ' The integer result is returned as text, so callers compare against its string form.
        Return {lock_result.ToString, locked_timestamp, locked_user_id.ToString}
    End Function
End Class
