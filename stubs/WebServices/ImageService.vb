' Stands in for the image service in Application("generate_web_image_uri")
' (images.sydavia.co.uk/automated_services/generate_web_image.ashx?iid=<library image id>), which
' the admin forms call after an image is chosen and whose answer they ignore. The image id asked
' for is recorded as a line of images.txt.
Module ImageService
    Public Function Answer(iid As String) As Reply
        Record("images.txt", iid)
        Return New Reply With {.ContentType = "text/plain", .Body = "OK"}
    End Function
End Module
