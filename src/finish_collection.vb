' Holds a list of finish objects and fills it from DataTables returned by databutler queries. Each
' Sub loader fetches a table and passes it to populate_object, which turns every row into a finish
' and appends it, so repeated loads add to the list rather than replacing it. The Function loaders
' return the DataTable itself and leave the list untouched. get_all_index_items_dt also adds a
' readable active column, blanks type names that should not be shown and reorders columns for
' display.
Imports Microsoft.VisualBasic
Imports System.Data

Public Class finish_collection
    Inherits CollectionBase
    ''' <summary>
    ''' Accepts only finish objects, so items added here cast back cleanly in the indexer.
    ''' </summary>
    Public Sub Add(ByVal NewObj As finish)
        Me.List.Add(NewObj)
    End Sub
    ''' <summary>
    ''' Default indexer; an Index outside the list raises ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property finish(ByVal Index As Integer) As finish
        Get
            Dim obj_finish As finish
            obj_finish = CType(List.Item(Index), finish)
            Return obj_finish
        End Get
    End Property
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Builds one finish per row with the same mapping as finish.populate_object, including
    ''' nullable colours, rgb_style and the optional type-name columns. It appends to the existing
    ''' list, and an empty table adds nothing.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        Dim dr As DataRow
        For Each dr In dt_all_records.Rows
            Dim item As New finish
            With item
                .ID = dr("ID")
                .active = dr("active")
                .public_item = dr("public_item")
                .finish_name = dr("finish_name")
                .finish_code = dr("finish_code")
                .finish_type_id = dr("finish_type_id")
                .SEO_phrase = dr("SEO_phrase")
                .image_filename = dr("image_filename")
                ' DBNull fails IsNumeric, so a missing colour component becomes Nothing.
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
                .display_order = dr("display_order")
                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If
                .lock_user_id = dr("lock_user_id")
                ' rgb_style is set only when all three components exist; for example, 0, 128 and
                ' 255 give rgb(0,128,255).
                If IsNumeric(.r_value) And IsNumeric(.g_value) And IsNumeric(.b_value) Then
                    .rgb_style = String.Format("rgb({0},{1},{2})", .r_value, .g_value, .b_value)
                End If
                '=========================================================================
                '   Handle values that may or may not be present in a given recordset
                '	based upon the presence of data columns
                '=========================================================================
                .raw_finish_type_name = String.Empty
                ' Optional columns are checked first because not every query feeding this method
                ' returns them.
                If dt_all_records.Columns.Contains("finish_type_name") AndAlso Not IsDBNull(dr("finish_type_name")) Then
                    .raw_finish_type_name = dr("finish_type_name")
                End If
                .finish_type_name = String.Empty
                ' The type name is kept for display only when include_in_name is 1.
                If dt_all_records.Columns.Contains("include_in_name") AndAlso Not IsDBNull(dr("include_in_name")) Then
                    If dr("include_in_name") = 1 AndAlso dt_all_records.Columns.Contains("finish_type_name") AndAlso Not IsDBNull(dr("finish_type_name")) Then
                        .finish_type_name = dr("finish_type_name")
                    End If
                End If
                .full_name_and_type = ""
                If dt_all_records.Columns.Contains("full_name_and_type") AndAlso Not IsDBNull(dr("full_name_and_type")) Then
                    .full_name_and_type = dr("full_name_and_type")
                End If
            End With
            Me.Add(item)
        Next
    End Sub
    ''' <summary>
    ''' The zero defaults are passed straight to databutler, which decides how they filter.
    ''' </summary>
    Public Sub get_all_index_items(Optional ByVal target_active_state As Integer = 0, Optional ByVal target_public_state As Integer = 0)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_finish_collection(target_active_state, target_public_state)
        Call populate_object(dt_all_records)
    End Sub
    Public Sub get_available_finishes_including_current_finish(ByVal range_id As Integer, ByVal current_product_finish_id As Integer)
        'Handles a new product when the range_id will be zero and the calling application should just display a blank pick list
        Dim dt_all_records As New DataTable
        ' A zero range skips the query; the new DataTable has no rows, so the collection stays
        ' empty and the caller gets a blank pick list.
        If range_id = 0 Then
            Call populate_object(dt_all_records)
        Else
            dt_all_records = databutler.get_available_finishes_including_current_finish(range_id, current_product_finish_id)
        End If
        Call populate_object(dt_all_records)
    End Sub
    Public Sub get_available_finishes_by_range(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_available_finishes_by_range(range_id)
        Call populate_object(dt_all_records)
    End Sub
    Public Sub get_available_product_finishes_by_range(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_available_product_finishes_by_range(range_id)
        Call populate_object(dt_all_records)
    End Sub
    Public Sub get_available_finishes_by_range_and_image(ByVal range_id As Integer, ByVal image_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_available_finishes_by_range_and_image(range_id, image_id)
        Call populate_object(dt_all_records)
    End Sub
    Public Sub get_current_active_finishes_by_finish_code(ByVal finish_code As String)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_current_active_finishes_by_finish_code(finish_code)
        Call populate_object(dt_all_records)
    End Sub
    ''' <summary>
    ''' A blank or whitespace-only CSV returns an empty table without querying; product_id_csv must
    ''' not be Nothing, because Trim is called on it.
    ''' </summary>
    Public Function get_distinct_finishes_by_products_id_csv_dt(ByVal product_id_csv As String) As DataTable
        Dim dt_all_records As New DataTable
        If product_id_csv.Trim.Length <> 0 Then
            dt_all_records = databutler.get_distinct_finishes_by_products_id_csv_dt(product_id_csv)
        End If
        Return dt_all_records
    End Function
    ''' <summary>
    ''' Returns databutler's table as it is; the DataTable created first is replaced.
    ''' </summary>
    Public Function get_finishes_and_range_parent_by_range_id_csv_dt(ByVal range_id_csv As String, Optional ByVal target_active_state As Integer = 0, Optional ByVal target_public_state As Integer = 0) As DataTable
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_finishes_and_range_parent_by_range_id_csv_dt(range_id_csv, target_active_state, target_public_state)
        Return dt_all_records
    End Function
    Public Function get_active_current_finishes_by_range_id(ByVal range_id As Integer) As DataTable
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_current_finishes_by_range_id(range_id)
        Return dt_all_records
    End Function
    Public Function get_range_finishes_csv_by_range_dt(ByVal range_id As Integer) As DataTable
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_range_finishes_csv_by_range_dt(range_id)
        Return dt_all_records
    End Function
    Public Function get_finish_type_finishes_csv_by_finish_type_dt(ByVal finish_type_id As Integer) As DataTable
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_finish_type_finishes_csv_by_finish_type_dt(finish_type_id)
        Return dt_all_records
    End Function
    Public Function get_range_finishes_csv_by_range_and_permitted_finishes_dt(ByVal range_id As Integer, ByVal finish_id_csv As String) As DataTable
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_range_finishes_csv_by_range_and_permitted_finishes_dt(range_id, finish_id_csv)
        Return dt_all_records
    End Function
    Public Function get_finish_type_finishes_csv_by_finish_type_and_permitted_finishes_dt(ByVal finish_type_id As Integer, ByVal finish_id_csv As String) As DataTable
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_finish_type_finishes_csv_by_finish_type_and_permitted_finishes_dt(finish_type_id, finish_id_csv)
        Return dt_all_records
    End Function
    Public Sub get_all_active_finishes(Optional ByVal target_active_state As Integer = 0, Optional ByVal target_public_state As Integer = 0)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_active_finishes(target_active_state, target_public_state)
        Call populate_object(dt_all_records)
    End Sub
    Public Sub get_finishes_by_finish_type_id(ByVal target_finish_type_id As Integer, Optional ByVal target_active_state As Integer = 0, Optional ByVal target_public_state As Integer = 0)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_finishes_by_finish_type_id(target_finish_type_id, target_active_state, target_public_state)
        Call populate_object(dt_all_records)
    End Sub
    Public Sub get_all_finishes_by_finish_type_id(ByVal target_finish_type_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_finishes_by_finish_type_id(target_finish_type_id)
        Call populate_object(dt_all_records)
    End Sub
    Public Sub get_all_finishes_by_finish_type_id_order_by_name_code(ByVal target_finish_type_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_finishes_by_finish_type_id_order_by_name_code(target_finish_type_id)
        Call populate_object(dt_all_records)
    End Sub
    ''' <summary>
    ''' Returns the index grid table after passing order_string and dt_list_filters to databutler,
    ''' adding display values and reordering columns. Each row must carry active, include_in_name
    ''' and finish_type_name columns, because they are read here without checks.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_all_records As DataTable
        dt_all_records = databutler.get_all_index_items_finish_collection_dt(order_string, dt_list_filters)

        '=========================================================================
        '   Loop through table and add or populate any necessary summary items 
        '   or calculations prior to databinding
        '=========================================================================
        dt_all_records.Columns.Add(New DataColumn("readable_finish_active", GetType(System.String)))
        For Each dr As DataRow In dt_all_records.Rows
            '=========================================================================
            '   Handle values that may or may not already be populated depending 
            '   upon the stored procedure or Dt Columns - once any source data 
            '   exceptions are handled 
            '=========================================================================
            If dr("active") = 1 Then
                dr("readable_finish_active") = "Active"
            Else
                dr("readable_finish_active") = "Inactive"
            End If

            '=========================================================================
            '   Additional calculated items or data conversions
            '=========================================================================
            If Not IsDBNull(dr("include_in_name")) Then
                ' The type name is blanked when include_in_name is null, or when it is 0 and a
                ' name is present, so only other values leave the name visible.
                If dr("include_in_name") = 0 AndAlso Not IsDBNull(dr("finish_type_name")) Then
                    dr("finish_type_name") = ""
                End If
            Else
                dr("finish_type_name") = ""
            End If
        Next
        '=========================================================================
        '	Set column order for binding
        '=========================================================================
        Dim obj_class_tools As class_tools = New class_tools
        ' Order of the leading columns that set_columns_order applies for binding.
        Dim col_order() As String = {
            "ID",
            "active",
            "readable_finish_active",
            "finish_name",
            "finish_code",
            "finish_type_id",
            "finish_type_name"
        }
        dt_all_records = obj_class_tools.set_columns_order(dt_all_records, col_order)
        Return dt_all_records
    End Function
    ''' <summary>
    ''' Fills the list from databutler's report query, using the shared row mapping.
    ''' </summary>
    Public Sub get_report_finishes()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_report_finishes()
        Call populate_object(dt_all_records)
    End Sub

End Class
