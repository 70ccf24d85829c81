' Keeps a typed list of document_type objects; each loader takes a table from databutler and
' appends one object per row, copying ID and name.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Public Class document_type_collection
    Inherits System.Collections.CollectionBase
    Public Sub Add(ByVal NewObj As document_type)
        List.Add(NewObj)
    End Sub

    Default Public ReadOnly Property document_type(ByVal Index As Integer) As document_type
        Get
            Dim c As document_type = CType(List(Index), document_type)
            Return c
        End Get
    End Property

    ' CLASS CONSTRUCTORS

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Appends rather than replaces, so repeated calls duplicate entries; name must be non-null in
    ''' every row, or the conversion throws InvalidCastException.
    ''' </summary>
    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_document_type_collection
        Dim dr_row As DataRow
        For Each dr_row In dt_all_records.Rows
            Dim element As New document_type
            element.ID = dr_row("ID")
            element.name = dr_row("name")
            Me.Add(element)
        Next
    End Sub


    ''' <summary>
    ''' Uses the same row mapping as get_all_index_items, fed by the rows databutler returns for the
    ''' given range id.
    ''' </summary>
    Public Sub get_unique_document_types_by_related_range_id(related_range_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_unique_document_types_by_related_range_id(related_range_id)
        Dim dr_row As DataRow
        For Each dr_row In dt_all_records.Rows
            Dim element As New document_type
            element.ID = dr_row("ID")
            element.name = dr_row("name")
            Me.Add(element)
        Next
    End Sub

End Class
