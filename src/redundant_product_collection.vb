' Holds a list of redundant_product objects built from DataTables that databutler returns. Each
' loader method asks databutler for rows matching a range, finish type, finish list, image or
' kitchen, then passes the table to populate_object. populate_object turns every row into one
' redundant_product and appends it. Nothing clears the list, so calling two loaders on one
' instance gives both result sets, in call order. The _dt functions skip the objects and return
' the table itself; get_all_index_items_dt also adds a readable status column and sets the column
' order for a list view.
Imports MySql.Data.MySqlClient
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

Public Class redundant_product_collection
    Inherits CollectionBase

    ''' <summary>
    ''' Typed entry point to CollectionBase's inner list; populate_object adds every product it
    ''' builds through here.
    ''' </summary>
    Public Sub Add(ByVal NewObj As redundant_product)
        List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' Default indexer, so products(0) returns the first item; Index must lie from 0 to Count - 1,
    ''' otherwise the inner list throws ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property redundant_product(ByVal Index As Integer) As redundant_product
        Get
            Dim MyObj As redundant_product
            MyObj = List.Item(Index)
            Return MyObj
        End Get
    End Property


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Every row must carry each column read below, because a missing column throws; only
    ''' full_name_and_type is guarded. Columns such as ID, live, active, range_id, finish_id, stock
    ''' and lock_user_id are assigned straight from the row, so a null in them is not replaced by a
    ''' default the way the guarded columns are.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)

        'Here we loop through the datatable and create an redundant_product object for each record, whick we add to this collection with the add method defined above
        Dim this_redundant_product As redundant_product
        For Each dr As DataRow In dt_all_records.Rows
            this_redundant_product = New redundant_product
            With this_redundant_product
                .ID = dr("ID")
                .redundant_status = dr("redundant_status")
                ' A null timestamp becomes String.Empty, so the property never holds DBNull; the
                ' same rule is used for lock_timestamp below.
                If IsDBNull(dr("redundant_timestamp")) Then
                    .redundant_timestamp = String.Empty
                Else
                    .redundant_timestamp = dr("redundant_timestamp")
                End If
                .live = dr("live")
                .active = dr("active")
                .public_item = dr("public_item")
                .range_id = dr("range_id")
                .finish_id = dr("finish_id")
                .stock = dr("stock")
                .seasonal_finish = dr("seasonal_finish")
                .sample_door = dr("sample_door")
                .sample_door_image_filename = dr("sample_door_image_filename")
                .new_finish = dr("new_finish")
                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If

                .lock_user_id = dr("lock_user_id")

                'range name
                If Not IsDBNull(dr("range_name")) Then
                    .range_name = dr("range_name")
                Else
                    .range_name = String.Empty
                End If

                'finish name
                If Not IsDBNull(dr("finish_name")) Then
                    .finish_name = dr("finish_name")
                Else
                    .finish_name = String.Empty
                End If

                'collection id
                If Not IsDBNull(dr("collection_id")) Then
                    .collection_id = dr("collection_id")
                Else
                    .collection_id = 0
                End If

                If Not IsDBNull(dr("collection_name")) Then
                    .collection_name = dr("collection_name")
                Else
                    .collection_name = String.Empty
                End If

                'finish type ID
                If Not IsDBNull(dr("finish_type_id")) Then
                    .finish_type_id = dr("finish_type_id")
                Else
                    .finish_type_id = 0
                End If

                'finish type colour
                If IsNumeric(dr("r_value")) And IsNumeric(dr("g_value")) And IsNumeric(dr("b_value")) Then
                    .finish_rgb = String.Format("rgb({0},{1},{2})", dr("r_value"), dr("g_value"), dr("b_value"))
                Else
                    .finish_rgb = String.Empty
                End If

                'finish image filename
                If Not IsDBNull(dr("finish_image_filename")) Then
                    .finish_image_filename = dr("finish_image_filename")
                Else
                    .finish_image_filename = String.Empty
                End If

                'finish type name
                .finish_type_name = String.Empty
                ' A null finish_code becomes the string "0", not an empty string.
                If Not IsDBNull(dr("finish_code")) Then
                    .finish_code = dr("finish_code")
                Else
                    .finish_code = CStr(0)
                End If

                'finish type name
                If Not IsDBNull(dr("include_in_name")) Then
                    ' finish_type_name stays the empty string set above unless include_in_name is
                    ' 1 and a name is present. For example, include_in_name 0 leaves it empty even
                    ' when the row has a type name.
                    If dr("include_in_name") = 1 Then
                        If Not IsDBNull(dr("finish_type_name")) Then
                            .finish_type_name = dr("finish_type_name")
                        End If
                    End If
                End If

                'full name + finish type name
                .full_name_and_type = ""
                ' The Try lets tables from queries that lack a full_name_and_type column still
                ' load. Any error here leaves the empty string set just above.
                Try
                    If Not IsDBNull(dr("full_name_and_type")) Then
                        .full_name_and_type = dr("full_name_and_type")

                    End If
                Catch ex As Exception

                End Try

            End With
            ' One object is added per row, in the row order of the table, after all of its fields
            ' are set.
            Me.Add(this_redundant_product)
        Next
    End Sub

    ''' <summary>
    ''' When range_id is 0, no query runs and the empty table adds nothing, so the collection keeps
    ''' whatever it already held.
    ''' </summary>
    Public Sub get_available_redundant_products_by_range_id(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable
        If range_id = 0 Then
            Me.populate_object(dt_all_records)
        Else
            dt_all_records = databutler.get_available_redundant_products_by_range_id(range_id)
        End If

        Me.populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Unlike the available variant, this method passes a range_id of 0 on to databutler.
    ''' </summary>
    Public Sub get_all_redundant_products_by_range_id(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_all_redundant_products_by_range_id(range_id)
        Me.populate_object(dt_all_records)

    End Sub

    Public Sub get_all_sample_door_redundant_products_by_range_id(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_all_sample_door_redundant_products_by_range_id(range_id)
        Me.populate_object(dt_all_records)

    End Sub

    ''' <summary>
    ''' Follows the same zero-range rule as get_available_redundant_products_by_range_id;
    ''' finish_type_id reaches databutler only when range_id is nonzero.
    ''' </summary>
    Public Sub get_available_redundant_products_by_range_id_finish_type_id(ByVal range_id As Integer, ByVal finish_type_id As Integer)
        Dim dt_all_records As New DataTable
        If range_id = 0 Then
            Me.populate_object(dt_all_records)
        Else
            dt_all_records = databutler.get_available_redundant_products_by_range_id_finish_type_id(range_id, finish_type_id)
        End If
        Me.populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' Row order comes from databutler, and populate_object keeps that order because it appends
    ''' rows as they appear.
    ''' </summary>
    Public Sub get_available_redundant_products_by_range_id_finish_type_id_stock_first(ByVal range_id As Integer, ByVal finish_type_id As Integer)
        Dim dt_all_records As New DataTable
        If range_id = 0 Then
            Me.populate_object(dt_all_records)
        Else
            dt_all_records = databutler.get_available_redundant_products_by_range_id_finish_type_id_stock_first(range_id, finish_type_id)
        End If
        Me.populate_object(dt_all_records)
    End Sub


    ''' <summary>
    ''' finish_id_csv is passed to databutler as one string, without being split or checked here.
    ''' </summary>
    Public Sub get_available_redundant_products_by_range_id_finish_id_csv(ByVal range_id As Integer, ByVal finish_id_csv As String)
        Dim dt_all_records As New DataTable
        If range_id = 0 Then
            Me.populate_object(dt_all_records)
        Else
            dt_all_records = databutler.get_available_redundant_products_by_range_id_finish_id_csv(range_id, finish_id_csv)
        End If
        Me.populate_object(dt_all_records)
    End Sub

    Public Sub get_all_index_items()

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_redundant_product_collection
        Me.populate_object(dt_all_records)

    End Sub

    Public Sub get_all_redundant_products_in_use_by_given_image_id(ByVal image_id As Integer)

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_redundant_products_in_use_by_given_image_id(image_id)
        Me.populate_object(dt_all_records)

    End Sub

    ''' <summary>
    ''' Runs the same query as the method above but returns the raw table and leaves the collection
    ''' unchanged.
    ''' </summary>
    Public Function get_all_redundant_products_in_use_by_given_image_id_dt(ByVal image_id As Integer) As DataTable

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_redundant_products_in_use_by_given_image_id(image_id)
        Return dt_all_records

    End Function


    Public Sub get_all_caption_redundant_products_in_use_by_given_image_id(ByVal image_id As Integer)

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_caption_redundant_products_in_use_by_given_image_id(image_id)
        Me.populate_object(dt_all_records)

    End Sub

    Public Sub get_all_redundant_products_in_use_by_given_your_kitchen_id(ByVal your_kitchen_id As Integer)

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_redundant_products_in_use_by_given_your_kitchen_id(your_kitchen_id)
        Me.populate_object(dt_all_records)

    End Sub

    ''' <summary>
    ''' Returns databutler's table as is; no redundant_product objects are built.
    ''' </summary>
    Public Function get_all_handle_redundant_products_featured_in_range_images_by_range_id_dt(ByVal target_range_id As Integer) As DataTable

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_handle_redundant_products_featured_in_range_images_by_range_id_dt(target_range_id)
        Return dt_all_records

    End Function

    Public Function get_all_handle_redundant_products_featured_in_image_by_image_id_dt(ByVal target_image_id As Integer) As DataTable

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_handle_redundant_products_featured_in_image_by_image_id_dt(target_image_id)
        Return dt_all_records

    End Function

    ''' <summary>
    ''' Returns a table for a list view instead of filling the collection; the table gains one
    ''' computed column and may have finish_type_name blanked per row.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable

        Dim dt_all_records As DataTable = databutler.get_all_index_items_redundant_product_collection_dt(order_string, dt_list_filters)

        'Add new label columns that will contain the active status as a readable string
        dt_all_records.Columns.Add(New DataColumn("readable_product_active", GetType(String)))

        'loop through records, and locate and set a readable string for the active status
        For Each dr As DataRow In dt_all_records.Rows
            ' Only active = 1 reads as "Active"; 0 or any other number reads as "Inactive".
            If dr("active") = 1 Then
                dr("readable_product_active") = "Active"
            Else
                dr("readable_product_active") = "Inactive"
            End If

            ' finish_type_name is blanked when display_finish_type is null, or when it is 0 and a
            ' name exists. For example, a row with display_finish_type 0 and a type name shows an
            ' empty type.
            If Not IsDBNull(dr("display_finish_type")) Then
                If dr("display_finish_type") = 0 Then
                    If Not IsDBNull(dr("finish_type_name")) Then
                        dr("finish_type_name") = ""
                    End If
                End If
            Else
                dr("finish_type_name") = ""
            End If

        Next

        'Here we can define the default order of the returned DataTable, setting the order and visibility of the columns
        Dim tools As New class_tools
        Dim col_array() As String
        ' These names, in this order, are handed to set_columns_order; readable_product_active
        ' must exist by this point, which the loop above ensures.
        col_array = {"ID", "active", "readable_product_active", "range_id", "range_name", "finish_id", "finish_name", "stock", "sample_door"}
        dt_all_records = tools.set_columns_order(dt_all_records, col_array)

        Return dt_all_records

    End Function

End Class
