Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class main

    Inherits System.Web.UI.MasterPage

    ''' <summary>
    ''' Attached in Init so that content pages raising the event during their Load reach this
    ''' master.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        AddHandler events_controller.set_nav_selection_event, AddressOf external_set_nav_selection_event
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Ranges are read and bound only on the first load. Postbacks rely on view state to
        ' rebuild the repeater.
        If Not IsPostBack Then

            'GET ALL RANGES FOR SOLUTION_FAMILY WITH ACTIVE STATUS
            Dim rc As New range_collection
            rc.get_active_public_website_ranges_in_collection_order()
            rpt_collection_range_links.DataSource = rc
            rpt_collection_range_links.DataBind()

        End If

        ' Exceptions here, for example when no session is available, are swallowed so the page
        ' still renders.
        Try
            ' The cookie is written only when absent. It keeps the session id from the browser's
            ' first request and is never refreshed afterwards.
            If Request.Cookies.Item("sydavia_browser_validation") Is Nothing Then
                'WE HAVE A PROBLEM WHERE SESSION SCOPE DOESNT INITIALLY START (INTERMITTANTLY) AND RETURNS DIFFERING SESSIONID FROM THE SERVER. LIKEY SOME ISSUE WITH THE NETWORK BALANCING
                'THEREFORE CREATE A COOKIE WHICH ACTS AS A VERIFICATION BETWEEN SERVER SIDE AND CLIENT BROWSER. IF NO VERIFICATION COOKIE THEN CLIENT MUST BE USING SECONDARY BROWSER WITH
                'NO ORIGINAL COOKIE, IN THIS CASE WE REDIRECT TO THE SESSION.ASPX PAGE WHICH RESETS THE SERVER SIDE SESSION DATA. ON THIS RESET WE NOW HAVE A SYNC COMMING FROM BOTH CLIENT
                'TO SERVER. THIS TO GO AWAY WHEN MOVED TO PROPER SERVER
                Dim gen_cookie As New HttpCookie("sydavia_browser_validation")
                gen_cookie.Value = Session.SessionID.ToString()
                Response.Cookies.Add(gen_cookie)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub rpt_collection_range_links_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_collection_range_links.ItemDataBound
        ' Header, footer and separator rows have no DataItem, so only data rows are filled.
        If e.Item.ItemType = ListItemType.AlternatingItem OrElse e.Item.ItemType = ListItemType.Item Then
            Dim g As New general_tools

            Dim r_data As range = DirectCast(e.Item.DataItem, range)
            Dim range_hyp As HyperLink = DirectCast(e.Item.FindControl("hyp_range"), HyperLink)
            range_hyp.Text = r_data.range_name
            ' The link is "~/" followed by the route-safe form of the range name.
            range_hyp.NavigateUrl = String.Format("~/{0}", g.short_route_safe(r_data.range_name))

        End If
    End Sub

    Private Sub external_set_nav_selection_event(sender As Object, e As EventArgs)
        If Context IsNot HttpContext.Current Then Exit Sub

        Dim menu_selection As String = CType(sender, String)

        ' Every link is cleared first so that at most one ends up selected.
        hyp_why_sydavia.CssClass = String.Empty
        hyp_news.CssClass = String.Empty
        hyp_our_collections.CssClass = String.Empty
        hyp_your_kitchens.CssClass = String.Empty
        hyp_request_brochure.CssClass = String.Empty
        hyp_the_detail.CssClass = String.Empty

        ' Any value outside these five cases leaves every link unselected.
        Select Case menu_selection
            Case "our_collections"
                hyp_our_collections.CssClass = "selected"
            Case "why_sydavia"
                hyp_why_sydavia.CssClass = "selected"
            Case "your_kitchens"
                hyp_your_kitchens.CssClass = "selected"
            Case "news"
                hyp_news.CssClass = "selected"
            Case "the_detail"
                hyp_the_detail.CssClass = "selected"
        End Select
    End Sub

    ''' <summary>
    ''' This must mirror Page_Init so the controller holds no reference to this page after the
    ''' request.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        RemoveHandler events_controller.set_nav_selection_event, AddressOf external_set_nav_selection_event
    End Sub
End Class
