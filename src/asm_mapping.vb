''' <summary>
''' Holds one mapping record: ID, asm number, product family id and county. The id constructor reads
''' rows from databutler.get_asm_mapping. It fills the properties only when exactly one row comes
''' back. On zero or several rows, the numbers stay 0 and county stays Nothing. asm_number is
''' exposed as a String but kept in an Integer field. Each get and set goes through VB conversion:
''' setting "42" stores 42, and reading returns "42".
''' </summary>
Public Class asm_mapping

#Region "Declarations"
    Protected _ID As Integer
    Protected _asm_number As Integer
    Protected _product_family_id As Integer
    Protected _county As String
#End Region

#Region "Constructors"
    Public Sub New()

    End Sub

    Public Sub New(ByVal asm_id As Integer)
        Dim dt As DataTable = databutler.get_asm_mapping(asm_id)
        If dt.Rows.Count = 1 Then
            Dim dr As DataRow = dt.Rows(0)
            Me.ID = CInt(dr("ID"))
            Me.asm_number = CStr(dr("asm_number"))
            Me.product_family_id = CInt(dr("product_family_id"))
            Me.county = CStr(dr("county"))
        End If
    End Sub

#End Region

#Region "Public Properties"
    Public Property ID As Integer
        Get
            Return Me._ID
        End Get
        Set(ByVal Value As Integer)
            Me._ID = Value
        End Set
    End Property

    Public Property asm_number As String
        Get
            Return Me._asm_number
        End Get
        Set(ByVal Value As String)
            Me._asm_number = Value
        End Set
    End Property

    Public Property product_family_id As Integer
        Get
            Return Me._product_family_id
        End Get
        Set(ByVal Value As Integer)
            Me._product_family_id = Value
        End Set
    End Property

    Public Property county As String
        Get
            Return Me._county
        End Get
        Set(ByVal Value As String)
            Me._county = Value
        End Set
    End Property

#End Region

#Region "Public Methods"

#End Region


End Class
