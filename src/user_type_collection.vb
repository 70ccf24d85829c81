''' <summary>
''' Keeps user_type objects in the untyped CollectionBase list, exposing a typed Add and a default
''' indexer that casts each stored item back to user_type. Data comes from databutler in one of two
''' ways: get_all_index_items_dt hands the caller a raw DataTable, and get_all_index_items builds
''' one user_type per row and appends it to this list.
''' </summary>
Public Class user_type_collection
    Inherits System.Collections.CollectionBase

    Public Sub Add(ByVal NewObj As user_type)

        List.Add(NewObj)

    End Sub

    Default Public ReadOnly Property user_type(ByVal Index As Integer) As user_type
        Get

            Dim uuser_type As user_type

            uuser_type = CType(List.Item(Index), user_type)

            Return uuser_type

        End Get
    End Property


#Region "templates specific - Please Do Not Change"

    Public Sub New()

    End Sub
#End Region

#Region "Everything can be generated below the line here"

    ''' <summary>
    ''' The DataTable from databutler is returned as is, with no readable columns added or
    ''' reordered, unlike the project collection's version.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_all_records As DataTable
        If IsNothing(dt_list_filters) Then
            dt_all_records = databutler.get_all_index_items_user_type_collection_dt(order_string, Nothing)
        Else
            dt_all_records = databutler.get_all_index_items_user_type_collection_dt(order_string, dt_list_filters)
        End If

        'Generic - standard page not user_type_user_type
        '-----------------------------------
        Return dt_all_records

    End Function

    ''' <summary>
    ''' Rows are appended without clearing the list first, so calling this twice leaves every record
    ''' in the collection twice.
    ''' </summary>
    Public Sub get_all_index_items()

        Dim dt_all_records As New DataTable

        dt_all_records = databutler.get_all_index_items_user_type_collection

        For Each dr As DataRow In dt_all_records.Rows

            Dim temp_data_object As New user_type

            With temp_data_object

                .ID = dr("ID")
                .type_name = dr("type_name")

            End With

            Add(temp_data_object)

        Next

    End Sub
#End Region

End Class
