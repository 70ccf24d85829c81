' Holds a typed list of news objects loaded from database result tables. Each loader method asks
' databutler for a DataTable with its own filter and hands it to populate_object, which appends
' one news object per row. Nothing clears the list first, so calling two loaders on the same
' instance accumulates both result sets. get_all_index_items_dt instead returns a DataTable for
' the admin listing, with an added human-readable active column and a chosen leading column order.
Imports Microsoft.VisualBasic
Imports System.Data
Public Class news_collection
    Inherits CollectionBase
    Public Sub Add(ByVal NewObj As news)
        List.Add(NewObj)
    End Sub
    ''' <summary>
    ''' The indexer casts the stored item back to news. An index outside 0 to Count-1 throws from
    ''' the underlying CollectionBase list.
    ''' </summary>
    Default Public ReadOnly Property news(ByVal Index As Integer) As news
        Get
            Dim my_item As news
            my_item = CType(List.Item(Index), news)
            Return my_item
        End Get
    End Property
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Copies each row into a fresh news object and appends it. publish_date and lock_timestamp are
    ''' the only columns checked for DBNull, and they become empty strings. Every other column is
    ''' assigned directly, so it must hold a value convertible to the property type. An empty table
    ''' adds nothing.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        Dim row As DataRow
        For Each row In dt_all_records.Rows
            Dim my_new_object As New news
            With my_new_object
                .redundant_record = row("redundant_record")
                .ID = row("ID")
                .active = row("active")
                .display_on_sydavia_site = row("display_on_sydavia_site")
                .display_on_oblavik_site = row("display_on_oblavik_site")
                .headline = row("headline")
                .introduction = row("introduction")
                .story = row("story")
                .quote = row("quote")
                .quote_name = row("quote_name")
                If IsDBNull(row("publish_date")) Then
                    .publish_date = String.Empty
                Else
                    .publish_date = row("publish_date")
                End If
                .retailer_id = row("retailer_id")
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
        dt_all_records = databutler.get_all_index_items_news_collection()
        populate_object(dt_all_records)
    End Sub
    ''' <summary>
    ''' redundant_record_status is forwarded unchanged to databutler, and the filter it applies is
    ''' decided there.
    ''' </summary>
    Public Sub get_all_active_news_by_date_DESC(ByVal redundant_record_status As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_active_news_by_date_DESC(redundant_record_status)
        populate_object(dt_all_records)
    End Sub
    Public Sub get_active_news_by_retailer_id_date_DESC(ByVal target_retailer_id As Integer, ByVal redundant_record_status As Integer)
        Dim dt_news As New DataTable
        dt_news = databutler.get_active_news_by_retailer_id_date_DESC(target_retailer_id, redundant_record_status)
        populate_object(dt_news)
    End Sub
    Public Sub get_news_by_associated_products_in_range(ByVal range_id As Integer, ByVal redundant_record_status As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_news_by_associated_products_in_range(range_id, redundant_record_status)
        populate_object(dt_all_records)
    End Sub
    Public Sub get_news_by_associated_products_id_csv(ByVal product_id_csv As String, ByVal redundant_record_status As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_news_by_associated_products_id_csv(product_id_csv, redundant_record_status)
        populate_object(dt_all_records)
    End Sub
    Public Sub get_all_non_redundant_news_by_retailer_id(ByVal target_retailer_ID As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_non_redundant_news_by_retailer_id(target_retailer_ID)
        populate_object(dt_all_records)
    End Sub
    ''' <summary>
    ''' Builds the admin index table by adding readable_news_active as text and then reordering the
    ''' columns. For example, a row with active 1 shows Active, while active 0 or -1 shows Inactive,
    ''' since only the value 1 counts.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim my_table As DataTable
        my_table = databutler.get_all_index_items_news_collection_dt(order_string, dt_list_filters)
        my_table.Columns.Add(New DataColumn("readable_news_active", GetType(String)))
        For Each my_row As DataRow In my_table.Rows
            If my_row("active") = 1 Then
                my_row("readable_news_active") = "Active"
            Else
                my_row("readable_news_active") = "Inactive"
            End If
        Next

        Dim my_class_tools As New class_tools
        ' These six names are handed to class_tools.set_columns_order as the wanted leading order,
        ' and its returned table replaces my_table.
        Dim column_order() As String = {"ID", "active", "readable_news_active", "publish_date", "headline", "story"}
        my_table = my_class_tools.set_columns_order(my_table, column_order)

        Return my_table

    End Function
End Class
