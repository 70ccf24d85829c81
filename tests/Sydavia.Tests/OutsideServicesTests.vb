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

    ''' <summary>Signed in, the admin list page with the item showing the text opened.</summary>
    Private Shared Function Opened(path As String, item As String) As Browser
        Dim b = Browser.SignedIn()
        b.Get(path)
        b.Post(b.ListItem(item))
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
End Class
