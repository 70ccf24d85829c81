''' <summary>
''' Records a no-update response for a retailer, reached through an update token in the route. As on
''' the accept page, the token must find a temp_retailer row and that row's retailer must exist,
''' otherwise the invalid-request panel is shown. On success the status is set to no update, the
''' retailer is saved and the temp row is deleted. The retailer's live details are then emailed from
''' an HTML template before the form panel is shown.
''' </summary>
Public Class retailer_correct_details
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Same ViewState-backed token holder as on the other token pages.
    ''' </summary>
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
                        retailer.update_details_status = Sydavia.retailer.update_details_statuses.ret_response_no_update
                        retailer.update_details_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")

                        retailer.Save()

                        ' delete the temp retailer record
                        temp.delete()

                        ' email the needed details
                        Dim replacements() As String = {retailer.name, retailer.trading_name, retailer.address_1, retailer.address_2, retailer.address_3, retailer.address_4, retailer.postcode, retailer.country, retailer.email, retailer.telephone, retailer.opening_hours_Mon, retailer.opening_hours_Tue, retailer.opening_hours_Wed, retailer.opening_hours_Thur, retailer.opening_hours_Fri, retailer.opening_hours_Sat, retailer.opening_hours_Sun, retailer.description}
                        Dim csemailer As New emailer
                        ' Server.MapPath turns the site-root path into a file path on the server's
                        ' disk.
                        csemailer.construct_email_body_retailer_update_details_correct(Server.MapPath("/email_templates/sydavia_update_details_correct.html"), replacements)
                        csemailer.recipients = "retailer.updates@company.example"
                        ' Send failures are swallowed after the save and the delete have already
                        ' happened, so the visitor still sees the success panel.
                        Try
                            csemailer.send_email(0)
                        Catch ex As Exception
                            ' suppress any error
                        End Try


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
