' Runs a "find a retailer" search page. The user ticks product ranges, grouped by collection, and
' enters a postcode. The postcode is geocoded through an XML web service. Retailers are then
' filtered to those stocking the chosen ranges, ranked by distance, and split into a short premium
' list and a longer non-premium list. The range checkboxes are created in code on every request.
' This lets their posted state survive postbacks, which the search click handler relies on when it
' reads them back. Two ViewState-backed properties carry the search term and the chosen range IDs
' between postbacks.
Imports System.Xml
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Routing

Public Class display_search
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Backed by ViewState so the value survives postbacks; an unset entry reads as an empty string
    ''' rather than Nothing. On first load it holds the value taken from session, and after a search
    ''' it holds the trimmed postcode.
    ''' </summary>
    Public Property current_fad_search_term() As String
        Get
            If ViewState("current_fad_search_term") Is Nothing Then
                Return String.Empty
            Else
                Return DirectCast(ViewState("current_fad_search_term"), String)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("current_fad_search_term") = Value
        End Set
    End Property

    ''' <summary>
    ''' Comma-separated range IDs from the last valid search, for example "4,9,12", stored in
    ''' ViewState; an unset entry reads as an empty string.
    ''' </summary>
    Public Property final_search_ranges_csv() As String
        Get
            If ViewState("final_search_ranges_csv") Is Nothing Then
                Return String.Empty
            Else
                Return DirectCast(ViewState("final_search_ranges_csv"), String)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("final_search_ranges_csv") = Value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Panel visibility is only reset on first display. On postbacks the click handlers decide
        ' which panels show.
        If Not IsPostBack Then
            ' Set NAV
            Dim nav_controller As New events_controller
            nav_controller.set_nav_selection("our_collections", e)

            ' Context
            Dim current As HttpContext = HttpContext.Current

            ' The session value is read once and then cleared, so it only pre-selects checkboxes
            ' on this first visit and not on later ones.
            current_fad_search_term = Session("fad_search_term")
            Session("fad_search_term") = String.Empty

            ph_search_title.Visible = True
            ph_search_form.Visible = True
            ph_no_criteria_selected.Visible = False
            ph_search_results_title.Visible = False
            ph_search_results.Visible = False
            ph_premium_results.Visible = False
            ph_non_premium_results.Visible = False
            ph_no_results.Visible = False
        End If

        ' Runs on postbacks too. The dynamic checkboxes must exist again before posted values are
        ' applied and the click handler reads them; otherwise every box would come back unchecked.
        populate_checkboxes()
    End Sub

    ''' <summary>
    ''' Binds the repeater to the active public collections. Each bound item then builds its own
    ''' range checkboxes in rpt_collections_ItemDataBound.
    ''' </summary>
    Public Sub populate_checkboxes()
        Dim c_collection As coll_collection = New coll_collection
        c_collection.get_active_public_coll_collections_for_website()

        rpt_collections.DataSource = c_collection
        rpt_collections.DataBind()
    End Sub

    ''' <summary>
    ''' For each collection, adds one checkbox per active range into the item's div_panel_content
    ''' container. Each checkbox is wrapped in its own div.
    ''' </summary>
    Private Sub rpt_collections_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_collections.ItemDataBound
        Dim c_coll As coll = e.Item.DataItem

        Dim lbl_collection_name As Label = e.Item.FindControl("lbl_collection_name")
        lbl_collection_name.Text = c_coll.collection_name

        Dim c_ranges As range_collection = New range_collection
        c_ranges.get_active_current_ranges_by_collection_id(c_coll.ID, 0, 0)

        Dim div_panel_content As HtmlGenericControl = e.Item.FindControl("div_panel_content")

        For Each c_range As range In c_ranges
            Dim cb_new As New CheckBox()
            ' The ID must stay "range_cb_" plus the range ID. The search handler strips this
            ' prefix to recover the numeric ID, and a stable ID lets ASP.NET restore the checked
            ' state on postback.
            cb_new.ID = "range_cb_" & c_range.ID
            cb_new.Text = c_range.range_name
            cb_new.TextAlign = TextAlign.Right

            ' Pre-ticking is limited to first load, so on postback it does not override what the
            ' user has since changed.
            If Not IsPostBack Then
                ' Both sides are wrapped in commas so that only whole IDs match. For example, with
                ' the list "3,12", range 2 checks ",3,12," for ",2," and finds nothing, even
                ' though "12" contains "2".
                If InStr("," & current_fad_search_term & ",", "," & c_range.ID & ",") Then
                    cb_new.Checked = True
                End If
            End If

            Dim div_new = New HtmlGenericControl("div")
            div_new.ID = "range_div_" & c_range.ID
            div_new.Attributes("class") = "search_option"

            div_new.Controls.Add(cb_new)
            div_panel_content.Controls.Add(div_new)
        Next
    End Sub

    ''' <summary>
    ''' Collects the ticked ranges, geocodes the postcode, scores and ranks retailers, and fills the
    ''' premium and non-premium repeaters. It then switches the page from the form view to the
    ''' results view.
    ''' </summary>
    Private Sub btn_display_search_Click(sender As Object, e As EventArgs) Handles btn_display_search.Click
        ' Get ranges
        Dim selected_range_ids As String = String.Empty
        Dim selected_range_names As String = String.Empty
        For Each collection As RepeaterItem In rpt_collections.Items
            ' Header, footer and separator items have no div_panel_content container, so only data
            ' items are searched.
            If collection.ItemType = ListItemType.Item OrElse collection.ItemType = ListItemType.AlternatingItem Then
                Dim div_panel_content As HtmlGenericControl = collection.FindControl("div_panel_content")

                For Each ctl As Control In div_panel_content.Controls
                    ' ctl is div
                    For Each ctl_cb As CheckBox In ctl.Controls
                        ' ctl_cb is checkbox

                        If ctl_cb.Checked Then
                            ' Removing the prefix leaves the range ID text, which is converted to
                            ' Integer by implicit conversion.
                            Dim range_id As Integer = ctl_cb.ID.Replace("range_cb_", "")

                            ' A separator is added only once something is already present, so the
                            ' ID list reads "4,9,12" with no leading comma. The names list uses ",
                            ' " in the same way.
                            If selected_range_ids.Trim.Length <> 0 Then
                                selected_range_ids &= ","
                            End If

                            selected_range_ids &= range_id

                            If selected_range_names.Trim.Length <> 0 Then
                                selected_range_names &= ", "
                            End If

                            selected_range_names &= ctl_cb.Text
                        End If
                    Next
                Next
            End If
        Next


        ' A search needs both a postcode and at least one ticked range. If either is missing, the
        ' warning panel is shown and the form stays visible.
        If tb_display_search_postcode.Text.Trim.Length = 0 Or selected_range_ids.Trim.Length = 0 Then
            ph_no_criteria_selected.Visible = True
        Else
            current_fad_search_term = tb_display_search_postcode.Text.Trim
            final_search_ranges_csv = selected_range_ids

            ' Session
            ' --------------------------------------------------------------------------------------------------------
            Dim retailer_display_count_minimum_display As Integer = 3 ' Take max of 3 results
            ' These values cap the lists: premium results take up to 3 within 75 miles, and
            ' non-premium results take up to 6 within 50 miles.
            Dim retailer_display_count_minimum_nondisplay As Integer = 6 ' Take max of 6 results
            Dim max_distance_display As Integer = 75 ' miles
            Dim max_distance_nondisplay As Integer = 50 ' miles

            ' Presets
            ' --------------------------------------------------------------------------------------------------------
            ph_premium_results.Visible = False
            ph_non_premium_results.Visible = False
            ph_no_results.Visible = False

            Dim err_msg As String = String.Empty
            Dim display_postcode_or_error As Boolean = False

            ' Get lat/long
            ' --------------------------------------------------------------------------------------------------------
            Dim address_to_lookup_encoded As String = Server.UrlEncode(current_fad_search_term & ",UK")

            Dim xmlDoc As XmlDocument = New XmlDocument
            ' Loads the geocoding response synchronously from the URL in AppSettings. The address
            ' is URL-encoded with ",UK" appended. A network or parse failure raises an exception
            ' here, which this method does not catch.
            xmlDoc.Load(ConfigurationManager.AppSettings("google:GeocodeXmlUrl") & "?address=" & address_to_lookup_encoded & "&key=YOUR_GOOGLE_MAPS_API_KEY")
            Dim nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes("/GeocodeResponse")

            Dim lookup_status As String = String.Empty
            For Each node As XmlNode In nodes
                ' If several GeocodeResponse nodes exist, the last one's status wins; a missing
                ' root leaves the status empty.
                lookup_status = node.SelectSingleNode("status").InnerText
            Next

            ' Any status other than "OK" skips the retailer search and leads to the no-results
            ' panel.
            If lookup_status = "OK" Then
                Dim location_nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes("/GeocodeResponse/result/geometry/location")

                Dim lat As Nullable(Of Decimal) = Nothing
                Dim lng As Nullable(Of Decimal) = Nothing

                ' When the service returns several matches, each one overwrites lat and lng, so
                ' the last location is the one used.
                For Each node As XmlNode In location_nodes
                    lat = XmlConvert.ToDecimal(node.SelectSingleNode("lat").InnerText.Trim)
                    lng = XmlConvert.ToDecimal(node.SelectSingleNode("lng").InnerText.Trim)
                Next

                If Not IsNothing(lat) And Not IsNothing(lng) Then
                    ' --------------------------------------------------------------------------------------------------------
                    ' Get searchable retailers
                    ' --------------------------------------------------------------------------------------------------------
                    Dim c_retailers As New retailer_collection
                    ' Starts from every searchable retailer; the range filter is applied below.
                    Dim dt_retailers As DataTable = c_retailers.get_all_searchable_retailer_collection_dt(0)


                    ' Work out range match count & names
                    ' --------------------------------------------------------------------------------------------------------
                    Dim dc_tmp_1 As New DataColumn
                    dc_tmp_1.ColumnName = "range_match_count"
                    dc_tmp_1.DataType = GetType(Int16)
                    dc_tmp_1.DefaultValue = 0
                    ' The defaults give every row a starting count of 0 and empty names, so the +=
                    ' and &= below can accumulate directly.
                    dt_retailers.Columns.Add(dc_tmp_1)

                    Dim dc_tmp_2 As New DataColumn
                    dc_tmp_2.ColumnName = "range_match_names"
                    dc_tmp_2.DataType = GetType(String)
                    dc_tmp_2.DefaultValue = ""
                    dt_retailers.Columns.Add(dc_tmp_2)

                    For Each dr_tmp As DataRow In dt_retailers.Rows
                        Dim c_displays As New retailer_display_collection
                        ' Looks up this retailer's active displays among the selected range IDs.
                        ' Each returned display adds one match and appends its range name,
                        ' comma-joined without spaces.
                        c_displays.get_active_retailer_displays_by_retailer_id_range_id_csv(dr_tmp("id"), selected_range_ids)

                        For Each c_display As retailer_display In c_displays
                            dr_tmp("range_match_count") += 1

                            If dr_tmp("range_match_names").ToString.Trim.Length <> 0 Then
                                dr_tmp("range_match_names") &= ","
                            End If
                            dr_tmp("range_match_names") &= c_display.range_name
                        Next
                    Next

                    ' Retailers stocking none of the chosen ranges are marked deleted.
                    ' AcceptChanges then removes them from Rows, so the distance, sort and
                    ' selection steps never see them.
                    For Each dr_tmp As DataRow In dt_retailers.Rows
                        If dr_tmp("range_match_count") = 0 Then
                            dr_tmp.Delete()
                        End If
                    Next
                    dt_retailers.AcceptChanges()


                    ' Distance
                    ' --------------------------------------------------------------------------------------------------------
                    For Each dr_tmp As DataRow In dt_retailers.Rows
                        Dim dist As Nullable(Of Double) = Nothing

                        ' "M" matches neither conversion branch in distance, so the result stays
                        ' in miles, the same unit as the mile limits above.
                        dist = distance(lat, lng, dr_tmp("latitude"), dr_tmp("longitude"), "M")

                        If Not IsNothing(dist) Then
                            dr_tmp("distance") = dist
                        End If
                    Next

                    ' Sort
                    ' --------------------------------------------------------------------------------------------------------
                    dt_retailers.DefaultView.Sort = "distance ASC, range_match_count DESC"
                    dt_retailers = dt_retailers.DefaultView.ToTable


                    ' To display
                    ' --------------------------------------------------------------------------------------------------------
                    Dim results_counter_p As Integer = 0
                    Dim results_counter_np As Integer = 0

                    ' Clone copies only the schema; ImportRow then copies each chosen row into it.
                    Dim dt_retailers_p As DataTable = dt_retailers.Clone
                    For Each dr_tmp As DataRow In dt_retailers.Rows
                        ' Premium retailers within 75 miles are taken in distance order. The loop
                        ' stops as soon as the third is added, so further rows are not scanned.
                        If dr_tmp("sydavia_premium") = 1 And dr_tmp("distance") <= max_distance_display Then
                            dt_retailers_p.ImportRow(dr_tmp)
                            results_counter_p += 1
                        End If

                        If results_counter_p = retailer_display_count_minimum_display Then
                            Exit For
                        End If
                    Next

                    If results_counter_p > 0 Then
                        rpt_search_results_premium.DataSource = dt_retailers_p
                        rpt_search_results_premium.DataBind()

                        ph_premium_results.Visible = True
                    End If

                    Dim dt_retailers_np As DataTable = dt_retailers.Clone
                    For Each dr_tmp As DataRow In dt_retailers.Rows
                        ' Non-premium retailers must be within 50 miles and have a display_count
                        ' of at least 2. Up to 6 are taken, stopping at the sixth.
                        If dr_tmp("sydavia_premium") = 0 And dr_tmp("distance") <= max_distance_nondisplay And dr_tmp("display_count") >= 2 Then
                            dt_retailers_np.ImportRow(dr_tmp)
                            results_counter_np += 1
                        End If

                        If results_counter_np = retailer_display_count_minimum_nondisplay Then
                            Exit For
                        End If
                    Next

                    If results_counter_np > 0 Then
                        rpt_search_results_non_premium.DataSource = dt_retailers_np
                        rpt_search_results_non_premium.DataBind()

                        ph_non_premium_results.Visible = True
                    End If

                    ' --------------------------------------------------------------------------------------------------------
                Else
                    ' Couldn't lookup 
                    display_postcode_or_error = True
                End If
                ' --------------------------------------------------------------------------------------------------------
            Else
                ' Couldn't lookup 
                display_postcode_or_error = True
            End If

            ' The form is hidden and the results area shown whether or not the geocode succeeded.
            ph_search_title.Visible = False
            ph_search_form.Visible = False
            ph_search_results_title.Visible = True
            ph_search_results.Visible = True

            ' Covers failed lookups as well as searches where neither list found anyone.
            If Not ph_premium_results.Visible And Not ph_non_premium_results.Visible Then
                ph_no_results.Visible = True
            End If
            ' --------------------------------------------------------------------------------------------------------

            lbl_search_term_1.Text = String.Empty
            lbl_search_term_2.Text = String.Empty

            Dim search_term_copy As String = selected_range_names

            ' The last comma is turned into " or ", so ticked names read like "Oak, Pine or Ash".
            ' A single name has no comma and is left as it is.
            Dim lastIndex As Integer = search_term_copy.LastIndexOf(",")
            If lastIndex >= 0 Then
                search_term_copy = search_term_copy.Substring(0, lastIndex) & " or " & search_term_copy.Substring(lastIndex + 1)
            End If

            search_term_copy = Replace(search_term_copy, ",", ", ")

            lbl_search_term_1.Text = search_term_copy
            lbl_search_term_2.Text = current_fad_search_term
        End If
    End Sub

    ''' <summary>
    ''' Returns to the form view. The checkboxes are rebuilt by Page_Load and keep their posted
    ''' ticks, so a new search can start from the previous selection.
    ''' </summary>
    Private Sub lb_search_again_Click(sender As Object, e As EventArgs) Handles lb_search_again.Click
        ph_search_title.Visible = True
        ph_search_form.Visible = True
        ph_no_criteria_selected.Visible = False
        ph_search_results_title.Visible = False
        ph_search_results.Visible = False
        ph_premium_results.Visible = False
        ph_non_premium_results.Visible = False
        ph_no_results.Visible = False
    End Sub

    ''' <summary>
    ''' Fills one premium result row from its DataRowView and builds the retailer link from the
    ''' "RetailerRoute" route.
    ''' </summary>
    Private Sub rpt_search_results_premium_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_search_results_premium.ItemDataBound
        Dim gt As New general_tools

        Dim drv As System.Data.DataRowView
        drv = e.Item.DataItem

        Dim r_name As String = String.Empty
        ' A blank trading name falls back to the registered name, which is used for both the link
        ' text and the route.
        If drv("trading_name") = String.Empty Then
            r_name = drv("name")
        Else
            r_name = drv("trading_name")
        End If

        Dim hyp_retailer As System.Web.UI.WebControls.HyperLink = e.Item.FindControl("hyp_retailer")

        ' The display name goes through route_safe, and the retailer ID is added to form the route
        ' values. Both hyperlinks point to the same generated path.
        Dim route_parameters As New RouteValueDictionary(New With {.retailer_name = gt.route_safe(r_name), .retailer_id = drv("id")})
        Dim path As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "RetailerRoute", route_parameters)

        hyp_retailer.Text = Server.HtmlEncode(r_name)
        hyp_retailer.NavigateUrl = path.VirtualPath

        Dim hyp_go_to_retailer As System.Web.UI.WebControls.HyperLink = e.Item.FindControl("hyp_go_to_retailer")
        hyp_go_to_retailer.NavigateUrl = path.VirtualPath

        Dim img_retailer_premium As System.Web.UI.WebControls.Image = e.Item.FindControl("img_retailer_premium")
        If CInt(drv("sydavia_premium")) = 1 Then
            img_retailer_premium.ImageUrl = "~/images/sydavia_premium_logo.png"
            img_retailer_premium.Visible = True
        Else
            img_retailer_premium.Visible = False
        End If

        Dim lbl_retailer_distance As System.Web.UI.WebControls.Label = e.Item.FindControl("lbl_retailer_distance")
        ' Shows the distance in miles rounded to one decimal place, for example 12.347 shown as
        ' 12.3.
        lbl_retailer_distance.Text = Math.Round(CDec(drv("distance")), 1)

        Dim bl_matching_ranges As System.Web.UI.WebControls.BulletedList = e.Item.FindControl("bl_matching_ranges")
        ' range_match_names was comma-joined during the search, so splitting it gives one bullet
        ' per matching range.
        For Each rm_name As String In drv("range_match_names").ToString.Trim.Split(",")
            Dim l_item As New System.Web.UI.WebControls.ListItem
            l_item.Text = rm_name
            bl_matching_ranges.Items.Add(l_item)
        Next

        ' A Literal renders its text as raw HTML, so each address part is HTML-encoded before the
        ' "<br>" separators are added.
        Dim lit_retailer_full_address As System.Web.UI.WebControls.Literal = e.Item.FindControl("lit_retailer_full_address")
        Dim r_address As String = String.Empty

        If drv("address_1").ToString.Trim.Length <> 0 Then
            r_address = r_address & Server.HtmlEncode(drv("address_1").ToString.Trim) & "<br>"
        End If

        If drv("address_2").ToString.Trim.Length <> 0 Then
            r_address = r_address & Server.HtmlEncode(drv("address_2").ToString.Trim) & "<br>"
        End If

        If drv("address_3").ToString.Trim.Length <> 0 Then
            r_address = r_address & Server.HtmlEncode(drv("address_3").ToString.Trim) & "<br>"
        End If

        If drv("address_4").ToString.Trim.Length <> 0 Then
            r_address = r_address & Server.HtmlEncode(drv("address_4").ToString.Trim) & "<br>"
        End If

        If drv("postcode").ToString.Trim.Length <> 0 Then
            r_address = r_address & Server.HtmlEncode(drv("postcode").ToString.Trim)
        End If

        ' If r_address ends with "<br>" then remove it
        If Right(r_address, 4) = "<br>" Then
            r_address = Left(r_address, r_address.Length - 4)
        End If


        lit_retailer_full_address.Text = r_address

        Dim lbl_retailer_telephone As System.Web.UI.WebControls.Label = e.Item.FindControl("lbl_retailer_telephone")
        lbl_retailer_telephone.Text = drv("telephone").ToString.Trim
    End Sub

    ''' <summary>
    ''' Same layout as the premium row handler, without the premium badge image.
    ''' </summary>
    Private Sub rpt_search_results_non_premium_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_search_results_non_premium.ItemDataBound
        Dim gt As New general_tools

        Dim drv As System.Data.DataRowView
        drv = e.Item.DataItem

        Dim r_name As String = String.Empty
        ' A blank trading name falls back to the registered name.
        If drv("trading_name") = String.Empty Then
            r_name = drv("name")
        Else
            r_name = drv("trading_name")
        End If

        Dim hyp_retailer As System.Web.UI.WebControls.HyperLink = e.Item.FindControl("hyp_retailer")

        Dim route_parameters As New RouteValueDictionary(New With {.retailer_name = gt.route_safe(r_name), .retailer_id = drv("id")})
        Dim path As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "RetailerRoute", route_parameters)

        hyp_retailer.Text = Server.HtmlEncode(r_name)
        hyp_retailer.NavigateUrl = path.VirtualPath

        Dim hyp_go_to_retailer As System.Web.UI.WebControls.HyperLink = e.Item.FindControl("hyp_go_to_retailer")
        hyp_go_to_retailer.NavigateUrl = path.VirtualPath

        Dim lbl_retailer_distance As System.Web.UI.WebControls.Label = e.Item.FindControl("lbl_retailer_distance")
        ' Distance in miles, rounded to one decimal place.
        lbl_retailer_distance.Text = Math.Round(CDec(drv("distance")), 1)

        Dim bl_matching_ranges As System.Web.UI.WebControls.BulletedList = e.Item.FindControl("bl_matching_ranges")
        ' One bullet per comma-separated matching range name.
        For Each rm_name As String In drv("range_match_names").ToString.Trim.Split(",")
            Dim l_item As New System.Web.UI.WebControls.ListItem
            l_item.Text = rm_name
            bl_matching_ranges.Items.Add(l_item)
        Next

        Dim lit_retailer_full_address As System.Web.UI.WebControls.Literal = e.Item.FindControl("lit_retailer_full_address")
        Dim r_address As String = String.Empty

        ' Each part is encoded before being joined with "<br>", because the Literal outputs its
        ' text unescaped.
        If drv("address_1").ToString.Trim.Length <> 0 Then
            r_address = r_address & Server.HtmlEncode(drv("address_1").ToString.Trim) & "<br>"
        End If

        If drv("address_2").ToString.Trim.Length <> 0 Then
            r_address = r_address & Server.HtmlEncode(drv("address_2").ToString.Trim) & "<br>"
        End If

        If drv("address_3").ToString.Trim.Length <> 0 Then
            r_address = r_address & Server.HtmlEncode(drv("address_3").ToString.Trim) & "<br>"
        End If

        If drv("address_4").ToString.Trim.Length <> 0 Then
            r_address = r_address & Server.HtmlEncode(drv("address_4").ToString.Trim) & "<br>"
        End If

        If drv("postcode").ToString.Trim.Length <> 0 Then
            r_address = r_address & Server.HtmlEncode(drv("postcode").ToString.Trim)
        End If

        ' If r_address ends with "<br>" then remove it
        If Right(r_address, 4) = "<br>" Then
            r_address = Left(r_address, r_address.Length - 4)
        End If

        lit_retailer_full_address.Text = r_address

        Dim lbl_retailer_telephone As System.Web.UI.WebControls.Label = e.Item.FindControl("lbl_retailer_telephone")
        lbl_retailer_telephone.Text = drv("telephone").ToString.Trim
    End Sub

    ''' <summary>
    ''' Great-circle distance by the spherical law of cosines. The central angle in degrees is
    ''' multiplied by 60 nautical miles per degree and then by 1.1515 to give statute miles. "K"
    ''' converts to kilometres, "N" to nautical miles, and any other unit leaves miles. Example:
    ''' points one degree of latitude apart on the same meridian give 1 × 60 × 1.1515 ≈ 69.09 miles.
    ''' </summary>
    Public Function distance(ByVal lat1 As Double, ByVal lon1 As Double, ByVal lat2 As Double, ByVal lon2 As Double, ByVal unit As Char) As Double
        Dim dist As Double = 0D

        Dim theta As Double = lon1 - lon2
        dist = Math.Sin(deg2rad(lat1)) * Math.Sin(deg2rad(lat2)) + Math.Cos(deg2rad(lat1)) * Math.Cos(deg2rad(lat2)) * Math.Cos(deg2rad(theta))
        ' Rounding can push the cosine slightly outside [-1, 1], for example at identical points,
        ' where Acos would return NaN. Clamping keeps the result at 0 or pi instead.
        dist = Math.Acos(Math.Max(-1.0, Math.Min(1.0, dist)))
        dist = rad2deg(dist)
        dist = dist * 60D * 1.1515

        If unit = "K" Then
            dist = dist * 1.609344
        ElseIf unit = "N" Then
            dist = dist * 0.8684
        End If

        Return (dist)
    End Function


    ''' <summary>
    ''' Converts degrees to radians for the Math trigonometric functions, for example 180 to pi.
    ''' </summary>
    Private Function deg2rad(ByVal deg As Double) As Double
        Return (deg * Math.PI / 180.0)
    End Function


    ''' <summary>
    ''' Converts the central angle back to degrees so the 60-per-degree factor in distance applies.
    ''' </summary>
    Private Function rad2deg(ByVal rad As Double) As Double
        Return (rad / Math.PI * 180.0)
    End Function
End Class
