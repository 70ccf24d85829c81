' Holds one document type's ID and name, filled either by the caller or by the id constructor from
' a single databutler row.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Public Class document_type

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' PROPERTIES

    Private _ID As Integer
    Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Private _name As String
    Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    ' CLASS CONSTRUCTORS

    Public Sub New()

    End Sub

    Public Sub New(document_type_id As Integer)

        Dim dt_record As New DataTable
        dt_record = databutler.get_document_type(document_type_id)
        ' Only an exact single-row result is copied; zero rows or several leave ID at 0 and name
        ' as Nothing.
        If dt_record.Rows.Count = 1 Then
            Dim dr_row As DataRow
            dr_row = dt_record.Rows(0)
            Me.ID = dr_row("ID")
            Me.name = dr_row("name")
        End If
    End Sub


End Class
