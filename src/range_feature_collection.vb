' Holds range_feature objects and builds them from databutler tables through populate_object,
' which appends one object per row and never clears the list. get_all_index_items_dt leaves the
' list alone and returns the admin index table with a readable active column added.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data

Partial Public Class range_feature_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As range_feature)
        List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' Casts the stored Object back to range_feature; an index outside 0 to Count - 1 throws from
    ''' the list.
    ''' </summary>
    Default Public ReadOnly Property range_feature(ByVal Index As Integer) As range_feature
        Get
            Dim c As range_feature
            c = CType(List(Index), range_feature)
            Return c
        End Get
    End Property

    Sub New()

    End Sub

    ''' <summary>
    ''' Reads every row, unlike the single-row range_feature.populate_object. Only the lock time and
    ''' the four name columns are null-checked; ID, active, range_id, feature_id and lock_user_id
    ''' must be non-null.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each dr_current_record As DataRow In dt_all_records.Rows
            Dim my_record As New range_feature
            With my_record
                .ID = CType(dr_current_record.Item("ID"), Integer)
                .active = CType(dr_current_record.Item("active"), Integer)
                .range_id = CType(dr_current_record.Item("range_id"), Integer)
                .feature_id = CType(dr_current_record.Item("feature_id"), Integer)
                If IsDBNull(dr_current_record.Item("lock_timestamp")) Then .lock_timestamp = String.Empty Else .lock_timestamp = CType(dr_current_record.Item("lock_timestamp"), String)
                .lock_user_id = CType(dr_current_record.Item("lock_user_id"), Integer)
                If Not IsDBNull(dr_current_record.Item("collection_name")) Then .collection_name = CType(dr_current_record.Item("collection_name"), String) Else .collection_name = String.Empty
                If Not IsDBNull(dr_current_record.Item("range_name")) Then .range_name = CType(dr_current_record.Item("range_name"), String) Else .range_name = String.Empty
                If Not IsDBNull(dr_current_record.Item("feature_name")) Then .feature_name = CType(dr_current_record.Item("feature_name"), String) Else .feature_name = String.Empty
                If Not IsDBNull(dr_current_record.Item("feature_description")) Then .feature_description = CType(dr_current_record.Item("feature_description"), String) Else .feature_description = String.Empty

            End With
            Add(my_record)
        Next
    End Sub

    ''' <summary>
    ''' Rows with active equal to 1 read "Active" and all others "Inactive"; the table and the
    ''' column order list then go to set_columns_order, whose result is returned.
    ''' </summary>
    Public Function get_all_index_items_dt(order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_all_records As DataTable
        dt_all_records = databutler.get_all_index_items_range_features_collection_dt(order_string, dt_list_filters)
        dt_all_records.Columns.Add(New DataColumn("readable_range_feature_active", GetType(String)))
        For Each dr_current_record As DataRow In dt_all_records.Rows
            '  loop through records
            '  convert the ones with format problems...
            If dr_current_record("active") = 1 Then dr_current_record("readable_range_feature_active") = "Active" Else dr_current_record("readable_range_feature_active") = "Inactive"
        Next
        Dim tools As class_tools = New class_tools
        Dim column_order() As String = {"ID", "active", "readable_range_feature_active", "range_id", "feature_id", "collection_name", "range_name", "feature_name", "feature_description"}
        dt_all_records = tools.set_columns_order(dt_all_records, column_order)
        Return dt_all_records
    End Function

End Class
