' Models one training reservation: attend date, retailer, three attendee names, contact details,
' submission time, and a lock made of a user id and a timestamp. The id constructor fetches a
' table from databutler and reuses populate_object, which can also be called directly with any
' table, so both paths share one mapping. Save hands the whole object to databutler and returns
' the integer it gives back. Dates and timestamps are kept as strings, and null database values
' become empty strings.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Public Class km_training_reservation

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

    Protected _active As Integer
    Property active() As Integer
        Get
            Return _active
        End Get
        Set(ByVal value As Integer)
            _active = value
        End Set
    End Property

    Protected _attend_date As String
    Property attend_date() As String
        Get
            Return _attend_date
        End Get
        Set(ByVal value As String)
            _attend_date = value
        End Set
    End Property

    Protected _retailer_name As String
    Property retailer_name() As String
        Get
            Return _retailer_name
        End Get
        Set(ByVal value As String)
            _retailer_name = value
        End Set
    End Property

    Protected _attendee_name_1 As String
    Property attendee_name_1() As String
        Get
            Return _attendee_name_1
        End Get
        Set(ByVal value As String)
            _attendee_name_1 = value
        End Set
    End Property

    Protected _attendee_name_2 As String
    Property attendee_name_2() As String
        Get
            Return _attendee_name_2
        End Get
        Set(ByVal value As String)
            _attendee_name_2 = value
        End Set
    End Property

    Protected _attendee_name_3 As String
    Property attendee_name_3() As String
        Get
            Return _attendee_name_3
        End Get
        Set(ByVal value As String)
            _attendee_name_3 = value
        End Set
    End Property

    Protected _contact_email As String
    Property contact_email() As String
        Get
            Return _contact_email
        End Get
        Set(ByVal value As String)
            _contact_email = value
        End Set
    End Property

    Protected _contact_telephone As String
    Property contact_telephone() As String
        Get
            Return _contact_telephone
        End Get
        Set(ByVal value As String)
            _contact_telephone = value
        End Set
    End Property

    Protected _submission_timestamp As String
    Property submission_timestamp() As String
        Get
            Return _submission_timestamp
        End Get
        Set(ByVal value As String)
            _submission_timestamp = value
        End Set
    End Property

    ''' <summary>
    ''' populate_object does not set this, so it stays Nothing unless a caller assigns it.
    ''' </summary>
    Protected _readable_km_training_reservation_active As String
    Property readable_km_training_reservation_active() As String
        Get
            Return _readable_km_training_reservation_active
        End Get
        Set(ByVal value As String)
            _readable_km_training_reservation_active = value
        End Set
    End Property

    ReadOnly Property edit_control() As String
        Get
            Return ""
        End Get
    End Property

    Private _list_title As String = ""
    Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            _list_title = ""
        End Set
    End Property

    ''' <summary>
    ''' Kept as a plain string; a null database value arrives as String.Empty, so loaded objects are
    ''' tested for empty rather than Nothing.
    ''' </summary>
    Private _lock_timestamp As String
    Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal value As String)
            _lock_timestamp = value
        End Set
    End Property

    Private _lock_user_id As Integer
    Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal value As Integer)
            _lock_user_id = value
        End Set
    End Property
    ' CLASS CONSTRUCTORS

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Loads by id through populate_object; if the lookup yields no row or several, the new object
    ''' keeps all defaults, with ID at 0.
    ''' </summary>
    Public Sub New(reservation_id As Integer)

        Dim dt_single_record As New DataTable
        dt_single_record = databutler.get_km_training_reservation_by_id(reservation_id)
        populate_object(dt_single_record)
    End Sub

    ''' <summary>
    ''' Acts only on a table with exactly one row, so a multi-row table changes nothing. The
    ''' retailer, attendee and contact columns and lock_user_id must be non-null, because converting
    ''' DBNull to these typed properties throws InvalidCastException. The three date-like columns
    ''' are guarded and fall back to String.Empty.
    ''' </summary>
    Public Sub populate_object(dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim dr_row As DataRow
            dr_row = dt_single_record.Rows(0)
            Me.ID = dr_row("ID")
            Me.active = dr_row("active")
            If IsDBNull(dr_row("attend_date")) = True Then
                Me.attend_date = String.Empty
            Else
                Me.attend_date = dr_row("attend_date")
            End If
            Me.retailer_name = dr_row("retailer_name")
            Me.attendee_name_1 = dr_row("attendee_name_1")
            Me.attendee_name_2 = dr_row("attendee_name_2")
            Me.attendee_name_3 = dr_row("attendee_name_3")
            Me.contact_email = dr_row("contact_email")
            Me.contact_telephone = dr_row("contact_telephone")
            If IsDBNull(dr_row("submission_timestamp")) = True Then
                Me.submission_timestamp = String.Empty
            Else
                Me.submission_timestamp = dr_row("submission_timestamp")
            End If
            If IsDBNull(dr_row("lock_timestamp")) = True Then
                Me.lock_timestamp = String.Empty
            Else
                Me.lock_timestamp = dr_row("lock_timestamp")
            End If
            Me.lock_user_id = dr_row("lock_user_id")
        End If
    End Sub

    ''' <summary>
    ''' Passes this instance as it stands, so every current property value, the lock fields
    ''' included, goes to databutler; the returned integer comes from databutler and is not
    ''' interpreted here.
    ''' </summary>
    Public Function Save() As Integer
        Return databutler.save_km_training_reservation(Me)
    End Function

End Class
