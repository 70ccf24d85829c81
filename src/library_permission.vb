''' <summary>
''' One permission row linking a retailer to a collection, plus the lock fields used while the row
''' is edited.
''' </summary>
Public Class library_permission
    Protected _ID As Integer
    Protected _active As Integer
    Protected _retailer_id As Integer
    Protected _collection_id As Integer
    Protected _audit_dataset As DataSet
    Protected _collection_name As String
    Protected _readable_library_permission_active As String

    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property

    Public Property active As Integer
        Get
            Return _active
        End Get
        Set(value As Integer)
            _active = value
        End Set
    End Property

    Public Property retailer_id As Integer
        Get
            Return _retailer_id
        End Get
        Set(value As Integer)
            _retailer_id = value
        End Set
    End Property

    Public Property collection_id As Integer
        Get
            Return _collection_id
        End Get
        Set(value As Integer)
            _collection_id = value
        End Set
    End Property

    Public Property collection_name As String
        Get
            Return _collection_name
        End Get
        Set(value As String)
            _collection_name = value
        End Set
    End Property

    Public Property readable_library_permission_active As String
        Get
            Return _readable_library_permission_active
        End Get
        Set(value As String)
            _readable_library_permission_active = value
        End Set
    End Property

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
            Return "admin_library_permission_form.ascx"
        End Get
    End Property

    Private _list_title As String = "Library Permissions"
    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            _list_title = "Library permission"
        End Set
    End Property

    Private _lock_timestamp As String
    Public Property lock_timestamp As String
        Get
            Return _lock_timestamp
        End Get
        Set(value As String)
            _lock_timestamp = value
        End Set
    End Property

    Private _lock_user_id As Integer
    Public Property lock_user_id As Integer
        Get
            Return _lock_user_id
        End Get
        Set(value As Integer)
            _lock_user_id = value
        End Set
    End Property

#Region "Constructors"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Loads the row by id. If the lookup does not return exactly one row, the object keeps its
    ''' defaults and ID stays 0.
    ''' </summary>
    Public Sub New(ByVal library_permission_id As Integer, Optional audit_mode As Boolean = False)
        Dim dt_single_record As DataTable = databutler.get_library_permission_by_id(library_permission_id)
        populate_object(dt_single_record)

        ' The audit snapshot is built only on request. A plain load leaves audit_dataset as
        ' Nothing.
        If audit_mode Then
            refresh_audit_dataset()
        End If
    End Sub
#End Region

#Region "Instance Methods"
    ''' <summary>
    ''' Rebuilds the audit snapshot from the current property values, so call it again after changes
    ''' if the audit should show them.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        'library_permission-LEVEL
        Me.audit_dataset = New DataSet("Library Permission")

        Dim library_permission_dt As DataTable = New DataTable("library_permissions")
        library_permission_dt.Columns.Add("id", GetType(Integer))
        library_permission_dt.Columns.Add("active", GetType(Integer))
        library_permission_dt.Columns.Add("retailer_id", GetType(Integer))
        library_permission_dt.Columns.Add("collection_id", GetType(Integer))
        library_permission_dt.Columns.Add("lock_timestamp", GetType(DateTime))
        library_permission_dt.Columns.Add("lock_user_id", GetType(Integer))

        Dim library_permission_row As DataRow = library_permission_dt.NewRow()
        library_permission_row("ID") = Me.ID
        library_permission_row("active") = Me.active
        library_permission_row("retailer_id") = Me.retailer_id
        library_permission_row("collection_id") = Me.collection_id
        library_permission_row("lock_user_id") = Me.lock_user_id
        ' The column is typed DateTime, so an empty or unparseable lock_timestamp is stored as
        ' DBNull instead of failing the conversion.
        If IsDate(Me.lock_timestamp) Then
            library_permission_row("lock_timestamp") = Me.lock_timestamp
        Else
            library_permission_row("lock_timestamp") = DBNull.Value
        End If
        library_permission_dt.Rows.Add(library_permission_row)
        Me.audit_dataset.Tables.Add(library_permission_dt)
    End Sub

    ''' <summary>
    ''' Fills the object only when exactly one row is present. Zero or several rows leave every
    ''' property unchanged, which callers detect through ID staying 0.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim library_permission_row As DataRow = dt_single_record.Rows(0)
            Me.ID = library_permission_row("ID")
            Me.active = library_permission_row("active")
            Me.retailer_id = library_permission_row("retailer_id")
            Me.collection_id = library_permission_row("collection_id")
            ' A NULL lock time becomes an empty string, which IsDate later rejects, so it maps
            ' back to DBNull in the audit snapshot.
            If IsDBNull(library_permission_row("lock_timestamp")) Then
                Me.lock_timestamp = String.Empty
            Else
                Me.lock_timestamp = library_permission_row("lock_timestamp")
            End If
            Me.lock_user_id = library_permission_row("lock_user_id")
            If Not IsDBNull(library_permission_row("collection_name")) Then
                Me.collection_name = library_permission_row("collection_name")
            Else
                Me.collection_name = String.Empty
            End If

        End If
    End Sub

    Public Function Save() As Integer
        Return databutler.save_library_permission(Me)
    End Function

    Public Sub delete()
        databutler.delete_library_permission(Me.ID)
    End Sub

    Public Sub delete_permissions_by_collection_id(ByVal target_collection_id As Integer)
        databutler.delete_permissions_by_collection_id(target_collection_id)

    End Sub

    ''' <summary>
    ''' Returns the id of a row to edit, locked to edit_user_id. An expired, unused row is reused
    ''' when one exists. Otherwise a placeholder row is inserted.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer

        Dim return_id As Integer = 0
        Dim dt_single_record As DataTable = databutler.get_expired_unused_library_permission_record()
        populate_object(dt_single_record)
        ' ID is still nonzero here only if the expired-record lookup returned exactly one row.
        If ID <> 0 Then

            ' This fixed format is one that CDate and IsDate can parse back when the lock age is
            ' checked.
            Me.lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            Me.Save()
            return_id = Me.ID
        Else
            ' The placeholder uses active -1 with zero retailer and collection ids. The index list
            ' shows any active value other than 1 as Inactive.
            Me.active = cSNC_ACTIVE_STATES.inactive
            Me.retailer_id = 0
            Me.collection_id = 0

            Me.lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            return_id = databutler.save_library_permission(Me)
        End If
        Return return_id
    End Function

    ''' <summary>
    ''' Returns {code, lock_timestamp, lock_user_id} as strings. Code 0 means no such record, 1
    ''' means the lock was granted, and 2 means another user holds an unexpired lock.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        'Get the lock_user_id and lock_timestamp from the selected record
        'If the the selected record lock_user_id <> 0 and <> edit_user_id then the record is locked to another user.
        'If nobody has locked the record, or THIS user left and came back then Get the number of seconds difference between -
        '       now() and the lock_timestamp
        'If the difference is below the timeout limit then reject the record
        'If none of the above code fires then we know that the session user was last in and the timestamp has gone beyond the 
        '       expiration limit, or it was our session user who locked the record to begin with and we are coming right back to it

        Dim lock_user_id As Integer = 0
        Dim lock_timestamp As String = String.Empty
        Dim return_code As Integer = 0
        Dim dt_single_record As DataTable = databutler.get_library_permission_by_id(target_record_id)
        populate_object(dt_single_record)
        ' An id that matches no single row falls to the Else branch and returns code 0.
        If ID <> 0 Then
            If Me.lock_user_id = 0 Then
                'In this case nobody had a lock on the record
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Me.Save()
                return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                lock_timestamp = ""
                lock_user_id = 0
            Else
                'In this case the record was locked to someone. 
                If Me.lock_user_id <> edit_user_id Then
                    'In this case, check to see if it's beyond the time out limit
                    Dim auto_logout_seconds As Integer = CInt(System.Web.HttpContext.Current.Application("auto_logout_interval")) * 60
                    ' auto_logout_interval is read in minutes and compared in seconds. A value of
                    ' 20 gives 1200 seconds. The lock counts as expired only once its age is
                    ' strictly greater than that.
                    If CInt(DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now())) > auto_logout_seconds Then
                        'In this case the record has timedout and is now available
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Me.Save()
                        return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        lock_timestamp = ""
                        lock_user_id = 0
                    Else
                        'In this case the record is currently locked by another user
                        return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    'In this case it IS locked to the session user and we just refresh the timeout and allow them
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    Me.Save()
                    return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    lock_timestamp = ""
                    lock_user_id = 0
                End If
                ' On the locked-record path, the returned timestamp and user are the record's
                ' values after the decision. That is the caller's own lock when granted, or the
                ' other user's lock when code is 2.
                lock_timestamp = Me.lock_timestamp
                lock_user_id = Me.lock_user_id
            End If
        Else
            return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            lock_timestamp = ""
            lock_user_id = 0
        End If
        Return {return_code.ToString(), lock_timestamp, lock_user_id.ToString()}
    End Function


#End Region

End Class
