''' <summary>
''' A typed list of temp_retailer objects, built on CollectionBase and filled from a multi-row
''' DataTable. populate_object creates one temp_retailer per row with the parameterless constructor.
''' It copies the columns into that object's properties using the same NULL-to-empty rules as
''' temp_retailer.populate_object, then appends it through Add, and the indexer casts items back.
''' Because the column mapping is written out in both classes, a column added to one must also be
''' added to the other.
''' </summary>
Public Class temp_retailer_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As temp_retailer)
        ' No null or duplicate check is made; CollectionBase stores whatever is passed and keeps
        ' insertion order.
        Me.List.Add(NewObj)
    End Sub

    Default Public ReadOnly Property temp_retailer(ByVal Index As Integer) As temp_retailer
        Get
            ' Returns the stored reference, not a copy. An index outside 0 to Count - 1 throws
            ' ArgumentOutOfRangeException from the underlying list.
            Return CType(Me.List(Index), temp_retailer)
        End Get
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Appends rather than replaces, so calling it twice with the same table leaves each record in
    ''' the list twice. An empty table adds nothing. The created items get no audit snapshot, and no
    ''' database call is made.
    ''' </summary>
    Public Sub populate_object(dt_all_records As DataTable)
        For Each dr As DataRow In dt_all_records.Rows
            Dim temp_retailer As New temp_retailer
            With temp_retailer
                ' As in temp_retailer, retailer_id and name have no DBNull check. A NULL in either
                ' throws part-way through the loop, and rows processed before it remain in the
                ' collection.
                .retailer_id = dr.Item("retailer_id")
                If IsDBNull(dr.Item("update_token")) = True Then
                    .update_token = String.Empty
                Else
                    .update_token = dr.Item("update_token")
                End If
                .name = dr.Item("name")
                If IsDBNull(dr.Item("trading_name")) Then
                    .trading_name = ""
                Else
                    .trading_name = dr.Item("trading_name")
                End If
                If IsDBNull(dr.Item("address_1")) Then
                    .address_1 = ""
                Else
                    .address_1 = dr.Item("address_1")
                End If
                If IsDBNull(dr.Item("address_2")) Then
                    .address_2 = ""
                Else
                    .address_2 = dr.Item("address_2")
                End If
                If IsDBNull(dr.Item("address_3")) Then
                    .address_3 = ""
                Else
                    .address_3 = dr.Item("address_3")
                End If
                If IsDBNull(dr.Item("address_4")) Then
                    .address_4 = ""
                Else
                    .address_4 = dr.Item("address_4")
                End If
                If IsDBNull(dr.Item("postcode")) Then
                    .postcode = ""
                Else
                    .postcode = dr.Item("postcode")
                End If
                If IsDBNull(dr.Item("country")) Then
                    .country = ""
                Else
                    .country = dr.Item("country")
                End If
                If IsDBNull(dr.Item("email")) Then
                    .email = ""
                Else
                    .email = dr.Item("email")
                End If
                If IsDBNull(dr.Item("telephone")) Then
                    .telephone = ""
                Else
                    .telephone = dr.Item("telephone")
                End If
                If IsDBNull(dr.Item("opening_hours_Mon")) Then
                    .opening_hours_Mon = ""
                Else
                    .opening_hours_Mon = dr.Item("opening_hours_Mon")
                End If
                If IsDBNull(dr.Item("opening_hours_Tue")) Then
                    .opening_hours_Tue = ""
                Else
                    .opening_hours_Tue = dr.Item("opening_hours_Tue")
                End If
                If IsDBNull(dr.Item("opening_hours_Wed")) Then
                    .opening_hours_Wed = ""
                Else
                    .opening_hours_Wed = dr.Item("opening_hours_Wed")
                End If
                If IsDBNull(dr.Item("opening_hours_Thur")) Then
                    .opening_hours_Thur = ""
                Else
                    .opening_hours_Thur = dr.Item("opening_hours_Thur")
                End If
                If IsDBNull(dr.Item("opening_hours_Fri")) Then
                    .opening_hours_Fri = ""
                Else
                    .opening_hours_Fri = dr.Item("opening_hours_Fri")
                End If
                If IsDBNull(dr.Item("opening_hours_Sat")) Then
                    .opening_hours_Sat = ""
                Else
                    .opening_hours_Sat = dr.Item("opening_hours_Sat")
                End If
                If IsDBNull(dr.Item("opening_hours_Sun")) Then
                    .opening_hours_Sun = ""
                Else
                    .opening_hours_Sun = dr.Item("opening_hours_Sun")
                End If
                If IsDBNull(dr.Item("description")) Then
                    .description = ""
                Else
                    .description = dr.Item("description")
                End If
            End With
            ' Added only after every column is copied, so a row that throws is never added
            ' half-filled.
            Add(temp_retailer)
        Next
    End Sub

End Class
