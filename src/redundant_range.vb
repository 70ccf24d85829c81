' Holds one redundant range record in memory and moves it between databutler calls and a
' single-row audit DataSet. A record is loaded by passing its id to the constructor, which fills
' the fields through populate_object and, in audit mode, snapshots them with
' refresh_audit_dataset. Edit locking lives in lock_user_id and lock_timestamp: get_temp_record_id
' reuses or creates a placeholder record locked to the editor, request_edit_record_lock grants,
' renews or refuses the lock, and each granted lock is written back through Save.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web

Public Class redundant_range
    Implements IDisposable

    ''' <summary>
    ''' Backing fields for the mapped properties; each matches a column of the same name read in
    ''' populate_object and written into the audit table.
    ''' </summary>
    Protected _ID As Integer
    Protected _redundant_status As Integer
    ''' <summary>
    ''' Timestamps are kept as strings; an empty string stands for a database null, and
    ''' refresh_audit_dataset turns any value that is not a date back into DBNull.
    ''' </summary>
    Protected _redundant_timestamp As String
    Protected _active As Integer
    Protected _public_item As Integer
    Protected _live As Integer
    Protected _range_name As String
    Protected _range_code As String
    Protected _collection_id As Integer
    Protected _range_description As String
    Protected _SEO_phrase As String
    Protected _page_title As String
    Protected _page_description As String
    Protected _bespoke_painted As Integer
    Protected _tailored_fit As Integer
    Protected _simply_sydavia As Integer
    Protected _audit_dataset As DataSet

    'extras
    Protected _collection_name As String
    ''' <summary>
    ''' Extra display field that populate_object does not fill; the collection's index listing
    ''' builds a column of the same name from active instead.
    ''' </summary>
    Protected _readable_range_active As String

    'session management
    Private _list_title As String = "Range"
    ''' <summary>
    ''' Lock state: lock_user_id 0 means nobody holds the record, and lock_timestamp is when the
    ''' holder took or renewed it, which request_edit_record_lock compares against the auto logout
    ''' interval.
    ''' </summary>
    Private _lock_timestamp As String
    Private _lock_user_id As Integer

    'mapped properties
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    Public Property redundant_status() As Integer
        Get
            Return _redundant_status
        End Get
        Set(ByVal value As Integer)
            _redundant_status = value
        End Set
    End Property
    Public Property redundant_timestamp() As String
        Get
            Return _redundant_timestamp
        End Get
        Set(ByVal value As String)
            _redundant_timestamp = value
        End Set
    End Property
    Public Property active() As Integer
        Get
            Return _active
        End Get
        Set(ByVal value As Integer)
            _active = value
        End Set
    End Property
    Public Property public_item() As Integer
        Get
            Return _public_item
        End Get
        Set(ByVal value As Integer)
            _public_item = value
        End Set
    End Property
    Public Property live() As Integer
        Get
            Return _live
        End Get
        Set(ByVal value As Integer)
            _live = value
        End Set
    End Property
    Public Property range_name() As String
        Get
            Return _range_name
        End Get
        Set(ByVal value As String)
            _range_name = value
        End Set
    End Property
    Public Property range_code() As String
        Get
            Return _range_code
        End Get
        Set(ByVal value As String)
            _range_code = value
        End Set
    End Property
    Public Property collection_id() As Integer
        Get
            Return _collection_id
        End Get
        Set(ByVal value As Integer)
            _collection_id = value
        End Set
    End Property
    Public Property range_description() As String
        Get
            Return _range_description
        End Get
        Set(ByVal value As String)
            _range_description = value
        End Set
    End Property
    Public Property SEO_phrase() As String
        Get
            Return _SEO_phrase
        End Get
        Set(ByVal value As String)
            _SEO_phrase = value
        End Set
    End Property
    Public Property page_title() As String
        Get
            Return _page_title
        End Get
        Set(ByVal value As String)
            _page_title = value
        End Set
    End Property
    Public Property page_description() As String
        Get
            Return _page_description
        End Get
        Set(ByVal value As String)
            _page_description = value
        End Set
    End Property
    Public Property bespoke_painted() As Integer
        Get
            Return _bespoke_painted
        End Get
        Set(ByVal value As Integer)
            _bespoke_painted = value
        End Set
    End Property
    Public Property tailored_fit() As Integer
        Get
            Return _tailored_fit
        End Get
        Set(ByVal value As Integer)
            _tailored_fit = value
        End Set
    End Property
    Public Property simply_sydavia() As Integer
        Get
            Return _simply_sydavia
        End Get
        Set(ByVal value As Integer)
            _simply_sydavia = value
        End Set
    End Property
    Public Property collection_name() As String
        Get
            Return _collection_name
        End Get
        Set(ByVal value As String)
            _collection_name = value
        End Set
    End Property
    Public Property readable_range_active() As String
        Get
            Return _readable_range_active
        End Get
        Set(ByVal value As String)
            _readable_range_active = value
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

    'public properties
    Public ReadOnly Property edit_control() As String
        Get
            ' Fixed ascx file name for editing this record type; it does not depend on the
            ' record's data.
            Return "admin_range_form.ascx"
        End Get
    End Property
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            _list_title = "Range"
        End Set
    End Property
    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal value As String)
            _lock_timestamp = value
        End Set
    End Property
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal value As Integer)
            _lock_user_id = value
        End Set
    End Property

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Loads the record with range_id; if the query does not return exactly one row,
    ''' populate_object leaves the fields at their defaults, so ID stays 0. audit_mode additionally
    ''' snapshots the loaded values into audit_dataset.
    ''' </summary>
    Public Sub New(ByVal range_id As Integer, Optional ByVal audit_mode As Boolean = False)
        Dim dr_range As DataTable
        dr_range = databutler.get_redundant_range_by_id(range_id)
        populate_object(dr_range)
        If audit_mode Then refresh_audit_dataset()
    End Sub
    ''' <summary>
    ''' Rebuilds audit_dataset from scratch as one table holding a single row of the object's
    ''' current property values, replacing any earlier snapshot.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        audit_dataset = New DataSet("RedundantRange")
        Dim redundant_ranges As DataTable = New DataTable("redundant_ranges")
        redundant_ranges.Columns.Add("id", GetType(Integer))
        redundant_ranges.Columns.Add("redundant_status", GetType(Integer))
        ' The timestamp columns are typed DateTime even though the properties are strings, so the
        ' string values are converted when they are assigned below.
        redundant_ranges.Columns.Add("redundant_timestamp", GetType(DateTime))
        redundant_ranges.Columns.Add("active", GetType(Integer))
        redundant_ranges.Columns.Add("public_item", GetType(Integer))
        redundant_ranges.Columns.Add("live", GetType(Integer))
        redundant_ranges.Columns.Add("range_name", GetType(String))
        redundant_ranges.Columns.Add("range_code", GetType(String))
        redundant_ranges.Columns.Add("collection_id", GetType(Integer))
        redundant_ranges.Columns.Add("range_description", GetType(String))
        redundant_ranges.Columns.Add("SEO_phrase", GetType(String))
        redundant_ranges.Columns.Add("page_title", GetType(String))
        redundant_ranges.Columns.Add("page_description", GetType(String))
        redundant_ranges.Columns.Add("bespoke_painted", GetType(Integer))
        redundant_ranges.Columns.Add("tailored_fit", GetType(Integer))
        redundant_ranges.Columns.Add("simply_sydavia", GetType(Integer))
        redundant_ranges.Columns.Add("lock_timestamp", GetType(DateTime))
        redundant_ranges.Columns.Add("lock_user_id", GetType(Integer))

        ' The row is created from the table so it carries this schema; the "ID" lookup finds the
        ' "id" column because DataTable column lookup falls back to a case-insensitive match.
        Dim myDataRow = redundant_ranges.NewRow()
        myDataRow("ID") = ID
        myDataRow("redundant_status") = redundant_status
        ' Only strings that parse as dates are stored; an empty timestamp, meaning a database
        ' null, cannot convert to DateTime and is written as DBNull instead.
        If IsDate(redundant_timestamp) Then
            myDataRow("redundant_timestamp") = redundant_timestamp
        Else
            myDataRow("redundant_timestamp") = DBNull.Value
        End If
        myDataRow("active") = active
        myDataRow("public_item") = public_item
        myDataRow("live") = live
        myDataRow("range_name") = range_name
        myDataRow("range_code") = range_code
        myDataRow("collection_id") = collection_id
        myDataRow("range_description") = range_description
        myDataRow("SEO_phrase") = SEO_phrase
        myDataRow("page_title") = page_title
        myDataRow("page_description") = page_description
        myDataRow("bespoke_painted") = bespoke_painted
        myDataRow("tailored_fit") = tailored_fit
        myDataRow("simply_sydavia") = simply_sydavia
        myDataRow("lock_user_id") = lock_user_id
        ' Same rule for the lock time: an empty lock_timestamp, meaning unlocked, becomes DBNull.
        If IsDate(lock_timestamp) Then
            myDataRow("lock_timestamp") = lock_timestamp
        Else
            myDataRow("lock_timestamp") = DBNull.Value
        End If
        redundant_ranges.Rows.Add(myDataRow)
        audit_dataset.Tables.Add(redundant_ranges)
    End Sub

    ''' <summary>
    ''' Copies the first row into the properties only when the table holds exactly one row; with
    ''' zero or several rows the object is left untouched, which callers detect by checking ID. Null
    ''' timestamps and collection_name become empty strings, and the other columns rely on implicit
    ''' conversion.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            With dt_single_record.Rows(0)

                ID = .Item("ID")
                redundant_status = .Item("redundant_status")
                If IsDBNull(.Item("redundant_timestamp")) Then
                    redundant_timestamp = String.Empty
                Else
                    redundant_timestamp = .Item("redundant_timestamp")
                End If
                active = .Item("active")
                public_item = .Item("public_item")
                live = .Item("live")
                range_name = .Item("range_name")
                range_code = .Item("range_code")
                collection_id = .Item("collection_id")
                range_description = .Item("range_description")
                SEO_phrase = .Item("SEO_phrase")
                page_title = .Item("page_title")
                page_description = .Item("page_description")
                bespoke_painted = .Item("bespoke_painted")
                tailored_fit = .Item("tailored_fit")
                simply_sydavia = .Item("simply_sydavia")
                If IsDBNull(.Item("lock_timestamp")) Then
                    lock_timestamp = String.Empty
                Else
                    lock_timestamp = .Item("lock_timestamp")
                End If
                lock_user_id = .Item("lock_user_id")
                ' collection_name must be present in the result set even though it is an extra
                ' rather than a mapped field.
                If Not IsDBNull(.Item("collection_name")) Then
                    collection_name = .Item("collection_name")
                Else
                    collection_name = String.Empty
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Hands the whole object to databutler.save_redundant_range and returns its integer result;
    ''' get_temp_record_id uses that result as the id of a newly created record.
    ''' </summary>
    Public Function Save() As Integer
        Return databutler.save_redundant_range(Me)
    End Function

    Public Sub delete()
        databutler.delete_redundant_range(Me.ID)
    End Sub

    ''' <summary>
    ''' Returns the id of a record an editor can work in before it holds real data. It first asks
    ''' for an expired, unused record; if exactly one row comes back it is relocked to edit_user_id
    ''' and resaved, otherwise a blank inactive, non-public record is built and saved to obtain a
    ''' fresh id. The branch test relies on ID still being 0 when nothing was found, so call it on a
    ''' newly constructed instance.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
        Dim temp_id As Integer = 0
        Dim dt_range As DataTable = databutler.get_expired_unused_redundant_range_record()
        Me.populate_object(dt_range)
        If Me.ID <> 0 Then		'pick up an existing temp record

            'pick up an existing temp record
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            ' Writes the refreshed lock back; the reused record keeps its existing ID, which is
            ' what gets returned.
            Me.Save()
            temp_id = Me.ID
        Else

            'no temp records available, so create a new one and save it to get the id
            Me.active = cSNC_ACTIVE_STATES.inactive
            ' Every field is reset so no value left over from the loaded state reaches the new
            ' record.
            Me.public_item = cSNC_PUBLIC_STATES.not_public_item
            Me.live = 0
            Me.redundant_timestamp = ""
            Me.redundant_status = 0
            Me.range_name = ""
            Me.range_code = ""
            Me.collection_id = 0
            Me.range_description = ""
            Me.SEO_phrase = ""
            Me.page_title = ""
            Me.page_description = ""
            Me.bespoke_painted = 0
            Me.tailored_fit = 0
            Me.simply_sydavia = 0
            ' The lock time uses the 24-hour yyyy-MM-dd HH:mm:ss format, which IsDate and the
            ' later CType to Date parse back.
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            ' Saved through the same databutler call as Save; because Me.ID is 0 in this branch,
            ' its return value is taken as the new record's id.
            temp_id = databutler.save_redundant_range(Me)
        End If
        Return temp_id
    End Function
    ''' <summary>
    ''' Tries to give edit_user_id the edit lock on target_record_id and returns three strings: the
    ''' result code, then the lock timestamp and lock user id the record holds afterwards. The lock
    ''' is granted when nobody holds it, when the requester already holds it (renewing the
    ''' timestamp), or when another user's lock is older than the auto logout interval; otherwise
    ''' the result is locked and the current holder is reported. An id that loads no single row
    ''' gives not_found with an empty timestamp and user 0.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        Dim existing_lock_user_id As Integer = 0
        Dim existing_lock_timestamp As String = String.Empty
        Dim request_lock_result As Integer = 0		'0= accident,  1=accorded,  2=denied
        ' Loading overwrites this object's fields, so from here on the instance represents the
        ' target record.
        Dim dt_user As DataTable = databutler.get_redundant_range_by_id(target_record_id)
        Me.populate_object(dt_user)

        If Me.ID <> 0 Then		'we have a record id to work with as it exists
            If Me.lock_user_id = 0 Then		'no current user editing user, so set to them
                'no current user editing it, so obtain it then
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Me.Save()
                request_lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                existing_lock_timestamp = ""
                existing_lock_user_id = 0
            Else
                ' The application-level auto_logout_interval is read in minutes and multiplied by
                ' 60. Example: an interval of 20 gives 1200 seconds; a lock taken 25 minutes ago
                ' is 1500 seconds old, 1500 > 1200, so the lock is taken over, while one taken 10
                ' minutes ago (600 seconds) stays locked. The stored lock_timestamp must parse as
                ' a Date here.
                If Me.lock_user_id <> edit_user_id Then		'edit record is locked by someone else
                    'record locked by another (non-admin) user
                    Dim auto_logout_interval_seconds As Integer = CInt(HttpContext.Current.Application("auto_logout_interval")) * 60
                    'first test and see if the interval has expired
                    If CInt(DateDiff(DateInterval.Second, CType(Me.lock_timestamp, Date), Now)) > auto_logout_interval_seconds Then
                        'the session of the original user has already expired, so grant access to the requesting user because it's not needed any more anyway
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Me.Save()
                        request_lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        existing_lock_timestamp = ""
                        existing_lock_user_id = 0
                    Else
                        ' Nothing is saved, so the other user's id and timestamp stay in the
                        ' object and are what the caller receives.
                        request_lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    ' The requester already holds the lock, so it is renewed with the new
                    ' timestamp and saved.
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    Me.Save()
                    request_lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    existing_lock_timestamp = ""
                    existing_lock_user_id = 0
                End If
            End If
            ' Whichever branch ran, the reply reports the object's lock fields after the decision:
            ' the requester and my_lock_timestamp on success, the other holder on locked. The
            ' resets inside the branches are overwritten here.
            existing_lock_timestamp = Me.lock_timestamp
            existing_lock_user_id = Me.lock_user_id
        Else
            'invalid record id, continue with zero values
            request_lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            existing_lock_timestamp = ""
            existing_lock_user_id = 0
        End If

        'finally return the values
        Return New String() {request_lock_result.ToString, existing_lock_timestamp, existing_lock_user_id.ToString}
    End Function
    ''' <summary>
    ''' Forwards both arguments to databutler.redundant_range_unlock_all_session_records; when
    ''' omitted, target_lock_timestamp is passed as Nothing.
    ''' </summary>
    Public Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        databutler.redundant_range_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Repeated calls are harmless: the flag is simply set again and no other state changes.
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
