' Empty class that declares no fields, properties or methods of its own.
Imports System.Web.HttpContext
Public Class retailer_display_count

End Class
