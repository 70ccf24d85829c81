' Maps one retailer view tracking record, holding retailer_id, results_position and
' referring_page, between databutler DataTables and object properties, with an edit lock stored on
' the record. A record is loaded by ID, saved through databutler, and can be copied into
' audit_dataset. Editors obtain access with get_temp_record_id for a new placeholder or
' request_edit_record_lock for an existing record. Timestamps are held as strings, and an empty
' string stands for a database null.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Xml.XPath
Imports Newtonsoft.Json

Public Class track_retailer_view
    Implements IDisposable
    Protected _ID As Integer
    Protected _active As Integer
    Protected _retailer_id As Integer
    Protected _results_position As String
    Protected _referring_page As Integer
    Protected _tracked_timestamp As String
    Protected _audit_dataset As DataSet
    Protected _readable_track_retailer_view_active As String
    Private _list_title As String = "Track Retailer View"
    Private _lock_timestamp As String
    Private _lock_user_id As Integer
    Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    Property active() As Integer
        Get
            Return _active
        End Get
        Set(ByVal value As Integer)
            _active = value
        End Set
    End Property
    Property retailer_id() As Integer
        Get
            Return _retailer_id
        End Get
        Set(ByVal value As Integer)
            _retailer_id = value
        End Set
    End Property
    Property results_position() As String
        Get
            Return _results_position
        End Get
        Set(ByVal value As String)
            _results_position = value
        End Set
    End Property
    Property referring_page() As Integer
        Get
            Return _referring_page
        End Get
        Set(ByVal value As Integer)
            _referring_page = value
        End Set
    End Property
    Property tracked_timestamp() As String
        Get
            Return _tracked_timestamp
        End Get
        Set(ByVal value As String)
            _tracked_timestamp = value
        End Set
    End Property
    Property readable_track_retailer_view_active() As String
        Get
            Return _readable_track_retailer_view_active
        End Get
        Set(ByVal value As String)
            _readable_track_retailer_view_active = value
        End Set
    End Property
    Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal value As DataSet)
            _audit_dataset = value
        End Set
    End Property
    ReadOnly Property edit_control() As String
        Get
            Return ".ascx"
        End Get
    End Property
    Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            _list_title = "Track Retailer View"
        End Set
    End Property
    Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(value As String)
            _lock_timestamp = value
        End Set
    End Property
    Property lock_user_id() As Integer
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
    ''' Loads by item_id; when the lookup does not return exactly one row, the fields keep their
    ''' defaults and ID stays 0.
    ''' </summary>
    Public Sub New(ByVal item_id As Integer, Optional ByVal audit_mode As Boolean = False)
        Dim dt_single_record As DataTable
        dt_single_record = databutler.get_track_retailer_view_by_id(item_id)
        populate_object(dt_single_record)
        If (audit_mode) Then
            refresh_audit_dataset()
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds audit_dataset as one table with one row copied from the properties. Columns are
    ''' added in lowercase and written as "ID", which works because DataRow lookup by name falls
    ''' back to case-insensitive matching. Dates that fail IsDate go in as DBNull.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        audit_dataset = New DataSet("TrackRetailerView")
        Dim track_retailer_view As New DataTable("track_retailer_view")
        track_retailer_view.Columns.Add("id", GetType(Integer))
        track_retailer_view.Columns.Add("active", GetType(Integer))
        track_retailer_view.Columns.Add("retailer_id", GetType(Integer))
        track_retailer_view.Columns.Add("results_position", GetType(String))
        track_retailer_view.Columns.Add("referring_page", GetType(Integer))
        track_retailer_view.Columns.Add("tracked_timestamp", GetType(DateTime))
        track_retailer_view.Columns.Add("lock_timestamp", GetType(DateTime))
        track_retailer_view.Columns.Add("lock_user_id", GetType(Integer))
        Dim data_row As DataRow
        data_row = track_retailer_view.NewRow()
        data_row("ID") = ID
        data_row("active") = active
        data_row("retailer_id") = retailer_id
        data_row("results_position") = results_position
        data_row("referring_page") = referring_page
        If IsDate(tracked_timestamp) Then
            data_row("tracked_timestamp") = tracked_timestamp
        Else
            data_row("tracked_timestamp") = DBNull.Value
        End If
        If IsDate(lock_timestamp) Then
            data_row("lock_timestamp") = lock_timestamp
        Else
            data_row("lock_timestamp") = DBNull.Value
        End If
        data_row("lock_user_id") = lock_user_id
        track_retailer_view.Rows.Add(data_row)
        audit_dataset.Tables.Add(track_retailer_view)
    End Sub
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        Dim dr As DataRow
        ' Copies values only when exactly one row is present. Only the two timestamps are
        ' null-checked; a null in results_position, referring_page or the other integer columns
        ' raises a cast error.
        If dt_single_record.Rows.Count = 1 Then
            dr = dt_single_record.Rows(0)
            ID = dr("ID")
            active = dr("active")
            retailer_id = dr("retailer_id")
            results_position = dr("results_position")
            referring_page = dr("referring_page")
            If IsDBNull(dr("tracked_timestamp")) Then
                tracked_timestamp = String.Empty
            Else
                tracked_timestamp = dr("tracked_timestamp")
            End If
            If IsDBNull(dr("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                lock_timestamp = dr("lock_timestamp")
            End If
            lock_user_id = dr("lock_user_id")
        End If
    End Sub
    Public Function Save() As Integer
        Return (databutler.save_track_retailer_view(Me))
    End Function
    ''' <summary>
    ''' Reuses an expired unused record locked to edit_user_id if one is returned. Otherwise it
    ''' saves a blank inactive placeholder and returns the save call's result.
    ''' </summary>
    Public Function get_temp_record_id(edit_user_id As Integer) As Integer
        Dim return_value As Integer = 0
        Dim dt_single_record As DataTable

        dt_single_record = databutler.get_expired_unused_track_retailer_view_record
        populate_object(dt_single_record)

        If ID <> Nothing Then
            lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id

            Save()
            return_value = ID
        Else
            'create new record
            active = cSNC_ACTIVE_STATES.inactive
            ' Assigning Nothing to an Integer property stores 0, so retailer_id and referring_page
            ' both start at 0.
            retailer_id = Nothing
            results_position = String.Empty
            referring_page = Nothing
            tracked_timestamp = String.Empty

            lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            return_value = databutler.save_track_retailer_view(Me)
        End If
        Return return_value
    End Function
    ''' <summary>
    ''' Reloads the record, then grants, renews or refuses the lock for edit_user_id and saves any
    ''' change. It returns the result code, a timestamp and a user ID as strings. The local lock
    ''' variables shadow the properties of the same name.
    ''' </summary>
    Public Function request_edit_record_lock(edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()
        'returns status of lock request. possible return values are 0 = record not available, 1 = edit authorised, 2 = edit not authorised
        Dim dt_single_record As DataTable
        Dim lock_user_id As Integer = 0
        Dim lock_timestamp As String = String.Empty
        Dim lock_result As Integer = 0

        dt_single_record = databutler.get_track_retailer_view_by_id(target_record_id)
        populate_object(dt_single_record)

        ' This not-found test depends on ID being 0 after a missed lookup, which holds only if the
        ' object had no ID before.
        If ID <> Nothing Then
            If Me.lock_user_id = Nothing Then
                'no user has the record locked so grant access lock to requesting user
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Save()
                lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                lock_timestamp = ""
                lock_user_id = 0
            Else
                'another user appears to have the record locked but check if they have done so within their auto logout period
                If Me.lock_user_id <> edit_user_id Then
                    Dim auto_logout_time_in_seconds As Integer = (CInt(HttpContext.Current.Application("auto_logout_interval")) * 60)
                    ' The lock is treated as expired only when the seconds since it was stamped
                    ' exceed auto_logout_interval times 60. With an interval of 10 (600 seconds),
                    ' a lock 601 seconds old is taken over and one 600 seconds old is refused. The
                    ' stored timestamp must parse with CDate.
                    If CInt(DateAndTime.DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now)) > auto_logout_time_in_seconds Then
                        'other user has exceeded lock period by AUTO_LOGOUT_INTERVAL so lock is inactive, grant lock to requesting user and inform them
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Save()
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        lock_timestamp = ""
                        lock_user_id = 0
                    Else
                        'other user has not exceeded lock period by AUTO_LOGOUT_INTERVAL, deny lock to requesting user and inform them
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    'requesting user already has the record locked, renew the lock for the requesting user
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    Save()
                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    lock_timestamp = ""
                    lock_user_id = 0
                End If
                ' When a lock was already present, the returned values become the record's current
                ' holder and time, which may be the requester after a takeover or renewal. Only an
                ' unlocked or missing record yields an empty timestamp and 0.
                lock_timestamp = Me.lock_timestamp
                lock_user_id = Me.lock_user_id
            End If
        Else
            'no record exists
            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            lock_timestamp = ""
            lock_user_id = 0
        End If

        Dim return_array(2) As String
        return_array(0) = lock_result.ToString
        return_array(1) = lock_timestamp
        return_array(2) = lock_user_id.ToString

        request_edit_record_lock = return_array
    End Function
    ''' <summary>
    ''' Hands both arguments straight to databutler; this object's own fields are left unchanged.
    ''' </summary>
    Public Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        databutler.track_retailer_view_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub
    ''' <summary>
    ''' No resources are released; the method only sets disposedValue to record that disposal has
    ''' happened.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub
    Private disposedValue As Boolean
    ''' <summary>
    ''' Calls the disposal routine with disposing True, then tells the garbage collector not to run
    ''' a finalizer for this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
