' Supplies a fixed two-row list of pos type options as a DataTable built in memory, with no
' database call.
Imports System.Data
Public Class pos_type_collection
    Inherits CollectionBase


    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_list As New DataTable

        'load the table with the columns we want
        Dim dc_id As New DataColumn("id")
        ' Because id is typed Int16, it can only hold values from -32768 to 32767.
        dc_id.DataType = Type.GetType("System.Int16")
        dt_list.Columns.Add(dc_id)

        Dim dc_option_name As New DataColumn("option_name")
        dc_option_name.DataType = Type.GetType("System.String")
        dt_list.Columns.Add(dc_option_name)

        ' Option rows are added in id order, 1 then 2, and callers receive them in that order.
        Dim dr_1 As DataRow = dt_list.NewRow()
        dr_1("id") = 1
        dr_1("option_name") = "Your Kitchens"
        dt_list.Rows.Add(dr_1)

        Dim dr_2 As DataRow = dt_list.NewRow()
        dr_2("id") = 2
        dr_2("option_name") = "Your Bathrooms"
        dt_list.Rows.Add(dr_2)

        Return dt_list
    End Function
End Class
