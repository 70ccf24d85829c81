' Renders a public retailer profile page for the retailer ID in the route, redirecting to
' /WhySydavia when the ID is not numeric or the retailer has ID 0, is not active or is not flagged
' as a Sydavia retailer. Every request that passes reloads the retailer, sets the back link from
' the referrer and may log a view, decides the premium badge, and binds other kitchen projects,
' related news, contact details and the info tabs. Values that must survive postbacks (retailer
' ID, tab mode, email, map coordinates) live in ViewState-backed properties. Tab clicks change the
' tab mode and re-render the panels. An email click logs a record and sets a flag that the update
' panel's PreRender turns into a client-side click on the mailto link.
Imports System.Web
Imports System.Web.Routing
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Public Class retailer1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Plain field, not ViewState, so it only lives for one request: the email click handler sets
    ''' it and up_contact_retailer_PreRender reads and clears it later in that same request.
    ''' </summary>
    Dim action_mailto As Boolean = False
    ''' <summary>
    ''' Used by both the premium badge count in Page_Load and the Displays tab query, so changing it
    ''' affects both.
    ''' </summary>
    Dim product_family_filter_id As Integer = 20 ' only display active retailer_displays that have a product_family_id that matches this value


    ' Current retailer ID - as specified in routing
    Public Property current_retailer_id As Integer
        Get
            ' Returns 0 until Page_Load stores the route value on first load; on postbacks the ID
            ' comes only from here.
            If ViewState("current_retailer_id") Is Nothing Then
                Return 0
            Else
                Return ViewState("current_retailer_id")
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("current_retailer_id") = value
        End Set
    End Property


    ' Current map position co-ords
    Public Property pos_value_longitude As String
        Get
            ' Stored as strings in ViewState and filled from the retailer's longitude and latitude
            ' in populate_general_information; empty string until then.
            If ViewState("pos_value_longitude") Is Nothing Then
                Return String.Empty
            Else
                Return ViewState("pos_value_longitude")
            End If
        End Get
        Set(ByVal value As String)
            ViewState("pos_value_longitude") = value
        End Set
    End Property
    Public Property pos_value_latitude As String
        Get
            If ViewState("pos_value_latitude") Is Nothing Then
                Return String.Empty
            Else
                Return ViewState("pos_value_latitude")
            End If
        End Get
        Set(ByVal value As String)
            ViewState("pos_value_latitude") = value
        End Set
    End Property


    ' Retailer Info - Tabs
    Public Property retailer_info_tab_mode As Integer
        Get
            ' 0 shows the About panel and 1 the Displays panel, matching the Value of the two tab
            ' items inserted on first load; any other value leaves both panels hidden.
            If ViewState("retailer_info_tab_mode") Is Nothing Then
                Return 0
            Else
                Return ViewState("retailer_info_tab_mode")
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("retailer_info_tab_mode") = value
        End Set
    End Property


    Public Property current_retailer_email_address As String
        Get
            If ViewState("current_retailer_email_address") Is Nothing Then
                Return String.Empty
            Else
                Return ViewState("current_retailer_email_address")
            End If
        End Get
        Set(ByVal value As String)
            ViewState("current_retailer_email_address") = value
        End Set
    End Property
    ''' <summary>
    ''' Only ever set to True, in Page_Load, so once True it stays True in ViewState for later
    ''' postbacks.
    ''' </summary>
    Public Property retailer_has_email As Boolean
        Get
            If ViewState("retailer_has_email") Is Nothing Then
                Return False
            Else
                Return ViewState("retailer_has_email")
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState("retailer_has_email") = value
        End Set
    End Property


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim show_page As Boolean = True

        Dim current_retailer As New retailer

        ' Route parsing, retailer validation and tab creation happen on the first request only;
        ' postbacks rely on the ViewState ID and the tab items the BulletedList keeps in its own
        ' view state.
        If Me.IsPostBack = False Then

            retailer_info_tab_mode = 0


            ' Check the route value
            If IsNumeric(Page.RouteData.Values("retailer_id").ToString) Then
                current_retailer_id = CInt(Page.RouteData.Values("retailer_id").ToString)

                current_retailer = New retailer(current_retailer_id, False)

                ' An ID of 0 is treated as not found. Inactive retailers and non-Sydavia retailers
                ' are also redirected away.
                If current_retailer.ID <> 0 And current_retailer.active = 1 And current_retailer.sydavia_retailer = 1 Then
                    current_retailer_id = Page.RouteData.Values("retailer_id")
                    Dim toY As New ListItem()
                    toY.Text = "About"
                    toY.Value = 0
                    ' Items must sit at indexes 0 and 1 because populate_retailer_info_tabs
                    ' addresses them by index.
                    bl_info_tabs.Items.Insert(0, toY)

                    Dim toN As New ListItem()
                    toN.Text = "Displays"
                    toN.Value = 1
                    bl_info_tabs.Items.Insert(1, toN)

                    retailer_info_tab_mode = 0

                Else
                    show_page = False
                End If
            Else
                show_page = False
            End If
        End If

        If show_page = True Then

            ' 0 - no_referrer
            ' 1 - find_a_retailer
            ' 2 - display_search
            ' 3 - your_kitchen
            ' 4 - retailer_news (news_story)

            Dim referring_page As Integer = 0


            Dim results_position As String = "N/A" ' only used for find_a_retailer_results


            ' Reloaded on every request, postbacks included, because only the ID is kept between
            ' requests.
            current_retailer = New retailer(current_retailer_id, False)


            ' record where has referred the user from
            If IsNothing(Request.UrlReferrer) = False Then

                ' The first matching substring wins, and InStr returns 0 when the text is absent,
                ' so a referrer matching none of these leaves referring_page at 0.
                If InStr(Request.UrlReferrer.ToString, "/YourKitchen/") <> 0 Then
                    referring_page = 3

                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = " to your kitchen"


                ElseIf InStr(Request.UrlReferrer.ToString, "/find-a-retailer") <> 0 Then

                    ' Find the position in the results list
                    If IsNothing(Session("far_search_results")) = False Then
                        ' Each comma-separated entry is "id_position". For "12_3,45_7" and
                        ' retailer 45, the loop reaches "45_7" and sets results_position to "7".
                        ' Malformed entries throw in CDbl or the index and are skipped by the
                        ' empty Catch; with no match the value stays "N/A".
                        If Session("far_search_results").ToString.Trim.Length <> 0 Then
                            ' far_search_results format = retailer_id_calculated_position,retailer_id_calculated_position
                            For Each calculated_results_position As String In Session("far_search_results").ToString.Split(",")
                                Try
                                    If CDbl(calculated_results_position.Split("_")(0)) = current_retailer_id Then
                                        results_position = calculated_results_position.Split("_")(1)
                                        Exit For
                                    End If
                                Catch ex As Exception

                                End Try
                            Next
                        End If
                    End If



                    referring_page = 1
                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = " to retailer search"

                ElseIf InStr(Request.UrlReferrer.ToString, "/DisplaySearch") <> 0 Then

                    referring_page = 2

                    ' Unlike the other referrers, this uses a fixed page URL instead of browser
                    ' history.
                    hyp_back.NavigateUrl = "~/DisplaySearch"
                    lbl_back_link_text.Text = " to display search"

                ElseIf InStr(Request.UrlReferrer.ToString, "/News/") <> 0 Then
                    referring_page = 4
                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = " to news story"
                End If

                ' A view is logged only for the four recognised referrers; another referrer logs
                ' nothing and leaves the back link as the markup defines it.
                If referring_page <> 0 Then
                    Using track_retailer_view As New track_retailer_view
                        track_retailer_view.active = 1
                        track_retailer_view.retailer_id = current_retailer_id
                        track_retailer_view.results_position = results_position
                        track_retailer_view.referring_page = referring_page
                        ' Stored as text from Now.ToString, so its format follows the server's
                        ' current culture.
                        track_retailer_view.tracked_timestamp = Now.ToString
                        track_retailer_view.Save()
                    End Using
                End If

            Else
                ' No referrer means there is nowhere to go back to, so the link is hidden.
                hyp_back.Visible = False
                lbl_back_link_text.Text = String.Empty
            End If


            ' Check if using the premium logo and counts
            Dim retailer_displays As New retailer_display_collection
            ' The same query runs again in populate_retailer_info_tabs when the Displays tab is
            ' shown.
            retailer_displays.get_active_retailer_displays_by_retailer_id_product_family_id(current_retailer_id, product_family_filter_id)

            ' The badge needs sydavia_premium = 1 and either fifty_percent_displays = 1 or at
            ' least 4 active displays in product_family_filter_id. Example: a premium retailer
            ' with 3 such displays and fifty_percent_displays = 0 gets no badge.
            If current_retailer.sydavia_premium = 1 And (current_retailer.fifty_percent_displays = 1 Or retailer_displays.Count >= 4) Then
                img_retailer_premium.ImageUrl = "~/images/sydavia_premium_logo.png"
                p_premium_logo.Visible = True
            Else
                p_premium_logo.Visible = False
            End If


            ' Must run before populate_general_information, which reads retailer_has_email to
            ' decide whether to show the email section.
            If current_retailer.email.Trim.Length <> 0 Then
                retailer_has_email = True
            End If


            ' Other kitchen fader
            Dim other_your_projects As New your_project_collection
            other_your_projects.get_other_active_your_projects_by_retailer_id(current_retailer_id, 0, 0, 1)

            If other_your_projects.Count = 0 Then
                ph_other_kitchens.Visible = False
            Else
                ph_other_kitchens.Visible = True
                ' HtmlEncode is applied because Label text is written to the page unencoded.
                lbl_other_kitchens_company_name.Text = Server.HtmlEncode(current_retailer.screen_name)

                rpt_slider_slides.DataSource = other_your_projects
                rpt_slider_slides.DataBind()
            End If


            ' Related Content
            Dim related_news As New news_collection
            related_news.get_active_news_by_retailer_id_date_DESC(current_retailer_id, 0)

            If related_news.Count = 0 Then
                ph_related_content.Visible = False
                ph_related_content_empty.Visible = True
            Else
                ph_related_content.Visible = True
                ph_related_content_empty.Visible = False


                ' Associated News
                Dim pointer_position As Integer = 0
                Dim general_toolsy As New general_tools


                ' Cleared first because Page_Load rebuilds this list on every postback and would
                ' otherwise duplicate it.
                bl_associated_news.Items.Clear()

                For Each item As news In related_news
                    ' Each headline gets its own NewsStoryRoute URL built from the route_safe
                    ' headline and the news ID, stored as the item's Value.
                    Dim cRouteValues As RouteValueDictionary = New RouteValueDictionary(New With {.headline = general_toolsy.route_safe(item.headline), .news_id = item.ID})
                    Dim vPath As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "NewsStoryRoute", cRouteValues)


                    Dim ToAdd As New ListItem()
                    ToAdd.Text = item.headline
                    ToAdd.Value = vPath.VirtualPath
                    ' Inserting at an increasing position keeps the date-descending order from the
                    ' query.
                    bl_associated_news.Items.Insert(pointer_position, ToAdd)



                    pointer_position += 1

                Next
            End If


            ' populate and associated information with current retailer
            Call populate_general_information(current_retailer)
            ' Runs after populate_general_information and reflects the current tab mode, which is
            ' 0 on first load.
            Call populate_retailer_info_tabs(current_retailer)
        Else
            ' Reached when the route value is not numeric or the retailer is missing, inactive or
            ' not an Sydavia retailer.
            Response.Redirect("/WhySydavia")
        End If
    End Sub
    ''' <summary>
    ''' Fires for each project bound to the slider. The caption is the dynamic title up to the first
    ''' " for ", so "Oak kitchen for client" becomes "Oak kitchen", and a title without " for " is
    ''' used whole.
    ''' </summary>
    Private Sub rpt_slider_slides_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_slider_slides.ItemDataBound


        Dim general_toolsy As New general_tools
        Dim current_your_project As your_project = CType(e.Item.DataItem, your_project)

        ' Do this actions
        current_your_project.build_dynamic_title()

        ' Populate fader images
        CType(e.Item.FindControl("lbl_slide_caption"), Label).Text = Split(current_your_project.dynamic_title, " for ")(0).ToString.Trim

        Dim your_project_fader_images As New your_project_fader_image_collection
        your_project_fader_images.get_active_your_project_fader_images_by_your_project_id(current_your_project.ID)

        Dim imgSlide As HtmlGenericControl = CType(e.Item.FindControl("div_slide_image_container"), HtmlGenericControl)

        ' The thumbnail of the first active fader image becomes the slide background; with no
        ' images, no style is added.
        If your_project_fader_images.Count <> 0 Then
            imgSlide.Style.Add("background-image", "url('/images/your_projects/" & current_your_project.ID & "/thumbnail/" & your_project_fader_images(0).ID & ".jpg')")
        End If

        Dim cRouteValues As RouteValueDictionary = New RouteValueDictionary(New With {.retailer_name = general_toolsy.route_safe(current_your_project.retailer_name), .your_kitchen_name = general_toolsy.route_safe("YourKitchen"), .your_kitchen_id = current_your_project.ID})
        Dim vPath As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "YourKitchensProjectRoute", cRouteValues)

        ' The slide is made clickable with inline script that goes to the project's
        ' YourKitchensProjectRoute URL.
        imgSlide.Attributes.Add("OnClick", "location.href='" & vPath.VirtualPath & "'")
    End Sub

    Sub populate_general_information(ByVal current_retailer As retailer)

        ' Kept in ViewState so the address is available to later requests without reloading the
        ' retailer.
        current_retailer_email_address = current_retailer.email.Trim

        ' Instantiate variables
        lbl_retailer_name.Text = Server.HtmlEncode(current_retailer.screen_name)
        lbl_contact_details_retailer_name.Text = Server.HtmlEncode(current_retailer.screen_name)
        lbl_retailer_title_city.Text = Server.HtmlEncode(current_retailer.address_3.Trim)

        ' Build address
        Dim full_address As String = String.Empty
        ' Each non-blank part is HtmlEncoded and followed by "<br>" because the result goes into a
        ' Literal as raw HTML.
        If current_retailer.address_1.Trim.Length <> 0 Then
            full_address = full_address & Server.HtmlEncode(current_retailer.address_1.Trim) & "<br>"
        End If
        If current_retailer.address_2.Trim.Length <> 0 Then
            full_address = full_address & Server.HtmlEncode(current_retailer.address_2.Trim) & "<br>"
        End If
        If current_retailer.address_3.Trim.Length <> 0 Then
            full_address = full_address & Server.HtmlEncode(current_retailer.address_3.Trim) & "<br>"
        End If
        If current_retailer.address_4.Trim.Length <> 0 Then
            full_address = full_address & Server.HtmlEncode(current_retailer.address_4.Trim) & "<br>"
        End If
        If current_retailer.postcode.Trim.Length <> 0 Then
            full_address = full_address & Server.HtmlEncode(current_retailer.postcode.Trim)
        End If

        ' A trailing "<br>" remains only when the postcode is blank. With only address_1 "1 High
        ' St", the string is "1 High St<br>" and becomes "1 High St".
        If Right(full_address, 4) = "<br>" Then
            full_address = Left(full_address, full_address.Length - 4)
        End If

        lit_retailer_full_address.Text = full_address


        lbl_retailer_telephone.Text = current_retailer.telephone.Trim
        If retailer_has_email = True Then

            lb_email_this_retailer.Text = current_retailer_email_address
            Dim the_email_address As String = String.Empty

            ' The subject is already percent-encoded, and the address is inserted into the mailto
            ' link unchanged.
            the_email_address = String.Format("mailto:{0}?Subject=Sydavia%20website%20contact%20request", current_retailer_email_address)

            hyp_email_retailer.NavigateUrl = the_email_address
            ph_email_this_retailer.Visible = True
        Else
            ph_email_this_retailer.Visible = False
        End If

        If current_retailer.sydavia_premium = 1 Then
            If current_retailer.web_address.Trim.Length <> 0 Then
                ph_retailer_website_link.Visible = True
                hyp_retailer_website.NavigateUrl = String.Format("https://{0}", current_retailer.web_address)
                hyp_retailer_website.Text = current_retailer.web_address
            Else
                ph_retailer_website_link.Visible = False
            End If
        Else
            ph_retailer_website_link.Visible = False
        End If


        ' The section is hidden only when all seven days are blank; otherwise every day's label is
        ' filled, so blank days show as empty.
        If current_retailer.opening_hours_Mon.Trim.Length = 0 And current_retailer.opening_hours_Tue.Trim.Length = 0 And current_retailer.opening_hours_Wed.Trim.Length = 0 And current_retailer.opening_hours_Thur.Trim.Length = 0 And current_retailer.opening_hours_Fri.Trim.Length = 0 And current_retailer.opening_hours_Sat.Trim.Length = 0 And current_retailer.opening_hours_Sun.Trim.Length = 0 Then
            ph_opening_hours.Visible = False
        Else
            lbl_retailer_opening_hours_mon.Text = current_retailer.opening_hours_Mon.Trim
            lbl_retailer_opening_hours_tue.Text = current_retailer.opening_hours_Tue.Trim
            lbl_retailer_opening_hours_wed.Text = current_retailer.opening_hours_Wed.Trim
            lbl_retailer_opening_hours_thur.Text = current_retailer.opening_hours_Thur.Trim
            lbl_retailer_opening_hours_fri.Text = current_retailer.opening_hours_Fri.Trim
            lbl_retailer_opening_hours_sat.Text = current_retailer.opening_hours_Sat.Trim
            lbl_retailer_opening_hours_sun.Text = current_retailer.opening_hours_Sun.Trim

            ph_opening_hours.Visible = True
        End If


        pos_value_longitude = current_retailer.longitude.Value
        pos_value_latitude = current_retailer.latitude.Value

    End Sub

    ''' <summary>
    ''' Both panels and both tab classes are reset first so that exactly one panel and one tab end
    ''' up active for modes 0 and 1.
    ''' </summary>
    Sub populate_retailer_info_tabs(current_retailer As retailer)

        pnl_retailer_info_about.Visible = False
        pnl_retailer_info_displays.Visible = False

        bl_info_tabs.Items(0).Attributes("Class") = ""
        bl_info_tabs.Items(1).Attributes("Class") = ""


        Dim class_toolsy As New class_tools

        Select Case retailer_info_tab_mode
            Case 0

                pnl_retailer_info_about.Visible = True
                bl_info_tabs.Items(0).Attributes("Class") = "active"

                If current_retailer.description.Trim.Length <> 0 Then
                    lit_retailer_description.Text = class_toolsy.format_as_paragraphs(current_retailer.description.Trim)
                Else
                    lit_retailer_description.Text = ""
                End If


            Case 1

                pnl_retailer_info_displays.Visible = True
                bl_info_tabs.Items(1).Attributes("Class") = "active"

                ' Retailer displays
                Dim retailer_displays As New retailer_display_collection
                ' Displays are queried only when their tab is active, not on every load.
                retailer_displays.get_active_retailer_displays_by_retailer_id_product_family_id(current_retailer_id, product_family_filter_id)

                rpt_retailer_displays.DataSource = retailer_displays
                rpt_retailer_displays.DataBind()

        End Select

    End Sub

    ''' <summary>
    ''' When the bound collection is empty, only the footer's empty-state label is shown. Otherwise
    ''' each data row gets a link to its range page.
    ''' </summary>
    Private Sub rpt_retailer_displays_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_retailer_displays.ItemDataBound
        Dim general_toolsy As New general_tools
        ' Counts the whole DataSource on every item event, so the empty check looks at the
        ' collection rather than the current row.
        If CType(rpt_retailer_displays.DataSource, IEnumerable).Cast(Of Object)().Count = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                CType(e.Item.FindControl("lbl_retailer_displays_empty"), Label).Visible = True
            End If
        Else
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                Dim current_retailer_display As retailer_display = CType(e.Item.DataItem, retailer_display)


                Dim hyp_retailer_display As HyperLink = CType(e.Item.FindControl("hyp_retailer_display"), HyperLink)

                Dim cRouteValues As RouteValueDictionary = New RouteValueDictionary(New With {.collection_name = general_toolsy.route_safe(current_retailer_display.collection_name), .range_name = general_toolsy.route_safe(current_retailer_display.range_name), .range_id = current_retailer_display.range_id})
                Dim vPath As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "RangeRoute", cRouteValues)

                ' Range, optional finish type, then finish, each separated by a space: "Oxford",
                ' "Matt", "White" gives "Oxford Matt White", and a blank finish type gives "Oxford
                ' White".
                Dim finish_string As String = current_retailer_display.range_name & " "
                If current_retailer_display.finish_type_name.Trim.Length <> 0 Then
                    finish_string = finish_string & current_retailer_display.finish_type_name & " "
                End If
                finish_string = finish_string & current_retailer_display.finish_name

                hyp_retailer_display.Text = finish_string
                hyp_retailer_display.NavigateUrl = vPath.VirtualPath

            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs an email click before the browser opens the mail client; the mailto itself is triggered
    ''' later in PreRender.
    ''' </summary>
    Private Sub lb_email_this_retailer_Click(sender As Object, e As System.EventArgs) Handles lb_email_this_retailer.Click
        ' Track email click
        Dim track_retailer_view As New track_email_retailer
        track_retailer_view.active = 1
        track_retailer_view.retailer_id = current_retailer_id
        track_retailer_view.tracked_timestamp = Now.ToString
        track_retailer_view.Save()

        ' Only sets the flag; up_contact_retailer_PreRender runs after this handler in the same
        ' request and acts on it.
        action_mailto = True
    End Sub
    Private Sub up_contact_retailer_PreRender(sender As Object, e As EventArgs) Handles up_contact_retailer.PreRender
        If action_mailto = True Then
            ' After the postback, the browser runs a script that clicks the mailto hyperlink so
            ' the user's mail client opens. The flag is then cleared so the script is registered
            ' only once.
            ScriptManager.RegisterStartupScript(Page, Me.GetType(), "mailto", "document.getElementById('" & hyp_email_retailer.ClientID & "').click();", True)
            action_mailto = False
        End If
    End Sub

    ''' <summary>
    ''' The clicked item's Value ("0" or "1") becomes the tab mode through implicit conversion to
    ''' Integer.
    ''' </summary>
    Private Sub bl_info_tabs_Click(sender As Object, e As System.Web.UI.WebControls.BulletedListEventArgs) Handles bl_info_tabs.Click
        Dim index As Integer = e.Index
        Dim ThisListItem As ListItem
        ThisListItem = bl_info_tabs.Items(index)

        retailer_info_tab_mode = ThisListItem.Value

        ' The retailer is rebuilt from the ViewState ID because the object is not kept between
        ' requests.
        Dim current_retailer As New retailer(current_retailer_id, False)


        ' Page_Load has already rendered the tabs with the old mode during this postback, so this
        ' second call shows the newly selected tab.
        Call populate_retailer_info_tabs(current_retailer)
    End Sub

End Class
