''' <summary>
''' Holds your_project objects in a typed CollectionBase wrapper and fills them from databutler
''' queries. Each Sub-style getter fetches a DataTable and passes it to populate_object, which
''' builds one your_project per row with the same field rules as your_project.populate_object.
''' get_all_active_your_projects_by_date_DESC_dt and get_all_index_items_dt instead return tables
''' directly. The index version also reshapes its table for display: it adds a readable active
''' column, rewrites project_date as short date text, and reorders the columns.
''' </summary>
Public Class your_project_collection
    Inherits System.Collections.CollectionBase

#Region "templates specific - Please Do Not Change"

    Public Sub Add(ByVal NewObj As your_project)

        List.Add(NewObj)

    End Sub

    Default Public ReadOnly Property your_project(ByVal Index As Integer) As your_project
        Get

            Return CType(List.Item(Index), your_project)

        End Get
    End Property

    Public Sub New()

    End Sub
#End Region

#Region "Template specific"

    ''' <summary>
    ''' Appends to the existing list without clearing it, so calling two getters on one instance
    ''' combines their results. Unlike the single-record loader, this accepts any number of rows,
    ''' including none.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)

        For Each dr As DataRow In dt_all_records.Rows

            Dim temp_data_object As New your_project

            With temp_data_object

                .redundant_record = dr("redundant_record")
                .ID = dr("ID")
                .active = dr("active")
                .project_type = dr("project_type")
                .retailer_id = dr("retailer_id")
                .brief = dr("brief")

                If IsDBNull(dr("project_date")) Then
                    .project_date = String.Empty
                Else
                    .project_date = dr("project_date")
                End If

                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If

                .lock_user_id = dr("lock_user_id")

                '------------

                If IsDBNull(dr("retailer_name")) And IsDBNull(dr("retailer_trading_name")) Then
                    ' This uses the same rule as your_project.populate_object: a non-blank trading
                    ' name wins, and otherwise retailer_name is used, with DBNull read as "".
                    .retailer_name = String.Empty
                ElseIf Not IsDBNull(dr("retailer_trading_name")) And dr("retailer_trading_name").ToString.Trim.Length <> 0 Then
                    .retailer_name = dr("retailer_trading_name")
                Else
                    .retailer_name = dr("retailer_name").ToString
                End If

                If IsDBNull(dr("retailer_location")) Then
                    .retailer_location = String.Empty
                Else
                    .retailer_location = dr("retailer_location")
                End If

                '------------

            End With

            Add(temp_data_object)

        Next


    End Sub

#End Region

#Region "Get - Data Class specific"

    Public Sub get_all_index_items()

        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_all_index_items_your_project_collection()

        populate_object(dt_all_records)

    End Sub

    Public Sub get_all_active_your_projects_by_date_DESC(ByVal redundant_record_status As Integer, ByVal project_type As Integer)

        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_all_active_your_projects_by_date_DESC(redundant_record_status, project_type)

        populate_object(dt_all_records)

    End Sub

    ''' <summary>
    ''' Returns databutler's table unchanged and leaves this collection's list untouched.
    ''' </summary>
    Public Function get_all_active_your_projects_by_date_DESC_dt(ByVal redundant_record_status As Integer, ByVal project_type As Integer) As DataTable

        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_all_active_your_projects_by_date_DESC_dt(redundant_record_status, project_type)

        Return dt_all_records

    End Function

    Public Sub get_all_active_your_projects_not_entered_by_date_ASC(ByVal project_type As Integer)

        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_all_active_your_projects_not_entered_by_date_ASC(project_type)

        populate_object(dt_all_records)

    End Sub

    Public Sub get_your_projects_by_id_csv(ByVal id_csv As String)

        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_your_projects_by_id_csv(id_csv)

        populate_object(dt_all_records)

    End Sub

    Public Sub get_other_active_your_projects_by_retailer_id(ByVal target_retailer_id As Integer, ByVal exclude_your_project_id As Integer, ByVal redundant_record_status As Integer, ByVal target_project_type As Integer)

        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_other_active_your_projects_by_retailer_id(target_retailer_id, exclude_your_project_id, redundant_record_status, target_project_type)

        populate_object(dt_all_records)

    End Sub

    Public Sub get_active_public_your_projects_related_by_products(ByVal target_yk_id As Integer, ByVal redundant_record_status As Integer, ByVal project_type As Integer)

        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_active_public_your_projects_related_by_products(target_yk_id, redundant_record_status, project_type)

        populate_object(dt_all_records)

    End Sub

    Public Sub get_your_projects_by_associated_products_in_range(ByVal range_id As Integer, ByVal redundant_record_status As Integer)

        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_your_projects_by_associated_products_in_range(range_id, redundant_record_status)

        populate_object(dt_all_records)

    End Sub

    Public Sub get_your_projects_by_associated_products_id_csv(ByVal product_id_csv As String, ByVal redundant_record_status As Integer)

        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_your_projects_by_associated_products_id_csv(product_id_csv, redundant_record_status)

        populate_object(dt_all_records)

    End Sub

    Public Sub get_all_non_redundant_your_projects_by_retailer_id(ByVal target_retailer_id As Integer)

        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_all_non_redundant_your_projects_by_retailer_id(target_retailer_id)

        populate_object(dt_all_records)

    End Sub

#End Region

#Region "DT Specific Class generated functions - templated for main level"

    ''' <summary>
    ''' Reshapes databutler's table for a list view: it adds readable status text, replaces the Date
    ''' project_date with formatted text, and puts the named columns first.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable

        Dim dt_all_records As DataTable = databutler.get_all_index_items_your_project_collection_dt(order_string, dt_list_filters)

        'replace readable entries etc

        dt_all_records.Columns.Add(New DataColumn("readable_your_project_active", GetType(String)))
        ' This string column takes over project_date's name below, because the original column is
        ' typed Date and cannot hold "".
        dt_all_records.Columns.Add("project_date_string", GetType(String))

        For Each dr As DataRow In dt_all_records.Rows

            ' Only an active value of 1 reads "Active". Any other value reads "Inactive".
            If dr("active") = 1 Then
                dr("readable_your_project_active") = "Active"
            Else
                dr("readable_your_project_active") = "Inactive"
            End If

            'convert date columns for ui
            If IsDate(dr("project_date").ToString.Trim) Then

                ' A DBNull date gives "" from ToString, fails IsDate, and so falls to the
                ' empty-string branch.
                dr("project_date_string") = DirectCast(dr("project_date"), Date).ToShortDateString

            Else

                dr("project_date_string") = ""

            End If

        Next

        ' The Date column is dropped first so that the string column can be renamed to
        ' project_date without a name clash.
        dt_all_records.Columns.Remove("project_date")
        dt_all_records.Columns("project_date_string").ColumnName = "project_date"

        'reorder columns in preferred order
        Dim my_class_tools As New class_tools

        Dim my_columns_order_array() As String = {"ID", "active", "readable_your_project_active", "title", "brief"}

        ' Columns are reordered by class_tools.set_columns_order using the listed names.
        dt_all_records = my_class_tools.set_columns_order(dt_all_records, my_columns_order_array)

        Return dt_all_records

    End Function

#End Region

End Class
