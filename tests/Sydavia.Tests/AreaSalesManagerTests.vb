''' <summary>Area sales managers: the prospective-retailer review and the monthly and quarterly jobs.</summary>
Public Class AreaSalesManagerTests
    ''' <summary>
    ''' Both dates are first-of-month values fixed once for the whole class. For example, a run on
    ''' 15 March gives ThisMonth 1 March and LastMonth 1 February.
    ''' </summary>
    Private Shared ReadOnly ThisMonth As New Date(Today.Year, Today.Month, 1)
    Private Shared ReadOnly LastMonth As Date = ThisMonth.AddMonths(-1)

    ''' <summary>An active ASM of the tests' own, mapped to a county of its own for the product family.</summary>
    Private Shared Function NewAsm(key As String, Optional family As Integer = 20, Optional active As Integer = 1) As (number As Integer, county As String, email As String)
        ' Random.Next excludes its upper bound, so the ASM number falls between 20000 and 31999.
        ' The county comes from Db.Unique, so only this test's retailers fall under the mapping.
        Dim number = Random.Shared.Next(20000, 32000), county = Db.Unique("County"), email = Guid.NewGuid.ToString("N") & "@example.test"
        Db.Exec("INSERT INTO asm_mapping (asm_number, county, product_family_id) VALUES (@p0, @p1, @p2)", number, county, family)
        ' The user row joins the mapping through asm_number. Its auto_login_key is the key that
        ' Review puts into the /ProspectiveRetailers/ link.
        Db.Exec("INSERT INTO user_base (user_type, first_name, surname, email, asm_number, auto_login_key, active) VALUES (4, 'Area', 'Manager', @p0, @p1, @p2, @p3)", email, number, key, active)
        Return (number, county, email)
    End Function

    ''' <summary>A contact (login user) and a library permission of the retailer, to a collection of its own; returns the contact's surname.</summary>
    Private Shared Function Contact(retailerId As Long) As String
        Dim surname = Db.Unique("Contact")
        Db.Exec("INSERT INTO user_base (user_type, retailer_id, first_name, surname, email, active) VALUES (3, @p0, 'Pat', @p1, @p2, 1)", retailerId, surname, Guid.NewGuid.ToString("N") & "@example.test")
        ' The permission points to a new collection named after the contact, so Leftovers can
        ' count it.
        Db.Exec("INSERT INTO library_permissions (retailer_id, collection_id, active) VALUES (@p0, @p1, 1)", retailerId, AdminCatalogueTests.NewCollection(surname))
        Return surname
    End Function

    Private Shared Function Prospect(name As String, county As String, Optional sydavia As Integer = 2, Optional km As Integer = 0, Optional oblavik As Integer = 0) As Long
        ' The prospective date is three days into last month, e.g. 4 February when LastMonth is 1
        ' February. That places the retailer on the review list and in the monthly report.
        Return RetailerSelfServiceTests.NewRetailer(name, county, LastMonth.AddDays(3), sydavia, km, oblavik)
    End Function

    Private Shared Function Leftovers(id As Long) As Integer
        ' Adds the retailer row, its users and its library permissions into one count. A result of
        ' 0 means all of them were deleted. A retailer with one Contact and nothing removed gives
        ' 3.
        Return Db.Count("SELECT (SELECT COUNT(*) FROM retailers WHERE id=@p0) + (SELECT COUNT(*) FROM user_base WHERE retailer_id=@p0) + (SELECT COUNT(*) FROM library_permissions WHERE retailer_id=@p0)", id)
    End Function

    ''' <summary>The full name of a button in the review row of the named retailer ("" when the row has none).</summary>
    Private Shared Function ButtonOf(b As Browser, retailer As String, id As String) As String
        ' Takes the text from the retailer's heading lazily up to the first closing div, across
        ' line breaks, so buttons of later rows are never matched. The name is escaped so it
        ' matches literally.
        Dim row = Regex.Match(b.Html, Regex.Escape(retailer) & "</h2>.*?</div>", RegexOptions.Singleline).Value
        ' A failed match yields an empty group, which gives the "" that callers assert for an
        ' absent button.
        Return Regex.Match(row, "name=""([^""]*\$" & id & ")""").Groups(1).Value
    End Function

    Private Shared Function Review(key As String) As Browser
        Dim b As New Browser
        b.Get("/ProspectiveRetailers/" & key)
        ' Every key, valid or not, must end on the review page. A different path here means the
        ' key link was not redirected.
        Assert.Equal("/ReviewProspectiveRetailers", b.Url.AbsolutePath)
        Return b
    End Function

    ''' <summary>The row shows only the given extend button; pressing it moves the prospect to this month, off last month's list.</summary>
    Private Shared Sub Extend(b As Browser, name As String, id As Long, button As String, absent As String)
        ' Single-brand rows offer btn_extend and multi-brand rows btn_extend_all, never both, so
        ' the other button is checked as missing first.
        Assert.Equal("", ButtonOf(b, name, absent))
        b.Post(ButtonOf(b, name, button))
        ' Extending moves the prospective date to the first of the current month.
        Assert.Equal(ThisMonth, CDate(Db.Scalar("SELECT prospective_date FROM retailers WHERE id=@p0", id)))
        ' The page shown after the post lists only last month's prospects, so the extended
        ' retailer drops off it.
        Assert.DoesNotContain(name, b.Html)
    End Sub

    <Fact>
    Public Sub A1_the_emailed_key_lists_last_months_prospects_in_the_asm_counties_and_extend_keeps_one()
        Dim key = Guid.NewGuid.ToString, asm = NewAsm(key)
        Dim one = Db.Unique("Prospect One"), elsewhere = Db.Unique("Prospect Elsewhere"), recent = Db.Unique("Prospect Recent")
        Dim id = Prospect(one, asm.county)
        Dim surname = Contact(id)
        ' This prospect is dated last month but sits in a county with no mapping to this ASM, so
        ' it must stay hidden.
        Prospect(elsewhere, Db.Unique("County"))
        ' This prospect is in the ASM's county but dated this month, so the date filter excludes
        ' it.
        RetailerSelfServiceTests.NewRetailer(recent, asm.county, ThisMonth, 2)
        Dim b = Review(key)
        Assert.Contains(one & "</h2>", b.Html)
        ' The address from NewRetailer is rendered with a line break between its parts.
        Assert.Contains("Old Street<br>AB1 2CD", b.Html)
        Assert.Contains("Pat " & surname, b.Html)
        Assert.DoesNotContain(elsewhere, b.Html)
        Assert.DoesNotContain(recent, b.Html)
        Extend(b, one, id, "btn_extend", "btn_extend_all")
    End Sub

    <Fact>
    Public Sub A1_a_prospect_of_several_brands_is_extended_with_extend_all()
        Dim key = Guid.NewGuid.ToString, asm = NewAsm(key)
        ' Default sydavia 2 plus km 2 makes two brands, which is what brings up btn_extend_all.
        Dim name = Db.Unique("Prospect Multi"), id = Prospect(name, asm.county, km:=2)
        Dim b = Review(key)
        Extend(b, name, id, "btn_extend_all", "btn_extend")
    End Sub

    <Fact>
    Public Sub A1_removing_a_brand_keeps_the_other_brands_and_deletes_a_prospect_left_with_none()
        Dim key = Guid.NewGuid.ToString, asm = NewAsm(key)
        Dim lone = Db.Unique("Prospect Single"), both = Db.Unique("Prospect Both")
        ' sydavia 0 with km 2 leaves this prospect one brand. Removing that brand is what triggers
        ' deletion.
        Dim loneId = Prospect(lone, asm.county, sydavia:=0, km:=2)
        Contact(loneId)
        Dim bothId = Prospect(both, asm.county, oblavik:=2)
        Dim b = Review(key)

        ' Removal zeroes only the chosen brand's flag. CONCAT_WS joins the three flags so one
        ' assertion checks them all.
        b.Post(ButtonOf(b, both, "btn_remove_oblavik"))
        Assert.Equal("2|0|0", Db.Value("SELECT CONCAT_WS('|', sydavia_retailer, km_retailer, oblavik_retailer) FROM retailers WHERE id=@p0", bothId))
        Assert.Equal("", ButtonOf(b, both, "btn_remove_oblavik"))
        ' With a single brand left, the row switches to the plain extend button.
        Assert.NotEqual("", ButtonOf(b, both, "btn_extend"))

        b.Post(ButtonOf(b, lone, "btn_remove_km"))
        ' Deleting a retailer left with no brands also removes its contact and its library
        ' permission.
        Assert.Equal(0, Leftovers(loneId))
        Assert.DoesNotContain(lone, b.Html)
        Assert.Contains(both, b.Html)
    End Sub

    <Fact>
    Public Sub A1_an_unknown_missing_or_inactive_key_shows_the_invalid_link_text()
        Dim inactive = Guid.NewGuid.ToString, asm = NewAsm(inactive, active:=0)
        Prospect(Db.Unique("Prospect Hidden"), asm.county)
        ' The first key is a new GUID that matches no user. The second belongs to an ASM with
        ' active 0. Both must give the same message, and neither may list that ASM's prospect.
        For Each key In {Guid.NewGuid.ToString, inactive}
            Dim b = Review(key)
            Assert.Contains("not valid or has expired", b.Html)
            Assert.DoesNotContain("Prospect Hidden", b.Html)
        Next
        ' A new Browser with no key at all shows the same text.
        Dim direct As New Browser
        direct.Get("/ReviewProspectiveRetailers")
        Assert.Contains("not valid or has expired", direct.Html)
    End Sub

    <Fact>
    Public Sub M1_purge_deletes_prospects_older_than_last_month_with_their_users_and_permissions()
        ' One day before LastMonth is the last day of the month before it, so this row falls just
        ' past the cutoff. The empty county keeps it away from every ASM test.
        Dim expired = RetailerSelfServiceTests.NewRetailer(Db.Unique("Expired"), "", LastMonth.AddDays(-1), 2, 2)
        Contact(expired)
        ' Dated exactly LastMonth, this row survives, so only dates strictly earlier are purged.
        Dim boundary = RetailerSelfServiceTests.NewRetailer(Db.Unique("Boundary"), "", LastMonth, 2)
        ' This row is older than the cutoff but has sydavia 1. It keeps all three of its rows, so
        ' the purge spares it.
        Dim stockist = RetailerSelfServiceTests.NewRetailer(Db.Unique("Stockist"), "", LastMonth.AddMonths(-2), 1, 2)
        Contact(stockist)
        Dim b As New Browser
        b.Get("/DeleteExpiredProspectiveRetailers.ashx")
        Assert.StartsWith("Delete expired prospective retailers process complete", b.Html)
        Assert.Equal(0, Leftovers(expired))
        Assert.Equal(1, Db.Count("SELECT COUNT(*) FROM retailers WHERE id=@p0", boundary))
        Assert.Equal(3, Leftovers(stockist))
    End Sub

    <Fact>
    Public Sub M2_monthly_report_mails_each_asm_with_prospects_a_fresh_auto_login_link()
        ' idle gets no prospects, so it shows how an ASM with nothing to report is handled.
        Dim asm = NewAsm("old-key"), idle = NewAsm("stale-key")
        Dim name = Db.Unique("Prospect Reported"), id = Prospect(name, asm.county, km:=2)
        Dim surname = Contact(id)
        ' Mail.Since reads only mail sent after this moment, so earlier tests' mail is ignored.
        Dim start = DateTime.Now
        Dim b As New Browser
        b.Get("/asm_prospective_retailers_report.ashx")
        Assert.StartsWith("ASM reports complete", b.Html)

        Dim key = Db.Value("SELECT auto_login_key FROM user_base WHERE email=@p0", asm.email)
        ' The report replaces the stored key with a new one.
        Assert.NotEqual("old-key", key)
        ' An ASM with no prospects has its key read back as empty and receives no mail.
        Assert.Equal("", Db.Value("SELECT auto_login_key FROM user_base WHERE email=@p0", idle.email))
        Assert.Empty(Mail.Since(start, idle.email))
        Dim sent = Assert.Single(Mail.Since(start, asm.email))
        ' The report names the month that its prospects were added in: the last one.
        Assert.Contains(", " & Date.Today.AddMonths(-1).ToString("MMMM yyyy", Globalization.CultureInfo.InvariantCulture) & ":", sent)
        ' Flags sydavia 2 and km 2 show in the mail as the two brand names, joined by a line
        ' break.
        Assert.Contains($"<tr><td>{name}</td><td>Old Street<br>AB1 2CD</td><td>Pat {surname}</td><td>Sydavia<br>Kitchen Makers</td></tr>", sent)
        Assert.Contains("https://www.retail-portal.example/ProspectiveRetailers/" & key, sent)
        ' The newly mailed key must open the review page for this ASM.
        Assert.Contains(name & "</h2>", Review(key).Html)
    End Sub

    <Fact>
    Public Sub M3_quarterly_report_mails_each_asm_its_retailers_ranked_by_views_in_the_quarter()
        ' A null key is enough here, because the quarterly report sends no login link.
        Dim asm = NewAsm(Nothing)
        Dim most = Db.Unique("Viewed Most"), fewer = Db.Unique("Viewed Less"), old = Db.Unique("Viewed Long Ago")
        Dim mostId = RetailerSelfServiceTests.NewRetailer(most, asm.county, Nothing, 1)
        Dim fewerId = RetailerSelfServiceTests.NewRetailer(fewer, asm.county, Nothing, 1)
        Dim oldId = RetailerSelfServiceTests.NewRetailer(old, asm.county, Nothing, 1)
        Dim view = "INSERT INTO track_retailer_view (retailer_id, tracked_timestamp, active) VALUES (@p0, @p1, 1)"
        ' All three views fall within the last 40 days, so each counts inside the quarter.
        For Each d In {-5, -20, -40}
            Db.Exec(view, mostId, DateTime.Now.AddDays(d))
        Next
        Db.Exec(view, fewerId, DateTime.Now.AddDays(-5))
        ' This view is stamped now, but the period ends yesterday, so the mail counts only 1 view
        ' for this retailer.
        Db.Exec(view, fewerId, DateTime.Now)
        ' A view four months back lies before the quarter starts, so this retailer is left out of
        ' the mail.
        Db.Exec(view, oldId, DateTime.Now.AddMonths(-4))
        Dim start = DateTime.Now
        Dim b As New Browser
        b.Get("/asm_retailer_search_report_email.ashx")
        Assert.StartsWith("ASM reports complete", b.Html)

        Dim sent = Assert.Single(Mail.Since(start, asm.email))
        Assert.Contains("sales.director@retail-portal.example", sent)
        Dim months = Globalization.CultureInfo.GetCultureInfo("en-GB").DateTimeFormat
        ' The period runs from the month three months ago to the month of yesterday. For example,
        ' a run on 10 May reads "from February to May".
        Assert.Contains($"from {months.GetMonthName(Today.AddMonths(-3).Month)} to {months.GetMonthName(Today.AddDays(-1).Month)}", sent)
        Dim mostAt = sent.IndexOf($"<td>{most}</td><td>3</td>"), fewerAt = sent.IndexOf($"<td>{fewer}</td><td>1</td>")
        ' IndexOf returns -1 when a row is missing, so mostAt > 0 also proves the top row exists.
        ' fewerAt > mostAt then proves the order by views.
        Assert.True(mostAt > 0 AndAlso fewerAt > mostAt, "ranked by views")
        Assert.DoesNotContain(old, sent)
    End Sub
End Class
