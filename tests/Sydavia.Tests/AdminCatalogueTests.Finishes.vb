''' <summary>The finish types and finishes pages and their rules.</summary>
Partial Public Class AdminCatalogueTests

    ' ---- finish types ----

    <Fact>
    Public Sub Adding_a_finish_type_saves_it()
        Dim name = Db.Unique("Addtype")
        ' The form is sent with the active and include-in-name boxes ticked, so the added message
        ' is expected to show the type as "(Show)", the label that marks include_in_name on the
        ' list.
        Dim b = AddThrough("/admin/finish_types.aspx", "btn_edit_finish_type_close", New Dictionary(Of String, String) From {
            {"cb_edit_finish_type_active", "on"}, {"tb_edit_finish_type_name", name}, {"cb_edit_finish_type_include_in_name", "on"}, {"tb_edit_finish_type_description", "Hand painted"}})
        Assert.Contains(name & " (Show) has been added.", b.Html)
        ' All four saved values sit in one query, so a count of 1 means a single row holds every
        ' one of them.
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM finish_types WHERE name = @p0 AND active = 1 AND include_in_name = 1 AND description = 'Hand painted'", name))
    End Sub

    <Fact>
    Public Sub Editing_a_finish_type_saves_it()
        Dim name = Db.Unique("Edittype")
        Dim id = NewFinishType(name)
        ' NewFinishType stores include_in_name as 1, which is why the list item is found under
        ' "(Show)".
        Dim b = Open("/admin/finish_types.aspx", name & " (Show)")
        ' Posting Nothing for the include-in-name box unticks it. The saved message then shows
        ' "(Hide)" and the row include_in_name = 0. A finished save is also expected to leave
        ' lock_user_id at 0.
        b.Post("btn_edit_finish_type_close", New Dictionary(Of String, String) From {{"cb_edit_finish_type_include_in_name", Nothing}, {"tb_edit_finish_type_SEO_phrase", "painted kitchens"}})
        Assert.Contains(name & " (Hide) has been saved.", b.Html)
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM finish_types WHERE id = @p0 AND include_in_name = 0 AND SEO_phrase = 'painted kitchens' AND lock_user_id = 0", id))
    End Sub

    <Fact>
    Public Sub Discontinuing_an_unused_finish_type_moves_it_to_the_redundant_table()
        Dim name = Db.Unique("Oldtype")
        Dim id = NewFinishType(name)
        Dim b = Open("/admin/finish_types.aspx", name & " (Show)")
        ' Discontinuing takes two posts: the first shows a preview naming the type, and only the
        ' confirm post moves the row.
        b.Post("btn_discontinue_finish_type")
        Assert.Equal(name, b.Text("lbl_preview_discontinue_finish_type_name"))
        b.Post("btn_confirm_discontinue")
        Assert.Contains(name & " has been discontinued", b.Html)
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM finish_types WHERE id = @p0", id))
        ' The archived copy keeps the live row's id and name and is expected with live = 0 and
        ' redundant_status = 2.
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_finish_types WHERE id = @p0 AND name = @p1 AND live = 0 AND redundant_status = 2", id, name))
    End Sub

    ''' <summary>The finishes tab lists the type's finishes; while one uses the type it cannot be discontinued.</summary>
    <Fact>
    Public Sub A_finish_type_in_use_lists_its_finishes_and_offers_no_discontinue()
        Dim name = Db.Unique("Usedtype")
        Dim id = NewFinishType(name)
        Dim finish = Db.Unique("Oak")
        ' One finish of this type is enough for the type to count as in use.
        NewFinish(finish, id)
        Dim b = Open("/admin/finish_types.aspx", name & " (Show)")
        ' The edit form is still offered, since its save button is present, but the discontinue
        ' button is not.
        Assert.Contains("btn_edit_finish_type_close", b.Html)
        Assert.DoesNotContain("btn_discontinue_finish_type", b.Html)
        ' Tab 1 holds the type's finishes, each shown as its name and the 'FC' code that NewFinish
        ' gives it.
        b.Tab(1)
        Assert.Contains(finish & " (FC)", b.Html)
    End Sub

    <Fact>
    Public Sub A_finish_type_name_already_in_use_is_refused()
        Dim taken = Db.Unique("Takentype")
        NewFinishType(taken)
        Dim name = Db.Unique("Renamedtype")
        Dim id = NewFinishType(name)
        Dim b = Open("/admin/finish_types.aspx", name & " (Show)")
        ' The rename to another type's existing name must be refused.
        b.Post("btn_edit_finish_type_close", New Dictionary(Of String, String) From {{"tb_edit_finish_type_name", taken}})
        Assert.Contains("Finish type name is already in use", b.Html)
        ' Besides the message, the page's inline script must make the error popup visible.
        Assert.Contains("div_error_popup"").style.visibility = 'visible'", b.Html)
        ' The row keeps its own name, so the refused rename wrote nothing.
        Assert.Equal(name, CStr(Db.Scalar("SELECT name FROM finish_types WHERE id = @p0", id)))
    End Sub

    ' ---- finishes ----

    <Fact>
    Public Sub Adding_a_finish_saves_its_name_code_type_and_colour()
        Dim name = Db.Unique("Addfin")
        ' The type is made first so its id can be chosen in lst_finish_types. Its name is the
        ' finish name plus " type".
        Dim type = NewFinishType(name & " type")
        Dim b = AddThrough("/admin/finishes.aspx", "btn_edit_finish_close", New Dictionary(Of String, String) From {
            {"cb_edit_finish_active", "on"}, {"tb_edit_finish_name", name}, {"tb_edit_finish_code", "AF1"}, {"lst_finish_types", CStr(type)},
            {"tb_edit_r_value", "12"}, {"tb_edit_g_value", "34"}, {"tb_edit_b_value", "56"}})
        ' A finish is labelled with its type name before its own, which gives "<name> type <name>"
        ' here.
        Assert.Contains(name & " type " & name & " has been added.", b.Html)
        ' The colour is stored as separate r, g and b columns, here 12, 34 and 56 from the three
        ' text boxes.
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM finishes WHERE finish_name = @p0 AND finish_code = 'AF1' AND finish_type_id = @p1 AND active = 1 AND r_value = 12 AND g_value = 34 AND b_value = 56", name, type))
    End Sub

    <Fact>
    Public Sub Editing_a_finish_saves_it()
        Dim name = Db.Unique("Editfin")
        ' With no type given, NewFinish makes one named "<name> type", which gives the list label
        ' used to open the finish.
        Dim id = NewFinish(name)
        Dim b = Open("/admin/finishes.aspx", name & " type " & name)
        b.Post("btn_edit_finish_close", New Dictionary(Of String, String) From {{"tb_edit_finish_code", "EF2"}, {"tb_edit_k_value", "90"}})
        Assert.Contains(name & " type " & name & " has been saved.", b.Html)
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM finishes WHERE id = @p0 AND finish_code = 'EF2' AND k_value = 90 AND lock_user_id = 0", id))
    End Sub

    <Fact>
    Public Sub Discontinuing_a_finish_archives_it_with_its_products_images_and_their_range()
        Dim name = Db.Unique("Oldfin")
        Dim id = NewFinish(name)
        Dim range = NewRange(Db.Unique("Finrange"))
        ' The finish is used by one product in a new range, and that product is shown by one
        ' library image, so the discontinue has a product, an image and a range to archive.
        Dim product = NewProduct(range, id)
        Dim image = NewImage(product)
        Dim b = Open("/admin/finishes.aspx", name & " type " & name)
        b.Post("btn_discontinue_finish")
        Assert.Equal(name, b.Text("lbl_preview_discontinue_finish_name"))
        ' The preview counts the finish's products: one here.
        Assert.Equal("1", b.Text("lbl_preview_product_count"))
        b.Post("btn_confirm_discontinue")
        Assert.Contains(name & " has been discontinued.", b.Html)
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM finishes WHERE id = @p0", id))
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM products WHERE id = @p0", product))
        ' The finish, its product and its image end up in redundant tables. The range is archived
        ' with live = 1 and keeps the 'Title' page title that NewRange gives it.
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_finishes WHERE id = @p0 AND live = 0", id))
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_products WHERE id = @p0", product))
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_library_images WHERE id = @p0", image))
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM redundant_ranges WHERE id = @p0 AND live = 1 AND page_title = 'Title'", range))
    End Sub

    <Fact>
    Public Sub A_finishs_products_tab_lists_the_ranges_using_it()
        Dim name = Db.Unique("Usedfin")
        Dim id = NewFinish(name)
        Dim rangeName = Db.Unique("Userange")
        Dim collection = NewCollection(rangeName & " coll")
        Db.Exec("INSERT INTO product_family_collections (product_family_id, collection_id, active) VALUES (20, @p0, 1)", collection)
        ' The range is made in the collection linked above and given a product in this finish, so
        ' tab 1 of the finish is expected to list it as "<name> (RC)".
        NewProduct(NewRange(rangeName, collection), id)
        Dim b = Open("/admin/finishes.aspx", name & " type " & name)
        b.Tab(1)
        Assert.Contains(rangeName & " (RC)", b.Html)
    End Sub
End Class
