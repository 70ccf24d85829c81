' Represents one project record: it loads from a single-row DataTable, saves through databutler,
' and derives display and SEO titles from the project's active products and their ranges and
' finishes. populate_object is the common entry point: the constructor, get_your_project_by_id,
' get_temp_record_id and request_edit_record_lock all fetch a table and pass it through it.
' populate_object sets ID and the other fields only when the table has exactly one row, so later
' code treats ID 0 as "not found". Edit locking works through lock_user_id and lock_timestamp,
' which are written back by Save. Call a loader before build_dynamic_title,
' build_dynamic_SEO_title or refresh_audit_dataset, because these read ID, project_type and the
' retailer fields.
Imports System.Web

Public Class your_project

    Protected _ID As Integer

    Protected _redundant_record As Integer
    Protected _active As Integer
    Protected _project_type As Integer
    Protected _retailer_id As Integer
    Protected _brief As String
    ''' <summary>
    ''' Stored as text. populate_object writes String.Empty for a DBNull date, and
    ''' refresh_audit_dataset turns the text back into a Date only when IsDate accepts it.
    ''' </summary>
    Protected _project_date As String
    ''' <summary>
    ''' Stays Nothing after an ordinary load and is filled only by refresh_audit_dataset, which the
    ''' loaders call when audit_mode is True.
    ''' </summary>
    Protected _audit_dataset As DataSet

    ''' <summary>
    ''' These are filled from the row's retailer columns in populate_object, not from the project's
    ''' own fields.
    ''' </summary>
    Protected _retailer_name As String
    Protected _retailer_location As String
    Protected _readable_your_project_active As String
    Protected _dynamic_title As String
    ''' <summary>
    ''' Both title builders overwrite this, so it reflects whichever builder ran last.
    ''' </summary>
    Protected _range_id_csv As String
    Protected _dynamic_SEO_title As String

#Region "data class defaults"

    Private _list_title As String = "Your Project"
    ''' <summary>
    ''' Together with _lock_user_id this marks who holds the edit lock. A lock_user_id of 0 means
    ''' unlocked in request_edit_record_lock.
    ''' </summary>
    Private _lock_timestamp As String
    Private _lock_user_id As Integer

#End Region

#Region "Public Property Definitions"

#Region "template specific properties"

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

    Public Property redundant_record() As Integer
        Get
            Return _redundant_record
        End Get
        Set(ByVal Value As Integer)
            _redundant_record = Value
        End Set
    End Property

    Public Property project_type() As Integer
        Get
            Return _project_type
        End Get
        Set(ByVal Value As Integer)
            _project_type = Value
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

    Public Property brief() As String
        Get
            Return _brief
        End Get
        Set(ByVal Value As String)
            _brief = Value
        End Set
    End Property

    Public Property project_date() As String
        Get
            Return _project_date
        End Get
        Set(ByVal Value As String)
            _project_date = Value
        End Set
    End Property

    Public Property readable_your_project_active() As String
        Get
            Return _readable_your_project_active
        End Get
        Set(ByVal Value As String)
            _readable_your_project_active = Value
        End Set
    End Property

    Public Property dynamic_title() As String
        Get
            Return _dynamic_title
        End Get
        Set(ByVal Value As String)
            _dynamic_title = Value
        End Set
    End Property

    Public Property dynamic_SEO_title() As String
        Get
            Return _dynamic_SEO_title
        End Get
        Set(ByVal Value As String)
            _dynamic_SEO_title = Value
        End Set
    End Property

    Public Property range_id_csv() As String
        Get
            Return _range_id_csv
        End Get
        Set(ByVal Value As String)
            _range_id_csv = Value
        End Set
    End Property

    Public Property retailer_name() As String
        Get
            Return _retailer_name
        End Get
        Set(ByVal Value As String)
            _retailer_name = Value
        End Set
    End Property

    Public Property retailer_location() As String
        Get
            Return _retailer_location
        End Get
        Set(ByVal Value As String)
            _retailer_location = Value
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


#End Region

#End Region

#Region "Public ReadOnly Property Definitions"

#Region "get data class defaults for ui control from 'You_Project' - readonly"

    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_your_project_form.ascx"
        End Get
    End Property

    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal Value As String)
            _list_title = "Your Project"
        End Set
    End Property

#End Region

#End Region

#Region "Record Locking Properties"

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

#End Region

#Region "Constructors"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' If the lookup does not return exactly one row, populate_object changes nothing, so the new
    ''' object keeps ID 0.
    ''' </summary>
    Public Sub New(ByVal your_project_id As Integer, Optional ByVal audit_mode As Boolean = False)

        Dim dt As DataTable = databutler.get_your_project_by_id(your_project_id)
        populate_object(dt)

        If audit_mode Then refresh_audit_dataset()

    End Sub

#End Region

    ''' <summary>
    ''' Does the same as the loading constructor but on an existing instance. A lookup that misses
    ''' leaves every field from the previous load in place, ID included.
    ''' </summary>
    Public Sub get_your_project_by_id(ByVal your_project_id As Integer, Optional ByVal audit_mode As Boolean = False)

        Dim dt As DataTable = databutler.get_your_project_by_id(your_project_id)
        populate_object(dt)

        If audit_mode Then refresh_audit_dataset()

    End Sub

#Region "Audit Dataset"

    ''' <summary>
    ''' Rebuilds the snapshot from scratch each time: a new DataSet holding one table with one row
    ''' that mirrors the saved fields. The derived retailer and title fields are left out.
    ''' </summary>
    Public Sub refresh_audit_dataset()

        audit_dataset = New DataSet("Yourproject")

        Dim dt_your_projects As New DataTable("your_projects")

        dt_your_projects.Columns.Add("redundant_record", GetType(Integer))
        dt_your_projects.Columns.Add("id", GetType(Integer))
        dt_your_projects.Columns.Add("active", GetType(Integer))
        dt_your_projects.Columns.Add("project_type", GetType(Integer))
        dt_your_projects.Columns.Add("retailer_id", GetType(Integer))
        dt_your_projects.Columns.Add("brief", GetType(String))
        dt_your_projects.Columns.Add("project_date", GetType(Date))
        dt_your_projects.Columns.Add("lock_timestamp", GetType(Date))
        dt_your_projects.Columns.Add("lock_user_id", GetType(Integer))

        Dim dr_your_projects_current As DataRow = dt_your_projects.NewRow

        dr_your_projects_current("redundant_record") = redundant_record
        dr_your_projects_current("ID") = ID
        dr_your_projects_current("active") = active
        dr_your_projects_current("project_type") = project_type
        dr_your_projects_current("retailer_id") = retailer_id
        dr_your_projects_current("brief") = brief

        ' The project_date column is typed Date, and the empty string that populate_object stores
        ' for DBNull would not convert. Any text that IsDate rejects is therefore turned back into
        ' DBNull.
        If IsDate(project_date) Then
            dr_your_projects_current("project_date") = project_date
        Else
            dr_your_projects_current("project_date") = DBNull.Value
        End If

        dr_your_projects_current("lock_user_id") = lock_user_id

        If IsDate(lock_timestamp) Then
            dr_your_projects_current("lock_timestamp") = lock_timestamp
        Else
            dr_your_projects_current("lock_timestamp") = DBNull.Value
        End If

        dt_your_projects.Rows.Add(dr_your_projects_current)

        audit_dataset.Tables.Add(dt_your_projects)

    End Sub

#End Region

#Region "Save object Data"

    ''' <summary>
    ''' A table with zero rows or with more than one row is ignored silently, and no field is
    ''' touched. project_date and lock_timestamp become String.Empty when DBNull, while the integer
    ''' columns and brief are assigned directly.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)

        If dt_single_record.Rows.Count <> 1 Then
            Exit Sub
        End If

        Dim dr As DataRow
        dr = dt_single_record.Rows(0)

        redundant_record = dr("redundant_record")

        ID = dr("ID")
        active = dr("active")
        retailer_id = dr("retailer_id")
        project_type = dr("project_type")
        brief = dr("brief")

        If IsDBNull(dr("project_date")) Then
            project_date = String.Empty
        Else
            project_date = dr("project_date")
        End If

        If IsDBNull(dr("lock_timestamp")) Then
            lock_timestamp = String.Empty
        Else
            lock_timestamp = dr("lock_timestamp")
        End If

        lock_user_id = dr("lock_user_id")

        '------------

        If IsDBNull(dr("retailer_name")) And IsDBNull(dr("retailer_trading_name")) Then
            ' A non-blank trading name takes precedence over retailer_name. For example, trading
            ' name "  " with retailer_name "Smith Ltd" gives "Smith Ltd". VB's And evaluates both
            ' sides, but ToString on DBNull yields "", so the Trim check does not throw.
            retailer_name = String.Empty

        ElseIf Not IsDBNull(dr("retailer_trading_name")) And dr("retailer_trading_name").ToString.Trim.Length <> 0 Then
            retailer_name = dr("retailer_trading_name")
        Else
            ' Also covers retailer_name being DBNull while the trading name is blank, because
            ' ToString then gives "".
            retailer_name = dr("retailer_name").ToString
        End If

        If IsDBNull(dr("retailer_location")) Then
            retailer_location = String.Empty
        Else
            retailer_location = dr("retailer_location")
        End If

        '------------

    End Sub

#End Region

#Region "Save object Data"

    ''' <summary>
    ''' Returns databutler's result unchanged. get_temp_record_id treats that value as the id of a
    ''' newly created record.
    ''' </summary>
    Public Function Save() As Integer

        Return databutler.save_your_project(Me)

    End Function

#End Region

#Region "Convert to Readable specific"

#Region "Dyamic Title"

    ''' <summary>
    ''' Builds "range list for retailer" from the distinct active public current ranges of this
    ''' project's active products, and records the range ids in range_id_csv. If the project has no
    ''' active products, it falls back to the project type text.
    ''' </summary>
    Public Sub build_dynamic_title()
        Dim my_dynamic_title As String = ""
        Dim my_range_id_csv As String = ""

        Dim your_project_product_data_class_collection As New your_project_product_collection

        your_project_product_data_class_collection.get_active_your_project_products_by_your_project_id(ID)

        If your_project_product_data_class_collection.Count <> 0 Then

            Dim my_product_id_csv As String

            my_product_id_csv = ""
            For Each yk_item As your_project_product In your_project_product_data_class_collection
                ' The comma is added only after the first id, so ids 4, 9 and 12 join as "4,9,12".
                If my_product_id_csv.Trim.Length <> 0 Then my_product_id_csv += ","
                my_product_id_csv &= yk_item.product_id
            Next

            Dim product_collection As New range_collection
            Dim dt_product_range As New DataTable

            dt_product_range = product_collection.get_active_public_current_ranges_by_product_id_csv_dt(my_product_id_csv)

            ' Ranges are sorted by name through DefaultView, so the title order does not depend on
            ' the order rows come back.
            dt_product_range.DefaultView.Sort = "range_name ASC"
            dt_product_range = dt_product_range.DefaultView.ToTable

            For Each item As DataRow In dt_product_range.Rows
                If my_dynamic_title.Trim.Length <> 0 Then my_dynamic_title += ","
                my_dynamic_title += item("range_name").ToString.Trim

                If my_range_id_csv.Trim.Length <> 0 Then my_range_id_csv += ","
                my_range_id_csv += item("id").ToString.Trim

            Next

            Dim index_additional As Integer

            ' The last comma becomes " and " before the other commas are widened. For example,
            ' "Alpha,Beta,Gamma" becomes "Alpha,Beta and Gamma", then "Alpha, Beta and Gamma". A
            ' single range has no comma and stays as it is.
            index_additional = my_dynamic_title.LastIndexOf(",")

            If index_additional >= 0 Then

                my_dynamic_title = my_dynamic_title.Substring(0, index_additional) & " and " & my_dynamic_title.Substring(index_additional + 1)

            End If

            my_dynamic_title = Replace(my_dynamic_title, ",", ", ")
        Else
            ' With no active products, range_id_csv ends up empty. project_type 1 gives "Kitchen
            ' for …", and an unknown type gives " for …".
            my_dynamic_title = my_readable_project_type
        End If

        ' An empty retailer_name still leaves the trailing " for " in the title.
        my_dynamic_title += " for " & retailer_name

        dynamic_title = my_dynamic_title
        range_id_csv = my_range_id_csv

    End Sub

    ''' <summary>
    ''' Builds "[finish] [finish type] ranges project-type" followed by a location or retailer
    ''' suffix chosen by title_type, using SEO phrases instead of range names. The finish type and
    ''' finish words are added only while the title still describes a single range.
    ''' </summary>
    Public Sub build_dynamic_SEO_title(ByVal title_type As Integer)
        Dim my_dynamic_title As String = ""
        Dim my_range_id_csv As String = ""
        ' This flag stays True only while the title is narrow enough to add more detail. More than
        ' one range row clears it before finish types are looked up, and a finish_type_collection
        ' Count above 1 clears it before finishes are looked up.
        Dim flag_suppress_bool As Boolean = True

        Dim your_project_product_data_class_collection As New your_project_product_collection

        your_project_product_data_class_collection.get_active_your_project_products_by_your_project_id(ID)

        If your_project_product_data_class_collection.Count <> 0 Then

            Dim my_product_id_csv As String

            my_product_id_csv = ""
            For Each yk_item As your_project_product In your_project_product_data_class_collection
                If my_product_id_csv.Trim.Length <> 0 Then my_product_id_csv += ","
                my_product_id_csv &= yk_item.product_id
            Next

            Dim product_collection As New range_collection
            Dim dt_product_range As New DataTable

            dt_product_range = product_collection.get_distinct_ranges_by_product_id_csv_dt(my_product_id_csv)

            dt_product_range.DefaultView.Sort = "SEO_phrase ASC"
            dt_product_range = dt_product_range.DefaultView.ToTable

            For Each item As DataRow In dt_product_range.Rows
                If my_dynamic_title.Trim.Length <> 0 Then my_dynamic_title += ","
                my_dynamic_title += item("SEO_phrase").ToString.Trim

                If my_range_id_csv.Trim.Length <> 0 Then my_range_id_csv += ","
                my_range_id_csv += item("id").ToString.Trim

            Next

            Dim index_additional As Integer

            index_additional = my_dynamic_title.LastIndexOf(",")

            If index_additional >= 0 Then

                my_dynamic_title = my_dynamic_title.Substring(0, index_additional) & " and " & my_dynamic_title.Substring(index_additional + 1)

            End If

            my_dynamic_title = Replace(my_dynamic_title, ",", ", ")

            ' This test counts range rows. A single range, or none, lets the finish-type phrases
            ' be prepended.
            If dt_product_range.Rows.Count > 1 Then flag_suppress_bool = False

            If flag_suppress_bool Then
                Dim finish_type_collection As New finish_type_collection
                Dim dt_product_finish_type As New DataTable

                dt_product_finish_type = finish_type_collection.get_distinct_finish_types_by_products_id_csv_dt(my_product_id_csv)
                dt_product_finish_type.DefaultView.Sort = "SEO_phrase ASC"
                dt_product_finish_type = dt_product_finish_type.DefaultView.ToTable

                Dim my_product_finish_type_title As String = ""
                For Each item As DataRow In dt_product_finish_type.Rows
                    If my_product_finish_type_title.Trim.Length <> 0 Then my_product_finish_type_title += ","
                    my_product_finish_type_title += item("SEO_phrase").ToString.Trim

                Next

                Dim index_finish_type_additional As Integer

                index_finish_type_additional = my_product_finish_type_title.LastIndexOf(",")

                If index_finish_type_additional >= 0 Then

                    my_product_finish_type_title = my_product_finish_type_title.Substring(0, index_finish_type_additional) & " and " & my_product_finish_type_title.Substring(index_finish_type_additional + 1)

                End If

                my_product_finish_type_title = Replace(my_product_finish_type_title, ",", ", ")

                ' Finish types go before the range phrases. For example, "Painted" with range
                ' "Shaker" gives "Painted Shaker".
                my_dynamic_title = my_product_finish_type_title & " " & my_dynamic_title

                ' This test reads the collection object's Count, not the rows of
                ' dt_product_finish_type.
                If finish_type_collection.Count > 1 Then flag_suppress_bool = False

            End If


            If flag_suppress_bool Then
                Dim finish_collection As New finish_collection
                Dim dt_product_finish As New DataTable

                dt_product_finish = finish_collection.get_distinct_finishes_by_products_id_csv_dt(my_product_id_csv)
                dt_product_finish.DefaultView.Sort = "SEO_phrase ASC"
                dt_product_finish = dt_product_finish.DefaultView.ToTable

                Dim my_product_finish_title As String = ""
                For Each item As DataRow In dt_product_finish.Rows
                    If my_product_finish_title.Trim.Length <> 0 Then my_product_finish_title += ","
                    my_product_finish_title += item("SEO_phrase").ToString.Trim

                Next

                Dim index_finish_additional As Integer

                index_finish_additional = my_product_finish_title.LastIndexOf(",")

                If index_finish_additional >= 0 Then

                    my_product_finish_title = my_product_finish_title.Substring(0, index_finish_additional) & " and " & my_product_finish_title.Substring(index_finish_additional + 1)

                End If

                my_product_finish_title = Replace(my_product_finish_title, ",", ", ")

                ' Finishes go in front of everything built so far. Continuing the example, "White"
                ' gives "White Painted Shaker".
                my_dynamic_title = my_product_finish_title & " " & my_dynamic_title

            End If

        Else
            my_dynamic_title = ""

        End If

        ' The type is lowercased and surrounded by spaces. An empty range part gives " kitchen ",
        ' which the Trim below cleans up.
        my_dynamic_title = my_dynamic_title & " " & LCase(my_readable_project_type) & " "
        ' Any title_type other than 1 or 2 adds no suffix. The trailing space is then removed by
        ' the Trim.
        Select Case title_type
            Case 1
                my_dynamic_title = my_dynamic_title & "in " & retailer_location
            Case 2
                my_dynamic_title = my_dynamic_title & "by " & retailer_name
        End Select

        my_dynamic_title = my_dynamic_title.Trim

        ' Only the first character is uppercased. For example, "white painted shaker kitchen in
        ' Leeds" becomes "White painted shaker kitchen in Leeds", and with no products "kitchen in
        ' Leeds" becomes "Kitchen in Leeds".
        my_dynamic_title = UCase(Left(my_dynamic_title, 1)) & Mid(my_dynamic_title, 2)

        dynamic_SEO_title = my_dynamic_title
        range_id_csv = my_range_id_csv

    End Sub

    ''' <summary>
    ''' Maps project_type to its label: 1 gives "Kitchen", 2 gives "Bathroom", and any other value
    ''' gives "".
    ''' </summary>
    Public Function my_readable_project_type() As String
        Dim my_type_string As String
        Select Case project_type
            Case 1
                my_type_string = "Kitchen"
            Case 2
                my_type_string = "Bathroom"
            Case Else
                my_type_string = ""
        End Select

        my_readable_project_type = my_type_string

    End Function

#End Region

#End Region

#Region "temp record code"

    ''' <summary>
    ''' Returns the id of a placeholder record that is locked to edit_user_id. It reuses an expired
    ''' unused record when databutler returns exactly one, and otherwise saves a new blank inactive
    ''' one.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer

        Dim target_temp_record_id As Integer = 0

        ' i should check if there is an expired record ... if the record deleter has done its job - i can reuse it every time...
        Dim dt As DataTable = databutler.get_expired_unused_your_project_record

        populate_object(dt)

        ' This relies on ID still being 0 when populate_object ignored an empty result, which
        ' holds for a fresh instance. On a reused instance, the earlier ID would take this branch
        ' instead.
        If ID <> 0 Then


            ' The timestamp is written in sortable "yyyy-MM-dd HH:mm:ss" form.
            ' request_edit_record_lock later reads it back with CDate to measure the lock's age.
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            Me.Save()

            target_temp_record_id = ID

        Else

            Me.redundant_record = 0
            Me.active = cSNC_ACTIVE_STATES.inactive
            Me.project_type = 0
            Me.retailer_id = 0
            Me.brief = ""
            Me.project_date = ""

            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id

            ' In this branch the id comes from save_your_project's return value, because the
            ' object itself still holds no ID.
            target_temp_record_id = databutler.save_your_project(Me)

        End If

        Return target_temp_record_id

    End Function

#End Region

#Region "Record Control"

    ''' <summary>
    ''' Tries to give edit_user_id the lock on target_record_id and returns three strings: the
    ''' numeric lock result, a timestamp, and a user id. A free lock, an expired lock held by
    ''' someone else, or the caller's own lock is taken and saved, while a fresh foreign lock is
    ''' refused.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()

        Dim my_lock_user_id As Integer = 0
        Dim my_lock_timestamp_out As String = String.Empty
        Dim lock_result As Integer = 0

        Dim dt As DataTable = databutler.get_your_project_by_id(target_record_id)
        populate_object(dt)

        If ID <> 0 Then

            ' A lock_user_id of 0 means nobody holds the lock. In that case the caller's timestamp
            ' is stored and empty outputs are returned.
            If lock_user_id = 0 Then
                'MY current

                lock_timestamp = my_lock_timestamp
                lock_user_id = edit_user_id

                Save()

                lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                my_lock_timestamp_out = ""
                my_lock_user_id = 0

            Else

                If lock_user_id <> edit_user_id Then
                    ' is someone else's .. is it too old?

                    Dim lock_time_interval_seconds As Integer

                    ' The expiry window is the application's "auto_logout_interval" in minutes,
                    ' converted to seconds. For example, 20 gives 1200, so a lock older than 1200
                    ' seconds is taken over.
                    lock_time_interval_seconds = CInt(HttpContext.Current.Application("auto_logout_interval")) * 60

                    ' The lock's age is measured from the stored lock_timestamp to the server's
                    ' current time, in whole seconds.
                    If CInt(DateDiff(DateInterval.Second, CDate(lock_timestamp), Now)) > lock_time_interval_seconds Then

                        lock_timestamp = my_lock_timestamp
                        lock_user_id = edit_user_id

                        Save()

                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        my_lock_timestamp_out = ""
                        my_lock_user_id = 0

                    Else
                        'Aye not yet... answer no.
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked

                    End If

                Else
                    'Mine already

                    lock_timestamp = my_lock_timestamp
                    lock_user_id = edit_user_id

                    Save()

                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    my_lock_timestamp_out = ""
                    my_lock_user_id = 0
                End If

                ' This runs after both inner branches. Whenever the record already had a holder,
                ' the outputs report the lock now stored, whether the caller just took it or
                ' another user keeps it.
                my_lock_timestamp_out = lock_timestamp
                my_lock_user_id = lock_user_id

            End If

        Else
            'Does not exist... odd = it is being deleted or something

            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            my_lock_timestamp_out = ""
            my_lock_user_id = 0

        End If

        Dim return_array() As String

        ' ReDim with an upper bound of 2 gives three slots: result, timestamp and user id.
        ReDim return_array(2)
        return_array(0) = lock_result.ToString
        return_array(1) = my_lock_timestamp_out
        return_array(2) = my_lock_user_id.ToString

        Return return_array

    End Function

    ''' <summary>
    ''' Works only through databutler with the given arguments and does not read this instance's
    ''' fields. target_lock_timestamp defaults to Nothing.
    ''' </summary>
    Public Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        'fingers crossed - does not need an instance
        databutler.your_project_unlock_all_session_records(target_user_id, target_lock_timestamp)

    End Sub

#End Region

End Class
