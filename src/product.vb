' Represents one product record, identified in the data by a range_id and a finish_id, and moves
' it between the database and the editing screens through databutler queries. Loading always goes
' through populate_object. It copies a single-row DataTable into the fields, gives nullable joined
' columns empty defaults and builds finish_rgb. The constructors, get_product_by_range_finish,
' get_temp_record_id and request_edit_record_lock all rely on it. Save and delete pass the
' instance or its ID back to databutler. Editing is coordinated through lock_user_id and
' lock_timestamp, which the locking methods set and save, and refresh_audit_dataset copies the
' stored columns into a DataSet for the audit log.
Imports System.Web
Imports Sydavia.databutler

Public Class product
    ''' <summary>
    ''' Stays 0 unless populate_object finds exactly one row, which is how get_temp_record_id and
    ''' request_edit_record_lock tell a found record from a missing one on a fresh object.
    ''' </summary>
    Protected _ID As Integer
    ''' <summary>
    ''' product_collection.get_all_index_items_dt shows 1 as Active and every other value as
    ''' Inactive; get_temp_record_id stores cSNC_ACTIVE_STATES.inactive for a new placeholder
    ''' record.
    ''' </summary>
    Protected _active As Integer
    Protected _public_item As Integer
    Protected _range_id As Integer
    Protected _finish_id As Integer
    Protected _stock As Integer
    Protected _seasonal_finish As Integer
    Protected _new_finish As Integer
    Protected _sample_door As Integer
    Protected _sample_door_image_filename As String
    Protected _audit_dataset As DataSet

    ''' <summary>
    ''' The fields from here to _full_name_and_type are filled from joined columns by
    ''' populate_object and are not written into the audit snapshot.
    ''' </summary>
    Protected _range_name As String
    Protected _range_code As String

    Protected _finish_name As String
    Protected _finish_code As String
    Protected _collection_id As Integer
    Protected _collection_name As String
    Protected _finish_type_id As Integer

    ''' <summary>
    ''' Holds the finish type name only when include_in_name is 1, while _raw_finish_type_name keeps
    ''' the name whenever the column is present and non-null.
    ''' </summary>
    Protected _finish_type_name As String
    ''' <summary>
    ''' Holds CSS-style "rgb(r,g,b)" text built by populate_object, or an empty string when any
    ''' colour component is not numeric.
    ''' </summary>
    Protected _finish_rgb As String
    Protected _finish_image_filename As String
    Protected _full_name_and_type As String
    Protected _raw_finish_type_name As String


    Protected _readable_product_active As String

    Public Property ID As Integer
        Get
            Return Me._ID
        End Get
        Set(ByVal ID As Integer)
            Me._ID = ID
        End Set
    End Property
    Public Property active As Integer
        Get
            Return Me._active
        End Get
        Set(ByVal active As Integer)
            Me._active = active
        End Set
    End Property
    Public Property public_item As Integer
        Get
            Return Me._public_item
        End Get
        Set(ByVal public_item As Integer)
            Me._public_item = public_item
        End Set
    End Property
    Public Property range_id As Integer
        Get
            Return Me._range_id
        End Get
        Set(ByVal range_id As Integer)
            Me._range_id = range_id
        End Set
    End Property
    Public Property finish_id As Integer
        Get
            Return Me._finish_id
        End Get
        Set(ByVal finish_id As Integer)
            Me._finish_id = finish_id
        End Set
    End Property
    Public Property stock As Integer
        Get
            Return Me._stock
        End Get
        Set(ByVal stock As Integer)
            Me._stock = stock
        End Set
    End Property
    Public Property seasonal_finish As Integer
        Get
            Return Me._seasonal_finish
        End Get
        Set(ByVal seasonal_finish As Integer)
            Me._seasonal_finish = seasonal_finish
        End Set
    End Property
    Public Property sample_door As Integer
        Get
            Return Me._sample_door
        End Get
        Set(ByVal sample_door As Integer)
            Me._sample_door = sample_door
        End Set
    End Property
    Public Property sample_door_image_filename As String
        Get
            Return Me._sample_door_image_filename
        End Get
        Set(ByVal sample_door_image_filename As String)
            Me._sample_door_image_filename = sample_door_image_filename
        End Set
    End Property

    Public Property new_finish As Integer
        Get
            Return Me._new_finish
        End Get
        Set(ByVal new_finish As Integer)
            Me._new_finish = new_finish
        End Set
    End Property


    Public Property range_name As String
        Get
            Return Me._range_name
        End Get
        Set(ByVal range_name As String)
            Me._range_name = range_name
        End Set
    End Property

    Public Property range_code As String
        Get
            Return Me._range_code
        End Get
        Set(ByVal range_code As String)
            Me._range_code = range_code
        End Set
    End Property

    Public Property finish_name As String
        Get
            Return Me._finish_name
        End Get
        Set(ByVal finish_name As String)
            Me._finish_name = finish_name
        End Set
    End Property
    Public Property collection_id As Integer
        Get
            Return Me._collection_id
        End Get
        Set(ByVal collection_id As Integer)
            Me._collection_id = collection_id
        End Set
    End Property
    Public Property collection_name As String
        Get
            Return Me._collection_name
        End Get
        Set(ByVal collection_name As String)
            Me._collection_name = collection_name
        End Set
    End Property
    Public Property finish_type_id As Integer
        Get
            Return Me._finish_type_id
        End Get
        Set(ByVal finish_type_id As Integer)
            Me._finish_type_id = finish_type_id
        End Set
    End Property
    Public Property finish_type_name As String
        Get
            Return Me._finish_type_name
        End Get
        Set(ByVal finish_type_name As String)
            Me._finish_type_name = finish_type_name
        End Set
    End Property
    Public Property full_name_and_type As String
        Get
            Return Me._full_name_and_type
        End Get
        Set(ByVal full_name_and_type As String)
            Me._full_name_and_type = full_name_and_type
        End Set
    End Property
    Public Property raw_finish_type_name As String
        Get
            Return Me._raw_finish_type_name
        End Get
        Set(ByVal raw_finish_type_name As String)
            Me._raw_finish_type_name = raw_finish_type_name
        End Set
    End Property

    Public Property finish_rgb As String
        Get
            Return Me._finish_rgb
        End Get
        Set(ByVal finish_rgb As String)
            Me._finish_rgb = finish_rgb
        End Set
    End Property
    Public Property finish_image_filename As String
        Get
            Return Me._finish_image_filename
        End Get
        Set(ByVal finish_image_filename As String)
            Me._finish_image_filename = finish_image_filename
        End Set
    End Property
    Public Property finish_code As String
        Get
            Return Me._finish_code
        End Get
        Set(ByVal finish_code As String)
            Me._finish_code = finish_code
        End Set
    End Property

    Public Property readable_product_active As String
        Get
            Return Me._readable_product_active
        End Get
        Set(ByVal readable_product_active As String)
            Me._readable_product_active = readable_product_active
        End Set
    End Property

    'provides a data set for audit_log table
    Public Property audit_dataset As DataSet
        Get
            ' Stays Nothing until refresh_audit_dataset runs, which the loading constructor does
            ' only when audit_mode is True.
            Return Me._audit_dataset
        End Get
        Set(ByVal audit_dataset As DataSet)
            Me._audit_dataset = audit_dataset
        End Set
    End Property

    ''' <summary>
    ''' Fixed file name of the product editing user control, the same for every instance.
    ''' </summary>
    ReadOnly Property edit_control As String
        Get
            Return "admin_product_form.ascx"
        End Get
    End Property

    Private _list_title As String = "Products"
    Public Property list_title As String
        Get
            Return Me._list_title
        End Get
        Set(ByVal list_title As String)
            ' The incoming value is not used: any assignment makes list_title read "Product",
            ' while an instance that was never assigned reads "Products".
            Me._list_title = "Product"
        End Set
    End Property

    ''' <summary>
    ''' Kept as text. It is empty when the database value is null, otherwise it holds the loaded
    ''' value or a timestamp string set by the locking methods, and request_edit_record_lock parses
    ''' it with CDate.
    ''' </summary>
    Private _lock_timestamp As String
    Public Property lock_timestamp As String
        Get
            Return Me._lock_timestamp
        End Get
        Set(ByVal lock_timestamp As String)
            Me._lock_timestamp = lock_timestamp
        End Set
    End Property
    ''' <summary>
    ''' A value of 0 means nobody holds the edit lock, which is the first test in
    ''' request_edit_record_lock.
    ''' </summary>
    Private _lock_user_id As Integer
    Public Property lock_user_id As Integer
        Get
            Return Me._lock_user_id
        End Get
        Set(ByVal lock_user_id As Integer)
            Me._lock_user_id = lock_user_id
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field at its default (ID 0, strings Nothing), so the caller fills the object by
    ''' hand or through one of the loader methods.
    ''' </summary>
    Public Sub New()
        'does nothing here
    End Sub

    ''' <summary>
    ''' If the query does not return exactly one row, the fields keep their defaults and ID stays 0.
    ''' With audit_mode the snapshot is taken right after loading, so it reflects the stored values
    ''' before any edits.
    ''' </summary>
    Public Sub New(ByVal product_id As Integer, Optional ByVal audit_mode As Boolean = False)
        Dim dt_single_record As DataTable = databutler.get_product_by_id(product_id)
        populate_object(dt_single_record)
        If audit_mode = True Then refresh_audit_dataset()
    End Sub


    ''' <summary>
    ''' Replaces audit_dataset with a new DataSet named "Product". It holds one "products" table
    ''' with a single row that mirrors the stored scalar columns, including the lock fields. Because
    ''' it reads the current property values, call it after loading or after changes you want
    ''' captured.
    ''' </summary>
    Sub refresh_audit_dataset()
        audit_dataset = New DataSet("Product")

        Dim product_dt As New DataTable("products")
        product_dt.Columns.Add("id", GetType(Int32))
        product_dt.Columns.Add("active", GetType(Int32))
        product_dt.Columns.Add("public_item", GetType(Int32))
        product_dt.Columns.Add("range_id", GetType(Int32))
        product_dt.Columns.Add("finish_id", GetType(Int32))
        product_dt.Columns.Add("stock", GetType(Int32))
        product_dt.Columns.Add("seasonal_finish", GetType(Int32))
        product_dt.Columns.Add("sample_door", GetType(Int32))
        product_dt.Columns.Add("sample_door_image_filename", GetType(String))
        product_dt.Columns.Add("new_finish", GetType(Int32))
        product_dt.Columns.Add("lock_timestamp", GetType(Date))
        product_dt.Columns.Add("lock_user_id", GetType(Int32))

        Dim product_dt_row As DataRow
        ' Items are addressed by name, and "ID" resolves to the "id" column because DataTable
        ' column lookups ignore case when only one column matches.
        product_dt_row = product_dt.NewRow()

        'Now add the data to the row.
        product_dt_row.Item("ID") = Me.ID
        product_dt_row.Item("active") = Me.active
        product_dt_row.Item("public_item") = Me.public_item
        product_dt_row.Item("range_id") = Me.range_id
        product_dt_row.Item("finish_id") = Me.finish_id
        product_dt_row.Item("stock") = Me.stock
        product_dt_row.Item("seasonal_finish") = Me.seasonal_finish
        product_dt_row.Item("sample_door") = Me.sample_door
        product_dt_row.Item("sample_door_image_filename") = Me.sample_door_image_filename
        product_dt_row.Item("new_finish") = Me.new_finish
        product_dt_row.Item("lock_user_id") = Me.lock_user_id
        ' The column is typed Date while lock_timestamp is text, so only text that IsDate accepts
        ' is stored. The empty string of an unlocked record becomes DBNull instead of failing
        ' conversion.
        If IsDate(Me.lock_timestamp) Then
            product_dt_row.Item("lock_timestamp") = Me.lock_timestamp
        Else
            product_dt_row.Item("lock_timestamp") = DBNull.Value
        End If

        'Now add the row to the table.
        product_dt.Rows.Add(product_dt_row)

        'Finally add the DataTable to the DataSet.
        audit_dataset.Tables.Add(product_dt)
    End Sub

    ''' <summary>
    ''' Copies a row into this instance only when the table has exactly one row, and zero or several
    ''' rows leave every field untouched. Columns read without a Columns.Contains check must exist,
    ''' or the DataRow indexer throws. The directly assigned ones, ID through new_finish and
    ''' lock_user_id, must not be DBNull, since DBNull does not convert to those property types.
    ''' </summary>
    Public Sub populate_object(dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim dr_single_record As DataRow = dt_single_record.Rows(0)

            Me.ID = dr_single_record("ID")
            Me.active = dr_single_record("active")
            Me.public_item = dr_single_record("public_item")
            Me.range_id = dr_single_record("range_id")
            Me.finish_id = dr_single_record("finish_id")
            Me.stock = dr_single_record("stock")
            Me.seasonal_finish = dr_single_record("seasonal_finish")
            Me.sample_door = dr_single_record("sample_door")
            Me.sample_door_image_filename = dr_single_record("sample_door_image_filename")
            Me.new_finish = dr_single_record("new_finish")
            ' A null lock timestamp becomes an empty string, which refresh_audit_dataset later
            ' turns back into DBNull through its IsDate check.
            If IsDBNull(dr_single_record("lock_timestamp")) Then
                Me.lock_timestamp = String.Empty
            Else
                Me.lock_timestamp = dr_single_record("lock_timestamp")
            End If
            Me.lock_user_id = dr_single_record("lock_user_id")

            If IsDBNull(dr_single_record("range_name")) = False Then
                Me.range_name = dr_single_record("range_name")
            Else
                Me.range_name = String.Empty
            End If
            ' range_code is optional in the source query. Unlike range_name, it is not reset when
            ' absent or null, so it keeps any earlier value.
            If dt_single_record.Columns.Contains("range_code") Then
                If IsDBNull(dr_single_record("range_code")) = False Then
                    Me.range_code = dr_single_record("range_code")
                End If
            End If
            If IsDBNull(dr_single_record("finish_name")) = False Then
                Me.finish_name = dr_single_record("finish_name")
            Else
                Me.finish_name = String.Empty
            End If

            If IsDBNull(dr_single_record("collection_id")) = False Then
                Me.collection_id = dr_single_record("collection_id")
            Else
                ' Assigning Nothing to an Integer property stores 0, so a missing collection or
                ' finish type reads as id 0.
                Me.collection_id = Nothing
            End If
            If IsDBNull(dr_single_record("collection_name")) = False Then
                Me.collection_name = dr_single_record("collection_name")
            Else
                Me.collection_name = String.Empty
            End If
            If IsDBNull(dr_single_record("finish_type_id")) = False Then
                Me.finish_type_id = dr_single_record("finish_type_id")
            Else
                Me.finish_type_id = Nothing
            End If

            'build up finish_rgb
            If (IsNumeric(dr_single_record("r_value")) And IsNumeric(dr_single_record("g_value")) And IsNumeric(dr_single_record("b_value"))) Then
                ' IsNumeric is False for DBNull, so one null component gives an empty string; with
                ' r 200, g 150 and b 90 the result is "rgb(200,150,90)".
                Me.finish_rgb = String.Format("rgb({0},{1},{2})", dr_single_record("r_value"), dr_single_record("g_value"), dr_single_record("b_value"))
            Else
                Me.finish_rgb = String.Empty
            End If

            If IsDBNull(dr_single_record("finish_image_filename")) = False Then
                Me.finish_image_filename = dr_single_record("finish_image_filename")
            Else
                Me.finish_image_filename = String.Empty
            End If

            ' Starts empty and is filled further down only when include_in_name is 1.
            Me.finish_type_name = String.Empty
            If IsDBNull(dr_single_record("finish_code")) = False Then
                Me.finish_code = dr_single_record("finish_code")
            Else
                ' finish_code is a String property, so this 0 is stored as the text "0".
                Me.finish_code = 0
            End If

            ' The remaining columns are optional and each is read only when the table contains it.
            ' raw_finish_type_name is not reset when absent, so it can keep an earlier value.
            If dt_single_record.Columns.Contains("finish_type_name") Then
                If IsDBNull(dr_single_record("finish_type_name")) = False Then
                    Me.raw_finish_type_name = dr_single_record("finish_type_name")
                End If
            End If

            If dt_single_record.Columns.Contains("include_in_name") Then
                If IsDBNull(dr_single_record("include_in_name")) = False Then
                    ' Any value other than 1, such as 0, leaves finish_type_name as the empty
                    ' string set above.
                    If dr_single_record("include_in_name") = 1 Then
                        'add type to name if required and it exists
                        'example - sunset blend component tile
                        If dt_single_record.Columns.Contains("finish_type_name") Then
                            If IsDBNull(dr_single_record("finish_type_name")) = False Then
                                Me.finish_type_name = dr_single_record("finish_type_name")
                            End If
                        End If
                    End If
                End If
            End If
            ' Cleared first so that a table without this column gives an empty string rather than
            ' a value left from an earlier load.
            Me.full_name_and_type = ""
            If dt_single_record.Columns.Contains("full_name_and_type") Then
                If IsDBNull(dr_single_record("full_name_and_type")) = False Then
                    Me.full_name_and_type = dr_single_record("full_name_and_type")
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Passes the whole instance to databutler.save_product and returns its integer result, which
    ''' get_temp_record_id uses as the id of a newly inserted record.
    ''' </summary>
    Public Function Save() As Integer
        Return databutler.save_product(Me)
    End Function

    ''' <summary>
    ''' Deletes by ID only and does not consult the object's other fields.
    ''' </summary>
    Public Sub delete()
        Call databutler.delete_product(Me.ID)
    End Sub

    ''' <summary>
    ''' Reads duplicate_count from the first row of databutler's result, so that query must return
    ''' at least one row. The three ids are passed through unchanged and this instance is not
    ''' modified.
    ''' </summary>
    Public Function product_range_finish_duplicate_count(ByVal range_id As Integer, ByVal finish_id As Integer, ByVal existing_id As Integer) As Integer
        Dim dt_single_record As DataTable = databutler.product_range_finish_duplicate_count(range_id, finish_id, existing_id)
        Dim duplicate_count As Integer = dt_single_record.Rows(0).Item("duplicate_count")

        Return duplicate_count
    End Function

    ''' <summary>
    ''' As with populate_object, nothing changes unless exactly one row matches the range and finish
    ''' pair.
    ''' </summary>
    Public Sub get_product_by_range_finish(ByVal range_id As Integer, ByVal finish_id As Integer)
        Dim dt_single_record As DataTable = databutler.get_product_by_range_finish(range_id, finish_id)
        Call Me.populate_object(dt_single_record)
    End Sub


    ''' <summary>
    ''' Returns the id of a record the editing user can work on. It first tries to reclaim the
    ''' record databutler reports as expired and unused, locking it to edit_user_id and saving it.
    ''' Otherwise it inserts a blank, inactive, non-public product locked to that user.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
        Dim output_id As Integer = 0

        'check to see if there is a product_id (eg. active -1) record left over
        Dim dt_single_record As DataTable = databutler.get_expired_unused_product_record
        Call Me.populate_object(dt_single_record)

        ' ID is non-zero only if populate_object found exactly one leftover row.
        If Me.ID <> 0 Then
            'record is free to update
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            Me.Save()
            output_id = Me.ID
        Else
            'add a new, temp product from scratch
            Me.active = cSNC_ACTIVE_STATES.inactive
            Me.public_item = cSNC_PUBLIC_STATES.not_public_item
            Me.range_id = 0
            Me.finish_id = 0
            Me.stock = 0
            Me.seasonal_finish = 0
            Me.sample_door = 0
            Me.sample_door_image_filename = String.Empty
            Me.new_finish = 0
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id

            ' The insert goes through databutler.save_product directly, and its return value
            ' becomes the id returned to the caller.
            output_id = databutler.save_product(Me)
        End If

        Return output_id
    End Function

    ''' <summary>
    ''' Tries to give edit_user_id the edit lock on target_record_id and returns three strings: the
    ''' numeric lock result, a timestamp message and a user id. A free record (lock_user_id 0) is
    ''' locked and saved, and a record already locked by the same user has its lock renewed. A
    ''' record locked by someone else is taken over only once its lock is older than the auto-logout
    ''' interval; otherwise the result is locked. An unknown id gives not_found with an empty
    ''' message and "0".
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        Dim resultMessage As String = String.Empty
        Dim existing_lock_user_id As Integer = 0 'this is the default for a product
        Dim lock_result As Integer = 0

        'get the product record id that the client is trying to edit
        Dim dt_single_record As System.Data.DataTable = databutler.get_product_by_id(target_record_id)
        Call Me.populate_object(dt_single_record)

        If Me.ID <> 0 Then
            If Me.lock_user_id = 0 Then
                'record is not being edited
                'set it so this user is editing it
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Me.Save()
                lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success 'worked!
                resultMessage = Me.lock_timestamp
                ' On a fresh lock, the caller gets back its own timestamp and its own user id.
                existing_lock_user_id = Me.lock_user_id
            Else
                'another user is trying to edit
                If Me.lock_user_id = edit_user_id Then
                    'same user is trying to edit this again
                    'assume the user has a copy of this dialog open - twice
                    'or they used the browser back button - who knows
                    'just let it pass and renew the lock
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    Me.Save()
                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success 'worked!
                    resultMessage = ""
                    existing_lock_user_id = 0
                Else
                    ' auto_logout_interval is read from application state and treated as minutes,
                    ' so a value of 20 allows 1200 seconds. This path needs a current HttpContext
                    ' and a lock_timestamp that CDate can parse.
                    Dim auto_logout_seconds As Integer = (CInt(HttpContext.Current.Application("auto_logout_interval")) * 60)
                    Dim seconds_since_lock As Integer = DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now)
                    ' With a 1200-second limit, a lock taken 1500 seconds ago is overridden while
                    ' one taken 600 seconds ago is reported as locked. Exactly 1200 seconds still
                    ' counts as held.
                    If seconds_since_lock > auto_logout_seconds Then
                        'override the lock timestamp since it has expired 
                        'and set it with the new one from the julian control in search
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Me.Save()
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success 'worked!
                        resultMessage = ""
                        existing_lock_user_id = 0
                    Else
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                End If
                ' These two lines overwrite the values set in the branches above, so each outcome
                ' here returns the record's current lock. A renewed or taken-over lock gives
                ' my_lock_timestamp and edit_user_id, and the locked case gives the other user's
                ' timestamp and id.
                resultMessage = Me.lock_timestamp
                existing_lock_user_id = Me.lock_user_id
            End If
        Else
            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found 'no such product id / record
            resultMessage = ""
            existing_lock_user_id = 0
        End If

        ' lock_result is an Integer, so ToString yields the numeric code of the
        ' cREQUEST_EDIT_RECORD_LOCK_RESULT value, not its name.
        Return {lock_result.ToString, resultMessage, existing_lock_user_id.ToString}
    End Function

End Class
