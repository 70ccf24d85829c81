''' <summary>
''' Empty class with only a parameterless constructor.
''' </summary>
Public Class audit_item
    Public Sub New()

    End Sub
End Class
