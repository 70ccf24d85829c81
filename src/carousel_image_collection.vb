''' <summary>
''' Typed list of carousel_image objects, loaded with the images for one page through databutler and
''' filled row by row. It also builds an ordered DataTable for index listings, with a readable
''' active column, without using the list.
''' </summary>
Public Class carousel_image_collection
    Inherits System.Collections.CollectionBase
    Public Sub Add(ByVal NewObj As carousel_image)
        MyBase.List.Add(NewObj)
    End Sub
    ''' <summary>
    ''' The indexer is named range_image but returns carousel_image items; an index outside the list
    ''' throws.
    ''' </summary>
    Default Public ReadOnly Property range_image(ByVal Index As Integer) As carousel_image
        Get
            range_image = CType(MyBase.List.Item(Index), carousel_image)
        End Get
    End Property

    ''' <summary>
    ''' Appends one carousel_image per row and keeps existing items, so loading twice doubles the
    ''' list.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each row As DataRow In dt_all_records.Rows
            Dim new_item As New carousel_image
            With new_item
                .ID = row("ID")
                .active = row("active")
                .page_id = row("page_id")
                .image_filename = row("image_filename")
                .caption = row("caption")
                .link = row("link")
                .image_position = row("image_position")
                .display_order = row("display_order")
                If IsDBNull(row("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = row("lock_timestamp")
                End If
                ' Like ID and the other non-text columns, lock_user_id has no DBNull check and
                ' must hold a value.
                .lock_user_id = row("lock_user_id")
            End With
            Me.Add(new_item)
        Next
    End Sub
    ''' <summary>
    ''' Loads only the images for target_page_id; an unknown page adds nothing.
    ''' </summary>
    Public Sub get_carousel_images(ByVal target_page_id As Integer)
        Dim dt As New DataTable
        dt = databutler.get_carousel_images(target_page_id)
        populate_object(dt)
    End Sub
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        ' A text column is added so listings can show Active or Inactive instead of the raw
        ' number.
        Dim dt_all_records As DataTable = databutler.get_all_index_items_carousel_images_collection_dt(order_string, dt_list_filters)
        dt_all_records.Columns.Add(New DataColumn("readable_carousel_image_active", GetType(String)))
        For Each row As DataRow In dt_all_records.Rows
            ' Only a value of exactly 1 reads as Active; any other value reads as Inactive.
            If row("active") = 1 Then
                row("readable_carousel_image_active") = "Active"
            Else
                row("readable_carousel_image_active") = "Inactive"
            End If
        Next
        Dim ct As New class_tools
        ' The listed names are handed to set_columns_order, and the table it returns replaces the
        ' one above.
        Dim columns_order() As String = {"ID", "active", "readable_carousel_image_active", "image_filename"}
        dt_all_records = ct.set_columns_order(dt_all_records, columns_order)
        Return dt_all_records
    End Function
End Class
