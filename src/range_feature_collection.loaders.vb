' Loads range feature rows from databutler into this collection. Each loader fetches a DataTable
' for one of three keys: a range id, a range id plus a feature id list, or a product id list. It
' then hands that table to populate_object, which fills the items.
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.HttpServerUtility
Imports System.ComponentModel

Partial Public Class range_feature_collection

    Inherits CollectionBase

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

        ' A blank or whitespace-only id list skips the query, so populate_object receives the
        ' empty table created above; the product loader below follows the same rule.
        If Not feature_id_csv.Trim.Length = 0 Then

            dt_range_features = databutler.get_active_public_range_features_by_range_id_feature_id_csv(range_id, feature_id_csv)

        End If

        Me.populate_object(dt_range_features)

    End Sub

    Public Sub get_active_unique_range_features_by_product_id_csv(product_id_csv As String)

        Dim dt_features As New DataTable

        If Not product_id_csv.Trim.Length = 0 Then

            dt_features = databutler.get_active_unique_range_features_by_product_id_csv(product_id_csv)

        End If

        Me.populate_object(dt_features)

    End Sub

End Class
