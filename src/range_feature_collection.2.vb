Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.HttpServerUtility
Imports System.ComponentModel

''' <summary>
''' Typed list of range_feature items built from data-layer tables; every loader below appends to
''' the existing items.
''' </summary>
Public Class range_feature_collection

    Inherits CollectionBase

    Public Sub Add(NewObj As range_feature)

        List.Add(NewObj)

    End Sub

    Default Public ReadOnly Property range_feature(Index As Integer) As range_feature
        Get
            range_feature = CType(List.Item(Index), range_feature)
        End Get

    End Property

    Public Sub New()

    End Sub

    Public Sub populate_object(dt_all_records As DataTable)

        ' Appends one item per row and never clears, so calling two loaders on the same collection
        ' combines their results.
        For Each myrow As DataRow In dt_all_records.Rows

            Dim my_object As New range_feature

            With my_object
                .ID = myrow("ID")
                .active = myrow("active")
                .range_id = myrow("range_id")
                .feature_id = myrow("feature_id")

                If IsDBNull(myrow("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = myrow("lock_timestamp")
                End If

                ' No DBNull check here, so lock_user_id must never be NULL in these rows; only the
                ' timestamp and joined text fields may be NULL.
                .lock_user_id = myrow("lock_user_id")

                If Not IsDBNull(myrow("collection_name")) Then
                    .collection_name = myrow("collection_name")
                Else
                    .collection_name = String.Empty
                End If

                If Not IsDBNull(myrow("range_name")) Then
                    .range_name = myrow("range_name")
                Else
                    .range_name = String.Empty
                End If

                If Not IsDBNull(myrow("feature_name")) Then
                    .feature_name = myrow("feature_name")
                Else
                    .feature_name = String.Empty
                End If

                If Not IsDBNull(myrow("feature_description")) Then
                    .feature_description = myrow("feature_description")
                Else
                    .feature_description = String.Empty
                End If

            End With

            Me.Add(my_object)

        Next

    End Sub

    Public Sub get_range_features_by_range_id(range_id As Integer)

        Dim dt_range_features As New DataTable

        dt_range_features = databutler.get_range_features_by_range_id(range_id)

        Me.populate_object(dt_range_features)

    End Sub

    Public Sub get_active_public_range_features_by_range_id(range_id As Integer)

        Dim dt_range_features As New DataTable

        dt_range_features = databutler.get_active_public_range_features_by_range_id(range_id)

        Me.populate_object(dt_range_features)

    End Sub

    Public Sub get_active_public_range_features_by_range_id_feature_id_csv(ByVal range_id As Integer, ByVal feature_id_csv As String)

        Dim dt_range_features As New DataTable

        ' A blank or whitespace-only CSV skips the query. The empty table then adds nothing, so
        ' the collection is unchanged. The argument must not be Nothing, because Trim is called on
        ' it.
        If Not feature_id_csv.Trim.Length = 0 Then

            dt_range_features = databutler.get_active_public_range_features_by_range_id_feature_id_csv(range_id, feature_id_csv)

        End If

        Me.populate_object(dt_range_features)

    End Sub

    Public Sub get_active_unique_range_features_by_product_id_csv(product_id_csv As String)

        Dim dt_features As New DataTable

        ' The same empty-CSV rule applies: no query runs and nothing is added.
        If Not product_id_csv.Trim.Length = 0 Then

            dt_features = databutler.get_active_unique_range_features_by_product_id_csv(product_id_csv)

        End If

        Me.populate_object(dt_features)

    End Sub


    Public Function get_all_index_items_dt(order_string As String, dt_list_filters As DataTable, target_class As Object) As DataTable

        Dim dt_range_features As DataTable = databutler.get_all_index_items_range_features_collection_dt(order_string, dt_list_filters)

        ' COLUMNS '
        dt_range_features.Columns.Add(New DataColumn("readable_range_feature_active", GetType(String)))

        ' POPULATE COLUMNS '
        For Each myrow As DataRow In dt_range_features.Rows
            ' Only active = 1 reads as Active. Both 0 and the -1 placeholder value show as
            ' Inactive.
            If myrow("active") = 1 Then
                myrow("readable_range_feature_active") = "Active"
            Else
                myrow("readable_range_feature_active") = "Inactive"
            End If
        Next
        ' ORDER FIELDS '
        Dim c_tools As New class_tools
        Dim column_order_array() As String = {"ID", "active", "readable_range_feature_active", "range_id", "feature_id", "feature_name", "collection_name", "range_name"}
        dt_range_features = c_tools.set_columns_order(dt_range_features, column_order_array)

        Return dt_range_features

    End Function


End Class
