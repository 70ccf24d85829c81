' Records one teaser response: the chosen option, an IP address and the time of the response. It
' can be loaded by id through populate_object, which copies a row only when the table holds
' exactly one. Save passes the object to databutler and returns its integer result.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
''' <summary>
''' Serializable lets instances, whose state is just the four backing fields, pass through .NET
''' serialization.
''' </summary>
<Serializable>
Public Class teaser_response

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

    Protected _chosen_option As String
    Property chosen_option() As String
        Get
            Return _chosen_option
        End Get
        Set(ByVal value As String)
            _chosen_option = value
        End Set
    End Property

    Protected _ip_address As String
    Property ip_address() As String
        Get
            Return _ip_address
        End Get
        Set(ByVal value As String)
            _ip_address = value
        End Set
    End Property
    Protected _response_timestamp As String
    Property response_timestamp() As String
        Get
            Return _response_timestamp
        End Get
        Set(ByVal value As String)
            _response_timestamp = value
        End Set
    End Property

    ' CLASS CONSTRUCTORS

    Public Sub New()

    End Sub

    ''' <summary>
    ''' When no single matching row comes back, the object keeps ID at 0 and Nothing in its strings.
    ''' </summary>
    Public Sub New(teaser_response_id As Integer)

        Dim dt_single_record As New DataTable
        dt_single_record = databutler.get_teaser_response_by_id(teaser_response_id)
        populate_object(dt_single_record)
    End Sub

    Public Sub populate_object(dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim dr_row As DataRow
            dr_row = dt_single_record.Rows(0)
            Me.ID = dr_row("ID")
            Me.chosen_option = dr_row("chosen_option")
            Me.ip_address = dr_row("ip_address")
            ' A null timestamp is stored as an empty string; ID, chosen_option and ip_address must
            ' be non-null, or the conversion throws InvalidCastException.
            If IsDBNull(dr_row("response_timestamp")) = True Then
                Me.response_timestamp = String.Empty
            Else
                Me.response_timestamp = dr_row("response_timestamp")
            End If
        End If
    End Sub

    Public Function Save() As Integer
        Return databutler.save_teaser_response(Me)
    End Function

End Class
