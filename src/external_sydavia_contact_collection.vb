Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
''' <summary>
''' Declares no members; contacts are handled one at a time through external_sydavia_contact.
''' </summary>
Public Class external_sydavia_contact_collection
End Class
