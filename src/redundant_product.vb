' Represents one redundant product record together with names and colour details for its range,
' finish and collection. Data comes in through populate_object, which is fed by the ID
' constructor, by request_edit_record_lock or by get_temp_record_id. It goes out through
' databutler's save and delete calls, keyed by ID. Editing is guarded by a lock kept in
' lock_user_id and lock_timestamp: get_temp_record_id hands out a record already locked to the
' caller, and request_edit_record_lock grants, renews or refuses the lock by comparing users and
' the lock's age with the application's auto-logout interval. refresh_audit_dataset copies the
' stored columns into a one-row DataSet.
Option Explicit On
Imports System.Web
Public Class redundant_product

#Region "props"
    Protected _ID As Integer
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Protected _redundant_status As Integer
    Public Property redundant_status() As Integer
        Get
            Return _redundant_status
        End Get
        Set(ByVal value As Integer)
            _redundant_status = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text; the audit copy keeps it only when IsDate accepts it.
    ''' </summary>
    Protected _redundant_timestamp As String
    Public Property redundant_timestamp() As String
        Get
            Return _redundant_timestamp
        End Get
        Set(ByVal value As String)
            _redundant_timestamp = value
        End Set
    End Property

    Protected _live As Integer
    Public Property live() As Integer
        Get
            Return _live
        End Get
        Set(ByVal value As Integer)
            _live = value
        End Set
    End Property

    Protected _active As Integer
    Public Property active() As Integer
        Get
            Return _active
        End Get
        Set(ByVal value As Integer)
            _active = value
        End Set
    End Property

    Protected _public_item As Integer
    Public Property public_item() As Integer
        Get
            Return _public_item
        End Get
        Set(ByVal value As Integer)
            _public_item = value
        End Set
    End Property

    Protected _range_id As Integer
    Public Property range_id() As Integer
        Get
            Return _range_id
        End Get
        Set(ByVal value As Integer)
            _range_id = value
        End Set
    End Property

    Protected _finish_id As Integer
    Public Property finish_id() As Integer
        Get
            Return _finish_id
        End Get
        Set(ByVal value As Integer)
            _finish_id = value
        End Set
    End Property

    Protected _stock As Integer
    Public Property stock() As Integer
        Get
            Return _stock
        End Get
        Set(ByVal value As Integer)
            _stock = value
        End Set
    End Property

    Protected _seasonal_finish As Integer
    Public Property seasonal_finish() As Integer
        Get
            Return _seasonal_finish
        End Get
        Set(ByVal value As Integer)
            _seasonal_finish = value
        End Set
    End Property

    Protected _sample_door As Integer
    Public Property sample_door() As Integer
        Get
            Return _sample_door
        End Get
        Set(ByVal value As Integer)
            _sample_door = value
        End Set
    End Property

    Protected _sample_door_image_filename As String

    Public Property sample_door_image_filename() As String
        Get
            Return _sample_door_image_filename
        End Get
        Set(ByVal value As String)
            _sample_door_image_filename = value
        End Set
    End Property

    Protected _new_finish As Integer
    Public Property new_finish() As Integer
        Get
            Return _new_finish
        End Get
        Set(ByVal value As Integer)
            _new_finish = value
        End Set
    End Property

    ''' <summary>
    ''' Replaced as a whole by refresh_audit_dataset, and Nothing until that method has run.
    ''' </summary>
    Protected _audit_dataset As DataSet
    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal value As DataSet)
            _audit_dataset = value
        End Set
    End Property

    Protected _range_name As String
    Public Property range_name() As String
        Get
            Return _range_name
        End Get
        Set(ByVal value As String)
            _range_name = value
        End Set
    End Property

    Protected _finish_name As String
    Public Property finish_name() As String
        Get
            Return _finish_name
        End Get
        Set(ByVal value As String)
            _finish_name = value
        End Set
    End Property

    Protected _collection_id As Integer
    Public Property collection_id() As Integer
        Get
            Return _collection_id
        End Get
        Set(ByVal value As Integer)
            _collection_id = value
        End Set
    End Property

    Protected _collection_name As String
    Public Property collection_name() As String
        Get
            Return _collection_name
        End Get
        Set(ByVal value As String)
            _collection_name = value
        End Set
    End Property

    Protected _finish_type_id As Integer
    Public Property finish_type_id() As Integer
        Get
            Return _finish_type_id
        End Get
        Set(ByVal value As Integer)
            _finish_type_id = value
        End Set
    End Property

    Protected _finish_type_name As String
    Public Property finish_type_name() As String
        Get
            Return _finish_type_name
        End Get
        Set(ByVal value As String)
            _finish_type_name = value
        End Set
    End Property

    ''' <summary>
    ''' Filled only when the source table has a full_name_and_type column; otherwise it stays an
    ''' empty string.
    ''' </summary>
    Protected _full_name_and_type As String
    Public Property full_name_and_type() As String
        Get
            Return _full_name_and_type
        End Get
        Set(ByVal value As String)
            _full_name_and_type = value
        End Set
    End Property

    ''' <summary>
    ''' CSS colour text in the form rgb(r,g,b), or empty when any of the three components is missing
    ''' or not numeric.
    ''' </summary>
    Protected _finish_rgb As String
    Public Property finish_rgb() As String
        Get
            Return _finish_rgb
        End Get
        Set(ByVal value As String)
            _finish_rgb = value
        End Set
    End Property

    Protected _finish_image_filename As String
    Public Property finish_image_filename() As String
        Get
            Return _finish_image_filename
        End Get
        Set(ByVal value As String)
            _finish_image_filename = value
        End Set
    End Property

    Protected _finish_code As String
    Public Property finish_code() As String
        Get
            Return _finish_code
        End Get
        Set(ByVal value As String)
            _finish_code = value
        End Set
    End Property

    Protected _readable_product_active As String
    Public Property readable_product_active() As String
        Get
            Return _readable_product_active
        End Get
        Set(ByVal value As String)
            _readable_product_active = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed file name of the user control that edits this kind of record.
    ''' </summary>
    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_redundant_product_form.ascx"
        End Get
    End Property

    Private _list_title As String
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            ' The setter ignores the value it is given: after any assignment the getter returns
            ' redundant_product, and before one it returns the Products text set by both
            ' constructors.
            _list_title = "redundant_product"
        End Set
    End Property

    ''' <summary>
    ''' Lock time as text; request_edit_record_lock converts it with CDate to measure how old the
    ''' lock is.
    ''' </summary>
    Private _lock_timestamp As String
    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal value As String)
            _lock_timestamp = value
        End Set
    End Property

    ''' <summary>
    ''' User holding the edit lock, where 0 means nobody holds it.
    ''' </summary>
    Private _lock_user_id As Integer
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal value As Integer)
            _lock_user_id = value
        End Set
    End Property
#End Region

#Region "methods"
    Public Sub New()
        _list_title = "Products"
    End Sub

    ''' <summary>
    ''' In audit mode the copy is taken after loading, so it reflects the values just read from the
    ''' database.
    ''' </summary>
    Public Sub New(ByVal product_id As Integer, Optional ByVal audit_mode As Boolean = False)
        _list_title = "Products"

        Dim dt As DataTable = databutler.get_redundant_product_by_id(product_id)
        populate_object(dt)

        If audit_mode = True Then
            refresh_audit_dataset()
        End If

    End Sub

    Public Sub refresh_audit_dataset()

        'load audit dataset

        audit_dataset = New DataSet("RedundantProduct")
        ' The table holds only the fifteen stored columns below, not the joined names or colour
        ' fields, and the DataSet is rebuilt on every call, so earlier copies are discarded.
        Dim dt As New DataTable("redundant_products")

        dt.Columns.Add("id", GetType(Int32))
        dt.Columns.Add("redundant_status", GetType(Int32))
        dt.Columns.Add("redundant_timestamp", GetType(DateTime))
        dt.Columns.Add("live", GetType(Int32))
        dt.Columns.Add("active", GetType(Int32))
        dt.Columns.Add("public_item", GetType(Int32))
        dt.Columns.Add("range_id", GetType(Int32))
        dt.Columns.Add("finish_id", GetType(Int32))
        dt.Columns.Add("stock", GetType(Int32))
        dt.Columns.Add("seasonal_finish", GetType(Int32))
        dt.Columns.Add("sample_door", GetType(Int32))
        dt.Columns.Add("sample_door_image_filename", GetType(String))
        dt.Columns.Add("new_finish", GetType(Int32))
        dt.Columns.Add("lock_timestamp", GetType(DateTime))
        dt.Columns.Add("lock_user_id", GetType(Int32))

        Dim this_product As DataRow

        this_product = dt.NewRow()
        ' The row is addressed as ID while the column was added as id; DataTable column lookup
        ' falls back to a case-insensitive match, so both name the same column.
        this_product("ID") = ID
        this_product("redundant_status") = redundant_status
        ' The column is typed DateTime, so the text is assigned only when IsDate accepts it; an
        ' empty or unreadable timestamp becomes DBNull instead of failing the conversion.
        If IsDate(redundant_timestamp) Then
            this_product("redundant_timestamp") = redundant_timestamp
        Else
            this_product("redundant_timestamp") = DBNull.Value
        End If
        this_product("live") = live
        this_product("active") = active
        this_product("public_item") = public_item
        this_product("range_id") = range_id
        this_product("finish_id") = finish_id
        this_product("stock") = stock
        this_product("seasonal_finish") = seasonal_finish
        this_product("sample_door") = sample_door
        this_product("sample_door_image_filename") = sample_door_image_filename
        this_product("new_finish") = new_finish
        this_product("lock_user_id") = lock_user_id
        ' Same guard as the redundant timestamp, so a lock that was never set is recorded as
        ' DBNull.
        If IsDate(lock_timestamp) Then
            this_product("lock_timestamp") = lock_timestamp
        Else
            this_product("lock_timestamp") = DBNull.Value
        End If

        dt.Rows.Add(this_product)
        audit_dataset.Tables.Add(dt)
    End Sub

    Public Sub populate_object(ByVal dt_single_record As DataTable)
        ' Exactly one row is required; otherwise nothing is assigned and earlier values remain,
        ' such as an ID of 0 on a new instance, which callers below test.
        If dt_single_record.Rows.Count = 1 Then

            Dim row As DataRow
            row = dt_single_record.Rows(0)


            ' Stored columns read with a bare CInt or CStr must be non-null, since converting
            ' DBNull this way raises InvalidCastException; only the two timestamps and the joined
            ' fields further down are checked first.
            ID = CInt(row("ID"))
            redundant_status = CInt(row("redundant_status"))
            If IsDBNull(row("redundant_timestamp")) Then
                redundant_timestamp = String.Empty
            Else
                redundant_timestamp = CStr(row("redundant_timestamp"))
            End If
            live = CInt(row("live"))
            active = CInt(row("active"))
            public_item = CInt(row("public_item"))
            range_id = CInt(row("range_id"))
            finish_id = CInt(row("finish_id"))
            stock = CInt(row("stock"))
            seasonal_finish = CInt(row("seasonal_finish"))
            sample_door = CInt(row("sample_door"))
            sample_door_image_filename = CStr(row("sample_door_image_filename"))
            new_finish = CInt(row("new_finish"))
            If IsDBNull(row("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                lock_timestamp = CStr(row("lock_timestamp"))
            End If
            lock_user_id = CInt(row("lock_user_id"))


            ' Each joined field falls back to an empty string or 0 when its column is null, so
            ' these properties are never left as Nothing after a load.
            If Not IsDBNull(row("range_name")) Then
                range_name = CStr(row("range_name"))
            Else
                range_name = String.Empty
            End If

            If Not IsDBNull(row("finish_name")) Then
                finish_name = CStr(row("finish_name"))
            Else
                finish_name = String.Empty
            End If

            If Not IsDBNull(row("collection_id")) Then
                collection_id = CInt(row("collection_id"))
            Else
                collection_id = 0
            End If

            If Not IsDBNull(row("collection_name")) Then
                collection_name = CStr(row("collection_name"))
            Else
                collection_name = String.Empty
            End If

            If Not IsDBNull(row("finish_type_id")) Then
                finish_type_id = CInt(row("finish_type_id"))
            Else
                finish_type_id = 0
            End If
            ' A colour is built only when all three components are numeric, and IsNumeric returns
            ' False for DBNull, so one null component leaves the string empty. Values 12, 34 and
            ' 56 give rgb(12,34,56).
            If IsNumeric(row("r_value")) And IsNumeric(row("g_value")) And IsNumeric(row("b_value")) Then
                finish_rgb = String.Format("rgb({0},{1},{2})", row("r_value"), row("g_value"), row("b_value"))
            Else
                finish_rgb = String.Empty
            End If
            If Not IsDBNull(row("finish_image_filename")) Then
                finish_image_filename = CStr(row("finish_image_filename"))
            Else
                finish_image_filename = String.Empty
            End If

            ' Cleared first, so it stays empty unless the include_in_name test below passes.
            finish_type_name = String.Empty
            If Not IsDBNull(row("finish_code")) Then
                finish_code = CStr(row("finish_code"))
            Else
                ' A missing finish code becomes the text 0.
                finish_code = CStr(0)
            End If
            ' The type name is taken only when include_in_name is present and equals 1 and the
            ' name itself is not null; AndAlso stops at the first failing test, so the comparison
            ' never sees DBNull.
            If Not IsDBNull(row("include_in_name")) _
            AndAlso row("include_in_name") = 1 _
            AndAlso Not IsDBNull(row("finish_type_name")) Then
                finish_type_name = CStr(row("finish_type_name"))
            End If

            'NOTE: the font size formatting for this is done with a css class

            full_name_and_type = ""
            ' Reading a column the table does not have raises an exception; catching it keeps the
            ' empty value and lets the rest of the load stand.
            Try
                If Not IsDBNull(row("full_name_and_type")) Then
                    full_name_and_type = CStr(row("full_name_and_type"))
                End If
            Catch ex As Exception
                'stored procedure not updated
            End Try


        End If
    End Sub

    Public Function Save() As Integer
        ' Returns databutler's integer result for saving this instance.
        Return databutler.save_redundant_product(Me)
    End Function

    Public Sub delete()
        ' Deletes by ID alone; the instance keeps its values afterwards.
        databutler.delete_redundant_product(ID)
    End Sub

    ''' <summary>
    ''' Returns the ID of a record the given user can start editing at once. It reuses an expired,
    ''' unused record when databutler offers one and creates a new record otherwise; either way the
    ''' record is saved already locked to edit_user_id.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer

        Dim return_value As Integer = 0

        'get record id
        Dim record_dt As DataTable = databutler.get_expired_unused_redundant_product_record()
        ' If no record comes back, populate_object changes nothing, so ID keeps its earlier value,
        ' which is 0 on a fresh instance, and the branch below creates a new record.
        populate_object(record_dt)

        If ID <> 0 Then
            ' Stamps the lock in a fixed year-month-day, 24-hour form, which
            ' request_edit_record_lock later reads back with CDate.
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            Save()
            return_value = ID
        Else
            'set defaults
            active = cSNC_ACTIVE_STATES.inactive
            public_item = cSNC_PUBLIC_STATES.not_public_item
            redundant_status = 0
            redundant_timestamp = ""
            live = 0
            range_id = 0
            finish_id = 0
            stock = 0
            seasonal_finish = 0
            sample_door = 0
            sample_door_image_filename = String.Empty
            new_finish = 0
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            ' The new ID is taken from databutler's return value; ID on this instance is not set
            ' here.
            return_value = databutler.save_redundant_product(Me)
        End If


        Return return_value

    End Function

    ''' <summary>
    ''' Returns three strings: a result code from cREQUEST_EDIT_RECORD_LOCK_RESULT, a lock timestamp
    ''' and a lock user ID. Loading the target through populate_object overwrites this instance's
    ''' fields, so afterwards the object holds that record.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()

        Dim return_lock_user_id As Integer = 0
        Dim return_lock_timestamp As String = String.Empty
        Dim return_code As Integer = 0

        Dim dt As DataTable = databutler.get_redundant_product_by_id(target_record_id)
        populate_object(dt)

        ' ID stays 0 when the lookup returned no single row, which is reported as not_found with
        ' empty lock details.
        If ID <> 0 Then
            'no user has prior lock on this record, so lock it for this user
            If lock_user_id = 0 Then
                lock_timestamp = my_lock_timestamp
                lock_user_id = edit_user_id
                Save()
                return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                ' A lock taken on a free record reports an empty timestamp and user 0, while the
                ' branches below report the saved lock values.
                return_lock_timestamp = ""
                return_lock_user_id = 0
            Else

                'check whether record has expired lock
                If lock_user_id <> edit_user_id Then
                    ' auto_logout_interval is read from application state in minutes and turned
                    ' into seconds, so a value of 20 allows 1200 seconds. HttpContext.Current must
                    ' exist, so this branch only works during a web request.
                    Dim allowed_wait_seconds As Integer = CInt(HttpContext.Current.Application("auto_logout_interval")) * 60

                    'allow user to start editing if record lock has expired according to server's auto-logoff setting
                    If CInt(DateDiff(DateInterval.Second, CDate(lock_timestamp), Now())) > allowed_wait_seconds Then
                        lock_timestamp = my_lock_timestamp
                        lock_user_id = edit_user_id
                        Save()
                        return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        return_lock_timestamp = ""
                        return_lock_user_id = 0
                    Else
                        ' Refused: nothing is saved, and the holder's timestamp and user ID are
                        ' returned below.
                        return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    'safety code - if original lock user has clicked, allow
                    'to same page in another window or tab, let them in
                    ' - should retain lock timestamp and same name, but update record with new
                    'lock timestamp, as the previous lock may be about to expire
                    ' - removes possibility of infinite loop preventing record unlock
                    lock_timestamp = my_lock_timestamp
                    ' Saving again with the new timestamp renews the same user's lock, so its age
                    ' is counted afresh from now.
                    lock_user_id = edit_user_id
                    Save()
                    return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    return_lock_timestamp = ""
                    return_lock_user_id = 0
                End If
                'either way, always return target lock date and lock user
                return_lock_timestamp = lock_timestamp
                ' After a takeover or renewal these hold the caller's own timestamp and user ID,
                ' replacing the empty values set in those branches; after a refusal they hold the
                ' current holder's.
                return_lock_user_id = lock_user_id
            End If
        Else
            return_code = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            return_lock_timestamp = ""
            return_lock_user_id = 0
        End If

        ' Each part is turned into text so all three travel in one String array, with the result
        ' code first.
        Return {return_code.ToString, return_lock_timestamp, return_lock_user_id.ToString}

    End Function

#End Region
End Class
