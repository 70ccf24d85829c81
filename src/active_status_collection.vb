' Builds a fixed two-row status lookup table for list binding. It does not read the collection or
' the database. Each call returns a new table.
Imports System.Web

Public Class active_status_collection : Inherits CollectionBase

    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable

        Dim display_dt As New DataTable
        Dim dc_id As New DataColumn("id")
        ' The id column is typed Int16, so the stored ids 1 and 0 come back as Int16 values rather
        ' than Integer.
        dc_id.DataType = Type.GetType("System.Int16")
        display_dt.Columns.Add(dc_id)

        'DECLARE DATACOLUMNS
        Dim dc_option_name As New DataColumn("option_name")
        dc_option_name.DataType = Type.GetType("System.String")

        'ADD COLUMNS TO DATATABLE
        display_dt.Columns.Add(dc_option_name)

        'DECLARE AND BIND FIRST DATAROW TO DATATABLE
        Dim dr_first_row As DataRow = display_dt.NewRow
        ' The Active row has id 1 and is added first. Inactive follows with id 0, so bound lists
        ' show Active at the top.
        dr_first_row.Item("id") = 1
        dr_first_row.Item("option_name") = "Active"
        display_dt.Rows.Add(dr_first_row)

        'DECLARE AND BIND SECOND DATAROW TO DATATABLE
        Dim dr_second_row As DataRow = display_dt.NewRow
        dr_second_row.Item("id") = 0
        dr_second_row.Item("option_name") = "Inactive"
        display_dt.Rows.Add(dr_second_row)

        Return display_dt

    End Function

End Class
