''' <summary>
''' Typed list of audit objects, filled row by row from a table of all audit records returned by
''' databutler. It also returns an ordered DataTable for index listings without touching the list.
''' </summary>
Public Class audit_collection
    Inherits System.Collections.CollectionBase
    Public Sub Add(ByVal NewObj As audit)
        MyBase.List.Add(NewObj)
    End Sub
    Default Public ReadOnly Property audit(ByVal Index As Integer) As audit
        Get
            audit = CType(MyBase.List.Item(Index), audit)
        End Get
    End Property
    ''' <summary>
    ''' Appends one audit per row and keeps existing items, so repeated loads add duplicates; the
    ''' compressed snapshots are copied as stored and not decompressed.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each row As DataRow In dt_all_records.Rows
            Dim new_item As New audit
            With new_item
                .ID = row("ID")
                .user_id = row("user_id")
                ' ID, user_id, audit_timestamp and item_name have no DBNull check, so they must
                ' hold values in every row.
                .audit_timestamp = row("audit_timestamp")
                .item_name = row("item_name")
                If IsDBNull(row("original_data_byte_array")) Then
                    .original_data_byte_array = Nothing
                Else
                    .original_data_byte_array = row("original_data_byte_array")
                End If
                If IsDBNull(row("new_data_byte_array")) Then
                    .new_data_byte_array = Nothing
                Else
                    .new_data_byte_array = row("new_data_byte_array")
                End If
            End With
            Add(new_item)
        Next
    End Sub
    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_audit_collection()
        populate_object(dt_all_records)
    End Sub
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        ' Only ID is placed in a fixed position; every other column comes from the table
        ' databutler returns.
        Dim dt_all_records As DataTable = databutler.get_all_index_items_audit_collection_dt(order_string, dt_list_filters)
        Dim ct As New class_tools
        Dim columns_order() As String = {"ID"}
        dt_all_records = ct.set_columns_order(dt_all_records, columns_order)
        Return dt_all_records
    End Function
    Public Sub New()

    End Sub
End Class
