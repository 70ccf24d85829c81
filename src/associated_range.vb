Imports System.Web

''' <summary>
''' A link between two ranges, with an active flag and an edit lock held as a user id plus a
''' timestamp.
''' </summary>
Public Class associated_range

#Region "Declarations"
    Protected _ID As Integer
    Protected _active As Integer
    Protected _range_1_id As Integer
    Protected _range_2_id As Integer
    Protected _audit_dataset As DataSet

    'EXTRACTED FIELDS FROM DB READ PERFORMED BY BASIC OBJECT CONSTRUCTOR
    Protected _range_1_name As String
    Protected _range_2_name As String
    Protected _readable_associated_range_active As String

#End Region

#Region "Constructors"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Loads the record by id. In audit_mode it also snapshots the loaded values into audit_dataset
    ''' for change detection.
    ''' </summary>
    Public Sub New(ByVal associated_range_id As Integer, Optional ByVal audit_mode As Boolean = False)

        Dim dt_associated_range As DataTable = databutler.get_associated_range_by_id(associated_range_id)
        Me.populate_object(dt_associated_range)

        If audit_mode Then
            Me.refresh_audit_dataset()
        End If
    End Sub

#End Region

#Region "Public Properties"
    Public Property ID As Integer
        Get
            Return Me._ID
        End Get
        Set(ByVal Value As Integer)
            Me._ID = Value
        End Set
    End Property

    Public Property active As Integer
        Get
            Return Me._active
        End Get
        Set(ByVal Value As Integer)
            Me._active = Value
        End Set
    End Property

    Public Property range_1_id As Integer
        Get
            Return Me._range_1_id
        End Get
        Set(ByVal Value As Integer)
            Me._range_1_id = Value
        End Set
    End Property

    Public Property range_2_id As Integer
        Get
            Return Me._range_2_id
        End Get
        Set(ByVal Value As Integer)
            Me._range_2_id = Value
        End Set
    End Property

    Public Property range_1_name As String
        Get
            Return Me._range_1_name
        End Get
        Set(ByVal Value As String)
            Me._range_1_name = Value
        End Set
    End Property

    Public Property range_2_name As String
        Get
            Return Me._range_2_name
        End Get
        Set(ByVal Value As String)
            Me._range_2_name = Value
        End Set
    End Property

    Public Property readable_associated_range_active As String
        Get
            Return Me._readable_associated_range_active
        End Get
        Set(ByVal Value As String)
            Me._readable_associated_range_active = Value
        End Set
    End Property

    Public Property audit_dataset As DataSet
        Get
            Return Me._audit_dataset
        End Get
        Set(ByVal Value As DataSet)
            Me._audit_dataset = Value
        End Set
    End Property

    ''' <summary>
    ''' Name of the user control that edits this record type.
    ''' </summary>
    Public ReadOnly Property edit_control As String
        Get
            Return "admin_associated_range_form.ascx"
        End Get
    End Property

    Private _list_title As String = "Associated range"
    Public Property list_title() As String
        Get
            Return Me._list_title
        End Get
        Set(ByVal value As String)
            Me._list_title = "Associated range"
        End Set
    End Property

    Private _lock_timestamp As String
    Public Property lock_timestamp() As String
        Get
            Return Me._lock_timestamp
        End Get
        Set(ByVal value As String)
            Me._lock_timestamp = value
        End Set
    End Property

    Private _lock_user_id As Integer
    Public Property lock_user_id() As Integer
        Get
            Return Me._lock_user_id
        End Get
        Set(ByVal value As Integer)
            Me._lock_user_id = value
        End Set
    End Property

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Replaces audit_dataset with one table holding one row of the current field values. Change
    ''' detection compares this snapshot as strings.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        'CREATE TEMP DATASET OBJECT
        Me.audit_dataset = New DataSet("AssociatedRange")
        'CREATE DATATABLE FOR THIS TABLE
        Dim dt As New DataTable("associated_ranges")

        'CREATE DATACOLUMNS FOR THIS TABLE
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("active", GetType(Integer))
        dt.Columns.Add("range_1_id", GetType(Integer))
        dt.Columns.Add("range_2_id", GetType(Integer))
        dt.Columns.Add("lock_timestamp", GetType(Date))
        dt.Columns.Add("lock_user_id", GetType(Integer))

        'AUDIT AND CHANGE DETECTION CRITERIA IS USING STRING COMPARE OF DATASET OBJECT
        'SO ANY SAVED VALUES MUST BE USE ABLE TO BE STRING COMPARED, SO EVEN THOUGH THIS IS
        'VALUE OF OBJECT HERE IN THE REFRESH IT MUST ALSO BE A STRING

        'CREATE AND BIND CURRENT ROW, THEN ADD ROW TO THE DT
        Dim dr As DataRow = dt.NewRow
        dr("ID") = Me.ID
        dr("active") = Me.active
        dr("range_1_id") = Me.range_1_id
        dr("range_2_id") = Me.range_2_id
        ' An empty or unparsable lock_timestamp becomes DBNull, because the column is typed Date.
        ' populate_object sets exactly this empty string for a null lock time.
        If IsDate(Me.lock_timestamp) Then
            dr("lock_timestamp") = Me.lock_timestamp
        Else
            dr("lock_timestamp") = DBNull.Value
        End If
        dr("lock_user_id") = Me.lock_user_id
        dt.Rows.Add(dr)

        'ADD POPULATED DATATABLE TO TABLES COLLECTION OF THE DATASET
        Me.audit_dataset.Tables.Add(dt)
    End Sub

    ''' <summary>
    ''' Copies only when the table holds exactly one row. With zero or several rows every field
    ''' keeps its previous value, so testing ID &lt;&gt; 0 works only on an object whose ID is still
    ''' 0.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim dr As DataRow = dt_single_record.Rows(0)
            Me.ID = CType(dr.Item("ID"), Integer)
            Me.active = CType(dr.Item("active"), Integer)

            Me.range_1_id = CType(dr.Item("range_1_id"), Integer)
            Me.range_2_id = CType(dr.Item("range_2_id"), Integer)
            If IsDBNull(dr.Item("lock_timestamp")) Then
                Me.lock_timestamp = String.Empty
            Else
                Me.lock_timestamp = CType(dr.Item("lock_timestamp"), String)
            End If
            Me.lock_user_id = CType(dr.Item("lock_user_id"), Integer)

            'EXTRACT EXTRA FIELDS FROM DR NOT SAVED ON DB RECORD
            If IsDBNull(dr.Item("range_1_name")) Then
                Me.range_1_name = String.Empty
            Else
                Me.range_1_name = CType(dr.Item("range_1_name"), String)
            End If
            If IsDBNull(dr.Item("range_2_name")) Then
                Me.range_2_name = String.Empty
            Else
                Me.range_2_name = CType(dr.Item("range_2_name"), String)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns whatever databutler returns. get_temp_record_id treats that value as the record id.
    ''' </summary>
    Public Function Save() As Integer
        Return databutler.save_associated_range(Me)
    End Function

    Public Sub delete()
        databutler.delete_associated_range(Me.ID)
    End Sub

    ''' <summary>
    ''' Returns the id of a placeholder record locked to edit_user_id. An expired, unused record is
    ''' reused if the database offers one; otherwise a new record is inserted.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer

        Dim current_temp_record_id As Integer = 0

        'CHECK IF THERE IS AVAILABLE TEMP RECORDS
        Dim available_temp_dt As DataTable = databutler.get_expired_unused_associated_range_record()
        Me.populate_object(available_temp_dt)
        If Me.ID <> 0 Then
            'AVAILABLE TEMP_RECORD FOUND, UPDATE LOCK STATMENT
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            Me.Save()
            current_temp_record_id = Me.ID
        Else
            ' A new placeholder gets active -1 and both range ids 0, apart from the 1 and 0 of the
            ' status options.
            Me.active = cSNC_ACTIVE_STATES.inactive
            Me.range_1_id = 0
            Me.range_2_id = 0
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            ' The id returned by the save is used, since Me.ID is still 0 on this path.
            current_temp_record_id = databutler.save_associated_range(Me)
        End If

        Return current_temp_record_id

    End Function

    ''' <summary>
    ''' Returns {result code, lock timestamp, lock user id} as strings. Code 0 means no such record,
    ''' 1 means the lock was granted to edit_user_id, and 2 means another user holds a lock that has
    ''' not timed out.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        'SET UP RESULT CODE FLAGS
        Dim result_code_user_id As Integer = 0
        Dim result_code_timestamp As String = String.Empty
        Dim result_code As Integer = 0
        'PERFORM DB INIT OF OBJECT AND DETERMINE LOCK STATUS
        Dim target_dt As DataTable = databutler.get_associated_range_by_id(target_record_id)
        Me.populate_object(target_dt)
        If Me.ID <> 0 Then
            'FOUND RECORD, CHECK LOCK CONDITION
            If Me.lock_user_id = 0 Then
                'WE ARE GOOD, NO USER LOCK USE ON THIS RECORD
                'SO REQUESTING USER GAINS LOCK
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Me.Save()
                'RETURN RESULT CODES
                result_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.success     'successfully locked for user
                result_code_timestamp = ""      'initial lock, leave lock timestamp empty
                result_code_user_id = 0         'initial lock, leave lock user_id empty
            Else
                If Me.lock_user_id <> edit_user_id Then
                    'THIS RECORD IS USER LOCKED BY ANOTHER ADMIN USER, IS THE USER HAS THE LOCK SINCE TIMEOUT HAS EXPIRED
                    'CHECK IF USER HAS HAD LOCK LONGER THAN AUTO_LOGOUT_INTERVAL, IF SO STEAL LOCK
                    Dim current_timeout_seconds As Integer = CInt(HttpContext.Current.Application.Item("auto_logout_interval")) * 60
                    ' CType to Date throws if the stored lock_timestamp does not parse as a date.
                    If CInt(DateDiff(DateInterval.Second, CType(Me.lock_timestamp, Date), Now)) > current_timeout_seconds Then
                        'PREVIOUS USER HAS TIMED OUT, STEAL LOCK
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Me.Save()
                        'RETURN RESULT CODES
                        result_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.success         'successfully locked for user
                        result_code_timestamp = "" 'initial lock, leave lock timestamp empty
                        result_code_user_id = 0       'initial lock, leave lock user_id empty
                    Else
                        'OUCH, LOCKED BY CURRENT, CURRENT IS TIMED IN AND STILL IN CONTROL
                        'e.g. ANOTHER USER LOCKED TO POSITION 1 ON THIS PAGE,
                        'RETURN RESULT CODES
                        result_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked     'locked down by timeout unexpired current user
                    End If
                Else
                    'USER ALREADY LOCKED THIS RECORD, PASS BACK RESULT ALLOW
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    Me.Save()
                    'RETURN RESULT CODES
                    result_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.success         'successfully locked for user
                    result_code_timestamp = "" 'initial lock, leave lock timestamp empty
                    result_code_user_id = 0       'initial lock, leave lock user_id empty
                End If
                'IN ALL CASES RETURN CURRENT LOCK DETAILS
                result_code_timestamp = Me.lock_timestamp
                result_code_user_id = Me.lock_user_id
            End If
        Else
            'NO RECORD AVAILABLE, BLOCK LOCK REQUEST
            result_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            result_code_timestamp = ""
            result_code_user_id = 0
        End If

        Dim ret_array() As String = New String() {result_code.ToString, result_code_timestamp, result_code_user_id.ToString}

        Return ret_array

    End Function

    ''' <summary>
    ''' Both arguments pass straight to databutler; a Nothing timestamp is forwarded as is.
    ''' </summary>
    Public Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        databutler.associated_range_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub

#End Region

End Class
