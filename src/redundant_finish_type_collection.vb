''' <summary>
''' Holds a list of redundant_finish_type objects built from DataTables returned by databutler. Each
''' loading Sub passes its table to populate_object. That method creates one object per row, fills
''' its fields and its two readable text fields, and appends it with Add. Nothing clears the list
''' first, so repeated loads on one instance accumulate. The _dt Functions return databutler's
''' tables unchanged, except get_all_index_items_dt, which adds and fills the readable columns and
''' reorders them for a list view.
''' </summary>
Public Class redundant_finish_type_collection
    Inherits CollectionBase
    ''' <summary>
    ''' Accepting only redundant_finish_type keeps the cast in the default property valid for every
    ''' stored item.
    ''' </summary>
    Public Sub Add(ByVal NewObj As redundant_finish_type)
        'Add item to collection
        List.Add(NewObj)
    End Sub
    ''' <summary>
    ''' Provides access to the items in the collection by index.
    ''' </summary>
    ''' <param name="Index">The index number of the item to be returned.</param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Default ReadOnly Property redundant_finish_type(ByVal Index As Integer) As redundant_finish_type
        Get
            Dim c As redundant_finish_type
            ' An index outside 0 to Count-1 makes List.Item throw ArgumentOutOfRangeException.
            c = CType(List.Item(Index), redundant_finish_type)
            Return c
        End Get
    End Property

    Public Sub populate_object(dt_all_records As DataTable)
        ' One new object per row in table order; an empty table adds nothing and existing items
        ' are kept.
        For Each dr As DataRow In dt_all_records.Rows
            Dim c As New redundant_finish_type
            With c
                ' Columns assigned without a null check need a non-null value in every row, or the
                ' conversion throws partway through, leaving earlier rows added.
                .redundant_status = dr("redundant_status")
                ' Null timestamps become empty strings, so the properties never receive DBNull.
                If IsDBNull(dr("redundant_timestamp")) Then
                    .redundant_timestamp = String.Empty
                Else
                    .redundant_timestamp = dr("redundant_timestamp")
                End If
                .ID = dr("ID")
                .active = dr("active")
                .public_item = dr("public_item")
                .live = dr("live")
                .name = dr("name")
                .description = dr("description")
                .SEO_phrase = dr("SEO_phrase")
                .include_in_name = dr("include_in_name")
                .display_on_site = dr("display_on_site")
                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If
                .lock_user_id = dr("lock_user_id")
                ' Unlike redundant_finish_type's own populate_object, this also fills both
                ' readable fields: active 1 gives Active and any other value Inactive,
                ' include_in_name 1 gives Show and any other value Hide. For example, active 0
                ' with include_in_name 1 gives Inactive and Show.
                If dr("active") = 1 Then
                    .readable_redundant_finish_type_active = "Active"
                Else
                    .readable_redundant_finish_type_active = "Inactive"
                End If
                If dr("include_in_name") = 1 Then
                    .readable_redundant_finish_type_include_in_name = "Show"
                Else
                    .readable_redundant_finish_type_include_in_name = "Hide"
                End If
            End With
            Add(c)
        Next dr

    End Sub
    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        ' The argument-free call loads every index item with no filter or ordering passed.
        dt_all_records = databutler.get_all_index_items_redundant_finish_type_collection
        populate_object(dt_all_records)
    End Sub
    ''' <summary>
    ''' Populates collection with the redundant finish types used by products in range
    ''' </summary>
    ''' <param name="target_range_id">Database row id of the required range</param>
    ''' <remarks></remarks>
    Public Sub get_redundant_finish_types_by_products_in_range(target_range_id As Integer)
        Dim dt_all_records As New DataTable
        ' The range id goes to databutler unchecked; an id with no matches leaves the collection
        ' unchanged.
        dt_all_records = databutler.get_redundant_finish_types_by_products_in_range(target_range_id)
        populate_object(dt_all_records)
    End Sub
    Public Function get_distinct_redundant_finish_types_by_products_id_csv_dt(product_id_csv As String) As DataTable
        Dim dt_target As New DataTable
        ' product_id_csv must not be Nothing because Trim is called on it; blank input skips the
        ' query and returns an empty table with no columns.
        If product_id_csv.Trim.Length > 0 Then
            dt_target = databutler.get_distinct_redundant_finish_types_by_products_id_csv_dt(product_id_csv)
        End If
        Return dt_target
    End Function
    Public Sub get_active_redundant_finish_types()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_redundant_finish_types()
        populate_object(dt_all_records)
    End Sub
    Public Sub get_dos_active_redundant_finish_types()
        Dim dt_all_records As New DataTable
        ' Same pattern as get_active_redundant_finish_types, with rows chosen by a different
        ' databutler query.
        dt_all_records = databutler.get_dos_active_redundant_finish_types()
        populate_object(dt_all_records)
    End Sub
    Public Function get_finishes_and_redundant_finish_types_by_finish_id_csv_dt(finish_id_csv As String) As DataTable
        Dim dt_target As New DataTable
        ' Same blank check as above; whitespace-only finish_id_csv returns an empty table without
        ' querying.
        If finish_id_csv.Trim.Length > 0 Then
            dt_target = databutler.get_finishes_and_redundant_finish_types_by_finish_id_csv_dt(finish_id_csv)
        End If
        Return dt_target
    End Function
    Public Sub get_dos_active_redundant_finish_types_in_use_by_ranges(range_id_csv As String)
        Dim dt_all_records As New DataTable
        ' Unlike the _dt Functions, this applies no blank check, so an empty CSV still reaches
        ' databutler.
        dt_all_records = databutler.get_dos_active_redundant_finish_types_in_use_by_ranges(range_id_csv)
        populate_object(dt_all_records)
    End Sub
    Public Function get_all_index_items_dt(order_string As String, dt_list_filters As DataTable, target_class As Object) As DataTable
        ' The same databutler name as in get_all_index_items, called with ordering and filter
        ' arguments; two string columns are added to its table before the rows are filled.
        Dim dt_filtered_active_items As DataTable = databutler.get_all_index_items_redundant_finish_type_collection(order_string, dt_list_filters)
        dt_filtered_active_items.Columns.Add(New DataColumn("readable_redundant_finish_type_active", GetType(String)))
        dt_filtered_active_items.Columns.Add(New DataColumn("readable_redundant_finish_type_include_in_name", GetType(String)))
        For Each dr As DataRow In dt_filtered_active_items.Rows
            If dr("active") = 1 Then
                dr("readable_redundant_finish_type_active") = "Active"
            Else
                dr("readable_redundant_finish_type_active") = "Inactive"
            End If
            ' Uses the same Show/Hide rule as populate_object, so the list and the objects read
            ' alike.
            If dr("include_in_name") = 1 Then
                dr("readable_redundant_finish_type_include_in_name") = "Show"
            Else
                dr("readable_redundant_finish_type_include_in_name") = "Hide"
            End If
        Next dr

        Dim my_class_tools As New class_tools
        ' Each readable column is placed before its raw value column;
        ' class_tools.set_columns_order returns the table that is passed back.
        Dim new_columns_order() As String = {"ID", "readable_redundant_finish_type_active", "active", "name", "readable_redundant_finish_type_include_in_name", "include_in_name"}
        dt_filtered_active_items = my_class_tools.set_columns_order(dt_filtered_active_items, new_columns_order)
        Return dt_filtered_active_items
    End Function
    Public Function get_range_redundant_finish_types_csv_by_range_dt(target_range_id As Integer) As DataTable
        Dim dt_target As New DataTable
        ' These pass-through Functions do no blank or range check; ids and CSVs go to databutler
        ' as given.
        dt_target = databutler.get_range_redundant_finish_types_csv_by_range_dt(target_range_id)
        Return dt_target
    End Function
    Public Function get_range_redundant_finish_types_csv_by_range_and_permitted_finishes_dt(target_range_id As Integer, finish_id_csv As String) As DataTable
        Dim dt_target As New DataTable
        dt_target = databutler.get_range_redundant_finish_types_csv_by_range_and_permitted_finishes_dt(target_range_id, finish_id_csv)
        Return dt_target
    End Function
    Public Function get_redundant_range_redundant_finish_types_csv_by_range_dt(target_range_id As Integer) As DataTable
        Dim dt_target As New DataTable
        dt_target = databutler.get_redundant_range_redundant_finish_types_csv_by_range_dt(target_range_id)
        Return dt_target
    End Function
    Public Function get_redundant_finishes_and_redundant_finish_types_by_finish_id_csv_dt(finish_id_csv As String) As DataTable
        Dim dt_target As New DataTable
        ' The blank check guards Trim and skips the query, returning an empty table for blank
        ' input.
        If finish_id_csv.Trim.Length > 0 Then
            dt_target = databutler.get_redundant_finishes_and_redundant_finish_types_by_finish_id_csv_dt(finish_id_csv)
        End If
        Return dt_target
    End Function
    Public Function get_redundant_range_redundant_finish_types_csv_by_range_and_permitted_finishes_dt(target_range_id As Integer, finish_id_csv As String) As DataTable
        Dim dt_target As New DataTable
        dt_target = databutler.get_redundant_range_redundant_finish_types_csv_by_range_and_permitted_finishes_dt(target_range_id, finish_id_csv)
        Return dt_target
    End Function
    Public Sub get_redundant_finish_types_linked_to_redundant_finishes()
        Dim dt_all_records As New DataTable
        ' Appends after existing items, as the other loaders do.
        dt_all_records = databutler.get_redundant_finish_types_linked_to_redundant_finishes
        populate_object(dt_all_records)
    End Sub
End Class
