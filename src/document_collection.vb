' Builds a typed list of document objects from DataTables that databutler returns. Each get_
' loader asks databutler for one table and hands it to populate_object, which turns every row into
' a new document and appends it. The loaders therefore differ only in which rows come back and in
' what order. The product family, document type and category name columns are copied only when the
' table carries them. get_all_index_items_dt works differently: it returns a listing DataTable
' with an added status text column and a chosen column order, and it leaves the collection itself
' untouched.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Public Class document_collection
    Inherits System.Collections.CollectionBase
    ''' <summary>
    ''' A typed wrapper over CollectionBase's inner list, so items added through it are documents
    ''' and the indexer's cast succeeds for them.
    ''' </summary>
    Public Sub Add(ByVal NewObj As document)
        List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' Reads the item at a zero-based position and casts it back to document; an index below 0, or
    ''' at Count or above, throws ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property document(ByVal Index As Integer) As document
        Get
            Dim c As document = CType(List(Index), document)
            Return c
        End Get
    End Property

    ' CLASS CONSTRUCTORS

    Public Sub New()

    End Sub


    ''' <summary>
    ''' Appends one document per row without clearing earlier items, so calling two loaders on the
    ''' same instance yields both result sets together, and an empty table adds nothing. Apart from
    ''' the optional columns checked below, every column read here must exist, or the row lookup
    ''' throws ArgumentException. Each must also hold a non-null value, since converting DBNull to a
    ''' typed property throws InvalidCastException.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        Dim new_document As document
        For Each dr_row As DataRow In dt_all_records.Rows
            new_document = New document
            With new_document
                .ID = dr_row("ID")
                .active = dr_row("active")
                .title = dr_row("title")
                .product_family_id = dr_row("product_family_id")
                .collection_id = dr_row("collection_id")
                .range_id = dr_row("range_id")
                .pdf_original_filename = dr_row("pdf_original_filename")
                .pdf_file_size = dr_row("pdf_file_size")
                ' A null file date becomes an empty string rather than failing the conversion, so
                ' callers test for String.Empty.
                If IsDBNull(dr_row("pdf_file_date")) = True Then
                    .pdf_file_date = String.Empty
                Else
                    .pdf_file_date = dr_row("pdf_file_date")
                End If
                .display_order = dr_row("display_order")
                .image_library = dr_row("image_library")
                .sydavia = dr_row("sydavia")
                .kitchen_makers = dr_row("kitchen_makers")
                .oblavik = dr_row("oblavik")
                .order_online = dr_row("order_online")
                .document_type = dr_row("document_type")
                .document_category = dr_row("document_category")
                .sydavia_premium = dr_row("sydavia_premium")
                .lock_user_id = dr_row("lock_user_id")
                ' Uses the same null handling as the file date, whereas lock_user_id just above is
                ' read directly and so must be non-null.
                If IsDBNull(dr_row("lock_timestamp")) = True Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr_row("lock_timestamp")
                End If
                ' These three name columns are read only from tables that include them; when the
                ' column is missing or its value is null, the property keeps its default.
                If dt_all_records.Columns.Contains("product_family_name") = True Then
                    If IsDBNull(dr_row("product_family_name")) = False Then
                        .product_family_name = dr_row("product_family_name")
                    End If
                End If
                If dt_all_records.Columns.Contains("document_type_name") = True Then
                    If IsDBNull(dr_row("document_type_name")) = False Then
                        .document_type_name = dr_row("document_type_name")
                    End If
                End If
                If dt_all_records.Columns.Contains("document_category_name") = True Then
                    If IsDBNull(dr_row("document_category_name")) = False Then
                        .document_category_name = dr_row("document_category_name")
                    End If
                End If
            End With
            Me.Add(new_document)
        Next
    End Sub


    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_document_collection
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub
    Public Sub get_all_active_document_by_date_DESC()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_active_document_by_date_DESC
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub
    Public Sub get_all_active_document_by_title_ASC()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_active_document_by_title_ASC
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub
    ''' <summary>
    ''' Both ids reach databutler unchanged with no validation here, so a zero or unknown id simply
    ''' loads whatever rows come back, possibly none.
    ''' </summary>
    Public Sub get_active_order_online_documents_by_product_family_and_type(target_product_family_id As Integer, target_document_type As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_order_online_documents_by_product_family_and_type(target_product_family_id, target_document_type)
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub
    Public Sub get_active_documents_by_pf_type_category(target_product_family_id As Integer, target_document_type As Integer, target_document_category As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_documents_by_pf_type_category(target_product_family_id, target_document_type, target_document_category)
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub
    Public Sub get_active_unique_document_categories_by_pf_and_document_type(target_product_family_id As Integer, target_document_type As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_unique_document_categories_by_pf_and_document_type(target_product_family_id, target_document_type)
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub
    Public Sub get_all_active_documents_by_display_order()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_active_documents_by_display_order()
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' The comma-separated id list is passed on as one string together with the premium flag; this
    ''' method neither splits nor checks it.
    ''' </summary>
    Public Sub get_all_active_documents_by_product_family_csv(product_family_id_csv As String, target_sydavia_premium As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_active_documents_by_product_family_csv(product_family_id_csv, target_sydavia_premium)
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub
    Public Sub get_documents_by_range_id(target_range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_documents_by_range_id(target_range_id)
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub
    Public Sub get_active_documents_by_site_name(target_site_name As String)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_documents_by_site_name(target_site_name)
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub

    Public Sub get_active_documents_by_document_type_and_related_range_id(target_document_type_id As Integer, related_range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_documents_by_document_type_and_related_range_id(target_document_type_id, related_range_id)
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' order_string and dt_list_filters go to databutler unchanged, and the table it returns gets
    ''' an extra text column before class_tools reshapes it.
    ''' </summary>
    Public Function get_all_index_items_dt(order_string As String, dt_list_filters As DataTable, target_class As Object) As DataTable

        Dim dt_list As DataTable
        dt_list = databutler.get_all_index_items_document_collection_dt(order_string, dt_list_filters)
        ' START ADDING CUSTOM fields to the dt
        dt_list.Columns.Add(New DataColumn("readable_document_active", GetType(System.String)))
        Dim dr_row As DataRow
        For Each dr_row In dt_list.Rows
            ' An active value equal to 1 gives "Active"; 0, or any other number such as 2, gives
            ' "Inactive".
            If dr_row("active") = 1 Then
                dr_row("readable_document_active") = "Active"
            Else
                dr_row("readable_document_active") = "Inactive"
            End If
        Next
        ' NOW limit and re-order the fields in the returned table
        Dim ct As New class_tools
        ' Column names for set_columns_order, in the order the caller should see them, with the
        ' readable status placed right after the raw flag it was derived from.
        Dim arr_column_order As String() = New String() {
                                         "ID",
                                         "active",
                                         "readable_document_active",
                                        "title",
                                        "pdf_original_filename",
                                        "document_type"
                                         }
        dt_list = ct.set_columns_order(dt_list, arr_column_order)
        Return dt_list
    End Function
End Class
