''' <summary>
''' One product family row plus the edit form name, list title and lock fields used by the admin
''' pages. Values are loaded by the constructor or populate_object and written back through
''' databutler.
''' </summary>
Public Class product_family
    'Each class has 2 associated Collections: an item of the Collection is an instance of this class
    'and a single instance of the Collection class deals with a group of objects.

    'database values
    Protected _ID As Integer
    Protected _active As Integer
    Protected _name As String

    'Dataset for audit table 

    Protected _audit_dataset As DataSet

    'readable status values 
    Protected _readable_product_family_active As String

    'The edit_control will be unique to each class
    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_product_family_form.ascx"
        End Get
    End Property

    Private _list_title As String = "Product family"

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

    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    'Dataset for audit table 

    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal Value As DataSet)
            _audit_dataset = Value
        End Set
    End Property


    'readable status values 

    Public Property readable_product_family_active() As String
        Get
            Return _readable_product_family_active
        End Get
        Set(ByVal Value As String)
            _readable_product_family_active = Value
        End Set
    End Property

    Private _lock_timestamp As String
    Private _lock_user_id As Integer


    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal Value As String)
            _list_title = "Product family" ' we are ignoring the passed value to ensure that the list_title is always correct.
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

    Public Sub New()
        'empty object
    End Sub
    ''' <summary>
    ''' If the lookup returns no single row, the object keeps its defaults (ID 0), and in audit mode
    ''' a snapshot of those defaults is still built.
    ''' </summary>
    Public Sub New(ByVal product_family_id As Integer, Optional audit_mode As Boolean = False)
        'This code creates a filled product family object (used for update)
        'in audit mode it will also create a version of this record reformated for the audit table.

        Dim dt_single_product_family As DataTable

        dt_single_product_family = databutler.get_product_family_by_id(product_family_id)
        populate_object(dt_single_product_family)

        If audit_mode = True Then

            refresh_audit_dataset()
        End If
    End Sub
    ''' <summary>
    ''' Replaces audit_dataset with a new one-table, one-row snapshot of the current property
    ''' values. Rows are set with "ID" while the column is "id"; this works because DataRow column
    ''' lookup falls back to a case-insensitive match.
    ''' </summary>
    Public Sub refresh_audit_dataset()

        audit_dataset = New DataSet("product_familys")

        Dim dt As New DataTable("product_familys")
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("active", GetType(Integer))
        dt.Columns.Add("name", GetType(String))
        dt.Columns.Add("lock_timestamp", GetType(Date))
        dt.Columns.Add("lock_user_id", GetType(Integer))

        Dim dr As DataRow
        dr = dt.NewRow

        dr("ID") = ID
        dr("active") = active
        dr("name") = name

        ' An empty lock_timestamp, which is how DBNull was loaded, cannot go into a Date column,
        ' so it is stored as DBNull again.
        If IsDate(lock_timestamp) Then
            dr("lock_timestamp") = lock_timestamp
        Else
            dr("lock_timestamp") = DBNull.Value
        End If
        dr("lock_user_id") = lock_user_id
        dt.Rows.Add(dr)

        audit_dataset.Tables.Add(dt)
    End Sub
    ''' <summary>
    ''' Fills the fields only when exactly one row is given; with zero or several rows the object
    ''' keeps its current values. Only lock_timestamp is checked for DBNull, so a null in any other
    ''' column makes the implicit conversion throw.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)

        If dt_single_record.Rows.Count = 1 Then
            Dim dr As DataRow = dt_single_record.Rows(0)

            'database values
            ID = dr("ID")
            active = dr("active")
            name = dr("name")
            If IsDBNull(dr("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                ' The date is turned into text with the current culture, and the IsDate check in
                ' refresh_audit_dataset reads it back, so both must run under the same culture.
                lock_timestamp = dr("lock_timestamp")
            End If
            lock_user_id = dr("lock_user_id")
        End If
    End Sub

    Public Function Save() As Integer
        Return databutler.save_product_family(Me)
    End Function

    Public Function product_family_name_duplicate_count(product_family_name As String, existing_id As Integer) As Integer

        ' Expects at least one row with a duplicate_count column; an empty table throws on
        ' Rows(0).
        Return databutler.product_family_name_duplicate_count(product_family_name, existing_id).Rows(0)("duplicate_count")
    End Function
End Class
''' <summary>
''' One link between a product family and a collection. It has the same lock fields as
''' product_family, plus the temp-record and edit-lock logic.
''' </summary>
Public Class product_family_coll

    'Each class has 2 associated Collections: an item of the Collection is an instance of this class
    'and a single instance of the Collection class deals with a group of objects.

    'database values

    Protected _ID As Integer
    Protected _active As Integer
    Protected _product_family_id As Integer
    Protected _collection_id As Integer

    'Dataset for audit table 

    Protected _audit_dataset As DataSet

    'readable status values
    Protected _readable_product_family_coll_active As String

    'The edit_control will be unique to each class
    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_product_family_coll_form.ascx"
        End Get
    End Property

    Private _list_title As String = "Product Family Coll"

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

    Public Property product_family_id() As Integer
        Get
            Return _product_family_id
        End Get
        Set(ByVal Value As Integer)
            _product_family_id = Value
        End Set
    End Property

    Public Property collection_id() As Integer
        Get
            Return _collection_id
        End Get
        Set(ByVal Value As Integer)
            _collection_id = Value
        End Set
    End Property

    'readable status values

    Public Property readable_product_family_coll_active() As String
        Get
            Return _readable_product_family_coll_active
        End Get
        Set(ByVal Value As String)
            _readable_product_family_coll_active = Value
        End Set
    End Property

    'Dataset for audit table 

    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal Value As DataSet)
            _audit_dataset = Value
        End Set
    End Property

    Private _lock_timestamp As String
    Private _lock_user_id As Integer


    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal Value As String)
            _list_title = "Product Family Coll" ' we are ignoring the passed value to ensure that the list_title is always correct.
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

    Public Sub New()

        'empty object
    End Sub
    Public Sub New(ByVal product_family_coll_id As Integer, Optional audit_mode As Boolean = False)

        'This code creates a filled product family collection link object (used for update)
        'in audit mode it will also create a version of this record reformated for the audit table.

        Dim dt_single_product_family_coll As DataTable
        dt_single_product_family_coll = databutler.get_product_family_coll_by_id(product_family_coll_id)
        populate_object(dt_single_product_family_coll)

        If audit_mode = True Then refresh_audit_dataset()

    End Sub
    ''' <summary>
    ''' Loads only if the collection has exactly one link; with none or several the object is left
    ''' as it was.
    ''' </summary>
    Public Sub get_product_family_coll_by_collection_id(ByVal collection_id As Integer)
        Dim dt_single_product_family_coll As DataTable
        dt_single_product_family_coll = databutler.get_product_family_coll_by_collection_id(collection_id)
        populate_object(dt_single_product_family_coll)
    End Sub
    ''' <summary>
    ''' Builds the same one-row snapshot as product_family, with an empty timestamp stored as
    ''' DBNull.
    ''' </summary>
    Public Sub refresh_audit_dataset()

        audit_dataset = New DataSet("Library Permission")
        Dim dt As New DataTable("product_family_colls")

        dt.Columns.Add("id", GetType(Integer))                  'these
        dt.Columns.Add("active", GetType(Integer))          'columns
        dt.Columns.Add("product_family_id", GetType(Integer))          'columns
        dt.Columns.Add("collection_id", GetType(Integer))          'columns
        dt.Columns.Add("lock_timestamp", GetType(DateTime))    'should
        dt.Columns.Add("lock_user_id", GetType(Integer))          '  have the same names 
        'as are used in the database 

        Dim dr As DataRow
        dr = dt.NewRow

        dr("ID") = ID
        dr("active") = active
        dr("product_family_id") = product_family_id
        dr("collection_id") = collection_id
        dr("lock_user_id") = lock_user_id

        If IsDate(lock_timestamp) Then
            dr("lock_timestamp") = lock_timestamp
        Else
            dr("lock_timestamp") = DBNull.Value
        End If

        dt.Rows.Add(dr)

        audit_dataset.Tables.Add(dt)

    End Sub
    Public Sub populate_object(ByVal dt_single_record As DataTable)

        If dt_single_record.Rows.Count = 1 Then
            Dim dr As DataRow = dt_single_record.Rows(0)

            'database values
            ID = dr("ID")
            active = dr("active")
            product_family_id = dr("product_family_id")
            collection_id = dr("collection_id")

            If IsDBNull(dr("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                lock_timestamp = dr("lock_timestamp")
            End If
            lock_user_id = dr("lock_user_id")
        End If
    End Sub

    Public Function Save() As Integer
        Return databutler.save_product_family_coll(Me)
    End Function

    Public Sub delete()
        databutler.delete_product_family_coll(ID)
    End Sub
    ''' <summary>
    ''' Call this on a fresh object. When no expired record is found, populate_object leaves the
    ''' fields unchanged, so an ID already loaded into this object would be treated as a reusable
    ''' record and overwritten.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
        'this function looks for an expired, unused record and reuses it.
        'these are records which have not been deleted or updated and have not been used when creating 
        'a new record.
        'If none is found a new empty database record is created.
        'The id of the record is returned to the calling code.
        Dim done As Integer = 0
        Dim dt_single_product_family_coll As DataTable

        dt_single_product_family_coll = databutler.get_expired_unused_product_family_coll_record
        populate_object(dt_single_product_family_coll)
        If ID <> 0 Then
            ' The timestamp is stored as text in yyyy-MM-dd HH:mm:ss form so that IsDate and CDate
            ' can read it back in request_edit_record_lock and refresh_audit_dataset.
            lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            Save()
            ' A reused record keeps its loaded fields; only the lock is renewed for this user.
            done = ID
        Else
            active = cSNC_ACTIVE_STATES.inactive
            product_family_id = 0
            collection_id = 0

            lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss") ' sets the lock for the current user.
            lock_user_id = edit_user_id
            ' Here the returned ID comes from save_product_family_coll, not from the ID property.
            done = databutler.save_product_family_coll(Me)

        End If

        Return done
    End Function
    ''' <summary>
    ''' Returns a three-item string array: status, timestamp, user id. Status 1 means the caller now
    ''' holds the lock, 2 means another user holds an unexpired lock, and 0 means no record with
    ''' that ID was loaded. The locals lock_user_id and lock_timestamp hide the properties of the
    ''' same names, so the record's own values must be reached through Me.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        'this method is designed to take in the current user_id and the potential target record_id.
        'The method works out if this record can be locked by the 
        'current user and either locks the record for that user or returns the id of the user who currently 
        'owns the lock

        'The method needs to handle the following cases:
        'Parameter problems:
        '       The ID parameters either do not exist in the database 
        '       or are is corrupt and no object can be created.

        'case 1: The target record lock_user_id is 0
        '       lock record and return lock_status=success

        'case 2: The target record lock_user_id = edit_user_id
        '       Update the lock_timestamp to donate the latest user activity
        '       return lock_status:success

        'Case 3: The target record lock_user_id is not edit_user_id and the lock has not timed out
        '       return lock_status:failure and lock_user_id:<lock_user_id value>

        'case 4: The target record lock_user_id is not edit_user_id and the lock has timed out
        '       lock record for this user
        '       return lock_status:success

        'Note: this code assumes that there is an application var to set the lock duration in minutes 

        Dim lock_user_id As Integer = 0
        Dim lock_timestamp As String = String.Empty
        Dim lock_status As Integer = 0

        Dim dt_single_product_family_coll As DataTable
        dt_single_product_family_coll = databutler.get_product_family_coll_by_id(target_record_id)
        ' populate_object changes nothing unless exactly one row comes back. A missing record
        ' therefore shows up as ID = 0 only when this object was not loaded before.
        populate_object(dt_single_product_family_coll)

        'Examine the record for a valid ID
        If ID <> 0 Then
            'Deal with case 1
            If Me.lock_user_id = 0 Then
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Save()
                lock_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                lock_timestamp = ""
                lock_user_id = 0

            Else
                'Deal with case 3 & 4
                If Me.lock_user_id <> edit_user_id Then
                    'move to case 4 if the time out has expired
                    Dim time_out_limit As Integer
                    ' The application value is in minutes, so 20 gives 1200 seconds. If it is not
                    ' set, CInt(Nothing) is 0, so any lock older than a second is taken over.
                    time_out_limit = CInt(HttpContext.Current.Application("auto_logout_interval")) * 60 ' converts minutes into secs.

                    ' For example, a lock taken 25 minutes ago with a 1200-second limit gives 1500
                    ' > 1200, so the lock passes to the caller. CDate needs a readable
                    ' lock_timestamp here, so a non-zero lock_user_id with an empty timestamp
                    ' throws.
                    If CInt(DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now)) > time_out_limit Then
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Save()
                        lock_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        lock_timestamp = ""
                        lock_user_id = 0
                    Else
                        lock_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                    'Deal with case 2
                Else
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    Save()
                    lock_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    lock_timestamp = ""
                    lock_user_id = 0
                End If
                ' Both branches of the inner If reach here, so the "" and 0 set just above are
                ' overwritten. On success the caller gets back my_lock_timestamp and edit_user_id.
                ' On status 2 it gets the current holder's timestamp and id. Only case 1 returns
                ' "" and 0.
                lock_timestamp = Me.lock_timestamp
                lock_user_id = Me.lock_user_id
            End If

        Else
            'Send back a failure due to missing record
            lock_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            lock_timestamp = ""
            lock_user_id = 0
        End If

        Return {lock_status.ToString, lock_timestamp, lock_user_id.ToString}

    End Function
End Class
''' <summary>
''' Typed list of product_family objects, kept in the order the rows come back.
''' </summary>
Public Class product_family_collection
    Inherits CollectionBase

    'Each class has 2 associated Collections: an item of the Collection is an instance of this class
    'and a single instance of the Collection class deals with a group of objects.

    Public Sub Add(ByVal NewObj As product_family)
        'Use code in calling function to pass in the variables
        'note that the key does not need to be passed in
        List.Add(NewObj)
    End Sub
    Default Public ReadOnly Property product_family(ByVal Index As Integer) As product_family
        Get
            Return CType(List(Index), product_family)
        End Get
    End Property
    Sub New()

    End Sub

    ''' <summary>
    ''' Appends to the current items without clearing, so calling two loaders on one instance gives
    ''' the combined list. Only active = 1 reads as "Active"; every other value reads as "Inactive".
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each dr As DataRow In dt_all_records.Rows
            'setup a new local object

            Dim my_object = New product_family

            With my_object

                'database values
                .ID = dr("ID")
                .active = dr("active")
                .name = dr("name")

                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If
                .lock_user_id = dr("lock_user_id")

                ' readable data values
                If dr("active") = 1 Then
                    .readable_product_family_active = "Active"
                Else
                    .readable_product_family_active = "Inactive"
                End If

            End With

            Me.Add(my_object) ' pass the local object to the populate (Add) command. 

        Next
    End Sub

    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_product_family_collection
        populate_object(dt_all_records)
    End Sub

    Public Sub get_active_product_families()

        Dim dt_all_active_records As New DataTable
        dt_all_active_records = databutler.get_active_product_families
        populate_object(dt_all_active_records)

    End Sub

    Public Sub get_active_product_families_linked_to_redundant_collections()

        Dim dt_all_active_records As New DataTable
        dt_all_active_records = databutler.get_active_product_families_linked_to_redundant_collections
        populate_object(dt_all_active_records)

    End Sub
    Public Function get_product_family_csv_by_collection_id_csv(ByVal collection_id_csv As String) As String
        Dim product_family_csv As String

        product_family_csv = databutler.get_product_family_csv_by_collection_id_csv(collection_id_csv)

        Return product_family_csv
    End Function
    Public Sub get_product_families_by_id_csv(ByVal product_family_id_csv As String)

        Dim dt_all_active_records As New DataTable
        dt_all_active_records = databutler.get_product_families_by_id_csv(product_family_id_csv)
        populate_object(dt_all_active_records)

    End Sub
End Class
Public Class product_family_coll_collection
    Inherits CollectionBase

    'Each class has 2 associated Collections: an item of the Collection is an instance of this class
    'and a single instance of the Collection class deals with a group of objects.

    Public Sub Add(ByVal NewObj As product_family_coll)
        'Use code in calling function to pass in the variables
        'note that the key does not need to be passed in
        List.Add(NewObj)
    End Sub
    Default Public ReadOnly Property product_family_coll(ByVal Index As Integer) As product_family_coll
        Get
            Return CType(List(Index), product_family_coll)
        End Get
    End Property
    Sub New()

    End Sub

    ''' <summary>
    ''' Appends without clearing. readable_product_family_coll_active is not set here, so it stays
    ''' Nothing on these items.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each dr As DataRow In dt_all_records.Rows
            'setup a new local object

            Dim my_object = New product_family_coll

            With my_object

                'database values
                .ID = dr("ID")
                .active = dr("active")
                .product_family_id = dr("product_family_id")
                .collection_id = dr("collection_id")

                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If
                .lock_user_id = dr("lock_user_id")


            End With

            Me.Add(my_object) ' pass the local object to the populate (Add) command. 

        Next
    End Sub
    Public Sub get_product_family_colls_by_product_family_id(ByVal product_family_id As Integer)

        Dim dt_all_active_records As New DataTable
        dt_all_active_records = databutler.get_product_family_colls_by_product_family_id(product_family_id)
        populate_object(dt_all_active_records)

    End Sub
    Public Function get_product_family_colls_by_collection_id_csv_dt(ByVal collection_id_csv As String) As DataTable

        Dim target_product_family_colls As New DataTable

        target_product_family_colls = databutler.get_product_family_colls_by_collection_id_csv_dt(collection_id_csv)

        Return target_product_family_colls

    End Function
    Public Function get_product_family_colls_csv_by_product_family_id_dt(ByVal product_family_id As Integer) As DataTable

        Dim target_product_family_colls As New DataTable

        target_product_family_colls = databutler.get_product_family_colls_csv_by_product_family_id_dt(product_family_id)

        Return target_product_family_colls

    End Function
    Public Function get_product_family_colls_csv_by_product_family_id_and_permitted_collections_dt _
                (ByVal product_family_id As Integer, ByVal collection_id_csv As String) As DataTable

        Dim target_product_family_colls As New DataTable

        target_product_family_colls = databutler.get_product_family_colls_csv_by_product_family_id_and_permitted_collections_dt _
                                        (product_family_id, collection_id_csv)

        Return target_product_family_colls

    End Function
    ''' <summary>
    ''' Returns a DataTable for the index list instead of filling this collection.
    ''' </summary>
    Public Function get_all_index_items_dt _
                    (ByVal order_string As String,
                     ByVal dt_list_filters As DataTable,
                     ByVal target_class As Object) As DataTable

        'Note: If there are no filters, or table parameters provided (the user has never 
        'visited the listtable) then all the appropriate rows will returned

        'This code is designed to ba auto-ran for all pages with index lists
        'Variables need to be set in the JavaScript Document ready method
        'to describe the parameters of the table being called 
        'The important variables are:
        '   List_type:  which identifies which type of object list is being represented by the table
        '               and
        '   Sort_items          - contains the columns which are currently sorted
        ' and db_items          - contains the current database filters
        'The lists are supplied by the appropriate collection and property code (below) 
        'and called by the calling Javascript script
        'The set_list_items method iterates through these lists using class_tools get method to 
        'find/update the <list_name> method in the data_web_service.

        'this sets the order for the reports using either order or datewise ordering
        Dim product_family_colls_dt As DataTable = databutler.get_all_index_items_product_family_colls_collection_dt(order_string, dt_list_filters)

        ' Columns.Add throws if the query already returns a column with this name.
        product_family_colls_dt.Columns.Add(New DataColumn("readable_product_family_coll_active", GetType(String)))

        For Each dr As DataRow In product_family_colls_dt.Rows

            'readable status values
            'IMPORTANT NOTE: Please take great care with the data-typing when making comparisons!!
            If dr("active") = 1 Then
                dr("readable_product_family_coll_active") = "Active"
            Else
                dr("readable_product_family_coll_active") = "Inactive"
            End If

        Next

        Dim ct As class_tools

        ct = New class_tools

        ' VB array bounds are inclusive, so (5) gives six slots, indices 0 to 5, one for each
        ' listed column.
        Dim column_names(5) As String

        column_names(0) = "ID"
        column_names(1) = "active"
        column_names(2) = "readable_product_family_coll_active"
        column_names(3) = "product_family_id"
        column_names(4) = "collection_id"
        column_names(5) = "collection_name"

        product_family_colls_dt = ct.set_columns_order(product_family_colls_dt, column_names)

        Return product_family_colls_dt

    End Function
End Class
