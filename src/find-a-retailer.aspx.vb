' Runs the retailer search page. A typed place, or the browser location held in two hidden fields,
' is turned into a latitude and longitude, and each searchable retailer gets a distance from that
' point. Premium retailers within 75 miles and non-premium retailers within 50 miles are then
' picked into two lists, with up to three and six rows. Placeholder panels switch between the
' intro, the results and the no-results messages. While the lists bind, each item adds an entry to
' a comma-separated session string and gets a link built from a named route.
Imports telmerex.config
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Web
Imports System.Web.Routing
Imports System.Web.UI.WebControls

Public Class find_a_retailer : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Kept in ViewState so it survives postbacks. When nothing has been stored it reads back as an
    ''' empty string, not Nothing.
    ''' </summary>
    Public Property location_array_contents As String
        Get
            If ViewState("location_array_contents") Is Nothing Then
                Return String.Empty
            Else
                Return CType(ViewState("location_array_contents"), String)
            End If
        End Get
        Set(value As String)
            ViewState("location_array_contents") = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only the first request shows the intro panel; postbacks keep whatever panels the last
        ' search left visible.
        If Not IsPostBack Then
            ph_slider_and_intro.Visible = True
            ph_results_content.Visible = False
            ' A brochure confirmation hands on the visitor's postcode to search for.
            If Session("far_search_term") IsNot Nothing Then
                tb_find_retailer.Text = Session("far_search_term")
                ' The key is removed straight after use, so a refresh or later visit does not
                ' repeat the handed-on search.
                Session.Remove("far_search_term")
                conduct_retailer_search(tb_find_retailer.Text)
            End If
        End If
    End Sub

    Private Sub btn_find_a_retailer_Click(sender As Object, e As EventArgs) Handles btn_find_a_retailer.Click
        Dim search_term As String = tb_find_retailer.Text.Trim

        ' A tracking row is saved only when tack_this_ip accepts the caller's address; the search
        ' runs either way.
        If tracking_tools.tack_this_ip(tracking_tools.get_ip_address) Then 'check if this IP is trackable 
            Using track_retailer_search As New track_retailer_search
                track_retailer_search.active = 1
                track_retailer_search.search_term = search_term
                ' Stored as text from the server clock, so its format follows the server culture.
                track_retailer_search.tracked_timestamp = Now.ToString
                track_retailer_search.Save()
            End Using
        End If

        conduct_retailer_search(search_term)
    End Sub

    ''' <summary>
    ''' Passing an empty term sends conduct_retailer_search into its branch that reads the posted
    ''' hidden latitude and longitude fields. Clearing the text box keeps that branch from being
    ''' skipped on a later postback.
    ''' </summary>
    Private Sub btn_auto_use_current_location_Click(sender As Object, e As EventArgs) Handles btn_auto_use_current_location.Click
        Dim search_term As String = String.Empty

        tb_find_retailer.Text = String.Empty
        conduct_retailer_search(search_term)
    End Sub

    Sub conduct_retailer_search(search_term As String)
        ' Binding Nothing empties both repeaters, so rows from an earlier search do not stay on
        ' screen when this search fails.
        rpt_search_results_premium.DataSource = Nothing
        rpt_search_results_premium.DataBind()

        rpt_search_results_non_premium.DataSource = Nothing
        rpt_search_results_non_premium.DataBind()

        ph_no_results.Visible = True
        ph_no_location_matches_for_search_term.Visible = False
        ph_no_retailers_found_in_area.Visible = False
        ph_search_area_too_wide.Visible = False
        ph_premium_results.Visible = False
        ph_non_premium_results.Visible = False

        Dim display_no_results_message As Boolean = False

        ' A non-zero length counts as True, so a term made only of spaces takes the
        ' current-location branch.
        If search_term.Trim.Length Then '                                                      if there is a search term, try to geo-code it and display results based on its lat/lng!
            Dim st = New search_tools
            st.populate_country_names_list()

            Dim country_names_list = st.country_names_list

            ' The match ignores case. For example, "france" matches "France", and the term is then
            ' treated as too wide an area rather than geocoded.
            If Not country_names_list.Contains(search_term, StringComparer.OrdinalIgnoreCase) Then '                            if the search term is NOT one of the country names, try to geo-code it
                Dim google_lat_lng = search_tools.get_google_lat_lng_by_search_term(search_term)

                ' On success the geocoder result holds the latitude at index 0 and the longitude
                ' at index 1. On failure index 0 carries an error code instead.
                If IsNumeric(google_lat_lng(0)) And IsNumeric(google_lat_lng(1)) Then 'geo-code success ###########################################################################################
                    perform_search(google_lat_lng(0), google_lat_lng(1), search_term)

                ElseIf google_lat_lng(0) = "ERROR_CountryNotCovered" Or google_lat_lng(0) = "ERROR_ZeroResults" Then 'geo-code failed #######################################################
                    lit_no_location_matches_for_search_term.Text = HttpUtility.HtmlEncode(search_term)

                    ph_no_location_matches_for_search_term.Visible = True

                    display_no_results_message = True
                End If
            Else '                                                                                                                 OR if the search term IS one of the country names, don't geo-code!
                ph_search_area_too_wide.Visible = True

                display_no_results_message = True
            End If
        Else
            'if there's no search term supplied and the user has clicked on "Use current location", check if they have allowed GeoLocation and are supplying GeoLocation lat/lngs
            If hf_current_location_longitude.Value.ToString.Trim.Length <> 0 And hf_current_location_latitude.Value.ToString.Trim.Length <> 0 Then
                ' The friendly label is what the no-retailers message shows in place of a typed
                ' term.
                perform_search(hf_current_location_latitude.Value.ToString.Trim, hf_current_location_longitude.Value.ToString.Trim, "your current location")

                ' The coordinates are cleared once used, so a later click needs freshly posted
                ' values.
                hf_current_location_latitude.Value = String.Empty
                hf_current_location_longitude.Value = String.Empty
            Else
                display_no_results_message = True
            End If
        End If

        ' perform_search switches the panels itself, so this flag only covers the paths where no
        ' search ran.
        If display_no_results_message Then
            ph_slider_and_intro.Visible = False
            ph_results_content.Visible = True
        End If
    End Sub

    Sub perform_search(find_latitude As String, find_longitude As String, friendly_search_term As String)
        ' The value 20 is passed as the last argument of the retailer query below.
        Dim displays_to_return_max As Integer = 20

        Dim quantity_of_premium_to_return As Integer = 3 'Number of premium retailers to display, IF there are any within X miles (see below).
        Dim quantity_of_non_premium_to_return As Integer = 6 'Number of non-premium to display (IF there are any with FULL DISPLAY CASES within X miles (see below).

        Dim required_distance_from_search_location_for_premium_results As Integer = 75 'Display results within this number of miles for retailers with SYDAVIA PREMIUM.
        Dim required_distance_from_search_location_for_non_premium_results As Integer = 50 'Display results within this number of miles for retailers WITHOUT SYDAVIA PREMIUM.

        Dim found_at_least_one_retailer As Boolean = False

        ph_slider_and_intro.Visible = False
        ph_results_content.Visible = True

        ph_no_results.Visible = True
        ph_no_location_matches_for_search_term.Visible = False
        ph_no_retailers_found_in_area.Visible = False
        ph_search_area_too_wide.Visible = False

        ph_premium_results.Visible = False
        ph_non_premium_results.Visible = False

        lit_no_retailers_near_location.Text = String.Empty
        lit_no_location_matches_for_search_term.Text = String.Empty

        If Not IsNothing(find_latitude) And Not IsNothing(find_longitude) Then '                                   look for stores and return premium then non-premium results
            Dim retailer_collection As New retailer_collection

            ' The returned table must have latitude, longitude, distance, sydavia_premium,
            ' display_count, fifty_percent_displays and id columns. The loops below read all of
            ' them.
            Dim required_retailers = retailer_collection.get_all_searchable_retailer_collection_by_website_dt(1, 0, 0, displays_to_return_max)

            'get distance to/from store
            For Each Row As Data.DataRow In required_retailers.Rows
                Dim distance_from_search_location As Nullable(Of Double) = New Nullable(Of Double)

                ' Distances are in miles ("M"), which matches the 75 and 50 mile limits above.
                distance_from_search_location = distance(CType(find_latitude, Double), CType(find_longitude, Double), CType(Row("latitude"), Double), CType(Row("longitude"), Double), "M"c)

                If Not IsNothing(distance_from_search_location) Then
                    Row("distance") = distance_from_search_location
                End If
            Next

            'sort the required retailers by distance from search location - closest first.
            required_retailers.DefaultView.Sort = "distance ASC"
            ' Setting DefaultView.Sort does not reorder the Rows collection. Copying the view into
            ' a new table is what makes both loops below walk retailers nearest first, so the
            ' first matches found are the closest.
            required_retailers = required_retailers.DefaultView.ToTable

            Dim number_of_premium_results_returned = 0
            Dim number_of_non_premium_results_returned = 0

            'Display PREMIUM retailers that have a quantity >= 4, OR have 50% cases TRUE
            Dim premium_fifty_percent_collection = required_retailers.Clone
            ' Holds the ids already shown as premium. The second list checks it so a retailer is
            ' not listed twice. For example, a premium retailer 30 miles away with 3 displays and
            ' fifty_percent_displays = 1 passes both tests but appears only in the premium list.
            Dim ids_to_NOT_display_as_non_premium_if_in_sydavia_premium As New List(Of Integer)

            For Each Row As Data.DataRow In required_retailers.Rows
                ' A premium row qualifies when it is within 75 miles and has 4 or more displays,
                ' or has the fifty-percent flag. A premium retailer 60 miles away with 2 displays
                ' and no flag fails this test and also fails the 50 mile limit below, so it is not
                ' shown.
                If Row("sydavia_premium") = 1 And Row("distance") <= required_distance_from_search_location_for_premium_results And (Row("display_count") >= 4 Or Row("fifty_percent_displays") = 1) Then 'Display 4+ displays OR fifty_percent_displays is TRUE.
                    found_at_least_one_retailer = True

                    premium_fifty_percent_collection.ImportRow(Row)

                    ids_to_NOT_display_as_non_premium_if_in_sydavia_premium.Add(Row("id"))

                    number_of_premium_results_returned += 1

                    ' Because rows are sorted by distance, stopping at the third match keeps the
                    ' three nearest qualifying premium retailers.
                    If number_of_premium_results_returned = quantity_of_premium_to_return Then '      x Sydavia Premium stores per search result (refer to settings above).
                        Exit For
                    End If
                End If
            Next

            If number_of_premium_results_returned > 0 Then
                rpt_search_results_premium.DataSource = premium_fifty_percent_collection
                rpt_search_results_premium.DataBind()

                ph_premium_results.Visible = True
                ph_no_results.Visible = False
            End If

            'Display NON-PREMIUM retailers, plus PREMIUM retailers that have a quantity of 2 or 3 when it is not in the PREMIUM retailers above
            Dim non_premium_collection = required_retailers.Clone

            For Each Row As Data.DataRow In required_retailers.Rows
                ' Non-premium rows need 2 or more displays. Premium rows need exactly 2 or 3
                ' displays and must not already be listed. Both need to be within 50 miles. A
                ' premium retailer 40 miles away with 3 displays and no flag fails the premium
                ' test and lands here.
                If (ids_to_NOT_display_as_non_premium_if_in_sydavia_premium.IndexOf(Row("id")) < 0 And Row("sydavia_premium") = 0 And Row("distance") <= required_distance_from_search_location_for_non_premium_results And Row("display_count") >= 2) Or _
                   (ids_to_NOT_display_as_non_premium_if_in_sydavia_premium.IndexOf(Row("id")) < 0 And Row("sydavia_premium") = 1 And Row("distance") <= required_distance_from_search_location_for_non_premium_results And (Row("display_count") = 2 Or Row("display_count") = 3)) Then
                    found_at_least_one_retailer = True

                    non_premium_collection.ImportRow(Row)

                    number_of_non_premium_results_returned += 1

                    ' The loop stops at six rows, which gives the six nearest matches.
                    If number_of_non_premium_results_returned = quantity_of_non_premium_to_return Then '      x non-premium stores per search result (refer to settings above).
                        Exit For
                    End If
                End If
            Next

            If number_of_non_premium_results_returned > 0 Then
                rpt_search_results_non_premium.DataSource = non_premium_collection
                rpt_search_results_non_premium.DataBind()

                ph_non_premium_results.Visible = True
                ph_no_results.Visible = False
            End If

            ' The message appears only when neither loop found a row; it shows the encoded term or
            ' "your current location".
            If Not found_at_least_one_retailer Then
                lit_no_retailers_near_location.Text = HttpUtility.HtmlEncode(friendly_search_term)
                ph_no_retailers_found_in_area.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs once per premium row as the repeater binds.
    ''' </summary>
    Private Sub rpt_search_results_premium_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_search_results_premium.ItemDataBound
        Dim general_tools As New general_tools
        Dim drv As Data.DataRowView = CType(e.Item.DataItem, System.Data.DataRowView)
        Dim trading_name_or_name As String
        Dim route_values As RouteValueDictionary
        Dim path As VirtualPathData

        ' Adds a comma separator whenever the session string already holds text. Entries from each
        ' search keep appending to the same string.
        If Not IsNothing(Session("far_search_results")) AndAlso Session("far_search_results").ToString.Trim.Length Then
            Session("far_search_results") &= ","
        End If

        ' ItemIndex is zero-based, so the first row of retailer 57 adds "57_Premium1".
        Session("far_search_results") &= String.Format("{0}_Premium{1}", drv("id"), e.Item.ItemIndex + 1)

        trading_name_or_name = String.Empty

        ' A blank trading name falls back to the retailer's name for both the link text and the
        ' route.
        If drv("trading_name") = String.Empty Then
            trading_name_or_name = CType(drv("name"), String)
        Else
            trading_name_or_name = CType(drv("trading_name"), String)
        End If

        Dim hyp_retailer As HyperLink = CType(e.Item.FindControl("hyp_retailer"), HyperLink)

        route_values = New RouteValueDictionary(New With {
            .retailer_name = general_tools.route_safe(trading_name_or_name),
            .retailer_id = drv("id")
        })

        ' The URL comes from the route named "RetailerRoute", filled with the route-safe name and
        ' the id. Both links in the item point to the same path.
        path = RouteTable.Routes.GetVirtualPath(requestContext:=Nothing, name:="RetailerRoute", values:=route_values)

        ' The text is HTML-encoded here because the raw name is only used for the route value.
        hyp_retailer.Text = Server.HtmlEncode(trading_name_or_name)
        hyp_retailer.NavigateUrl = path.VirtualPath

        CType(e.Item.FindControl("hyp_go_to_retailer"), HyperLink).NavigateUrl = path.VirtualPath

        'Sydavia Premium
        Dim img_retailer_premium As Image = CType(e.Item.FindControl("img_retailer_premium"), Image)

        ' Rows bound here come from the premium list, which holds only sydavia_premium = 1, so the
        ' logo shows on every premium row.
        If CType(drv("sydavia_premium"), Integer) = 1 Then
            img_retailer_premium.ImageUrl = "~/images/sydavia_premium_logo.png"
            img_retailer_premium.Visible = True
        Else
            img_retailer_premium.Visible = False
        End If

        'Distance
        CType(e.Item.FindControl("lbl_retailer_distance"), Label).Text = Math.Round(CType(drv("distance"), Decimal), 1)

        'Address
        Dim lit_retailer_full_address As Literal = CType(e.Item.FindControl("lit_retailer_full_address"), Literal)
        ' Each non-blank address part is encoded and followed by "<br>". The postcode is added
        ' without one.
        Dim full_address As String = String.Empty

        If drv("address_1").ToString.Trim.Length Then
            full_address &= Server.HtmlEncode(drv("address_1").ToString.Trim) & "<br>"
        End If

        If drv("address_2").ToString.Trim.Length Then
            full_address &= Server.HtmlEncode(drv("address_2").ToString.Trim) & "<br>"
        End If

        If drv("address_3").ToString.Trim.Length Then
            full_address &= Server.HtmlEncode(drv("address_3").ToString.Trim) & "<br>"
        End If

        If drv("address_4").ToString.Trim.Length Then
            full_address &= Server.HtmlEncode(drv("address_4").ToString.Trim) & "<br>"
        End If

        If drv("postcode").ToString.Trim.Length Then
            full_address &= Server.HtmlEncode(drv("postcode").ToString.Trim)
        End If

        ' Removes the last "<br>" when the postcode is blank. For example, "1 High St<br>" becomes
        ' "1 High St", and an address with no parts stays empty.
        If Right(full_address, 4) = "<br>" Then
            full_address = Left(full_address, full_address.Length - 4)
        End If

        ' A Literal writes its text as is, which is why every part was encoded before being joined
        ' with the "<br>" tags.
        lit_retailer_full_address.Text = full_address

        'Phone
        CType(e.Item.FindControl("lbl_retailer_telephone"), Label).Text = drv("telephone").ToString.Trim
    End Sub

    ''' <summary>
    ''' Same as the premium handler, except entries are tagged "_Displaying" and no premium logo is
    ''' set.
    ''' </summary>
    Private Sub rpt_search_results_non_premium_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_search_results_non_premium.ItemDataBound
        Dim general_tools As New general_tools
        Dim drv As Data.DataRowView = CType(e.Item.DataItem, System.Data.DataRowView)
        Dim trading_name_or_name As String
        Dim route_values As RouteValueDictionary
        Dim path As VirtualPathData

        If Not IsNothing(Session("far_search_results")) AndAlso Session("far_search_results").ToString.Trim.Length Then
            Session("far_search_results") &= ","
        End If

        ' The second non-premium row for retailer 12 adds "12_Displaying2".
        Session("far_search_results") &= String.Format("{0}_Displaying{1}", drv("id"), e.Item.ItemIndex + 1)

        trading_name_or_name = String.Empty

        If drv("trading_name") = String.Empty Then
            trading_name_or_name = CType(drv("name"), String)
        Else
            trading_name_or_name = CType(drv("trading_name"), String)
        End If

        Dim hyp_retailer As HyperLink = CType(e.Item.FindControl("hyp_retailer"), HyperLink)


        route_values = New RouteValueDictionary(New With {
            .retailer_name = general_tools.route_safe(trading_name_or_name),
            .retailer_id = drv("id")
        })

        path = RouteTable.Routes.GetVirtualPath(requestContext:=Nothing, name:="RetailerRoute", values:=route_values)

        hyp_retailer.Text = Server.HtmlEncode(trading_name_or_name)
        hyp_retailer.NavigateUrl = path.VirtualPath

        CType(e.Item.FindControl("hyp_go_to_retailer"), HyperLink).NavigateUrl = path.VirtualPath

        'Distance
        CType(e.Item.FindControl("lbl_retailer_distance"), Label).Text = Math.Round(CType(drv("distance"), Decimal), 1)


        'Address
        Dim lit_retailer_full_address As Literal = CType(e.Item.FindControl("lit_retailer_full_address"), Literal)
        Dim full_address As String = String.Empty

        If drv("address_1").ToString.Trim.Length Then
            full_address &= Server.HtmlEncode(drv("address_1").ToString.Trim) & "<br>"
        End If

        If drv("address_2").ToString.Trim.Length Then
            full_address &= Server.HtmlEncode(drv("address_2").ToString.Trim) & "<br>"
        End If

        If drv("address_3").ToString.Trim.Length Then
            full_address &= Server.HtmlEncode(drv("address_3").ToString.Trim) & "<br>"
        End If

        If drv("address_4").ToString.Trim.Length Then
            full_address &= Server.HtmlEncode(drv("address_4").ToString.Trim) & "<br>"
        End If

        If drv("postcode").ToString.Trim.Length Then
            full_address &= Server.HtmlEncode(drv("postcode").ToString.Trim)
        End If

        If Right(full_address, 4) = "<br>" Then
            full_address = Left(full_address, full_address.Length - 4)
        End If

        lit_retailer_full_address.Text = full_address

        'Phone
        CType(e.Item.FindControl("lbl_retailer_telephone"), Label).Text = drv("telephone").ToString.Trim
    End Sub

    ''' <summary>
    ''' Gives the great-circle distance between two points on a sphere using the spherical law of
    ''' cosines.
    ''' </summary>
    Function distance(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double, unit As Char) As Double
        ' Identical points return 0 directly, so acos never has to handle a value that rounding
        ' pushed past 1.
        If ((lon1 - lon2) = 0) And ((lat1 - lat2) = 0) Then
            Return 0
        End If

        Dim theta As Double = lon1 - lon2
        Dim dist As Double = Math.Sin(deg2rad(lat1)) * Math.Sin(deg2rad(lat2)) + Math.Cos(deg2rad(lat1)) * Math.Cos(deg2rad(lat2)) * Math.Cos(deg2rad(theta))

        'Check out https://en.wikipedia.org/wiki/Law_of_cosines
        'check out https://en.wikipedia.org/wiki/Haversine_formula for the OTHER formula
        dist = Math.Acos(Math.Max(-1.0, Math.Min(1.0, dist)))
        ' The arc comes back in radians and is changed to degrees so it can be scaled per degree.
        dist = rad2deg(dist)
        ' One degree of arc is 60 nautical miles, and 1.1515 converts that to statute miles. For
        ' example, latitude 51 to 52 on the same longitude gives 1 degree, which is 69.09 miles.
        dist = dist * 60 * 1.1515

        ' "M" falls through unchanged as miles. "K" scales to kilometres (69.09 miles is about
        ' 111.19 km) and "N" to nautical miles. Any other character also returns miles.
        Select Case unit
            Case "K"
                dist = dist * 1.609344
            Case "N"
                dist = dist * 0.8684
        End Select

        Return dist
    End Function

    Private Function deg2rad(deg As Double) As Double  'This function converts decimal degrees to radians
        Return (deg * Math.PI / 180.0)
    End Function

    Private Function rad2deg(rad As Double) As Double 'This function converts radians to decimal degrees
        Return (rad / Math.PI * 180.0)
    End Function
End Class
