''' <summary>
''' Holds a list of redundant_finish objects and fills it from DataTables returned by databutler.
''' Each loading Sub fetches a table and passes it to populate_object. That method builds one
''' redundant_finish per row and appends it through Add. Nothing clears the list first, so repeated
''' loads on one instance accumulate. The _dt Functions skip the objects and return databutler's
''' tables. get_all_index_items_dt also adds a readable active column, blanks hidden finish type
''' names and reorders the columns for a list view.
''' </summary>
Public Class redundant_finish_collection
    Inherits CollectionBase

    ''' <summary>
    ''' Accepting only redundant_finish keeps every stored item castable in the default property
    ''' below.
    ''' </summary>
    Public Sub Add(ByVal NewObj As redundant_finish)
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
    Public Default ReadOnly Property redundant_finish(ByVal Index As Integer) As redundant_finish
        Get
            Dim c As redundant_finish
            ' An index outside 0 to Count-1 makes List.Item throw ArgumentOutOfRangeException
            ' rather than return Nothing.
            c = CType(List.Item(Index), redundant_finish)
            Return c
        End Get
    End Property

    Public Sub populate_object(dt_all_records As DataTable)
        ' Creates one object per row in table order; an empty table adds nothing, and earlier
        ' items stay ahead of the new ones.
        For Each dr As DataRow In dt_all_records.Rows
            Dim c As New redundant_finish
            With c
                ' Columns read without a null check, like this one, need a non-null value in every
                ' row; otherwise the conversion throws and the loop stops, with earlier rows
                ' already added.
                .redundant_status = dr("redundant_status")
                ' A null timestamp becomes an empty string, so the property never receives DBNull.
                If IsDBNull(dr("redundant_timestamp")) Then
                    .redundant_timestamp = String.Empty
                Else
                    .redundant_timestamp = dr("redundant_timestamp")
                End If
                .ID = dr("ID")
                .active = dr("active")
                .public_item = dr("public_item")
                .live = dr("live")
                .finish_name = dr("finish_name")
                .finish_code = dr("finish_code")
                .finish_type_id = dr("finish_type_id")
                .SEO_phrase = dr("SEO_phrase")
                .image_filename = dr("image_filename")
                ' IsNumeric is False for DBNull and for non-numeric text, so those rows store
                ' Nothing instead of throwing; each colour value below repeats this test.
                If IsNumeric(dr("r_value")) Then
                    .r_value = dr("r_value")
                Else
                    .r_value = Nothing
                End If
                If IsNumeric(dr("g_value")) Then
                    .g_value = dr("g_value")
                Else
                    .g_value = Nothing
                End If
                If IsNumeric(dr("b_value")) Then
                    .b_value = dr("b_value")
                Else
                    .b_value = Nothing
                End If
                If IsNumeric(dr("c_value")) Then
                    .c_value = dr("c_value")
                Else
                    .c_value = Nothing
                End If
                If IsNumeric(dr("m_value")) Then
                    .m_value = dr("m_value")
                Else
                    .m_value = Nothing
                End If
                If IsNumeric(dr("y_value")) Then
                    .y_value = dr("y_value")
                Else
                    .y_value = Nothing
                End If
                If IsNumeric(dr("k_value")) Then
                    .k_value = dr("k_value")
                Else
                    .k_value = Nothing
                End If
                .display_on_tab = dr("display_on_tab")
                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If
                .lock_user_id = dr("lock_user_id")
                ' The type name stays empty unless include_in_name is non-null and equals 1 and
                ' finish_type_name is non-null; include_in_name 0 leaves it empty even when the
                ' row has a type name.
                .finish_type_name = String.Empty
                If IsDBNull(dr("include_in_name")) = False Then
                    If dr("include_in_name") = 1 AndAlso IsDBNull(dr("finish_type_name")) = False Then
                        .finish_type_name = dr("finish_type_name")
                    End If
                End If
                .full_name_and_type = ""
                ' Indexing a column the table lacks throws, and the empty Catch then leaves the
                ' empty string set above, so tables without this column still load.
                Try
                    If IsDBNull(dr("full_name_and_type")) = False Then
                        .full_name_and_type = dr("full_name_and_type")
                    End If
                Catch ex As Exception
                End Try
            End With
            Add(c)
        Next dr
    End Sub

    ''' <summary>
    ''' Populates collection with all index items
    ''' </summary>
    ''' <remarks>Populates whole collection without any filters</remarks>
    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        ' The new DataTable is replaced at once by databutler's result, the unfiltered list.
        dt_all_records = databutler.get_all_index_items_redundant_finish_collection
        populate_object(dt_all_records)
    End Sub
    Public Sub get_available_redundant_finishes_including_current_finish(range_id As Integer, current_product_finish_id As Integer)
        Dim dt_all_records As New DataTable
        ' With range_id 0 no query runs and the table stays empty, so both populate_object calls
        ' add nothing and the collection keeps what it already held.
        If range_id = 0 Then
            populate_object(dt_all_records)
        Else
            dt_all_records = databutler.get_available_redundant_finishes_including_current_finish(range_id, current_product_finish_id)
        End If
        populate_object(dt_all_records)
    End Sub
    Public Sub get_available_redundant_finishes_by_range(range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_available_redundant_finishes_by_range(range_id)
        populate_object(dt_all_records)
    End Sub
    Public Sub get_current_active_redundant_finishes_by_finish_code(finish_code As String)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_current_active_redundant_finishes_by_finish_code(finish_code)
        populate_object(dt_all_records)
    End Sub
    Public Function get_distinct_redundant_finishes_by_products_id_csv_dt(product_id_csv As String) As DataTable
        Dim dt_target As New DataTable
        ' Trim is called on product_id_csv, so it must not be Nothing; blank or whitespace-only
        ' input skips the query and returns an empty table with no columns.
        If product_id_csv.Trim.Length > 0 Then
            dt_target = databutler.get_distinct_redundant_finishes_by_products_id_csv_dt(product_id_csv)
        End If
        Return dt_target
    End Function
    Public Function get_finish_type_redundant_finishes_csv_by_finish_type_dt(finish_type_id As Integer) As DataTable
        Dim dt_target As New DataTable
        ' These pass-through Functions do no blank check, so any id or CSV goes to databutler as
        ' given.
        dt_target = databutler.get_finish_type_redundant_finishes_csv_by_finish_type_dt(finish_type_id)
        Return dt_target
    End Function
    Public Function get_redundant_finishes_and_range_parent_by_range_id_csv_dt(range_id_csv As String) As DataTable
        Dim dt_target As New DataTable
        dt_target = databutler.get_redundant_finishes_and_range_parent_by_range_id_csv_dt(range_id_csv)
        Return dt_target
    End Function

    Public Function get_redundant_finish_type_finishes_csv_by_finish_type_and_permitted_finishes_dt(finish_type_id As Integer, finish_id_csv As String) As DataTable
        Dim dt_target As New DataTable
        dt_target = databutler.get_redundant_finish_type_finishes_csv_by_finish_type_and_permitted_finishes_dt(finish_type_id, finish_id_csv)
        Return dt_target
    End Function
    Public Function get_all_index_items_dt(order_string As String, dt_list_filters As DataTable, target_class As Object) As DataTable
        ' The returned table is changed in place: a readable status column is added, type names
        ' are blanked row by row, then the columns are reordered.
        Dim dt_filtered_active_items As DataTable = databutler.get_all_index_items_redundant_finish_collection_dt(order_string, dt_list_filters)
        dt_filtered_active_items.Columns.Add(New DataColumn("readable_finish_active", GetType(String)))
        For Each dr As DataRow In dt_filtered_active_items.Rows
            ' Only active equal to 1 reads Active; 0 or any other value reads Inactive.
            If dr("active") = 1 Then
                dr("readable_finish_active") = "Active"
            Else
                dr("readable_finish_active") = "Inactive"
            End If
            'clear finish type name unless it is to be included in name
            If IsDBNull(dr("include_in_name")) = False Then
                ' The name is blanked when include_in_name is 0 or null, so a value such as 2
                ' keeps it here, while populate_object keeps it only for 1.
                If dr("include_in_name") = 0 AndAlso IsDBNull(dr("finish_type_name")) = False Then
                    dr("finish_type_name") = ""
                End If
            Else
                dr("finish_type_name") = ""
            End If
        Next dr

        Dim my_class_tools As New class_tools
        ' This order list goes to class_tools.set_columns_order, and the table it returns replaces
        ' the local one and is what the caller gets.
        Dim new_columns_order() As String = {"ID", "active", "readable_finish_active", "finish_name", "finish_code", "finish_type_id", "finish_type_name"}
        dt_filtered_active_items = my_class_tools.set_columns_order(dt_filtered_active_items, new_columns_order)

        Return dt_filtered_active_items
    End Function
    Public Sub get_report_redundant_finishes()
        Dim dt_all_records As New DataTable
        ' Like the other loaders, appends report rows after any items already present.
        dt_all_records = databutler.get_report_redundant_finishes
        populate_object(dt_all_records)
    End Sub
End Class
