' Holds range_fader_image objects and fills them from databutler result tables. The two loaders
' query by range id or by a CSV of image ids and pass the table to populate_object, which appends
' one object per row without clearing the list. get_all_index_items_dt instead returns an index
' table with a readable active column.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data

Public Class range_fader_image_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As range_fader_image)
        List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' Casts the stored Object back to range_fader_image; an index outside 0 to Count - 1 throws
    ''' from the list.
    ''' </summary>
    Default Public ReadOnly Property range_image(ByVal Index As Integer) As range_fader_image
        Get
            Dim c As range_fader_image
            c = CType(List(Index), range_fader_image)
            Return c
        End Get
    End Property

    Sub New()

    End Sub

    ''' <summary>
    ''' Unlike range_fader_image.populate_object, which accepts only a single-row result, this reads
    ''' every row. lock_timestamp, collection_name and range_name are null-checked; the other
    ''' columns must be non-null for the CType calls to succeed.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each dr_current_record As DataRow In dt_all_records.Rows
            Dim my_record As New range_fader_image
            With my_record
                .ID = CType(dr_current_record.Item("ID"), Integer)
                .active = CType(dr_current_record.Item("active"), Integer)
                .range_id = CType(dr_current_record.Item("range_id"), Integer)
                .image_filename = CType(dr_current_record.Item("image_filename"), String)
                .image_position = CType(dr_current_record.Item("image_position"), Integer)
                .display_order = CType(dr_current_record.Item("display_order"), Integer)
                If IsDBNull(dr_current_record.Item("lock_timestamp")) Then .lock_timestamp = String.Empty Else .lock_timestamp = CType(dr_current_record.Item("lock_timestamp"), String)
                .lock_user_id = CType(dr_current_record.Item("lock_user_id"), Integer)
                If Not IsDBNull(dr_current_record.Item("collection_name")) Then .collection_name = CType(dr_current_record.Item("collection_name"), String) Else .collection_name = String.Empty
                If Not IsDBNull(dr_current_record.Item("range_name")) Then .range_name = CType(dr_current_record.Item("range_name"), String) Else .range_name = String.Empty
            End With
            Add(my_record)
        Next
    End Sub

    Public Sub get_range_fader_images_by_range_id(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_range_fader_images_by_range_id(range_id)
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' The CSV is handed to the query without a blank check.
    ''' </summary>
    Public Sub get_range_fader_images_by_image_id_csv(ByVal image_id_csv As String)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_range_fader_images_by_image_id_csv(image_id_csv)
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Every row whose active equals 1 is labelled "Active" and all others "Inactive"; the table
    ''' and the column order list then go to set_columns_order, and its result is returned.
    ''' </summary>
    Public Function get_all_index_items_dt(order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_all_records As DataTable
        dt_all_records = databutler.get_all_index_items_range_fader_images_collection_dt(order_string, dt_list_filters)
        dt_all_records.Columns.Add(New DataColumn("readable_range_fader_image_active", GetType(String)))
        For Each dr_current_record As DataRow In dt_all_records.Rows
            '  loop through records
            '  convert the ones with format problems...
            If dr_current_record("active") = 1 Then dr_current_record("readable_range_fader_image_active") = "Active" Else dr_current_record("readable_range_fader_image_active") = "Inactive"
        Next
        Dim tools As class_tools = New class_tools
        Dim column_order() As String = {"ID", "active", "readable_range_fader_image_active", "range_id", "image_filename", "collection_name", "range_name"}
        dt_all_records = tools.set_columns_order(dt_all_records, column_order)
        Return dt_all_records
    End Function

End Class
