' Loads redundant product image rows for one image id into a list of redundant_product_image
' objects, one object per DataTable row, which callers then read by zero-based position.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Collections.Generic

Public Class redundant_product_image_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As redundant_product_image)
        List.Add(NewObj)
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns the item stored at that position; an index outside 0 to Count-1 raises
    ''' ArgumentOutOfRangeException from the underlying list.
    ''' </summary>
    Default Public ReadOnly Property redundant_product_image(ByVal Index As Integer) As redundant_product_image
        Get
            Return List(Index)
        End Get
    End Property

    ''' <summary>
    ''' Appends one object per returned row and never clears the list, so calling it twice holds the
    ''' rows twice. A null redundant_timestamp becomes an empty string, while every other column is
    ''' assigned exactly as returned.
    ''' </summary>
    Public Sub get_all_redundant_product_images_by_image_id(ByVal image_id As Integer)
        Dim dt_images As New DataTable
        dt_images = databutler.get_all_redundant_product_images_by_image_id(image_id)
        For Each obRow As DataRow In dt_images.Rows()
            Dim redundant_product_image As New redundant_product_image
            With redundant_product_image
                .ID = obRow("ID")
                .redundant_status = obRow("redundant_status")
                If IsDBNull(obRow("redundant_timestamp")) Then
                    .redundant_timestamp = String.Empty
                Else
                    .redundant_timestamp = obRow("redundant_timestamp")
                End If
                .product_id = obRow("product_id")
                .image_id = obRow("image_id")
                .collection_id = obRow("collection_id")
                .range_id = obRow("range_id")
                .finish_type_id = obRow("finish_type_id")
                .finish_id = obRow("finish_id")
            End With
            Me.Add(redundant_product_image)
        Next
    End Sub

End Class
