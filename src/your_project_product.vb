' Holds one row linking a product to your_project, together with descriptive range, collection and
' finish fields, and moves it to and from the database through databutler. populate_object fills
' the properties from a single-row table, and refresh_audit_dataset snapshots the stored fields.
' Duplicate counting and the retailer update are thin calls to databutler. Editing follows the
' same pattern as the fader image class: get_temp_record_id hands out a recycled or new
' placeholder row locked to the user, and request_edit_record_lock decides whether a user may take
' or keep the lock on an existing row.
Imports System.Web
Public Class your_project_product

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


    Protected _product_id As Integer
    Public Property product_id As Integer
        Get
            Return _product_id
        End Get
        Set(ByVal value As Integer)
            _product_id = value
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
    ''' The collection, range and finish fields are read by populate_object, with 0 or an empty
    ''' string for database nulls, but are not written to the audit snapshot.
    ''' </summary>
    Protected _collection_id As Integer
    Public Property collection_id As Integer
        Get
            Return _collection_id
        End Get
        Set(ByVal value As Integer)
            _collection_id = value
        End Set
    End Property

    Protected _collection_name As String
    Public Property collection_name As String
        Get
            Return _collection_name
        End Get
        Set(ByVal value As String)
            _collection_name = value
        End Set
    End Property
    Protected _range_id As Integer
    Public Property range_id As Integer
        Get
            Return _range_id
        End Get
        Set(ByVal value As Integer)
            _range_id = value
        End Set
    End Property

    Protected _range_name As String
    Public Property range_name As String
        Get
            Return _range_name
        End Get
        Set(ByVal value As String)
            _range_name = value
        End Set
    End Property
    Protected _finish_id As Integer
    Public Property finish_id As Integer
        Get
            Return _finish_id
        End Get
        Set(ByVal value As Integer)
            _finish_id = value
        End Set
    End Property

    Protected _finish_name As String
    Public Property finish_name As String
        Get
            Return _finish_name
        End Get
        Set(ByVal value As String)
            _finish_name = value
        End Set
    End Property
    Protected _finish_type_id As Integer
    Public Property finish_type_id As Integer
        Get
            Return _finish_type_id
        End Get
        Set(ByVal value As Integer)
            _finish_type_id = value
        End Set
    End Property

    Protected _finish_type_name As String
    Public Property finish_type_name As String
        Get
            Return _finish_type_name
        End Get
        Set(ByVal value As String)
            _finish_type_name = value
        End Set
    End Property

    Protected _readable_your_project_product_active As String
    Public Property readable_your_project_product_active As String
        Get
            Return _readable_your_project_product_active
        End Get
        Set(value As String)
            _readable_your_project_product_active = value
        End Set
    End Property


    Public ReadOnly Property edit_control As String
        Get
            Return "admin_your_project_product_form.ascx"
        End Get
    End Property


    Private _list_title As String
    ''' <summary>
    ''' Any assignment stores the fixed text Products; the value passed in has no effect.
    ''' </summary>
    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            _list_title = "Products"
        End Set
    End Property

#End Region

#Region "EditState"

    'properties used for edit state
    Private _lock_timestamp As String
    ''' <summary>
    ''' Kept as text so an empty string can stand for no lock time; IsDate and CDate turn it back
    ''' into a date.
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
    ''' Zero is treated as unlocked by request_edit_record_lock.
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

    Public Sub New()
        _list_title = "Products"
    End Sub

    ''' <summary>
    ''' If the lookup yields no row or several, populate_object leaves every property at its
    ''' default, so ID stays 0.
    ''' </summary>
    Public Sub New(your_project_product_id As Integer, Optional audit_mode As Boolean = False)
        _list_title = "Products"
        Dim dt_single_record As DataTable = databutler.get_your_project_product_by_id(your_project_product_id)
        populate_object(dt_single_record)

        If audit_mode = True Then
            refresh_audit_dataset()
        End If
    End Sub


    ''' <summary>
    ''' Copies the row only when the table has exactly one. Each descriptive column is checked for
    ''' null and falls back to 0 or an empty string, and lock_timestamp becomes empty for null. ID,
    ''' active, your_project_id, product_id and lock_user_id are assigned directly.
    ''' </summary>
    Public Sub populate_object(dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim dr As DataRow = dt_single_record.Rows(0)
            ID = dr("ID")
            active = dr("active")
            your_project_id = dr("your_project_id")
            product_id = dr("product_id")
            If IsDBNull(dr("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                lock_timestamp = dr("lock_timestamp")
            End If
            lock_user_id = dr("lock_user_id")
            If IsDBNull(dr("range_id")) = False Then
                range_id = dr("range_id")
            Else
                range_id = 0
            End If
            If IsDBNull(dr("range_name")) = False Then
                range_name = dr("range_name")
            Else
                range_name = String.Empty
            End If
            If IsDBNull(dr("collection_id")) = False Then
                collection_id = dr("collection_id")
            Else
                collection_id = 0
            End If
            If IsDBNull(dr("collection_name")) = False Then
                collection_name = dr("collection_name")
            Else
                collection_name = String.Empty
            End If
            If IsDBNull(dr("finish_id")) = False Then
                finish_id = dr("finish_id")
            Else
                finish_id = 0
            End If
            If IsDBNull(dr("finish_name")) = False Then
                finish_name = dr("finish_name")
            Else
                finish_name = String.Empty
            End If
            If IsDBNull(dr("finish_type_id")) = False Then
                finish_type_id = dr("finish_type_id")
            Else
                finish_type_id = 0
            End If
            ' Reset first so a reload never keeps an older name. The name is copied only when
            ' include_in_name is non-null and equal to 1 and finish_type_name is non-null; for
            ' example include_in_name 0 leaves it empty.
            finish_type_name = String.Empty
            If IsDBNull(dr("include_in_name")) = False Then
                If dr("include_in_name") = 1 Then
                    If IsDBNull(dr("finish_type_name")) = False Then
                        finish_type_name = dr("finish_type_name")
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds a new one-table, one-row snapshot of the stored fields only, leaving out the
    ''' descriptive names. The lock_timestamp column is a DateTime, so text that fails IsDate, such
    ''' as the empty string from a null, goes in as DBNull.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        '-- New audit dataset
        audit_dataset = New DataSet("your_project Product")
        Dim audit_dt As DataTable = New DataTable("your_project_products")
        'POPULATE NEW AUDIT row
        'create columns for audit datatable
        audit_dt.Columns.Add("id", GetType(Int32))
        audit_dt.Columns.Add("active", GetType(Int32))
        audit_dt.Columns.Add("your_project_id", GetType(Int32))
        audit_dt.Columns.Add("product_id", GetType(Int32))
        audit_dt.Columns.Add("lock_timestamp", GetType(DateTime))
        audit_dt.Columns.Add("lock_user_id", GetType(Int32))
        Dim dr As DataRow

        dr = audit_dt.NewRow()
        ' Written through ID although the column was added as id; DataRow finds it because column
        ' lookup falls back to ignoring case.
        dr("ID") = ID
        dr("active") = active
        dr("your_project_id") = your_project_id
        dr("product_id") = product_id
        If IsDate(lock_timestamp) Then
            dr("lock_timestamp") = lock_timestamp
        Else
            dr("lock_timestamp") = DBNull.Value
        End If
        dr("lock_user_id") = lock_user_id

        audit_dt.Rows.Add(dr)
        audit_dataset.Tables.Add(audit_dt)
    End Sub

    Public Function Save() As Integer
        Return databutler.save_your_project_product(Me)
    End Function

    Public Sub delete()
        databutler.delete_your_project_product(ID)
    End Sub

    ''' <summary>
    ''' Passes the three IDs to databutler and reads duplicate_count from the first row of the
    ''' result, so the query must return at least one row or Rows(0) throws.
    ''' </summary>
    Public Function your_project_product_duplicate_count(your_project_id As Integer, product_id As Integer, existing_id As Integer) As Integer
        Dim dt_product_count As DataTable = databutler.your_project_product_duplicate_count(your_project_id, product_id, existing_id)
        Dim product_counter As Integer = CInt(dt_product_count.Rows(0).Item("duplicate_count"))
        Return product_counter
    End Function

#Region "EditState"
    ''' <summary>
    ''' Returns the ID of a placeholder row locked to edit_user_id. An expired unused row is reused
    ''' if populate_object finds one; otherwise this object is reset to an inactive row with
    ''' your_project_id and product_id 0 and saved, and the save result is returned. Relies on ID
    ''' being 0 beforehand, since a failed lookup leaves it unchanged.
    ''' </summary>
    Public Function get_temp_record_id(edit_user_id As Integer) As Integer
        Dim response As Integer = 0
        Dim temp_data_class = databutler.get_expired_unused_your_project_product_record()
        populate_object(temp_data_class)

        If ID <> 0 Then
            'temp record is available for use.  Update it with temp data for this item
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            Me.Save()
            response = ID
        Else
            ' temp record not available for use.  Create a new record
            active = cSNC_ACTIVE_STATES.inactive
            your_project_id = 0
            product_id = 0
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            response = databutler.save_your_project_product(Me)
        End If
        Return response
    End Function

    ''' <summary>
    ''' Grants the lock, writing my_lock_timestamp and edit_user_id and saving, when the row is
    ''' unlocked, already held by edit_user_id, or held by someone else for longer than
    ''' auto_logout_interval minutes. Returns the result code, a timestamp and a user ID as strings,
    ''' with not_found when populate_object loaded nothing.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()
        Dim lock_user_id_var As Integer = 0
        Dim lock_timestamp_var As String = String.Empty
        Dim response As Integer = 0

        Dim temp_data_class = databutler.get_your_project_product_by_id(target_record_id)
        populate_object(temp_data_class)

        If ID <> 0 Then
            ' An unlocked row is claimed at once, and the reply carries an empty timestamp and
            ' user 0.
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
                    Dim auto_logout_interval_in_seconds = (CType(HttpContext.Current.Application("auto_logout_interval"), Integer) * 60)
                    ' A lock stamped 16 minutes ago is 960 seconds old, over 900, so it is taken
                    ' over; at 10 minutes it is 600 and the result is locked. CDate requires the
                    ' stored timestamp to parse as a date.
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
                ' After any branch for a locked row, the reply reports the lock now on the object:
                ' the requester's after success, the current holder's when locked.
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
    ''' <summary>
    ''' Sends this record's ID with the new retailer ID to databutler; the object's own fields are
    ''' not changed.
    ''' </summary>
    Public Sub update_retailer_display_retailer_id(new_retailer_id As Integer)
        databutler.update_retailer_display_retailer_id(Me.ID, new_retailer_id)
    End Sub

#End Region

End Class
