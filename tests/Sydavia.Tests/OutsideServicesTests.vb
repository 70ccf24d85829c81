''' <summary>
''' A job per outside web service, run through its stand-in (stubs/WebServices, whose places.txt
''' holds LS1 4AP at 53.7960, -1.5479 and no "ZZ9 9ZZ"; it records what the image service and the
''' Facebook feed were asked for in /tmp/sydavia-stubs).
''' </summary>
Public Class OutsideServicesTests

    ''' <summary>Geocodes a new retailer of the postcode on /set_retailer_location.aspx.</summary>
    <Theory>
    <InlineData("LS1 4AP", "have been updated", "53.7960000,-1.5479000")>
    <InlineData("ZZ9 9ZZ", "Location details could not be updated.", Nothing)>
    Public Sub Geocoding_a_retailer_stores_the_location_of_its_postcode(postcode As String, feedback As String, location As String)
        Dim id = Db.Exec("INSERT INTO retailers (name, account_number, postcode, country, active) VALUES (@p0, 7, @p1, 'UK', 1)", Db.Unique("Geo retailer"), postcode)
        Dim b = Browser.SignedIn()
        b.Get("/set_retailer_location.aspx")
        b.Post("lst_retailers", New Dictionary(Of String, String) From {{"lst_retailers", id.ToString}})
        Assert.Equal(postcode, b.Fields().First(Function(f) f.Key.EndsWith("tb_current_postcode")).Value)
        b.Post("btn_set_location")
        Assert.Contains(feedback, b.Text("lbl_feedback"))
        Dim stored = Db.Scalar("SELECT CONCAT(latitude, ',', longitude) FROM retailers WHERE id = @p0", id)
        Assert.Equal(location, If(IsDBNull(stored), Nothing, CStr(stored)))
    End Sub

    ''' <summary>Signed in, the admin list page with the item whose text starts so opened.</summary>
    Private Shared Function Opened(path As String, item As String) As Browser
        Dim b = Browser.SignedIn()
        b.Get(path)
        b.Post(Regex.Match(b.Html, "name=""[^""]*\$([^""$]+)"" value=""" & Regex.Escape(item)).Groups(1).Value)
        Return b
    End Function

    ''' <summary>The lines a stand-in recorded in /tmp/sydavia-stubs (images.txt, facebook-feed.txt).</summary>
    Friend Shared Function Recorded(file As String) As String()
        Dim path = IO.Path.Combine("/tmp/sydavia-stubs", file)
        Return If(IO.File.Exists(path), IO.File.ReadAllLines(path), {})
    End Function

    <Fact>
    Public Sub Choosing_a_collection_image_asks_the_image_service_for_it()
        Dim name = Db.Unique("Imagecoll")
        Dim coll = Db.Exec("INSERT INTO collections (active, collection_name, collection_full_name, display_order, image_filename) VALUES (1, @p0, @p0, 1, 0)", name)
        Db.Exec("INSERT INTO product_family_collections (product_family_id, collection_id, active) VALUES (20, @p0, 1)", coll)
        Dim range = Db.Exec("INSERT INTO ranges (active, range_name, collection_id) VALUES (1, @p0, @p1)", name, coll)
        Dim product = Db.Exec("INSERT INTO products (active, range_id) VALUES (1, @p0)", range)
        Dim image = Db.Exec("INSERT INTO library_images (original_filename, original_file_date, shoot_date, discontinued_date, availability_date) VALUES (@p0, NOW(), NOW(), NOW(), NOW())", name & ".jpg")
        Db.Exec("INSERT INTO product_images (image_id, product_id) VALUES (@p0, @p1)", image, product)
        Dim b = Opened("/admin/collections.aspx", name & " (Sydavia)")
        b.Post("btn_edit_collection_save", New Dictionary(Of String, String) From {{"lst_collection_images", image.ToString}})
        Assert.Contains(name & " (Sydavia) has been saved.", b.Html)
        Assert.Equal(image, CLng(Db.Scalar("SELECT image_filename FROM collections WHERE id = @p0", coll)))
        Assert.Contains(image.ToString, Recorded("images.txt"))
    End Sub

    <Theory>
    <InlineData("LS1 4AP", "has been saved", "LS1 4AP|53.7960000|-1.5479000")>
    <InlineData("ZZ9 9ZZ", "Postcode is invalid", "")>
    Public Sub Saving_a_uk_retailer_with_a_new_postcode_checks_and_locates_it_through_postcodes_io(postcode As String, message As String, stored As String)
        Dim name = Db.Unique("Postcode retailer")
        Dim id = Db.Exec("INSERT INTO retailers (name, account_number, postcode, country, active) VALUES (@p0, 8, '', 'UK', 1)", name)
        Dim b = Opened("/admin/retailers.aspx", name & " (8)")
        b.Post("btn_edit_retailer_save", New Dictionary(Of String, String) From {{"tb_edit_retailer_postcode", postcode}, {"lst_edit_retailer_country", "UK_1"}})
        Assert.Contains(message, b.Html)
        Assert.Equal(stored, CStr(Db.Scalar("SELECT CONCAT_WS('|', postcode, latitude, longitude) FROM retailers WHERE id = @p0", id)))
    End Sub

    <Fact>
    Public Sub Posting_a_kitchen_to_facebook_swaps_the_user_token_for_a_page_token_and_posts_its_link()
        Dim name = Db.Unique("Fb retailer"), token = Db.Unique("user-token").Replace(" ", "-")
        Dim retailer = Db.Exec("INSERT INTO retailers (name, account_number, active) VALUES (@p0, 9, 1)", name)
        Dim project = Db.Exec("INSERT INTO your_projects (project_type, retailer_id, brief, project_date, active) VALUES (1, @p0, 'A kitchen', NOW(), 1)", retailer)
        Dim image = Db.Exec("INSERT INTO your_project_fader_images (your_project_id, original_filename, active) VALUES (@p0, 'k.jpg', 1)", project)
        Dim b = Opened("/admin/your_kitchens.aspx", name & " - ")
        b.Post(Nothing, New Dictionary(Of String, String) From {{"__EVENTTARGET", b.NameOf_("bl_tabs")}, {"__EVENTARGUMENT", "3"}})
        Assert.Contains("http://127.0.0.1:8094/en_US/sdk.js#", b.Html)
        b.Post("btn_post", New Dictionary(Of String, String) From {{"hf_a_t", token}, {"tb_your_kitchen_fb_post_name", name}, {"lst_images", image.ToString}})
        Dim post = Recorded("facebook-feed.txt").Single(Function(l) l.EndsWith(vbTab & "page-" & token))
        Assert.StartsWith("100000000000002" & vbTab & "http://dev.yourkitchens.example/YourKitchens/", post)
        Assert.Contains("/YourKitchen/" & project & vbTab, post)
        Assert.Equal(1, CInt(Db.Scalar("SELECT COUNT(*) FROM facebook_posts WHERE item_type = 1 AND item_id = @p0 AND name = @p1", project, name)))
    End Sub
End Class
