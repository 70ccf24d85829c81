' Holds a typed list of news_product objects and fills it from DataTables that databutler returns.
' Each get_ method fetches a table for one scope (all items, by news id, by product id, or active
' public items by news id) and passes it to populate_object, which appends one news_product per
' row. get_all_index_items_dt works differently: it returns the DataTable itself, with a readable
' status column added and the columns reordered for list display.
Imports System.Data
Public Class news_product_collection
    Inherits CollectionBase
    Public Sub Add(ByVal NewObj As news_product)
        List.Add(NewObj)
    End Sub
    ''' <summary>
    ''' Casts the stored item back to news_product; an index outside 0 to Count - 1 throws, as the
    ''' list underneath CollectionBase does.
    ''' </summary>
    Default Public ReadOnly Property news_product(ByVal Index As Integer) As news_product
        Get
            Dim selected_news_product As news_product = CType(List.Item(Index), news_product)
            Return selected_news_product
        End Get
    End Property


    Public Sub New()
        'do nothing
    End Sub

    ''' <summary>
    ''' Appends one news_product per row without clearing existing items, so calling two loaders on
    ''' the same collection combines their results. Optional columns that are DBNull become 0 for
    ''' ids and an empty string for names and lock_timestamp.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each row As DataRow In dt_all_records.Rows
            Dim new_object As New news_product
            With new_object
                ' ID, active, news_id, product_id and lock_user_id are read without a DBNull
                ' check, so the source table must always supply them.
                .ID = row("ID")

                .active = row("active")
                .news_id = row("news_id")
                .product_id = row("product_id")
                If IsDBNull(row("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = row("lock_timestamp")
                End If
                .lock_user_id = row("lock_user_id")
                If Not IsDBNull(row("range_id")) Then
                    .range_id = row("range_id")
                Else
                    .range_id = 0
                End If
                If Not IsDBNull(row("range_name")) Then
                    .range_name = row("range_name")
                Else
                    .range_name = String.Empty
                End If
                If Not IsDBNull(row("collection_id")) Then
                    .collection_id = row("collection_id")
                Else
                    .collection_id = 0
                End If
                If Not IsDBNull(row("collection_name")) Then
                    .collection_name = row("collection_name")
                Else
                    .collection_name = String.Empty
                End If
                If Not IsDBNull(row("finish_id")) Then
                    .finish_id = row("finish_id")
                Else
                    .finish_id = 0
                End If
                If Not IsDBNull(row("finish_name")) Then
                    .finish_name = row("finish_name")
                Else
                    .finish_name = String.Empty
                End If
                If Not IsDBNull(row("finish_type_id")) Then
                    .finish_type_id = row("finish_type_id")
                Else
                    .finish_type_id = 0
                End If
                ' finish_type_name defaults to empty and is copied only when include_in_name is 1
                ' and a name exists; include_in_name 0, include_in_name DBNull, or 1 with a DBNull
                ' name all leave it empty.
                .finish_type_name = String.Empty
                If Not IsDBNull(row("include_in_name")) Then
                    If row("include_in_name") = 1 Then
                        If Not IsDBNull(row("finish_type_name")) Then
                            .finish_type_name = row("finish_type_name")
                        End If
                    End If
                End If
            End With
            Add(new_object)
        Next
    End Sub

    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_news_product_collection()
        populate_object(dt_all_records)
    End Sub

    Public Sub get_active_public_news_products_by_news_id(ByVal target_news_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_public_news_products_by_news_id(target_news_id)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_news_products_by_news_id(ByVal target_news_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_news_products_by_news_id(target_news_id)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_news_products_by_product_id(ByVal target_product_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_news_products_by_product_id(target_product_id)
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Returns the DataTable for display rather than filling the collection; order_string and
    ''' dt_list_filters are passed straight to databutler.
    ''' </summary>
    Public Function get_all_index_items_dt(order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_list As DataTable = databutler.get_all_index_items_news_product_collection_dt(order_string, dt_list_filters)

        ' The text column is added after loading so that each row can carry a label computed in
        ' the loop below.
        dt_list.Columns.Add(New DataColumn("readable_news_product_active", GetType(String)))


        For Each dr As DataRow In dt_list.Rows
            ' Active at readable_news_product_active
            If dr("active") = 1 Then
                dr("readable_news_product_active") = "Active"
            Else
                dr("readable_news_product_active") = "Inactive"
            End If

            'if we need to do include_in_name logic:
            If Not IsDBNull(dr("include_in_name")) Then
                ' Blanks finish_type_name when include_in_name is 0 or DBNull, so the list keeps
                ' the finish type only when the flag holds another value.
                If dr("include_in_name") = 0 Then
                    If Not IsDBNull(dr("finish_type_name")) Then
                        dr("finish_type_name") = ""
                    End If
                End If
            Else
                dr("finish_type_name") = ""

            End If
        Next


        Dim c_tools As New class_tools


        ' Column names are given in the order they should appear, with the added
        ' readable_news_product_active next to ID; the table returned by set_columns_order
        ' replaces dt_list.
        Dim items_in_order As String() = {"ID", "readable_news_product_active", "active", "news_id", "product_id"}
        dt_list = c_tools.set_columns_order(dt_list, items_in_order)

        Return dt_list

    End Function

End Class
