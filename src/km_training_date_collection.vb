' A typed list of km_training_date objects built row by row from a databutler table, with dates
' formatted the same way as in the single-object constructor.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Public Class km_training_date_collection
    Inherits System.Collections.CollectionBase
    Public Sub Add(ByVal NewObj As km_training_date)
        List.Add(NewObj)
    End Sub

    Default Public ReadOnly Property km_training_date(ByVal Index As Integer) As km_training_date
        Get
            Dim c As km_training_date = CType(List(Index), km_training_date)
            Return c
        End Get
    End Property

    ' CLASS CONSTRUCTORS

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Appends without clearing, and reformats each training_day_date to yyyy-MM-dd so the text
    ''' matches what the id constructor produces.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each dr_row As DataRow In dt_all_records.Rows
            Dim new_km_training_date As New km_training_date
            new_km_training_date.ID = dr_row("ID")
            With new_km_training_date
                .training_day_date = CDate(dr_row("training_day_date")).ToString("yyyy-MM-dd")
                .fully_booked = dr_row("fully_booked")
                .limited_availability = dr_row("limited_availability")
            End With
            Me.Add(new_km_training_date)
        Next
    End Sub


    ''' <summary>
    ''' An empty result leaves the collection unchanged; a non-empty one adds to any items already
    ''' held.
    ''' </summary>
    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_km_training_date_collection
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub
End Class
