' Supplies a fixed two-option filter list that separates retailers with no displays from those
' with at least one. The class inherits CollectionBase but never adds items to it.
' get_all_index_items_dt ignores its ordering, filter and target arguments and always builds the
' same table.
Imports System.Web.HttpContext
Public Class retailer_display_count_collection
    Inherits System.Collections.CollectionBase

#Region "Methods"

    Public Sub New()
    End Sub

    Public Function get_all_index_items_dt(order_string As String, dt_list_filters As DataTable, target_class As Object) As DataTable

        Dim dt_list_info As New DataTable


        Dim new_dc_id As New DataColumn("id")
        ' The ids are stored as Int16, and the two options use 0 and 1.
        new_dc_id.DataType = System.Type.GetType("System.Int16")
        dt_list_info.Columns.Add(new_dc_id)

        Dim new_dc_name As New DataColumn("option_name")
        new_dc_name.DataType = System.Type.GetType("System.String")
        dt_list_info.Columns.Add(new_dc_name)

        Dim new_dr_name As DataRow = dt_list_info.NewRow
        ' Id 0 stands for no displays and id 1 for one or more, in that row order.
        new_dr_name("id") = 0
        new_dr_name("option_name") = "0 displays"
        dt_list_info.Rows.Add(new_dr_name)

        Dim new_dr_name2 As DataRow = dt_list_info.NewRow
        new_dr_name2("id") = 1
        new_dr_name2("option_name") = "1 or more displays"
        dt_list_info.Rows.Add(new_dr_name2)

        Return dt_list_info
    End Function

#End Region


End Class
