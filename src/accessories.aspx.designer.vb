Partial Public Class accessories
End Class
