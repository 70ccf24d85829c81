Imports MySql.Data.MySqlClient
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Web

''' <summary>
''' One product family to collection link record, with an edit lock held in lock_user_id and
''' lock_timestamp and an optional audit snapshot.
''' </summary>
Public Class redundant_product_family_coll

    Protected _ID As Integer
    Protected _redundant_status As Integer
    Protected _redundant_timestamp As String
    Protected _active As Integer
    Protected _live As Integer
    Protected _product_family_id As Integer
    Protected _collection_id As Integer
    Protected _audit_dataset As DataSet

    Protected _readable_redundant_product_family_coll_active As String


    'Audit control
    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal value As DataSet)
            _audit_dataset = value
        End Set
    End Property


    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Public Property redundant_status() As Integer
        Get
            Return _redundant_status
        End Get
        Set(value As Integer)
            _redundant_status = value
        End Set
    End Property
    Public Property redundant_timestamp() As String
        Get
            Return _redundant_timestamp
        End Get
        Set(value As String)
            _redundant_timestamp = value
        End Set
    End Property
    Public Property active() As Integer
        Get
            Return _active
        End Get
        Set(value As Integer)
            _active = value
        End Set
    End Property
    Public Property live() As Integer
        Get
            Return _live
        End Get
        Set(value As Integer)
            _live = value
        End Set
    End Property
    Public Property product_family_id() As Integer
        Get
            Return _product_family_id
        End Get
        Set(value As Integer)
            _product_family_id = value
        End Set
    End Property
    Public Property collection_id() As Integer
        Get
            Return _collection_id
        End Get
        Set(value As Integer)
            _collection_id = value
        End Set
    End Property

    Public Property readable_redundant_product_family_coll_active As String
        Get
            Return _readable_redundant_product_family_coll_active
        End Get
        Set(ByVal value As String)
            _readable_redundant_product_family_coll_active = value
        End Set
    End Property

    Public ReadOnly Property edit_control As String
        Get
            Return "admin_redundant_product_family_coll_form.ascx"
        End Get
    End Property

    Private _list_title As String
    ''' <summary>
    ''' The setter ignores the value passed in, so list_title always stays "Product Family Coll".
    ''' </summary>
    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            _list_title = "Product Family Coll"
        End Set
    End Property

    'Edit lock properties
    Private _lock_timestamp As String
    Public Property lock_timestamp As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal value As String)
            _lock_timestamp = value
        End Set
    End Property

    Private _lock_user_id As Integer
    Public Property lock_user_id As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal value As Integer)
            _lock_user_id = value
        End Set
    End Property

    Public Sub New()
        _list_title = "Product Family Coll"
        'This is the class constructor
    End Sub
    ''' <summary>
    ''' If the ID matches no single row, every field keeps its default and ID stays 0.
    ''' </summary>
    Public Sub New(ByVal redundant_product_family_coll_id As Integer, Optional ByVal audit_mode As Boolean = False)
        'Override the constructor to allow for an redundant_product_family_coll to be created based on an ID
        _list_title = "Product Family Coll"
        Dim dt_single_record As DataTable = databutler.get_redundant_product_family_coll_by_id(redundant_product_family_coll_id)
        populate_object(dt_single_record)
        ' The snapshot is taken after loading so that it holds the loaded values.
        If audit_mode = True Then
            refresh_audit_dataset()
        End If
    End Sub

    Public Sub get_redundant_product_family_coll_by_collection_id(ByVal collection_id As Integer)
        Dim dt_single_record As DataTable = databutler.get_redundant_product_family_coll_by_collection_id(collection_id)
        populate_object(dt_single_record)
    End Sub

    ''' <summary>
    ''' Replaces any earlier snapshot with one table holding a single row of the current values.
    ''' </summary>
    Public Sub refresh_audit_dataset()

        audit_dataset = New DataSet("Library Permission")

        Dim dt_redundant_product_family_colls As New DataTable("redundant_product_family_colls")
        dt_redundant_product_family_colls.Columns.Add("id", GetType(Integer))
        dt_redundant_product_family_colls.Columns.Add("redundant_status", GetType(Integer))
        dt_redundant_product_family_colls.Columns.Add("redundant_timestamp", GetType(Date))
        dt_redundant_product_family_colls.Columns.Add("active", GetType(Integer))
        dt_redundant_product_family_colls.Columns.Add("live", GetType(Integer))
        dt_redundant_product_family_colls.Columns.Add("product_family_id", GetType(Integer))
        dt_redundant_product_family_colls.Columns.Add("collection_id", GetType(Integer))
        dt_redundant_product_family_colls.Columns.Add("lock_timestamp", GetType(Date))
        dt_redundant_product_family_colls.Columns.Add("lock_user_id", GetType(Integer))

        Dim dr_redundant_product_family_coll As DataRow = dt_redundant_product_family_colls.NewRow
        ' DataRow name lookup ignores case here, so "ID" reaches the "id" column.
        dr_redundant_product_family_coll("ID") = Me.ID
        dr_redundant_product_family_coll("redundant_status") = Me.redundant_status
        ' Timestamps are held as strings but the columns are Date. An empty or unparsable string
        ' is stored as DBNull instead of failing the conversion.
        If IsDate(Me.redundant_timestamp) Then
            dr_redundant_product_family_coll("redundant_timestamp") = Me.redundant_timestamp
        Else
            dr_redundant_product_family_coll("redundant_timestamp") = DBNull.Value
        End If
        dr_redundant_product_family_coll("active") = Me.active
        dr_redundant_product_family_coll("live") = Me.live
        dr_redundant_product_family_coll("product_family_id") = Me.product_family_id
        dr_redundant_product_family_coll("collection_id") = Me.collection_id
        dr_redundant_product_family_coll("lock_user_id") = Me.lock_user_id
        If IsDate(Me.lock_timestamp) Then
            dr_redundant_product_family_coll("lock_timestamp") = Me.lock_timestamp
        Else
            dr_redundant_product_family_coll("lock_timestamp") = DBNull.Value
        End If

        dt_redundant_product_family_colls.Rows.Add(dr_redundant_product_family_coll)
        audit_dataset.Tables.Add(dt_redundant_product_family_colls)

    End Sub

    ''' <summary>
    ''' Loads only when exactly one row comes back. Zero or several rows leave every current value,
    ''' including ID, unchanged.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)

        If dt_single_record.Rows.Count = 1 Then
            Dim dr_single_record As DataRow = dt_single_record.Rows(0)
            Me.ID = dr_single_record("ID")
            Me.redundant_status = dr_single_record("redundant_status")
            If IsDBNull(dr_single_record("redundant_timestamp")) Then
                Me.redundant_timestamp = String.Empty
            Else
                Me.redundant_timestamp = dr_single_record("redundant_timestamp")
            End If
            Me.active = dr_single_record("active")
            Me.live = dr_single_record("live")
            Me.product_family_id = dr_single_record("product_family_id")
            Me.collection_id = dr_single_record("collection_id")
            'Process lock requests
            If IsDBNull(dr_single_record("lock_timestamp")) Then
                Me.lock_timestamp = String.Empty
            Else
                Me.lock_timestamp = dr_single_record("lock_timestamp")
            End If

            Me.lock_user_id = dr_single_record("lock_user_id")

        End If

    End Sub

    Public Function Save() As Integer
        Dim save_result As Integer = databutler.save_redundant_product_family_coll(Me)
        Return save_result
    End Function

    Public Sub delete()
        databutler.delete_redundant_product_family_coll(Me.ID)
    End Sub

    ''' <summary>
    ''' Reuses an expired unused record when exactly one is returned; otherwise it inserts a new
    ''' one. Either way the returned ID is locked to edit_user_id.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
        Dim target_record_id As Integer = 0
        Dim dt_expired_records As DataTable = databutler.get_expired_unused_redundant_product_family_coll_record()
        populate_object(dt_expired_records)

        ' This relies on ID being 0 before the call. An object that was already loaded keeps its
        ' old ID when nothing is found.
        If Me.ID <> 0 Then
            'An expired unused record was available and has now been loaded into the class
            'Update it's lock user and lock timestamp
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            Me.Save()
            target_record_id = Me.ID
        Else
            'All records were in use or contaiin non expired data
            'So lets make a new one
            Me.active = cSNC_ACTIVE_STATES.inactive
            Me.live = 0
            Me.redundant_timestamp = ""
            Me.redundant_status = 0
            Me.product_family_id = 0
            Me.collection_id = 0

            'Process lock requests
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id

            ' The new record's ID is taken from the save result. Me.ID is not updated on this
            ' path.
            target_record_id = databutler.save_redundant_product_family_coll(Me)
        End If

        Return target_record_id
    End Function

    ''' <summary>
    ''' Call this on a fresh object. If target_record_id is not found, populate_object keeps any
    ''' earlier values, so ID is 0 only when nothing was loaded before.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()

        Dim existing_lock_user_id As Integer = 0
        Dim existing_lock_timestamp As String = String.Empty
        Dim lock_request_status As Integer = 0

        Dim dt_target_record As DataTable = databutler.get_redundant_product_family_coll_by_id(target_record_id)
        populate_object(dt_target_record)

        If Me.ID <> 0 Then
            'Found and loaded a matching record
            'check for a lock on this record
            If Me.lock_user_id = 0 Then
                'The record has no lock so add our lock and stamp and save
                'Process lock requests
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Me.Save()
                lock_request_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                existing_lock_timestamp = ""
                existing_lock_user_id = 0
            Else
                'The record already has a lock, but did we set it?
                If Me.lock_user_id <> edit_user_id Then
                    'Someone else is holding a lock on this record
                    'See if the existing lock is expired
                    Dim auto_logout_interval As Integer = CInt(HttpContext.Current.Application("auto_logout_interval")) * 60
                    ' lock_timestamp must parse as a date here. Another user's lock with an empty
                    ' timestamp would fail this conversion.
                    Dim sec_elapsed_since_lock As Integer = DateDiff(DateInterval.Second, CType(Me.lock_timestamp, Date), Now)
                    ' The comparison is strict. With a 1200 second limit, a lock 1201 seconds old
                    ' is taken over and one 1200 seconds old is not.
                    If sec_elapsed_since_lock > auto_logout_interval Then
                        'Lock is so old that it can be ignored anyway
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Me.Save()
                        lock_request_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        existing_lock_timestamp = ""
                        existing_lock_user_id = 0
                    Else
                        'record is being edited by someone else, so report back who
                        lock_request_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked

                    End If
                Else
                    'We have been locking this record prior to this request, so we're OK
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    Me.Save()
                    lock_request_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    existing_lock_timestamp = ""
                    existing_lock_user_id = 0
                End If

                ' Whichever branch ran, the record's current lock is reported. That is the
                ' caller's own lock when it was granted, and the holder's lock when status is 2.
                existing_lock_timestamp = Me.lock_timestamp
                existing_lock_user_id = Me.lock_user_id

            End If
        Else
            'We asked for a lock on a non existent record
            lock_request_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            existing_lock_timestamp = ""
            existing_lock_user_id = 0
        End If


        'Pass back a string array containing the lock request status so the client-end js
        'knows what to do and provides informative feedback to the users
        'lock_request_status = 1     This will mean the record has been locked for this user
        ' = 2                        This will mean that lock could not be granted as another user currently has it
        ' = 0                        This will mean that the record being requested could not be found on the server anymore


        Dim return_array(2) As String
        return_array(0) = lock_request_status.ToString
        return_array(1) = existing_lock_timestamp
        return_array(2) = existing_lock_user_id.ToString

        Return return_array

    End Function

End Class
