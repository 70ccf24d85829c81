''' <summary>
''' The back-office list pages (list_v2 with form_tabs_v1 and the edit forms, filter_v1, export_v1,
''' audit_v1, save_controller_v1, audit_browser_v1): users, collections, the audit browser and
''' the record lock, signed in as the seeded admin (user id 1).
''' </summary>
Partial Public Class AdminListTests
    ''' <summary>
    ''' The seeded admin's id. Tests compare it with lock_user_id and use it to filter audit rows.
    ''' </summary>
    Private Const AdminId As Integer = 1

    ''' <summary>A browser signed in as the admin, showing the page.</summary>
    Private Shared Function SignedInAt(path As String) As Browser
        Dim b = Browser.SignedIn()
        b.Get(path)
        Return b
    End Function

    ''' <summary>Opens the item on the page's list and returns the browser showing its edit form.</summary>
    Private Shared Function Open(b As Browser, text As String) As Browser
        ' ListItem gives the post target of the list button with this text. Posting it loads the
        ' edit form and, as the lock tests show, takes the record lock for the signed-in user.
        b.Post(b.ListItem(text))
        Return b
    End Function

    ''' <summary>
    ''' Creates an active user of the given type. A hex GUID makes the email new on every run, and
    ''' the returned value is used as the new row's id.
    ''' </summary>
    Private Shared Function NewUser(firstName As String, surname As String, type As Integer) As Long
        Return Db.Exec("INSERT INTO user_base (user_type, active, first_name, surname, email) VALUES (@p0, 1, @p1, @p2, @p3)", type, firstName, surname, Guid.NewGuid.ToString("N") & "@example.test")
    End Function

    ''' <summary>
    ''' Creates an active collection with the description "Old words" and display order 3, linked to
    ''' product family 20. That family's name follows the collection in the list text. Only the
    ''' first insert's result is returned as the id; the link insert's result is dropped.
    ''' </summary>
    Private Shared Function NewCollection(name As String) As Long
        Dim id = Db.Exec("INSERT INTO collections (active, collection_name, collection_full_name, description, display_order) VALUES (1, @p0, @p1, 'Old words', 3)", name, name & " full")
        Db.Exec("INSERT INTO product_family_collections (product_family_id, collection_id, active) VALUES (20, @p0, 1)", id)
        Return id
    End Function

    ''' <summary>
    ''' Returns the raw column value, so callers convert it with CStr, CInt or CLng.
    ''' </summary>
    Private Shared Function Value(table As String, column As String, id As Long) As Object
        Return Db.Scalar("SELECT " & column & " FROM " & table & " WHERE id = @p0", id)
    End Function

    ''' <summary>
    ''' Field names are full control names joined with "$", so the field is found by its "$id"
    ''' suffix. First throws when no field ends that way, and the value is trimmed before callers
    ''' compare it.
    ''' </summary>
    Private Shared Function Field(b As Browser, id As String) As String
        Return b.Fields()(b.Fields().Keys.First(Function(k) k.EndsWith("$" & id))).Trim
    End Function

    ' ---- users ----

    <Fact>
    Public Sub Users_list_filters_by_user_type()
        ' Giving both users the same unique surname makes only these two rows decide the asserts,
        ' whatever else the list holds.
        Dim surname = Db.Unique("Filterson")
        NewUser("Lib", surname, 3)
        NewUser("Asm", surname, 4)
        Dim b = Browser.SignedIn()
        b.Get("/admin/people.aspx")
        ' Users are listed as "surname, first name".
        Assert.Contains(surname & ", Lib", b.Html)
        Assert.Contains(surname & ", Asm", b.Html)
        ' Filter value 3 keeps only users of that type, so the type-4 user drops out. Value "-1"
        ' then brings every type back.
        b.Post("lst_filter", New Dictionary(Of String, String) From {{"lst_filter", "3"}})
        Assert.Contains(surname & ", Lib", b.Html)
        Assert.DoesNotContain(surname & ", Asm", b.Html)
        b.Post("lst_filter", New Dictionary(Of String, String) From {{"lst_filter", "-1"}})
        Assert.Contains(surname & ", Asm", b.Html)
    End Sub

    <Fact>
    Public Sub Adding_a_user_saves_it_and_mails_the_activation_link()
        ' start bounds the mail search to messages sent after this test began.
        Dim start = DateTime.Now, surname = Db.Unique("Newcomer"), email = Guid.NewGuid.ToString("N") & "@example.test"
        Dim b = Browser.SignedIn()
        b.Get("/admin/people.aspx")
        ' Add opens a draft record shown as pending creation, which the save then turns into the
        ' user.
        b.Post("btn_list_item_add")
        Assert.Contains("CREATION PENDING", b.Html)
        b.Post("btn_edit_user_save", New Dictionary(Of String, String) From {
            {"cb_edit_user_active", "on"}, {"tb_edit_user_first_name", "Nora"}, {"tb_edit_user_last_name", surname},
            {"tb_edit_user_email_address", email}, {"lst_user_types", "1"}})
        Assert.Contains(surname & ", Nora has been added.", b.Html)
        ' The new user is stored active with type 1 and a non-empty reset_token, which is the
        ' token mailed in the activation link.
        Dim token = CStr(Db.Scalar("SELECT reset_token FROM user_base WHERE email = @p0 AND active = 1 AND user_type = 1", email))
        Assert.False(String.IsNullOrEmpty(token))
        Dim mails = Mail.Since(start, email)
        Assert.Single(mails)
        ' Mail's quoted-printable decoding also reads "=34" in the plain body, so the "rt=" and the
        ' token's first two characters are left out.
        Assert.Contains("/login/?vm=1&rt", mails(0))
        ' Substring(2) drops exactly the first two characters, so the rest of the token must
        ' appear in the mail as it is stored.
        Assert.Contains(token.Substring(2), mails(0))
        Assert.Contains("Nora " & surname, mails(0))
    End Sub

    <Fact>
    Public Sub Editing_a_user_reverts_and_saves()
        Dim surname = Db.Unique("Editson")
        Dim id = NewUser("Eve", surname, 4)
        ' Opening the user takes its lock, which the final assert expects the save to release.
        Dim b = Open(SignedInAt("/admin/people.aspx"), surname & ", Eve")
        Assert.Equal("Eve", Field(b, "tb_edit_user_first_name"))
        ' Revert throws away the posted change and shows the stored value again, and the row is
        ' not written.
        b.Post("btn_edit_user_revert", New Dictionary(Of String, String) From {{"tb_edit_user_first_name", "Changed"}})
        Assert.Equal("Eve", Field(b, "tb_edit_user_first_name"))
        Assert.Equal("Eve", CStr(Value("user_base", "first_name", id)))
        b.Post("btn_edit_user_save", New Dictionary(Of String, String) From {{"tb_edit_user_first_name", "Evelyn"}})
        Assert.Contains(surname & ", Evelyn has been saved.", b.Html)
        Assert.Equal("Evelyn", CStr(Value("user_base", "first_name", id)))
        ' A successful save leaves lock_user_id at 0, meaning the lock is released.
        Assert.Equal(0, CInt(Value("user_base", "lock_user_id", id)))
    End Sub

    <Fact>
    Public Sub Saving_a_user_with_an_empty_required_field_is_refused()
        Dim surname = Db.Unique("Blankson")
        Dim id = NewUser("Bea", surname, 4)
        Dim b = Open(SignedInAt("/admin/people.aspx"), surname & ", Bea")
        ' The blank last name fails validation, so nothing is written, not even the valid
        ' first-name change.
        b.Post("btn_edit_user_save", New Dictionary(Of String, String) From {{"tb_edit_user_first_name", "Beatrix"}, {"tb_edit_user_last_name", ""}})
        Assert.Contains("Please enter a last name", b.Html)
        ' The error popup is made visible by a script in the page, so the page source is matched
        ' instead of visible text.
        Assert.Contains("div_error_popup"").style.visibility = 'visible'", b.Html)
        Assert.DoesNotContain("has been saved", b.Html)
        Assert.Equal("Bea", CStr(Value("user_base", "first_name", id)))
        Assert.Equal(surname, CStr(Value("user_base", "surname", id)))
    End Sub

    ' ---- collections, audit browser ----

    <Fact>
    Public Sub Adding_a_collection_saves_it_with_its_family_and_an_audit_row()
        ' Starting one second early keeps an audit row written in the same second as start inside
        ' the >= window.
        Dim start = Now.AddSeconds(-1), name = Db.Unique("Addcoll")
        Dim b = SignedInAt("/admin/collections.aspx")
        b.Post("btn_list_item_add")
        ' Family 21 is chosen, and its name then appears in parentheses in the "added" message.
        b.Post("btn_edit_collection_save", New Dictionary(Of String, String) From {
            {"cb_edit_collection_active", "on"}, {"tb_edit_collection_name", name}, {"tb_edit_collection_full_name", name & " full"},
            {"lst_product_family", "21"}, {"tb_edit_collection_display_order", "7"}})
        Assert.Contains(name & " (Oblavik) has been added.", b.Html)
        ' Looking the row up by name with active = 1 and display order 7 shows that the draft
        ' became a live record with the posted values.
        Dim id = CLng(Db.Scalar("SELECT id FROM collections WHERE collection_name = @p0 AND active = 1 AND display_order = 7", name))
        Assert.Equal(21, CInt(Db.Scalar("SELECT product_family_id FROM product_family_collections WHERE collection_id = @p0", id)))
        ' The check is at least one row rather than an exact count, so other collection audits by
        ' the admin in the window don't break it.
        Assert.True(CInt(Db.Scalar("SELECT COUNT(*) FROM audit WHERE user_id = @p0 AND item_name = 'Collection' AND audit_timestamp >= @p1", AdminId, start)) >= 1)
    End Sub

    <Fact>
    Public Sub Cancelling_an_add_leaves_no_row_and_the_draft_is_recycled()
        Dim b = SignedInAt("/admin/collections.aspx")
        b.Post("btn_list_item_add")
        ' The form's control ids embed the record id as ft_control_<id>_, which gives the draft's
        ' id.
        Dim draft = CLng(Regex.Match(b.Html, "ft_control_(\d+)_").Groups(1).Value)
        b.Post("btn_cancel_add")
        Assert.Contains("The new collection was not added.", b.Html)
        ' Cancelling keeps the draft row but marks it active = -1.
        Assert.Equal(-1, CInt(Value("collections", "active", draft)))
        ' Once the draft's lock is over an hour old the next add takes a draft again instead of a new row.
        Db.Exec("UPDATE collections SET lock_timestamp = NOW() - INTERVAL 2 HOUR WHERE id = @p0", draft)
        Dim expired = "SELECT COUNT(*) FROM collections WHERE active = -1 AND lock_timestamp < NOW() - INTERVAL 1 HOUR"
        ' before counts the drafts whose lock has expired, and last is the highest id so far.
        Dim before = CInt(Db.Scalar(expired)), last = CLng(Db.Scalar("SELECT MAX(id) FROM collections"))
        b.Post("btn_list_item_add")
        ' Exactly one expired draft is taken, so with 4 expired before, 3 remain.
        Assert.Equal(before - 1, CInt(Db.Scalar(expired)))
        ' A new insert would get an id above last, so an id at or below it shows that a draft was
        ' reused.
        Assert.True(CLng(Regex.Match(b.Html, "ft_control_(\d+)_").Groups(1).Value) <= last)
        ' Cancels again so the reused draft goes back to active = -1 and is not left open.
        b.Post("btn_cancel_add")
    End Sub

    <Fact>
    Public Sub Discontinuing_a_collection_moves_it_and_its_family_link_to_the_redundant_tables()
        Dim name = Db.Unique("Oldcoll")
        Dim id = NewCollection(name)
        Dim b = Open(SignedInAt("/admin/collections.aspx"), name & " (Sydavia)")
        ' The first press only shows a preview naming the collection. Nothing moves until the
        ' confirm button is pressed.
        b.Post("btn_discontinue_collection")
        Assert.Equal(name, b.Text("lbl_preview_discontinue_collection_name"))
        b.Post("btn_confirm_discontinue")
        Assert.Contains(name & " has been discontinued", b.Html)
        Assert.DoesNotContain(name & " (Sydavia)", b.Html)
        ' The row and its family link are gone from the live tables and found in the redundant
        ' tables with status 2. The link keeps family 20, as set by NewCollection.
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM collections WHERE id = @p0", id)))
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM product_family_collections WHERE collection_id = @p0", id)))
        Assert.Equal(name, CStr(Db.Scalar("SELECT collection_name FROM redundant_collections WHERE id = @p0 AND redundant_status = 2 AND live = 0", id)))
        Assert.Equal(20, CInt(Db.Scalar("SELECT product_family_id FROM redundant_product_family_collections WHERE collection_id = @p0 AND redundant_status = 2", id)))
    End Sub

    <Fact>
    Public Sub Editing_a_collection_saves_it_and_the_audit_browser_shows_the_change_for_the_user_and_item_type()
        Dim name = Db.Unique("Editcoll")
        Dim id = NewCollection(name)
        Dim b = Open(SignedInAt("/admin/collections.aspx"), name & " (Sydavia)")
        Assert.Equal("Old words", Field(b, "tb_edit_collection_description"))
        b.Post("btn_edit_collection_save", New Dictionary(Of String, String) From {{"tb_edit_collection_description", "Audited words"}})
        Assert.Contains(name & " (Sydavia) has been saved.", b.Html)
        Assert.Equal("Audited words", CStr(Value("collections", "description", id)))
        ' Saving releases the lock.
        Assert.Equal(0, CInt(Value("collections", "lock_user_id", id)))
        b.Get("/admin/audit_browser.aspx")
        ' The audit browser lists nothing until both a user and an item type are chosen.
        Assert.Contains("Choose a user and an item type", b.Html)
        ' The full "$" name is posted because both filter_v1 controls contain a control named
        ' lst_filter. Each filter posts back on its own.
        b.Post("filter_v1_users$lst_filter", New Dictionary(Of String, String) From {{"filter_v1_users$lst_filter", CStr(AdminId)}})
        b.Post("filter_v1_audit_items$lst_filter", New Dictionary(Of String, String) From {{"filter_v1_audit_items$lst_filter", "Collection"}})
        Assert.Contains(name, b.Html)
        Assert.Contains("Audited words", b.Html)
        ' Switching the item type to Range hides the collection's rows, so the list is filtered by
        ' item type as well as by user.
        b.Post("filter_v1_audit_items$lst_filter", New Dictionary(Of String, String) From {{"filter_v1_audit_items$lst_filter", "Range"}})
        Assert.DoesNotContain(name, b.Html)
    End Sub

    ' ---- export ----

    <Fact>
    Public Sub Export_writes_the_list_as_csv()
        Dim name = Db.Unique("Exportcoll")
        NewCollection(name)
        Dim b = SignedInAt("/admin/collections.aspx")
        ' There is no Download button until an export has been prepared.
        Assert.DoesNotContain("value=""Download""", b.Html)
        ' btn_export prepares the file, and btn_auto_download returns the CSV as the response body
        ' held in b.Html.
        b.Post("btn_export")
        b.Post("btn_auto_download")
        ' Splitting on LF and trimming a trailing CR handles both LF and CRLF line endings.
        Dim lines = b.Html.Split(ChrW(10)).Select(Function(l) l.TrimEnd(ChrW(13))).ToList
        Assert.StartsWith("Collections ", lines(0))
        Assert.Contains("collection_name", lines(1).Split(","c))
        Assert.DoesNotContain("lock_timestamp", lines(1))
        ' Text values are written in double quotes.
        Assert.Contains(lines, Function(l) l.Contains("""" & name & """") AndAlso l.Contains("""Old words"""))
    End Sub

    ' ---- the record lock ----

    <Fact>
    Public Sub A_held_lock_is_refused_to_a_second_user_until_it_is_older_than_the_auto_logout_interval()
        Dim name = Db.Unique("Lockcoll")
        Dim id = NewCollection(name)
        Dim first = Open(SignedInAt("/admin/collections.aspx"), name & " (Sydavia)")
        Assert.Equal(AdminId, CInt(Value("collections", "lock_user_id", id)))
        ' SignedInStaff gives a second browser and that user's id, which is compared with
        ' lock_user_id after the takeover.
        Dim second = Browser.SignedInStaff()
        second.Browser.Get("/admin/collections.aspx")
        ' The locked item's button carries the class e_state_locked after its value attribute.
        Assert.Matches("value=""" & name & " \(Sydavia\)""[^>]*class=""e_state_locked""", second.Browser.Html)
        ' Opening a locked item shows a notice naming the holder instead of the edit form, and the
        ' lock stays with the first user.
        Open(second.Browser, name & " (Sydavia)")
        Assert.Contains("This item is being edited by", second.Browser.Html)
        Assert.Contains("Site Admin", second.Browser.Text("lbl_other_admin_user_name"))
        Assert.DoesNotContain("btn_edit_collection_save", second.Browser.Html)
        Assert.Equal(AdminId, CInt(Value("collections", "lock_user_id", id)))
        ' auto_logout_interval is 30 minutes: a lock that old is taken over.
        Db.Exec("UPDATE collections SET lock_timestamp = NOW() - INTERVAL 31 MINUTE WHERE id = @p0", id)
        ' Closing the notice returns to the list before the retry.
        second.Browser.Post("btn_other_user_locked_close")
        Open(second.Browser, name & " (Sydavia)")
        Assert.Contains("btn_edit_collection_save", second.Browser.Html)
        ' The stale lock has passed to the second user.
        Assert.Equal(second.Id, CLng(Value("collections", "lock_user_id", id)))
        ' The first user's save is then refused.
        first.Post("btn_edit_collection_save", New Dictionary(Of String, String) From {{"tb_edit_collection_description", "Too late"}})
        ' The first user's save finds another lock holder and is refused with a message. The
        ' description keeps its old value.
        Assert.Contains("the item was taken over by", first.Html)
        Assert.Equal("Old words", CStr(Value("collections", "description", id)))
    End Sub

    <Fact>
    Public Sub A_fresh_load_releases_the_lock_named_by_the_lock_cookie_only_while_the_record_still_carries_it()
        Dim name = Db.Unique("Cookiecoll")
        Dim id = NewCollection(name)
        Dim b = Open(SignedInAt("/admin/collections.aspx"), name & " (Sydavia)")
        Assert.Equal(AdminId, CInt(Value("collections", "lock_user_id", id)))
        ' Opening a record also sets a list cookie for the lock.
        Assert.Contains("list_cookie_1_", b.Cookies.GetCookieHeader(New Uri(Browser.BaseUrl)))
        ' A fresh GET of the list, not a postback, releases the lock named by the cookie and
        ' removes the cookie.
        b.Get("/admin/collections.aspx")
        Assert.Equal(0, CInt(Value("collections", "lock_user_id", id)))
        Assert.DoesNotContain("list_cookie_1_", b.Cookies.GetCookieHeader(New Uri(Browser.BaseUrl)))
        ' A lock renewed since the click (another timestamp) is not the cookie's, and stays.
        Open(b, name & " (Sydavia)")
        ' Only the timestamp changes, so the mismatch with the cookie alone is what keeps the
        ' lock.
        Db.Exec("UPDATE collections SET lock_timestamp = lock_timestamp + INTERVAL 5 SECOND WHERE id = @p0", id)
        b.Get("/admin/collections.aspx")
        Assert.Equal(AdminId, CInt(Value("collections", "lock_user_id", id)))
        ' A save after a fresh load in another tab released the lock is refused, not failed.
        Open(b, name & " (Sydavia)")
        ' A second Browser with b's cookies acts like another tab of the same session. Its fresh
        ' load releases the lock that b's open form still relies on.
        Dim other As New Browser
        other.Cookies.Add(b.Cookies.GetCookies(New Uri(Browser.BaseUrl)))
        other.Get("/admin/collections.aspx")
        Assert.Equal(0, CInt(Value("collections", "lock_user_id", id)))
        b.Post("btn_edit_collection_save", New Dictionary(Of String, String) From {{"tb_edit_collection_description", "Too late"}})
        ' b's save then finds the lock gone and gets the takeover message rather than an error.
        Assert.Contains("the item was taken over by", b.Html)
    End Sub
End Class
