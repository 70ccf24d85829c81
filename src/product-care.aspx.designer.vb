Partial Public Class product_care
End Class
