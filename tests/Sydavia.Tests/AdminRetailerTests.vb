''' <summary>
''' Admin retailers: the list with its filters, the record form (geocoding through the stand-ins of
''' stubs/WebServices: postcodes.io knows YO1 7HH, the geocoder also 75001 in France), the details
''' e-mail, the displays, users and library-permission tabs, ~/delete_retailer.aspx and the area
''' sales manager's list, each test signed in as a user of its own.
''' </summary>
Public Class AdminRetailerTests

    ''' <summary>
    ''' Staff sign-in lands on this page, and each test reloads it before opening a record.
    ''' </summary>
    Private Const ListPage As String = "/admin/retailers.aspx"

    ''' <summary>A retailer of its own, listed as "name (account)".</summary>
    Private Shared Function NewRetailer(name As String, account As Integer, Optional location As String = "") As Long
        ' Inserts an active UK retailer with postcode YO1 7HH and its coordinates already stored,
        ' so tests can see whether a save keeps or replaces them. location holds the county that
        ' area-manager matching uses, and the new row's id is returned.
        Return Db.Exec("INSERT INTO retailers (active, name, account_number, address_1, postcode, country, email, location, latitude, longitude, sydavia_retailer) VALUES (1, @p0, @p1, '1 High Street', 'YO1 7HH', 'UK', 'shop@example.test', @p2, 53.9623, -1.0819, 1)", name, account, location)
    End Function

    Private Shared Function NewUser(retailerId As Long, firstName As String, generic As Integer) As Long
        ' Creates a type-3 user tied to the retailer. generic 1 marks the auto log-in account and
        ' 0 marks a person.
        Return Db.Exec("INSERT INTO user_base (user_type, active, first_name, surname, email, retailer_id, generic_user) VALUES (3, 1, @p0, 'Person', @p1, @p2, @p3)", firstName, Guid.NewGuid.ToString("N") & "@example.test", retailerId, generic)
    End Function

    Private Shared Function Account() As Integer
        ' Random's upper bound is exclusive, so this gives a six-digit number from 100000 to
        ' 999998.
        Return New Random().Next(100000, 999999)
    End Function

    ''' <summary>The signed-in list page with the retailer's record open (list_v2 buttons carry static IDs).</summary>
    Private Shared Function Opened(text As String, Optional b As Browser = Nothing) As Browser
        ' Reuses the given browser or signs in a new staff user. The list is reloaded because the
        ' item's button must be on the current page before it is posted.
        b = If(b, Browser.SignedInStaff().Browser)
        b.Get(ListPage)
        b.Post(b.ListItem(text))
        Return b
    End Function

    Private Shared Sub Save(b As Browser, values As Dictionary(Of String, String))
        b.Post("btn_edit_retailer_save", values)
    End Sub

    ''' <summary>Posts the form back with one field set, by the button or auto-postback control given.</summary>
    Private Shared Sub Pick(b As Browser, control As String, field As String, value As String)
        b.Post(control, New Dictionary(Of String, String) From {{field, value}})
    End Sub

    ''' <summary>The retailer's rows in the table.</summary>
    Private Shared Function Rows(table As String, retailerId As Long) As Integer
        Return CInt(Db.Scalar("SELECT COUNT(*) FROM " & table & " WHERE retailer_id = @p0", retailerId))
    End Function

    ''' <summary>Presses a row's remove button: the tab then says it is empty and the retailer has no rows left in the table.</summary>
    Private Shared Sub Remove(b As Browser, button As String, emptyText As String, table As String, retailerId As Long)
        b.Post(button)
        Assert.Contains(emptyText, b.Html)
        Assert.Equal(0, Rows(table, retailerId))
    End Sub

    ''' <summary>The retailer's columns joined by "|".</summary>
    Private Shared Function Row(id As Long, columns As String) As String
        ' CONCAT_WS skips NULL values, so a nullable column is wrapped in IFNULL wherever its
        ' position in the "|" string matters.
        Return CStr(Db.Scalar("SELECT CONCAT_WS('|', " & columns & ") FROM retailers WHERE id = @p0", id))
    End Function

    ' ---- retailer records ----

    <Fact>
    Public Sub Adding_a_UK_retailer_validates_its_postcode_and_fills_its_location()
        ' Town and county of a UK postcode come from the seeded postcode_lookup table, by outcode.
        Dim name = Db.Unique("Added shop"), acct = Account()
        Dim b = Browser.SignedInStaff().Browser
        b.Get(ListPage)
        ' Add opens a blank draft, which the save then fills.
        b.Post("btn_list_item_add")
        Save(b, New Dictionary(Of String, String) From {
            {"tb_edit_retailer_name", name}, {"tb_edit_retailer_account_number", acct.ToString},
            {"tb_edit_retailer_postcode", "LS1 4AP"}, {"lst_edit_retailer_country", "UK_1"}})
        Assert.Contains(name & " (" & acct & ") has been added.", b.Html)
        Dim id = CLng(Db.Scalar("SELECT id FROM retailers WHERE name = @p0 AND active = 1", name))
        ' Coordinates are stored to seven decimals and read back as 53.7960000 and -1.5479000.
        Assert.Equal("UK|53.7960000|-1.5479000|Leeds|West Yorkshire|1", Row(id, "country, latitude, longitude, location_city, location, last_update_type"))
        ' The add also creates the retailer's auto log-in account.
        Assert.Equal(acct & " " & name, CStr(Db.Scalar("SELECT first_name FROM user_base WHERE retailer_id = @p0 AND generic_user = 1 AND user_type = 3", id)))
        ' The auto log-in password is checked not to be the account number.
        Assert.False(Db.AutoLoginPasswordIs(id, CStr(acct)))
        ' An area sales manager of West Yorkshire has it in the list.
        Dim asm = New Random().Next(1000, 30000)
        Db.Exec("INSERT INTO asm_mapping (asm_number, county) VALUES (@p0, 'West Yorkshire')", asm)
        ' SignedInStaff(4, asm) signs in a type-4 user with that area number, who lands on the
        ' list.
        Assert.Contains(name & " (" & acct & ")", Browser.SignedInStaff(4, asm).Browser.Html)
    End Sub

    <Fact>
    Public Sub Editing_a_retailer_refuses_an_unknown_UK_postcode_then_saves_and_releases_its_lock()
        Dim name = Db.Unique("Edited shop"), acct = Account()
        Dim id = NewRetailer(name, acct)
        Dim me_ = Browser.SignedInStaff()
        Dim b = Opened(name & " (" & acct & ")", me_.Browser)
        ' Opening the record locks it to this user's id.
        Assert.Equal(me_.Id, CLng(Db.Scalar("SELECT lock_user_id FROM retailers WHERE id = @p0", id)))
        ' A longitude that is no number is refused on Save, and a switch to another tab keeps the stored one.
        Save(b, New Dictionary(Of String, String) From {{"tb_edit_retailer_longitude", "west"}})
        Assert.Contains("div_error_popup"").style.visibility = 'visible'", b.Html)
        ' Switching tabs posts back without saving. The OK status shows the page survives the bad
        ' value, and the stored longitude stays.
        b.Tab(1)
        Assert.Equal(Net.HttpStatusCode.OK, b.Status)
        Assert.Equal("-1.0819000", Row(id, "longitude"))
        b.Tab(0)
        ' The unknown postcode fails the whole save, so the telephone sent with it is not written.
        Save(b, New Dictionary(Of String, String) From {{"tb_edit_retailer_postcode", "ZZ9 9ZZ"}, {"tb_edit_retailer_telephone", "01904 000000"}})
        Assert.Contains("Postcode is invalid", b.Html)
        Assert.Contains("div_error_popup"").style.visibility = 'visible'", b.Html)
        ' IFNULL keeps an empty slot for the NULL telephone, giving "YO1 7HH|".
        Assert.Equal("YO1 7HH|", Row(id, "postcode, IFNULL(telephone, '')"))
        Save(b, New Dictionary(Of String, String) From {{"tb_edit_retailer_postcode", "YO1 7HH"}, {"tb_edit_retailer_hours_Mon", "9-5"}})
        Assert.Contains(name & " (" & acct & ") has been saved.", b.Html)
        ' The telephone typed in the refused save is still on the form and is written with the
        ' hours. Latitude is unchanged for the same postcode, and lock_user_id 0 shows the lock
        ' was released.
        Assert.Equal("01904 000000|9-5|53.9623000|0", Row(id, "telephone, opening_hours_Mon, latitude, lock_user_id"))
    End Sub

    <Fact>
    Public Sub A_retailer_moved_abroad_is_geocoded_by_the_geocoding_service()
        Dim name = Db.Unique("French shop"), acct = Account()
        Dim id = NewRetailer(name, acct)
        Dim b = Opened(name & " (" & acct & ")")
        ' With country France, postcode 75001 is geocoded to the Paris coordinates, city and
        ' region checked below.
        Save(b, New Dictionary(Of String, String) From {{"tb_edit_retailer_postcode", "75001"}, {"lst_edit_retailer_country", "FR_1"}})
        Assert.Contains("has been saved", b.Html)
        Assert.Equal("France|48.8625000|2.3363000|Paris|Ile-de-France", Row(id, "country, latitude, longitude, location_city, location"))
    End Sub

    ' ---- the details e-mail ----

    <Fact>
    Public Sub The_details_email_carries_both_links_and_marks_the_retailer_awaiting_response()
        ' A fresh recipient address makes the mail search find only this test's message.
        Dim start = DateTime.Now, name = Db.Unique("Mailed shop"), acct = Account(), email = Guid.NewGuid.ToString("N") & "@example.test"
        Dim id = NewRetailer(name, acct)
        Dim b = Opened(name & " (" & acct & ")")
        ' Opening the popup fills the recipient with the retailer's stored email.
        b.Post("btn_launch_email_update_send")
        Assert.Equal("shop@example.test", b.Fields().First(Function(f) f.Key.EndsWith("tb_update_details_email_recipient")).Value)
        ' The recipient typed in the popup is mailed even when the stored address has since been blanked.
        Db.Exec("UPDATE retailers SET email = '' WHERE id = @p0", id)
        b.Post("btn_update_details_email_send", New Dictionary(Of String, String) From {{"tb_update_details_email_recipient", email}})
        Assert.Contains("Update email sent", b.Text("lbl_update_request_status"))
        ' update_details_status 1 marks the retailer as awaiting a response.
        Assert.Equal(1, CInt(Db.Scalar("SELECT update_details_status FROM retailers WHERE id = @p0", id)))
        ' Sending also writes a temp_retailers copy carrying the token used in both links.
        Dim token = CStr(Db.Scalar("SELECT update_token FROM temp_retailers WHERE retailer_id = @p0 AND name = @p1", id, name))
        Dim mails = Mail.Since(start, email)
        Assert.Single(mails)
        Assert.Contains("/Retailer/CorrectDetails/" & token, mails(0))
        Assert.Contains("/Retailer/UpdateDetails/" & token, mails(0))
        Assert.Contains(name, mails(0))
    End Sub

    ' ---- displays ----

    <Fact>
    Public Sub A_display_is_chosen_by_collection_range_and_product_and_removed()
        Dim name = Db.Unique("Display shop"), acct = Account(), label = Db.Unique("Disp")
        Dim id = NewRetailer(name, acct)
        ' Builds the chain collection, range, finish type, finish, product. With include_in_name =
        ' 1 the product is shown as "Matt Oak".
        Dim coll = Db.Exec("INSERT INTO collections (active, collection_name, collection_full_name, display_order) VALUES (1, @p0, @p0, 1)", label)
        Dim range = Db.Exec("INSERT INTO ranges (active, range_name, range_code, collection_id) VALUES (1, @p0, 'RC', @p1)", label & " range", coll)
        Dim type = Db.Exec("INSERT INTO finish_types (active, name, include_in_name) VALUES (1, 'Matt', 1)")
        Dim finish = Db.Exec("INSERT INTO finishes (active, finish_name, finish_code, finish_type_id) VALUES (1, 'Oak', 'FC', @p0)", type)
        Dim product = Db.Exec("INSERT INTO products (active, range_id, finish_id) VALUES (1, @p0, @p1)", range, finish)
        ' A second collection with no ranges, used to show that changing the collection clears the
        ' ranges and products.
        Dim other = Db.Exec("INSERT INTO collections (active, collection_name, collection_full_name, display_order) VALUES (1, @p0, @p0, 1)", label & " other")
        Dim b = Opened(name & " (" & acct & ")")
        ' Tab 1 holds the displays.
        b.Tab(1)
        Assert.Contains("No displays recorded.", b.Html)
        ' Each dropdown posts back on change and fills the next one: a collection gives its
        ' ranges, a range gives its products.
        Pick(b, "lst_retailer_display_collections", "lst_retailer_display_collections", coll.ToString)
        Pick(b, "lst_retailer_display_ranges", "lst_retailer_display_ranges", range.ToString)
        Assert.Contains(">Matt Oak</option>", b.Html)
        ' Another collection takes the chosen range's products away with the range.
        Pick(b, "lst_retailer_display_collections", "lst_retailer_display_collections", other.ToString)
        Assert.DoesNotContain(">Matt Oak</option>", b.Html)
        Pick(b, "lst_retailer_display_collections", "lst_retailer_display_collections", coll.ToString)
        Pick(b, "lst_retailer_display_ranges", "lst_retailer_display_ranges", range.ToString)
        ' The add button is posted together with the chosen product.
        Pick(b, "btn_edit_retailer_display_add", "lst_retailer_display_products", product.ToString)
        ' A recorded display is labelled range name, finish type, finish.
        Assert.Contains(">" & label & " range Matt Oak</span>", b.Html)
        Assert.Equal(product, CLng(Db.Scalar("SELECT product_id FROM retailer_displays WHERE retailer_id = @p0 AND active = 1", id)))
        Remove(b, "btn_delete_retailer_display", "No displays recorded.", "retailer_displays", id)
    End Sub

    ' ---- retailer users ----

    <Fact>
    Public Sub The_retailers_users_are_listed_and_one_is_removed_after_confirmation()
        Dim name = Db.Unique("User shop"), acct = Account()
        Dim id = NewRetailer(name, acct)
        Dim generic = NewUser(id, acct & " " & name, 1)
        Dim person = NewUser(id, "Rita", 0)
        Dim b = Opened(name & " (" & acct & ")")
        ' Tab 2 lists the retailer's users, both the auto log-in account and the persons.
        b.Tab(2)
        Assert.Contains("Rita Person", b.Html)
        Assert.Contains(acct & " " & name, b.Html)
        ' The only delete button here is Rita's. The press shows a confirmation naming her, and
        ' nothing is removed until it is confirmed.
        b.Post("btn_delete_retailer_user")
        Assert.Equal("Rita Person", b.Text("lbl_confirm_delete_full_name"))
        Assert.Equal(1, CInt(Db.Scalar("SELECT COUNT(*) FROM user_base WHERE id = @p0", person)))
        b.Post("lb_confirm_delete_retailer_user")
        Assert.DoesNotContain("Rita Person", b.Html)
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM user_base WHERE id = @p0", person)))
        ' The auto log-in account is kept.
        Assert.Equal(1, CInt(Db.Scalar("SELECT COUNT(*) FROM user_base WHERE id = @p0", generic)))
    End Sub

    ' ---- library permissions ----

    <Fact>
    Public Sub Library_permissions_are_granted_and_removed_and_the_missing_auto_login_account_created()
        Dim name = Db.Unique("Library shop"), acct = Account(), label = Db.Unique("Libcoll")
        Dim id = NewRetailer(name, acct)
        Dim coll = Db.Exec("INSERT INTO collections (active, collection_name, collection_full_name, display_order) VALUES (1, @p0, @p0, 1)", label)
        Dim b = Opened(name & " (" & acct & ")")
        ' Tab 3 holds the library permissions.
        b.Tab(3)
        Assert.Contains("This retailer has no auto log-in account.", b.Html)
        ' NewRetailer creates no auto log-in account, so this button creates one with the surname
        ' "Auto log-in account" and the first name "account name".
        b.Post("btn_create_generic_user")
        Assert.Contains("This retailer has an auto log-in account.", b.Html)
        Assert.Equal(acct & " " & name, CStr(Db.Scalar("SELECT first_name FROM user_base WHERE retailer_id = @p0 AND generic_user = 1 AND user_type = 3 AND surname = 'Auto log-in account'", id)))
        Assert.False(Db.AutoLoginPasswordIs(id, CStr(acct)))
        Pick(b, "btn_edit_library_permission_add", "lst_collections", coll.ToString)
        Assert.Contains(">" & label & "</span>", b.Html)
        Assert.Equal(coll, CLng(Db.Scalar("SELECT collection_id FROM library_permissions WHERE retailer_id = @p0", id)))
        Remove(b, "btn_delete_library_permission", "No library permissions.", "library_permissions", id)
    End Sub

    ' ---- delete_retailer ----

    <Fact>
    Public Sub Delete_retailer_removes_the_retailer_with_its_users_and_displays_and_needs_a_sign_in()
        Dim stranger As New Browser
        stranger.Get("/delete_retailer.aspx")
        ' Without a session the page redirects to login.
        Assert.Equal("/login/", stranger.Url.AbsolutePath)

        Dim name = Db.Unique("Doomed shop"), acct = Account()
        Dim id = NewRetailer(name, acct)
        NewUser(id, "Dora", 0)
        Db.Exec("INSERT INTO retailer_displays (retailer_id, product_id, active) VALUES (@p0, 1, 1)", id)
        Dim b = Browser.SignedInStaff().Browser
        b.Get("/delete_retailer.aspx")
        ' Finds the cell holding the name and takes the first delete button after it. Singleline
        ' lets .*? run across line breaks, and the lazy match stops at the nearest button.
        b.Post(Regex.Match(b.Html, "<td>" & name & "</td>.*?name=""([^""]*btn_delete_retailer)""", RegexOptions.Singleline).Groups(1).Value)
        ' The feedback reads "...: name, ...", so the name is the text between the first colon and
        ' the following comma.
        Assert.Equal(name, b.Text("pnl_form_feedback").Split(":"c)(1).Split(","c)(0).Trim)
        ' The preview counts what will go: one display and one user.
        Assert.Matches("Displays deleted: 1\s*<br>\s*Users deleted: 1", b.Html)
        b.Post("btn_confirm_delete")
        Assert.Contains("Retailer " & id & " has been deleted.", b.Html)
        Assert.DoesNotContain(name, b.Html)
        ' The sum is zero only if all three tables have no row left for the retailer.
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM retailers WHERE id = @p0", id)) + Rows("user_base", id) + Rows("retailer_displays", id))
        ' A retailer removed elsewhere while the confirmation was open is reported as not deleted.
        Dim gone = Db.Unique("Gone shop"), goneId = NewRetailer(gone, Account())
        b.Get("/delete_retailer.aspx")
        b.Post(Regex.Match(b.Html, "<td>" & gone & "</td>.*?name=""([^""]*btn_delete_retailer)""", RegexOptions.Singleline).Groups(1).Value)
        ' Deleting the row behind the preview makes the confirm find nothing to delete.
        Db.Exec("DELETE FROM retailers WHERE id = @p0", goneId)
        b.Post("btn_confirm_delete")
        Assert.Contains("Retailer " & goneId & " was not deleted.", b.Html)
    End Sub

    ' ---- area sales manager ----

    <Fact>
    Public Sub An_area_sales_manager_sees_only_the_retailers_of_their_counties()
        Dim asm = New Random().Next(1000, 30000), county = Db.Unique("County"), acct = Account()
        Db.Exec("INSERT INTO asm_mapping (asm_number, county) VALUES (@p0, @p1)", asm, county)
        Dim mine = Db.Unique("Asm shop"), other = Db.Unique("Other shop")
        NewRetailer(mine, acct, location:=county)
        ' Both shops share the account number and differ only in county, so location alone decides
        ' the area manager's view.
        NewRetailer(other, acct, location:=Db.Unique("County"))
        Dim b = Browser.SignedInStaff(4, asm).Browser
        ' An area manager lands on the list page.
        Assert.Equal(ListPage, b.Url.AbsolutePath)
        Assert.Contains(mine & " (" & acct & ")", b.Html)
        Assert.DoesNotContain(other, b.Html)
        ' A staff user without an area sees the other shop too. Get returns the page's HTML.
        Assert.Contains(other & " (" & acct & ")", Browser.SignedInStaff().Browser.Get(ListPage))
    End Sub

    ' ---- the rules the jobs rest on ----

    <Fact>
    Public Sub The_prospective_date_is_set_when_a_role_becomes_prospective_and_cleared_when_none_is()
        Dim name = Db.Unique("Prospect shop"), acct = Account(), text = name & " (" & acct & ")"
        Dim id = NewRetailer(name, acct)
        Dim b = Opened(text)
        ' km_retailer "2" makes that role prospective and sets the prospective date to today.
        Save(b, New Dictionary(Of String, String) From {{"lst_edit_retailer_km_retailer", "2"}})
        Assert.Equal(Date.Today, CDate(Db.Scalar("SELECT prospective_date FROM retailers WHERE id = @p0", id)))
        ' Another role changing while KM stays prospective keeps the date.
        Db.Exec("UPDATE retailers SET prospective_date = '2020-01-02' WHERE id = @p0", id)
        ' Reopens in the same browser, since the save released the lock. The earlier planted date
        ' shows whether this save rewrites it.
        Save(Opened(text, b), New Dictionary(Of String, String) From {{"lst_edit_retailer_sydavia_retailer", "0"}})
        Assert.Equal(#1/2/2020#, CDate(Db.Scalar("SELECT prospective_date FROM retailers WHERE id = @p0", id)))
        ' With KM back to "1" no role is prospective, so the date is cleared to NULL.
        Save(Opened(text, b), New Dictionary(Of String, String) From {{"lst_edit_retailer_km_retailer", "1"}})
        Assert.IsType(Of DBNull)(Db.Scalar("SELECT prospective_date FROM retailers WHERE id = @p0", id))
    End Sub

    <Fact>
    Public Sub A_new_name_or_account_number_is_written_into_the_retailers_auto_login_account_only()
        Dim name = Db.Unique("Renamed shop"), acct = Account(), acct2 = Account()
        Dim id = NewRetailer(name, acct)
        Dim generic = NewUser(id, acct & " " & name, 1)
        Dim person = NewUser(id, "Paul", 0)
        Dim b = Opened(name & " (" & acct & ")")
        Save(b, New Dictionary(Of String, String) From {{"tb_edit_retailer_account_number", acct2.ToString}, {"tb_edit_retailer_trading_name", "Trading " & name}})
        ' The auto log-in account's first name becomes the new account number followed by the
        ' trading name.
        Assert.Equal(acct2 & " Trading " & name, CStr(Db.Scalar("SELECT first_name FROM user_base WHERE id = @p0", generic)))
        ' Person users keep their names.
        Assert.Equal("Paul", CStr(Db.Scalar("SELECT first_name FROM user_base WHERE id = @p0", person)))
    End Sub

    <Fact>
    Public Sub The_list_filters_by_premium_status_and_by_having_displays()
        Dim acct = Account(), premium = Db.Unique("Premium shop"), plain = Db.Unique("Plain shop")
        Dim premiumId = NewRetailer(premium, acct)
        ' Premium status and one display are both given to the premium shop only, so each filter
        ' splits the two shops the same way.
        Db.Exec("UPDATE retailers SET sydavia_premium = 1 WHERE id = @p0", premiumId)
        Db.Exec("INSERT INTO retailer_displays (retailer_id, product_id, active) VALUES (@p0, 1, 1)", premiumId)
        NewRetailer(plain, acct)
        Dim b = Browser.SignedInStaff().Browser
        b.Get(ListPage)
        Dim premiumFilter = "filter_v1_retailer_premium_status$lst_filter", displayFilter = "filter_v1_retailer_display_count$lst_filter"
        ' Premium filter 1 keeps premium shops, and 0 keeps the others.
        Pick(b, premiumFilter, premiumFilter, "1")
        Assert.Contains(premium, b.Html)
        Assert.DoesNotContain(plain, b.Html)
        Pick(b, premiumFilter, premiumFilter, "0")
        Assert.Contains(plain, b.Html)
        Assert.DoesNotContain(premium, b.Html)
        ' Resetting the premium filter to -1 in the same post leaves the display filter alone to
        ' decide. Value 0 keeps shops without displays.
        b.Post(displayFilter, New Dictionary(Of String, String) From {{premiumFilter, "-1"}, {displayFilter, "0"}})
        Assert.Contains(plain, b.Html)
        Assert.DoesNotContain(premium, b.Html)
        ' Display filter 1 keeps shops that have displays.
        Pick(b, displayFilter, displayFilter, "1")
        Assert.Contains(premium, b.Html)
        Assert.DoesNotContain(plain, b.Html)
    End Sub
End Class
