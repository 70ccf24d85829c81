''' <summary>
''' Specialises facebook_post with a fixed list title, its own edit control and item_type 1, which
''' both constructors set; the loading constructor sets it only after the base constructor has run.
''' </summary>
Public Class your_project_fb_post
    Inherits facebook_post
    Public Overrides Property list_title As String
        Get
            Return "Your Project On Facebook"
        End Get
        Set(value As String)

        End Set
    End Property

    Public Overrides ReadOnly Property edit_control As String
        Get
            Return "admin_your_project_fb_post_form.ascx"
        End Get
    End Property


    Public Sub New()
        Me.item_type = 1
    End Sub

    Public Sub New(user_id As Integer, Optional audit_mode As Boolean = False)
        MyBase.New(user_id, audit_mode)
        Me.item_type = 1
    End Sub

End Class
