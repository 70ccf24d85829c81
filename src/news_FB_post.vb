' Specializes the Facebook post type for news stories. Both constructors tag the item as a news
' story, and the list title and edit control are fixed to news-specific values.
Imports Microsoft.VisualBasic
Public Class news_fb_post

    Inherits facebook_post
    Public Overrides Property list_title() As String
        Get
            Return "News Story On Facebook"

        End Get
        Set(ByVal Value As String)
            'readonly
        End Set
    End Property
    Public Overrides ReadOnly Property edit_control() As String
        Get
            Return "admin_news_fb_post_form.ascx"
        End Get
    End Property
    Public Sub New()
        MyBase.New()
        ' This is assigned after MyBase.New, so this type tag is the one left in place.
        Me.item_type = item_types.news_story
    End Sub
    Public Sub New(ByVal user_id As Integer, Optional audit_mode As Boolean = False)
        MyBase.New(user_id, audit_mode)
        Me.item_type = item_types.news_story
    End Sub

End Class
