' Backs a page whose load handler does nothing, either on the first request or on postback.
Imports System.Data.SqlClient
Imports System.Drawing

Public Class _default
    Inherits System.Web.UI.Page

#Region "PAGE LOAD"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then

        End If

    End Sub
#End Region

End Class
