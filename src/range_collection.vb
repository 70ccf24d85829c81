' Holds range objects in a CollectionBase list and fills that list from DataTables returned by
' databutler queries. Each loader Sub runs one query and hands the table to populate_object, which
' turns every row into a new range and appends it. The list is never cleared, so calling two
' loaders on one instance yields the rows of both. The Functions ending in _dt return the query's
' DataTable directly and leave the list untouched. get_all_index_items_dt also adds a readable
' active column for index listings.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data

''' <summary>
''' Typed wrapper over CollectionBase: Add accepts only range and the default indexer casts back to
''' range, while the inherited List itself stores plain Object.
''' </summary>
Public Class range_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As range)
        List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' Default indexer, so items read as collection(i); the index goes straight to List, so a value
    ''' outside 0 to Count - 1 raises an exception from the underlying list.
    ''' </summary>
    Default Public ReadOnly Property range(ByVal Index As Integer) As range
        Get
            Dim c As range
            c = CType(List(Index), range)
            Return c
        End Get
    End Property

    ''' <summary>
    ''' Starts with an empty list; items arrive only through Add or the loader methods below.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Appends one range per row, in row order, without clearing what is already held; an empty
    ''' table adds nothing. Only lock_timestamp and collection_name are checked for DBNull and
    ''' mapped to an empty string. Every other column read here must exist and be non-null, since
    ''' CType of DBNull to Integer or String throws an InvalidCastException.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each dr_current_record As DataRow In dt_all_records.Rows
            Dim my_range As New range
            With my_range
                .ID = CType(dr_current_record.Item("ID"), Integer)
                .active = CType(dr_current_record.Item("active"), Integer)
                .public_item = CType(dr_current_record.Item("public_item"), Integer)
                .range_name = CType(dr_current_record.Item("range_name"), String)
                .range_code = CType(dr_current_record.Item("range_code"), String)
                .collection_id = CType(dr_current_record.Item("collection_id"), Integer)
                .range_description = CType(dr_current_record.Item("range_description"), String)
                .SEO_phrase = CType(dr_current_record.Item("SEO_phrase"), String)
                .page_title = CType(dr_current_record.Item("page_title"), String)
                .page_description = CType(dr_current_record.Item("page_description"), String)
                .bespoke_painted = CType(dr_current_record.Item("bespoke_painted"), Integer)
                .tailored_fit = CType(dr_current_record.Item("tailored_fit"), Integer)
                .simply_sydavia = CType(dr_current_record.Item("simply_sydavia"), Integer)
                ' A null lock time becomes an empty string rather than Nothing, so lock_timestamp
                ' is never Nothing when it comes from this loader.
                If IsDBNull(dr_current_record.Item("lock_timestamp")) Then .lock_timestamp = String.Empty Else .lock_timestamp = CType(dr_current_record.Item("lock_timestamp"), String)
                .lock_user_id = CType(dr_current_record.Item("lock_user_id"), Integer)
                ' collection_name may be null in the result, and is then stored as an empty
                ' string.
                If Not IsDBNull(dr_current_record.Item("collection_name")) Then .collection_name = CType(dr_current_record.Item("collection_name"), String) Else .collection_name = String.Empty
            End With
            Add(my_range)
        Next
    End Sub

    ''' <summary>
    ''' Appends the ranges of one collection; call it on a new instance if only that collection's
    ''' ranges are wanted.
    ''' </summary>
    Public Sub get_ranges_by_collection_id(ByVal collection_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_ranges_by_collection_id(collection_id)
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Both filters default to 0 and are passed to the query unchanged; what a 0 selects is decided
    ''' inside databutler.
    ''' </summary>
    Public Sub get_all_index_items(Optional ByVal target_active_state As Integer = 0,
                                   Optional ByVal target_public_state As Integer = 0)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_range_collection(target_active_state, target_public_state)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_current_active_ranges_by_range_code(ByVal range_code As String)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_current_active_ranges_by_range_code(range_code)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_current_active_ranges_with_sample_door_products()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_current_active_ranges_with_sample_door_products()
        populate_object(dt_all_records)
    End Sub

    Public Sub get_active_public_website_ranges_in_collection_order()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_public_website_ranges_in_collection_order()
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Same pattern with a collection id plus the two optional state filters, which also default to
    ''' 0 and are forwarded as given.
    ''' </summary>
    Public Sub get_active_current_ranges_by_collection_id(ByVal collection_id As Integer,
                                                          Optional ByVal data_active_state As Integer = 0,
                                                          Optional ByVal data_public_state As Integer = 0)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_current_ranges_by_collection_id(collection_id, data_active_state, data_public_state)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_active_public_ranges_by_collection_id(ByVal collection_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_public_ranges_by_collection_id(collection_id)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_active_current_ranges()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_current_ranges()
        populate_object(dt_all_records)
    End Sub

    Public Sub get_all_active_current_ranges_for_association()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_active_current_ranges_for_association()
        populate_object(dt_all_records)
    End Sub

    Public Sub get_active_current_ranges_available_for_association_with_r1(ByVal current_range_1_id As Integer, ByVal current_range_2_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_current_ranges_available_for_association_with_r1(current_range_1_id, current_range_2_id)
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Chooses between two queries. When both ids are 0 the unfiltered query runs; if either is
    ''' non-zero, the filtered query gets both ids. For example (0, 0) uses the no-filter query,
    ''' while (7, 0) and (0, 3) go to the filtered query with the 0 passed through as is.
    ''' </summary>
    Public Sub get_active_current_ranges_available_for_association(ByVal include_r1_id As Integer, ByVal exclude_r2_id As Integer)
        Dim dt_all_records As New DataTable
        If include_r1_id = 0 And exclude_r2_id = 0 Then
            dt_all_records = databutler.get_active_current_ranges_available_for_association_no_filter()
        Else
            dt_all_records = databutler.get_active_current_ranges_available_for_association(include_r1_id, exclude_r2_id)
        End If
        populate_object(dt_all_records)
    End Sub

    Public Sub get_active_current_range_associates_by_range_id(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_current_range_associates_by_range_id(range_id)
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Returns the query's table directly; unlike the Sub loaders it adds nothing to this
    ''' collection.
    ''' </summary>
    Public Function get_active_range_sums_by_product_id_csv_dt(ByVal product_id_csv As String) As DataTable
        Return databutler.get_active_range_sums_by_product_id_csv_dt(product_id_csv)
    End Function

    Public Sub get_active_current_range_associates_by_product_id_csv(ByVal product_id_csv As String)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_current_range_associates_by_product_id_csv(product_id_csv)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_active_public_current_range_associates_by_product_id_csv(ByVal product_id_csv As String)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_public_current_range_associates_by_product_id_csv(product_id_csv)
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' An empty or whitespace-only CSV skips the database and returns a new DataTable with no
    ''' columns or rows, so callers cannot expect the query's columns in that case. A Nothing CSV
    ''' fails on Trim with a NullReferenceException.
    ''' </summary>
    Public Function get_active_public_current_ranges_by_product_id_csv_dt(ByVal product_id_csv As String) As DataTable
        Dim dt_all_records As New DataTable
        If Not product_id_csv.Trim.Length = 0 Then dt_all_records = databutler.get_active_public_current_ranges_by_product_id_csv_dt(product_id_csv)
        Return dt_all_records
    End Function

    ''' <summary>
    ''' Same blank-CSV guard as above: no query, and an empty, column-less table comes back.
    ''' </summary>
    Public Function get_distinct_ranges_by_product_id_csv_dt(ByVal product_id_csv As String) As DataTable
        Dim dt_all_records As New DataTable
        If Not product_id_csv.Trim.Length = 0 Then dt_all_records = databutler.get_distinct_ranges_by_product_id_csv_dt(product_id_csv)
        Return dt_all_records
    End Function

    ''' <summary>
    ''' Same guard as the _dt variant. For a blank CSV the empty table reaches populate_object,
    ''' which then adds no items.
    ''' </summary>
    Public Sub get_active_public_current_ranges_by_product_id_csv(ByVal product_id_csv As String)
        Dim dt_all_records As New DataTable
        If Not product_id_csv.Trim.Length = 0 Then dt_all_records = databutler.get_active_public_current_ranges_by_product_id_csv(product_id_csv)
        populate_object(dt_all_records)
    End Sub

    Public Function get_collection_ranges_csv_by_collection_dt(ByVal collection_id As Integer) As DataTable
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_collection_ranges_csv_by_collection_dt(collection_id)
        Return dt_all_records
    End Function

    ''' <summary>
    ''' Returns the table unchanged; range_id_csv goes to the query as given, with no blank check,
    ''' unlike the product CSV methods.
    ''' </summary>
    Public Function get_collection_ranges_csv_by_collection_and_permitted_collections_dt(ByVal collection_id As Integer, ByVal range_id_csv As String) As DataTable
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_collection_ranges_csv_by_collection_and_permitted_collections_dt(collection_id, range_id_csv)
        Return dt_all_records
    End Function

    ''' <summary>
    ''' Builds the admin index table. The filtered, ordered query result gets an extra
    ''' readable_range_active text column, then the table and the column_order list are handed to
    ''' tools.set_columns_order, and whatever that returns is the result.
    ''' </summary>
    Public Function get_all_index_items_dt(order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_all_records As DataTable = databutler.get_all_index_items_range_collection_dt(order_string, dt_list_filters)
        ' The column is added before the loop so each row can be written; it starts null in every
        ' row.
        dt_all_records.Columns.Add(New DataColumn("readable_range_active", GetType(String)))
        ' Only an active value equal to 1 gives "Active"; 0 or any other number gives "Inactive".
        For Each dr_current_record As DataRow In dt_all_records.Rows
            '  loop through records
            '  convert the ones with format problems...
            If dr_current_record("active") = 1 Then dr_current_record("readable_range_active") = "Active" Else dr_current_record("readable_range_active") = "Inactive"
        Next
        Dim tools As class_tools = New class_tools
        ' Puts readable_range_active directly after the raw active flag in the requested order.
        Dim column_order() As String = {"ID", "active", "readable_range_active", "collection_id", "collection_name", "range_name", "range_code", "range_description"}
        dt_all_records = tools.set_columns_order(dt_all_records, column_order)
        Return dt_all_records
    End Function

    Public Function get_active_public_site_ranges_dt() As DataTable
        Return databutler.get_active_public_site_ranges_dt()
    End Function

    ''' <summary>
    ''' finish_types_csv is forwarded without a blank check, unlike the finish-type lookup below.
    ''' </summary>
    Public Function get_range_search_results_dt(ByVal finish_types_csv As String) As DataTable
        Return databutler.get_range_search_results_dt(finish_types_csv)
    End Function

    ''' <summary>
    ''' Returns an empty, column-less table without a query when the finish types CSV is blank;
    ''' current_range_id is only used when the query runs.
    ''' </summary>
    Public Function get_active_public_finish_types_by_range_id_finish_types_csv_dt(ByVal current_range_id As Integer, ByVal final_search_finish_types_csv As String) As DataTable
        Dim dt_all_records As New DataTable
        If Not final_search_finish_types_csv.Trim.Length = 0 Then dt_all_records = databutler.get_active_public_finish_types_by_range_id_finish_types_csv_dt(current_range_id, final_search_finish_types_csv)
        Return dt_all_records
    End Function

    ''' <summary>
    ''' Appends to the list like the other loaders.
    ''' </summary>
    Public Sub get_range_associates_by_range_id(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_range_associates_by_range_id(range_id)
        populate_object(dt_all_records)
    End Sub

    Public Function get_report_ranges_dt() As DataTable
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_report_ranges_dt()
        Return dt_all_records
    End Function

End Class
