' Holds a typed, index-accessible list of product objects and fills it from DataTables returned by
' databutler queries. Each loader method runs one query and passes the table to populate_object.
' That method builds a new product per row using the same column rules as product.populate_object
' and appends it, so calling several loaders on one instance accumulates their results. Methods
' whose names end in _dt return the query's DataTable without touching the list, and
' get_all_index_items_dt also adds a display column and adjusts finish type names before
' returning.
Imports Sydavia.databutler

''' <summary>
''' Inherits CollectionBase, so Count, Clear and RemoveAt come from the base class and the protected
''' List holds the items.
''' </summary>
Public Class product_collection
    Inherits CollectionBase

    ''' <summary>
    ''' populate_object adds items through this typed method. It performs no duplicate check, so the
    ''' same product or id can appear more than once.
    ''' </summary>
    Public Sub Add(ByVal NewObj As product)
        List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' Default indexer, so items(0) returns the first product. An index outside 0 to Count - 1
    ''' makes the underlying list throw ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property product(ByVal Index As Integer) As product
        Get
            product = CType(List(Index), product)
        End Get
    End Property

    Public Sub New()
        'does nothing here
    End Sub

    ''' <summary>
    ''' Appends one product per row in row order without clearing existing items, and an empty table
    ''' adds nothing. Required columns must exist and be non-null, and optional ones are checked
    ''' with Columns.Contains. Nullable joined fields fall back to empty strings or 0, and
    ''' finish_rgb is built only when all three colour components are numeric.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each myDataRow As DataRow In dt_all_records.Rows
            Dim a_product As New product

            With a_product
                .ID = myDataRow("ID")
                .active = myDataRow("active")
                .public_item = myDataRow("public_item")
                .range_id = myDataRow("range_id")
                .finish_id = myDataRow("finish_id")
                .stock = myDataRow("stock")
                .seasonal_finish = myDataRow("seasonal_finish")
                .sample_door = myDataRow("sample_door")
                .sample_door_image_filename = myDataRow("sample_door_image_filename")
                .new_finish = myDataRow("new_finish")
                ' Null lock timestamps become empty strings, matching the single-record loader.
                If IsDBNull(myDataRow("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = myDataRow("lock_timestamp")
                End If
                .lock_user_id = myDataRow("lock_user_id")

                If IsDBNull(myDataRow("range_name")) = False Then
                    .range_name = myDataRow("range_name")
                Else
                    .range_name = String.Empty
                End If
                ' Each product here starts fresh, so range_code, and raw_finish_type_name further
                ' down, stay Nothing on a row whose column is missing or null.
                If dt_all_records.Columns.Contains("range_code") Then
                    If IsDBNull(myDataRow("range_code")) = False Then
                        .range_code = myDataRow("range_code")
                    End If
                End If

                If IsDBNull(myDataRow("finish_name")) = False Then
                    .finish_name = myDataRow("finish_name")
                Else
                    .finish_name = String.Empty
                End If

                If IsDBNull(myDataRow("collection_id")) = False Then
                    .collection_id = myDataRow("collection_id")
                Else
                    ' Nothing stored in an Integer property is 0, so a row without a collection
                    ' reads as collection_id 0.
                    .collection_id = Nothing
                End If
                If IsDBNull(myDataRow("collection_name")) = False Then
                    .collection_name = myDataRow("collection_name")
                Else
                    .collection_name = String.Empty
                End If
                If IsDBNull(myDataRow("finish_type_id")) = False Then
                    .finish_type_id = myDataRow("finish_type_id")
                Else
                    .finish_type_id = Nothing
                End If

                'build up finish_rgb
                If (IsNumeric(myDataRow("r_value")) And IsNumeric(myDataRow("g_value")) And IsNumeric(myDataRow("b_value"))) Then
                    ' Gives "rgb(r,g,b)" text, so r 10, g 20 and b 30 become "rgb(10,20,30)". A
                    ' DBNull component fails IsNumeric and leaves the string empty.
                    .finish_rgb = String.Format("rgb({0},{1},{2})", myDataRow("r_value"), myDataRow("g_value"), myDataRow("b_value"))
                Else
                    .finish_rgb = String.Empty
                End If

                If IsDBNull(myDataRow("finish_image_filename")) = False Then
                    .finish_image_filename = myDataRow("finish_image_filename")
                Else
                    .finish_image_filename = String.Empty
                End If

                .finish_type_name = String.Empty
                If IsDBNull(myDataRow("finish_code")) = False Then
                    .finish_code = myDataRow("finish_code")
                Else
                    ' finish_code is a String, so a null code is stored as "0".
                    .finish_code = 0
                End If

                If dt_all_records.Columns.Contains("finish_type_name") Then
                    If IsDBNull(myDataRow("finish_type_name")) = False Then
                        .raw_finish_type_name = myDataRow("finish_type_name")
                    End If
                End If

                If dt_all_records.Columns.Contains("include_in_name") Then
                    If IsDBNull(myDataRow("include_in_name")) = False Then
                        ' Only an include_in_name of exactly 1 copies the type name into
                        ' finish_type_name; the raw name is kept separately above.
                        If myDataRow("include_in_name") = 1 Then
                            'add type to name if required and it exists
                            'example - sunset blend component tile
                            If dt_all_records.Columns.Contains("finish_type_name") Then
                                If IsDBNull(myDataRow("finish_type_name")) = False Then
                                    .finish_type_name = myDataRow("finish_type_name")
                                End If
                            End If
                        End If
                    End If
                End If
                ' Reset first so that a table lacking this column gives an empty string.
                .full_name_and_type = ""
                If dt_all_records.Columns.Contains("full_name_and_type") Then
                    If IsDBNull(myDataRow("full_name_and_type")) = False Then
                        .full_name_and_type = myDataRow("full_name_and_type")
                    End If
                End If

            End With
            ' Items go after any existing ones, so loaders called in sequence build one combined
            ' list.
            Me.Add(a_product)
        Next myDataRow

    End Sub

    ''' <summary>
    ''' When range_id is 0 no query runs: dt_all_records stays a new table with no rows, so both
    ''' populate_object calls add nothing. Otherwise the range's available products are appended
    ''' once.
    ''' </summary>
    Public Sub get_available_products_by_range_id(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable
        If range_id = 0 Then
            Call Me.populate_object(dt_all_records)
        Else
            dt_all_records = databutler.get_available_products_by_range_id(range_id)
        End If

        Call Me.populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' There is no zero-id shortcut here, so a range_id of 0 is sent to the query as it is.
    ''' </summary>
    Public Sub get_all_products_by_range_id(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_products_by_range_id(range_id)

        Call Me.populate_object(dt_all_records)
    End Sub
    Public Sub get_all_sample_door_products_by_range_id(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_sample_door_products_by_range_id(range_id)

        Call Me.populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Same zero-range shortcut as get_available_products_by_range_id, and finish_type_id only
    ''' reaches the query when range_id is non-zero.
    ''' </summary>
    Public Sub get_available_products_by_range_id_finish_type_id(ByVal range_id As Integer, ByVal finish_type_id As Integer)
        Dim dt_all_records As New DataTable
        If range_id = 0 Then
            Call Me.populate_object(dt_all_records)
        Else
            dt_all_records = databutler.get_available_products_by_range_id_finish_type_id(range_id, finish_type_id)
        End If

        Call Me.populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' include_seasonal defaults to False and is passed through to the query; range_id 0 again
    ''' gives no query and no items.
    ''' </summary>
    Public Sub get_available_products_by_range_id_finish_type_id_stock_first(ByVal range_id As Integer, ByVal finish_type_id As Integer, Optional ByVal include_seasonal As Boolean = False)
        Dim dt_all_records As New DataTable
        If range_id = 0 Then
            Call Me.populate_object(dt_all_records)
        Else
            dt_all_records = databutler.get_available_products_by_range_id_finish_type_id_stock_first(range_id, finish_type_id, include_seasonal)
        End If

        Call Me.populate_object(dt_all_records)
    End Sub

    Public Sub get_available_products_by_range_id_seasonal(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_available_products_by_range_id_seasonal(range_id)

        Call Me.populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' finish_id_csv is handed to databutler as one string; this method does not split or check it.
    ''' </summary>
    Public Sub get_available_products_by_range_id_finish_id_csv(ByVal range_id As Integer, ByVal finish_id_csv As String)
        Dim dt_all_records As New DataTable
        If range_id = 0 Then
            Call Me.populate_object(dt_all_records)
        Else
            dt_all_records = databutler.get_available_products_by_range_id_finish_id_csv(range_id, finish_id_csv)
        End If

        Call Me.populate_object(dt_all_records)
    End Sub

    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_product_collection

        Call Me.populate_object(dt_all_records)
    End Sub

    Public Sub get_all_products_in_use_by_given_image_id(ByVal image_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_products_in_use_by_given_image_id(image_id)

        Call Me.populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Returns databutler's table as it comes back. Both state filters default to 0, and the
    ''' collection itself is left unchanged.
    ''' </summary>
    Function get_all_products_in_use_by_given_image_id_dt(ByVal image_id As Integer, Optional ByVal target_active_state As Integer = 0, Optional ByVal target_public_state As Integer = 0) As DataTable
        Dim dt_product As New DataTable
        dt_product = databutler.get_all_products_in_use_by_given_image_id_dt(image_id, target_active_state, target_public_state)
        Return dt_product
    End Function

    Public Sub get_all_caption_products_in_use_by_given_image_id(ByVal image_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_caption_products_in_use_by_given_image_id(image_id)

        Call Me.populate_object(dt_all_records)
    End Sub

    Public Sub get_all_caption_products_in_use_by_given_image_id_admin(ByVal image_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_caption_products_in_use_by_given_image_id_admin(image_id)

        Call Me.populate_object(dt_all_records)
    End Sub

    Public Sub get_all_products_in_use_by_given_your_kitchen_id(ByVal your_kitchen_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_products_in_use_by_given_your_kitchen_id(your_kitchen_id)

        Call Me.populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Returns the query table directly without building product objects, so its columns need not
    ''' satisfy populate_object's requirements.
    ''' </summary>
    Function get_all_handle_products_featured_in_range_images_by_range_id_dt(ByVal target_range_id As Integer) As DataTable
        Dim dt_product As New DataTable
        dt_product = databutler.get_all_handle_products_featured_in_range_images_by_range_id_dt(target_range_id)
        Return dt_product
    End Function

    Function get_all_handle_products_featured_in_image_by_image_id_dt(ByVal target_image_id As Integer) As DataTable
        Dim dt_product As New DataTable
        dt_product = databutler.get_all_handle_products_featured_in_image_by_image_id_dt(target_image_id)
        Return dt_product
    End Function


    Function get_all_products_range_unique_by_product_family_and_finish_id_dt(ByVal target_product_family_id As Integer, ByVal target_finish_id As Integer) As DataTable
        Dim dt_product As New DataTable
        dt_product = databutler.get_all_products_range_unique_by_product_family_and_finish_id(target_product_family_id, target_finish_id)
        Return dt_product
    End Function

    Public Sub get_all_products_by_finish_id(ByVal finish_id As Integer)
        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_all_products_by_finish_id(finish_id)

        Call Me.populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Builds the table for the product index. It fetches rows through databutler using
    ''' order_string and dt_list_filters, then adds a readable_product_active text column and blanks
    ''' finish_type_name unless include_in_name allows it. It returns the table as reordered by
    ''' class_tools.set_columns_order. The list itself is not populated.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_all_records As DataTable = databutler.get_all_index_items_product_collection_dt(order_string, dt_list_filters)

        dt_all_records.Columns.Add(New DataColumn("readable_product_active", GetType(String)))

        For Each a_row As DataRow In dt_all_records.Rows
            'add the display item
            If a_row("active") = 1 Then
                a_row("readable_product_active") = "Active"
            Else
                a_row("readable_product_active") = "Inactive"
            End If
            ' There are three cases: include_in_name 0 with a type name blanks the name, a null
            ' include_in_name blanks it unconditionally, and any other non-null value keeps it.
            If Not IsDBNull(a_row("include_in_name")) Then
                If a_row("include_in_name") = 0 Then
                    If Not IsDBNull(a_row("finish_type_name")) Then
                        a_row("finish_type_name") = ""
                    End If
                End If
            Else
                a_row("finish_type_name") = ""
                'nb - this is spelt the same as above to stop it breaking the dt sub query view
            End If

        Next a_row



        Dim [myclass] As New class_tools
        ' These column names are passed with the table to class_tools.set_columns_order, and the
        ' table it returns replaces dt_all_records.
        Dim column_order_array() As String = {
            "ID",
            "active",
            "readable_product_active",
            "range_id",
            "range_name",
            "finish_id",
            "finish_name",
            "stock",
            "sample_door"
        }
        dt_all_records = [myclass].set_columns_order(dt_all_records, column_order_array)
        Return dt_all_records
    End Function
End Class
