' A typed list of km_training_reservation objects: get_all_index_items reads a databutler table,
' and populate_object turns each row into one reservation, using the same field mapping and null
' handling as the single reservation's own populate_object.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Public Class km_training_reservation_collection
    Inherits System.Collections.CollectionBase
    Public Sub Add(ByVal NewObj As km_training_reservation)
        List.Add(NewObj)
    End Sub

    Default Public ReadOnly Property km_training_reservation(ByVal Index As Integer) As km_training_reservation
        Get
            Dim c As km_training_reservation = CType(List(Index), km_training_reservation)
            Return c
        End Get
    End Property

    ' CLASS CONSTRUCTORS

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Unlike the single-object version, this accepts any number of rows, including none, and
    ''' appends each as a fresh object after any existing items;
    ''' readable_km_training_reservation_active is not filled here.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        Dim new_km_training_reservation As km_training_reservation
        ' A new instance per row is required, since reusing one object would make every list entry
        ' point at the same reservation.
        For Each dr_row As DataRow In dt_all_records.Rows
            new_km_training_reservation = New km_training_reservation
            With new_km_training_reservation
                .ID = dr_row("ID")
                .active = dr_row("active")
                If IsDBNull(dr_row("attend_date")) = True Then
                    .attend_date = String.Empty
                Else
                    .attend_date = dr_row("attend_date")
                End If
                .retailer_name = dr_row("retailer_name")
                .attendee_name_1 = dr_row("attendee_name_1")
                .attendee_name_2 = dr_row("attendee_name_2")
                .attendee_name_3 = dr_row("attendee_name_3")
                .contact_email = dr_row("contact_email")
                .contact_telephone = dr_row("contact_telephone")
                If IsDBNull(dr_row("submission_timestamp")) = True Then
                    .submission_timestamp = String.Empty
                Else
                    .submission_timestamp = dr_row("submission_timestamp")
                End If
                ' A null lock timestamp becomes String.Empty, while lock_user_id below is read
                ' directly and must be non-null.
                If IsDBNull(dr_row("lock_timestamp")) = True Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr_row("lock_timestamp")
                End If
                .lock_user_id = dr_row("lock_user_id")
            End With
            Me.Add(new_km_training_reservation)
        Next
    End Sub


    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_km_training_reservation_collection
        ' now populate the object :
        populate_object(dt_all_records)
    End Sub
End Class
