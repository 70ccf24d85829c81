''' <summary>
''' The public your-kitchens gallery, one kitchen, kitchen search, the competition and the news
''' pages, each on catalogue, retailer, kitchen and story rows the test writes.
''' </summary>
Public Class PublicKitchensNewsTests

    Private Shared Function NewFinishType(name As String) As Long
        ' No description is needed here because these pages show only the finish type's name.
        Return Db.Exec("INSERT INTO finish_types (name, SEO_phrase, include_in_name, public_item, display_on_site, active) VALUES (@p0, @p0, 1, 1, 1, 1)", name)
    End Function

    Private Shared Function NewFeature(name As String) As Long
        Return Db.Exec("INSERT INTO features (name, display_on_sydavia_site, active) VALUES (@p0, 1, 1)", name)
    End Function

    ''' <summary>A public range in its own public collection, with the features.</summary>
    Private Shared Function NewRange(name As String, ParamArray featureIds As Long()) As Long
        ' Spaces are removed so that the collection name can serve as one route segment.
        Dim coll = Db.Exec("INSERT INTO collections (collection_name, public_item, display_in_caption, display_on_sydavia_site, active) VALUES (@p0, 1, 1, 1, 1)", Db.Unique("Coll").Replace(" ", ""))
        ' The range name serves as its SEO phrase, which is the text the range links use.
        Dim range = Db.Exec("INSERT INTO ranges (range_name, SEO_phrase, collection_id, public_item, active) VALUES (@p0, @p0, @p1, 1, 1)", name, coll)
        For Each f In featureIds
            Db.Exec("INSERT INTO range_features (range_id, feature_id, active) VALUES (@p0, @p1, 1)", range, f)
        Next
        Return range
    End Function

    ''' <summary>A public product of the range in a new public finish of the finish type.</summary>
    Private Shared Function NewProduct(rangeId As Long, finishTypeId As Long, finishName As String) As Long
        Dim finish = Db.Exec("INSERT INTO finishes (finish_name, SEO_phrase, finish_type_id, display_on_tab, public_item, active) VALUES (@p0, @p0, @p1, 1, 1, 1)", finishName, finishTypeId)
        Return Db.Exec("INSERT INTO products (range_id, finish_id, public_item, active) VALUES (@p0, @p1, 1, 1)", rangeId, finish)
    End Function

    Private Shared Function NewRetailer(name As String) As Long
        ' The location becomes "name Town", which the gallery shows as "Kitchen in name Town".
        Return Db.Exec("INSERT INTO retailers (name, location, active) VALUES (@p0, @p1, 1)", name, name & " Town")
    End Function

    ''' <summary>An active kitchen with the products and the given number of slide images.</summary>
    Private Shared Function NewKitchen(retailerId As Long, images As Integer, dated As DateTime, ParamArray productIds As Long()) As Long
        ' The brief is what the kitchen page shows in its range information panel.
        Dim id = Db.Exec("INSERT INTO your_projects (project_type, retailer_id, brief, project_date, active) VALUES (1, @p0, 'A family kitchen.', @p1, 1)", retailerId, dated)
        For Each p In productIds
            Db.Exec("INSERT INTO your_project_products (your_project_id, product_id, active) VALUES (@p0, @p1, 1)", id, p)
        Next
        For i = 1 To images
            ' Display order runs 1, 2, … in insert order, so the lowest image id is the first
            ' slide.
            Db.Exec("INSERT INTO your_project_fader_images (your_project_id, image_position, display_order, active) VALUES (@p0, 30, @p1, 1)", id, i)
        Next
        Return id
    End Function

    Private Shared Function FirstImage(table As String, column As String, id As Long) As Long
        ' The lowest image id of the item; tests take first + 1 as the second slide, relying on
        ' ids given in insert order.
        Return CLng(Db.Scalar("SELECT MIN(id) FROM " & table & " WHERE " & column & "=@p0", id))
    End Function

    Private Shared Function MetaContent(html As String, prop As String) As String
        ' The first meta tag with the property; its content attribute is read from that tag's
        ' markup.
        Return Browser.Attr(Regex.Match(html, "<meta[^>]*property=""" & prop & """[^>]*>").Value, "content")
    End Function

    <Fact>
    Public Sub Gallery_shows_each_active_kitchen_as_a_square_linking_to_its_page()
        Dim shop = Db.Unique("Gallery Shop")
        Dim retailer = NewRetailer(shop)
        Dim shown = NewKitchen(retailer, 1, Now)
        Dim hidden = NewKitchen(retailer, 1, Now)
        ' Made inactive after creation so it has an image like the shown kitchen and differs only
        ' in the active flag.
        Db.Exec("UPDATE your_projects SET active=0 WHERE id=@p0", hidden)
        Dim b As New Browser
        b.Get("/YourKitchens")
        Assert.Equal(HttpStatusCode.OK, b.Status)
        ' The square's background is the kitchen's first image in the thumbnail folder.
        Assert.Contains($"background-image:url(/images/your_projects/{shown}/thumbnail/{FirstImage("your_project_fader_images", "your_project_id", shown)}.jpg)", b.Html)
        Assert.Contains($"location.href='/YourKitchens/{shop.Replace(" ", "-")}/YourKitchen/{shown}'", WebUtility.HtmlDecode(b.Html))
        Assert.Contains($"Kitchen in {shop} Town", b.Html)
        Assert.DoesNotContain($"/YourKitchen/{hidden}'", WebUtility.HtmlDecode(b.Html))
    End Sub

    <Fact>
    Public Sub Kitchen_page_shows_title_retailer_products_features_slides_and_open_graph_tags()
        Dim shop = Db.Unique("Kitchen Shop"), rangeName = Db.Unique("alto"), ftName = Db.Unique("matt"), finish = Db.Unique("oak"), feature = Db.Unique("Soft close")
        Dim range = NewRange(rangeName, NewFeature(feature))
        Dim ft = NewFinishType(ftName)
        Dim retailer = NewRetailer(shop)
        Dim kitchen = NewKitchen(retailer, 2, Now, NewProduct(range, ft, finish))
        Dim other = NewKitchen(retailer, 1, Now.AddDays(-1))
        Dim postName = Db.Unique("Our new kitchen")
        Db.Exec("INSERT INTO facebook_posts (item_type, item_id, name, description, link, image_filename, post_date, active) VALUES (1, @p0, @p1, 'Shared', 'http://example.invalid/k', 'k.jpg', NOW(), 1)", kitchen, postName)

        Dim b As New Browser
        b.Get($"/YourKitchens/{shop.Replace(" ", "-")}/YourKitchen/{kitchen}")
        Assert.Equal(HttpStatusCode.OK, b.Status)
        ' Only the finish's first letter is capitalised ("oak…" becomes "Oak…"), while the finish
        ' type and range names keep their case, followed by "kitchen by" and the shop.
        Assert.Equal($"O{finish.Substring(1)} {ftName} {rangeName} kitchen by {shop}", b.Text("lbl_your_kitchen_title"))
        Assert.Contains($"/Retailers/{shop.Replace(" ", "-")}/{retailer}", b.Html)
        Assert.Equal($"for more information about {shop}.", b.Text("lbl_retailer_information"))
        Assert.Equal($"to find a display of {rangeName} near you.", b.Text("lbl_display_search_text"))
        Assert.Contains($"<li>{feature}</li>", b.Html)
        Assert.Contains("A family kitchen.", b.Text("pnl_range_info_description"))
        Dim first = FirstImage("your_project_fader_images", "your_project_id", kitchen)
        ' Two slides, first and first + 1, from the kitchen's fullsize folder.
        Assert.Contains($"slider_1 = new slider(""slider_1"",""/images/your_projects/{kitchen}/fullsize/"",[""{first}.jpg"",""{first + 1}.jpg""]", b.Html)
        Assert.Matches("new slider\(.*\]\);", b.Html)
        Assert.Contains($"""{rangeName} in {ftName} {finish}""", b.Html)
        ' Another kitchen of the same retailer, dated a day earlier, is linked from this page.
        Assert.Contains($"/YourKitchen/{other}'", WebUtility.HtmlDecode(b.Html))
        ' The meta title comes from the post recorded for this kitchen.
        Assert.Equal(postName, MetaContent(b.Html, "og:title"))
        Assert.Equal("100000000000001", MetaContent(b.Html, "fb:app_id"))
    End Sub

    <Fact>
    Public Sub Kitchen_page_offers_only_active_public_associated_ranges_paired_either_way()
        Dim ft = NewFinishType(Db.Unique("matt")), range = NewRange(Db.Unique("alto"))
        Dim shown = Db.Unique("Paired range"), withdrawn = Db.Unique("Withdrawn range")
        Dim shownId = NewRange(shown), withdrawnId = NewRange(withdrawn)
        Db.Exec("UPDATE ranges SET active = 0 WHERE id = @p0", withdrawnId)
        ' The shown range is paired as range_2 and the withdrawn one as range_1, so both
        ' directions are read; only the inactive one must be left out.
        Db.Exec("INSERT INTO associated_ranges (range_1_id, range_2_id, active) VALUES (@p0, @p1, 1), (@p2, @p0, 1)", range, shownId, withdrawnId)
        Dim shop = Db.Unique("Paired Shop"), kitchen = NewKitchen(NewRetailer(shop), 1, Now, NewProduct(range, ft, Db.Unique("oak")))
        Dim b As New Browser
        b.Get($"/YourKitchens/{shop.Replace(" ", "-")}/YourKitchen/{kitchen}")
        Assert.Contains(shown, b.Html)
        Assert.DoesNotContain(withdrawn, b.Html)
    End Sub

    <Fact>
    Public Sub Kitchen_and_story_routes_whose_id_is_not_a_number_show_no_item()
        Dim b As New Browser
        ' A non-numeric id still gives a 200 page, only with no title and no slider.
        b.Get("/YourKitchens/Shop/YourKitchen/abc")
        Assert.Equal(HttpStatusCode.OK, b.Status)
        Assert.Equal("", b.Text("lbl_your_kitchen_title"))
        Assert.DoesNotContain("new slider(", b.Html)
        b.Get("/News/Headline/abc")
        Assert.Equal(HttpStatusCode.OK, b.Status)
        Assert.Equal("", b.Text("lbl_news_headline"))
        Assert.DoesNotContain("new slider(", b.Html)
    End Sub

    <Fact>
    Public Sub Kitchen_search_ranks_kitchens_by_the_ticked_finish_types_and_features_they_match()
        Dim ft = NewFinishType(Db.Unique("Gloss"))
        Dim f1 = NewFeature(Db.Unique("Drawers")), f2 = NewFeature(Db.Unique("Larder"))
        Dim rangeA = Db.Unique("Bella"), rangeB = Db.Unique("Cora"), rangeC = Db.Unique("Dora")
        Dim retailer = NewRetailer(Db.Unique("Search Shop"))
        ' Matches the finish type and both features, three ticks, and is dated ten days earlier,
        ' so it leads on matches and not on date.
        Dim best = NewKitchen(retailer, 1, Now.AddDays(-10), NewProduct(NewRange(rangeA, f1, f2), ft, Db.Unique("White")))
        ' Matches the finish type and one feature, two ticks.
        Dim second = NewKitchen(retailer, 1, Now, NewProduct(NewRange(rangeB, f1), ft, Db.Unique("Grey")))
        ' A range with no feature and another finish type matches no tick and must not appear.
        NewKitchen(retailer, 1, Now, NewProduct(NewRange(rangeC), NewFinishType(Db.Unique("Satin")), Db.Unique("Blue")))
        ' A kitchen whose products come from two matching ranges lists each range's matches apart.
        Dim satin = NewFinishType(Db.Unique("Satin"))
        ' Each range matches one feature, so each range's match is listed apart and the two
        ' feature names never run together.
        NewKitchen(retailer, 1, Now.AddDays(-20), NewProduct(NewRange(Db.Unique("Eda"), f1), satin, Db.Unique("Red")), NewProduct(NewRange(Db.Unique("Fay"), f2), satin, Db.Unique("Tan")))
        ' Reads a feature's stored name so the test can look for the two names joined.
        Dim names = Function(f As Long) CStr(Db.Scalar("SELECT name FROM features WHERE id = @p0", f))

        Dim b As New Browser
        b.Get("/YourKitchens/Search")
        b.Post("btn_kitchen_search", New Dictionary(Of String, String) From {{$"finish_type_cb_{ft}", "on"}, {$"feature_cb_{f1}", "on"}, {$"feature_cb_{f2}", "on"}})
        Dim a = b.Html.IndexOf($">{rangeA} for "), s = b.Html.IndexOf($">{rangeB} for ")
        Assert.True(a > 0 AndAlso s > a, "the kitchen matching three ticks comes before the one matching two")
        Assert.DoesNotContain($">{rangeC} for ", b.Html)
        Assert.Contains($"/images/your_projects/{best}/thumbnail/{FirstImage("your_project_fader_images", "your_project_id", best)}.jpg""", b.Html)
        Assert.Contains($"/{second}"">{rangeB} for ", b.Html)
        Assert.DoesNotContain(names(f1) & names(f2), b.Html)
        Assert.DoesNotContain(names(f2) & names(f1), b.Html)

        ' Goes back to the search form before the empty search.
        b.Post("lb_search_again")
        ' All three boxes are posted with Nothing, so the search has no tick and gives the prompt
        ' and no results.
        b.Post("btn_kitchen_search", New Dictionary(Of String, String) From {{$"finish_type_cb_{ft}", Nothing}, {$"feature_cb_{f1}", Nothing}, {$"feature_cb_{f2}", Nothing}})
        Assert.Contains("Please tick at least one finish type or feature.", b.Html)
        Assert.DoesNotContain($">{rangeA} for ", b.Html)
        ' A good search after it shows the results without the prompt.
        b.Post("btn_kitchen_search", New Dictionary(Of String, String) From {{$"finish_type_cb_{ft}", "on"}})
        Assert.Contains($">{rangeA} for ", b.Html)
        Assert.DoesNotContain("Please tick at least one finish type or feature.", b.Html)
    End Sub

    <Fact>
    Public Sub Competition_counts_one_vote_per_visitor_address_and_shows_the_results()
        Dim retailer = NewRetailer(Db.Unique("Vote Shop"))
        Dim k1 = NewKitchen(retailer, 1, Now), k2 = NewKitchen(retailer, 1, Now), k3 = NewKitchen(retailer, 1, Now)
        ' The season holds the three kitchens; Finally deactivates it so it does not stay active
        ' after the test.
        Dim pos = Db.Exec("INSERT INTO project_of_the_season (project_type, season_title, season_start_date, your_project_id_1, your_project_id_2, your_project_id_3, active) VALUES (1, 'Season', CURDATE(), @p0, @p1, @p2, 1)", k1, k2, k3)
        Try
            ' Two browsers start before any vote, so both pages still offer the vote buttons.
            Dim voter As New Browser, late As New Browser
            voter.Get("/YourKitchens/Competition")
            late.Get("/YourKitchens/Competition")
            Assert.Contains($"/YourKitchen/{k2}'", WebUtility.HtmlDecode(voter.Html))
            Assert.Contains("btn_vote_for_kitchen_2", voter.Html)

            voter.Post("btn_vote_for_kitchen_2")
            ' One vote out of one gives kitchen 2 100% and kitchen 1 0%.
            Assert.Equal("100%", voter.Text("lbl_votes_to_date_2"))
            Assert.Equal("0%", voter.Text("lbl_votes_to_date_1"))
            Assert.Matches("id=""[^""]*div_result_2"" class=""result leader""", voter.Html)
            Assert.DoesNotContain("btn_vote_for_kitchen_1", voter.Html)

            ' The second browser's vote comes from the same address, so it must not be stored.
            late.Post("btn_vote_for_kitchen_1")
            Assert.Equal(1L, CLng(Db.Scalar("SELECT COUNT(*) FROM pos_votes WHERE pos_id=@p0", pos)))
            Assert.Equal(1L, CLng(Db.Scalar("SELECT COUNT(*) FROM pos_votes WHERE pos_id=@p0 AND your_project_id=@p1", pos, k2)))
            Assert.Equal("0%", late.Text("lbl_votes_to_date_1"))

            ' A fresh browser still sees the vote given, so the one-vote rule follows the address
            ' and not the browser.
            Dim again As New Browser
            again.Get("/YourKitchens/Competition")
            Assert.DoesNotContain("btn_vote_for_kitchen_2", again.Html)
            Assert.Equal("100%", again.Text("lbl_votes_to_date_2"))
        Finally
            Db.Exec("UPDATE project_of_the_season SET active=0 WHERE id=@p0", pos)
        End Try
    End Sub

    <Fact>
    Public Sub News_lists_active_stories_as_tiles_and_shows_a_story_with_slides_ranges_and_retailer()
        Dim shop = Db.Unique("News Shop"), headline = Db.Unique("Show kitchen opens"), rangeName = Db.Unique("Elba")
        Dim retailer = NewRetailer(shop)
        Dim range = NewRange(rangeName)
        ' One statement for both stories; @p2 sets the active flag.
        Dim sql = "INSERT INTO news (headline, introduction, story, quote, quote_name, publish_date, retailer_id, display_on_sydavia_site, active) VALUES (@p0, 'Intro text', 'Story text', 'Quote text', 'Quote name', NOW(), @p1, 1, @p2)"
        Dim story = Db.Exec(sql, headline, retailer, 1)
        ' Inactive, with retailer id 0, so it is left out of the list.
        Dim hidden = Db.Exec(sql, Db.Unique("Draft story"), 0, 0)
        Db.Exec("INSERT INTO news_products (news_id, product_id, active) VALUES (@p0, @p1, 1)", story, NewProduct(range, NewFinishType(Db.Unique("Matt")), Db.Unique("Sage")))
        For i = 1 To 2
            ' Two slides, display order 1 and 2.
            Db.Exec("INSERT INTO news_fader_images (news_id, image_position, display_order, active) VALUES (@p0, 40, @p1, 1)", story, i)
        Next
        Dim first = FirstImage("news_fader_images", "news_id", story)
        ' A draft image (active -1, display order 0, as get_temp_record_id writes it) is not shown.
        Db.Exec("INSERT INTO news_fader_images (news_id, image_position, display_order, active) VALUES (@p0, 40, 0, -1)", story)

        Dim b As New Browser
        b.Get("/News")
        ' Spaces in the headline become hyphens, followed by the story id.
        Dim link = $"/News/{headline.Replace(" ", "-")}/{story}"
        Assert.Contains($"background-image:url(/images/news/{story}/thumbnail/{first}.jpg)", b.Html)
        Assert.Contains($"location.href='{link}'", WebUtility.HtmlDecode(b.Html))
        Assert.Contains(headline, b.Html)
        Assert.DoesNotContain($"/{hidden}'", WebUtility.HtmlDecode(b.Html))

        b.Get(link)
        Assert.Equal(headline, b.Text("lbl_news_headline"))
        Assert.Contains("Story text", b.Html)
        Assert.Contains("Quote name", b.Html)
        Assert.Contains($"slider_1 = new slider(""slider_1"",""/images/news/{story}/fullsize/"",[""{first}.jpg"",""{first + 1}.jpg""]", b.Html)
        Assert.Matches("new slider\(.*\]\);", b.Html)
        ' The collection segment is matched loosely; the range name has spaces turned into hyphens
        ' and is followed by the range id.
        Assert.Matches($"<a[^>]*href=""/OurKitchens/[^/""]+/{rangeName.Replace(" ", "-")}/{range}"">{rangeName}</a>", b.Html)
        Assert.Contains($"/Retailers/{shop.Replace(" ", "-")}/{retailer}", b.Html)
        Assert.DoesNotContain("No related items.", b.Html)
        ' A postback of the story still lists its range once.
        b.Post(Nothing)
        ' Counts the list items in the associated ranges list only; it must be exactly one.
        Assert.Equal(1, Regex.Matches(Regex.Match(b.Html, "bl_associated_ranges"">.*?</ul>", RegexOptions.Singleline).Value, "<li>").Count)

        ' The draft story has no products or retailer, so the page shows the no-related-items
        ' text.
        b.Get($"/News/Draft/{hidden}")
        Assert.Contains("No related items.", b.Html)
    End Sub
End Class
