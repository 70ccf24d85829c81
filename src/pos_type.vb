''' <summary>
''' Declares pos_type as an empty class with no members or behaviour.
''' </summary>
Public Class pos_type

End Class
