''' <summary>
''' Holds one company event registration and loads or saves it through databutler. The ID
''' constructor fetches a table for that registration and passes it to populate_object, which copies
''' the single row into the properties. Save passes the whole object to databutler and returns its
''' integer result. The fields are Protected, so a subclass can set them without going through the
''' properties. A null registration timestamp is stored as an empty string, matching the collection
''' class.
''' </summary>
<Serializable()> _
Public Class company_event_registration

    Protected _ID As Integer
    Protected _event_id As Integer
    Protected _company_name As String
    Protected _account_number As String
    Protected _primary_contact_name As String
    Protected _email_address As String
    Protected _opt_in As Integer
    Protected _registration_timestamp As String

#Region "Properties"
    Property ID As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property
    Property event_id As Integer
        Get
            Return _event_id
        End Get
        Set(ByVal Value As Integer)
            _event_id = Value
        End Set
    End Property
    Property company_name As String
        Get
            Return _company_name
        End Get
        Set(ByVal Value As String)
            _company_name = Value
        End Set
    End Property
    Property account_number As String
        Get
            Return _account_number
        End Get
        Set(ByVal Value As String)
            _account_number = Value
        End Set
    End Property
    Property primary_contact_name As String
        Get
            Return _primary_contact_name
        End Get
        Set(ByVal Value As String)
            _primary_contact_name = Value
        End Set
    End Property
    Property email_address As String
        Get
            Return _email_address
        End Get
        Set(ByVal Value As String)
            _email_address = Value
        End Set
    End Property
    Property opt_in As Integer
        Get
            Return _opt_in
        End Get
        Set(ByVal Value As Integer)
            _opt_in = Value
        End Set
    End Property
    Property registration_timestamp As String
        Get
            Return _registration_timestamp
        End Get
        Set(ByVal Value As String)
            _registration_timestamp = Value
        End Set
    End Property
#End Region

    Public Sub New()

    End Sub
    ''' <summary>
    ''' If the lookup does not return exactly one row, the object keeps its defaults: 0 for the
    ''' integers and Nothing for the strings.
    ''' </summary>
    Public Sub New(registration_id As Integer)
        Dim dt_single_record As DataTable
        dt_single_record = databutler.get_company_event_registration_by_id(registration_id)

        populate_object(dt_single_record)
    End Sub

    Public Sub populate_object(dt_single_record As DataTable)
        ' Zero rows, or two and more rows, are both ignored without an error, so the caller cannot
        ' tell a missing registration from a duplicate one.
        If dt_single_record.Rows.Count = 1 Then
            Dim dr_single_record As DataRow

            dr_single_record = dt_single_record.Rows(0)
            Me.ID = CInt(dr_single_record.Item("ID"))
            Me.event_id = CInt(dr_single_record.Item("event_id"))
            Me.company_name = CStr(dr_single_record.Item("company_name"))
            Me.account_number = CStr(dr_single_record.Item("account_number"))
            Me.primary_contact_name = CStr(dr_single_record.Item("primary_contact_name"))
            Me.email_address = CStr(dr_single_record.Item("email_address"))
            ' opt_in is read with CInt, so a null in that column throws InvalidCastException. Only
            ' the timestamp column below is guarded against DBNull.
            Me.opt_in = CInt(dr_single_record.Item("opt_in"))
            'Timestamp may well be null
            If IsDBNull(dr_single_record.Item("registration_timestamp")) Then
                Me.registration_timestamp = String.Empty
            Else
                Me.registration_timestamp = CStr(dr_single_record.Item("registration_timestamp"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The object passes itself to databutler, and the Integer that databutler returns is passed
    ''' back unchanged.
    ''' </summary>
    Public Function Save() As Integer
        Return databutler.save_company_event_registration(Me)
    End Function

End Class
