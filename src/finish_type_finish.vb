''' <summary>
''' Holds editing metadata for the finish-type finishes screen: the edit control's file name, a
''' fixed list title and the same lock_user_id and lock_timestamp pair that finish_type uses. It has
''' no record fields or data access of its own, and the companion collection class has only an empty
''' constructor.
''' </summary>
Public Class finish_type_finish

#Region "Standard Interface Function Properties"

#End Region

    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_finish_type_finishes_form.ascx"
        End Get
    End Property

    Private _list_title As String
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            _list_title = "Finishes"
        End Set
    End Property

    ''' <summary>
    ''' Nothing in this class reads or sets this value except through the property.
    ''' </summary>
    Private _lock_timestamp As String
    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal value As String)
            _lock_timestamp = value
        End Set
    End Property

    Private _lock_user_id As Integer
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal value As Integer)
            _lock_user_id = value
        End Set
    End Property

    Public Sub New()
        _list_title = "Finishes"
    End Sub


End Class

Public Class finish_type_finish_collection

#Region "Collection Basics"


    Public Sub New()

    End Sub
#End Region
End Class
