' Declares an empty class with no members of its own.
Imports Microsoft.VisualBasic

Public Class finish_product_collection

End Class
