''' <summary>
''' The back-office content pages: your kitchens (projects, products, slideshow, Facebook), project
''' of the season, news, the literature library, the home carousels, the image manager and the KM
''' guarantee registrations. Each test signs in as a master admin of its own, since a second sign-in
''' with one account ends the first one's session.
''' </summary>
Partial Public Class AdminContentTests

    ''' <summary>
    ''' Each call signs in a new staff account, so one test's sign-in never ends another's session.
    ''' </summary>
    Private Shared Function SignedIn(path As String) As Browser
        Dim b = Browser.SignedInStaff().Browser
        b.Get(path)
        Return b
    End Function

    ''' <summary>
    ''' The list item is found by its visible label, so the item must already be in the list when
    ''' the page opens.
    ''' </summary>
    Private Shared Function Opened(path As String, item As String) As Browser
        Dim b = SignedIn(path)
        b.Post(b.ListItem(item))
        Return b
    End Function

    ''' <summary>The button of the repeater row whose label shows the text, as Post takes it.</summary>
    Private Shared Function RowButton(b As Browser, text As String, button As String) As String
        ' The regex captures the repeater name and the row's ctl id from the label's id. The text
        ' is HTML-encoded and then regex-escaped so characters such as & or ( match literally, and
        ' '<' must follow it directly so a longer label does not match. For example,
        ' rpt_x_ctl01_lbl_caption">Cap< with button btn_image_up gives rpt_x$ctl01$btn_image_up.
        Dim m = Regex.Match(b.Html, "(rpt_\w+?)_(ctl\d+)_lbl_\w+"">" & Regex.Escape(WebUtility.HtmlEncode(text)) & "<")
        Assert.True(m.Success, "no row " & text)
        Return m.Groups(1).Value & "$" & m.Groups(2).Value & "$" & button
    End Function

    Private Shared Function Values(b As Browser, list As String) As String()
        ' Finds the select whose name ends in $ followed by the list name. Singleline lets .*?
        ' span lines, and laziness stops it at the first </select>. If no select matches, the
        ' empty match yields an empty array.
        Dim html = Regex.Match(b.Html, "<select[^>]*\$" & list & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(html, "<option[^>]*value=""([^""]*)""").Select(Function(m) m.Groups(1).Value).ToArray
    End Function

    ''' <summary>A blank 24-bit bitmap: the uploads check only the ".jpg" name, the resizer reads any image.</summary>
    Private Shared Function Picture(width As Integer, height As Integer) As Byte()
        ' Bitmap rows are padded to a multiple of 4 bytes: width 5 gives 15 bytes, rounded to 16,
        ' while width 1300 gives 3900, already a multiple of 4.
        Dim row = (width * 3 + 3) And Not 3, stream As New IO.MemoryStream, w As New IO.BinaryWriter(stream)
        ' The file header holds the signature, the total size (54 header bytes plus the pixel
        ' bytes), a reserved zero and the pixel-data offset of 54.
        w.Write(New Byte() {66, 77}) : w.Write(54 + row * height) : w.Write(0) : w.Write(54)
        ' The 40-byte info header holds width, height, one plane and 24 bits per pixel, then 24
        ' zero bytes for compression, image size, resolution and palette fields.
        w.Write(40) : w.Write(width) : w.Write(height) : w.Write(CShort(1)) : w.Write(CShort(24)) : w.Write(New Byte(23) {})
        ' All-zero pixel bytes make a black picture; only its size matters to the tests.
        w.Write(New Byte(row * height - 1) {})
        Return stream.ToArray
    End Function

    ''' <summary>Uploads the pictures through the image manager into a new folder of the section.</summary>
    Private Shared Function Uploaded(b As Browser, section As String, ParamArray pictures As (Name As String, Data As Byte())()) As String
        Dim folder = Db.Unique("Batch")
        b.Get("/admin/image_manager.aspx")
        ' Every picture is sent under the field fu_1, as one multi-file upload.
        b.Post("btn_upload", New Dictionary(Of String, String) From {{"tb_folder_name", folder}, {"lst_image_types", section}},
               pictures.Select(Function(p) ("fu_1", p.Name, p.Data)).ToArray)
        ' The message names the section with underscores as spaces, so "your_projects" reads "your
        ' projects section", and it must count every picture sent.
        Assert.Equal(pictures.Length & " files have been saved to the " & section.Replace("_", " ") & " section.", b.Text("lbl_feedback"))
        Return folder
    End Function

    ''' <summary>Width and height of a picture the site resized (it writes PNG data).</summary>
    Private Shared Function Size(path As String) As (Width As Integer, Height As Integer)
        Dim png = New HttpClient().GetByteArrayAsync(Browser.BaseUrl & path).Result
        ' PNG stores width at bytes 16–19 and height at 20–23, big-endian. Only the low two bytes
        ' of each are read, which holds for sizes under 65536; for example, 1250 is 4*256 + 226.
        Return (png(18) * 256 + png(19), png(22) * 256 + png(23))
    End Function

    Private Shared Function NewRetailer(name As String) As Long
        ' Returns the new row's id, which the tests pass on as the retailer id.
        Return Db.Exec("INSERT INTO retailers (name, account_number, active) VALUES (@p0, 7, 1)", name)
    End Function

    Private Shared Function NewProject(retailerId As Long, Optional type As Integer = 1) As Long
        ' The fixed date 2023-04-03 is why projects open by the label "shop - 03/04/2023".
        Return Db.Exec("INSERT INTO your_projects (project_type, retailer_id, brief, project_date, active) VALUES (@p0, @p1, 'Sunny brief', '2023-04-03', 1)", type, retailerId)
    End Function

    ' ---- your kitchens: projects and their products ----

    <Fact>
    Public Sub Adding_a_project_for_a_retailer_then_editing_it_saves_both_times()
        Dim shop = Db.Unique("Project shop"), retailer = NewRetailer(shop)
        Dim b = SignedIn("/admin/your_kitchens.aspx")
        b.Post("btn_list_item_add")
        ' The new record's id is read from the first ft_control_<id>_ in the form that the add
        ' press opens.
        Dim id = CLng(Regex.Match(b.Html, "ft_control_(\d+)_").Groups(1).Value)
        b.Post("btn_edit_project_save", New Dictionary(Of String, String) From {
            {"cb_edit_project_active", "on"}, {"lst_project_types", "2"}, {"lst_retailers", CStr(retailer)},
            {"tb_edit_project_brief", "A bright bathroom"}, {"tb_edit_project_date", "03/04/2023"}})
        Assert.Contains(shop & " - 03/04/2023 has been added.", b.Html)
        Assert.Equal($"1|2|{retailer}|A bright bathroom|2023-04-03", CStr(Db.Scalar("SELECT CONCAT_WS('|', active, project_type, retailer_id, brief, DATE(project_date)) FROM your_projects WHERE id = @p0", id)))
        b.Post(b.ListItem(shop & " - 03/04/2023"))
        ' Only the brief is sent on the second save; the checks after it expect the brief changed
        ' and lock_user_id back at 0.
        b.Post("btn_edit_project_save", New Dictionary(Of String, String) From {{"tb_edit_project_brief", "A brighter bathroom"}})
        Assert.Contains(shop & " - 03/04/2023 has been saved.", b.Html)
        Assert.Equal("A brighter bathroom|0", CStr(Db.Scalar("SELECT CONCAT_WS('|', brief, lock_user_id) FROM your_projects WHERE id = @p0", id)))
    End Sub

    <Fact>
    Public Sub Products_are_linked_from_the_chosen_range_once_each_and_the_choice_survives_an_add()
        Dim shop = Db.Unique("Product shop"), project = NewProject(NewRetailer(shop))
        Dim name = Db.Unique("Linked"), range = AdminCatalogueTests.NewRange(name), type = AdminCatalogueTests.NewFinishType("Matt")
        Dim sage = AdminCatalogueTests.NewProduct(range, AdminCatalogueTests.NewFinish("Sage", type))
        Dim oak = AdminCatalogueTests.NewProduct(range, AdminCatalogueTests.NewFinish("Oak", type))
        ' A range outside every collection: a choice reset to "no collection" would list it.
        Dim stray = Db.Exec("INSERT INTO ranges (active, public_item, range_name, range_code, collection_id) VALUES (1, 1, @p0, 'RC', 0)", Db.Unique("Stray"))
        Dim b = Opened("/admin/your_kitchens.aspx", shop & " - 03/04/2023")
        b.Tab(1)
        Assert.Contains("No products linked.", b.Html)
        b.Post("lst_retailer_display_collections", New Dictionary(Of String, String) From {{"lst_retailer_display_collections", CStr(Db.Scalar("SELECT collection_id FROM ranges WHERE id = @p0", range))}})
        b.Post("lst_retailer_display_ranges", New Dictionary(Of String, String) From {{"lst_retailer_display_ranges", CStr(range)}})
        ' Collection, then range, then product: each post fills the next list, and the add button
        ' links the product that is selected.
        b.Post("btn_edit_project_product_add", New Dictionary(Of String, String) From {{"lst_retailer_display_products", CStr(sage)}})
        ' After an add, the range list must still hold the chosen collection's ranges. If the
        ' choice had been reset to no collection, the stray range would appear.
        Assert.DoesNotContain(CStr(stray), Values(b, "lst_retailer_display_ranges"))
        b.Post("btn_edit_project_product_add", New Dictionary(Of String, String) From {{"lst_retailer_display_products", CStr(oak)}})
        Assert.Contains(name & " Matt Sage", b.Html)
        Assert.Contains(name & " Matt Oak", b.Html)
        ' Linking Sage a second time is refused, and the count stays at 2.
        b.Post("btn_edit_project_product_add", New Dictionary(Of String, String) From {{"lst_retailer_display_products", CStr(sage)}})
        Assert.Contains("The selected product already exists for this project", b.Html)
        Assert.Equal(2, Db.Count("SELECT COUNT(*) FROM your_project_products WHERE your_project_id = @p0", project))
        ' Deleting Sage's row must leave Oak as the project's only linked product.
        b.Post(RowButton(b, name & " Matt Sage", "btn_delete_project_product"))
        Assert.Equal(oak, CLng(Db.Scalar("SELECT product_id FROM your_project_products WHERE your_project_id = @p0", project)))
    End Sub

    ' ---- the project's slideshow ----

    <Fact>
    Public Sub An_imported_folder_becomes_the_slideshow_in_resized_pictures_which_can_be_reordered_and_removed()
        Dim shop = Db.Unique("Slide shop"), project = NewProject(NewRetailer(shop))
        Dim b = SignedIn("/admin/image_manager.aspx")
        ' Porch is larger than both output sizes, while hall stays small, so only porch's sizes
        ' show the resizing.
        Dim folder = Uploaded(b, "your_projects", ("porch.jpg", Picture(1300, 400)), ("hall.jpg", Picture(10, 10)))
        b.Get("/admin/your_kitchens.aspx")
        b.Post(b.ListItem(shop & " - 03/04/2023"))
        b.Tab(2)
        b.Post("btn_apply_your_kitchen_image_folder", New Dictionary(Of String, String) From {{"lst_your_kitchen_new_image_folder", folder}})
        Dim porch = CLng(Db.Scalar("SELECT id FROM your_project_fader_images WHERE your_project_id = @p0 AND original_filename = 'porch.jpg'", project))
        Assert.Equal(2, Db.Count("SELECT COUNT(*) FROM your_project_fader_images WHERE your_project_id = @p0", project))
        ' The full size is scaled to width 1250, so 400*1250/1300 ≈ 384.6 becomes 385. The
        ' thumbnail's 1136 is 1250*350/385 rounded down, which is the full size scaled to height
        ' 350.
        Assert.Equal((1250, 385), Size($"/images/your_projects/{project}/fullsize/{porch}.jpg"))
        Assert.Equal((1136, 350), Size($"/images/your_projects/{project}/thumbnail/{porch}.jpg"))
        ' Once applied, a folder no longer appears among the folders that can be imported.
        Assert.DoesNotContain(folder, Values(b, "lst_your_kitchen_new_image_folder"))
        Dim order = Function() CStr(Db.Scalar("SELECT GROUP_CONCAT(original_filename ORDER BY display_order) FROM your_project_fader_images WHERE your_project_id = @p0", project))
        ' The test takes whichever picture comes first rather than assuming the import order;
        ' moving that one down must change the first name.
        Dim first = order().Split(","c)(0)
        b.Post(RowButton(b, first, "btn_image_down"))
        Assert.NotEqual(first, order().Split(","c)(0))
        b.Post(RowButton(b, "porch.jpg", "btn_delete_image"))
        Assert.Equal("hall.jpg", order())
        ' After the delete, the one remaining picture is renumbered to display_order 1.
        Assert.Equal(1, CInt(Db.Scalar("SELECT display_order FROM your_project_fader_images WHERE your_project_id = @p0", project)))
        ' The removed picture waits among the unused ones, to be added again.
        Assert.Contains(porch & "_porch.jpg", Values(b, "lst_images"))
    End Sub

    ' ---- posting to Facebook ----

    ''' <summary>The project's Facebook tab with one slideshow picture; returns the picture's id.</summary>
    Private Shared Function FacebookTab(ByRef b As Browser) As (Project As Long, Image As Long)
        Dim shop = Db.Unique("Fb shop"), project = NewProject(NewRetailer(shop))
        ' Inserts one active slideshow picture directly, so the Facebook tab has an image to
        ' offer.
        Dim image = Db.Exec("INSERT INTO your_project_fader_images (your_project_id, original_filename, display_order, image_position, active) VALUES (@p0, 'porch.jpg', 1, 2, 1)", project)
        b = Opened("/admin/your_kitchens.aspx", shop & " - 03/04/2023")
        b.Tab(3)
        Return (project, image)
    End Function

    <Fact>
    Public Sub A_post_to_facebook_is_recorded_with_the_project_thumbnail()
        ' b is passed ByRef, so the helper's signed-in browser comes back through it.
        Dim b As Browser = Nothing, tab = FacebookTab(b)
        ' The post description is filled in advance from the project's brief, "Sunny brief", set
        ' by NewProject.
        Assert.Equal("Sunny brief", b.Fields().First(Function(f) f.Key.EndsWith("$tb_your_kitchen_fb_post_description")).Value.Trim)
        Assert.Contains("http://127.0.0.1:8094/en_US/sdk.js#", b.Html)
        ' A unique token lets the feed line for this test be picked out with Single.
        Dim token = Db.Unique("user-token").Replace(" ", "-")
        b.Post("btn_post", New Dictionary(Of String, String) From {{"hf_a_t", token}, {"tb_your_kitchen_fb_post_name", "Our porch"}, {"lst_images", CStr(tab.Image)}})
        ' The stand-in's feed holds the post, made with the page token the user token was swapped for.
        Dim post = OutsideServicesTests.Recorded("facebook-feed.txt").Single(Function(l) l.EndsWith(vbTab & "page-" & token))
        Assert.StartsWith("100000000000002" & vbTab & "http://dev.yourkitchens.example/YourKitchens/", post)
        Assert.Contains("/YourKitchen/" & tab.Project & vbTab, post)
        Dim thumbnail = $"images/your_projects/{tab.Project}/thumbnail/{tab.Image}.jpg"
        ' The stored image is the project thumbnail path, relative and with no leading slash.
        Assert.Equal(thumbnail, CStr(Db.Scalar("SELECT image_filename FROM facebook_posts WHERE item_type = 1 AND item_id = @p0 AND name = 'Our porch'", tab.Project)))
        Assert.Contains(thumbnail, b.Html)
        Assert.DoesNotContain("Not posted yet.", b.Html)
    End Sub

    <Fact>
    Public Sub A_post_facebook_refuses_is_undone_and_its_error_shown()
        Dim b As Browser = Nothing, tab = FacebookTab(b)
        ' Without a signed-in Facebook user the Graph API refuses the page token.
        b.Post("btn_post", New Dictionary(Of String, String) From {{"hf_a_t", ""}, {"tb_your_kitchen_fb_post_name", "Refused"}, {"lst_images", CStr(tab.Image)}})
        Assert.Contains("FACEBOOK POST ERROR: ", b.Html)
        Assert.Contains("(400) Bad Request", b.Html)
        Assert.Contains("div_error_popup"").style.visibility = 'visible'", b.Html)
        ' The refused post leaves no facebook_posts row for the project, and the tab still shows
        ' "Not posted yet."
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM facebook_posts WHERE item_type = 1 AND item_id = @p0", tab.Project))
        Assert.Contains("Not posted yet.", b.Html)
    End Sub

    <Fact>
    Public Sub Without_a_facebook_sign_in_the_tab_sends_to_the_facebook_login_which_returns_to_your_kitchens()
        Dim b As Browser = Nothing
        FacebookTab(b)
        ' The hidden redirect button leads first to the Facebook login page with target=yk.
        ' Pressing it there again returns to your kitchens.
        b.Post("btn_hidden_redirect")
        Assert.Equal("/admin/facebook_login.aspx?target=yk", b.Url.PathAndQuery)
        Assert.Contains("http://127.0.0.1:8094/en_US/sdk.js#xfbml=1&version=v2.12&appId=100000000000001", b.Html)
        b.Post("btn_hidden_redirect")
        Assert.Equal("/admin/your_kitchens.aspx", b.Url.AbsolutePath)
    End Sub

    ' ---- project of the season ----

    <Fact>
    Public Sub A_season_takes_three_distinct_entries_of_its_type()
        Dim retailer = NewRetailer(Db.Unique("Season shop"))
        ' Three projects of type 2 for one retailer fill the three entry slots.
        Dim entries = Enumerable.Range(0, 3).Select(Function(i) NewProject(retailer, 2)).ToArray
        Dim b = SignedIn("/admin/project_of_the_season.aspx")
        b.Post("btn_list_item_add")
        Dim id = CLng(Regex.Match(b.Html, "ft_control_(\d+)_").Groups(1).Value)
        ' Choosing type 2 fills the entry lists with projects of that type, so the third new
        ' project is offered in entry 3.
        b.Post("lst_project_types", New Dictionary(Of String, String) From {{"lst_project_types", "2"}})
        Assert.Contains(CStr(entries(2)), Values(b, "lst_entry_3"))
        Dim season = Values(b, "lst_season")(1)
        ' Only entry 2 varies, so choice(entries(0)) repeats entry 1 and choice(entries(1)) makes
        ' all three distinct.
        Dim choice = Function(second As Long) New Dictionary(Of String, String) From {
            {"cb_edit_active", "on"}, {"lst_season", season}, {"lst_entry_1", CStr(entries(0))}, {"lst_entry_2", CStr(second)}, {"lst_entry_3", CStr(entries(2))}}
        b.Post("btn_edit_save", choice(entries(0)))
        Assert.Contains("Entry selections must be unique", b.Html)
        ' The record created by add stays at active -1 after a refused save and becomes 1 only on
        ' a valid one.
        Assert.Equal(-1, CInt(Db.Scalar("SELECT active FROM project_of_the_season WHERE id = @p0", id)))
        b.Post("btn_edit_save", choice(entries(1)))
        Assert.Contains(" has been added.", b.Html)
        ' The season value is parsed as dd/MM/yyyy and reformatted as yyyy-MM-dd to match what
        ' DATE() returns.
        Assert.Equal($"2|{Date.ParseExact(season, "dd/MM/yyyy", Nothing):yyyy-MM-dd}|{entries(0)}|{entries(1)}|{entries(2)}", CStr(Db.Scalar("SELECT CONCAT_WS('|', project_type, DATE(season_start_date), your_project_id_1, your_project_id_2, your_project_id_3) FROM project_of_the_season WHERE id = @p0 AND active = 1", id)))
    End Sub

    <Fact>
    Public Sub A_season_offers_delete_only_until_its_voting_starts()
        Dim season = Db.Unique("Season")
        ' The label the list shows for a season is its title with the start date and time in
        ' brackets, which Opened uses below.
        Dim id = Db.Exec("INSERT INTO project_of_the_season (project_type, season_title, season_start_date, your_project_id_1, your_project_id_2, your_project_id_3, active) VALUES (1, @p0, '2026-09-01', 1, 2, 3, 1)", season)
        Dim b = Opened("/admin/project_of_the_season.aspx", season & " (01/09/2026 00:00:00)")
        Assert.NotNull(b.NameOf_("btn_edit_delete"))
        Assert.Equal("", b.Text("lbl_voting_started"))
        ' The test returns to the list, adds a vote and reopens the season, so the page checks for
        ' votes again.
        b.Get("/admin/project_of_the_season.aspx")
        ' One vote row for the season is enough to count as voting started.
        Db.Exec("INSERT INTO pos_votes (pos_id, your_project_id, ip_address, vote_timestamp) VALUES (@p0, 2, '10.0.0.1', NOW())", id)
        b.Post(b.ListItem(season & " (01/09/2026 00:00:00)"))
        Assert.Equal("Voting has started, so this season cannot be deleted.", b.Text("lbl_voting_started"))
        Assert.Null(b.NameOf_("btn_edit_delete"))
    End Sub
End Class
