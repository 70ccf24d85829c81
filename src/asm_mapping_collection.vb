' A typed list of asm_mapping objects, plus three query helpers. The helpers pass filter values to
' databutler and return its DataTable. The list and the query results are independent: the queries
' neither read nor fill the list.
Imports System.Web

Public Class asm_mapping_collection : Inherits CollectionBase

#Region "Constructors"

    Public Sub Add(ByVal NewObj As asm_mapping)
        Me.List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' This is the default indexer, so callers can write collection(i). It casts the stored object
    ''' back to asm_mapping, and an index outside 0 to Count-1 throws from the underlying list.
    ''' </summary>
    Default Public ReadOnly Property asm_mapping(ByVal Index As Integer) As asm_mapping
        Get
            Dim thevar As asm_mapping = CType(Me.List.Item(Index), asm_mapping)
            Return thevar
        End Get
    End Property

    Public Sub New()

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns the rows databutler yields for the given asm number, as is.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal filter_asm_number As Integer) As DataTable
        Dim display_dt As New DataTable
        Return databutler.get_all_index_items_dt_asm_mapping_collection(filter_asm_number)
    End Function

    Public Function get_asm_mappings_by_county_dt(ByVal county_name As String) As DataTable
        Dim display_dt As New DataTable
        Return databutler.get_asm_mappings_by_county_dt(county_name)
    End Function

    ''' <summary>
    ''' Filters by county and asm number together, so a row must match both to be returned.
    ''' </summary>
    Public Function get_asm_mappings_by_county_asm_number_dt(ByVal county_name As String, ByVal asm_number As Integer) As DataTable
        Dim display_dt As New DataTable
        Return databutler.get_asm_mappings_by_county_asm_number_dt(county_name, asm_number)
    End Function


#End Region

End Class
