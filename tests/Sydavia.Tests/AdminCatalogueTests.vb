''' <summary>
''' The back-office catalogue, signed in as a master admin of the tests' own: here the ranges page
''' with its tabs and the required-list rule; finish types and finishes, associated ranges
''' and captions are in the other AdminCatalogueTests files. Every row a test reads is its own.
''' </summary>
Public Class AdminCatalogueTests

    ''' <summary>A master admin of these tests' own: a sign-in ends the user's other sessions, and other tests sign in as the seeded admin.</summary>
    Private Shared ReadOnly AdminEmail As New Lazy(Of String)(Function() Db.NewStaff().Email)

    Friend Shared Function SignedIn() As Browser
        ' Every browser in this class signs in as the one staff member that AdminEmail creates on
        ' first use, so these sign-ins leave the seeded admin's sessions alone.
        Return Browser.SignedIn(AdminEmail.Value)
    End Function

    ''' <summary>A signed-in browser on the page with the list item opened.</summary>
    Friend Shared Function Open(path As String, text As String) As Browser
        Dim b = SignedIn()
        b.Get(path)
        ' ListItem finds the list entry with this text, and posting it opens that entry's edit
        ' form.
        b.Post(b.ListItem(text))
        Return b
    End Function

    ''' <summary>A signed-in browser that pressed the page's Add button, then the form's save button with the values.</summary>
    Friend Shared Function AddThrough(path As String, save As String, values As Dictionary(Of String, String)) As Browser
        Dim b = SignedIn()
        b.Get(path)
        ' btn_list_item_add opens the empty add form, and the next post submits it with the given
        ' values.
        b.Post("btn_list_item_add")
        b.Post(save, values)
        Return b
    End Function

    Friend Shared Function NewCollection(name As String) As Long
        ' The short and full collection names are both the given name, so the range list labels
        ' built on it end in "<name> coll".
        Return Db.Exec("INSERT INTO collections (active, public_item, collection_name, collection_full_name, display_order) VALUES (1, 1, @p0, @p0, 1)", name)
    End Function

    Friend Shared Function NewRange(name As String, collectionId As Long) As Long
        ' The fixed code 'RC', page title 'Title' and page description 'Page words' are what the
        ' list labels and the archived-range checks expect. Db.Exec's result is returned as the
        ' new range's id.
        Return Db.Exec("INSERT INTO ranges (active, public_item, range_name, range_code, collection_id, range_description, page_title, page_description) VALUES (1, 1, @p0, 'RC', @p1, 'Words', 'Title', 'Page words')", name, collectionId)
    End Function

    ''' <summary>A range in a collection of its own, shown on the list as "name (RC) - name coll".</summary>
    Friend Shared Function NewRange(name As String) As Long
        Return NewRange(name, NewCollection(name & " coll"))
    End Function

    Friend Shared Function NewFinishType(name As String) As Long
        ' include_in_name = 1 makes the type show on its list as "<name> (Show)".
        Return Db.Exec("INSERT INTO finish_types (active, public_item, name, include_in_name, display_on_site) VALUES (1, 1, @p0, 1, 1)", name)
    End Function

    ''' <summary>A finish of the type, or of a new type of its own.</summary>
    Friend Shared Function NewFinish(name As String, Optional typeId As Long = 0) As Long
        ' A typeId of 0 means no type was given, so a type named "<name> type" is made. The finish
        ' then lists as "<name> type <name>".
        If typeId = 0 Then typeId = NewFinishType(name & " type")
        ' Every finish made here has code 'FC', which the finish type's tab shows after the finish
        ' name.
        Return Db.Exec("INSERT INTO finishes (active, public_item, finish_name, finish_code, finish_type_id) VALUES (1, 1, @p0, 'FC', @p1)", name, typeId)
    End Function

    Friend Shared Function NewProduct(rangeId As Long, finishId As Long) As Long
        Return Db.Exec("INSERT INTO products (active, public_item, range_id, finish_id) VALUES (1, 1, @p0, @p1)", rangeId, finishId)
    End Function

    ''' <summary>A library image (written by the image library in real use) showing the product.</summary>
    Friend Shared Function NewImage(productId As Long) As Long
        ' Each image gets a unique file name, and all four date columns take NOW().
        Dim id = Db.Exec("INSERT INTO library_images (original_filename, description, publish, original_file_date, shoot_date, discontinued_date, availability_date) VALUES (@p0, '', 1, NOW(), NOW(), NOW(), NOW())", Db.Unique("img") & ".jpg")
        ' The link row copies the product's collection, range, finish type and finish ids through
        ' joins. A product id with no matching range or finish would insert no row.
        Db.Exec("INSERT INTO product_images (image_id, product_id, collection_id, range_id, finish_type_id, finish_id) SELECT @p0, p.id, r.collection_id, r.id, f.finish_type_id, f.id FROM products p JOIN ranges r ON r.id = p.range_id JOIN finishes f ON f.id = p.finish_id WHERE p.id = @p1", id, productId)
        Return id
    End Function

    ' ---- ranges ----

    <Fact>
    Public Sub Adding_a_range_saves_it_in_its_collection()
        Dim name = Db.Unique("Addrange")
        Dim collection = NewCollection(name & " coll")
        ' The name, code and collection give the list label "<name> (AR1) - <name> coll" that the
        ' added message is checked for.
        Dim b = AddThrough("/admin/ranges.aspx", "btn_edit_range_save", New Dictionary(Of String, String) From {
            {"cb_edit_range_active", "on"}, {"tb_edit_range_name", name}, {"tb_edit_range_code", "AR1"},
            {"tb_edit_range_page_title", "Its title"}, {"lst_collections", CStr(collection)}})
        Assert.Contains(name & " (AR1) - " & name & " coll has been added.", b.Html)
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM ranges WHERE range_name = @p0 AND collection_id = @p1 AND active = 1 AND page_title = 'Its title'", name, collection))
    End Sub

    <Fact>
    Public Sub Editing_a_range_saves_it()
        Dim name = Db.Unique("Editrange")
        Dim id = NewRange(name)
        Dim b = Open("/admin/ranges.aspx", name & " (RC) - " & name & " coll")
        ' Ticking tailored fit should save tailored_fit = 1. A finished save is also expected to
        ' put lock_user_id back to 0.
        b.Post("btn_edit_range_save", New Dictionary(Of String, String) From {{"tb_edit_range_description", "New words"}, {"cb_edit_range_tailored_fit", "on"}})
        Assert.Contains(name & " (RC) - " & name & " coll has been saved.", b.Html)
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM ranges WHERE id = @p0 AND range_description = 'New words' AND tailored_fit = 1 AND lock_user_id = 0", id))
    End Sub

    <Fact>
    Public Sub A_range_saves_a_change_made_after_a_switch_to_another_tab_and_back()
        Dim name = Db.Unique("Backrange")
        Dim id = NewRange(name)
        Dim b = Open("/admin/ranges.aspx", name & " (RC) - " & name & " coll")
        ' The edit form is on tab 0, so the test goes to the products tab and back before saving.
        b.Tab(1)
        ' A person looks at the products for a moment before going back.
        Threading.Thread.Sleep(1000)
        b.Tab(0)
        b.Post("btn_edit_range_save", New Dictionary(Of String, String) From {{"tb_edit_range_description", "Words after tabs"}})
        Assert.Contains(name & " (RC) - " & name & " coll has been saved.", b.Html)
        ' Db.Value reads the stored description, so the check covers the saved text and not just
        ' the message.
        Assert.Equal("Words after tabs", Db.Value("SELECT range_description FROM ranges WHERE id = @p0", id))
    End Sub

    <Fact>
    Public Sub Discontinuing_a_range_moves_its_products_images_and_links_to_the_redundant_tables()
        Dim name = Db.Unique("Oldrange")
        Dim id = NewRange(name)
        ' The range gets one product, one library image of it, a pairing with another range and
        ' one feature row, so every kind of link the discontinue moves exists.
        Dim product = NewProduct(id, NewFinish(Db.Unique("Fin")))
        Dim image = NewImage(product)
        Dim other = NewRange(Db.Unique("Partner"))
        Db.Exec("INSERT INTO associated_ranges (range_1_id, range_2_id, active) VALUES (@p0, @p1, 1)", id, other)
        Db.Exec("INSERT INTO range_features (range_id, feature_id, active) VALUES (@p0, 1, 1)", id)
        Dim b = Open("/admin/ranges.aspx", name & " (RC) - " & name & " coll")
        b.Post("btn_discontinue_range")
        ' The preview names the range and counts its one product and one image before anything is
        ' moved.
        Assert.Equal(name, b.Text("lbl_preview_discontinue_range_name"))
        Assert.Equal("1", b.Text("lbl_preview_product_count"))
        Assert.Equal("1", b.Text("lbl_preview_image_count"))
        b.Post("btn_confirm_discontinue")
        Assert.Contains(name & " has been discontinued.", b.Html)
        ' After the confirm, the range, product, image link, library image, pair and feature row
        ' are all expected gone from the live tables.
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM ranges WHERE id = @p0", id))
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM products WHERE id = @p0", product))
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM product_images WHERE product_id = @p0", product))
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM library_images WHERE id = @p0", image))
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM associated_ranges WHERE range_1_id = @p0", id))
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM range_features WHERE range_id = @p0", id))
        ' The archived rows keep their ids and links: the range with live = 0, redundant_status =
        ' 2 and its page title, and the product still pointing at the range.
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_ranges WHERE id = @p0 AND live = 0 AND redundant_status = 2 AND page_title = 'Title'", id))
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_products WHERE id = @p0 AND range_id = @p1", product, id))
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_product_images WHERE product_id = @p0 AND image_id = @p1", product, image))
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_library_images WHERE id = @p0", image))
    End Sub

    ' ---- products ----

    ''' <summary>A range with a product, opened on the tab.</summary>
    Private Shared Function RangeOnTab(tabIndex As Integer, ByRef rangeId As Long, ByRef productId As Long) As Browser
        Dim name = Db.Unique("Tabrange")
        ' The range lists as "<name> (RC) - <name> coll" because NewRange named its collection
        ' "<name> coll". Both new ids go back through the ByRef parameters.
        rangeId = NewRange(name)
        productId = NewProduct(rangeId, NewFinish(Db.Unique("Fin")))
        Dim b = Open("/admin/ranges.aspx", name & " (RC) - " & name & " coll")
        ' The tests use tab 1 for products, 2 for features, 3 for units, 4 for slider images, 5
        ' for doors and 6 for literature.
        b.Tab(tabIndex)
        Return b
    End Function

    ''' <summary>The library image ids the image-service stand-in was asked for.</summary>
    Private Shared Function ImagesAsked() As String()
        Return IO.File.ReadAllLines("/tmp/sydavia-stubs/images.txt")
    End Function

    <Fact>
    Public Sub Adding_a_product_saves_its_flags_and_sample_door_image_and_asks_the_image_service_for_it()
        Dim range As Long, product As Long
        ' The range opens on tab 1 first. The image and new finish are made afterwards, and tab 1
        ' is posted again so the add post comes from a page rendered after they existed.
        Dim b = RangeOnTab(1, range, product)
        Dim image = NewImage(product)
        Dim finish = NewFinish(Db.Unique("Newfin"))
        b.Tab(1)
        ' The new product takes a different finish from the one RangeOnTab made, ticks stock and
        ' sample door, and picks the image as its sample door picture.
        b.Post("btn_edit_product_add", New Dictionary(Of String, String) From {
            {"lst_product_finishes", CStr(finish)}, {"cb_edit_product_stock", "on"}, {"cb_edit_product_sample_door", "on"}, {"lst_images", CStr(image)}})
        ' The sample door image is stored as the library image id in text form, and the new
        ' product is expected to be active but not public.
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM products WHERE range_id = @p0 AND finish_id = @p1 AND active = 1 AND stock = 1 AND sample_door = 1 AND public_item = 0 AND sample_door_image_filename = @p2", range, finish, CStr(image)))
        Assert.Contains(image & ".jpg", b.Html)
        Assert.Contains(CStr(image), ImagesAsked())
    End Sub

    <Fact>
    Public Sub Applying_a_products_flags_updates_them()
        Dim range As Long, product As Long
        Dim b = RangeOnTab(1, range, product)
        ' Public is unticked and new finish ticked on the existing product, and stock, which is
        ' never ticked, is expected to stay 0.
        b.Post("btn_apply_existing_product_settings", New Dictionary(Of String, String) From {{"cb_edit_existing_public", Nothing}, {"cb_edit_existing_new_finish", "on"}})
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM products WHERE id = @p0 AND public_item = 0 AND new_finish = 1 AND stock = 0", product))
    End Sub

    <Fact>
    Public Sub Deleting_a_product_removes_it()
        Dim range As Long, product As Long
        Dim b = RangeOnTab(1, range, product)
        ' The only product has no image using it, so it is deleted and the tab shows its empty
        ' text.
        b.Post("btn_delete_product")
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM products WHERE id = @p0", product))
        Assert.Contains("This range has no products.", b.Html)
    End Sub

    ''' <summary>Every row button bubbles to the repeater's ItemCommand, which once saved the row's unapplied ticks for any of them.</summary>
    <Fact>
    Public Sub Opening_a_products_discontinue_preview_changes_nothing()
        Dim range As Long, product As Long
        Dim b = RangeOnTab(1, range, product)
        ' The row is changed straight in the database to stock 1 and inactive, then tab 1 is
        ' posted again so the page is rendered from the changed row.
        Db.Exec("UPDATE products SET stock = 1, active = 0 WHERE id = @p0", product)
        b.Tab(1)
        ' Opening the preview with the stock box unticked must leave both values as they were set
        ' above.
        b.Post("btn_discontinue_product", New Dictionary(Of String, String) From {{"cb_edit_existing_stock", Nothing}})
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM products WHERE id = @p0 AND stock = 1 AND active = 0", product))
    End Sub

    <Fact>
    Public Sub A_product_in_use_is_not_deleted()
        Dim range As Long, product As Long
        Dim b = RangeOnTab(1, range, product)
        ' A library image linked to the product is expected to keep it from being deleted.
        NewImage(product)
        b.Post("btn_delete_product")
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM products WHERE id = @p0", product))
    End Sub

    <Fact>
    Public Sub Discontinuing_a_product_archives_it_its_images_and_its_range()
        Dim range As Long, product As Long
        Dim b = RangeOnTab(1, range, product)
        Dim image = NewImage(product)
        ' The tab is posted again after the image exists, and the preview then counts it.
        b.Tab(1)
        b.Post("btn_discontinue_product")
        Assert.Equal("1", b.Text("lbl_preview_image_count"))
        b.Post("btn_confirm_discontinue")
        Assert.Contains("has been discontinued.", b.Html)
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM products WHERE id = @p0", product))
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM library_images WHERE id = @p0", image))
        ' The product is archived with live = 0 and redundant_status = 2, and its image link and
        ' library image are archived with it.
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_products WHERE id = @p0 AND live = 0 AND redundant_status = 2", product))
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_product_images WHERE product_id = @p0 AND image_id = @p1", product, image))
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_library_images WHERE id = @p0", image))
        ' The range stays live; its archived copy carries the page title and description too.
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM ranges WHERE id = @p0", range))
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_ranges WHERE id = @p0 AND live = 1 AND page_title = 'Title' AND page_description = 'Page words'", range))
    End Sub

    <Fact>
    Public Sub Adding_a_product_without_a_finish_is_refused()
        Dim range As Long, product As Long
        Dim b = RangeOnTab(1, range, product)
        ' "0" is the list's placeholder, so the add must be refused with the popup shown, leaving
        ' the range with only RangeOnTab's product.
        b.Post("btn_edit_product_add", New Dictionary(Of String, String) From {{"lst_product_finishes", "0"}, {"cb_edit_product_stock", "on"}})
        Assert.Contains("Please choose a finish", b.Html)
        Assert.Contains("div_error_popup"").style.visibility = 'visible'", b.Html)
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM products WHERE range_id = @p0", range))
    End Sub

    ' ---- the range's other tabs: add one and remove one ----

    <Fact>
    Public Sub A_feature_is_added_to_a_range_and_removed()
        Dim feature = Db.Unique("Feature")
        Dim featureId = Db.Exec("INSERT INTO features (name, display_on_sydavia_site, active) VALUES (@p0, 1, 1)", feature)
        Dim range As Long, product As Long
        Dim b = RangeOnTab(2, range, product)
        ' The added feature becomes the first row's label and is saved as an active range_features
        ' row.
        b.Post("btn_edit_range_feature_add", New Dictionary(Of String, String) From {{"lst_features", CStr(featureId)}})
        Assert.Equal(feature, b.Text("lbl_feature_name_0"))
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM range_features WHERE range_id = @p0 AND feature_id = @p1 AND active = 1", range, featureId))
        ' The delete removes the only feature, and the tab shows its empty text.
        b.Post("btn_delete_feature")
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM range_features WHERE range_id = @p0", range))
        Assert.Contains("This range has no features.", b.Html)
    End Sub

    ''' <summary>Unit pictures are the files of ~/images/range_units (put there by the image manager).</summary>
    <Fact>
    Public Sub A_unit_is_added_to_a_range_and_removed()
        ' Spaces in the unique name become underscores to make a file name for the units folder.
        Dim file = Db.Unique("unit").Replace(" ", "_") & ".jpg"
        ' The path climbs five folders from the test output folder to the site's
        ' src/images/range_units. A one-byte file is enough for it to be offered in the list.
        Dim path = IO.Path.Combine(AppContext.BaseDirectory, "../../../../../src/images/range_units", file)
        IO.File.WriteAllBytes(path, {0})
        Try
            Dim range As Long, product As Long
            Dim b = RangeOnTab(3, range, product)
            b.Post("btn_edit_range_unit_add", New Dictionary(Of String, String) From {{"tb_unit_name", "Tall larder"}, {"lst_images", file}})
            ' The first unit gets display_order 1, and its picture is then marked "(in use)" in
            ' the list.
            Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM range_units WHERE range_id = @p0 AND name = 'Tall larder' AND image_filename = @p1 AND display_order = 1", range, file))
            Assert.Contains(file & " (in use)", b.Html)
            ' A picture in use is offered again under its own file name.
            b.Post("btn_edit_range_unit_add", New Dictionary(Of String, String) From {{"tb_unit_name", "Wall unit"}, {"lst_images", file}})
            Assert.Equal(2, Db.Count("SELECT COUNT(*) FROM range_units WHERE range_id = @p0 AND image_filename = @p1", range, file))
            ' Two delete posts are needed for the two units.
            b.Post("btn_delete_image")
            b.Post("btn_delete_image")
            Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM range_units WHERE range_id = @p0", range))
            Assert.Contains("This range has no units.", b.Html)
        Finally
            ' The picture file is removed even if an assertion fails.
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub A_slider_image_is_added_to_a_range_and_removed()
        Dim range As Long, product As Long
        Dim b = RangeOnTab(1, range, product)
        Dim image = NewImage(product)
        b.Tab(4)
        ' Position 30 is saved as image_position 30 and shown as "30%". The image id in text form
        ' is stored as the file name.
        b.Post("btn_edit_range_image_add", New Dictionary(Of String, String) From {{"lst_images", CStr(image)}, {"lst_image_positions", "30"}})
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM range_fader_images WHERE range_id = @p0 AND image_filename = @p1 AND image_position = 30 AND active = 1", range, CStr(image)))
        Assert.Equal("30%", b.Text("lbl_image_position_0"))
        Assert.Contains(CStr(image), ImagesAsked())
        b.Post("btn_delete_image")
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM range_fader_images WHERE range_id = @p0", range))
    End Sub

    ''' <summary>A range keeps one search image: ticking it on a new door image clears the old one.</summary>
    <Fact>
    Public Sub Door_images_are_added_with_one_search_image_and_removed()
        Dim range As Long, product As Long
        Dim b = RangeOnTab(1, range, product)
        ' Two images of the same product serve as the two doors.
        Dim first = NewImage(product), second = NewImage(product)
        b.Tab(5)
        b.Post("btn_edit_range_door_add", New Dictionary(Of String, String) From {{"tb_range_door_name", "Shaker"}, {"lst_images", CStr(first)}, {"cb_edit_range_door_search_image", "on"}})
        b.Post("btn_edit_range_door_add", New Dictionary(Of String, String) From {{"tb_range_door_name", "Slab"}, {"lst_images", CStr(second)}, {"cb_edit_range_door_search_image", "on"}})
        ' Db.Count is given the search_image column itself, so the expected 0 and 1 are the flags
        ' of Shaker and Slab. Slab, added second, has display_order 2.
        Assert.Equal(0, Db.Count("SELECT search_image FROM range_product_images WHERE range_id = @p0 AND name = 'Shaker' AND image_filename = @p1", range, CStr(first)))
        Assert.Equal(1, Db.Count("SELECT search_image FROM range_product_images WHERE range_id = @p0 AND name = 'Slab' AND image_filename = @p1 AND display_order = 2", range, CStr(second)))
        ' The delete removes Shaker, and Slab's display_order is expected to move from 2 to 1.
        b.Post("btn_delete_door")
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM range_product_images WHERE range_id = @p0 AND name = 'Shaker'", range))
        Assert.Equal(1, Db.Count("SELECT display_order FROM range_product_images WHERE range_id = @p0 AND name = 'Slab'", range))
    End Sub

    ''' <summary>The list offers the documents of the product families of the range's collection.</summary>
    <Fact>
    Public Sub Literature_is_added_to_a_range_and_removed()
        Dim title = Db.Unique("Brochure")
        ' The document belongs to product family 21, and the range's collection is linked to that
        ' same family so the literature list offers it.
        Dim doc = Db.Exec("INSERT INTO documents (title, product_family_id, pdf_original_filename, pdf_file_date, document_type, active) VALUES (@p0, 21, 'range.pdf', CURDATE(), 1, 1)", title)
        Dim name = Db.Unique("Litrange")
        Dim collection = NewCollection(name & " coll")
        Db.Exec("INSERT INTO product_family_collections (product_family_id, collection_id, active) VALUES (21, @p0, 1)", collection)
        Dim range = NewRange(name, collection)
        Dim b = Open("/admin/ranges.aspx", name & " (RC) - " & name & " coll")
        b.Tab(6)
        b.Post("btn_edit_range_literature_add", New Dictionary(Of String, String) From {{"lst_literature_items", CStr(doc)}})
        ' The first literature item gets display_order 1 and its title as row 0's label, and it is
        ' marked "(in use)" in the list.
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM range_literature WHERE range_id = @p0 AND literature_id = @p1 AND display_order = 1", range, doc))
        Assert.Equal(title, b.Text("lbl_literature_item_title_0"))
        Assert.Contains(title & " (in use)", b.Html)
        b.Post("btn_delete_literature_item")
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM range_literature WHERE range_id = @p0", range))
    End Sub

    ' ---- rules: a required list left at its "0" placeholder ----

    ''' <summary>Each add form refuses a save whose required list is left at "Please choose …", and adds nothing.</summary>
    <Theory>
    <InlineData("/admin/ranges.aspx", "btn_edit_range_save", "range", "lst_collections", "Please choose a collection")>
    <InlineData("/admin/finishes.aspx", "btn_edit_finish_close", "finish", "lst_finish_types", "Please choose a finish type")>
    Public Sub A_required_list_left_at_its_placeholder_is_refused(path As String, save As String, item As String, list As String, message As String)
        Dim name = Db.Unique("Unchosen")
        ' Field names are built from the item, for "range" tb_edit_range_name and
        ' tb_edit_range_code, and the required list is left at its "0" placeholder.
        Dim b = AddThrough(path, save, New Dictionary(Of String, String) From {{"tb_edit_" & item & "_name", name}, {"tb_edit_" & item & "_code", "C1"}, {list, "0"}})
        Assert.Contains(message, b.Html)
        Assert.Contains("div_error_popup"").style.visibility = 'visible'", b.Html)
        ' The table is the item's plural: "range" plus "s" gives ranges with range_name, and
        ' "finish" plus "es" gives finishes with finish_name.
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM " & item & If(item = "range", "s", "es") & " WHERE " & item & "_name = @p0", name))
        b.Post("btn_cancel_add")
    End Sub
End Class
