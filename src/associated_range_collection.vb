''' <summary>
''' Wraps a CollectionBase list of associated_range objects and fills it from DataTables returned by
''' databutler. Each loading method fetches one table, then hands it to populate_object, which turns
''' every row into a new item and appends it. get_all_index_items_dt works separately: it returns a
''' DataTable for index listings and never touches the list. The loaders append rather than clear,
''' so calling two of them on one instance leaves both result sets in the list.
''' </summary>
Public Class associated_range_collection
    Inherits System.Collections.CollectionBase
    ''' <summary>
    ''' Only associated_range instances are accepted here, so the typed indexer below can always
    ''' cast what it reads back.
    ''' </summary>
    Public Sub Add(ByVal NewObj As associated_range)
        MyBase.List.Add(NewObj)
    End Sub
    ''' <summary>
    ''' An index outside 0 to Count-1 makes the underlying list throw rather than return Nothing.
    ''' </summary>
    Default Public ReadOnly Property associated_range(ByVal Index As Integer) As associated_range
        Get
            associated_range = CType(MyBase.List.Item(Index), associated_range)
        End Get
    End Property
    ''' <summary>
    ''' Adds one item per row in table order and keeps the items already in the list, so an empty
    ''' table adds nothing.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each row As DataRow In dt_all_records.Rows
            Dim new_item As New associated_range
            With new_item
                .ID = row("ID")
                .active = row("active")
                .range_1_id = row("range_1_id")
                .range_2_id = row("range_2_id")
                ' A null lock time becomes an empty string, so callers can treat an empty
                ' lock_timestamp as unlocked.
                If IsDBNull(row("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = row("lock_timestamp")
                End If
                ' lock_user_id, ID, active and both range ids are copied without a DBNull check,
                ' so those columns must hold values in every row or the assignment throws.
                .lock_user_id = row("lock_user_id")
                ' Range names may be null in the source rows and are normalised to empty strings
                ' so display code never receives DBNull.
                If Not IsDBNull(row("range_1_name")) Then
                    .range_1_name = row("range_1_name")
                Else
                    .range_1_name = String.Empty
                End If
                If Not IsDBNull(row("range_2_name")) Then
                    .range_2_name = row("range_2_name")
                Else
                    .range_2_name = String.Empty
                End If
            End With
            Add(new_item)
        Next
    End Sub
    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        ' The New DataTable made above is replaced by the table databutler returns.
        dt_all_records = databutler.get_all_index_items_associated_range_collection()
        populate_object(dt_all_records)
    End Sub
    Public Sub get_associated_ranges_by_range_id(ByVal target_range_id As Integer)
        Dim dt_all_records As New DataTable
        ' Only ranges linked to target_range_id are loaded; they are appended like any other load.
        dt_all_records = databutler.get_associated_ranges_by_range_id(target_range_id)
        populate_object(dt_all_records)
    End Sub
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_all_records As DataTable = databutler.get_all_index_items_associated_range_collection_dt(order_string, dt_list_filters)
        ' A text column is added so listings can show Active or Inactive instead of the raw
        ' number.
        dt_all_records.Columns.Add(New DataColumn("readable_associated_range_active", GetType(String)))
        For Each row As DataRow In dt_all_records.Rows
            ' Only a value of exactly 1 reads as Active; 0 or any other number reads as Inactive.
            If row("active") = 1 Then
                row("readable_associated_range_active") = "Active"
            Else
                row("readable_associated_range_active") = "Inactive"
            End If
        Next
        Dim ct As New class_tools
        ' The listed names are handed to set_columns_order, and the table it returns replaces the
        ' one built above.
        Dim columns_order() As String = {"ID", "active", "readable_associated_range_active", "range_1_id", "range_1_name", "range_2_id", "range_2_name"}
        dt_all_records = ct.set_columns_order(dt_all_records, columns_order)
        Return dt_all_records
    End Function
End Class
