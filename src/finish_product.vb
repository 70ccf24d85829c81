' Carries only the edit-lock state and the editing form name for the finish products screen,
' matching the lock members of finish.
Imports Microsoft.VisualBasic

Public Class finish_product
    '=========================================================================
    '   Record Specific Locking Implementation Items
    '=========================================================================
    Public ReadOnly Property edit_control() As String
        Get
            ' User control that edits this record type.
            Return "admin_finish_products_form.ascx"
        End Get
    End Property
    Private _list_title As String = "Products"
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            _list_title = "Products"
        End Set
    End Property
    ''' <summary>
    ''' Lock time kept as text, as in finish.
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
    ''' <summary>
    ''' Zero means no user holds the lock.
    ''' </summary>
    Private _lock_user_id As Integer
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal value As Integer)
            _lock_user_id = value
        End Set
    End Property
End Class
