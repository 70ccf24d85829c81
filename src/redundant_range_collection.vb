' Builds lists of redundant_range objects from DataTables fetched through databutler and serves
' some of the same queries as raw DataTables. Each loader method fetches a table and passes it to
' populate_object, which appends one fully mapped redundant_range per row, so loaders add to
' whatever the collection already holds rather than replacing it. The functions ending in _dt skip
' the mapping and return the table itself; get_all_index_items_dt also adds a readable active
' column and a fixed column order for index listings.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Collections.Generic

Public Class redundant_range_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As redundant_range)
        List.Add(NewObj)
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' An index outside 0 to Count-1 raises ArgumentOutOfRangeException from the underlying list.
    ''' </summary>
    Default Public ReadOnly Property redundant_range(ByVal Index As Integer) As redundant_range
        Get
            Return List(Index)
        End Get
    End Property

    ''' <summary>
    ''' Maps each row with the same column rules as redundant_range.populate_object, but for any
    ''' number of rows: nulls in the two timestamps and in collection_name become empty strings.
    ''' Rows are appended, so an empty table leaves the collection unchanged and a second call adds
    ''' its rows after the first.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each obRow As DataRow In dt_all_records.Rows()
            Dim redundant_range As New redundant_range
            With redundant_range
                .ID = obRow("ID")
                .redundant_status = obRow("redundant_status")
                If IsDBNull(obRow("redundant_timestamp")) Then
                    .redundant_timestamp = String.Empty
                Else
                    .redundant_timestamp = obRow("redundant_timestamp")
                End If
                .active = obRow("active")
                .public_item = obRow("public_item")
                .live = obRow("live")
                .range_name = obRow("range_name")
                .range_code = obRow("range_code")
                .collection_id = obRow("collection_id")
                .range_description = obRow("range_description")
                .SEO_phrase = obRow("SEO_phrase")
                .page_title = obRow("page_title")
                .page_description = obRow("page_description")
                .bespoke_painted = obRow("bespoke_painted")
                .tailored_fit = obRow("tailored_fit")
                .simply_sydavia = obRow("simply_sydavia")
                If IsDBNull(obRow("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = obRow("lock_timestamp")
                End If
                .lock_user_id = obRow("lock_user_id")
                If Not IsDBNull(obRow("collection_name")) Then
                    .collection_name = obRow("collection_name")
                Else
                    .collection_name = String.Empty
                End If
            End With
            Me.Add(redundant_range)
        Next
    End Sub

    Public Sub get_redundant_ranges_by_collection_id(ByVal collection_id As Integer)
        Dim dt_ranges As New DataTable
        dt_ranges = databutler.get_redundant_ranges_by_collection_id(collection_id)
        Me.populate_object(dt_ranges)
    End Sub

    Public Sub get_all_index_items()
        Dim dt_ranges As New DataTable
        dt_ranges = databutler.get_all_index_items_redundant_range_collection()
        Me.populate_object(dt_ranges)
    End Sub
    Public Sub get_current_active_redundant_ranges_by_range_code(ByVal range_code As String)
        Dim dt_ranges As New DataTable
        dt_ranges = databutler.get_current_active_redundant_ranges_by_range_code(range_code)
        Me.populate_object(dt_ranges)
    End Sub

    Public Sub get_current_active_redundant_ranges_with_sample_door_products()
        Dim dt_redundant_ranges As New DataTable
        dt_redundant_ranges = databutler.get_current_active_redundant_ranges_with_sample_door_products()
        Me.populate_object(dt_redundant_ranges)
    End Sub

    ''' <summary>
    ''' Returns the fetched table unchanged and adds nothing to this collection.
    ''' </summary>
    Public Function get_collection_redundant_ranges_csv_by_collection_dt(ByVal collection_id As Integer) As DataTable
        Dim dt_all_collection_ranges As New DataTable
        dt_all_collection_ranges = databutler.get_collection_redundant_ranges_csv_by_collection_dt(collection_id)
        Return dt_all_collection_ranges
    End Function
    ''' <summary>
    ''' range_id_csv is forwarded exactly as given; this class neither checks nor splits it.
    ''' </summary>
    Public Function get_redundant_collection_ranges_csv_by_collection_and_permitted_collections_dt(ByVal collection_id As Integer, ByVal range_id_csv As String) As DataTable
        Dim dt_all_collection_ranges As New DataTable
        dt_all_collection_ranges = databutler.get_redundant_collection_ranges_csv_by_collection_and_permitted_collections_dt(collection_id, range_id_csv)
        Return dt_all_collection_ranges
    End Function

    Public Sub get_active_current_redundant_ranges_by_collection_id(ByVal collection_id As Integer)
        Dim dt_ranges As New DataTable
        dt_ranges = databutler.get_active_current_redundant_ranges_by_collection_id(collection_id)
        Me.populate_object(dt_ranges)
    End Sub

    Public Sub get_active_current_redundant_ranges()
        Dim dt_ranges As New DataTable
        dt_ranges = databutler.get_active_current_redundant_ranges()
        Me.populate_object(dt_ranges)
    End Sub

    ''' <summary>
    ''' When both ids are 0 the unfiltered query runs; if either is nonzero, both are passed to the
    ''' filtered one. Example: include_r1_id 5 with exclude_r2_id 0 takes the filtered call with 0
    ''' as the exclusion.
    ''' </summary>
    Public Sub get_active_current_redundant_ranges_available_for_association(ByVal include_r1_id As Integer, ByVal exclude_r2_id As Integer)
        Dim dt_current_active_ranges As New DataTable
        If include_r1_id = 0 And exclude_r2_id = 0 Then
            dt_current_active_ranges = databutler.get_active_current_redundant_ranges_available_for_association_no_filter()
        Else
            dt_current_active_ranges = databutler.get_active_current_redundant_ranges_available_for_association(include_r1_id, exclude_r2_id)
        End If
        Me.populate_object(dt_current_active_ranges)
    End Sub
    Public Sub get_active_current_redundant_range_associates_by_range_id(ByVal range_id As Integer)
        Dim dt_current_active_ranges As New DataTable
        dt_current_active_ranges = databutler.get_active_current_redundant_range_associates_by_range_id(range_id)
        Me.populate_object(dt_current_active_ranges)
    End Sub
    ''' <summary>
    ''' Returns the table from databutler.get_active_range_sums_by_product_id_csv_dt as is, without
    ''' mapping it into objects.
    ''' </summary>
    Public Function get_active_redundant_range_sums_by_product_id_csv_dt(ByVal product_id_csv As String) As DataTable
        Dim dt_current_active_ranges As DataTable = databutler.get_active_range_sums_by_product_id_csv_dt(product_id_csv)
        Return dt_current_active_ranges
    End Function
    Public Sub get_active_current_redundant_range_associates_by_product_id_csv(ByVal product_id_csv As String)
        Dim dt_current_active_ranges As New DataTable
        dt_current_active_ranges = databutler.get_active_current_redundant_range_associates_by_product_id_csv(product_id_csv)
        Me.populate_object(dt_current_active_ranges)
    End Sub
    ''' <summary>
    ''' A blank or whitespace-only csv skips the query and returns a new DataTable with no columns
    ''' or rows, so callers cannot rely on the usual columns. A csv of Nothing throws on Trim.
    ''' </summary>
    Public Function get_active_current_redundant_ranges_by_product_id_csv_dt(ByVal product_id_csv As String) As DataTable
        Dim dt_current_active_ranges As New DataTable
        If product_id_csv.Trim.Length <> 0 Then
            dt_current_active_ranges = databutler.get_active_current_redundant_ranges_by_product_id_csv_dt(product_id_csv)
        End If
        Return dt_current_active_ranges
    End Function
    ''' <summary>
    ''' Same blank-csv guard as above, returning a column-less empty table when it applies.
    ''' </summary>
    Public Function get_distinct_redundant_ranges_by_product_id_csv_dt(ByVal product_id_csv As String) As DataTable
        Dim dt_current_active_ranges As New DataTable
        If product_id_csv.Trim.Length <> 0 Then
            dt_current_active_ranges = databutler.get_distinct_redundant_ranges_by_product_id_csv_dt(product_id_csv)
        End If
        Return dt_current_active_ranges
    End Function

    ''' <summary>
    ''' With a blank csv the empty table has no rows, so populate_object adds nothing and the
    ''' collection keeps its current items.
    ''' </summary>
    Public Sub get_active_current_redundant_ranges_by_product_id_csv(ByVal product_id_csv As String)
        Dim dt_current_active_ranges As New DataTable
        If product_id_csv.Trim.Length <> 0 Then
            dt_current_active_ranges = databutler.get_active_current_redundant_ranges_by_product_id_csv(product_id_csv)
        End If
        Me.populate_object(dt_current_active_ranges)
    End Sub

    ''' <summary>
    ''' Fetches index rows with the given order and filters, adds readable_range_active, then
    ''' reorders the columns through class_tools.set_columns_order using the list below.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_list As DataTable = databutler.get_all_index_items_redundant_range_collection_dt(order_string, dt_list_filters)
        'add a new column holding a readable form of the active field
        dt_list.Columns.Add(New DataColumn("readable_range_active", GetType(String)))
        For Each obRow As DataRow In dt_list.Rows()
            With obRow
                ' Example: active 1 gives Active; 0 or any other value gives Inactive.
                If .Item("active") = 1 Then
                    obRow.Item("readable_range_active") = "Active"
                Else
                    obRow.Item("readable_range_active") = "Inactive"
                End If
            End With
        Next

        ' Set columns order.
        Dim ct As class_tools = New class_tools
        ' The names refer to columns of dt_list, including the readable column added above.
        Dim columns() As String = {
            "ID",
            "active",
            "readable_range_active",
            "collection_id",
            "collection_name",
            "range_name",
            "range_code",
            "range_description"
        }

        ' dt_list is replaced by the table that set_columns_order returns, and that table is what
        ' the caller receives.
        dt_list = ct.set_columns_order(dt_list, columns)
        Return dt_list
    End Function

End Class
