''' <summary>The public literature page and the request forms.</summary>
Public Class PublicRetailersFormsTests

    ''' <summary>The site's web root (src), found from the test's build folder.</summary>
    Private Shared Function SiteFile(path As String) As String
        ' The search starts at the test build output.
        Dim dir = New IO.DirectoryInfo(AppContext.BaseDirectory)
        ' Walks up one folder per pass until a folder holding src/Web.config is found. That folder
        ' is taken as the site's root.
        While Not IO.File.Exists(IO.Path.Combine(dir.FullName, "src", "Web.config"))
            dir = dir.Parent
        End While
        Return IO.Path.Combine(dir.FullName, "src", path)
    End Function

    ''' <summary>
    ''' Reads arguments as alternating key and value, for example ("a", "1", "b", "2") gives a to 1
    ''' and b to 2. A repeated key keeps its last value. An odd count makes pairs(i + 1) throw
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Shared Function Values(ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    Private Shared Function AddDocument(title As String, active As Integer, sydavia As Integer) As Long
        ' The SQL binds sydavia as @p1 and active as @p2 to follow column order, although the
        ' parameters are declared active first. The file date is always today's date and the
        ' family is 20.
        Return Db.Exec("INSERT INTO documents (title, product_family_id, pdf_original_filename, pdf_file_date, document_type, sydavia, active) VALUES (@p0, 20, 'brochure.pdf', CURDATE(), 1, @p1, @p2)", title, sydavia, active)
    End Function

    <Fact>
    Public Sub Literature_shows_active_documents_as_tiles_and_downloads_the_pdf()
        Dim shown = Db.Unique("Brochure"), inactive = Db.Unique("Old brochure"), other_site = Db.Unique("Trade brochure")
        ' Only this document is both active and on this site. The next two each fail one of those
        ' flags.
        Dim id = AddDocument(shown, 1, 1)
        AddDocument(inactive, 0, 1)
        AddDocument(other_site, 1, 0)
        ' The page serves the PDF from the site's upload folder, named by document id, so the file
        ' is written there.
        Dim pdf = SiteFile($"uploads/documents/pdf/{id}.pdf")
        ' The content begins with a PDF header plus the unique title, so the download can be
        ' matched to this document.
        IO.File.WriteAllText(pdf, "%PDF-1.4 " & shown)
        ' Finally removes the file even when an assertion fails, so it does not stay in the site
        ' folder.
        Try
            Dim b As New Browser
            b.Get("/Literature")
            Assert.Contains(shown, b.Html)
            Assert.Contains($"uploads/documents/pdf/{id}.pdf", b.Html)
            Assert.DoesNotContain(inactive, b.Html)
            Assert.DoesNotContain(other_site, b.Html)

            b.Get($"/Literature/Download/{id}/brochure.pdf")
            Assert.Equal(HttpStatusCode.OK, b.Status)
            ' b.Html holds the response body here, which is the file's text.
            Assert.StartsWith("%PDF-1.4 " & shown, b.Html)
        Finally
            IO.File.Delete(pdf)
        End Try
    End Sub

    <Fact>
    Public Sub Download_without_a_file_or_a_record_shows_not_found()
        ' The record exists but no file is written for it.
        Dim id = AddDocument(Db.Unique("No file"), 1, 1)
        Dim b As New Browser
        b.Get($"/Literature/Download/{id}/brochure.pdf")
        Assert.Contains("could not be found", b.Html)
        ' A non-numeric id gets the same not-found page.
        b.Get("/Literature/Download/x/brochure.pdf")
        Assert.Contains("could not be found", b.Html)
    End Sub

    Private Shared Function BrochureForm(last_name As String) As Dictionary(Of String, String)
        ' Tests change one key of this form at a time to check each refusal.
        Return Values("lst_title", "Mrs", "tb_first_name", "Ann", "tb_last_name", last_name, "tb_email_address", "ann@example.com",
                      "tb_address_1", "1 High Street", "tb_city_town", "Leeds", "tb_postcode", "LS1 1AA")
    End Function

    <Fact>
    Public Sub Brochure_request_mails_marketing()
        Dim start = DateTime.Now, name = Db.Unique("Brochure")
        Dim b As New Browser
        b.Get("/Literature")
        b.Post("btn_submit", BrochureForm(name))
        Assert.Contains("your brochure is on its way", b.Html)
        ' Mail.Since picks messages after start that carry the unique name. Exactly one is
        ' expected for a brochure request.
        Dim sent = Assert.Single(Mail.Since(start, name))
        Assert.Contains("marketing@company.example", sent)
        ' The address lines appear in the mail joined by line breaks.
        Assert.Contains("1 High Street<br>Leeds<br>LS1 1AA", sent)
    End Sub

    <Fact>
    Public Sub Brochure_request_without_the_cookie_or_a_required_field_is_refused()
        Dim start = DateTime.Now, no_cookie = Db.Unique("No cookie"), no_town = Db.Unique("No town")
        Dim b As New Browser
        b.Get("/Literature")
        ' Expiring the validation cookie set by the page load makes the next post fail the browser
        ' check.
        b.Cookies.GetCookies(New Uri(Browser.BaseUrl))("sydavia_browser_validation").Expired = True
        b.Post("btn_submit", BrochureForm(no_cookie))
        Assert.Contains("We cannot submit your request at this time.", b.Html)
        ' The refused request sends nothing to marketing, but a mail still goes to the developer
        ' address.
        Assert.DoesNotContain(Mail.Since(start, no_cookie), Function(m) m.Contains("marketing@company.example"))
        Assert.Contains(Mail.Since(start, no_cookie), Function(m) m.Contains("test@developer.example"))

        Dim form = BrochureForm(no_town)
        form("tb_city_town") = ""
        ' A new Browser gets a fresh, valid cookie, so only the empty town field can cause the
        ' refusal.
        Dim c As New Browser
        c.Get("/Literature")
        c.Post("btn_submit", form)
        Assert.Contains("Please enter your town or city.", c.Html)
        Assert.Empty(Mail.Since(start, no_town))
    End Sub

    Private Shared Function SampleDoorForm(company As String) As Dictionary(Of String, String)
        Return Values("tb_company_name", company, "tb_account_number", "A123", "tb_contact_name", "Bob", "tb_email_address", "bob@example.com", "tb_telephone", "0113 000000")
    End Function

    <Fact>
    Public Sub Sample_door_request_stores_the_row_and_mails_sales()
        Dim start = DateTime.Now, company = Db.Unique("Doors Ltd"), range_name = Db.Unique("Sample range")
        ' Finish type, finish, range and product are built so the sample list includes this range.
        ' sample_door = 1 marks the product as one that can be ordered.
        Dim type_id = Db.Exec("INSERT INTO finish_types (name, active) VALUES ('Painted', 1)")
        Dim finish_id = Db.Exec("INSERT INTO finishes (finish_name, finish_code, finish_type_id, active) VALUES ('Ivory', 'IV', @p0, 1)", type_id)
        Dim range_id = Db.Exec("INSERT INTO ranges (range_name, range_code, active) VALUES (@p0, 'SR', 1)", range_name)
        Dim product_id = Db.Exec("INSERT INTO products (range_id, finish_id, sample_door, active) VALUES (@p0, @p1, 1, 1)", range_id, finish_id)
        Dim b As New Browser
        b.Get("/SampleDoor")
        Assert.Contains(range_name, b.Html)
        Dim form = SampleDoorForm(company)
        ' The quantity box name joins range, product, finish and finish type ids in that order.
        form($"tbQuantity_{range_id}_{product_id}_{finish_id}_{type_id}") = "2"
        b.Post("btn_submit", form)
        Assert.Contains("your sample door request has been sent", b.Html)
        ' The stored line reads as quantity, "x", range code and finish code joined by a hyphen,
        ' then the range name.
        Assert.StartsWith($"2 x SR-IV {range_name} ", CStr(Db.Scalar("SELECT samples FROM sample_door_requests WHERE company_name = @p0", company)))
        Dim sent = Assert.Single(Mail.Since(start, company))
        Assert.Contains("sales@doors.example", sent)
        Assert.Contains($"2 x SR-IV {range_name} ", sent)

        Dim empty_phone = Db.Unique("No phone")
        form = SampleDoorForm(empty_phone)
        form("tb_telephone") = ""
        ' The form is loaded again before the refused post.
        b.Get("/SampleDoor")
        b.Post("btn_submit", form)
        Assert.Contains("Please enter your telephone number.", b.Html)
        ' An empty telephone stores no row, and no mail is sent either.
        Assert.Equal(0L, CLng(Db.Scalar("SELECT COUNT(*) FROM sample_door_requests WHERE company_name = @p0", empty_phone)))
        Assert.Empty(Mail.Since(start, empty_phone))
    End Sub

    <Fact>
    Public Sub Online_account_request_mails_accounts_and_the_customer()
        Dim start = DateTime.Now, company = Db.Unique("Kitchens Ltd")
        Dim b As New Browser
        b.Get("/OnlineAccountRequest")
        b.Post("btn_submit", Values("tb_company_name", company, "tb_account_number", "A77", "tb_contact_name", "Cat", "tb_email", "cat@example.com", "tb_telephone", "0113 111111"))
        Assert.Contains("your request has been sent", b.Html)
        Dim sent = Mail.Since(start, company)
        ' One mail goes to accounts and one goes to the customer's own address.
        Assert.Equal(2, sent.Count)
        Assert.Contains(sent, Function(m) m.Contains("To: accounts@supplier.example"))
        Assert.Contains(sent, Function(m) m.Contains("To: cat@example.com"))
    End Sub

    ''' <summary>
    ''' opens and closes are day offsets from today. For example (-1, 1) opens registration
    ''' yesterday and closes it tomorrow.
    ''' </summary>
    Private Shared Function AddEvent(title As String, opens As Integer, closes As Integer) As Long
        Return Db.Exec("INSERT INTO company_events (event_title, event_duration, registration_opening_date, registration_closing_date, t_and_c) VALUES (@p0, 'One day', @p1, @p2, '<p>Terms apply</p>')",
                       title, DateTime.Today.AddDays(opens), DateTime.Today.AddDays(closes))
    End Function

    Private Shared Function RegistrationForm(company As String) As Dictionary(Of String, String)
        ' The terms box is ticked with "on", as a browser would send it.
        Return Values("tb_register_company_name", company, "tb_register_account_number", "R1", "tb_register_primary_contact_name", "Dee",
                      "tb_register_email_address", "dee@example.com", "cb_register_confirm_t_c", "on")
    End Function

    <Fact>
    Public Sub Event_registration_stores_the_row_and_mails_both_sides()
        Dim start = DateTime.Now, title = Db.Unique("Open day"), company = Db.Unique("Retail Ltd")
        ' Opened yesterday and closing tomorrow, so registration is open now.
        Dim id = AddEvent(title, -1, 1)
        Dim b As New Browser
        b.Get($"/Registration/{id}")
        Assert.Contains(title, b.Html)
        b.Post("btn_submit", RegistrationForm(company))
        Assert.Contains("Thank you for registering.", b.Html)
        ' The row is counted only with opt_in = 1 for this event and company.
        Assert.Equal(1L, CLng(Db.Scalar("SELECT COUNT(*) FROM company_event_registrations WHERE event_id = @p0 AND company_name = @p1 AND opt_in = 1", id, company)))
        Dim sent = Mail.Since(start, company)
        Assert.Equal(2, sent.Count)
        Assert.Contains(sent, Function(m) m.Contains("To: marketing@company.example") AndAlso m.Contains(title))
        Assert.Contains(sent, Function(m) m.Contains("To: dee@example.com"))

        Dim refused = Db.Unique("Refused")
        Dim form = RegistrationForm(refused)
        ' A blank account number should refuse the form.
        form("tb_register_account_number") = ""
        b.Get($"/Registration/{id}")
        b.Post("btn_submit", form)
        ' The form is shown again, since its field name is still on the page, and no thank-you
        ' appears.
        Assert.Contains("tb_register_company_name", b.Html)
        Assert.DoesNotContain("Thank you for registering.", b.Html)
        Assert.Equal(0L, CLng(Db.Scalar("SELECT COUNT(*) FROM company_event_registrations WHERE company_name = @p0", refused)))
    End Sub

    <Fact>
    Public Sub Event_registration_outside_its_dates_or_for_no_event_shows_no_form()
        Dim b As New Browser
        ' Opening in two days, so the form is hidden and the opening date is given.
        b.Get($"/Registration/{AddEvent(Db.Unique("Future day"), 2, 5)}")
        Assert.Contains("Registration opens on", b.Html)
        Assert.DoesNotContain("tb_register_company_name", b.Html)
        ' Registration opening tomorrow is not open yet at any time of today.
        b.Get($"/Registration/{AddEvent(Db.Unique("Next day"), 1, 5)}")
        Assert.Contains("Registration opens on", b.Html)
        ' Closed yesterday, so the closed notice replaces the form.
        b.Get($"/Registration/{AddEvent(Db.Unique("Past day"), -5, -1)}")
        Assert.Contains("Registration for this event is now closed.", b.Html)
        Assert.DoesNotContain("tb_register_company_name", b.Html)
        ' Id 0 gives the not-found message.
        b.Get("/Registration/0")
        Assert.Contains("This event could not be found.", b.Html)
    End Sub

    <Fact>
    Public Sub Survey_stores_a_choice_from_the_list_only()
        ' Counts stored responses with the given choice.
        Dim count = Function(choice As String) CLng(Db.Scalar("SELECT COUNT(*) FROM teaser_responses WHERE chosen_option = @p0", choice))
        Dim before = count("Pembrey")
        Dim b As New Browser
        ' A GET alone stores the choice, raising the count by one.
        b.Get("/Survey/Pembrey")
        Assert.Equal(before + 1, count("Pembrey"))
        ' Spaces are removed so the unique value fits in one URL segment. A value not in the
        ' page's list stores nothing.
        Dim outside = Db.Unique("Option").Replace(" ", "")
        b.Get($"/Survey/{outside}")
        Assert.Equal(0L, count(outside))
    End Sub

    Private Shared Function TrainingForm(retailer As String, date_id As Long) As Dictionary(Of String, String)
        ' The date radio value is "rb_" plus the training date id.
        Return Values("tb_retailer_name", retailer, "tb_attendee_name_1", "Eve", "tb_attendee_name_2", "Fay", "tb_contact_email", "eve@example.com",
                      "tb_contact_telephone", "0113 222222", "rbg_dates", $"rb_{date_id}")
    End Function

    <Fact>
    Public Sub Training_day_booking_stores_the_row_and_mails_both_sides()
        Dim start = DateTime.Now, retailer = Db.Unique("Makers Ltd")
        ' The date is fixed in the future with fully_booked and limited_availability both 0, so it
        ' is offered as bookable.
        Dim date_id = Db.Exec("INSERT INTO km_training_dates (training_day_date, fully_booked, limited_availability) VALUES ('2031-03-22', 0, 0)")
        Dim b As New Browser
        b.Get("/wholesale-training-day-registration.aspx")
        Assert.Contains("Saturday 22nd March 2031", b.Html)
        b.Post("btn_submit", TrainingForm(retailer, date_id))
        Assert.Contains("your place is booked", b.Html)
        ' The reservation keeps the chosen day as attend_date, checked in year-month-day form.
        Assert.Equal("2031-03-22", CDate(Db.Scalar("SELECT attend_date FROM km_training_reservations WHERE retailer_name = @p0 AND attendee_name_2 = 'Fay'", retailer)).ToString("yyyy-MM-dd"))
        Dim sent = Mail.Since(start, retailer)
        Assert.Equal(2, sent.Count)
        ' The marketing mail lists the attendees joined by ", ".
        Assert.Contains(sent, Function(m) m.Contains("To: marketing@company.example") AndAlso m.Contains("Eve, Fay"))
        Assert.Contains(sent, Function(m) m.Contains("To: eve@example.com"))

        ' Each required field is dropped in turn, and the same validation text and no stored row
        ' are expected both times.
        For Each missing In {"tb_contact_telephone", "rbg_dates"}
            Dim refused = Db.Unique("Refused")
            Dim form = TrainingForm(refused, date_id)
            ' Setting the key to Nothing leaves that field without a value in the post.
            form(missing) = Nothing
            b.Get("/wholesale-training-day-registration.aspx")
            b.Post("btn_submit", form)
            Assert.Contains("Please enter the retailer name", b.Html)
            Assert.Equal(0L, CLng(Db.Scalar("SELECT COUNT(*) FROM km_training_reservations WHERE retailer_name = @p0", refused)))
        Next
        ' A date booked out after the form was opened takes no booking.
        Dim late = Db.Unique("Late")
        b.Get("/wholesale-training-day-registration.aspx")
        ' The date is marked full after the form is loaded and before it is posted, so the check
        ' must be made again at submit.
        Db.Exec("UPDATE km_training_dates SET fully_booked = 1 WHERE id = @p0", date_id)
        b.Post("btn_submit", TrainingForm(late, date_id))
        Assert.Equal(0L, CLng(Db.Scalar("SELECT COUNT(*) FROM km_training_reservations WHERE retailer_name = @p0", late)))
    End Sub

End Class
