' An empty subclass that gives news Facebook posts their own collection type.
Imports Microsoft.VisualBasic

Public Class news_fb_post_collection
    Inherits facebook_post_collection

End Class
