' Loads, holds, saves and locks one retailer display record, with every database call going
' through databutler. A record is read as a DataTable, and populate_object copies its single row
' into the properties. Save writes the whole object back, and refresh_audit_dataset captures the
' core columns as a one-row DataSet. get_temp_record_id and request_edit_record_lock decide who
' may edit a record through lock_user_id and lock_timestamp, which they set on this instance and
' then persist with Save. Every loading method overwrites this instance's own fields, so one
' object is reused across calls rather than returned.
Imports System.Web
Public Class retailer_display


#Region "Fields"

    Protected _ID As Integer
    Protected _active As Integer
    Protected _sydavia_display_id As Int64
    Protected _retailer_id As Integer
    Protected _product_id As Integer
    Protected _audit_dataset As DataSet

    ''' <summary>
    ''' The descriptive lookup fields below are filled by populate_object from nullable columns and
    ''' are not copied into the audit dataset.
    ''' </summary>
    Protected _collection_id As Integer
    Protected _collection_name As String
    Protected _range_id As Integer
    Protected _range_name As String
    Protected _finish_id As Integer
    Protected _finish_name As String
    Protected _finish_type_id As Integer
    Protected _finish_type_name As String
    Protected _readable_retailer_display_active As String

#End Region

#Region "Properties"

    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Public Property active As Integer
        Get
            Return _active
        End Get
        Set(ByVal value As Integer)
            _active = value
        End Set
    End Property

    Public Property sydavia_display_id As Int64
        Get
            Return _sydavia_display_id
        End Get
        Set(ByVal value As Int64)
            _sydavia_display_id = value
        End Set
    End Property

    Public Property retailer_id As Integer
        Get
            Return _retailer_id
        End Get
        Set(ByVal value As Integer)
            _retailer_id = value
        End Set
    End Property

    Public Property product_id As Integer
        Get
            Return _product_id
        End Get
        Set(ByVal value As Integer)
            _product_id = value
        End Set
    End Property

    Public Property collection_id As Integer
        Get
            Return _collection_id
        End Get
        Set(ByVal value As Integer)
            _collection_id = value
        End Set
    End Property

    Public Property collection_name As String
        Get
            Return _collection_name
        End Get
        Set(ByVal value As String)
            _collection_name = value
        End Set
    End Property

    Public Property range_id As Integer
        Get
            Return _range_id
        End Get
        Set(ByVal value As Integer)
            _range_id = value
        End Set
    End Property

    Public Property range_name As String
        Get
            Return _range_name
        End Get
        Set(ByVal value As String)
            _range_name = value
        End Set
    End Property

    Public Property finish_id As Integer
        Get
            Return _finish_id
        End Get
        Set(ByVal value As Integer)
            _finish_id = value
        End Set
    End Property

    Public Property finish_name As String
        Get
            Return _finish_name
        End Get
        Set(ByVal value As String)
            _finish_name = value
        End Set
    End Property

    Public Property finish_type_id As Integer
        Get
            Return _finish_type_id
        End Get
        Set(ByVal value As Integer)
            _finish_type_id = value
        End Set
    End Property

    Public Property finish_type_name As String
        Get
            Return _finish_type_name
        End Get
        Set(ByVal value As String)
            _finish_type_name = value
        End Set
    End Property

    Public Property readable_retailer_display_active As String
        Get
            Return _readable_retailer_display_active
        End Get
        Set(ByVal value As String)
            _readable_retailer_display_active = value
        End Set
    End Property

    Public Property audit_dataset As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal value As DataSet)
            _audit_dataset = value
        End Set
    End Property


#End Region

#Region "Admin variables"

    ''' <summary>
    ''' Names the admin form control used to edit this kind of record.
    ''' </summary>
    Public ReadOnly Property edit_control As String
        Get
            Return "admin_retailer_display_form.ascx"
        End Get
    End Property

    Private _list_title As String = "Displays"
    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            ' The setter discards the assigned value and always stores "Displays", so the title
            ' cannot be changed.
            _list_title = "Displays"
        End Set
    End Property

    ''' <summary>
    ''' Kept as text: populate_object stores an empty string when the column is null, while the lock
    ''' methods store "yyyy-MM-dd HH:mm:ss" or a caller-supplied value.
    ''' </summary>
    Private _lock_timestamp As String
    Public Property lock_timestamp As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal value As String)
            _lock_timestamp = value
        End Set
    End Property

    Private _lock_user_id As Integer
    ''' <summary>
    ''' A value of 0 means nobody holds the lock, which is what request_edit_record_lock tests for.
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

#Region "Methods"

    ''' <summary>
    ''' Leaves every field at its default (ID 0), which the temp-record and lookup methods rely on
    ''' to detect that no row was loaded.
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' If no single row matches, populate_object changes nothing and ID stays 0.
    ''' </summary>
    Public Sub New(ByVal retailer_display_id As Integer, Optional audit_mode As Boolean = False)
        ' creates instance of existing retailer display from known id
        Dim dt_object As DataTable
        dt_object = databutler.get_retailer_display_by_id(retailer_display_id)
        populate_object(dt_object)
        ' The snapshot is taken after population, so it reflects the values just loaded.
        If audit_mode = True Then
            refresh_audit_dataset()
        End If
    End Sub

    ''' <summary>
    ''' Overwrites this instance only when exactly one row comes back; otherwise the earlier values
    ''' remain.
    ''' </summary>
    Public Sub get_retailer_display_by_retailer_id_product_id(ByVal retailer_id As Integer, ByVal product_id As Integer)
        Dim dt_object As DataTable
        dt_object = databutler.get_retailer_display_by_retailer_id_product_id(retailer_id, product_id)
        populate_object(dt_object)
    End Sub


    Public Sub refresh_audit_dataset()

        ' Each call replaces any previous snapshot rather than appending to it.
        audit_dataset = New DataSet("Retailer Display")
        Dim dt As DataTable = New DataTable("retailer_displays")
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("active", GetType(Integer))
        dt.Columns.Add("sydavia_display_id", GetType(Int64))
        dt.Columns.Add("retailer_id", GetType(Integer))
        dt.Columns.Add("product_id", GetType(Integer))
        ' The column is typed DateTime while the property is a string, hence the IsDate test
        ' below.
        dt.Columns.Add("lock_timestamp", GetType(DateTime))
        dt.Columns.Add("lock_user_id", GetType(Integer))
        Dim dr As DataRow = dt.NewRow

        ' DataTable column lookups ignore case when unambiguous, so "ID" reaches the "id" column.
        dr("ID") = ID
        dr("active") = active
        dr("sydavia_display_id") = sydavia_display_id
        dr("retailer_id") = retailer_id
        dr("product_id") = product_id

        ' An empty or unparseable timestamp, such as the empty string populate_object stores for a
        ' null column, becomes DBNull instead of failing the DateTime column.
        If IsDate(lock_timestamp) Then
            dr("lock_timestamp") = lock_timestamp
        Else
            dr("lock_timestamp") = DBNull.Value
        End If

        dr("lock_user_id") = lock_user_id


        dt.Rows.Add(dr)
        audit_dataset.Tables.Add(dt)

    End Sub

    Public Sub populate_object(ByVal dt_single_record As DataTable)
        ' With zero or several rows nothing is assigned, so callers detect a miss only by ID still
        ' being 0 on a fresh object.
        If dt_single_record.Rows.Count = 1 Then
            Dim dr As DataRow = dt_single_record.Rows(0)
            ' These columns are assigned without DBNull checks, so the row must carry values for
            ' them.
            ID = dr("ID")
            active = dr("active")
            sydavia_display_id = dr("sydavia_display_id")
            retailer_id = dr("retailer_id")
            product_id = dr("product_id")

            If IsDBNull(dr("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                ' The stored value is converted to text implicitly, and request_edit_record_lock
                ' later parses it back with CDate.
                lock_timestamp = dr("lock_timestamp")
            End If


            lock_user_id = dr("lock_user_id")

            ' The lookup columns may be null, for example when a display has no range, so they
            ' fall back to 0 or the empty string.
            If Not IsDBNull(dr("range_id")) Then
                range_id = dr("range_id")
            Else
                range_id = 0
            End If
            If Not IsDBNull(dr("range_name")) Then
                range_name = dr("range_name")
            Else
                range_name = String.Empty
            End If
            If Not IsDBNull(dr("collection_id")) Then
                collection_id = dr("collection_id")
            Else
                collection_id = 0
            End If
            If Not IsDBNull(dr("collection_name")) Then
                collection_name = dr("collection_name")
            Else
                collection_name = String.Empty
            End If
            If Not IsDBNull(dr("finish_id")) Then
                finish_id = dr("finish_id")
            Else
                finish_id = 0
            End If
            If Not IsDBNull(dr("finish_name")) Then
                finish_name = dr("finish_name")
            Else
                finish_name = String.Empty
            End If
            If Not IsDBNull(dr("finish_type_id")) Then
                finish_type_id = dr("finish_type_id")
            Else
                finish_type_id = 0
            End If
            ' Reset first, then filled only when include_in_name equals 1 and a name exists; for
            ' example, include_in_name 0 leaves it empty.
            finish_type_name = String.Empty
            If Not IsDBNull(dr("include_in_name")) Then
                If dr("include_in_name") = 1 Then
                    If Not IsDBNull(dr("finish_type_name")) Then
                        finish_type_name = dr("finish_type_name")
                    End If
                End If
            End If


        End If
    End Sub

    ''' <summary>
    ''' Returns whatever databutler reports; get_temp_record_id uses this value as the new record's
    ''' id.
    ''' </summary>
    Public Function Save() As Integer
        Return databutler.save_retailer_display(Me)
    End Function

    Public Sub delete()
        databutler.delete_retailer_display(ID)
    End Sub

    Public Function retailer_display_product_retailer_duplicate_count(retailer_id As Integer, product_id As Integer, existing_id As Integer) As Integer
        ' Reads duplicate_count from the first row of databutler's result, so that result must
        ' contain at least one row.
        Return databutler.retailer_display_product_retailer_duplicate_count(retailer_id, product_id, existing_id).Rows(0).Item("duplicate_count")
    End Function

    ''' <summary>
    ''' Returns a record id for a new edit, reusing a record databutler reports as expired and
    ''' unused, or else inserting a blank one.
    ''' </summary>
    Public Function get_temp_record_id(edit_user_id As Integer) As Integer
        Dim showrecID As Integer = 0

        Dim dt_object As DataTable
        dt_object = databutler.get_expired_unused_retailer_display_record()
        populate_object(dt_object)

        ' A nonzero ID means a reusable record was loaded; it is claimed by stamping the lock with
        ' this user and saving it.
        If ID <> 0 Then
            ' The sortable "yyyy-MM-dd HH:mm:ss" format keeps the value readable by IsDate and
            ' CDate later.
            lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            Save()
            showrecID = ID
        Else
            ' No reusable row exists, so an inactive placeholder with zeroed links is inserted,
            ' already locked to this user; ID itself is not updated from the returned id.
            active = cSNC_ACTIVE_STATES.inactive
            sydavia_display_id = 0
            retailer_id = 0
            product_id = 0
            lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            showrecID = databutler.save_retailer_display(Me)
        End If

        Return showrecID
    End Function

    ''' <summary>
    ''' Returns three strings: the result code, then the lock timestamp and user id reported to the
    ''' caller.
    ''' </summary>
    Public Function request_edit_record_lock(edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()
        Dim lockUserID As Integer = 0
        Dim lockTimestamp As String = String.Empty

        Dim result_code_param As Integer = 0

        Dim dt_object As DataTable
        dt_object = databutler.get_retailer_display_by_id(target_record_id)
        populate_object(dt_object)

        ' An ID of 0 after loading means no single matching row was found.
        If ID <> 0 Then
            ' The record is free, so this user takes the lock and the reported holder stays empty
            ' and "0".
            If lock_user_id = 0 Then
                lock_timestamp = my_lock_timestamp
                lock_user_id = edit_user_id
                Save()
                result_code_param = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                lockTimestamp = ""
                lockUserID = 0
            Else
                If lock_user_id <> edit_user_id Then
                    ' The timeout comes from the application setting auto_logout_interval in
                    ' minutes; for example, 20 gives 1200 seconds.
                    Dim lockTimeOutSecondsI As Integer = (CInt(HttpContext.Current.Application("auto_logout_interval")) * 60)

                    ' Another user's lock is taken over only once it is older than the timeout;
                    ' for example, a lock from 10:00 checked at 10:25 with a 20-minute interval
                    ' gives 1500 > 1200, so the request succeeds.
                    If CInt(DateDiff(DateInterval.Second, CDate(lock_timestamp), Now())) > lockTimeOutSecondsI Then 'lock expired
                        lock_timestamp = my_lock_timestamp
                        lock_user_id = edit_user_id
                        Save()
                        result_code_param = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        lockTimestamp = ""
                        lockUserID = 0
                    Else
                        result_code_param = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    ' The same user is re-requesting, so the lock is refreshed with the new
                    ' timestamp.
                    lock_timestamp = my_lock_timestamp
                    lock_user_id = edit_user_id
                    Save()
                    result_code_param = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    lockTimestamp = ""
                    lockUserID = 0
                End If

                ' Every already-locked path reports the current holder: the requester after a
                ' success, or the other user when the result is locked; for example, user 5
                ' blocked by user 7 receives {locked, 7's timestamp, "7"}.
                lockTimestamp = lock_timestamp
                lockUserID = lock_user_id
            End If
        Else
            result_code_param = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            lockTimestamp = ""
            lockUserID = 0
        End If

        ' Assigning to the function name sets the return value.
        request_edit_record_lock = {result_code_param.ToString, lockTimestamp, lockUserID.ToString}

    End Function

    Public Sub update_retailer_display_retailer_id(ByVal new_retailer_id As Integer)
        ' Changes only the stored retailer_id for this ID; the in-memory retailer_id keeps its old
        ' value.
        databutler.update_retailer_display_retailer_id(Me.ID, new_retailer_id)
    End Sub

#End Region

End Class
