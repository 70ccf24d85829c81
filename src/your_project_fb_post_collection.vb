''' <summary>
''' Specialises facebook_post_collection by name only, adding no members beyond an empty
''' constructor.
''' </summary>
Public Class your_project_fb_post_collection
    Inherits facebook_post_collection


    Public Sub New()

    End Sub

End Class
