' Holds redundant_product_family_coll objects, each carrying a product family id and a collection
' id, built from DataTables that databutler returns.
' get_redundant_product_family_colls_by_product_family_id fills the list through populate_object,
' which appends one object per row without clearing earlier items. The _dt functions return
' databutler's table unchanged. get_all_index_items_dt adds a readable active column and sets the
' column order for a list view.
Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Configuration

Public Class redundant_product_family_coll_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As redundant_product_family_coll)
        List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' Default indexer; Index must lie from 0 to Count - 1, otherwise the inner list throws.
    ''' </summary>
    Default Public ReadOnly Property redundant_product_family_coll(ByVal Index As Integer) As redundant_product_family_coll
        Get
            Dim MyObj As redundant_product_family_coll
            MyObj = List.Item(Index)
            Return MyObj
        End Get
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only the two timestamp columns are allowed to be null, and they become String.Empty. Every
    ''' other column is assigned directly, so a null ID or lock_user_id is not defaulted. Rows are
    ''' added in table order.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)

        'Here we loop through the datatable and create an redundant_product_family_coll object for each record, whick we add to this collection with the add method defined above
        Dim this_redundant_product_family_coll As redundant_product_family_coll
        For Each dr As DataRow In dt_all_records.Rows
            this_redundant_product_family_coll = New redundant_product_family_coll
            With this_redundant_product_family_coll
                .ID = dr("ID")
                .redundant_status = dr("redundant_status")
                If IsDBNull(dr("redundant_timestamp")) Then
                    .redundant_timestamp = String.Empty
                Else
                    .redundant_timestamp = dr("redundant_timestamp")
                End If
                .active = dr("active")
                .live = dr("live")
                .product_family_id = dr("product_family_id")
                .collection_id = dr("collection_id")
                'Process lock requests
                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If

                .lock_user_id = dr("lock_user_id")

            End With
            Me.Add(this_redundant_product_family_coll)
        Next

    End Sub

    Public Sub get_redundant_product_family_colls_by_product_family_id(ByVal product_family_id As Integer)

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_redundant_product_family_colls_by_product_family_id(product_family_id)
        Me.populate_object(dt_all_records)

    End Sub

    ''' <summary>
    ''' collection_id_csv is passed on as one string, and the table comes back without any objects
    ''' being built.
    ''' </summary>
    Public Function get_redundant_product_family_colls_by_collection_id_csv_dt(ByVal collection_id_csv As String) As DataTable

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_redundant_product_family_colls_by_collection_id_csv_dt(collection_id_csv)
        Return dt_all_records

    End Function

    Public Function get_redundant_product_family_colls_csv_by_product_family_id_dt(ByVal product_family_id As Integer) As DataTable

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_redundant_product_family_colls_csv_by_product_family_id_dt(product_family_id)
        Return dt_all_records

    End Function


    ''' <summary>
    ''' Filters by product family and a CSV of collection ids together; both are passed to
    ''' databutler unchanged.
    ''' </summary>
    Public Function get_redundant_product_family_colls_csv_by_product_family_id_and_permitted_collections_dt(ByVal product_family_id As Integer, ByVal collection_id_csv As String) As DataTable

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_redundant_product_family_colls_csv_by_product_family_id_and_permitted_collections_dt(product_family_id, collection_id_csv)
        Return dt_all_records

    End Function

    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable

        Dim dt_all_records As DataTable = databutler.get_all_index_items_redundant_product_family_colls_collection_dt(order_string, dt_list_filters)

        'Add new columns that will contain the active status as a readable string
        dt_all_records.Columns.Add(New DataColumn("readable_redundant_product_family_coll_active", GetType(String)))

        'loop through records, and locate and set a readable string for the active status

        For Each dr As DataRow In dt_all_records.Rows
            ' Only active = 1 reads as "Active"; any other value reads as "Inactive".
            If dr("active") = 1 Then
                dr("readable_redundant_product_family_coll_active") = "Active"
            Else
                dr("readable_redundant_product_family_coll_active") = "Inactive"
            End If
        Next

        'Here we can define the default order of the returned DataTable, setting the order and visibility of the columns
        Dim tools As New class_tools
        Dim col_array() As String
        ' collection_name is not read by populate_object, so it is available only in the table
        ' that the index query returns.
        col_array = {"ID", "active", "readable_redundant_product_family_coll_active", "product_family_id", "collection_id", "collection_name"}
        dt_all_records = tools.set_columns_order(dt_all_records, col_array)

        Return dt_all_records

    End Function


End Class
