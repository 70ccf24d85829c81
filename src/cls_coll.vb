' Holds one collection record in memory and moves it between the data layer and the edit screens.
' coll loads a single row through databutler, either by id in its constructor or through
' populate_object, and writes back with Save; refresh_audit_dataset copies the current values into
' a one-row DataSet so the prior values are still on hand. Editing is guarded by the lock_user_id
' and lock_timestamp pair, which request_edit_record_lock and get_temp_record_id set and save
' before changes begin. coll_collection turns multi-row query results into coll objects for lists,
' and its get_all_index_items_dt returns a reordered DataTable instead.
Option Explicit On

Imports Newtonsoft.Json
Imports System.Web

Public Class coll

    ''' <summary>
    ''' The integer fields are read with CInt from the data row; coll_collection shows active as
    ''' Active only when it equals 1 and as Inactive for any other value.
    ''' </summary>
    Protected _ID As Integer
    Protected _active As Integer
    Protected _public_item As Integer
    Protected _collection_name As String
    Protected _collection_full_name As String
    Protected _description As String
    Protected _image_filename As String
    Protected _display_order As Integer
    Protected _display_on_sydavia_site As Integer
    Protected _display_on_oblavik_site As Integer
    Protected _display_in_caption As Integer

    ''' <summary>
    ''' Filled only by refresh_audit_dataset, so it stays Nothing unless the id constructor runs
    ''' with audit_mode or that method is called directly.
    ''' </summary>
    Protected _audit_dataset As DataSet
    ''' <summary>
    ''' product_family_name comes from a column that only some queries return, and is an empty
    ''' string when that column is absent or null.
    ''' </summary>
    Protected _product_family_name As String
    ''' <summary>
    ''' Set only by coll_collection.populate_object; a coll loaded through its own populate_object
    ''' leaves it Nothing.
    ''' </summary>
    Protected _readable_collection_active As String

    Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property
    Property active() As Integer
        Get
            Return _active
        End Get
        Set(ByVal Value As Integer)
            _active = Value
        End Set
    End Property
    Property public_item() As Integer
        Get
            Return _public_item
        End Get
        Set(ByVal Value As Integer)
            _public_item = Value
        End Set
    End Property
    Property collection_name() As String
        Get
            Return _collection_name
        End Get
        Set(ByVal Value As String)
            _collection_name = Value
        End Set
    End Property
    Property collection_full_name() As String
        Get
            Return _collection_full_name
        End Get
        Set(ByVal Value As String)
            _collection_full_name = Value
        End Set
    End Property
    Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property
    Property image_filename() As String
        Get
            Return _image_filename
        End Get
        Set(ByVal Value As String)
            _image_filename = Value
        End Set
    End Property
    Property display_order() As Integer
        Get
            Return _display_order
        End Get
        Set(ByVal Value As Integer)
            _display_order = Value
        End Set
    End Property
    Property display_on_sydavia_site() As Integer
        Get
            Return _display_on_sydavia_site
        End Get
        Set(ByVal Value As Integer)
            _display_on_sydavia_site = Value
        End Set
    End Property
    Property display_on_oblavik_site() As Integer
        Get
            Return _display_on_oblavik_site
        End Get
        Set(ByVal Value As Integer)
            _display_on_oblavik_site = Value
        End Set
    End Property
    Property display_in_caption() As Integer
        Get
            Return _display_in_caption
        End Get
        Set(ByVal Value As Integer)
            _display_in_caption = Value
        End Set
    End Property

    Property readable_collection_active() As String
        Get
            Return _readable_collection_active
        End Get
        Set(ByVal Value As String)
            _readable_collection_active = Value
        End Set
    End Property

    Property product_family_name() As String
        Get
            Return _product_family_name
        End Get
        Set(ByVal Value As String)
            _product_family_name = Value
        End Set
    End Property

    Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal Value As DataSet)
            _audit_dataset = Value
        End Set
    End Property

    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_collection_form.ascx"
        End Get
    End Property

    ''' <summary>
    ''' list_title always reads "Collection", because the setter stores that literal rather than its
    ''' argument.
    ''' </summary>
    Private _list_title As String = "Collection"
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal Value As String)
            _list_title = "Collection"
        End Set
    End Property

    ''' <summary>
    ''' lock_timestamp is kept as text, with an empty string for no lock time; get_temp_record_id
    ''' writes it as yyyy-MM-dd HH:mm:ss. A lock_user_id of 0 is treated as unlocked by
    ''' request_edit_record_lock.
    ''' </summary>
    Private _lock_timestamp As String
    Private _lock_user_id As Integer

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


    ''' <summary>
    ''' Leaves every field at its default (ID 0, strings Nothing), which
    ''' coll_collection.populate_object then fills field by field.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Loads the record with this id. If the query returns no row or more than one, populate_object
    ''' changes nothing and the object keeps ID 0.
    ''' </summary>
    Public Sub New(ByVal coll_id As Integer, Optional ByVal audit_mode As Boolean = False)
        Dim dt_single_record As DataTable = databutler.get_coll_by_id(coll_id)
        populate_object(dt_single_record)

        ' Required for cancel subroutine
        If audit_mode Then
            refresh_audit_dataset()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds audit_dataset from scratch on each call, so it reflects the property values at that
    ''' moment rather than the stored row. The columns mirror the fields written by populate_object,
    ''' except product_family_name and readable_collection_active, which are not captured.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        ''Setup datasets - necessary for the CRUD actions
        Me.audit_dataset = New DataSet("Collection")
        Dim collection_data As New DataTable("collections")
        collection_data.Columns.Add("id", GetType(Integer))
        collection_data.Columns.Add("active", GetType(Integer))
        collection_data.Columns.Add("public_item", GetType(Integer))
        collection_data.Columns.Add("collection_name", GetType(String))
        collection_data.Columns.Add("collection_full_name", GetType(String))
        collection_data.Columns.Add("description", GetType(String))
        collection_data.Columns.Add("image_filename", GetType(String))
        collection_data.Columns.Add("display_order", GetType(Integer))
        collection_data.Columns.Add("display_on_sydavia_site", GetType(Integer))
        collection_data.Columns.Add("display_on_oblavik_site", GetType(Integer))
        collection_data.Columns.Add("display_in_caption", GetType(Integer))
        collection_data.Columns.Add("lock_timestamp", GetType(DateTime))
        collection_data.Columns.Add("lock_user_id", GetType(Integer))

        Dim drow As DataRow
        drow = collection_data.NewRow
        ' DataTable column lookup ignores case when there is no exact match, so "ID" reaches the
        ' column added as "id".
        drow("ID") = Me.ID
        drow("active") = Me.active
        drow("public_item") = Me.public_item
        drow("collection_name") = Me.collection_name
        drow("collection_full_name") = Me.collection_full_name
        drow("description") = Me.description
        drow("image_filename") = Me.image_filename
        drow("display_order") = Me.display_order
        drow("display_on_sydavia_site") = Me.display_on_sydavia_site
        drow("display_on_oblavik_site") = Me.display_on_oblavik_site
        drow("display_in_caption") = Me.display_in_caption
        ' The column is DateTime, so only a value IsDate accepts is stored; the empty string used
        ' for a null lock becomes DBNull, since assigning it directly would throw.
        If IsDate(Me.lock_timestamp) Then
            drow("lock_timestamp") = Me.lock_timestamp
        Else
            drow("lock_timestamp") = DBNull.Value
        End If
        drow("lock_user_id") = Me.lock_user_id

        collection_data.Rows.Add(drow)

        Me.audit_dataset.Tables.Add(collection_data)
    End Sub

    ''' <summary>
    ''' Copies the row into the properties only when the table has exactly one row; zero or several
    ''' rows leave the object untouched. Every column except lock_timestamp and product_family_name
    ''' goes through CInt or CStr, so a null in any of them throws InvalidCastException.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)

        If dt_single_record.Rows.Count = 1 Then
            With dt_single_record.Rows(0)
                Me.ID = CInt(.Item("ID"))
                Me.active = CInt(.Item("active"))
                Me.public_item = CInt(.Item("public_item"))
                Me.collection_name = CStr(.Item("collection_name"))
                Me.collection_full_name = CStr(.Item("collection_full_name"))
                Me.description = CStr(.Item("description"))
                Me.image_filename = CStr(.Item("image_filename"))
                Me.display_order = CInt(.Item("display_order"))
                Me.display_on_sydavia_site = CInt(.Item("display_on_sydavia_site"))
                Me.display_on_oblavik_site = CInt(.Item("display_on_oblavik_site"))
                Me.display_in_caption = CInt(.Item("display_in_caption"))

                If IsDBNull(.Item("lock_timestamp")) Then
                    Me.lock_timestamp = String.Empty
                Else
                    Me.lock_timestamp = CStr(.Item("lock_timestamp"))
                End If
                Me.lock_user_id = CInt(.Item("lock_user_id"))

                ' Checking the column first lets the same method read queries with and without
                ' product_family_name; absence and null both give an empty string.
                If dt_single_record.Columns.Contains("product_family_name") Then
                    If Not IsDBNull(.Item("product_family_name")) Then
                        Me.product_family_name = CStr(.Item("product_family_name"))
                    Else
                        Me.product_family_name = String.Empty
                    End If
                Else
                    Me.product_family_name = String.Empty
                End If
            End With
        End If

    End Sub

    ''' <summary>
    ''' Returns whatever databutler.save_coll returns; get_temp_record_id uses that value as the id
    ''' of a newly inserted record.
    ''' </summary>
    Function Save() As Integer
        Return databutler.save_coll(Me)
    End Function

    ''' <summary>
    ''' Uses none of the object's own fields: both arguments go straight to the data layer, and the
    ''' count is read from the first result row, so at least one row must come back.
    ''' </summary>
    Function collection_name_duplicate_count(ByVal collection_name As String, ByVal existing_id As Integer) As Integer
        Dim dt_single_record As DataTable

        dt_single_record = databutler.collection_name_duplicate_count(collection_name, existing_id)

        Return CInt(dt_single_record.Rows(0).Item("duplicate_count"))
    End Function

    Sub delete()
        databutler.delete_collection(Me.ID)
    End Sub
    ''' <summary>
    ''' Hands out a record id for a new edit. It first tries to recycle an expired, unused record
    ''' from databutler and inserts a new one only when none comes back; either way the record is
    ''' saved already locked to edit_user_id with the current time.
    ''' </summary>
    Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
        Dim this_id As Integer = 0

        Dim dt_single_record As DataTable = databutler.get_expired_unused_coll_record
        populate_object(dt_single_record)

        ' Me.ID is converted to Boolean, so any nonzero id means a record was loaded; 0, left when
        ' no single row came back, falls to the insert branch. The recycled record keeps its id,
        ' so Save's return value is not needed here.
        If Me.ID Then
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            Save()
            this_id = Me.ID
        Else
            ' A blank, inactive, non-public record is inserted and locked at once, so other users'
            ' lock requests see it as held.
            Me.active = cSNC_ACTIVE_STATES.inactive
            Me.public_item = cSNC_PUBLIC_STATES.not_public_item
            Me.collection_name = ""
            Me.collection_full_name = ""
            Me.description = ""
            Me.image_filename = ""
            Me.display_order = 0
            Me.display_on_sydavia_site = 0
            Me.display_on_oblavik_site = 0
            Me.display_in_caption = 0

            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            this_id = databutler.save_coll(Me)
        End If

        Return this_id
    End Function
    Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        ' This function expects 3 arguments: target_user_id : the user that is attempting to establish the lock,
        '                                    target_record_id : the id of the record we are trying to lock, my_lock_timestamp : What time *this user* thinks it is for datestamping the record.
        ' If successful (no other record holds a valid lock on this one) then this function will return the records lock_timestamp and current lock_user_id of the user attempting the lock, result code 1 (can proceed to edit) and an empty message
        ' Else, it will return the *other user's* lock_timestamp and lock_user_id, a warning code of 0  and a warning message to indicate the cause of the block.

        Dim result_code As Integer
        Dim result_code_string As String
        Dim lock_timestamp_string As String
        Dim lock_user_id_string As String

        Dim result_lock_timestamp As String = String.Empty
        Dim result_lock_user_id As Integer = 0
        Dim result_status As Integer = 0

        ' Reloading first means the lock check compares against the stored lock, not stale values
        ' held in this object, and replaces those values.
        Dim dt_single_record As DataTable = databutler.get_coll_by_id(target_record_id)
        populate_object(dt_single_record)

        If Me.ID Then

            ' In this branch the result keeps an empty timestamp and a user id of 0 (Nothing for
            ' an Integer), so array(1) is empty and array(2) is "0", unlike the other success
            ' paths.
            If Me.lock_user_id = 0 Then
                '-- Free to edit
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Me.Save()
                result_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                result_lock_timestamp = ""
                result_lock_user_id = Nothing
            Else

                ' The lock belongs to another user; it may be taken over only once it is older
                ' than the application-wide auto_logout_interval.
                If Not Me.lock_user_id = edit_user_id Then
                    ' if current lock has been expired then allow user to acquire new lock
                    Dim auto_logout_interval As Integer
                    ' The application setting is in minutes and becomes seconds here, so 20 gives
                    ' 1200. CDate needs lock_timestamp to parse whenever a lock user is set.
                    auto_logout_interval = CInt(HttpContext.Current.Application("auto_logout_interval")) * 60
                    ' The test is strictly greater: with 1200 seconds allowed, a lock 1200 seconds
                    ' old still blocks and one 1201 seconds old is taken over.
                    If CInt(DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now)) > auto_logout_interval Then
                        ' - The lock is expired - grab the lock and allow user to proceed
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Me.Save()
                        result_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        result_lock_timestamp = ""
                        result_lock_user_id = Nothing
                    Else
                        ' When blocked, nothing is saved, and the holder's timestamp and id are
                        ' returned below.
                        result_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    ' Comes from same user, allow user to proceed
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    Me.Save()
                    result_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    result_lock_timestamp = ""
                    result_lock_user_id = Nothing
                End If

                ' Runs for every branch where a lock user was already set. On takeover or renewal
                ' it returns the values just saved, on a block the holder's values, replacing the
                ' blanks assigned above.
                result_lock_timestamp = Me.lock_timestamp
                result_lock_user_id = Me.lock_user_id
            End If
        Else
            result_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            result_lock_timestamp = ""
            result_lock_user_id = Nothing
        End If

        result_code = result_status
        result_code_string = CStr(result_code)

        lock_timestamp_string = CStr(result_lock_timestamp)
        lock_user_id_string = CStr(result_lock_user_id)

        ' An upper bound of 2 gives three elements: result code, lock timestamp and lock user id.
        Dim result_array(2) As String

        ' Response contents:
        ' If acquiring the record lock is impossible or unguaranteed, then array(0) will contain an error code and array(1) will contain the other lock_timestamp and array(2) will contain the other lock_user_id.  In this case, the user is forced to quit the record and the result code is used to display an appropriate message
        ' If acquiring the record lock is successful, then array (0) will contain 1 and array(1) will hold this lock_timestamp and array(2) will hold this lock_user_id.
        ' In either case, Ajax will handle the OnSuccess event and process accordingly

        result_array(0) = result_code_string
        result_array(1) = lock_timestamp_string
        result_array(2) = lock_user_id_string

        Return result_array
    End Function

    ''' <summary>
    ''' Passes straight to the data layer and does not read or change this object's fields.
    ''' </summary>
    Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        databutler.collection_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub

End Class

''' <summary>
''' Typed list of coll objects over CollectionBase. Each get_ method appends without clearing, so
''' calling two of them on one instance gives the combined rows.
''' </summary>
Public Class coll_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As coll)
        MyBase.List.Add(NewObj)
    End Sub
    Default Public ReadOnly Property coll(ByVal Index As Integer) As coll
        Get
            Return CType(List.Item(Index), coll)
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Builds one coll per row with the same conversions as coll.populate_object, so the same
    ''' columns must be non-null, and also fills readable_collection_active.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)

        For Each dr_row As DataRow In dt_all_records.Rows
            Dim one_coll As New coll
            With one_coll
                .ID = CInt(dr_row.Item("ID"))
                .active = CInt(dr_row.Item("active"))
                .public_item = CInt(dr_row.Item("public_item"))
                .collection_name = CStr(dr_row.Item("collection_name"))
                .collection_full_name = CStr(dr_row.Item("collection_full_name"))
                .description = CStr(dr_row.Item("description"))
                .image_filename = CStr(dr_row.Item("image_filename"))
                .display_order = CInt(dr_row.Item("display_order"))
                .display_on_sydavia_site = CInt(dr_row.Item("display_on_sydavia_site"))
                .display_on_oblavik_site = CInt(dr_row.Item("display_on_oblavik_site"))
                .display_in_caption = CInt(dr_row.Item("display_in_caption"))

                If IsDBNull(dr_row.Item("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = CStr(dr_row.Item("lock_timestamp"))
                End If
                .lock_user_id = CInt(dr_row.Item("lock_user_id"))

                If dt_all_records.Columns.Contains("product_family_name") Then
                    If Not IsDBNull(dr_row.Item("product_family_name")) Then
                        .product_family_name = CStr(dr_row.Item("product_family_name"))
                    Else
                        .product_family_name = String.Empty
                    End If
                Else
                    .product_family_name = String.Empty
                End If

                ' Added to improve list
                If dr_row.Item("active") = 1 Then
                    .readable_collection_active = "Active"
                Else
                    .readable_collection_active = "Inactive"
                End If

            End With
            Me.Add(one_coll)
        Next
    End Sub

    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_coll_collection
        populate_object(dt_all_records)
    End Sub

    Public Sub get_available_library_permission_collections_by_retailer(ByVal retailer_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_available_library_permission_collections_by_retailer(retailer_id)
        populate_object(dt_all_records)
    End Sub


    Public Sub get_collections_by_product_family_id(ByVal target_product_family_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_collections_by_product_family_id(target_product_family_id)
        populate_object(dt_all_records)
    End Sub
    Public Sub get_active_coll_collections()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_coll_collections
        populate_object(dt_all_records)
    End Sub
    Public Sub get_active_public_coll_collections_for_website()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_public_coll_collections_for_website
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Returns the rows as a DataTable rather than coll objects, with a readable_collection_active
    ''' column added and filled by the same rule as populate_object.
    ''' </summary>
    Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_results As DataTable
        dt_results = databutler.get_all_index_items_coll_collection_dt(order_string, dt_list_filters)

        ' Add a column that will contain the translated data column
        Dim readable_active_column As New DataColumn("readable_collection_active", GetType(String))
        dt_results.Columns.Add(readable_active_column)

        For Each lcl_row As DataRow In dt_results.Rows
            If lcl_row.Item("active") = 1 Then
                lcl_row.Item("readable_collection_active") = "Active"
            Else
                lcl_row.Item("readable_collection_active") = "Inactive"
            End If
        Next

        ' Rearrange the columns to put the id, readable active, active and collection name columns first
        ' (other columns are unaffected)
        Dim lcl_tools As New class_tools

        ' An upper bound of 3 gives four names. set_columns_order drops any name the table lacks
        ' and gives the rest ordinals from 0 upward in this order; with all four present, ID lands
        ' at 0 and collection_name at 3, and the other columns follow in their previous relative
        ' order.
        Dim first_three_column_names(3) As String
        first_three_column_names(0) = "ID"
        first_three_column_names(1) = "readable_collection_active"
        first_three_column_names(2) = "active"
        first_three_column_names(3) = "collection_name"

        dt_results = lcl_tools.set_columns_order(dt_results, first_three_column_names)
        Return dt_results
    End Function
    Public Sub get_active_coll_collections_linked_to_redundant_ranges()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_coll_collections_linked_to_redundant_ranges
        populate_object(dt_all_records)
    End Sub
End Class
