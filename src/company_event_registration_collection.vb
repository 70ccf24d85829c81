''' <summary>
''' Holds a typed list of company_event_registration objects, loaded in bulk. get_all_index_items
''' fetches every registration row through databutler, and populate_object turns each row into an
''' object and appends it. The field mapping and the null-timestamp handling repeat the
''' single-record populate_object in company_event_registration, so a column change has to be made
''' in both places.
''' </summary>
Public Class company_event_registration_collection : Inherits CollectionBase

    Public Sub Add(ByVal NewObj As company_event_registration)
        MyBase.List.Add(NewObj)
    End Sub

    Public Default ReadOnly Property company_event_registration(ByVal Index As Integer) As company_event_registration
        Get
            Return CType(MyBase.List.Item(Index), company_event_registration)
        End Get
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Appends without clearing, so loading twice duplicates every entry. A null in any column
    ''' other than registration_timestamp makes CStr or CInt throw InvalidCastException partway
    ''' through, and the rows already added stay in the collection.
    ''' </summary>
    Public Sub populate_object(dt_all_records As DataTable)
        For Each dr_single_record As DataRow In dt_all_records.Rows

            Dim new_company_event_registration As New company_event_registration
            With new_company_event_registration
                .ID = CInt(dr_single_record.Item("ID"))
                .event_id = CInt(dr_single_record.Item("event_id"))
                .company_name = CStr(dr_single_record.Item("company_name"))
                .account_number = CStr(dr_single_record.Item("account_number"))
                .primary_contact_name = CStr(dr_single_record.Item("primary_contact_name"))
                .email_address = CStr(dr_single_record.Item("email_address"))
                .opt_in = CInt(dr_single_record.Item("opt_in"))
                'Timestamps may well be null
                If IsDBNull(dr_single_record.Item("registration_timestamp")) Then
                    .registration_timestamp = String.Empty
                Else
                    .registration_timestamp = CStr(dr_single_record.Item("registration_timestamp"))
                End If
            End With

            ' Populate the objects
            Me.Add(new_company_event_registration)

        Next
    End Sub

    Public Sub get_all_index_items()
        Dim dt_all_records As DataTable = New DataTable
        ' The New DataTable above is overwritten straight away by the databutler result.
        dt_all_records = databutler.get_all_index_items_company_event_registration_collection()

        populate_object(dt_all_records)
    End Sub

End Class
