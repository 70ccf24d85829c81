''' <summary>
''' The retailer finder, a retailer's page and the display search. Places are those the
''' geocoding stand-in knows (stubs/WebServices/places.txt). The retailers and collections a test
''' writes are made inactive when it ends, so that later runs near the same places start clean.
''' </summary>
Partial Public Class PublicRetailersFormsTests
    Implements IDisposable

    ''' <summary>
    ''' Coordinates for the retailers the tests write. The finder and display searches look near
    ''' Harrogate and York, and retailers placed in Edinburgh are expected to stay out of those
    ''' results.
    ''' </summary>
    Private Const HarrogateLat = 53.9921, HarrogateLng = -1.5418, YorkLat = 53.96, YorkLng = -1.0873
    Private Const EdinburghLat = 55.9533, EdinburghLng = -3.1883
    ''' <summary>
    ''' Ids of the retailers and collections this instance inserts through AddRetailer and AddRange.
    ''' xUnit builds a fresh instance for each test and calls Dispose after it, so each list holds
    ''' only one test's rows.
    ''' </summary>
    Private ReadOnly retailers As New List(Of Long), collections As New List(Of Long)

    ''' <summary>
    ''' Rows are switched off rather than deleted, so the displays, ranges, products, news and
    ''' projects that refer to them stay in place. Rows added by AddDisplays are not tracked here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each id In retailers
            Db.Exec("UPDATE retailers SET active = 0 WHERE id = @p0", id)
        Next
        For Each id In collections
            Db.Exec("UPDATE collections SET active = 0 WHERE id = @p0", id)
        Next
    End Sub

    Private Function AddRetailer(name As String, lat As Double, lng As Double, Optional premium As Integer = 0) As Long
        Dim id = Db.Exec("INSERT INTO retailers (name, trading_name, address_1, address_3, postcode, telephone, email, description, opening_hours_Mon, sydavia_premium, fifty_percent_displays, sydavia_retailer, latitude, longitude, active) " &
                         "VALUES (@p0, @p0, '1 Station Road', 'Harrogate', 'HG1 1AA', '01423 500500', 'shop@example.com', 'A fine showroom.', '9am to 5pm', @p1, @p1, 1, @p2, @p3, 1)", name, premium, lat, lng)
        ' Recording the id straight after the insert means Dispose deactivates the retailer even
        ' when a later assertion fails.
        retailers.Add(id)
        Return id
    End Function

    ''' <summary>A public range in a Sydavia collection with two finishes: the range id, then its two product ids.</summary>
    Private Function AddRange(name As String) As Long()
        ' The collection is public and shown on the site, so its range can appear in searches and
        ' on retailer pages. It is tracked so Dispose can switch it off.
        Dim coll = Db.Exec("INSERT INTO collections (collection_name, collection_full_name, public_item, display_on_sydavia_site, active) VALUES (@p0, @p0, 1, 1, 1)", name)
        collections.Add(coll)
        ' Ties the collection to product family 20, the same family AddDocument uses.
        Db.Exec("INSERT INTO product_family_collections (product_family_id, collection_id, active) VALUES (20, @p0, 1)", coll)
        ' Every range this helper makes has code 'RT'. Only the name, from Db.Unique, tells them
        ' apart.
        Dim range = Db.Exec("INSERT INTO ranges (range_name, range_code, collection_id, public_item, active) VALUES (@p0, 'RT', @p1, 1, 1)", name, coll)
        ' The inner Exec inserts a new finish whose name and code are both the argument. The outer
        ' Exec inserts a public product of this range with that finish. Each call therefore adds a
        ' fresh finish row as well as a product.
        Dim product = Function(finish As String) Db.Exec("INSERT INTO products (range_id, finish_id, public_item, active) VALUES (@p0, @p1, 1, 1)", range,
                                                         Db.Exec("INSERT INTO finishes (finish_name, finish_code, active) VALUES (@p0, @p0, 1)", finish))
        ' Index 0 is the range id, 1 the Oak product and 2 the Ash product. Tests pass (1) and (2)
        ' to AddDisplays, and use (0) in checkbox names and kitchen links.
        Return {range, product("Oak"), product("Ash")}
    End Function

    ''' <summary>
    ''' Inserts one active display row per product, and nothing when no products are given. It is
    ''' Shared because it touches neither tracking list.
    ''' </summary>
    Private Shared Sub AddDisplays(retailer As Long, ParamArray products As Long())
        For Each product In products
            Db.Exec("INSERT INTO retailer_displays (retailer_id, product_id, active) VALUES (@p0, @p1, 1)", retailer, product)
        Next
    End Sub

    <Fact>
    Public Sub Finder_lists_premium_retailers_first_and_records_the_search()
        ' The one-second margin lets a search row still match when it is stamped in the same
        ' second as start.
        Dim start = DateTime.Now.AddSeconds(-1), range = AddRange(Db.Unique("Finder range"))
        ' Unique names let the page text be checked without matching retailers left by other runs.
        Dim premium = Db.Unique("Premium showroom"), displaying = Db.Unique("Display showroom"), small = Db.Unique("Small showroom"), far = Db.Unique("Far showroom")
        ' The premium retailer sits on Harrogate itself and has no displays, so only its premium
        ' flag can bring it into the results.
        Dim premium_id = AddRetailer(premium, HarrogateLat, HarrogateLng, premium:=1)
        ' This retailer is 0.01 degrees north of Harrogate and displays both products of the
        ' range.
        AddDisplays(AddRetailer(displaying, HarrogateLat + 0.01, HarrogateLng), range(1), range(2))
        ' Same spot, but only one display. The test expects this retailer to be left out of the
        ' results.
        AddDisplays(AddRetailer(small, HarrogateLat + 0.01, HarrogateLng), range(1))
        ' Premium but in Edinburgh. This checks that premium status alone does not bring a far
        ' retailer into a Harrogate search.
        AddRetailer(far, EdinburghLat, EdinburghLng, premium:=1)
        Dim b As New Browser
        b.Get("/find-a-retailer")
        b.Post("btn_find_a_retailer", Values("tb_find_retailer", "Harrogate"))
        ' IndexOf gives -1 when a name is missing, which then fails the range checks below.
        Dim at_premium = b.Html.IndexOf(premium), at_displaying = b.Html.IndexOf(displaying)
        ' InRange(heading, 0, at_premium) proves the heading exists and comes no later than the
        ' premium name.
        Assert.InRange(b.Html.IndexOf("Sydavia Premium retailers"), 0, at_premium)
        ' The displays heading must fall between the two names, so the premium section is listed
        ' first.
        Assert.InRange(b.Html.IndexOf("Retailers with displays"), at_premium, at_displaying)
        Assert.DoesNotContain(small, b.Html)
        Assert.DoesNotContain(far, b.Html)
        ' The check is at least one rather than exactly one, because other Harrogate searches may
        ' fall inside the same time window.
        Assert.True(Db.Count("SELECT COUNT(*) FROM track_retailer_search WHERE search_term = 'Harrogate' AND tracked_timestamp >= @p0", start) >= 1)

        ' The retailer page records the position the visitor came from in the results.
        b.Referrer = b.Url.ToString
        ' The regex captures the href of the link whose text is exactly the premium name. The
        ' Referrer set just above is the results page, so the visit counts as coming from the
        ' finder.
        b.Get(Regex.Match(b.Html, $"href=""([^""]+)"">{premium}<").Groups(1).Value)
        ' The view row with referring_page = 1 holds the visitor's place in the results. Here it
        ' should start with the premium section.
        Assert.StartsWith("Premium", CStr(Db.Scalar("SELECT results_position FROM track_retailer_view WHERE retailer_id = @p0 AND referring_page = 1", premium_id)))
    End Sub

    <Fact>
    Public Sub Finder_catches_an_empty_unknown_too_wide_or_empty_area_search()
        Dim b As New Browser
        b.Get("/find-a-retailer")
        ' An empty term gives the general no-results text, not the unknown-place message.
        b.Post("btn_find_a_retailer", Values("tb_find_retailer", ""))
        Assert.Contains("No retailers found", b.Html)
        Assert.DoesNotContain("We could not find", b.Html)

        Dim unknown = Db.Unique("Nowhere")
        b.Post("btn_find_a_retailer", Values("tb_find_retailer", unknown))
        Assert.Contains($"We could not find a place called {unknown}.", b.Html)
        ' An unknown place is still tracked, and exactly once for this unique term.
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM track_retailer_search WHERE search_term = @p0", unknown))

        b.Post("btn_find_a_retailer", Values("tb_find_retailer", "France"))
        Assert.Contains("That area is too wide", b.Html)

        ' A known place with no retailer near it gets its own message naming the place.
        b.Post("btn_find_a_retailer", Values("tb_find_retailer", "Cork"))
        Assert.Contains("We could not find a retailer near Cork.", b.Html)
    End Sub

    <Fact>
    Public Sub Retailer_page_shows_contact_hours_displays_news_and_kitchens_and_records_the_view()
        Dim range_name = Db.Unique("Shown range"), name = Db.Unique("Showroom"), headline = Db.Unique("Showroom opens")
        ' The retailer is premium so the page shows the premium logo.
        Dim range = AddRange(range_name), id = AddRetailer(name, HarrogateLat, HarrogateLng, premium:=1)
        AddDisplays(id, range(1))
        ' The news item is tied to the retailer and published now, so it appears among the
        ' retailer's news.
        Db.Exec("INSERT INTO news (headline, retailer_id, display_on_sydavia_site, publish_date, active) VALUES (@p0, @p1, 1, NOW(), 1)", headline, id)
        ' The project and its product feed the other-kitchens tab. The product is the Oak finish
        ' of the range.
        Dim project = Db.Exec("INSERT INTO your_projects (project_type, retailer_id, project_date, active) VALUES (1, @p0, NOW(), 1)", id)
        Db.Exec("INSERT INTO your_project_products (your_project_id, product_id, active) VALUES (@p0, @p1, 1)", project, range(1))
        Dim b As New Browser
        ' A finder referrer is what makes the page record a view with referring_page = 1. The next
        ' test checks the case with no referrer.
        b.Referrer = "/find-a-retailer"
        ' The first path segment is not used for lookup here. The next test passes "x" there and
        ' still gets the page.
        b.Get($"/Retailers/{id}/{id}")
        ' Exact markup of the name and address block, with the address lines from AddRetailer
        ' joined by line breaks.
        Assert.Contains($"{name}</span><br />1 Station Road<br>Harrogate<br>HG1 1AA", b.Html)
        Assert.Contains("01423 500500", b.Html)
        Assert.Contains("9am to 5pm", b.Html)
        Assert.Contains("A fine showroom.", b.Html)
        Assert.Contains("sydavia_premium_logo.png", b.Html)
        Assert.Matches($"href=""/News/[^""]*/\d+"">{headline}<", b.Html)
        ' The span id checks the company name lands in the other-kitchens label.
        Assert.Contains($"Other kitchens by <span id=""ctl00_main_content_lbl_other_kitchens_company_name"">{name}", b.Html)
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM track_retailer_view WHERE retailer_id = @p0 AND referring_page = 1", id))

        b.Referrer = b.Url.ToString
        ' Posting with no button and an __EVENTTARGET of the tab list's client name, argument 1,
        ' is the postback that switches tabs. NameOf_ supplies that name from the current page.
        b.Post(Nothing, Values("__EVENTTARGET", b.NameOf_("bl_info_tabs"), "__EVENTARGUMENT", "1"))
        ' The kitchen link ends in the range id and reads as the range name followed by the
        ' finish.
        Assert.Matches($"href=""/OurKitchens/[^""]*/{range(0)}"">{range_name} Oak<", b.Html)
        b.Post("lb_email_this_retailer")
        ' The email link adds one tracking row for this retailer.
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM track_email_retailer WHERE retailer_id = @p0", id))
        ' Still one view in total: the tab and email postbacks record no further views.
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM track_retailer_view WHERE retailer_id = @p0", id))
    End Sub

    <Fact>
    Public Sub Retailer_page_records_no_view_without_a_known_referrer_and_turns_away_other_retailers()
        ' premium defaults to 0, so this retailer is a plain one.
        Dim id = AddRetailer(Db.Unique("Quiet showroom"), HarrogateLat, HarrogateLng)
        Dim b As New Browser
        ' No Referrer is set, so the page is shown but no view is stored.
        b.Get($"/Retailers/x/{id}")
        Assert.Contains("1 Station Road", b.Html)
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM track_retailer_view WHERE retailer_id = @p0", id))

        ' With sydavia_retailer cleared the page redirects instead of showing the retailer.
        Db.Exec("UPDATE retailers SET sydavia_retailer = 0 WHERE id = @p0", id)
        b.Get($"/Retailers/x/{id}")
        Assert.Equal("/WhySydavia", b.Url.AbsolutePath)
        ' A non-numeric id takes the same redirect.
        b.Get("/Retailers/x/none")
        Assert.Equal("/WhySydavia", b.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub Display_search_lists_retailers_displaying_the_ticked_ranges_near_the_postcode()
        Dim wanted_name = Db.Unique("Wanted range")
        Dim wanted = AddRange(wanted_name), other = AddRange(Db.Unique("Other range"))
        Dim premium = Db.Unique("Premium display"), displaying = Db.Unique("Displaying"), other_only = Db.Unique("Other display"), far = Db.Unique("Far display")
        ' Unlike the finder, a single display of a ticked range is enough to list this retailer.
        AddDisplays(AddRetailer(premium, YorkLat + 0.01, YorkLng, premium:=1), wanted(1))
        ' This retailer is a little farther north than the premium one and shows both products of
        ' the wanted range.
        AddDisplays(AddRetailer(displaying, YorkLat + 0.02, YorkLng), wanted(1), wanted(2))
        ' Near York but displaying only the other range, so it must not be listed.
        AddDisplays(AddRetailer(other_only, YorkLat + 0.01, YorkLng), other(1), other(2))
        ' Displays the wanted range and is premium, but in Edinburgh, so distance must still
        ' exclude it.
        AddDisplays(AddRetailer(far, EdinburghLat, EdinburghLng, premium:=1), wanted(1))
        Dim b As New Browser
        b.Get("/DisplaySearch")
        ' A ticked range arrives as a checkbox named range_cb_ plus the range id, with the
        ' browser's value "on".
        b.Post("btn_display_search", Values("tb_display_search_postcode", "YO1 7HH", $"range_cb_{wanted(0)}", "on"))
        ' The heading repeats the ticked range name and then the postcode.
        Assert.Contains($"{wanted_name}</span> near <span id=""ctl00_main_content_lbl_search_term_2"">YO1 7HH", b.Html)
        Dim at_premium = b.Html.IndexOf(premium), at_displaying = b.Html.IndexOf(displaying)
        Assert.InRange(b.Html.IndexOf("Sydavia Premium retailers"), 0, at_premium)
        Assert.InRange(b.Html.IndexOf("Retailers with displays"), at_premium, at_displaying)
        ' Searching only from the displaying retailer onward shows the range is listed under that
        ' retailer.
        Assert.Contains($"<li>{wanted_name}</li>", b.Html.Substring(at_displaying))
        Assert.DoesNotContain(other_only, b.Html)
        Assert.DoesNotContain(far, b.Html)
    End Sub

    <Fact>
    Public Sub Display_search_asks_for_criteria_and_reports_an_unknown_postcode()
        Dim range = AddRange(Db.Unique("Any range"))
        Dim b As New Browser
        b.Get("/DisplaySearch")
        ' A postcode with no range ticked gives the criteria prompt, not a search.
        b.Post("btn_display_search", Values("tb_display_search_postcode", "YO1 7HH"))
        Assert.Contains("Please enter a postcode and choose at least one range.", b.Html)
        b.Post("btn_display_search", Values("tb_display_search_postcode", "ZZ9 9ZZ", $"range_cb_{range(0)}", "on"))
        Assert.Contains("No retailers display those ranges near that postcode.", b.Html)
    End Sub

    <Fact>
    Public Sub Brochure_confirmations_nearest_retailer_link_searches_the_finder_for_the_postcode()
        Dim near = Db.Unique("Leeds showroom")
        ' The retailer is placed in Leeds, near the LS1 4AP postcode used below.
        AddRetailer(near, 53.796, -1.5479, premium:=1)
        Dim form = BrochureForm(Db.Unique("Nearest")), b As New Browser
        ' The postcode is overwritten so the nearest-retailer search runs on this postcode and not
        ' the form's default.
        form("tb_postcode") = "LS1 4AP"
        b.Get("/Literature")
        b.Post("btn_submit", form)
        ' The confirmation's link posts back and lands on finder results for the submitted
        ' postcode.
        b.Post("lb_nearest_retailer")
        Assert.Contains(near, b.Html)
    End Sub
End Class
