''' <summary>
''' Wraps CollectionBase as a typed list of company_event objects that fills itself from a
''' DataTable. get_all_index_items fetches every row through databutler and hands it to
''' populate_object, which builds one company_event per row and appends it with Add. Items are read
''' back through the default indexer, which casts each stored object to company_event.
''' </summary>
Public Class company_event_collection : Inherits CollectionBase

    Public Sub Add(ByVal NewObj As company_event)
        MyBase.List.Add(NewObj)
    End Sub

    Public Default ReadOnly Property company_event(ByVal Index As Integer) As company_event
        Get
            Return CType(MyBase.List.Item(Index), company_event)
        End Get
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Appends and never clears, so a second call on the same instance adds a second copy of every
    ''' row. A table with zero rows leaves the collection unchanged. Only the two registration date
    ''' columns are checked for DBNull; CStr or CInt on a null in any other column throws
    ''' InvalidCastException.
    ''' </summary>
    Public Sub populate_object(dt_all_records As DataTable)
        For Each dr_single_record As DataRow In dt_all_records.Rows

            Dim new_company_event As New company_event
            With new_company_event
                .ID = CInt(dr_single_record.Item("ID"))
                .event_title = CStr(dr_single_record.Item("event_title"))
                .event_duration = CStr(dr_single_record.Item("event_duration"))
                'Opening date and closing date may well be null
                If IsDBNull(dr_single_record.Item("registration_opening_date")) Then
                    ' A null opening or closing date becomes an empty string, so callers test for
                    ' String.Empty rather than Nothing.
                    .registration_opening_date = String.Empty
                Else
                    .registration_opening_date = CStr(dr_single_record.Item("registration_opening_date"))
                End If
                If IsDBNull(dr_single_record.Item("registration_closing_date")) Then
                    .registration_closing_date = String.Empty
                Else
                    .registration_closing_date = CStr(dr_single_record.Item("registration_closing_date"))
                End If
                .t_and_c = CStr(dr_single_record.Item("t_and_c"))
            End With

            ' Populate the objects
            Me.Add(new_company_event)

        Next
    End Sub

    Public Sub get_all_index_items()
        Dim dt_all_records As DataTable = New DataTable
        ' The empty DataTable created above is discarded at once and replaced by the table
        ' databutler returns.
        dt_all_records = databutler.get_all_index_items_company_event_collection()

        populate_object(dt_all_records)
    End Sub

End Class
