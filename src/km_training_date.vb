' Represents one training day with its date and two availability values, either set by the caller
' or loaded by id from a single databutler row.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Public Class km_training_date

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' PROPERTIES

    Protected _ID As Integer
    Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    ''' <summary>
    ''' Held as text rather than DateTime. The id constructor stores it as yyyy-MM-dd (four-digit
    ''' year, then two-digit month and day) and drops any time of day, so such strings sort in date
    ''' order.
    ''' </summary>
    Protected _training_day_date As String
    Property training_day_date() As String
        Get
            Return _training_day_date
        End Get
        Set(ByVal value As String)
            _training_day_date = value
        End Set
    End Property

    Protected _fully_booked As Integer
    Property fully_booked() As Integer
        Get
            Return _fully_booked
        End Get
        Set(ByVal value As Integer)
            _fully_booked = value
        End Set
    End Property

    Protected _limited_availability As Integer
    Property limited_availability() As Integer
        Get
            Return _limited_availability
        End Get
        Set(ByVal value As Integer)
            _limited_availability = value
        End Set
    End Property


    ' CLASS CONSTRUCTORS

    Public Sub New()

    End Sub

    Public Sub New(km_training_date_id As Integer)

        Dim dt_record As New DataTable
        dt_record = databutler.get_km_training_date(km_training_date_id)
        ' Fields are copied only when exactly one row comes back; otherwise everything keeps its
        ' default, and CDate throws if the stored date is null.
        If dt_record.Rows.Count = 1 Then
            Dim dr_row As DataRow
            dr_row = dt_record.Rows(0)
            Me.ID = dr_row("ID")
            Me.training_day_date = CDate(dr_row("training_day_date")).ToString("yyyy-MM-dd")
            Me.fully_booked = dr_row("fully_booked")
            Me.limited_availability = dr_row("limited_availability")
        End If
    End Sub


End Class
