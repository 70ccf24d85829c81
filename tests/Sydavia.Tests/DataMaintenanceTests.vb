''' <summary>The one-button data-maintenance pages, each on rows the test writes.</summary>
Public Class DataMaintenanceTests

    ''' <summary>
    ''' One Random is shared by Account and by the id and outcode picks in the tests below.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random

    ''' <summary>The rows of a GridView, each as its cell texts.</summary>
    Private Shared Function Rows(b As Browser, grid As String) As List(Of String())
        ' Cuts out the table with the given id, from its opening tag to the first following
        ' </table>. If no table has that id, the match is empty and no rows come back.
        Dim table = Regex.Match(b.Html, "<table\b[^>]*id=""" & grid & """.*?</table>", RegexOptions.Singleline).Value
        ' Only bare <tr> and <td> tags count. Header rows of <th> cells therefore give empty
        ' arrays, which the Where drops. Cell text is HTML-decoded, so "&amp;" becomes "&".
        Return Regex.Matches(table, "<tr>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match).
            Select(Function(r) Regex.Matches(r.Groups(1).Value, "<td>(.*?)</td>").Cast(Of Match).Select(Function(c) WebUtility.HtmlDecode(c.Groups(1).Value)).ToArray).
            Where(Function(cells) cells.Length > 0).ToList
    End Function

    ''' <summary>
    ''' Every maintenance page here is driven the same way: load it, press one button, and require a
    ''' 200 status before the caller inspects the result.
    ''' </summary>
    Private Shared Function Press(page As String, button As String) As Browser
        Dim b As New Browser
        b.Get(page)
        b.Post(button)
        Assert.Equal(HttpStatusCode.OK, b.Status)
        Return b
    End Function

    ''' <summary>
    ''' Db.Exec returns the new id after an INSERT, so this gives the retailer's id. The last three
    ''' arguments go to sydavia_retailer, km_retailer and oblavik_retailer, in that order.
    ''' </summary>
    Private Shared Function Retailer(name As String, account As Integer, postcode As String, country As String, sydavia As Integer, km As Integer, oblavik As Integer) As Long
        Return Db.Exec("INSERT INTO retailers (name, trading_name, account_number, address_1, address_2, address_3, address_4, postcode, country, email, web_address, telephone, opening_hours_Mon, opening_hours_Tue, opening_hours_Wed, opening_hours_Thur, opening_hours_Fri, opening_hours_Sat, opening_hours_Sun, description, sydavia_retailer, km_retailer, oblavik_retailer, cross_system_key, creation_date, last_update_timestamp, active) " &
                       "VALUES (@p0, '', @p1, '1 High Street', '', '', '', @p2, @p3, 'shop@example.test', '', '0100', '', '', '', '', '', '', '', '', @p4, @p5, @p6, '', NOW(), NOW(), 1)", name, account, postcode, country, sydavia, km, oblavik)
    End Function

    Private Shared Function Account() As Integer
        ' Gives eight-digit numbers from 10000000 to 99999998, because Next excludes its upper
        ' bound.
        Return Rnd.Next(10000000, 99999999)
    End Function

    ''' <summary>A live collection, range, finish type, finish and product, in that order.</summary>
    Private Shared Function LiveChain(name As String) As Long()
        ' Each insert uses the id of the one before it. The range points at the collection, the
        ' finish at the finish type, and the product at both the range and the finish. The
        ' returned array holds 0 collection, 1 range, 2 finish type, 3 finish and 4 product.
        Dim c = Db.Exec("INSERT INTO collections (collection_name, collection_full_name, image_filename, active) VALUES (@p0, @p0, '0', 1)", name)
        Dim r = Db.Exec("INSERT INTO ranges (range_name, range_code, collection_id, active) VALUES (@p0, 'RC', @p1, 1)", name, c)
        Dim ft = Db.Exec("INSERT INTO finish_types (name, active) VALUES (@p0, 1)", name)
        Dim f = Db.Exec("INSERT INTO finishes (finish_name, finish_code, finish_type_id, active) VALUES (@p0, 'FC', @p1, 1)", name, ft)
        Return {c, r, ft, f, Db.Exec("INSERT INTO products (range_id, finish_id, active) VALUES (@p0, @p1, 1)", r, f)}
    End Function

    ''' <summary>
    ''' Lists, per table, the columns that Mirror copies into the archive table and that the Theory
    ''' below compares. id comes first, so each archive row keeps its live id.
    ''' </summary>
    Private Shared ReadOnly MirrorColumns As New Dictionary(Of String, String) From {
        {"collections", "id, collection_name, active"}, {"ranges", "id, range_name, range_code, collection_id, active"},
        {"finish_types", "id, name, active"}, {"finishes", "id, finish_name, finish_code, finish_type_id, active"},
        {"products", "id, range_id, finish_id, active"}, {"product_family_collections", "id, product_family_id, collection_id, active"}}

    ''' <summary>Archives the live row of the table under its own id, as the admin discontinue does.</summary>
    Private Shared Sub Mirror(table As String, id As Long)
        Dim cols = MirrorColumns(table)
        ' The table name and columns are spliced in from MirrorColumns, so only its six keys work.
        ' Any other name throws KeyNotFoundException. Archive rows are stamped with
        ' redundant_status 1 and live 1.
        Db.Exec($"INSERT INTO redundant_{table} ({cols}, redundant_status, redundant_timestamp, live) SELECT {cols}, 1, NOW(), 1 FROM {table} WHERE id=@p0", id)
    End Sub

    ''' <summary>
    ''' The order matches the array LiveChain returns, so Tables(i) names the table of chain(i).
    ''' </summary>
    Private Shared ReadOnly Tables As String() = {"collections", "ranges", "finish_types", "finishes", "products"}

    ''' <summary>A new live chain (as LiveChain) of which the rows of the given tables are archived.</summary>
    Private Shared Function ArchivedChain(name As String, ParamArray archived As String()) As Long()
        Dim chain = LiveChain(name)
        ' Names not found in Tables are ignored. For example, "products ranges" mirrors chain(1)
        ' and chain(4), while passing Tables archives the whole chain.
        For i = 0 To 4
            If archived.Contains(Tables(i)) Then Mirror(Tables(i), chain(i))
        Next
        Return chain
    End Function

    ''' <summary>An archived library image; returns its id.</summary>
    Private Shared Function ArchivedImage(name As String) As Long
        ' The live image row is written first so its auto id can be reused as the archive row's
        ' id.
        Dim id = Db.Exec("INSERT INTO library_images (original_filename, original_file_date, shoot_date, discontinued_date, availability_date) VALUES (@p0, '2020-01-01', '2020-01-01', '2020-01-01', '2020-01-01')", name)
        Db.Exec("INSERT INTO redundant_library_images (id, original_filename, redundant_status, redundant_timestamp, original_file_date, shoot_date, discontinued_date, availability_date) VALUES (@p0, @p1, 1, NOW(), '2020-01-01', '2020-01-01', '2020-01-01', '2020-01-01')", id, name)
        Return id
    End Function

    ''' <summary>An archived product image of the image; ids are product, collection, range, finish type, finish.</summary>
    Private Shared Function ArchivedProductImage(image As Long, ParamArray ids As Long()) As Long
        ' ids needs at least five values. Callers pass 0 for the shortcut ids that the page under
        ' test should treat as missing.
        Return Db.Exec("INSERT INTO redundant_product_images (redundant_status, redundant_timestamp, image_id, product_id, collection_id, range_id, finish_type_id, finish_id) VALUES (1, NOW(), @p0, @p1, @p2, @p3, @p4, @p5)", image, ids(0), ids(1), ids(2), ids(3), ids(4))
    End Function

    <Fact>
    Public Sub Import_retailers_previews_the_csv_then_adds_each_new_retailer_with_its_auto_login_user()
        ' Climbs five folders from the test binaries into the web tool's source folder. The real
        ' file is rewritten, so Finally restores its bytes.
        Dim csv = IO.Path.Combine(AppContext.BaseDirectory, "../../../../../src/web_tools/import_retailer_data/retailers_view.csv")
        Dim original = IO.File.ReadAllBytes(csv)
        ' CLng comes before the multiply, because 999,999,998 × 100 would overflow Integer. The id
        ' ends in 00 and lies between 10,000,000,000 and 99,999,999,800.
        Dim sydaviaId = CLng(Rnd.Next(100000000, 999999999)) * 100, name = Db.Unique("Imported Kitchens"), acct = Account()
        Try
            ' Keeps only the header line, meaning the text before the first line feed. It then
            ' adds one data row and a trailing "Total" row, which the preview must leave out.
            IO.File.WriteAllText(csv, Text.Encoding.UTF8.GetString(original).Split(ChrW(10))(0) & vbLf &
                $"{sydaviaId},""{name}"",NULL,{acct},3,""1 Quay St"",NULL,""Bristol"",NULL,""BS1 4DJ"",""UK"",""a@example.test"",""0117"",9-5,9-5,9-5,9-5,9-5,NULL,NULL,NULL,1,0,1,0,1" & vbLf &
                "Total,,,,,,,,,,,,,,,,,,,,,,,,," & vbLf)
            Dim b As New Browser
            b.Get("/web_tools/import_retailers.aspx")
            Dim preview = Rows(b, "gv_retailers_source_data_preview")
            Assert.Single(preview, Function(r) r(0) = CStr(sydaviaId) AndAlso r(1) = name)
            Assert.DoesNotContain(preview, Function(r) r(0) = "Total")
            b.Post("btn_import_retailers")
            ' One row must be imported and none must fail.
            Assert.Contains("<p>1 retailers were successfully imported.</p><p>0 retailers failed", b.Html)
            Dim id = Db.Scalar("SELECT id FROM retailers WHERE sydavia_id=@p0", sydaviaId)
            ' The report's single row holds the source id, the new retailers id and four OK
            ' columns.
            Assert.Equal({CStr(sydaviaId), CStr(id), "OK", "OK", "OK", "OK"}, Rows(b, "gv_import_report").Single)
            ' CONCAT_WS skips NULLs, so the leading "|" shows that address_2 is stored as an empty
            ' string, not NULL. A NULL there would give "Bristol|1|1".
            Assert.Equal("|Bristol|1|1", Db.Value("SELECT CONCAT_WS('|', address_2, address_3, sydavia_retailer, oblavik_retailer) FROM retailers WHERE id=@p0", id))
            ' The generic user's first name is the account number followed by the retailer name,
            ' for example "12345678 Imported Kitchens 1a2b3c4d".
            Assert.Equal($"{acct} {name}|Auto log-in account|3", Db.Value("SELECT CONCAT_WS('|', first_name, surname, user_type) FROM user_base WHERE retailer_id=@p0 AND generic_user=1", id))
            Assert.False(Db.AutoLoginPasswordIs(CLng(id), CStr(acct)))

            ' The same file again: the sydavia_id exists, so nothing is added.
            b.Get("/web_tools/import_retailers.aspx")
            b.Post("btn_import_retailers")
            Assert.Contains("<p>0 retailers were successfully imported.</p><p>1 retailers failed", b.Html)
            ' The third cell of the report row gives the reason for the failure.
            Assert.Equal("FAILED sydavia_id already exists", Rows(b, "gv_import_report").Single()(2))
            Assert.Equal(1L, CLng(Db.Scalar("SELECT COUNT(*) FROM retailers WHERE sydavia_id=@p0", sydaviaId)))
        Finally
            ' Runs even when an assertion fails, so the source file is left as it was found.
            IO.File.WriteAllBytes(csv, original)
        End Try
    End Sub

    <Fact>
    Public Sub Import_documents_copies_each_literature_row_into_documents_under_its_id()
        Dim title = Db.Unique("Old brochure")
        ' Adds 1000 to the larger of the two tables' highest ids, with 0 for an empty table. The
        ' id is therefore free in both tables, and the copy can keep it.
        Dim id = CLng(Db.Scalar("SELECT GREATEST((SELECT COALESCE(MAX(id), 0) FROM documents), (SELECT COALESCE(MAX(id), 0) FROM literature)) + 1000"))
        Db.Exec("INSERT INTO literature (id, active, title, product_family_id, pdf_original_filename, pdf_file_size, pdf_file_date, display_order, sydavia, oblavik, order_online, sydavia_premium) VALUES (@p0, 1, @p1, 21, 'old.pdf', 2, '2019-03-04', 3, 1, 1, 2, 1)", id, title)
        Try
            Dim b = Press("/import_documents.aspx", "btn_populate_documents_with_literature")
            ' Only the start of the feedback is checked, since more text follows the count.
            Assert.StartsWith("1 literature itmes added", b.Text("lbl_feedback"))
            ' In the expected copy, collection_id and range_id are -2, order_online 2 becomes 1,
            ' document_type is 0, and the date is compared through DATE().
            Assert.Equal($"{title}|21|-2|-2|2019-03-04|1|0|1", Db.Value("SELECT CONCAT_WS('|', title, product_family_id, collection_id, range_id, DATE(pdf_file_date), order_online, document_type, active) FROM documents WHERE id=@p0", id))
        Finally
            ' Imported rows would clash with their own copies on a later run.
            Db.Exec("DELETE FROM literature WHERE id=@p0", id)
        End Try
    End Sub

    <Fact>
    Public Sub Permission_defaults_add_the_missing_collections_of_each_brand_the_retailer_sells()
        Dim name = Db.Unique("Permissions")
        Dim sydavia = Db.Exec("INSERT INTO collections (collection_name, active) VALUES (@p0, 1)", name & " S")
        Dim km = Db.Exec("INSERT INTO collections (collection_name, active) VALUES (@p0, 1)", name & " K")
        Dim oblavik = Db.Exec("INSERT INTO collections (collection_name, active) VALUES (@p0, 1)", name & " O")
        ' Product families 20, 22 and 21 are each linked to one new collection. The retailer's
        ' flags are 1, 0 and 2, and the test expects only the zero-flag family's collection to be
        ' left out.
        For Each link In {(20, sydavia), (22, km), (21, oblavik)}
            Db.Exec("INSERT INTO product_family_collections (product_family_id, collection_id, active) VALUES (@p0, @p1, 1)", link.Item1, link.Item2)
        Next
        Dim r = Retailer(name, Account(), "", "UK", 1, 0, 2)
        ' An inactive permission row already exists for the first collection. Its count must stay
        ' 1, so no duplicate may be added.
        Db.Exec("INSERT INTO library_permissions (retailer_id, collection_id, active) VALUES (@p0, @p1, 0)", r, sydavia)

        Dim b = Press("/marketing_library_retailer_permissions.aspx", "btn_set_permission_defaults")
        Assert.Contains("Permissions set.", b.Html)
        Dim count = Function(c As Long) CLng(Db.Scalar("SELECT COUNT(*) FROM library_permissions WHERE retailer_id=@p0 AND collection_id=@p1", r, c))
        Assert.Equal({1L, 0L, 1L}, {count(sydavia), count(km), count(oblavik)})
    End Sub

    <Fact>
    Public Sub Oblavik_flag_is_set_only_on_the_single_retailer_matching_each_listed_account_and_postcode()
        Dim name = Db.Unique("Oblavik")
        ' The three account numbers cover one matching retailer, no matching retailer, and two.
        Dim single_ = Account(), missing = Account(), twice = Account()
        Dim matched = Retailer(name, single_, "OB1 1AA", "UK", 1, 0, 0)
        Dim doubles = {Retailer(name, twice, "OB2 2BB", "UK", 1, 0, 0), Retailer(name, twice, "OB2 2BB", "UK", 1, 0, 0)}
        ' The first listed postcode has spaces around it, so it only matches "OB1 1AA" after
        ' trimming.
        Dim temp = {Db.Exec("INSERT INTO temp_oblavik (account_number, postcode) VALUES (@p0, ' OB1 1AA ')", single_),
                    Db.Exec("INSERT INTO temp_oblavik (account_number, postcode) VALUES (@p0, 'OB3 3CC')", missing),
                    Db.Exec("INSERT INTO temp_oblavik (account_number, postcode) VALUES (@p0, 'OB2 2BB')", twice)}
        Try
            ' The list shows only pairs that do not match exactly one retailer, so the single
            ' match must be absent.
            Dim b = Press("/set_oblavik_retailers.aspx", "btn_list")
            Assert.Contains($"0 matches {missing} OB3 3CC", b.Html)
            Assert.Contains($"2 matches {twice} OB2 2BB", b.Html)
            Assert.DoesNotContain(CStr(single_), b.Html)

            ' The action sets the flag only where exactly one retailer matched, so both duplicates
            ' stay at 0.
            b.Post("btn_action")
            Assert.Contains($"Retailer updated: {single_},OB1 1AA", b.Html)
            Assert.Equal(1, CInt(Db.Scalar("SELECT oblavik_retailer FROM retailers WHERE id=@p0", matched)))
            Assert.Equal(0L, CLng(Db.Scalar("SELECT COUNT(*) FROM retailers WHERE oblavik_retailer<>0 AND id IN (@p0, @p1)", doubles(0), doubles(1))))
        Finally
            ' The temp_oblavik rows are removed even after a failure, so later runs of the page do
            ' not see this test's list.
            For Each t In temp
                Db.Exec("DELETE FROM temp_oblavik WHERE id=@p0", t)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub Auto_login_accounts_are_renamed_and_given_a_new_password()
        Dim name = Db.Unique("Auto login"), acct = Account()
        Dim r = Retailer(name, acct, "", "UK", 1, 0, 0)
        ' The same row is written twice, differing only in generic_user. The auto-login account
        ' gets 1, and an ordinary user, who must stay untouched, gets 0.
        Dim insert = "INSERT INTO user_base (user_type, retailer_id, first_name, surname, email, password, salt, generic_user, active) VALUES (1, @p0, 'Old', 'Name', 'old@example.test', 'old hash', 'old salt', @p1, 1)"
        Dim auto = Db.Exec(insert, r, 1), person = Db.Exec(insert, r, 0)

        Dim b = Press("/update_auto_login_account_formatting.aspx", "btn_update_accounts")
        ' The number of updated accounts depends on other rows in the database, so only the
        ' message's form is checked.
        Assert.Matches("^Auto-login account formatting complete\. \d+ user accounts updated\.$", b.Text("lbl_feedback"))
        Assert.Equal($"{acct} {name}|Auto log-in account|-|3", Db.Value("SELECT CONCAT_WS('|', first_name, surname, email, user_type) FROM user_base WHERE id=@p0", auto))
        ' Both the salt and the password hash must have been replaced.
        Assert.Equal(0, Db.Count("SELECT COUNT(*) FROM user_base WHERE id=@p0 AND (salt='old salt' OR password='old hash')", auto))
        ' The new password is not the account number, which others know.
        Assert.False(Db.AutoLoginPasswordIs(r, CStr(acct)))
        ' The ordinary user's name and password hash survive.
        Assert.Equal("Old|old hash", Db.Value("SELECT CONCAT_WS('|', first_name, password) FROM user_base WHERE id=@p0", person))
    End Sub

    ''' <summary>Through the postcodes.io and geocoding stand-ins (stubs/WebServices/places.txt knows BT1 5GS).</summary>
    <Fact>
    Public Sub Retailer_locations_are_recomputed_for_uk_and_irish_retailers()
        ' The outcode is, for example, "ZQ482". It is listed after "ZQ1" in postcode_districts, so
        ' the page must look through the comma list rather than only its start.
        Dim name = Db.Unique("Located"), outcode = "ZQ" & Rnd.Next(100, 999)
        Db.Exec("INSERT INTO postcode_lookup (postcode_districts, town, county) VALUES (@p0, @p1, @p2)", "ZQ1," & outcode, name & " town", name & " county")
        ' Covers three cases: a Northern Ireland postcode known to the geocoding service, a UK
        ' postcode found only in postcode_lookup, and a French address.
        Dim known = Retailer(name, Account(), "BT1 5GS", "Northern Ireland", 0, 1, 0)
        Dim unknown = Retailer(name, Account(), outcode & " 1AA", "UK", 1, 0, 0)
        Dim abroad = Retailer(name, Account(), "75001", "France", 1, 0, 0)
        ' Old values are seeded on the latter two retailers to show which fields the page rewrites
        ' and which it leaves.
        Db.Exec("UPDATE retailers SET latitude=1, longitude=2, location='Old', location_city='Old' WHERE id IN (@p0, @p1)", unknown, abroad)
        Dim place = "SELECT CONCAT_WS('|', latitude, longitude, location_city, location) FROM retailers WHERE id=@p0"

        Dim b = Press("/update_retailer_county_locations.aspx", "btn_update")
        Assert.Matches("\d+ of \d+ retailers locations updated at", b.Html)
        Assert.StartsWith("54.5963000|-5.9302000|", Db.Value(place, known))
        ' CONCAT_WS drops the now-NULL latitude and longitude, leaving the town and county taken
        ' from postcode_lookup.
        Assert.Equal($"{name} town|{name} county", Db.Value(place, unknown))
        ' The French retailer keeps every seeded value.
        Assert.Equal("1.0000000|2.0000000|Old|Old", Db.Value(place, abroad))
    End Sub

    <Fact>
    Public Sub Rgb_columns_are_filled_from_the_rgb_text_of_finishes_and_archived_finishes()
        Dim name = Db.Unique("Colour")
        Dim full = Db.Exec("INSERT INTO finishes (finish_name, rgb, active) VALUES (@p0, 'rgb(12, 34, 56)', 1)", name)
        ' A two-value rgb text, which must leave the r, g and b columns empty.
        Dim partial_ = Db.Exec("INSERT INTO finishes (finish_name, rgb, active) VALUES (@p0, 'rgb(12, 34)', 1)", name)
        ' This archived finish shares the partial finish's id but has three values. Only the
        ' second button may fill it.
        Db.Exec("INSERT INTO redundant_finishes (id, finish_name, rgb, active) VALUES (@p0, @p1, 'rgb(200,100,0)', 1)", partial_, name)
        ' CONCAT_WS skips NULLs, so a row with none of r, g and b set reads as "".
        Dim rgb = Function(table As String, id As Long) Db.Value($"SELECT CONCAT_WS(',', r_value, g_value, b_value) FROM {table} WHERE id=@p0", id)

        Dim b = Press("/populate_rgb.aspx", "btn_populate_finish_rgb_values")
        Assert.Matches("^\d+ Finish rgb cols populated", b.Text("lbl_feedback"))
        Assert.Equal("12,34,56", rgb("finishes", full))
        Assert.Equal("", rgb("finishes", partial_))
        Assert.Equal("", rgb("redundant_finishes", partial_))

        b.Post("btn_populate_redundant_finish_rgb_values")
        Assert.Matches("^\d+ Redundant finish rgb cols populated", b.Text("lbl_feedback"))
        Assert.Equal("200,100,0", rgb("redundant_finishes", partial_))
    End Sub

    <Fact>
    Public Sub Product_image_shortcut_ids_are_rewritten_from_the_product()
        Dim chain = LiveChain(Db.Unique("Shortcut"))
        ' The product image has only its product set, and the page must derive its four shortcut
        ' ids from that product's chain.
        Dim image = Db.Exec("INSERT INTO product_images (image_id, product_id) VALUES (1, @p0)", chain(4))

        Dim b = Press("/refresh_product_image_shortcuts.aspx", "btn_submit")
        Assert.Contains("Refresh complete at", b.Html)
        ' A report row gives the image id and image_id 1, then the old value 0 and the new id for
        ' each of collection, range, finish type and finish.
        Assert.Contains({CStr(image), "1", "0", CStr(chain(0)), "0", CStr(chain(1)), "0", CStr(chain(2)), "0", CStr(chain(3))}, Rows(b, "gv_output"))
        Assert.Equal(String.Join("|", chain.Take(4)), Db.Value("SELECT CONCAT_WS('|', collection_id, range_id, finish_type_id, finish_id) FROM product_images WHERE id=@p0", image))
    End Sub

    <Fact>
    Public Sub Redundant_data_preview_lists_archived_product_images_with_a_missing_link()
        ' Two fully archived chains. Only the first gets an archived product-family link.
        Dim chain = ArchivedChain(Db.Unique("Preview"), Tables), unlinked = ArchivedChain(Db.Unique("Preview unlinked"), Tables)
        Dim link = Db.Exec("INSERT INTO product_family_collections (product_family_id, collection_id, active) VALUES (20, @p0, 1)", chain(0))
        Mirror("product_family_collections", link)
        Dim image = ArchivedImage(Db.Unique("Preview image"))
        ' Three archived images of one library image: a complete one, one with finish 0, and one
        ' whose collection has no family link. Only the last two may be listed.
        Dim complete = ArchivedProductImage(image, chain(4), chain(0), chain(1), chain(2), chain(3))
        Dim noFinish = ArchivedProductImage(image, chain(4), chain(0), chain(1), chain(2), 0)
        Dim noLink = ArchivedProductImage(image, unlinked(4), unlinked(0), unlinked(1), unlinked(2), unlinked(3))

        Dim b = Press("/redundant_data_preview.aspx", "btn_refresh_list")
        Dim mine = Rows(b, "gv_preview").Where(Function(r) r(0) = CStr(image)).ToList
        ' Column 3 holds the product-image id, with noFinish listed before noLink.
        Assert.Equal({CStr(noFinish), CStr(noLink)}, mine.Select(Function(r) r(3)))
        ' For the noFinish row, the lookup columns repeat the chain ids and add the family link's
        ' id, with 0 in both finish positions.
        Assert.Equal({CStr(chain(4)), CStr(chain(0)), CStr(chain(1)), CStr(chain(2)), "0", CStr(chain(0)), CStr(link), CStr(chain(1)), CStr(chain(2)), "0", CStr(chain(4))}, mine(0).Skip(4))
        ' For noLink, column 10, where the family link's id would be, shows 0.
        Assert.Equal("0", mine(1)(10))
    End Sub
    ''' <summary>
    ''' Each case archives the tables in the third argument. The page must then archive the
    ''' first-named table, whose chain index is the second argument. For example, with finish_types,
    ''' 2, "products finishes", the finish type that the archived finish points at is the missing
    ''' row.
    ''' </summary>
    <Theory>
    <InlineData("products", 4, "")>
    <InlineData("ranges", 1, "products")>
    <InlineData("finishes", 3, "products")>
    <InlineData("finish_types", 2, "products finishes")>
    <InlineData("collections", 0, "products ranges")>
    Public Sub Add_missing_redundant_pages_archive_the_live_row_an_archived_product_leads_to(table As String, index As Integer, archived As String)
        ' An empty third argument splits into one empty name, which matches no table, so the whole
        ' chain stays live.
        Dim chain = ArchivedChain(Db.Unique("Missing " & table), archived.Split(" "c))
        Dim link = Db.Exec("INSERT INTO product_family_collections (product_family_id, collection_id, active) VALUES (20, @p0, 1)", chain(0))
        ' The archived product image points only at the product, and all its shortcut ids are 0.
        ArchivedProductImage(ArchivedImage(Db.Unique("Missing image")), chain(4), 0, 0, 0, 0)

        Dim b = Press($"/add_missing_redundant_{table}.aspx", "btn_submit")
        ' Some cell of the output grid must name the newly archived id.
        Assert.Contains(Rows(b, "gv_output"), Function(r) r.Contains(CStr(chain(index))))
        ' Requires every mirrored column to match, for example "m.id=l.id AND m.name=l.name AND
        ' m.active=l.active" for finish_types.
        Dim same = String.Join(" AND ", MirrorColumns(table).Split(","c).Select(Function(c) $"m.{c.Trim}=l.{c.Trim}"))
        Assert.Equal(1L, CLng(Db.Scalar($"SELECT COUNT(*) FROM redundant_{table} m JOIN {table} l ON {same} WHERE m.id=@p0 AND m.live=1 AND m.redundant_status=1", chain(index))))
        ' Only a newly archived collection brings its product-family link along.
        Assert.Equal(If(table = "collections", 1L, 0L), CLng(Db.Scalar("SELECT COUNT(*) FROM redundant_product_family_collections WHERE id=@p0 AND collection_id=@p1 AND product_family_id=20", link, chain(0))))
    End Sub

    <Theory>
    <InlineData("collection", 0)>
    <InlineData("range", 1)>
    <InlineData("finish_type", 2)>
    <InlineData("finish", 3)>
    Public Sub Populate_pages_fill_a_zero_quick_search_id_from_the_archived_product(name As String, index As Integer)
        ' The whole chain is archived, so each shortcut id can be found among the archived rows.
        Dim chain = ArchivedChain(Db.Unique("Quick " & name), Tables)
        Dim image = ArchivedImage(Db.Unique("Quick image"))
        Dim filled = ArchivedProductImage(image, chain(4), 0, 0, 0, 0)
        ' The second image's product chain is live only, so all its shortcut ids must stay 0.
        Dim unarchived = ArchivedProductImage(image, LiveChain(Db.Unique("Quick live"))(4), 0, 0, 0, 0)
        Dim ids = "SELECT CONCAT_WS('|', collection_id, range_id, finish_type_id, finish_id) FROM redundant_product_images WHERE id=@p0"

        Dim b = Press($"/populate_missing_redundant_quick_search_{name}_ids.aspx", "btn_submit")
        ' A report row gives the image id, the column name (such as "range_id"), the old value 0
        ' and the new id.
        Assert.Contains({CStr(filled), name & "_id", "0", CStr(chain(index))}, Rows(b, "gv_output"))
        ' Only this page's column may change. For "range" (index 1), the expected text is
        ' "0|<range id>|0|0".
        Assert.Equal(String.Join("|", Enumerable.Range(0, 4).Select(Function(i) If(i = index, chain(i), 0L))), Db.Value(ids, filled))
        Assert.Equal("0|0|0|0", Db.Value(ids, unarchived))
    End Sub
End Class
