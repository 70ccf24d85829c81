''' <summary>
''' The public home page, collections, range pages, range search and the static pages, on
''' catalogue rows the tests write (range 184 is the one the /gresham route fixes).
''' </summary>
Public Class PublicCatalogueTests

    ''' <summary>A name without spaces, so its route-safe and short forms are itself (lower-cased).</summary>
    Private Shared Function Word(prefix As String) As String
        ' Guid format "N" gives lower-case hex with no hyphens, so Word("Coll") yields something
        ' like Coll3f9a1c07, and lower-casing changes only the prefix's capital.
        Return prefix & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    Private Shared Function NewCollection(name As String, Optional isPublic As Integer = 1) As Long
        ' The name fills both name columns and isPublic sets public_item, so passing 0 gives a
        ' collection the public pages must hide.
        Return Db.Exec("INSERT INTO collections (collection_name, collection_full_name, description, image_filename, public_item, display_on_sydavia_site, display_in_caption, active) VALUES (@p0, @p0, @p1, '0', @p2, 1, 1, 1)", name, "About " & name, isPublic)
    End Function

    Private Shared Function NewRange(name As String, collectionId As Long, Optional isPublic As Integer = 1) As Long
        ' Every range gets range_code 'RC', which is why the search and range pages show names as
        ' "Name (RC)".
        Return Db.Exec("INSERT INTO ranges (range_name, range_code, SEO_phrase, collection_id, public_item, active) VALUES (@p0, 'RC', @p0, @p1, @p2, 1)", name, collectionId, isPublic)
    End Function

    Private Shared Function NewFinishType(name As String) As Long
        ' The description "About name" is what the range page shows under the finish type heading.
        Return Db.Exec("INSERT INTO finish_types (name, description, SEO_phrase, include_in_name, public_item, display_on_site, active) VALUES (@p0, @p1, @p0, 1, 1, 1, 1)", name, "About " & name)
    End Function

    Private Shared Function NewFeature(name As String) As Long
        ' Only displayed features appear on the range page and in the search form.
        Return Db.Exec("INSERT INTO features (name, display_on_sydavia_site, active) VALUES (@p0, 1, 1)", name)
    End Function

    ''' <summary>A public product of the range in a new public finish (shown on the range's tab).</summary>
    Private Shared Function NewProduct(rangeId As Long, finishTypeId As Long, finishName As String, Optional seasonal As Integer = 0) As Long
        ' A new finish per product keeps each product's finish name distinct on the range's tab.
        Dim finish = Db.Exec("INSERT INTO finishes (finish_name, SEO_phrase, finish_type_id, display_on_tab, public_item, active) VALUES (@p0, @p0, @p1, 1, 1, 1)", finishName, finishTypeId)
        ' seasonal_finish 1 marks the finish that the range page lists before its finish type
        ' heading.
        Return Db.Exec("INSERT INTO products (range_id, finish_id, stock, seasonal_finish, public_item, active) VALUES (@p0, @p1, 1, @p2, 1, 1)", rangeId, finish, seasonal)
    End Function

    ''' <summary>Where the first link with the text (or the inner markup pattern) in the html (or the page) points, as a site path.</summary>
    Private Shared Function Target(b As Browser, text As String, Optional html As String = Nothing, Optional inner As String = Nothing) As String
        ' The anchor's whole content must be the escaped text, or the raw inner pattern when one
        ' is given, as for an image link; with no match the group value is empty.
        Dim href = Regex.Match(If(html, b.Html), "<a [^>]*href=""([^""]*)""[^>]*>" & If(inner, Regex.Escape(text)) & "</a>").Groups(1).Value
        ' The href is HTML-decoded and resolved against the page's own URL, so a relative or
        ' absolute link both come back as a path such as "/RangeSearch"; an empty href resolves to
        ' the current page's path.
        Return New Uri(b.Url, WebUtility.HtmlDecode(href)).AbsolutePath
    End Function

    ''' <summary>
    ''' The path the request finally ended on, which the tests compare with "/" to see that a range
    ''' page sent the visitor to the root.
    ''' </summary>
    Private Shared Function Redirected(path As String) As String
        Dim b As New Browser
        b.Get(path)
        Return b.Url.AbsolutePath
    End Function

    <Fact>
    Public Sub Home_page_shows_the_carousel_and_the_three_latest_kitchens_and_news_stories()
        ' A carousel image names its library image by id, as the home managers write it.
        Dim file = CStr(Random.Shared.Next(100000000, 999999999)), caption = Db.Unique("Caption"), otherPage = CStr(Random.Shared.Next(100000000, 999999999))
        ' Page 1 is the one whose carousel the home page shows; image_position 30 comes out as the
        ' position '50% 30%' in the slider call.
        Db.Exec("INSERT INTO carousel_images (page_id, image_filename, caption, link, image_position, active) VALUES (1, @p0, @p1, '/OurKitchens', 30, 1)", file, caption)
        ' An image of page 2 checks that the home page takes only its own page's images.
        Db.Exec("INSERT INTO carousel_images (page_id, image_filename, caption, link, image_position, active) VALUES (2, @p0, 'Oblavik', '', 30, 1)", otherPage)
        ' The embedded double quotes test that the caption is escaped inside the script string.
        Dim quoted = "The ""Alto"" " & Db.Unique("kitchen")
        Db.Exec("INSERT INTO carousel_images (page_id, image_filename, caption, link, image_position, active) VALUES (1, @p0, @p1, '/OurKitchens', 30, 1)", CStr(Random.Shared.Next(100000000, 999999999)), quoted)
        ' Dated after every kitchen and story already there, so these are the latest.
        Dim latest = CDate(Db.Scalar("SELECT GREATEST(NOW(), COALESCE((SELECT MAX(project_date) FROM your_projects), NOW()), COALESCE((SELECT MAX(publish_date) FROM news), NOW()))")).AddDays(1)
        Dim shop = Db.Unique("Home Shop")
        Dim retailer = Db.Exec("INSERT INTO retailers (name, location, active) VALUES (@p0, @p1, 1)", shop, shop & " Town")
        Dim kitchens As New List(Of Long), stories As New List(Of Long), headlines As New List(Of String)
        ' Four kitchens and four stories one second apart; only the three newest (i = 1 to 3)
        ' should show, so the oldest, index 0, is pushed out.
        For i = 0 To 3
            Dim k = Db.Exec("INSERT INTO your_projects (project_type, retailer_id, project_date, active) VALUES (1, @p0, @p1, 1)", retailer, latest.AddSeconds(i))
            Db.Exec("INSERT INTO your_project_fader_images (your_project_id, image_position, active) VALUES (@p0, 30, 1)", k)
            kitchens.Add(k)
            headlines.Add(Db.Unique("Home story"))
            stories.Add(Db.Exec("INSERT INTO news (headline, publish_date, display_on_sydavia_site, active) VALUES (@p0, @p1, 1, 1)", headlines(i), latest.AddSeconds(i)))
        Next
        Dim hidden = Db.Unique("Oblavik story")
        ' Dated last of all but not marked for this site, so it would lead the news list if the
        ' site flag were ignored.
        Db.Exec("INSERT INTO news (headline, publish_date, display_on_sydavia_site, display_on_oblavik_site, active) VALUES (@p0, @p1, 0, 1, 1)", hidden, latest.AddSeconds(9))

        Dim b As New Browser
        ' Decoding entities lets quotes and ampersands be compared as plain text.
        Dim html = WebUtility.HtmlDecode(b.Get("/home.aspx"))
        Assert.Equal(HttpStatusCode.OK, b.Status)
        ' The slider call carries, in order, the web image base, the image list holding file.jpg,
        ' the positions, the caption element id "title", the captions and the links.
        Assert.Matches("slider_1 = new slider\(""slider_1"",""https://images.example/uploads/web/"",\[[^\]]*""" & file & ".jpg""[^\]]*\],\[[^\]]*'50% 30%'[^\]]*\],""title"",\[[^\]]*""" & caption & """[^\]]*\],\[[^\]]*""/OurKitchens""[^\]]*\]\);", html)
        Assert.DoesNotContain(otherPage, html)
        ' A caption with quotes stays one script string.
        Assert.Contains("""" & quoted.Replace("""", "\""") & """", html)
        Assert.Contains("<div id=""slider_1""", html)
        Assert.Contains("<p id=""title""></p>", html)
        For i = 1 To 3
            ' Links put the shop name with spaces turned into hyphens before the kitchen id, and
            ' the story headline likewise before the story id.
            Assert.Contains($"location.href='/YourKitchens/{shop.Replace(" ", "-")}/YourKitchen/{kitchens(i)}'", html)
            Assert.Contains($"location.href='/News/{headlines(i).Replace(" ", "-")}/{stories(i)}'", html)
            Assert.Contains(headlines(i), html)
        Next
        Assert.Contains($"Kitchen in {shop} Town", html)
        ' The oldest kitchen and story, index 0, must have dropped out of the three shown.
        Assert.DoesNotContain($"/YourKitchen/{kitchens(0)}'", html)
        Assert.DoesNotContain(headlines(0), html)
        Assert.DoesNotContain(hidden, html)
        ' The master loads the script that the startup line constructs.
        Assert.Contains("<script type=""text/javascript"" src=""/script/slider.js"">", html)
        ' The script defines slider with the seven parameters the startup line passes.
        Assert.Contains("function slider(name, base, images, positions, caption_id, captions, hrefs)", New Browser().Get("/script/slider.js"))
    End Sub

    <Fact>
    Public Sub Collections_page_lists_each_public_collection_with_its_public_ranges()
        ' Two collections, one public and one hidden, each holding ranges.
        Dim name = Word("Coll"), hiddenColl = Word("Coll")
        Dim coll = NewCollection(name)
        Dim pictured = Word("Range"), plain = Word("Range"), privateRange = Word("Range")
        Dim picturedId = NewRange(pictured, coll)
        NewRange(plain, coll)
        ' A private range in a public collection must not be listed.
        NewRange(privateRange, coll, 0)
        ' search_image 1 gives the pictured range the thumbnail 4321; the plain range has no
        ' picture and falls back to the default door image.
        Db.Exec("INSERT INTO range_product_images (range_id, image_filename, name, search_image, active) VALUES (@p0, '4321', 'Door', 1, 1)", picturedId)
        ' A public range inside a hidden collection, so the hidden collection's heading must not
        ' show.
        NewRange(Word("Range"), NewCollection(hiddenColl, 0))

        Dim b As New Browser
        b.Get("/OurKitchens")
        Assert.Equal(HttpStatusCode.OK, b.Status)
        Assert.Equal("/RangeSearch", Target(b, "Search our ranges"))
        ' From this collection's heading on, so links are sought in its block; if the heading is
        ' missing, IndexOf returns -1 and Substring throws, failing the test there.
        Dim block = b.Html.Substring(b.Html.IndexOf($"<h2>{name}</h2>"))
        Assert.Contains($"<p>About {name}</p>", block)
        ' Range links are the one-word range name lower-cased at the site root.
        Assert.Equal("/" & pictured.ToLower, Target(b, pictured, block))
        Assert.Equal("/" & plain.ToLower, Target(b, plain, block))
        ' Empty text with an inner pattern finds the image link, which must point to the same
        ' route as the name link.
        Assert.Equal("/" & pictured.ToLower, Target(b, "", block, "<img src=""https://images.sydavia.example/uploads/thumbnails/4321.jpg""[^>]*>"))
        ' The plain range shows the default door picture followed directly by its name link.
        Assert.Matches($"<img src=""/images/door-and-drawer-front.png""[^>]*></a> <a [^>]*>{plain}</a>", block)
        Assert.DoesNotContain(privateRange, b.Html)
        Assert.DoesNotContain($"<h2>{hiddenColl}</h2>", b.Html)
    End Sub

    <Fact>
    Public Sub Range_page_shows_the_range_by_its_route_and_by_its_one_word_route()
        ' /gresham fixes range 184; earlier runs' rows for it may remain, so only this run's are checked.
        Dim coll = Word("Coll"), desc = Db.Unique("Hand-painted shaker")
        Dim collId = NewCollection(coll)
        ' The range's id is fixed, so an earlier run's row may exist; the upsert resets every
        ' checked field, bespoke painted on and tailored fit off, to this run's values.
        Db.Exec("INSERT INTO ranges (id, range_name, range_code, SEO_phrase, collection_id, range_description, bespoke_painted, tailored_fit, public_item, active) VALUES (184, 'Gresham', 'GRS', 'gresham', @p0, @p1, 1, 0, 1, 1) " &
                "ON DUPLICATE KEY UPDATE range_name='Gresham', collection_id=@p0, range_description=@p1, bespoke_painted=1, tailored_fit=0, public_item=1, active=1", collId, desc)
        Dim feature = Db.Unique("Soft close"), ftName = Db.Unique("Painted"), finish = Db.Unique("Ivory"), seasonal = Db.Unique("Sage")
        Db.Exec("INSERT INTO range_features (range_id, feature_id, active) VALUES (184, @p0, 1)", NewFeature(feature))
        Dim ft = NewFinishType(ftName)
        Dim product = NewProduct(184, ft, finish)
        ' The seasonal product's finish must be listed before the finish type heading.
        NewProduct(184, ft, seasonal, 1)
        Dim door = Db.Unique("Shaker door")
        Db.Exec("INSERT INTO range_product_images (range_id, image_filename, name, active) VALUES (184, '4321', @p0, 1)", door)
        ' A slide picturing a Gresham product and a knob of the handles collection (id 7).
        Dim image = Db.Exec("INSERT INTO library_images (original_filename, original_file_date, shoot_date, discontinued_date, availability_date) VALUES ('kitchen.jpg', NOW(), NOW(), NOW(), NOW())")
        ' image_position 40 comes out as '50% 40%' in the range slider call.
        Db.Exec("INSERT INTO range_fader_images (range_id, image_filename, image_position, active) VALUES (184, @p0, 40, 1)", image)
        ' The knob collection's id is fixed, so it too is upserted and made public and active.
        Db.Exec("INSERT INTO collections (id, collection_name, collection_full_name, public_item, active) VALUES (7, 'Handles', 'Handles', 1, 1) ON DUPLICATE KEY UPDATE public_item=1, active=1")
        ' A range of collection 7 with thumbnail 777, shown on the Gresham page as "knob (RC)"
        ' because its product shares the slide image.
        Dim knob = Word("Knob"), knobRange = NewRange(knob, 7)
        Db.Exec("INSERT INTO range_product_images (range_id, image_filename, name, active) VALUES (@p0, '777', 'Knob', 1)", knobRange)
        Dim knobProduct = Db.Exec("INSERT INTO products (range_id, public_item, active) VALUES (@p0, 1, 1)", knobRange)
        ' Both products share one library image, which becomes a slide of the Gresham page
        ' captioned from the Gresham product's finish.
        For Each p In {product, knobProduct}
            Db.Exec("INSERT INTO product_images (image_id, product_id) VALUES (@p0, @p1)", image, p)
        Next
        Dim title = Db.Unique("Gresham brochure")
        Dim doc = Db.Exec("INSERT INTO documents (title, pdf_original_filename, pdf_file_date, document_type, active) VALUES (@p0, 'gresham.pdf', CURDATE(), 1, 1)", title)
        Db.Exec("INSERT INTO range_literature (range_id, literature_id, active) VALUES (184, @p0, 1)", doc)
        Dim partner = Word("Range"), partnerId = NewRange(partner, collId)
        ' Pairing a new range with range 184 adds a link to the partner's collection route.
        Db.Exec("INSERT INTO associated_ranges (range_1_id, range_2_id, active) VALUES (184, @p0, 1)", partnerId)

        Dim b As New Browser
        ' Route segments are collection, range name and range id.
        Dim html = WebUtility.HtmlDecode(b.Get($"/OurKitchens/{coll}/Gresham/184"))
        Assert.Equal(HttpStatusCode.OK, b.Status)
        Assert.Equal("Gresham", b.Text("lbl_range_name"))
        Assert.Contains($"<p>{desc}</p>", html)
        Assert.Contains($"<li>{feature}</li>", html)
        Assert.Contains("alt=""Bespoke painted""", html)
        Assert.DoesNotContain("alt=""Tailored fit""", html)
        Assert.Contains($"<h3>{ftName}</h3>", html)
        Assert.Contains($"<p>About {ftName}</p>", html)
        ' Seasonal finishes come before the finish type heading and ordinary finishes after it.
        Assert.True(html.IndexOf($"{ftName} {seasonal}<") < html.IndexOf($"<h3>{ftName}</h3>"), "seasonal finishes come first")
        Assert.True(html.IndexOf($"<h3>{ftName}</h3>") < html.IndexOf($"{ftName} {finish}<"))
        Assert.Matches($"src=""https://images.kitchen-maker.example/uploads/thumbnails/4321.jpg""[^>]*/?><span[^>]*>{door}</span>", html)
        Assert.Matches($"src=""https://images.kitchen-maker.example/uploads/thumbnails/777.jpg""[^>]*/?><span[^>]*>{knob} \(RC\)</span>", html)
        Assert.Contains($"<h3>Brochures</h3>", html)
        Assert.Contains($"href=""javascript:window.open('/Literature/Download/{doc}/gresham');"">{title}</a>", html)
        Assert.Contains($"location.href='/OurKitchens/{coll}/{partner}/{partnerId}'", html)
        Assert.Contains($">{partner}</span>", html)
        Assert.Contains("to find a display of Gresham near you.", html)
        ' The slide caption reads "Gresham in" followed by the finish type and finish names, with
        ' the position taken from image_position 40.
        Assert.Matches("slider_1 = new slider\(""slider_1"",""https://images.kitchen-maker.example/uploads/web/"",\[[^\]]*""" & image & ".jpg""[^\]]*\],\[[^\]]*'50% 40%'[^\]]*\],""label"",\[[^\]]*""Gresham in " & ftName & " " & finish & """[^\]]*\],\[[^\]]*\]\);", html)
        Assert.Contains("<p id=""label""></p>", html)

        ' The literature link reaches the download route.
        Dim download As New Browser
        download.Get($"/Literature/Download/{doc}/gresham")
        Assert.Equal(HttpStatusCode.OK, download.Status)

        Dim oneWord As New Browser
        ' The one-word route gives the same range page without any id in the path.
        oneWord.Get("/gresham")
        Assert.Equal(HttpStatusCode.OK, oneWord.Status)
        Assert.Equal("Gresham", oneWord.Text("lbl_range_name"))
        Assert.Contains($"<p>{desc}</p>", oneWord.Html)
    End Sub

    <Fact>
    Public Sub Range_page_sends_an_unknown_or_hidden_range_to_the_site_root()
        Dim coll = Word("Coll"), collId = NewCollection(coll)
        Dim hidden = NewRange(Word("Range"), collId, 0)
        Dim inHiddenCollection = NewRange(Word("Range"), NewCollection(Word("Coll"), 0))
        ' One hundred past the largest id, so no range has it.
        Dim unknown = CLng(Db.Scalar("SELECT MAX(id) FROM ranges")) + 100
        ' A hidden range, a public range in a hidden collection, an unknown id and a non-numeric
        ' id must all redirect.
        For Each id In {CStr(hidden), CStr(inHiddenCollection), CStr(unknown), "abc"}
            ' The middle segment is always "x", so only the id decides the outcome.
            Assert.Equal("/", Redirected($"/OurKitchens/{coll}/x/{id}"))
        Next
        ' The older copy of the page is reached by no route, so it has no range id either.
        Assert.Equal("/", Redirected("/rangeBACKUP.aspx"))
    End Sub

    ''' <summary>Three public ranges: one with a product in the finish type and the feature, one with the feature only, one with neither.</summary>
    Private Shared Function SearchRanges(ft As Long, feature As Long) As (coll As String, both As String, bothId As Long, featureOnly As String, neither As String)
        ' A new collection for each call, so its three ranges are this run's only ranges in it.
        Dim coll = Word("Coll"), collId = NewCollection(coll)
        Dim both = Word("Range"), featureOnly = Word("Range"), neither = Word("Range")
        Dim bothId = NewRange(both, collId), featureOnlyId = NewRange(featureOnly, collId)
        NewRange(neither, collId)
        ' Only the first range gets a product in the finish type, so it alone matches the finish
        ' type tick.
        NewProduct(bothId, ft, Db.Unique("Oak"))
        For Each r In {bothId, featureOnlyId}
            Db.Exec("INSERT INTO range_features (range_id, feature_id, active) VALUES (@p0, @p1, 1)", r, feature)
        Next
        Return (coll, both, bothId, featureOnly, neither)
    End Function

    Private Shared Function Ticks(ParamArray boxes As String()) As Dictionary(Of String, String)
        ' Each box name maps to "on", the value a browser posts for a ticked checkbox that has no
        ' value attribute.
        Return boxes.ToDictionary(Function(box) box, Function(box) "on")
    End Function

    <Fact>
    Public Sub Range_search_ranks_the_ranges_matching_the_ticked_finish_types_and_features()
        Dim ftName = Db.Unique("Gloss"), featureName = Db.Unique("Handleless")
        Dim ft = NewFinishType(ftName), feature = NewFeature(featureName)
        Dim r = SearchRanges(ft, feature)

        Dim b As New Browser
        b.Get("/RangeSearch")
        Assert.Equal(HttpStatusCode.OK, b.Status)
        Assert.Contains($">{ftName}</label>", b.Html)
        ' Ticks the finish type and the feature together, so the first range matches two ticks and
        ' the second only one.
        b.Post("btn_range_search", Ticks($"finish_type_cb_{ft}", $"feature_cb_{feature}"))
        ' The ticked terms appear with finish types first, joined by a comma and a space.
        Assert.Equal($"{ftName}, {featureName}", b.Text("lbl_search_terms"))
        Dim html = WebUtility.HtmlDecode(b.Html)
        Dim first = html.IndexOf($">{r.both} (RC)</a>"), second = html.IndexOf($">{r.featureOnly} (RC)</a>")
        ' first > 0 also makes sure the first range is listed at all.
        Assert.True(first > 0 AndAlso second > first, "the range matching both comes first")
        ' Removing whitespace before tags lets the two list items be compared as adjacent.
        Assert.Contains($"<li>{ftName}</li><li>{featureName}</li>", Regex.Replace(html, "\s+<", "<"))
        Assert.Equal($"/OurKitchens/{r.coll}/{r.both}/{r.bothId}", Target(b, $"{r.both} (RC)"))
        ' Only the page from the content element onward is searched for the range that matches
        ' neither tick.
        Assert.DoesNotContain(r.neither, html.Substring(html.IndexOf("id=""content""")))
        Assert.DoesNotContain("No ranges match your search.", html)
    End Sub

    <Fact>
    Public Sub Range_search_asks_for_a_tick_takes_features_alone_and_goes_back_to_the_form()
        Dim feature = NewFeature(Db.Unique("Larder")), lonely = NewFeature(Db.Unique("Unused"))
        Dim r = SearchRanges(NewFinishType(Db.Unique("Matt")), feature)
        Dim b As New Browser
        b.Get("/RangeSearch")
        Assert.DoesNotContain("Please tick at least one", b.Html)
        ' Posting with no ticks gives the prompt and keeps the form on the page.
        b.Post("btn_range_search")
        Assert.Contains("Please tick at least one finish type or feature.", b.Html)
        Assert.Contains("btn_range_search", b.Html)

        ' A feature tick alone is enough to search, and both ranges with the feature are listed.
        b.Post("btn_range_search", Ticks($"feature_cb_{feature}"))
        Assert.Contains($">{r.featureOnly} (RC)</a>", b.Html)
        Assert.Contains($">{r.both} (RC)</a>", b.Html)
        ' Going back shows the form again with the earlier tick still checked.
        b.Post("lb_back")
        Assert.Contains("btn_range_search", b.Html)
        Assert.Matches($"<input id=""[^""]*feature_cb_{feature}"" type=""checkbox""[^>]*checked", b.Html)

        ' The earlier box is posted with Nothing and only a feature no range has is ticked, so
        ' nothing matches.
        b.Post("btn_range_search", New Dictionary(Of String, String) From {{$"feature_cb_{feature}", Nothing}, {$"feature_cb_{lonely}", "on"}})
        Assert.Contains("No ranges match your search.", b.Html)
    End Sub

    <Fact>
    Public Sub Static_pages_answer_on_their_routes_with_their_headings()
        Dim pages As New Dictionary(Of String, String) From {
            {"/OurAccessories/HandlesAndKnobs", "Handles and Knobs"}, {"/OurAccessories/StorageSolutions", "Storage Solutions"},
            {"/ProductCare", "Product Care"}, {"/WhySydavia", "Why Sydavia"},
            {"/WhySydavia/Our150thAnniversary", "Our 150th Anniversary"}, {"/WhySydavia/OurHeritage", "Our Heritage"},
            {"/WhySydavia/OurExpertise", "Our Expertise"}, {"/WhySydavia/OurProducts", "Our Products"},
            {"/WhySydavia/OurAchievements", "Our Achievements"}, {"/WhySydavia/OurQuality", "Our Quality"},
            {"/WhySydavia/OurRetailers", "Our Retailers"}, {"/WhySydavia/OurEnvironmentalPolicy", "Our Environmental Policy"},
            {"/Reporting/ProductTotals", "Product Totals"}, {"/Classic.aspx", "Classic Kitchens"},
            {"/contemporary.aspx", "Contemporary Kitchens"}, {"/range_slider.aspx", "Range Slider"}}
        For n = 1 To 6
            ' Adds /the-detail/1 through /the-detail/6, whose headings are "The Detail 1" to "The
            ' Detail 6".
            pages.Add($"/the-detail/{n}", $"The Detail {n}")
        Next
        For Each page In pages
            Dim b As New Browser
            b.Get(page.Key)
            ' The page path is the failure message, naming the page that did not answer.
            Assert.True(b.Status = HttpStatusCode.OK, page.Key)
            Assert.Contains($"<h1>{page.Value}</h1>", b.Html)
            ' The master page's collections link must be present on every static page.
            Assert.Contains("id=""ctl00_hyp_our_collections""", b.Html)
        Next
        ' The collection style pages mark the collections link in the navigation.
        Assert.Matches("class=""selected""[^>]*>Our Kitchens<", New Browser().Get("/Classic.aspx"))
        Dim why As New Browser
        why.Get("/WhySydavia")
        ' The overview page links to the heritage page by its route.
        Assert.Equal("/WhySydavia/OurHeritage", Target(why, "Our Heritage"))
    End Sub

    <Fact>
    Public Sub Default3_forwards_to_the_order_online_site()
        ' Redirects are not followed, so the 302 response and its Location header can be read
        ' directly.
        Using client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
            Dim response = client.GetAsync(Browser.BaseUrl & "/default3.aspx").Result
            Assert.Equal(HttpStatusCode.Found, response.StatusCode)
            Assert.Equal("https://orderonline.example/", response.Headers.Location.ToString)
        End Using
    End Sub

End Class
