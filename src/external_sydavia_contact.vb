' Holds one external contact row as plain fields and copies it between a DataTable and the object.
' Callers either construct with a numeric key or call get_external_sydavia_contact_by_UID on an
' empty instance. Both fetch a table from databutler_external_sydavia and hand it to
' populate_object, which fills the fields only when exactly one row comes back. The update and
' reset methods then pass the object back to the same data layer, so its fields should be loaded
' or set before they are called.
Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
Public Class external_sydavia_contact
    Protected _recordKey As Long
    Protected _UID As String
    Protected _Title As String
    Protected _Firstname As String
    Protected _Surname As String
    ''' <summary>
    ''' Integer flag; populate_object stores 0 here when the OptIn column is null.
    ''' </summary>
    Protected _OptIn As Integer
    ''' <summary>
    ''' Kept as text; a null OptInDate column becomes an empty string rather than Nothing.
    ''' </summary>
    Protected _OptInDate As String
    Public Property recordKey() As Long
        Get
            Return _recordKey
        End Get
        Set(ByVal value As Long)
            _recordKey = value
        End Set
    End Property
    Public Property UID() As String
        Get
            Return _UID
        End Get
        Set(ByVal value As String)
            _UID = value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property
    Public Property Firstname() As String
        Get
            Return _Firstname
        End Get
        Set(ByVal value As String)
            _Firstname = value
        End Set
    End Property
    Public Property Surname() As String
        Get
            Return _Surname
        End Get
        Set(ByVal value As String)
            _Surname = value
        End Set
    End Property
    Public Property OptIn() As Integer
        Get
            Return _OptIn
        End Get
        Set(ByVal value As Integer)
            _OptIn = value
        End Set
    End Property
    Public Property OptInDate() As String
        Get
            Return _OptInDate
        End Get
        Set(ByVal value As String)
            _OptInDate = value
        End Set
    End Property
    Public Sub New()
        'no action required
    End Sub
    ''' <summary>
    ''' If the lookup returns zero rows or several, the new object keeps its default field values (0
    ''' and Nothing), because populate_object only copies a single row.
    ''' </summary>
    Public Sub New(ByVal contact_id As Long, Optional ByVal audit_mode As Boolean = False)
        'populates calling class from dt built using key
        Dim dt As DataTable = databutler_external_sydavia.get_external_sydavia_contact_by_id(contact_id)
        populate_object(dt)
    End Sub
    ''' <summary>
    ''' Returns the raw table without touching this object's fields, for callers that need the row
    ''' itself.
    ''' </summary>
    Public Function get_external_sydavia_contact_by_Key_dt(ByVal contact_id As Long) As DataTable
        'public version of private function used during population of WP Contacts
        Return databutler_external_sydavia.get_external_sydavia_contact_by_id(contact_id)
    End Function
    Public Sub get_external_sydavia_contact_by_UID(ByVal contact_GUID As String)
        'populates calling class from dt built using UID
        Dim dt As DataTable = databutler_external_sydavia.get_external_sydavia_contact_by_UID(contact_GUID)
        populate_object(dt)
    End Sub
    ''' <summary>
    ''' Same lookup as the method above, but the fields are left unchanged and the table is handed
    ''' back.
    ''' </summary>
    Public Function get_external_sydavia_contact_by_UID_dt(ByVal contact_GUID As String) As DataTable
        Return databutler_external_sydavia.get_external_sydavia_contact_by_UID(contact_GUID)
    End Function
    ''' <summary>
    ''' Key is copied without a null check, so a single-row table must hold a non-null Key; every
    ''' other column maps DBNull to an empty string or, for OptIn, to 0.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        'populates calling class from datarows in submitted datatable
        If dt_single_record.Rows.Count = 1 Then
            Dim i_dr As DataRow = dt_single_record.Rows(0)
            Me.recordKey = i_dr.Item("Key")
            If IsDBNull(i_dr.Item("UID")) Then Me.UID = "" Else UID = i_dr.Item("UID").ToString
            If IsDBNull(i_dr.Item("Title")) Then Me.Title = "" Else Title = i_dr.Item("Title")
            If IsDBNull(i_dr.Item("Firstname")) Then Me.Firstname = "" Else Firstname = i_dr.Item("Firstname")
            If IsDBNull(i_dr.Item("Surname")) Then Me.Surname = "" Else Surname = i_dr.Item("Surname")
            If IsDBNull(i_dr.Item("OptIn")) Then Me.OptIn = 0 Else OptIn = i_dr.Item("OptIn")
            If IsDBNull(i_dr.Item("OptInDate")) Then Me.OptInDate = "" Else OptInDate = i_dr.Item("OptInDate")
        End If
    End Sub
    ''' <summary>
    ''' Passes the current object, so the data layer receives whatever values it holds at call time;
    ''' the same holds for reset_OptIn and update_UID below.
    ''' </summary>
    Public Sub update_OptIn()
        databutler_external_sydavia.external_sydavia_contact_update_OptIn(Me)
    End Sub
    Public Sub reset_OptIn()
        databutler_external_sydavia.external_sydavia_contact_reset_OptIn(Me)
    End Sub
    Public Sub update_UID()
        databutler_external_sydavia.external_sydavia_contact_update_UID(Me)
    End Sub
End Class
