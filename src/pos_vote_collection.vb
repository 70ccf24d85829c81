' Holds a typed list of pos_vote objects. get_all_index_items fetches every vote record from
' databutler as a DataTable, and populate_object turns each row into a pos_vote that it appends to
' the list.
Imports System.Data
Public Class pos_vote_collection
    Inherits CollectionBase
    Public Sub Add(ByVal NewObj As pos_vote)
        List.Add(NewObj)
    End Sub
    Default Public ReadOnly Property pos_vote(ByVal Index As Integer) As pos_vote
        Get
            Dim selected_pos_vote As pos_vote = CType(List.Item(Index), pos_vote)
            Return selected_pos_vote
        End Get
    End Property

    Public Sub New()
        'do nothing
    End Sub
#Region "Populate Object"
    ''' <summary>
    ''' Appends without clearing, so repeated calls add the same records again. A DBNull
    ''' vote_timestamp becomes an empty string; the other four columns are read as they are and must
    ''' not be DBNull.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each row As DataRow In dt_all_records.Rows
            Dim new_object As New pos_vote
            With new_object
                .ID = row("ID")
                .pos_id = row("pos_id")
                .your_project_id = row("your_project_id")
                .ip_address = row("ip_address")

                If IsDBNull(row("vote_timestamp")) Then
                    .vote_timestamp = String.Empty
                Else
                    .vote_timestamp = row("vote_timestamp")
                End If

            End With

            Add(new_object)
        Next
    End Sub

#End Region
    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_pos_vote_collection()
        populate_object(dt_all_records)
    End Sub
End Class
