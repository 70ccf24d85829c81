''' <summary>
''' Rejects a pending update. The retailer keeps its current details, and only its status and
''' timestamp change before the pending record is discarded.
''' </summary>
Public Class admin_decline_details_update
    Inherits System.Web.UI.Page

    Property current_update_token As String
        Get
            ' initialise if not yet stored
            If ViewState("current_update_token") Is Nothing Then
                Return 0
            End If
            Return CStr(ViewState("current_update_token"))
        End Get
        Set(ByVal value As String)
            ViewState("current_update_token") = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then

            ' check the route for possile current_update_token
            Dim token As String = Page.RouteData.Values("update_token")

            ' check we actually got an update token
            If Not IsNothing(token) Then
                ' Any missing token, pending record or retailer shows the invalid-request panel.
                current_update_token = token

                ' does this update token actually exist?
                Dim temp As New temp_retailer
                temp.get_temp_retailer_by_update_token(current_update_token, False)

                ' did it return anything?
                If temp.retailer_id <> 0 Then
                    Dim retailer As New retailer(temp.retailer_id, False)

                    ' --- check to see if retailer exists ---
                    If retailer.ID <> 0 Then

                        ' update status
                        retailer.update_details_status = Sydavia.retailer.update_details_statuses.ret_suggested_updates_declined
                        retailer.update_details_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")

                        ' Unlike acceptance, no field is copied from the pending record before
                        ' saving.
                        retailer.Save()

                        ' delete the temp retailer record
                        temp.delete()

                        ' load the form
                        pnl_update_details_form.Visible = True
                    Else
                        pnl_invalid_request.Visible = True
                    End If
                Else
                    pnl_invalid_request.Visible = True
                End If
            Else
                pnl_invalid_request.Visible = True
            End If

        End If
    End Sub


End Class
