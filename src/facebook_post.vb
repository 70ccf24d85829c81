' Represents one Facebook post row, linked to another record through item_type and item_id, and
' loads, saves, deletes and edit-locks that row through databutler. Reads go through
' populate_object, which copies a single-row DataTable into the properties. get_temp_record_id and
' request_edit_record_lock both load a row into this same instance, change lock_user_id and
' lock_timestamp, and call Save, so afterwards the object holds the loaded row plus the new lock.
' refresh_audit_dataset snapshots the current properties into a one-row DataSet when the
' constructor is given audit_mode.
Imports Microsoft.VisualBasic
Imports System.Web.HttpContext

Public Class facebook_post

    ''' <summary>
    ''' Only one kind of linked item is declared; item_type itself is a plain Integer, so other
    ''' values are accepted.
    ''' </summary>
    Public Enum item_types
        news_story = 2
    End Enum
    Protected _ID As Integer
    Protected _active As Integer
    Protected _item_type As Integer
    Protected _item_id As Integer
    Protected _name As String
    Protected _description As String
    Protected _caption As String
    Protected _link As String
    Protected _image_filename As String
    Protected _post_date As String
    ''' <summary>
    ''' Filled only by refresh_audit_dataset; it stays Nothing unless that method runs.
    ''' </summary>
    Protected _audit_dataset As DataSet
    Protected _readable_facebook_post_active As String
    ''' <summary>
    ''' Overridable so a subclass can name a different editing control.
    ''' </summary>
    Public Overridable ReadOnly Property edit_control As String
        Get
            Return "admin_user_form.ascx"
        End Get
    End Property
    Private _list_title As String = "Facebook Post"
    ''' <summary>
    ''' The setter ignores its argument and reassigns the fixed title, so the value read back stays
    ''' Facebook Post unless a subclass overrides the property.
    ''' </summary>
    Public Overridable Property list_title As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            _list_title = "Facebook Post"
        End Set
    End Property
    ''' <summary>
    ''' Lock time kept as text; populate_object stores an empty string for a null column, and
    ''' refresh_audit_dataset turns any non-date text into DBNull.
    ''' </summary>
    Private _lock_timestamp As String
    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(value As String)
            _lock_timestamp = value
        End Set
    End Property
    ''' <summary>
    ''' Zero means no user holds the lock; request_edit_record_lock treats any other value as a lock
    ''' that is either current or expired.
    ''' </summary>
    Private _lock_user_id As Integer
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(value As Integer)
            _lock_user_id = value
        End Set
    End Property
#Region " Properties"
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
    Public Property item_type() As Integer
        Get
            Return _item_type
        End Get
        Set(ByVal Value As Integer)
            _item_type = Value
        End Set
    End Property
    Public Property item_id() As Integer
        Get
            Return _item_id
        End Get
        Set(ByVal Value As Integer)
            _item_id = Value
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
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property
    Public Property caption() As String
        Get
            Return _caption
        End Get
        Set(ByVal Value As String)
            _caption = Value
        End Set
    End Property
    Public Property link() As String
        Get
            Return _link
        End Get
        Set(ByVal Value As String)
            _link = Value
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
    ''' <summary>
    ''' Stored as text although the audit column is typed Date; populate_object converts the
    ''' database value implicitly.
    ''' </summary>
    Public Property post_date() As String
        Get
            Return _post_date
        End Get
        Set(ByVal Value As String)
            _post_date = Value
        End Set
    End Property
    Public Property readable_facebook_post_active() As String
        Get
            Return _readable_facebook_post_active
        End Get
        Set(ByVal Value As String)
            _readable_facebook_post_active = Value
        End Set
    End Property
#End Region
    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal Value As DataSet)
            _audit_dataset = Value
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds the snapshot on each call, replacing any previous audit_dataset with a new
    ''' one-table, one-row set whose columns mirror the properties.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        audit_dataset = New DataSet("FacebookPost")
        Dim i_dt As New DataTable("facebook_posts")
        Dim i_col As DataColumn
        i_col = i_dt.Columns.Add("id", GetType(Integer))
        i_col = i_dt.Columns.Add("active", GetType(Integer))
        i_col = i_dt.Columns.Add("item_type", GetType(Integer))
        i_col = i_dt.Columns.Add("item_id", GetType(Integer))
        i_col = i_dt.Columns.Add("name", GetType(String))
        i_col = i_dt.Columns.Add("description", GetType(String))
        i_col = i_dt.Columns.Add("caption", GetType(String))
        i_col = i_dt.Columns.Add("link", GetType(String))
        i_col = i_dt.Columns.Add("image_filename", GetType(String))
        i_col = i_dt.Columns.Add("post_date", GetType(Date))
        i_col = i_dt.Columns.Add("lock_timestamp", GetType(Date))
        i_col = i_dt.Columns.Add("lock_user_id", GetType(Integer))
        Dim i_dr As DataRow
        i_dr = i_dt.NewRow
        ' The column was added as id; DataRow lookup by name falls back to a case-insensitive
        ' match, so ID resolves to it.
        i_dr.Item("ID") = Me.ID
        i_dr.Item("active") = Me.active
        i_dr.Item("item_type") = Me.item_type
        i_dr.Item("item_id") = Me.item_id
        i_dr.Item("name") = Me.name
        i_dr.Item("description") = Me.description
        i_dr.Item("caption") = Me.caption
        i_dr.Item("link") = Me.link
        i_dr.Item("image_filename") = Me.image_filename
        ' The column is typed Date, so only text that IsDate accepts is stored; an empty string,
        ' as populate_object writes for a null date, becomes DBNull.
        If IsDate(Me.post_date) Then
            i_dr.Item("post_date") = Me.post_date
        Else
            i_dr.Item("post_date") = DBNull.Value
        End If
        i_dr.Item("lock_user_id") = Me.lock_user_id
        If IsDate(Me.lock_timestamp) Then
            i_dr.Item("lock_timestamp") = Me.lock_timestamp
        Else
            i_dr.Item("lock_timestamp") = DBNull.Value
        End If
        i_dt.Rows.Add(i_dr)
        audit_dataset.Tables.Add(i_dt)
    End Sub
    Public Sub New()
        'no action required
    End Sub
    ''' <summary>
    ''' With audit_mode set, the snapshot is taken right after loading, so it captures the stored
    ''' values before any edits.
    ''' </summary>
    Public Sub New(ByVal facebook_post_id As Integer, Optional ByVal audit_mode As Boolean = False)
        'populates calling class from dt built using key
        Dim dt As DataTable = databutler.get_facebook_post_by_id(facebook_post_id)
        populate_object(dt)
        If audit_mode = True Then
            Call refresh_audit_dataset()
        End If
    End Sub
    ''' <summary>
    ''' Does nothing unless the table has exactly one row. Only post_date and lock_timestamp are
    ''' checked for DBNull; the other columns are assigned directly, so they must hold non-null
    ''' values convertible to the property types.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        Dim i_dr As DataRow
        'populates calling class from datarows in submitted datatable
        If dt_single_record.Rows.Count = 1 Then
            i_dr = dt_single_record.Rows(0)
            Me.ID = i_dr.Item("ID")
            Me.active = i_dr.Item("active")
            Me.item_type = i_dr.Item("item_type")
            Me.item_id = i_dr.Item("item_id")
            Me.name = i_dr.Item("name")
            Me.description = i_dr.Item("description")
            Me.caption = i_dr.Item("caption")
            Me.link = i_dr.Item("link")
            Me.image_filename = i_dr.Item("image_filename")
            If IsDBNull(i_dr.Item("post_date")) Then Me.post_date = "" Else Me.post_date = i_dr.Item("post_date")
            If IsDBNull(i_dr.Item("lock_timestamp")) Then Me.lock_timestamp = "" Else Me.lock_timestamp = i_dr.Item("lock_timestamp")
            Me.lock_user_id = i_dr.Item("lock_user_id")
        End If
    End Sub
    Public Function Save() As Integer
        Return databutler.save_facebook_post(Me)
    End Function
    ''' <summary>
    ''' If no single row comes back, the properties keep their prior values, so ID is only a
    ''' reliable found/not-found signal on a fresh instance.
    ''' </summary>
    Public Sub get_latest_fb_post_by_type_item_item(ByVal item_type As Integer, ByVal item_id As Integer)
        Dim i_dt As DataTable = databutler.get_latest_fb_post_by_type_item_item(item_type, item_id)
        Call populate_object(i_dt)
    End Sub
    Public Sub delete()
        databutler.delete_facebook_post_by_id(Me.ID)
    End Sub
    ''' <summary>
    ''' Returns the id of a record now locked to edit_user_id, either a reused row or a newly
    ''' inserted blank one.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
        Dim final_id As Integer = 0
        'tries to repurpose the oldest expired unsed record
        Dim i_dt As DataTable = databutler.get_expired_unused_facebook_post_record()
        ' The test on ID below relies on this instance starting with ID 0, because populate_object
        ' leaves fields unchanged when no single row is returned.
        Call populate_object(i_dt)
        If Me.ID <> 0 Then
            'expired record has been found and may be repurposed for our use
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            Call Save()
            final_id = Me.ID
        Else
            'no repurposable records found - create a new, temp record and return that instead
            Me.active = cSNC_ACTIVE_STATES.inactive
            Me.item_type = 0
            Me.item_id = 0
            Me.name = ""
            Me.description = ""
            Me.caption = ""
            Me.link = ""
            Me.image_filename = ""
            Me.post_date = ""
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            ' Here the id comes from save_facebook_post's return value; the object's own ID field
            ' is not updated from it.
            final_id = databutler.save_facebook_post(Me)
        End If
        'the object now contains all the original values!!
        Return final_id
    End Function
    ''' <summary>
    ''' Returns three strings: the lock result code, a lock timestamp and a lock user id. Example:
    ''' an unlocked record yields success with an empty timestamp and 0; one held by another user
    ''' within the timeout yields locked with that user's timestamp and id.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        'if the request succeeds then the object will be populated, otherwise the existing lock details will be instead
        '2) request appropriate record lock or ensuring record is locked by current user - depending upon whether the entity
        'is new (no id) or existing
        'check to see whether lock has expired using global lock timestamp
        Dim updated_lock_user_id As Integer = 0
        Dim updated_lock_timestamp As String = String.Empty
        Dim lock_result As Integer = 0
        ' Loading into this instance means ID stays 0 for a missing target only if the object was
        ' fresh, and that 0 is what selects the not_found branch.
        Dim i_dt As DataTable = databutler.get_facebook_post_by_id(target_record_id)
        Call populate_object(i_dt)
        If Me.ID <> 0 Then
            'record already exists
            'check whether locked
            If Me.lock_user_id = 0 Then
                'available for our use
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Me.Save()
                lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                updated_lock_timestamp = ""
                updated_lock_user_id = 0
            Else
                If Me.lock_user_id <> edit_user_id Then
                    'if locked by someone else check logout timeout value and matching timestamp
                    Dim i_interval As Integer = CInt(Current.Application("auto_logout_interval")) * 60
                    ' lock_timestamp is converted to Date here, so it must hold parseable date
                    ' text whenever a lock user is recorded.
                    If CInt(DateDiff(DateInterval.Second, CType(Me.lock_timestamp, Date), Now)) > i_interval Then
                        'lots of time has elapsed since the timer was reset by the locking user - just take the lock!
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Me.Save()
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        updated_lock_timestamp = ""
                        updated_lock_user_id = 0
                    Else
                        ' there's a genuine conflict - current user will have to wait until existing user's locks reset
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    'locked to this user
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    ' Saving the renewed timestamp restarts the timeout window against which other
                    ' users' requests are measured.
                    Me.Save()
                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    updated_lock_timestamp = ""
                    updated_lock_user_id = 0
                End If
                ' After either branch for a locked record, the returned pair is the object's lock
                ' values: the caller's own after a take-over or renewal, the current holder's on
                ' conflict.
                updated_lock_timestamp = Me.lock_timestamp
                updated_lock_user_id = Me.lock_user_id
            End If
        Else
            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            updated_lock_timestamp = String.Empty
            updated_lock_user_id = 0
        End If
        ' Declared with upper bound 2, so the array holds three elements.
        Dim final_list(2) As String
        final_list(0) = lock_result.ToString
        final_list(1) = updated_lock_timestamp
        final_list(2) = updated_lock_user_id.ToString
        Return final_list
    End Function
End Class
