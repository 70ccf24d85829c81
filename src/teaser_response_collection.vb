' A typed list of teaser_response objects filled from a databutler table, with one new object per
' row and the same mapping as teaser_response.populate_object.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Public Class teaser_response_collection
    Inherits System.Collections.CollectionBase
    Public Sub Add(ByVal NewObj As teaser_response)
        List.Add(NewObj)
    End Sub

    Default Public ReadOnly Property teaser_response(ByVal Index As Integer) As teaser_response
        Get
            Dim c As teaser_response = CType(List(Index), teaser_response)
            Return c
        End Get
    End Property

    ' CLASS CONSTRUCTORS

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Accepts any row count, with an empty table adding nothing, and appends without clearing, so
    ''' a second get_all_index_items call doubles the list.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        Dim new_teaser_response As teaser_response
        For Each dr_row As DataRow In dt_all_records.Rows
            new_teaser_response = New teaser_response
            With new_teaser_response
                .ID = dr_row("ID")
                .chosen_option = dr_row("chosen_option")
                .ip_address = dr_row("ip_address")
                ' Only the timestamp is guarded against null, falling back to String.Empty; the
                ' other three columns must hold values.
                If IsDBNull(dr_row("response_timestamp")) = True Then
                    .response_timestamp = String.Empty
                Else
                    .response_timestamp = dr_row("response_timestamp")
                End If
            End With
            Me.Add(new_teaser_response)
        Next
    End Sub


    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_teaser_response_collection
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub
End Class
