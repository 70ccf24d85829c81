''' <summary>News, the literature library, the home carousels, the image manager and KM registrations.</summary>
Partial Public Class AdminContentTests

    ' ---- news ----

    <Fact>
    Public Sub A_story_is_added_with_its_publish_date_then_gets_its_pictures_and_products()
        Dim headline = Db.Unique("Story"), name = Db.Unique("Story range"), range = AdminCatalogueTests.NewRange(name)
        Dim product = AdminCatalogueTests.NewProduct(range, AdminCatalogueTests.NewFinish("Sage", AdminCatalogueTests.NewFinishType("Matt")))
        Dim b = SignedIn("/admin/news.aspx")
        Dim folder = Uploaded(b, "news", ("one.jpg", Picture(20, 20)), ("two.jpg", Picture(20, 20)))
        b.Get("/admin/news.aspx")
        b.Post("btn_list_item_add")
        Dim id = CLng(Regex.Match(b.Html, "ft_control_(\d+)_").Groups(1).Value)
        Dim story = New Dictionary(Of String, String) From {{"cb_edit_active", "on"}, {"cb_display_on_sydavia_site", "on"}, {"tb_edit_headline", headline}, {"tb_edit_publish_date", "31/13/2024"}}
        b.Post("btn_edit_save", story)
        Assert.Contains("The publish date must be a date (dd/mm/yyyy)", b.Html)
        story("tb_edit_publish_date") = "31/01/2024"
        b.Post("btn_edit_save", story)
        Assert.Contains(headline & " has been added.", b.Html)
        Assert.Equal("1|1|2024-01-31", CStr(Db.Scalar("SELECT CONCAT_WS('|', active, display_on_sydavia_site, DATE(publish_date)) FROM news WHERE id = @p0 AND headline = @p1", id, headline)))
        b.Post(b.ListItem(headline))
        b.Tab(1)
        b.Post("btn_apply_news_image_folder", New Dictionary(Of String, String) From {{"lst_news_new_image_folder", folder}})
        Assert.Equal("one.jpg,two.jpg", CStr(Db.Scalar("SELECT GROUP_CONCAT(original_filename ORDER BY original_filename) FROM news_fader_images WHERE news_id = @p0", id)))
        Dim image = CLng(Db.Scalar("SELECT id FROM news_fader_images WHERE news_id = @p0 AND original_filename = 'one.jpg'", id))
        Assert.Equal((20, 20), Size($"/images/news/{id}/thumbnail/{image}.jpg"))
        b.Tab(2)
        b.Post("lst_retailer_display_collections", New Dictionary(Of String, String) From {{"lst_retailer_display_collections", CStr(Db.Scalar("SELECT collection_id FROM ranges WHERE id = @p0", range))}})
        b.Post("lst_retailer_display_ranges", New Dictionary(Of String, String) From {{"lst_retailer_display_ranges", CStr(range)}})
        b.Post("btn_edit_project_product_add", New Dictionary(Of String, String) From {{"lst_retailer_display_products", CStr(product)}})
        Assert.Contains(name & " Matt Sage", b.Html)
        Assert.Equal(product, CLng(Db.Scalar("SELECT product_id FROM news_products WHERE news_id = @p0", id)))
    End Sub

    ' ---- literature library ----

    <Fact>
    Public Sub A_pdf_is_published_with_its_preview_classified_and_ordered_but_not_without_a_file()
        ' Each test draws its own unique title, so rows from earlier runs against the same
        ' database never match these queries.
        Dim title = Db.Unique("Guide")
        ' Another document, so that the new one has a place to move up into.
        Db.Exec("INSERT INTO documents (title, product_family_id, pdf_original_filename, pdf_file_date, document_type, document_category, display_order, active) SELECT @p0, 20, 'before.pdf', NOW(), 1, 0, COALESCE(MAX(display_order), 0) + 1, 1 FROM documents WHERE active = 1", Db.Unique("Guide"))
        Dim b = SignedIn("/admin/documents.aspx")
        ' Each list post is a postback that refreshes the lists after it: product family 20, then
        ' collection -2, then document type 1. The stored row later shows -2 for both the
        ' collection and the range.
        b.Post("btn_mode_add")
        b.Post("lst_product_family", New Dictionary(Of String, String) From {{"lst_product_family", "20"}})
        b.Post("lst_collections", New Dictionary(Of String, String) From {{"lst_collections", "-2"}})
        b.Post("lst_document_type", New Dictionary(Of String, String) From {{"lst_document_type", "1"}})
        Dim form = New Dictionary(Of String, String) From {{"tb_title", title}, {"tb_file_date", "01/02/2024"}, {"cb_sydavia", "on"}}
        ' No file at all is refused, and no documents row is written for the title.
        b.Post("btn_upload", form)
        Assert.Contains("You must select a document file, an accompanying image file is optional.", b.Html)
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM documents WHERE title = @p0", title))
        ' A preview picture alone is not a document either.
        b.Post("btn_upload", form, {("fu_1", "cover.jpg", Picture(50, 70))})
        ' This message differs from the one for no files, so a lone JPG is caught by a separate
        ' check that asks for the PDF.
        Assert.Equal("You must select a document PDF file. A preview JPG image file is optional.", b.Text("lbl_feedback"))
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM documents WHERE title = @p0", title))
        ' Both files go under the one field name fu_1, as from a multi-file input. The PDF body is
        ' only a header line and an end marker, which is enough for the first-line check below.
        b.Post("btn_upload", form, {("fu_1", "spring.pdf", Encoding.ASCII.GetBytes("%PDF-1.4" & vbLf & "%%EOF")), ("fu_1", "cover.jpg", Picture(500, 700))})
        Assert.Equal("Your document has been published.", b.Text("lbl_feedback"))
        Dim id = CLng(Db.Scalar("SELECT id FROM documents WHERE title = @p0", title))
        Dim url = $"/uploads/documents/pdf/{id}.pdf"
        ' The served file's first line must be the header written above, which ties the stored PDF
        ' to this upload.
        Assert.Equal("%PDF-1.4", New HttpClient().GetStringAsync(Browser.BaseUrl & url).Result.Split(ChrW(10))(0))
        ' The 500x700 preview comes back as 350x490, which is scaled by 0.7 with its 5:7 ratio
        ' kept.
        Assert.Equal((350, 490), Size($"/uploads/documents/preview_image/{id}.jpg"))
        ' The lambda re-reads the row after each step, so each assertion sees the state left by
        ' the last post.
        Dim stored = Function() CStr(Db.Scalar("SELECT CONCAT_WS('|', pdf_original_filename, product_family_id, collection_id, range_id, document_type, sydavia, DATE(pdf_file_date), display_order) FROM documents WHERE id = @p0", id))
        ' The new document took the highest display_order among active documents, one past the
        ' document inserted above.
        Dim last = CInt(Db.Scalar("SELECT MAX(display_order) FROM documents WHERE active = 1"))
        ' The stored file name is the lower-cased title with spaces turned to hyphens and .pdf
        ' added, not the uploaded name spring.pdf.
        Assert.Equal($"{title.ToLower.Replace(" ", "-")}.pdf|20|-2|-2|1|1|2024-02-01|{last}", stored())
        ' Moving up swaps places with the document above, so the order drops from last to last -
        ' 1.
        b.Post(RowButton(b, title, "btn_image_up"))
        Assert.EndsWith($"|{last - 1}", stored())
        ' Only the document type is changed, from 1 to 2. The checks that follow require every
        ' other stored field to keep its value.
        b.Post(RowButton(b, title, "btn_edit_document"))
        b.Post("lst_document_type_edit", New Dictionary(Of String, String) From {{"lst_document_type_edit", "2"}})
        b.Post("btn_edit_save")
        Assert.Equal("Your document information has been updated.", b.Text("lbl_feedback"))
        Assert.StartsWith($"{title.ToLower.Replace(" ", "-")}.pdf|20|-2|-2|2|1|2024-02-01|", stored())
        ' An order-online type of 2 stays while its box stays ticked.
        Db.Exec("UPDATE documents SET order_online = 2 WHERE id = @p0", id)
        ' The edit form is saved untouched, so order_online must survive a save that changes
        ' nothing.
        b.Post(RowButton(b, title, "btn_edit_document"))
        b.Post("btn_edit_save")
        Assert.Equal(2, CInt(Db.Scalar("SELECT order_online FROM documents WHERE id = @p0", id)))
    End Sub

    ' ---- home carousels ----

    <Theory>
    <InlineData("sydavia", 1)>
    <InlineData("oblavik", 2)>
    Public Sub A_library_picture_joins_the_carousel_of_its_page_is_moved_up_and_removed(page As String, pageId As Integer)
        ' Db.Exec returns the new row's id. That id is stored as image_filename in the carousel
        ' row and names the picture in the "(in use)" label.
        Dim image = Db.Exec("INSERT INTO library_images (original_filename, description, publish, original_file_date, shoot_date, discontinued_date, availability_date) VALUES (@p0, '', 1, NOW(), NOW(), NOW(), NOW())", Db.Unique("car") & ".jpg")
        ' start counts the request-log lines already present, or 0 if the log does not exist, so
        ' the later check reads only lines this test adds.
        Dim caption = Db.Unique("Caption"), start = If(IO.File.Exists(ImageRequests), IO.File.ReadAllLines(ImageRequests).Length, 0)
        ' Another picture on the page, so that the new one has a place to move up into.
        Db.Exec("INSERT INTO carousel_images (page_id, image_filename, caption, display_order, active) SELECT @p0, @p1, @p2, COALESCE(MAX(display_order), 0) + 1, 1 FROM carousel_images WHERE page_id = @p0 AND active = 1", pageId, image, Db.Unique("Caption"))
        Dim b = SignedIn($"/admin/home_manager_{page}.aspx")
        ' lst_images set to 0 means no picture was chosen, and the page refuses it.
        b.Post("btn_add", New Dictionary(Of String, String) From {{"lst_images", "0"}})
        Assert.Contains("Please choose an image", b.Html)
        b.Post("btn_add", New Dictionary(Of String, String) From {{"lst_images", CStr(image)}, {"tb_caption", caption}, {"tb_link", "/OurKitchens"}, {"lst_image_positions", "30"}})
        ' The lambda re-reads the carousel row after each step. The caption is unique, so it finds
        ' only this row.
        Dim row = Function() CStr(Db.Scalar("SELECT CONCAT_WS('|', page_id, image_filename, link, image_position, display_order) FROM carousel_images WHERE caption = @p0", caption))
        Dim last = CInt(Db.Scalar("SELECT MAX(display_order) FROM carousel_images WHERE page_id = @p0 AND active = 1", pageId))
        Assert.Equal($"{pageId}|{image}|/OurKitchens|30|{last}", row())
        ' Adding the picture writes its id as a line in the image-request log after the starting
        ' lines.
        Assert.Contains(CStr(image), IO.File.ReadAllLines(ImageRequests).Skip(start))
        Assert.Contains(image & ".jpg (in use)", b.Html)
        b.Post(RowButton(b, caption, "btn_image_up"))
        Assert.EndsWith($"|{last - 1}", row())
        ' Deleting removes the row outright rather than deactivating it, since the id lookup by
        ' caption then returns nothing. The page's highest order falls back to last - 1, the other
        ' picture's place.
        b.Post(RowButton(b, caption, "btn_delete_image"))
        Assert.Null(Db.Scalar("SELECT id FROM carousel_images WHERE caption = @p0", caption))
        Assert.Equal(last - 1, CInt(Db.Scalar("SELECT MAX(display_order) FROM carousel_images WHERE page_id = @p0 AND active = 1", pageId)))
    End Sub

    ''' <summary>
    ''' A log file read with ReadAllLines, so each recorded request is one line.
    ''' </summary>
    Private Shared ReadOnly ImageRequests As String = "/tmp/sydavia-stubs/images.txt"

    ' ---- image manager ----

    <Fact>
    Public Sub A_batch_is_uploaded_into_a_new_folder_and_files_and_folders_are_deleted()
        Dim b = SignedIn("/admin/image_manager.aspx")
        ' An empty folder name is refused before any file is saved.
        b.Post("btn_upload", New Dictionary(Of String, String) From {{"tb_folder_name", ""}, {"lst_image_types", "news"}}, {("fu_1", "one.jpg", Picture(5, 5))})
        Assert.Contains("Item name is empty.", b.Html)
        Dim folder = Db.Unique("Folder")
        ' One non-JPG file in a news batch refuses the whole batch, and the folder is not created,
        ' so its name never shows between tags on the page.
        b.Post("btn_upload", New Dictionary(Of String, String) From {{"tb_folder_name", folder}, {"lst_image_types", "news"}}, {("fu_1", "one.jpg", Picture(5, 5)), ("fu_1", "notes.txt", New Byte() {1})})
        Assert.Equal("Your file collection contains unknown file types. Only JPG/JPEG file types are accepted for News and Your Project uploads.", b.Text("lbl_feedback"))
        Assert.DoesNotContain(">" & folder & "<", b.Html)
        ' Uploaded makes a fresh folder with a valid batch, which replaces the refused name.
        folder = Uploaded(b, "news", ("one.jpg", Picture(5, 5)), ("two.jpg", Picture(5, 5)))
        Assert.Equal(HttpStatusCode.OK, New HttpClient().GetAsync(Browser.BaseUrl & $"/uploads/news/{folder}/two.jpg").Result.StatusCode)
        ' Deleting the folder removes its files from disk, so the same URL that gave 200 now gives
        ' 404.
        b.Post(RowButton(b, folder, "btn_delete_news_folder"))
        Assert.Equal("News folder deleted.", b.Text("lbl_feedback"))
        Assert.Equal(HttpStatusCode.NotFound, New HttpClient().GetAsync(Browser.BaseUrl & $"/uploads/news/{folder}/two.jpg").Result.StatusCode)
        ' Spaces become underscores so the name matches as it stands in both the URL and the row
        ' label. A .png is accepted here, where news takes only JPG.
        Dim file = Db.Unique("unit").Replace(" ", "_") & ".png"
        ' Range units need no folder name; the file goes straight into the section.
        b.Post("btn_upload", New Dictionary(Of String, String) From {{"lst_image_types", "range_units"}}, {("fu_1", file, Picture(5, 5))})
        Assert.Equal("1 files have been saved to the range units section.", b.Text("lbl_feedback"))
        b.Post(RowButton(b, file, "btn_delete_range_units_file"))
        Assert.Equal("Range units image file deleted.", b.Text("lbl_feedback"))
        Assert.DoesNotContain(file, b.Html)
        Assert.Equal(HttpStatusCode.NotFound, New HttpClient().GetAsync(Browser.BaseUrl & $"/images/range_units/{file}").Result.StatusCode)
    End Sub

    ' ---- KM guarantee registrations ----

    <Fact>
    Public Sub Registrations_are_listed_opened_read_only_and_exported()
        Dim surname = Db.Unique("Kmlast")
        ' Db.Exec returns the new registration's id, which is used to read the row back after the
        ' save.
        Dim id = Db.Exec("INSERT INTO km_guarantee_registrations (first_name, last_name, email, phone_number, street_address, address_line_2, city, county, postcode, retailer, order_reference, feedback, keep_me_up_to_date, date_of_purchase, registration_timestamp, active) VALUES ('Kim', @p0, 'kim@example.test', '0123', '1 Lane', '', 'York', '', 'YO1 1AA', 'Shop', 'ORD-1', 'Lovely', 1, '2024-03-05', NOW(), 1)", surname)
        ' Opened clicks the list entry labelled "surname, first name".
        Dim b = Opened("/admin/km_guarantee_registrations.aspx", surname & ", Kim")
        ' With no add button on the page, registrations cannot be created from it.
        Assert.Null(b.NameOf_("btn_list_item_add"))
        ' The purchase date shows as dd/mm/yyyy, and the regex needs the value, then readonly,
        ' then the field's id inside one input tag.
        Assert.Matches("<input [^>]*value=""05/03/2024"" readonly=""ReadOnly""[^>]*tb_date_of_purchase", b.Html)
        Assert.Matches("<input [^>]*value=""ORD-1"" readonly=""ReadOnly""[^>]*tb_order_reference", b.Html)
        ' Posting a changed read-only field still counts as no change. The row keeps ORD-1, and
        ' lock_user_id 0 shows the open record's lock was released by the save.
        b.Post("btn_edit_save", New Dictionary(Of String, String) From {{"tb_order_reference", "Changed"}})
        Assert.Contains("No changes were made to " & surname & ", Kim.", b.Html)
        Assert.Equal("ORD-1|0", CStr(Db.Scalar("SELECT CONCAT_WS('|', order_reference, lock_user_id) FROM km_guarantee_registrations WHERE id = @p0", id)))
        b.Post("btn_export")
        b.Post("btn_auto_download")
        ' The download is read as the page text. A leading U+FEFF byte-order mark is trimmed
        ' before the heading is checked.
        Assert.StartsWith("KM Guarantee Registrations ", b.Html.TrimStart(ChrW(&HFEFF)))
        ' Fields are quoted, so one CSV line must hold both the quoted surname and the quoted
        ' order reference.
        Assert.Contains(b.Html.Split(ChrW(10)), Function(l) l.Contains("""" & surname & """") AndAlso l.Contains("""ORD-1"""))
    End Sub
End Class
