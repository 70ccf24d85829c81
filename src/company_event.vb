''' <summary>
''' Holds one company event record as a serializable set of integer and string properties, filled
''' from a single-row DataTable. The ID constructor fetches that row through databutler and hands it
''' to populate_object. Because populate_object is public, a caller can also fill a
''' default-constructed instance from a table it already holds.
''' </summary>
<Serializable()> _
Public Class company_event

    ''' <summary>
    ''' Protected backing fields stay at their defaults, 0 and Nothing, until populate_object copies
    ''' a row into them.
    ''' </summary>
    Protected _ID As Integer
    Protected _event_title As String
    Protected _event_duration As String
    Protected _registration_opening_date As String
    Protected _registration_closing_date As String
    Protected _t_and_c As String

#Region "Properties"
    Property ID As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property
    Property event_title As String
        Get
            Return _event_title
        End Get
        Set(ByVal Value As String)
            _event_title = Value
        End Set
    End Property
    Property event_duration As String
        Get
            Return _event_duration
        End Get
        Set(ByVal Value As String)
            _event_duration = Value
        End Set
    End Property
    Property registration_opening_date As String
        Get
            Return _registration_opening_date
        End Get
        Set(ByVal Value As String)
            _registration_opening_date = Value
        End Set
    End Property
    Property registration_closing_date As String
        Get
            Return _registration_closing_date
        End Get
        Set(ByVal Value As String)
            _registration_closing_date = Value
        End Set
    End Property
    Property t_and_c As String
        Get
            Return _t_and_c
        End Get
        Set(ByVal Value As String)
            _t_and_c = Value
        End Set
    End Property
#End Region

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Loads by ID through populate_object, so a missing record gives an empty object rather than
    ''' an error.
    ''' </summary>
    Public Sub New(company_event_id As Integer)
        Dim dt_single_record As DataTable
        dt_single_record = databutler.get_company_event_by_id(company_event_id)

        populate_object(dt_single_record)
    End Sub

    ''' <summary>
    ''' Reads columns by name, so once exactly one row is present, a table that lacks any of the six
    ''' columns raises an error.
    ''' </summary>
    Public Sub populate_object(dt_single_record As DataTable)
        ' Any row count other than one leaves the object unpopulated, with ID 0 and strings
        ' Nothing, and no error is raised.
        If dt_single_record.Rows.Count = 1 Then
            Dim dr_single_record As DataRow

            dr_single_record = dt_single_record.Rows(0)
            ' ID, event_title, event_duration and t_and_c are converted without a DBNull check, so
            ' a null in any of them makes CInt or CStr throw InvalidCastException.
            Me.ID = CInt(dr_single_record.Item("ID"))
            Me.event_title = CStr(dr_single_record.Item("event_title"))
            Me.event_duration = CStr(dr_single_record.Item("event_duration"))
            'Opening date and closing date may well be null
            If IsDBNull(dr_single_record.Item("registration_opening_date")) Then
                ' A null date becomes an empty string, so an unset date on a populated object
                ' reads as empty, while a never-populated object reads Nothing.
                Me.registration_opening_date = String.Empty
            Else
                Me.registration_opening_date = CStr(dr_single_record.Item("registration_opening_date"))
            End If
            If IsDBNull(dr_single_record.Item("registration_closing_date")) Then
                Me.registration_closing_date = String.Empty
            Else
                Me.registration_closing_date = CStr(dr_single_record.Item("registration_closing_date"))
            End If
            Me.t_and_c = CStr(dr_single_record.Item("t_and_c"))
        End If
    End Sub

End Class
