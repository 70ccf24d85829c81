' Code-behind whose only work is, on the first request, asking events_controller to mark
' km_guarantee_registrations as the selected top menu entry.
Imports System.Web
Imports MySql.Data.MySqlClient

Public Class km_guarantee_registrations
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        If IsPostBack = False Then

            'select related nav item in top menu
            Dim ec As New events_controller()
            ec.set_nav_selection("km_guarantee_registrations", e)

        End If

    End Sub

End Class
