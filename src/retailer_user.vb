''' <summary>
''' Holds only admin metadata for retailer users: the edit form control name and a list title. Its
''' lock fields are private and have no accessors.
''' </summary>
Public Class retailer_user

#Region "Fields"

#End Region

#Region "Properties"

#End Region

#Region "Admin variables"

    Public ReadOnly Property edit_control As String
        Get
            Return "admin_retailer_user_form.ascx"
        End Get
    End Property

    Private _list_title As String = "Users"
    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            ' The setter discards the assigned value and always stores "Users".
            _list_title = "Users"
        End Set
    End Property

    Private _lock_timestamp As String
    Private _lock_user_id As Integer

#End Region

#Region "Methods"

    Public Sub New()

    End Sub


#End Region


End Class
