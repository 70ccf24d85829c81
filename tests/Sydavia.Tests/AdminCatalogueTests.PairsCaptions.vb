''' <summary>The associated ranges page and the caption builder.</summary>
Partial Public Class AdminCatalogueTests

    ' ---- associated ranges ----

    <Fact>
    Public Sub Two_ranges_are_paired_edited_and_unpaired()
        Dim first = Db.Unique("Apair"), second = Db.Unique("Bpair")
        Dim firstId = NewRange(first), secondId = NewRange(second)
        Dim b = SignedIn()
        b.Get("/admin/associated_ranges.aspx")
        ' Add opens an empty pair form. Choosing in lst_ranges_1 posts back before the save post
        ' fills lst_ranges_2 and the active box.
        b.Post("btn_list_item_add")
        b.Post("lst_ranges_1", New Dictionary(Of String, String) From {{"lst_ranges_1", CStr(secondId)}})
        b.Post("btn_edit_associated_range_save", New Dictionary(Of String, String) From {{"cb_edit_associated_range_feature_active", "on"}, {"lst_ranges_2", CStr(firstId)}})
        ' The pair is expected with the first range as range_1_id and the label "first + second",
        ' even though secondId was picked in lst_ranges_1.
        Assert.Contains(first & " + " & second & " has been added.", b.Html)
        ' The active flag is the query's third parameter, so the same query checks the pair before
        ' and after the edit.
        Dim pair = "SELECT COUNT(*) FROM associated_ranges WHERE range_1_id = @p0 AND range_2_id = @p1 AND active = @p2"
        Assert.Equal(1, Db.Count(pair, firstId, secondId, 1))
        b.Post(b.ListItem(first & " + " & second))
        ' Posting Nothing for the active box unticks it, and the saved pair is then expected with
        ' active = 0.
        b.Post("btn_edit_associated_range_save", New Dictionary(Of String, String) From {{"cb_edit_associated_range_feature_active", Nothing}})
        Assert.Contains(first & " + " & second & " has been saved.", b.Html)
        Assert.Equal(1, Db.Count(pair, firstId, secondId, 0))
        b.Post(b.ListItem(first & " + " & second))
        b.Post("btn_edit_associated_range_delete")
        ' After the delete, no pair row starts with the first range.
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM associated_ranges WHERE range_1_id = @p0", firstId))
    End Sub

    ' ---- captions ----

    ''' <summary>Ranges of captioned collections, each with its finish types and their finishes.</summary>
    <Fact>
    Public Sub The_caption_of_a_library_image_names_its_range_finish_type_and_finishes()
        Dim name = Db.Unique("Caprange")
        Dim collection = NewCollection(name & " coll")
        ' The caption covers ranges of collections that have display_in_caption set, so the flag
        ' is set before any range is added.
        Db.Exec("UPDATE collections SET display_in_caption = 1 WHERE id = @p0", collection)
        Dim range = NewRange(name, collection)
        Dim type = NewFinishType(Db.Unique("Painted"))
        ' The image shows the Ash product. Bare product_images rows also link it to a Birch
        ' product of the same range and a Cedar product of a second range in the same collection.
        Dim image = NewImage(NewProduct(range, NewFinish("Ash", type)))
        Db.Exec("INSERT INTO product_images (image_id, product_id) VALUES (@p0, @p1)", image, NewProduct(range, NewFinish("Birch", type)))
        Db.Exec("INSERT INTO product_images (image_id, product_id) VALUES (@p0, @p1)", image, NewProduct(NewRange(name & " two", collection), NewFinish("Cedar", type)))
        Dim typeName = CStr(Db.Scalar("SELECT name FROM finish_types WHERE id = @p0", type))
        ' A browser that is not signed in is enough for the captions page.
        Dim b As New Browser
        b.Get("/captions.aspx")
        b.Post("btn_generate_caption", New Dictionary(Of String, String) From {{"tb_image_name", CStr(image)}})
        ' Finishes of one range and type follow the type name and are joined with "and".
        Assert.Contains("<span class='range'>" & name & "</span> in " & typeName & " Ash and Birch", b.Html)
        ' The next range names its finish type too, though it is the same one.
        Assert.Contains(" with <span class='range'>" & name & " two</span> in " & typeName & " Cedar", b.Html)
        ' A non-numeric id gets "Invalid image ID" instead of a caption.
        b.Post("btn_generate_caption", New Dictionary(Of String, String) From {{"tb_image_name", "x"}})
        Assert.Equal("Invalid image ID", b.Text("lbl_caption_result"))
    End Sub
End Class
