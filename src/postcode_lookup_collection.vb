' Holds a typed list of postcode_lookup objects, filled from a DataTable that databutler returns
' for all records, with one object per row.
Imports System.Data
Public Class postcode_lookup_collection
    Inherits CollectionBase
    Public Sub Add(ByVal NewObj As postcode_lookup)
        List.Add(NewObj)
    End Sub
    Default Public ReadOnly Property postcode_lookup(ByVal Index As Integer) As postcode_lookup
        Get
            Dim selected_postcode_lookup As postcode_lookup = CType(List.Item(Index), postcode_lookup)
            Return selected_postcode_lookup
        End Get
    End Property

    Public Sub New()
        'do nothing
    End Sub

    ''' <summary>
    ''' Copies every row, whereas postcode_lookup.populate_object ignores a table unless it has
    ''' exactly one row. Items are appended to any already held, and the four columns are read
    ''' without DBNull checks, so each must hold a value.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each row As DataRow In dt_all_records.Rows
            Dim new_object As New postcode_lookup
            new_object.ID = row("ID")
            new_object.postcode_districts = row("postcode_districts")
            new_object.town = row("town")
            new_object.county = row("county")
            Add(new_object)
        Next
    End Sub

    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_postcode_lookup_collection()
        populate_object(dt_all_records)
    End Sub

End Class
