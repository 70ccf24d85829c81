''' <summary>
''' Applies a retailer's pending suggested detail changes to the live retailer record on the first
''' request of the page, using an update token from the route. The token finds a temp_retailer row,
''' and that row's retailer_id finds the live retailer. The suggested fields are copied over, the
''' status is set to accepted, the retailer is saved, and only then is the temp row deleted. If
''' there is no token, no temp row or no retailer, the invalid-request panel is shown instead, and a
''' postback does nothing.
''' </summary>
Public Class admin_accept_details_update
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Kept in ViewState so the token outlives postbacks; Page_Load writes it before any read.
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
                ' A retailer_id still at 0 after this call is the only sign the page uses to
                ' decide that the token matched no row.
                temp.get_temp_retailer_by_update_token(current_update_token, False)

                ' did it return anything?
                If temp.retailer_id <> 0 Then
                    Dim retailer As New retailer(temp.retailer_id, False)

                    ' --- check to see if retailer exists ---
                    If retailer.ID <> 0 Then

                        ' update status
                        retailer.update_details_status = Sydavia.retailer.update_details_statuses.ret_suggested_updates_accepted
                        ' Stored as text in a 24-hour form, so 14:05:09 rather than 2:05:09 PM.
                        retailer.update_details_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")

                        ' update details
                        retailer.last_update_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
                        retailer.last_update_type = Sydavia.retailer.last_update_types.Retailer
                        ' Every field below is overwritten, including blank ones, so an empty
                        ' value in the suggestion clears the live value.
                        retailer.name = temp.name
                        retailer.trading_name = temp.trading_name
                        retailer.address_1 = temp.address_1
                        retailer.address_2 = temp.address_2
                        retailer.address_3 = temp.address_3
                        retailer.address_4 = temp.address_4
                        retailer.postcode = temp.postcode
                        retailer.country = temp.country
                        retailer.email = temp.email
                        retailer.telephone = temp.telephone
                        retailer.opening_hours_Mon = temp.opening_hours_Mon
                        retailer.opening_hours_Tue = temp.opening_hours_Tue
                        retailer.opening_hours_Wed = temp.opening_hours_Wed
                        retailer.opening_hours_Thur = temp.opening_hours_Thur
                        retailer.opening_hours_Fri = temp.opening_hours_Fri
                        retailer.opening_hours_Sat = temp.opening_hours_Sat
                        retailer.opening_hours_Sun = temp.opening_hours_Sun
                        retailer.description = temp.description
                        ' Saving comes before deleting the temp row, so if Save raises an
                        ' exception the suggestion is kept and the token can be used again.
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
