' Holds one fader image row in memory and moves it to and from the database through databutler,
' with a simple per-record edit lock. Loading goes through populate_object, which copies a
' single-row DataTable into the properties; the id constructor does this and, in audit mode, then
' snapshots the values with refresh_audit_dataset. Editing starts with get_temp_record_id, which
' gives the user a recycled or new placeholder row already locked to them. Later,
' request_edit_record_lock decides whether a user may take or keep the lock on an existing row.
' Save and delete pass the object or its ID straight to databutler.
Imports System.Web
Public Class your_project_fader_image

#Region "properties"

    Protected _ID As Integer
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as an integer state; get_temp_record_id sets it to cSNC_ACTIVE_STATES.inactive for
    ''' new placeholders, and the collection's list view shows only the value 1 as Active.
    ''' </summary>
    Protected _active As Integer
    Public Property active As Integer
        Get
            Return _active
        End Get
        Set(ByVal value As Integer)
            _active = value
        End Set
    End Property

    Protected _your_project_id As Integer
    Public Property your_project_id As Integer
        Get
            Return _your_project_id
        End Get
        Set(ByVal value As Integer)
            _your_project_id = value
        End Set
    End Property

    Protected _original_filename As String
    Public Property original_filename As String
        Get
            Return _original_filename
        End Get
        Set(ByVal value As String)
            _original_filename = value
        End Set
    End Property

    Protected _image_position As Integer
    Public Property image_position As Integer
        Get
            Return _image_position
        End Get
        Set(ByVal value As Integer)
            _image_position = value
        End Set
    End Property

    Protected _display_order As Integer
    Public Property display_order As Integer
        Get
            Return _display_order
        End Get
        Set(ByVal value As Integer)
            _display_order = value
        End Set
    End Property

    Protected _audit_dataset As DataSet
    Public Property audit_dataset As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(value As DataSet)
            _audit_dataset = value
        End Set
    End Property

    ''' <summary>
    ''' Not filled by anything in this class; the list grid gets its own text column of the same
    ''' name from the collection's get_all_index_items_dt.
    ''' </summary>
    Protected _readable_your_project_fader_image_active As String
    Public Property readable_your_project_fader_image_active As String
        Get
            Return _readable_your_project_fader_image_active
        End Get
        Set(value As String)
            _readable_your_project_fader_image_active = value
        End Set
    End Property

    Public ReadOnly Property edit_control As String
        Get
            Return "admin_your_project_fader_image_form.ascx"
        End Get
    End Property

    Private _list_title As String
    ''' <summary>
    ''' Any assignment stores the fixed title, so the value passed in has no effect; both
    ''' constructors set the same text directly in the field.
    ''' </summary>
    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            _list_title = "Your Project Images"
        End Set
    End Property

#End Region

#Region "EditState"

    'properties used for edit state
    Private _lock_timestamp As String
    ''' <summary>
    ''' Kept as text so an empty string can stand for no lock time; refresh_audit_dataset and
    ''' request_edit_record_lock convert it back to a date with IsDate and CDate.
    ''' </summary>
    Property lock_timestamp As String
        Get
            Return _lock_timestamp
        End Get

        Set(value As String)
            _lock_timestamp = value
        End Set
    End Property
    Private _lock_user_id As Integer
    ''' <summary>
    ''' Zero is treated as not locked by request_edit_record_lock; any other value is taken as the
    ''' user holding the edit lock.
    ''' </summary>
    Public Property lock_user_id As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal value As Integer)
            _lock_user_id = value
        End Set
    End Property

#End Region

#Region "constructors"
    Public Sub New()
        _list_title = "Your Project Images"
    End Sub

    ''' <summary>
    ''' If the lookup returns no row or more than one, populate_object ignores the table and the
    ''' properties stay at their defaults, with ID 0.
    ''' </summary>
    Public Sub New(your_project_image_id As Integer, Optional audit_mode As Boolean = False)
        _list_title = "Your Project Images"
        Dim dt_single_record As DataTable = databutler.get_your_project_fader_image_by_id(your_project_image_id)
        populate_object(dt_single_record)

        If audit_mode = True Then
            ' Runs after loading so the snapshot holds the values as read from the database.
            refresh_audit_dataset()
        End If
    End Sub

#End Region

#Region "subs"
    ''' <summary>
    ''' Replaces audit_dataset with a fresh one-table, one-row snapshot of the current property
    ''' values, using typed columns.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        '-- New audit dataset
        audit_dataset = New DataSet("your_project Image")
        Dim audit_dt As DataTable = New DataTable("your_project_images")
        'POPULATE NEW AUDIT row
        'create columns for audit datatable
        audit_dt.Columns.Add("id", GetType(Int32))
        audit_dt.Columns.Add("active", GetType(Int32))
        audit_dt.Columns.Add("your_project_id", GetType(Int32))
        audit_dt.Columns.Add("original_filename", GetType(String))
        audit_dt.Columns.Add("image_position", GetType(Int32))
        audit_dt.Columns.Add("display_order", GetType(Int32))

        audit_dt.Columns.Add("lock_timestamp", GetType(DateTime))
        audit_dt.Columns.Add("lock_user_id", GetType(Int32))

        Dim dr As DataRow

        dr = audit_dt.NewRow()
        ' The column was added as id; DataRow lookup falls back to a case-insensitive match, so
        ' this writes that column.
        dr("ID") = ID
        dr("active") = active
        dr("your_project_id") = your_project_id
        dr("original_filename") = original_filename
        dr("image_position") = image_position
        dr("display_order") = display_order

        ' An empty lock_timestamp, as populate_object sets for a null database value, fails IsDate
        ' and is stored as DBNull in the DateTime column.
        If IsDate(lock_timestamp) Then
            dr("lock_timestamp") = lock_timestamp
        Else
            dr("lock_timestamp") = DBNull.Value
        End If
        dr("lock_user_id") = lock_user_id

        audit_dt.Rows.Add(dr)
        audit_dataset.Tables.Add(audit_dt)
    End Sub

    ''' <summary>
    ''' Copies the row only when the table has exactly one; with zero or several rows nothing
    ''' changes, which is why get_temp_record_id and request_edit_record_lock test ID afterwards.
    ''' Database nulls are handled only for lock_timestamp, which becomes an empty string; the other
    ''' columns are assigned directly.
    ''' </summary>
    Public Sub populate_object(dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim dr As DataRow = dt_single_record.Rows(0)
            ID = dr("ID")
            active = dr("active")
            your_project_id = dr("your_project_id")
            original_filename = dr("original_filename")
            image_position = dr("image_position")
            display_order = dr("display_order")
            If IsDBNull(dr("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                lock_timestamp = dr("lock_timestamp")
            End If
            lock_user_id = dr("lock_user_id")

        End If
    End Sub
    Public Function Save() As Integer
        Return databutler.save_your_project_fader_image(Me)
    End Function
    Public Sub delete()
        databutler.delete_your_project_fader_image(ID)
    End Sub
    ''' <summary>
    ''' Gives the user a locked placeholder row to edit and returns its ID. An expired unused row is
    ''' reused first; if none exists, this object is reset to an inactive, empty row and saved.
    ''' Relies on ID being 0 beforehand, since a failed lookup leaves it unchanged.
    ''' </summary>
    Public Function get_temp_record_id(edit_user_id As Integer) As Integer
        Dim response As Integer = 0
        Dim temp_data_class = databutler.get_expired_unused_your_project_fader_image_record()
        populate_object(temp_data_class)

        If ID <> 0 Then
            'temp record is available for use.  Update it with temp data for this item
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            Me.Save()
            ' The reused row keeps its ID, so the return value of Save is not needed on this path.
            response = ID
        Else
            ' temp record not available for use.  Create a new record
            active = cSNC_ACTIVE_STATES.inactive
            your_project_id = 0
            original_filename = String.Empty
            display_order = 0
            image_position = 0
            ' Same 24-hour text layout as the reuse branch, so either timestamp can be read back
            ' by IsDate and CDate.
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            ' The result of this save is what the caller receives; this object's ID is not changed
            ' here.
            response = databutler.save_your_project_fader_image(Me)
        End If
        Return response
    End Function

    ''' <summary>
    ''' Decides whether edit_user_id may lock target_record_id and returns three strings: the
    ''' cREQUEST_EDIT_RECORD_LOCK_RESULT code, a lock timestamp and a lock user ID. The lock is
    ''' granted, stamped with my_lock_timestamp and saved when the row is unlocked, already held by
    ''' the same user, or held by another user for longer than auto_logout_interval. A row that
    ''' populate_object could not load returns not_found.
    ''' </summary>
    Public Function request_edit_record_lock(edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()
        Dim lock_user_id_var As Integer = 0
        Dim lock_timestamp_var As String = String.Empty
        Dim response As Integer = 0

        Dim temp_data_class = databutler.get_your_project_fader_image_by_id(target_record_id)
        populate_object(temp_data_class)

        If ID <> 0 Then
            ' An unlocked row is taken at once; the reply carries an empty timestamp and user 0.
            If Me.lock_user_id = 0 Then

                ' record exists but is not locked
                lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Save()
                response = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                lock_timestamp_var = String.Empty
                lock_user_id_var = 0
            Else

                If Me.lock_user_id <> edit_user_id Then
                    'see if lock has expired
                    Dim auto_logout_interval_in_seconds = (CInt(HttpContext.Current.Application("auto_logout_interval")) * 60)
                    ' A lock stamped 25 minutes ago is 1500 seconds old, over 1200, so the
                    ' requester takes it; one 10 minutes old gives locked. CDate needs
                    ' lock_timestamp to hold a parseable date here.
                    If CInt(DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now())) > auto_logout_interval_in_seconds Then
                        ' lock on temp record has expired, so this user gets the lock.
                        lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Save()
                        response = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        lock_timestamp_var = String.Empty
                        lock_user_id_var = 0
                    Else
                        response = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    ' record exists and is locked by the same user who is requesting it to be locked
                    lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    Save()
                    response = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    lock_timestamp_var = String.Empty
                    lock_user_id_var = 0
                End If
                ' Whichever inner branch ran, the reply reports the lock now on the object: the
                ' requester's own values after success, or the other user's timestamp and ID when
                ' the result is locked.
                lock_timestamp_var = Me.lock_timestamp
                lock_user_id_var = Me.lock_user_id
            End If
        Else
            response = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            lock_timestamp_var = String.Empty
            lock_user_id_var = 0
        End If
        Return {response.ToString, lock_timestamp_var, lock_user_id_var.ToString}
    End Function
#End Region

End Class
