Public Class request_review_prospective_retailers
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Any earlier key is cleared first, so a visit without auto_login_key in the route leaves none
    ''' behind. The redirect then runs either way.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Reset the auto-login sydavia_asm_key.
        Session("sydavia_asm_key") = String.Empty

        '----------------------------------------------------------------------------------------
        ' Check whether or not user has clicked a link in an e-mail (to be auto-logged in)
        '----------------------------------------------------------------------------------------

        If IsNothing(Page.RouteData.Values("auto_login_key")) = False Then 'Retailer has clicked a link in his/her e-mail.

            Session("sydavia_asm_key") = Page.RouteData.Values("auto_login_key")

        End If

        Response.Redirect("~/ReviewProspectiveRetailers")

    End Sub

End Class
