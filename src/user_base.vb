' Represents one application user that is loaded from and saved to the database through
' databutler, along with the edit-record locking and session checks built on that data. Loaders
' call populate_object, which copies a row into the properties only when the query returned
' exactly one row. A lookup that finds nothing therefore leaves ID at 0, and callers test ID
' afterwards. get_temp_record_id and request_edit_record_lock both reload the object, change
' lock_timestamp and lock_user_id, and write it back with Save. refresh_audit_dataset snapshots
' the current property values, so it must run after the object is loaded.
Imports System.Web
Imports System.Web.HttpContext

Public Class user_base

    ''' <summary>
    ''' Only the values 1 and 3 are named here; user_type itself is a plain Integer and can hold
    ''' other values.
    ''' </summary>
    Public Enum user_types
        super_user = 1
        generic_user = 3
    End Enum

    Protected _ID As Integer
    Protected _user_type As Integer
    Protected _retailer_id As Integer
    Protected _active As Integer
    Protected _first_name As String
    Protected _surname As String
    Protected _email As String
    Protected _password As String
    Protected _salt As String
    Protected _reset_token As String
    Protected _reset_request_timestamp As String
    Protected _screen_name As String
    Protected _session_id As String
    Protected _login_timestamp As String
    Protected _audit_dataset As DataSet
    Protected _generic_user As Integer
    Protected _asm_number As Integer
    Protected _retailer_web_report As Integer
    Protected _auto_login_key As String
    Protected _readable_user_active As String

    ''' <summary>
    ''' These three fields are private, unlike the Protected ones above, so derived classes reach
    ''' them only through their properties.
    ''' </summary>
    Dim _list_title As String
    Dim _lock_timestamp As String
    Dim _lock_user_id As Integer

    ''' <summary>
    ''' Auto-property that user_type_name also reads and writes, so both names give the same value.
    ''' </summary>
    Public Property _user_type_name As String

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property

    Public Property user_type() As Integer
        Get
            Return _user_type
        End Get
        Set(ByVal Value As Integer)
            _user_type = Value
        End Set
    End Property

    Public Property retailer_id() As Integer
        Get
            Return _retailer_id
        End Get
        Set(ByVal Value As Integer)
            _retailer_id = Value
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

    Public Property first_name() As String
        Get
            Return _first_name
        End Get
        Set(ByVal Value As String)
            _first_name = Value
        End Set
    End Property

    Public Property surname() As String
        Get
            Return _surname
        End Get
        Set(ByVal Value As String)
            _surname = Value
        End Set
    End Property

    Public Property email() As String
        Get
            Return _email
        End Get
        Set(ByVal Value As String)
            _email = Value
        End Set
    End Property

    Public Property password() As String
        Get
            Return _password
        End Get
        Set(ByVal Value As String)
            _password = Value
        End Set
    End Property

    Public Property salt() As String
        Get
            Return _salt
        End Get
        Set(ByVal Value As String)
            _salt = Value
        End Set
    End Property

    Public Property reset_token() As String
        Get
            Return _reset_token
        End Get
        Set(ByVal Value As String)
            _reset_token = Value
        End Set
    End Property

    Public Property reset_request_timestamp() As String
        Get
            Return _reset_request_timestamp
        End Get
        Set(ByVal Value As String)
            _reset_request_timestamp = Value
        End Set
    End Property

    Public Property user_type_name() As String
        Get
            Return _user_type_name
        End Get
        Set(ByVal Value As String)
            _user_type_name = Value
        End Set
    End Property

    Public Property screen_name() As String
        Get
            Return _screen_name
        End Get
        Set(ByVal Value As String)
            _screen_name = Value
        End Set
    End Property

    Public Property session_id() As String
        Get
            Return _session_id
        End Get
        Set(ByVal Value As String)
            _session_id = Value
        End Set
    End Property

    Public Property login_timestamp() As String
        Get
            Return _login_timestamp
        End Get
        Set(ByVal Value As String)
            _login_timestamp = Value
        End Set
    End Property

    Public Property auto_login_key() As String
        Get
            Return _auto_login_key
        End Get
        Set(ByVal Value As String)
            _auto_login_key = Value
        End Set
    End Property

    Public Property readable_user_active() As String
        Get
            Return _readable_user_active
        End Get
        Set(ByVal Value As String)
            _readable_user_active = Value
        End Set
    End Property

    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal Value As DataSet)
            _audit_dataset = Value
        End Set
    End Property

    Public Property generic_user() As Integer
        Get
            Return _generic_user
        End Get
        Set(ByVal Value As Integer)
            _generic_user = Value
        End Set
    End Property

    Public Property asm_number() As Integer
        Get
            Return _asm_number
        End Get
        Set(ByVal Value As Integer)
            _asm_number = Value
        End Set
    End Property

    Public Property retailer_web_report() As Integer
        Get
            Return _retailer_web_report
        End Get
        Set(ByVal Value As Integer)
            _retailer_web_report = Value
        End Set
    End Property

    ''' <summary>
    ''' Names the .ascx user control used to edit a user record.
    ''' </summary>
    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_user_form.ascx"
        End Get
    End Property

    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal Value As String)
            _list_title = "User"
        End Set
    End Property

    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal Value As String)
            _lock_timestamp = Value
        End Set
    End Property

    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal Value As Integer)
            _lock_user_id = Value
        End Set
    End Property

#Region "method overrides"

    Sub New()

        'record locking required database/collection table 
        _list_title = "User"


    End Sub


    ''' <summary>
    ''' Loads the user with the given ID. If the query returns no row or several rows, the object
    ''' keeps its defaults with ID 0. With audit_mode set, the audit snapshot is taken only after
    ''' loading, so it holds the database values.
    ''' </summary>
    Sub New(user_id As Integer, Optional audit_mode As Boolean = False)
        'constructor
        'record locking required database/collection table 
        _list_title = "User"

        'get object from database by id
        Dim my_dt_single_record As DataTable = databutler.get_user_by_id(user_id)

        'populate object with datatable row values
        Me.populate_object(my_dt_single_record)

        If audit_mode Then
            Me.refresh_audit_dataset()
        End If

    End Sub

    ''' <summary>
    ''' Builds a DataSet named User that holds one table, users, with a single row copied from the
    ''' current properties. Any earlier audit_dataset is replaced.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        'create and populate audit dataset on current object

        audit_dataset = New DataSet("User")
        ' The table gets an explicit schema so the timestamp columns are typed DateTime. The row
        ' is filled below using ID, which still reaches the id column because DataRow name lookup
        ' ignores case when there is no exact match.
        Dim my_dt As New DataTable("users")
        'add columns
        my_dt.Columns.Add("id", GetType(Integer))
        my_dt.Columns.Add("user_type", GetType(Integer))
        my_dt.Columns.Add("retailer_id", GetType(Integer))
        my_dt.Columns.Add("active", GetType(Integer))
        my_dt.Columns.Add("first_name", GetType(String))
        my_dt.Columns.Add("surname", GetType(String))
        my_dt.Columns.Add("email", GetType(String))
        my_dt.Columns.Add("password", GetType(String))
        my_dt.Columns.Add("salt", GetType(String))
        my_dt.Columns.Add("reset_token", GetType(String))
        my_dt.Columns.Add("reset_request_timestamp", GetType(DateTime))
        my_dt.Columns.Add("lock_timestamp", GetType(DateTime))
        my_dt.Columns.Add("lock_user_id", GetType(Integer))
        my_dt.Columns.Add("session_id", GetType(String))
        my_dt.Columns.Add("login_timestamp", GetType(String))
        my_dt.Columns.Add("generic_user", GetType(Integer))
        my_dt.Columns.Add("asm_number", GetType(Integer))
        my_dt.Columns.Add("retailer_web_report", GetType(Integer))
        my_dt.Columns.Add("auto_login_key", GetType(String))


        'add new row
        Dim dr As DataRow = my_dt.NewRow

        'set values from current object
        dr("ID") = Me.ID
        dr("user_type") = Me.user_type
        dr("retailer_id") = Me.retailer_id
        dr("active") = Me.active
        dr("first_name") = Me.first_name
        dr("surname") = Me.surname
        dr("email") = Me.email
        dr("password") = Me.password
        dr("salt") = Me.salt
        dr("reset_token") = Me.reset_token
        dr("lock_user_id") = Me.lock_user_id
        dr("session_id") = Me.session_id
        ' Date columns cannot take an empty string. A timestamp that IsDate rejects, such as the
        ' empty string populate_object stores for a null, is written as DBNull instead.
        If IsDate(Me.reset_request_timestamp) Then
            dr("reset_request_timestamp") = Me.reset_request_timestamp
        Else
            dr("reset_request_timestamp") = DBNull.Value
        End If

        If IsDate(Me.lock_timestamp) Then
            dr("lock_timestamp") = Me.lock_timestamp
        Else
            dr("lock_timestamp") = DBNull.Value
        End If
        ' login_timestamp is a String column but is gated the same way, so non-date text is stored
        ' as DBNull rather than copied.
        If IsDate(Me.login_timestamp) Then
            dr("login_timestamp") = Me.login_timestamp
        Else
            dr("login_timestamp") = DBNull.Value
        End If
        dr("generic_user") = Me.generic_user
        dr("asm_number") = Me.asm_number
        dr("retailer_web_report") = Me.retailer_web_report

        'add auto_login_key
        If Not IsDBNull(Me.auto_login_key) Then
            dr("auto_login_key") = Me.auto_login_key
        Else
            dr("auto_login_key") = DBNull.Value
        End If

        'add row to dt
        my_dt.Rows.Add(dr)

        audit_dataset.Tables.Add(my_dt)

    End Sub

    ''' <summary>
    ''' Copies one database row into the properties. Anything other than exactly one row, including
    ''' an empty table, changes nothing, so an object that was already loaded keeps its old values.
    ''' </summary>
    Sub populate_object(dt_single_record As DataTable)

        If dt_single_record.Rows.Count = 1 Then

            'get datarow from table
            Dim dr As DataRow = dt_single_record.Rows(0)

            With Me
                'populate object properties with database values
                .ID = dr("ID")
                Me.user_type = dr("user_type")
                .retailer_id = dr("retailer_id")
                .active = dr("active")
                .first_name = dr("first_name")
                .surname = dr("surname")
                .email = dr("email")
                .password = dr("password")
                .salt = dr("salt")
                .reset_token = dr("reset_token")

                ' Nullable text columns become String.Empty so the String properties never hold
                ' DBNull. The Integer columns, such as lock_user_id and generic_user, are read
                ' directly and must be non-null, or the conversion throws.
                If IsDBNull(dr("reset_request_timestamp")) Then
                    .reset_request_timestamp = String.Empty
                Else
                    .reset_request_timestamp = dr("reset_request_timestamp")
                End If
                ' screen_name is derived rather than read: a first name A and a surname B give "A
                ' B".
                .screen_name = dr("first_name") & " " & dr("surname")

                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If
                .lock_user_id = dr("lock_user_id")

                If IsDBNull(dr("session_id")) Then
                    .session_id = String.Empty
                Else
                    .session_id = dr("session_id")
                End If

                If IsDBNull(dr("login_timestamp")) Then
                    .login_timestamp = String.Empty
                Else
                    .login_timestamp = dr("login_timestamp")
                End If

                .generic_user = dr("generic_user")
                .asm_number = dr("asm_number")
                .retailer_web_report = dr("retailer_web_report")

                If IsDBNull(dr("auto_login_key")) Then
                    .auto_login_key = String.Empty
                Else
                    .auto_login_key = dr("auto_login_key")
                End If

                ' The query must supply a user_type_name column alongside the user table columns;
                ' a null there gives an empty string.
                If Not IsDBNull(dr("user_type_name")) Then
                    Me.user_type_name = dr("user_type_name")
                Else
                    Me.user_type_name = String.Empty
                End If

            End With
        End If

    End Sub

    ''' <summary>
    ''' Fills this object from the user with the given email, passing active_filter straight to
    ''' databutler. If no single row matches, ID stays as it was, which is 0 on a fresh object.
    ''' </summary>
    Sub get_user_by_email(email As String, active_filter As Integer)

        Dim dt_single_record As DataTable = databutler.get_user_by_email(email, active_filter)
        Me.populate_object(dt_single_record)

    End Sub

    ''' <summary>
    ''' Same pattern as get_user_by_email, keyed on the reset token.
    ''' </summary>
    Sub get_user_by_reset_token(reset_token As String, active_filter As Integer)

        Dim dt_single_record As DataTable = databutler.get_user_by_reset_token(reset_token, active_filter)
        Me.populate_object(dt_single_record)

    End Sub

    ''' <summary>
    ''' Same pattern again, keyed on the auto-login key.
    ''' </summary>
    Sub get_user_by_auto_login_key(auto_login_key As String, active_filter As Integer)

        Dim dt_single_record As DataTable = databutler.get_user_by_auto_login_key(auto_login_key, active_filter)
        Me.populate_object(dt_single_record)

    End Sub

    ''' <summary>
    ''' Returns whatever Integer databutler.save_user produces for this object; get_temp_record_id
    ''' uses that value as a new record's ID.
    ''' </summary>
    Function Save() As Integer
        Return databutler.save_user(Me)
    End Function

    Sub add_user_with_id()
        databutler.add_user_with_id(Me)
    End Sub

    ''' <summary>
    ''' Reads duplicate_count from the first row of databutler's result, so that query must return
    ''' at least one row or the lookup throws.
    ''' </summary>
    Function email_address_duplicate_count(ByVal email_address As String, existing_id As Integer) As Integer

        Dim dt As DataTable = databutler.email_address_duplicate_count(email_address, existing_id)
        Dim ret_val As Integer = dt.Rows(0).Item("duplicate_count")
        Return ret_val

    End Function

#End Region

    Sub delete()
        'mark object inactive in database
        databutler.delete_user_base_item(Me.ID)
    End Sub

    ''' <summary>
    ''' Returns the ID of a user record locked for edit_user_id. It reuses an expired unused record
    ''' when databutler finds one and inserts a placeholder otherwise. The reuse test checks ID
    ''' after populate_object, so it relies on the object starting with ID 0, as after the
    ''' parameterless constructor.
    ''' </summary>
    Function get_temp_record_id(edit_user_id As Integer) As Integer
        'user base/collection table - lock for editing purposes when passwords no longer sent when editing (sent by email instead)

        Dim ret_id As Integer = 0

        'get a expired unused record to (re)use
        Dim dt_unlocked_single_record As DataTable = databutler.get_expired_unused_user_record
        Me.populate_object(dt_unlocked_single_record)
        If Me.ID <> 0 Then
            'existing record available so populate current object (call by copy reference)
            'mark expired id record as newly locked
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            Me.Save()
            ret_id = Me.ID
        Else
            'no existing record available so add a new record

            'create new object and populate with suitable values
            Me.user_type = 0
            Me.retailer_id = 0
            ' The placeholder is saved inactive, with empty strings and zeros everywhere except
            ' the lock fields.
            Me.active = cSNC_ACTIVE_STATES.inactive
            Me.first_name = ""
            Me.surname = ""
            Me.email = ""
            Me.password = ""
            Me.salt = ""
            Me.reset_token = ""
            Me.reset_request_timestamp = ""
            Me.screen_name = ""

            'mark as locked for current user
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id

            Me.session_id = ""
            Me.login_timestamp = ""
            Me.generic_user = 0
            Me.asm_number = 0
            Me.retailer_web_report = 0
            Me.auto_login_key = ""

            ' This branch returns save_user's result rather than Me.ID, because ID is still 0 on
            ' this object.
            ret_id = databutler.save_user(Me)
        End If

        Return ret_id

    End Function

    ''' <summary>
    ''' Tries to lock a user record for edit_user_id and returns three strings: outcome code, lock
    ''' timestamp and lock user id. An unlocked record, an expired lock or the requester's own lock
    ''' is taken again and saved with my_lock_timestamp. A live lock held by someone else is left
    ''' alone and reported as locked. A missing record gives not_found with an empty timestamp and
    ''' 0.
    ''' </summary>
    Function request_edit_record_lock(edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()
        'get lock information - and lock if appropriate
        'return array containing lock outcome, lock_user_id, lock_timestamp

        Dim ret_lock_timestamp As String = String.Empty
        Dim ret_lock_user_id As Integer = 0
        Dim ret_lock_outcome As Integer = 0

        Dim dt_single_record As DataTable = databutler.get_user_by_id(target_record_id)
        Me.populate_object(dt_single_record)
        ' Relies on ID being 0 when no single row came back, as on a fresh object.
        If Me.ID <> 0 Then
            'record exists
            If Me.lock_user_id = 0 Then
                'object is currently unlocked

                'set lock
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Me.Save()

                ret_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.success '1=lock achieved
                ret_lock_timestamp = ""
                ret_lock_user_id = 0

            Else
                'object is currently locked

                If Me.lock_user_id <> edit_user_id Then
                    'lock is not owned by requesting user

                    'check for expired lock
                    Dim lock_period_seconds As Integer = CType(System.Web.HttpContext.Current.Application("auto_logout_interval"), Integer) * 60
                    ' The lock lifetime is the auto_logout_interval application setting in
                    ' minutes. With a setting of 20 that is 1200 seconds, so a lock 1201 seconds
                    ' old is replaced. A lock exactly 1200 seconds old still blocks, because the
                    ' test is strictly greater than.
                    If CInt(DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now)) > lock_period_seconds Then

                        'lock has expired - replace

                        'set lock
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Me.Save()

                        ret_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.success '1=lock achieved
                        ret_lock_timestamp = ""
                        ret_lock_user_id = 0
                    Else

                        'lock is active and assigned to a different user
                        ret_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked '2=locked by different user
                    End If

                Else
                    'object is locked with the current user id - lock timestamp may be out of date

                    'set lock
                    Me.lock_timestamp = my_lock_timestamp
                    ' Saving the requester's own lock again refreshes its timestamp, so an open
                    ' edit keeps extending its lifetime.
                    Me.lock_user_id = edit_user_id

                    Me.Save()

                    ret_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.success '1=lock achieved
                    ret_lock_timestamp = ""
                    ret_lock_user_id = 0

                End If

                ' Whichever branch ran, the returned timestamp and user id are the object's lock
                ' values at this point. After a success they are the requester's own; when the
                ' record is locked they name the other holder.
                ret_lock_timestamp = Me.lock_timestamp
                ret_lock_user_id = Me.lock_user_id

            End If

        Else
            'add failure - no request should be made in this case - data has been deleted or other error
            ret_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found

            ret_lock_timestamp = ""
            ret_lock_user_id = 0
        End If

        ' All three values are returned as strings, so callers must parse the outcome and the user
        ' id back to integers.
        Dim lock_info() As String = {ret_lock_outcome.ToString, ret_lock_timestamp, ret_lock_user_id.ToString}
        Return lock_info

    End Function

    ''' <summary>
    ''' The target timestamp is optional and is passed to databutler as Nothing when omitted.
    ''' </summary>
    Sub unlock_all_session_records(target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        'unlock all table records for an individual user's current session
        databutler.user_base_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub

    Function session_match() As Boolean
        'get a true/false on whether the user's current (browser) session matches the current application wide (active) session

        Dim ret_val As Boolean

        ' The cookie name comes from Application state. With no such cookie the function returns
        ' False, the Boolean default.
        If HttpContext.Current.Request.Cookies.[Get](HttpContext.Current.Application("user_session_cookie_name")) IsNot Nothing Then
            ' Only the stored session_id is trimmed; the cookie's session_id subkey is compared to
            ' it as is.
            If (HttpContext.Current.Request.Cookies.[Get](HttpContext.Current.Application("user_session_cookie_name")))("session_id").ToString() = Me.session_id.Trim() Then
                'user active session matches application active session
                ret_val = True
            End If
        End If

        Return ret_val

    End Function

End Class
