''' <summary>
''' Represents one carousel image record for a page and moves it to and from storage through
''' databutler. A record is loaded by id into the fields through populate_object, and audit mode
''' then copies those fields into a one-row audit_dataset snapshot. Editing relies on two shared
''' fields, lock_timestamp and lock_user_id: get_temp_record_id reuses or creates a locked
''' placeholder record, and request_edit_record_lock grants or refuses an edit lock. Both methods
''' load the record themselves and then Save, so they change the current instance's fields as well
''' as the stored row.
''' </summary>
Public Class carousel_image

    Protected _ID As Integer
    Protected _active As Integer
    Protected _page_id As Integer
    Protected _image_filename As String
    Protected _caption As String
    Protected _link As String
    Protected _image_position As Integer
    Protected _display_order As Integer
    Protected _audit_dataset As DataSet
    Protected _readable_carousel_image_active As String
    ''' <summary>
    ''' Fixed heading used when these records are listed.
    ''' </summary>
    Private _list_title As String = "Home page Images"

    ''' <summary>
    ''' The lock time is kept as text; an empty string stands for no lock time, and when set, the
    ''' lock code parses it with IsDate or CDate.
    ''' </summary>
    Private _lock_timestamp As String
    Private _lock_user_id As Integer
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property

    Public Property page_id As Integer
        Get
            Return _page_id
        End Get
        Set(value As Integer)
            _page_id = value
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
    Public Property image_filename As String
        Get
            Return _image_filename
        End Get
        Set(value As String)
            _image_filename = value
        End Set
    End Property
    Public Property caption As String
        Get
            Return _caption
        End Get
        Set(value As String)
            _caption = value
        End Set
    End Property
    Public Property link As String
        Get
            Return _link
        End Get
        Set(value As String)
            _link = value
        End Set
    End Property
    Public Property image_position As Integer
        Get
            Return _image_position
        End Get
        Set(value As Integer)
            _image_position = value
        End Set
    End Property
    Public Property display_order As Integer
        Get
            Return _display_order
        End Get
        Set(value As Integer)
            _display_order = value
        End Set
    End Property
    Public Property readable_carousel_image_active As String
        Get
            Return _readable_carousel_image_active
        End Get
        Set(value As String)
            _readable_carousel_image_active = value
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
            Return ""
        End Get
    End Property
    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            _list_title = "Home page Images"
        End Set
    End Property
    Public Property lock_timestamp As String
        Get
            Return _lock_timestamp
        End Get
        Set(value As String)
            _lock_timestamp = value
        End Set
    End Property
    Public Property lock_user_id As Integer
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
    ''' Loads the record for carousel_image_id; if it is not found, ID stays 0.
    ''' </summary>
    Public Sub New(ByVal carousel_image_id As Integer, Optional ByVal audit_mode As Boolean = False)
        Dim dt As DataTable
        dt = databutler.get_carousel_image_by_id(carousel_image_id)
        Me.populate_object(dt)
        ' The snapshot is taken only after populate_object, so it reflects the stored values.
        If audit_mode = True Then
            Me.refresh_audit_dataset()
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds audit_dataset from the current field values, replacing any earlier snapshot, and is
    ''' suitable to pass to the audit constructor as the before or after data.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        Me.audit_dataset = New DataSet("Range Image")
        Dim dt_range_images As New DataTable("range_images")
        dt_range_images.Columns.Add("id", GetType(Integer))
        dt_range_images.Columns.Add("active", GetType(Integer))
        dt_range_images.Columns.Add("page_id", GetType(Integer))
        dt_range_images.Columns.Add("image_filename", GetType(String))
        dt_range_images.Columns.Add("caption", GetType(String))
        dt_range_images.Columns.Add("link", GetType(String))
        dt_range_images.Columns.Add("image_position", GetType(Integer))
        dt_range_images.Columns.Add("display_order", GetType(Integer))
        ' Typed as DateTime, so it cannot take the empty string that stands for no lock.
        dt_range_images.Columns.Add("lock_timestamp", GetType(DateTime))
        dt_range_images.Columns.Add("lock_user_id", GetType(Integer))
        Dim dr_range_image As DataRow
        dr_range_image = dt_range_images.NewRow
        ' Column names are looked up without regard to case when there is no exact match, so ID
        ' fills the id column.
        dr_range_image("ID") = Me.ID
        dr_range_image("active") = Me.active
        dr_range_image("page_id") = Me.page_id
        dr_range_image("image_filename") = Me.image_filename
        dr_range_image("caption") = Me.caption
        dr_range_image("link") = Me.link
        dr_range_image("image_position") = Me.image_position
        dr_range_image("display_order") = Me.display_order
        dr_range_image("lock_user_id") = Me.lock_user_id
        ' Only text that parses as a date is stored; an empty or invalid lock time becomes DBNull
        ' instead of failing the conversion.
        If IsDate(Me.lock_timestamp) Then
            dr_range_image("lock_timestamp") = Me.lock_timestamp
        Else
            dr_range_image("lock_timestamp") = DBNull.Value
        End If
        dt_range_images.Rows.Add(dr_range_image)
        Me.audit_dataset.Tables.Add(dt_range_images)
    End Sub
    ''' <summary>
    ''' Acts only when exactly one row is present; otherwise the fields keep their current values,
    ''' which the callers read as not found while ID is still 0.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim row As DataRow = dt_single_record.Rows(0)
            Me.ID = row("ID")
            Me.active = row("active")
            Me.page_id = row("page_id")
            Me.image_filename = row("image_filename")
            Me.caption = row("caption")
            Me.link = row("link")
            Me.image_position = row("image_position")
            Me.display_order = row("display_order")
            ' A null lock time becomes an empty string; the other columns are copied directly and
            ' must not be null.
            If IsDBNull(row("lock_timestamp")) Then
                Me.lock_timestamp = String.Empty
            Else
                Me.lock_timestamp = row("lock_timestamp")
            End If
            ' A lock_user_id of 0 means the record is not locked, which request_edit_record_lock
            ' depends on.
            Me.lock_user_id = row("lock_user_id")
        End If
    End Sub
    Public Function Save() As Integer
        Save = databutler.save_carousel_image(Me)
    End Function
    Public Sub delete()
        databutler.delete_carousel_image(Me.ID)
    End Sub
    ''' <summary>
    ''' Returns the id of a placeholder record that is already locked for edit_user_id, so an item
    ''' can be edited before it is first saved.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
        Dim temp_id As Integer = 0
        'assign a new ID to a temp record.
        Dim dt As DataTable
        ' When no expired placeholder exists, populate_object changes nothing and ID stays 0 on a
        ' fresh instance, which picks the create branch below.
        dt = databutler.get_expired_unused_carousel_image_record()
        Me.populate_object(dt)
        If Me.ID <> 0 Then
            'there is an existing Expired but unused record, so use it.
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' Relocking with the current time and user takes over the placeholder, so no one else
            ' can pick it up.
            Me.lock_user_id = edit_user_id
            Me.Save()
            temp_id = Me.ID
        Else
            'there are no existing expired but unused records.  
            'create a new blank record for use.
            Me.active = cSNC_ACTIVE_STATES.inactive 'this should prevent any instance of this record from appearing in any User-facing output.
            Me.image_filename = 0
            Me.caption = String.Empty
            Me.link = String.Empty
            Me.image_position = 0
            Me.display_order = 0
            ' The 24-hour year-month-day format is text that IsDate and CDate can read back in the
            ' lock checks.
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            ' The integer returned by the save is taken as the new record's id.
            temp_id = databutler.save_carousel_image(Me)
        End If
        Return temp_id
    End Function
    ''' <summary>
    ''' Returns three strings: the result code, then the lock time and the user id of the current
    ''' lock holder.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        Dim other_lock_user_id As Integer = 0 'a non-value to be returned.
        Dim other_lock_timestamp As String = String.Empty 'a non-value to be returned.
        ' Starts at 0 and is set in every branch below to one of the result values.
        Dim return_lock_status As Integer = 0

        Dim dt As DataTable
        dt = databutler.get_carousel_image_by_id(target_record_id)
        Me.populate_object(dt)
        ' A missing record leaves ID at 0, which leads to the not-found result.
        If Me.ID <> 0 Then
            'this record exists.
            If Me.lock_user_id = 0 Then
                'the record is not locked so set the lock and return null values.
                Me.lock_timestamp = my_lock_timestamp
                ' An unlocked record is claimed at once with the caller's time, then saved.
                Me.lock_user_id = edit_user_id
                Me.Save()
                return_lock_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                other_lock_timestamp = String.Empty
                other_lock_user_id = 0
            Else
                'this record is locked.
                If Me.lock_user_id <> edit_user_id Then
                    'if the lock is held by another user...
                    'check the status of that other user's session and see if it is still active.
                    Dim auto_logout_interval_in_seconds As Integer = CInt(Web.HttpContext.Current.Application("auto_logout_interval")) * 60
                    ' The auto_logout_interval application value is taken as minutes and converted
                    ' to seconds. Example: 20 minutes gives 1200 seconds, so a lock set 25 minutes
                    ' ago (1500 seconds) is taken over, while one set exactly 1200 seconds ago
                    ' still refuses. This needs a live web request, since HttpContext.Current must
                    ' exist.
                    If CInt(DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now)) > auto_logout_interval_in_seconds Then
                        'if the other user's session was completed (and locked) more than auto_logout_interval_in_seconds...  
                        'set the lock to this user and return a positive response.
                        Me.lock_timestamp = my_lock_timestamp
                        ' The expired lock of the other user is replaced by the caller's lock.
                        Me.lock_user_id = edit_user_id
                        Me.Save()
                        return_lock_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        other_lock_timestamp = String.Empty
                        other_lock_user_id = 0
                    Else
                        'the other user has an active lock on this record, 
                        'so return the negative response and return the other user's details.
                        return_lock_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    'the lock is held by this user, 
                    'set the lock and return a positive response and make null return values for the other user's details.
                    Me.lock_timestamp = my_lock_timestamp
                    ' The caller already holds the lock, so it is renewed with the new time.
                    Me.lock_user_id = edit_user_id
                    Me.Save()
                    return_lock_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    other_lock_timestamp = String.Empty
                    other_lock_user_id = 0
                End If
                ' After any of the branches above for a locked record, the returned details are
                ' the lock fields as they stand now: the caller's own after taking the lock, or
                ' the other holder's when refused.
                other_lock_timestamp = Me.lock_timestamp
                other_lock_user_id = Me.lock_user_id
            End If
        Else
            'this record does not exist, so just return no values.
            return_lock_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            ' Nothing was found, so no lock holder can be reported.
            other_lock_timestamp = String.Empty
            other_lock_user_id = 0
        End If
        ' The result code is sent as the text of its number, and the caller must parse it back.
        Dim return_strings As String() = {return_lock_status.ToString, other_lock_timestamp, other_lock_user_id.ToString}
        Return return_strings
    End Function
End Class
