' Holds a typed list of news_fader_image objects. Each loader fetches a DataTable from databutler,
' either for all images or for one news id. populate_object then appends one object per row
' without clearing earlier entries. get_all_index_items_dt returns an admin listing table with a
' readable active column and a set leading column order.
Imports Microsoft.VisualBasic
Imports System.Data
Public Class news_fader_image_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As news_fader_image)
        List.Add(NewObj)

    End Sub
    Default Public ReadOnly Property news_image(ByVal Index As Integer) As news_fader_image
        Get
            Dim my_item As news_fader_image
            my_item = CType(List.Item(Index), news_fader_image)
            Return my_item
        End Get
    End Property
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Mirrors news_fader_image.populate_object but runs over every row. lock_timestamp is the only
    ''' column converted from DBNull to an empty string; the others must hold convertible values.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)

        Dim row As DataRow
        For Each row In dt_all_records.Rows
            Dim my_new_object As New news_fader_image
            With my_new_object
                .ID = row("ID")
                .active = row("active")
                .news_id = row("news_id")
                .original_filename = row("original_filename")
                .image_position = row("image_position")
                .display_order = row("display_order")

                If IsDBNull(row("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = row("lock_timestamp")
                End If

                .lock_user_id = row("lock_user_id")
            End With
            Me.Add(my_new_object)
        Next
    End Sub

    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_news_fader_image_collection()
        populate_object(dt_all_records)
    End Sub
    ''' <summary>
    ''' Uses the same news id lookup as the next loader. Which rows count as active is decided by
    ''' databutler.
    ''' </summary>
    Public Sub get_active_news_fader_images_by_news_id(ByVal target_news_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_news_fader_images_by_news_id(target_news_id)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_news_fader_images_by_news_id(ByVal target_news_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_news_fader_images_by_news_id(target_news_id)
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Adds readable_news_fader_image_active, which is Active for active 1 and Inactive for any
    ''' other value, such as 0 or the placeholder -1. It then sets the leading column order through
    ''' class_tools.set_columns_order and returns that table.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable

        Dim my_table As DataTable = databutler.get_all_index_items_news_fader_image_collection_dt(order_string, dt_list_filters)

        my_table.Columns.Add(New DataColumn("readable_news_fader_image_active", GetType(String)))
        For Each my_row As DataRow In my_table.Rows
            If my_row("active") = 1 Then
                my_row("readable_news_fader_image_active") = "Active"
            Else
                my_row("readable_news_fader_image_active") = "Inactive"
            End If


        Next
        Dim my_class_tools As New class_tools
        Dim column_order() As String = {"ID", "readable_news_fader_image_active", "active", "news_id", "original_filename"}
        my_table = my_class_tools.set_columns_order(my_table, column_order)

        Return my_table

    End Function

End Class
