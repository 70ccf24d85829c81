''' <summary>
''' Typed list of project products built on CollectionBase.
''' </summary>
Public Class your_project_product_collection
    Inherits CollectionBase

#Region "properties"

    ''' <summary>
    ''' Items go into CollectionBase's inner List, so they keep the order they were added in;
    ''' populate_object fills the collection only through this method.
    ''' </summary>
    Public Sub Add(NewObj As your_project_product)
        List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' The default property lets callers write collection(i). The cast back to your_project_product
    ''' is needed because List holds items as Object.
    ''' </summary>
    Public Default ReadOnly Property your_project_product(Index As Integer) As your_project_product
        Get
            ' An Index outside the list throws.
            Return CType(List(Index), your_project_product)
        End Get
    End Property

#End Region

#Region "constructors"
    ''' <summary>
    ''' The collection starts empty and is filled by one of the get_ methods below.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

    ''' <summary>
    ''' Appends without clearing, so repeated loads into one instance duplicate items. NULL joined
    ''' columns become 0 or an empty string. finish_type_name stays empty unless include_in_name is
    ''' 1 and a name is present, the same rule as your_project_product.populate_object.
    ''' </summary>
    Public Sub populate_object(dt_all_records As DataTable)
        ' Each row becomes one new item, in the table's row order. An empty table adds nothing and
        ' leaves existing items untouched.
        For Each dr As DataRow In dt_all_records.Rows
            Dim loop_item = New your_project_product
            With loop_item
                ' ID, active, your_project_id, product_id and lock_user_id are copied with no
                ' DBNull check, unlike the joined columns further down.
                .ID = dr("ID")
                .active = dr("active")
                .your_project_id = dr("your_project_id")
                .product_id = dr("product_id")
                ' A NULL lock timestamp becomes an empty string rather than staying DBNull on the
                ' item.
                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If
                .lock_user_id = dr("lock_user_id")
                ' The range, collection and finish columns may be NULL when nothing is linked. For
                ' example, a product with no range gets range_id 0 and range_name "".
                If IsDBNull(dr("range_id")) = False Then
                    .range_id = dr("range_id")
                Else
                    .range_id = 0
                End If
                If IsDBNull(dr("range_name")) = False Then
                    .range_name = dr("range_name")
                Else
                    .range_name = String.Empty
                End If
                If IsDBNull(dr("collection_id")) = False Then
                    .collection_id = dr("collection_id")
                Else
                    .collection_id = 0
                End If
                If IsDBNull(dr("collection_name")) = False Then
                    .collection_name = dr("collection_name")
                Else
                    .collection_name = String.Empty
                End If
                If IsDBNull(dr("finish_id")) = False Then
                    .finish_id = dr("finish_id")
                Else
                    .finish_id = 0
                End If
                If IsDBNull(dr("finish_name")) = False Then
                    .finish_name = dr("finish_name")
                Else
                    .finish_name = String.Empty
                End If
                If IsDBNull(dr("finish_type_id")) = False Then
                    .finish_type_id = dr("finish_type_id")
                Else
                    .finish_type_id = 0
                End If
                ' The name is cleared first, so every row that fails any of the three checks ends
                ' with "". For example, include_in_name 0 with a present name gives "".
                .finish_type_name = String.Empty
                If IsDBNull(dr("include_in_name")) = False Then
                    ' Only the value 1 keeps the name, so 0, 2 or any other value leaves it empty.
                    If dr("include_in_name") = 1 Then
                        If IsDBNull(dr("finish_type_name")) = False Then
                            .finish_type_name = dr("finish_type_name")
                        End If
                    End If
                End If
            End With
            ' Each item is appended, so items already in the collection stay ahead of the new
            ' ones.
            Me.Add(loop_item)
        Next
    End Sub
    ''' <summary>
    ''' Every loader follows the same path: fetch a DataTable from databutler, then pass it to
    ''' populate_object. The DataTable created here is replaced by the one the query returns.
    ''' </summary>
    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_your_project_product_collection()
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' The id is passed to the matching databutler query, which decides which rows come back.
    ''' </summary>
    Public Sub get_active_your_project_products_by_your_project_id(target_your_project_id As Integer)


        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_your_project_products_by_your_project_id(target_your_project_id)
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' The id is passed through unchanged. Which rows count as active and public is decided by the
    ''' databutler query.
    ''' </summary>
    Public Sub get_active_public_your_project_products_by_your_project_id(target_your_project_id As Integer)


        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_public_your_project_products_by_your_project_id(target_your_project_id)
        populate_object(dt_all_records)
    End Sub
    ''' <summary>
    ''' The id is passed to its databutler query, and every returned row is appended to the
    ''' collection.
    ''' </summary>
    Public Sub get_your_project_products_by_your_project_id(target_your_project_id As Integer)


        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_your_project_products_by_your_project_id(target_your_project_id)
        populate_object(dt_all_records)
    End Sub
    ''' <summary>
    ''' Rows are selected by product id instead of project id, and each one is added through
    ''' populate_object.
    ''' </summary>
    Public Sub get_your_project_products_by_product_id(target_product_id As Integer)


        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_your_project_products_by_product_id(target_product_id)
        populate_object(dt_all_records)
    End Sub
    ''' <summary>
    ''' Returns the filtered index table with a readable status column added. Finish type names are
    ''' blanked where include_in_name hides them.
    ''' </summary>
    Public Function get_all_index_items_dt(order_string As String, dt_list_filters As DataTable, target_class As Object) As DataTable
        ' Ordering and filtering come from order_string and dt_list_filters, both handed to the
        ' query.
        Dim return_dt As DataTable = databutler.get_all_index_items_your_project_product_collection_dt(order_string, dt_list_filters)

        ' The new column is DBNull in every row until the loop below fills it.
        return_dt.Columns.Add(New DataColumn("readable_your_project_product_active", GetType(String)))
        For Each row As DataRow In return_dt.Rows
            ' Only 1 reads as "Active"; 0 and the -1 placeholder read "Inactive".
            If row.Item("active") = 1 Then
                row.Item("readable_your_project_product_active") = "Active"
            Else
                row.Item("readable_your_project_product_active") = "Inactive"
            End If


            ' The name is blanked when include_in_name is 0 or NULL. When include_in_name is 0 and
            ' the name is already NULL, it stays NULL.
            If IsDBNull(row.Item("include_in_name")) = False Then
                ' Here only 0 blanks the name, so a value such as 2 keeps it. populate_object
                ' keeps the name only when the value is 1.
                If row.Item("include_in_name") = 0 Then
                    If IsDBNull(row.Item("finish_type_name")) = False Then
                        row.Item("finish_type_name") = ""
                    End If
                End If
            Else
                ' A NULL include_in_name turns even a NULL name into "".
                row.Item("finish_type_name") = ""
            End If
        Next
        ' set_columns_order receives the table and the column list, and its result replaces
        ' return_dt.
        Dim col_set_data = New class_tools
        ' The readable column is added above so that it can be placed second.
        Dim order_array() As String = {"ID", "readable_your_project_product_active", "active", "your_project_id", "product_id"}
        return_dt = col_set_data.set_columns_order(return_dt, order_array)
        Return return_dt
    End Function
End Class
