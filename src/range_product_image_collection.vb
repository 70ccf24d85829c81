''' <summary>
''' Holds a typed list of range_product_image objects and fills it from DataTables returned by
''' databutler. Each get_ method fetches rows, either for a range or for a CSV of image IDs, and
''' passes the table to populate_object. populate_object appends one object per row, so repeated
''' calls on one instance add to the list rather than replace it. get_all_index_items_dt does not
''' touch the list at all: it returns a table built for list screens.
''' </summary>
Public Class range_product_image_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As range_product_image)
        List.Add(NewObj)
    End Sub

    Public ReadOnly Property range_product_image(ByVal Index As Integer) As range_product_image
        Get
            ' The cast from List.Item's Object result is implicit, and an index outside 0 to
            ' Count-1 throws from the underlying list.
            Dim c As range_product_image = List.Item(Index)
            Return c
        End Get
    End Property

    Public Sub New()
        'empty
    End Sub

    ''' <summary>
    ''' Appends and never clears, so an empty table adds nothing and leaves existing items in place;
    ''' every row must carry all the columns read below, including collection_name and range_name.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each dr As DataRow In dt_all_records.Rows
            Dim my_obj As New range_product_image
            With my_obj
                .ID = dr("ID")
                .active = dr("active")
                .range_id = dr("range_id")
                .name = dr("name")
                .search_image = dr("search_image")
                .display_order = dr("display_order")
                .image_filename = dr("image_filename")
                ' Only lock_timestamp, collection_name and range_name are null-checked, and they
                ' become empty strings; a DBNull in any other column read here fails the implicit
                ' conversion.
                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If
                .lock_user_id = dr("lock_user_id")
                If Not IsDBNull(dr("collection_name")) Then .collection_name = dr("collection_name") Else .collection_name = String.Empty
                If Not IsDBNull(dr("range_name")) Then .range_name = dr("range_name") Else .range_name = String.Empty
            End With
            Add(my_obj)
        Next
    End Sub

    Public Sub get_range_product_images_by_range_id(range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_range_product_images_by_range_id(range_id)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_active_range_product_images_by_range_id(range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_range_product_images_by_range_id(range_id)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_range_product_images_by_image_id_csv(image_id_csv As String)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_range_product_images_by_image_id_csv(image_id_csv)
        populate_object(dt_all_records)
    End Sub

    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        ' returns datatable of all range product image records with range product image description etc
        Dim dt_all_records As DataTable = databutler.get_all_index_items_range_product_images_collection_dt(order_string, dt_list_filters)
        ' The added column is filled row by row from active: 1 gives Active, and any other value,
        ' including 0, gives Inactive.
        dt_all_records.Columns.Add(New DataColumn("readable_range_product_image_active", GetType(String)))

        For Each dr As DataRow In dt_all_records.Rows
            If dr("active") = 1 Then
                dr("readable_range_product_image_active") = "Active"
            Else
                dr("readable_range_product_image_active") = "Inactive"
            End If
        Next

        Dim my_tools As New class_tools
        ' Unlike the range unit list, this order includes name; the table returned by
        ' set_columns_order replaces the one built above.
        Dim columns_order As String() = {"ID", "active", "readable_range_product_image_active", "range_id", "image_filename", "name", "collection_name", "range_name"}
        dt_all_records = my_tools.set_columns_order(dt_all_records, columns_order)
        Return dt_all_records
    End Function
End Class
