' Maps one retailer search tracking record, holding a search_term, between databutler DataTables
' and object properties, and manages an edit lock stored on the record through lock_user_id and
' lock_timestamp. The constructor and populate_object load a record, Save writes it back, and
' refresh_audit_dataset copies it into audit_dataset. get_temp_record_id hands out a locked
' placeholder, request_edit_record_lock grants, renews or refuses the lock on an existing record,
' and unlock_all_session_records releases locks through databutler.
' track_retailer_search_collection builds lists of these objects and a labelled index table from
' multi-row results.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Xml.XPath
Imports Newtonsoft.Json

Public Class track_retailer_search
    Implements IDisposable
    Protected _ID As Integer
    Protected _active As Integer
    Protected _search_term As String
    Protected _tracked_timestamp As String
    Protected _audit_dataset As DataSet
    Protected _readable_track_retailer_search_active As String
    Private _list_title As String = "Track Retailer Search"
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
    Property search_term() As String
        Get
            Return _search_term
        End Get
        Set(ByVal value As String)
            _search_term = value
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
    Property readable_track_retailer_search_active() As String
        Get
            Return _readable_track_retailer_search_active
        End Get
        Set(ByVal value As String)
            _readable_track_retailer_search_active = value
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
            ' Whatever value is assigned, the stored title is reset to the fixed "Track Retailer
            ' Search".
            _list_title = "Track Retailer Search"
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
    ''' The parameter is passed to the lookup as the record ID. A miss leaves ID at 0 because
    ''' populate_object changes nothing unless exactly one row is returned.
    ''' </summary>
    Public Sub New(ByVal track_email_search_term As Integer, Optional ByVal audit_mode As Boolean = False)
        Dim dt_single_record As DataTable
        dt_single_record = databutler.get_track_retailer_search_by_id(track_email_search_term)
        populate_object(dt_single_record)
        If (audit_mode) Then
            refresh_audit_dataset()
        End If
    End Sub
    ''' <summary>
    ''' Builds a fresh DataSet each time, with one typed table and a single row copied from the
    ''' properties. Timestamps that fail IsDate, including empty strings, are written as DBNull so
    ''' the DateTime columns accept the row.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        audit_dataset = New DataSet("TrackRetailerSearch")
        Dim track_retailer_search As New DataTable("track_retailer_search")
        track_retailer_search.Columns.Add("id", GetType(Integer))
        track_retailer_search.Columns.Add("active", GetType(Integer))
        track_retailer_search.Columns.Add("search_term", GetType(String))
        track_retailer_search.Columns.Add("tracked_timestamp", GetType(DateTime))
        track_retailer_search.Columns.Add("lock_timestamp", GetType(DateTime))
        track_retailer_search.Columns.Add("lock_user_id", GetType(Integer))
        Dim data_row As DataRow
        data_row = track_retailer_search.NewRow()
        ' The column was added as "id"; DataRow name lookup falls back to a case-insensitive
        ' match, so "ID" reaches the same column.
        data_row("ID") = ID
        data_row("active") = active
        data_row("search_term") = search_term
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
        track_retailer_search.Rows.Add(data_row)
        audit_dataset.Tables.Add(track_retailer_search)
    End Sub
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        Dim dr As DataRow
        ' With a row count other than 1, no property is touched, so the object keeps any values it
        ' already had.
        If dt_single_record.Rows.Count = 1 Then
            dr = dt_single_record.Rows(0)
            ID = dr("ID")
            active = dr("active")
            ' search_term is copied without a null check, so a null search_term in the row raises
            ' a cast error, unlike the two timestamps.
            search_term = dr("search_term")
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
    ''' <summary>
    ''' Passes the whole object to databutler.save_track_retailer_search and returns its integer
    ''' result as is.
    ''' </summary>
    Public Function Save() As Integer
        Return (databutler.save_track_retailer_search(Me))
    End Function
    ''' <summary>
    ''' Gives edit_user_id a record to edit that is already locked to them. An expired unused record
    ''' is reused if the query returns exactly one row. Otherwise a blank inactive record with an
    ''' empty search term is created and the save call's return value is returned.
    ''' </summary>
    Public Function get_temp_record_id(edit_user_id As Integer) As Integer
        Dim return_value As Integer = 0
        Dim dt_single_record As DataTable

        dt_single_record = databutler.get_expired_unused_track_retailer_search_record
        populate_object(dt_single_record)

        ' ID is compared with 0; this check depends on the object starting out with ID 0, because
        ' a failed populate_object does not reset it.
        If ID <> Nothing Then
            lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id

            Save()
            return_value = ID
        Else
            'create new record
            active = cSNC_ACTIVE_STATES.inactive
            search_term = String.Empty
            tracked_timestamp = String.Empty

            lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            ' The ID property is still 0 on this path, so the result comes only from the save
            ' call.
            return_value = databutler.save_track_retailer_search(Me)
        End If
        Return return_value
    End Function
    ''' <summary>
    ''' Reloads the target record, then takes one of four paths: unlocked, held by another user,
    ''' held by the requester, or not found. Any grant or renewal is saved before the result array
    ''' is built.
    ''' </summary>
    Public Function request_edit_record_lock(edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()
        'returns status of lock request. possible return values are 0 = record not available, 1 = edit authorised, 2 = edit not authorised
        Dim dt_single_record As DataTable
        ' The locals hide the lock_user_id and lock_timestamp properties; the record's lock values
        ' are read and written only through Me.
        Dim lock_user_id As Integer = 0
        Dim lock_timestamp As String = String.Empty
        Dim lock_result As Integer = 0

        dt_single_record = databutler.get_track_retailer_search_by_id(target_record_id)
        populate_object(dt_single_record)

        If ID <> Nothing Then
            ' A stored lock_user_id of 0 counts as no holder.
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
                    ' The application-level auto_logout_interval is in minutes; multiplying by 60
                    ' gives seconds, so 15 becomes 900.
                    Dim auto_logout_time_in_seconds As Integer = (CInt(HttpContext.Current.Application("auto_logout_interval")) * 60)
                    ' DateDiff counts whole seconds from the stored lock time to now. With a limit
                    ' of 900, a lock stamped 901 seconds ago is taken over and one stamped 900
                    ' seconds ago is refused. The stored timestamp must parse as a date for CDate
                    ' to succeed.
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
                ' For every case where the record was already locked, these lines overwrite the
                ' blanks set above. The caller gets the record's current holder and time: itself
                ' after a takeover or renewal, or the other user after a refusal.
                lock_timestamp = Me.lock_timestamp
                lock_user_id = Me.lock_user_id
            End If
        Else
            'no record exists
            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            lock_timestamp = ""
            lock_user_id = 0
        End If

        ' Three elements, 0 to 2: the result code, the lock timestamp and the lock user ID as
        ' text.
        Dim return_array(2) As String
        return_array(0) = lock_result.ToString
        return_array(1) = lock_timestamp
        return_array(2) = lock_user_id.ToString

        request_edit_record_lock = return_array
    End Function
    ''' <summary>
    ''' Delegates to databutler with both arguments unchanged; this object's own fields are not read
    ''' or reset.
    ''' </summary>
    Public Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        databutler.track_retailer_search_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub
    ''' <summary>
    ''' This object owns no resources to release here; the method only records in disposedValue that
    ''' disposal has run.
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
    ''' Suppressing finalization is harmless because the class has no finalizer of its own.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' A typed list over CollectionBase; the indexer casts each item back to track_retailer_search.
''' </summary>
Public Class track_retailer_search_collection
    Inherits CollectionBase
    Public Sub Add(ByVal NewObj As track_retailer_search)
        List.Add(NewObj)
    End Sub
    Default Public Overloads ReadOnly Property track_retailer_search(ByVal Index As Integer) As track_retailer_search
        Get
            Return CType(List(Index), track_retailer_search)
        End Get
    End Property
    Sub New()
    End Sub
    ''' <summary>
    ''' Appends one new object per row without clearing, so repeated loads accumulate duplicates.
    ''' search_term is copied without a null check. The readable label is "Active" only for active =
    ''' 1.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        Dim dr As DataRow
        Dim new_track_retailer_search As track_retailer_search
        For Each dr In dt_all_records.Rows
            new_track_retailer_search = New track_retailer_search
            With new_track_retailer_search
                .ID = dr("ID")
                .active = dr("active")
                .search_term = dr("search_term")
                If IsDBNull(dr("tracked_timestamp")) Then
                    .tracked_timestamp = String.Empty
                Else
                    .tracked_timestamp = dr("tracked_timestamp")
                End If

                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If
                .lock_user_id = dr("lock_user_id")

                If dr("active") = 1 Then
                    .readable_track_retailer_search_active = "Active"
                Else
                    .readable_track_retailer_search_active = "Inactive"
                End If
            End With
            Add(new_track_retailer_search)
        Next
    End Sub
    ''' <summary>
    ''' Both loaders replace the empty DataTable with databutler's result and append its rows to
    ''' this collection.
    ''' </summary>
    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_track_retailer_search_collection
        populate_object(dt_all_records)
    End Sub
    Public Sub get_active_track_retailer_search_collections()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_track_retailer_search_collections
        populate_object(dt_all_records)
    End Sub
    ''' <summary>
    ''' Adds a text label column to databutler's filtered table, fills it row by row with the active
    ''' = 1 rule, and returns the table produced by class_tools.set_columns_order for the listed
    ''' column names.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        get_all_index_items_dt = databutler.get_all_index_items_track_retailer_search_collection_dt(order_string, dt_list_filters)
        get_all_index_items_dt.Columns.Add(New DataColumn("readable_track_retailer_search_active", GetType(String)))
        Dim dr As DataRow
        For Each dr In get_all_index_items_dt.Rows
            If dr("active") = 1 Then
                dr("readable_track_retailer_search_active") = "Active"
            Else
                dr("readable_track_retailer_search_active") = "Inactive"
            End If
        Next
        Dim ct As New class_tools
        Dim column_names() As String = {"ID", "readable_track_retailer_search_active", "active", "title"}
        get_all_index_items_dt = ct.set_columns_order(get_all_index_items_dt, column_names)
    End Function
End Class
