' Holds one news story record and covers loading it, snapshotting it for audit, saving it and
' locking it for editing. Data comes in through populate_object from a single-row DataTable that
' databutler returns, and goes out through Save, which hands the whole object to
' databutler.save_news. Editing relies on lock_user_id and lock_timestamp. get_temp_record_id
' supplies a working record that is already locked, and request_edit_record_lock claims a lock or
' reports the current holder. unlock_all_session_records releases a user's locks through
' databutler. Dates and the retailer id are held as text and converted where they meet typed
' DataTable columns.
Imports System.Web.HttpContext

Public Class news

    Protected _ID As Integer
    Protected _redundant_record As Integer
    Protected _active As Integer
    Protected _display_on_sydavia_site As Integer
    Protected _display_on_oblavik_site As Integer
    Protected _headline As String
    Protected _introduction As String
    Protected _story As String
    Protected _quote As String
    Protected _quote_name As String
    ''' <summary>
    ''' Empty when the database value is null, otherwise the CStr form of the stored value.
    ''' </summary>
    Protected _publish_date As String
    ''' <summary>
    ''' Kept as text but exposed as Integer by retailer_id, which converts on every get and set.
    ''' </summary>
    Protected _retailer_id As String
    Protected _audit_dataset As DataSet
    Protected _readable_news_active As String
    Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    Public Property redundant_record() As Integer
        Get
            Return _redundant_record
        End Get
        Set(ByVal value As Integer)
            _redundant_record = value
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
    Public Property display_on_sydavia_site() As Integer
        Get
            Return _display_on_sydavia_site
        End Get
        Set(ByVal value As Integer)
            _display_on_sydavia_site = value
        End Set
    End Property
    Public Property display_on_oblavik_site() As Integer
        Get
            Return _display_on_oblavik_site
        End Get
        Set(ByVal value As Integer)
            _display_on_oblavik_site = value
        End Set
    End Property
    Public Property headline() As String
        Get
            Return _headline
        End Get
        Set(ByVal value As String)
            _headline = value
        End Set
    End Property
    Public Property introduction() As String
        Get
            Return _introduction
        End Get
        Set(ByVal value As String)
            _introduction = value
        End Set
    End Property
    Public Property story() As String
        Get
            Return _story
        End Get
        Set(ByVal value As String)
            _story = value
        End Set
    End Property
    Public Property quote() As String
        Get
            Return _quote
        End Get
        Set(ByVal value As String)
            _quote = value
        End Set
    End Property
    Public Property quote_name() As String
        Get
            Return _quote_name
        End Get
        Set(ByVal value As String)
            _quote_name = value
        End Set
    End Property
    Public Property publish_date() As String
        Get
            Return _publish_date
        End Get
        Set(ByVal value As String)
            _publish_date = value
        End Set
    End Property
    Property retailer_id() As Integer
        Get
            Return CInt(_retailer_id)
        End Get
        Set(ByVal value As Integer)
            _retailer_id = CStr(value)
        End Set
    End Property
    Public Property readable_news_active() As String
        Get
            Return _readable_news_active
        End Get
        Set(ByVal value As String)
            _readable_news_active = value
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
    ''' <summary>
    ''' Names the user control that edits this type of record.
    ''' </summary>
    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_news_form.ascx"
        End Get
    End Property
    Private _list_title As String = "News Story"
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            _list_title = "News"
        End Set
    End Property

    ''' <summary>
    ''' Empty when the database value is null. Otherwise it must be text that CDate can parse,
    ''' because request_edit_record_lock reads it that way to judge expiry.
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
    ''' 0 means no user holds the lock, as request_edit_record_lock tests.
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
    ''' <summary>
    ''' Leaves ID at 0, which get_temp_record_id relies on to tell a reused record from a new one.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' If get_news_by_id does not return exactly one row, the object keeps its defaults and ID
    ''' stays 0. When audit_mode is set, the audit snapshot is built straight after loading.
    ''' </summary>
    Sub New(news_id As Integer, Optional audit_mode As Boolean = False)
        Dim retailer_dt As DataTable = databutler.get_news_by_id(news_id)
        populate_object(retailer_dt)

        If audit_mode Then refresh_audit_dataset()
    End Sub

    ''' <summary>
    ''' Replaces audit_dataset with a new DataSet holding one row that mirrors the current property
    ''' values. publish_date and lock_timestamp go into their DateTime columns only when IsDate
    ''' accepts the text. Empty or unparseable text becomes DBNull instead of failing the
    ''' assignment.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        audit_dataset = New DataSet("News")
        Dim news_dt As New DataTable("news")
        news_dt.Columns.Add("redundant_record", GetType(Integer))
        news_dt.Columns.Add("id", GetType(Integer))
        news_dt.Columns.Add("active", GetType(Integer))
        news_dt.Columns.Add("display_on_sydavia_site", GetType(Integer))
        news_dt.Columns.Add("display_on_oblavik_site", GetType(Integer))
        news_dt.Columns.Add("headline", GetType(String))
        news_dt.Columns.Add("introduction", GetType(String))
        news_dt.Columns.Add("story", GetType(String))
        news_dt.Columns.Add("quote", GetType(String))
        news_dt.Columns.Add("quote_name", GetType(String))
        news_dt.Columns.Add("publish_date", GetType(DateTime))
        news_dt.Columns.Add("retailer_id", GetType(Integer))
        news_dt.Columns.Add("lock_timestamp", GetType(DateTime))
        news_dt.Columns.Add("lock_user_id", GetType(Integer))

        Dim news_dr As DataRow = news_dt.NewRow
        news_dr("redundant_record") = redundant_record
        ' The column was added as "id". Lookup by name ignores case when only one column matches,
        ' so "ID" reaches the same column.
        news_dr("ID") = ID
        news_dr("active") = active
        news_dr("display_on_sydavia_site") = display_on_sydavia_site
        news_dr("display_on_oblavik_site") = display_on_oblavik_site
        news_dr("headline") = headline
        news_dr("introduction") = introduction
        news_dr("story") = story
        news_dr("quote") = quote
        news_dr("quote_name") = quote_name
        If IsDate(publish_date) Then
            news_dr("publish_date") = publish_date
        Else
            news_dr("publish_date") = DBNull.Value
        End If

        news_dr("retailer_id") = retailer_id
        news_dr("lock_user_id") = lock_user_id
        If IsDate(lock_timestamp) Then
            news_dr("lock_timestamp") = lock_timestamp
        Else
            news_dr("lock_timestamp") = DBNull.Value
        End If

        news_dt.Rows.Add(news_dr)

        audit_dataset.Tables.Add(news_dt)
    End Sub
    ''' <summary>
    ''' Copies the row only when the table has exactly one. With zero or several rows it does
    ''' nothing and leaves earlier values in place. Only publish_date and lock_timestamp are checked
    ''' for DBNull, so a null in any other column makes CInt or CStr throw.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim dr As DataRow = dt_single_record.Rows(0)
            Me.redundant_record = CInt(dr("redundant_record"))
            Me.ID = CInt(dr("ID"))
            Me.active = CInt(dr("active"))
            Me.display_on_sydavia_site = CInt(dr("display_on_sydavia_site"))
            Me.display_on_oblavik_site = CInt(dr("display_on_oblavik_site"))
            Me.headline = CStr(dr("headline"))
            Me.introduction = CStr(dr("introduction"))
            Me.story = CStr(dr("story"))
            Me.quote = CStr(dr("quote"))
            Me.quote_name = CStr(dr("quote_name"))
            If IsDBNull(dr("publish_date")) Then
                Me.publish_date = String.Empty
            Else
                Me.publish_date = CStr(dr("publish_date"))
            End If
            Me.retailer_id = CInt(dr("retailer_id"))


            If IsDBNull(dr("lock_timestamp")) Then
                Me.lock_timestamp = String.Empty
            Else
                Me.lock_timestamp = CStr(dr("lock_timestamp"))
            End If

            Me.lock_user_id = CInt(dr("lock_user_id"))


        End If

    End Sub
    ''' <summary>
    ''' Returns whatever databutler.save_news returns, and get_temp_record_id uses that value as a
    ''' new record's id.
    ''' </summary>
    Public Function Save() As Integer
        Return databutler.save_news(Me)
    End Function


    ''' <summary>
    ''' Gives edit_user_id a record to edit, locked with the current time. If databutler returns
    ''' exactly one expired unused record, that record is reused. Otherwise every field is reset to
    ''' blank defaults and saved, and the value save_news returns becomes the id. Call this on a
    ''' fresh object: when no row comes back, an ID already set on this instance would send it down
    ''' the reuse branch.
    ''' </summary>
    Public Function get_temp_record_id(edit_user_id As Integer) As Integer
        Dim new_edit_record_id As Integer = 0
        Dim unused_edit_record As DataTable = databutler.get_expired_unused_news_record()
        populate_object(unused_edit_record)

        ' Any non-zero ID counts as a record found.
        If ID Then
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            Save()
            new_edit_record_id = Me.ID
        Else
            Me.redundant_record = 0
            ' The new working record starts inactive and hidden on both sites until it is edited.
            Me.active = cSNC_ACTIVE_STATES.inactive
            Me.display_on_sydavia_site = 0
            Me.display_on_oblavik_site = 0
            Me.headline = ""
            Me.introduction = ""
            Me.story = ""
            Me.quote = ""
            Me.quote_name = ""
            Me.publish_date = ""
            Me.retailer_id = 0
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            new_edit_record_id = databutler.save_news(Me)
        End If


        Return new_edit_record_id
    End Function
    ''' <summary>
    ''' Returns three strings: the cREQUEST_EDIT_RECORD_LOCK_RESULT code, a timestamp and a user id.
    ''' A free record, or one already held by edit_user_id, is locked with my_lock_timestamp and
    ''' saved. A lock held by someone else is taken over only when it is older than
    ''' auto_logout_interval minutes. Otherwise the record is left alone and the result is locked. A
    ''' record that does not load gives not_found, a blank timestamp and "0".
    ''' </summary>
    Public Function request_edit_record_lock(edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()
        ' These locals shadow the properties of the same names, so the object's own values are
        ' reached through Me.
        Dim lock_user_id As Integer = 0
        Dim lock_timestamp As String = String.Empty
        Dim lock_result As Integer = 0

        Dim dt_requested_new As DataTable = databutler.get_news_by_id(target_record_id)
        populate_object(dt_requested_new)

        If ID Then
            ' For a record that was free, the blanks set in this branch are what the caller
            ' receives.
            If Me.lock_user_id = 0 Then
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Save()
                lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                lock_timestamp = ""
                lock_user_id = 0
            Else
                If Not Me.lock_user_id = edit_user_id Then
                    'automatically overwrite the lock if the timer is past the logout interval - we will assume that it is not in use
                    Dim expiry_seconds As Integer = CInt(Current.Application("auto_logout_interval")) * 60
                    If CInt(DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now)) > expiry_seconds Then
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Save()
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        lock_timestamp = ""
                        lock_user_id = 0
                    Else
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    Save()
                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    lock_timestamp = ""
                    lock_user_id = 0
                End If
                ' Every branch for an already-locked record reaches here and replaces the blanks
                ' set above. The caller gets back its own id and timestamp after taking or
                ' refreshing the lock, or the holder's when lock_result is 2.
                lock_timestamp = Me.lock_timestamp
                lock_user_id = Me.lock_user_id

            End If
        Else
            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            lock_timestamp = ""
            lock_user_id = 0
        End If

        Return New String() {lock_result.ToString, lock_timestamp, lock_user_id.ToString}
    End Function

    ''' <summary>
    ''' Needs no loaded record and changes no field of this object. Omitting target_lock_timestamp
    ''' passes Nothing on to databutler.
    ''' </summary>
    Public Sub unlock_all_session_records(target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        databutler.news_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub

End Class
