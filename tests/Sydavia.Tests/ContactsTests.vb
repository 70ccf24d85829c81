''' <summary>
''' The opt-in link and the GDPR tool over the external contacts, which the stand-in
''' stubs/ContactsDb keeps in the MariaDB table external_sydavia.Vw12ContactDetails.
''' </summary>
Public Class ContactsTests
    ''' <summary>
    ''' Every query in this class targets this table. Column splices both the table name and the
    ''' column name into its SQL text, so only names written in the test code go there.
    ''' </summary>
    Private Const Contacts = "external_sydavia.Vw12ContactDetails"

    ''' <summary>A contact of its own with a fresh UID; returns its Key.</summary>
    Private Shared Function NewContact(surname As String, optIn As Integer, Optional ByRef uid As String = Nothing) As Long
        ' Keys are drawn from 9,000,000,000 up to 9,999,999,998, because the upper bound is
        ' exclusive. That range lies well above the fixed keys 1812001884 and 1812001885 that the
        ' reset test reads.
        Dim key = Random.Shared.NextInt64(9_000_000_000L, 9_999_999_999L)
        ' The UID goes back through the ByRef argument so the caller can build an opt.aspx link.
        ' Callers that omit the argument still get a UID stored.
        uid = Guid.NewGuid.ToString
        Db.Exec("INSERT INTO " & Contacts & " (`Key`, UID, Title, FirstName, Surname, OptIn, email) VALUES (@p0, @p1, 'Mx', 'Test', @p2, @p3, 'contact@test.local')", key, uid, surname, optIn)
        Return key
    End Function

    ''' <summary>
    ''' Returns the raw scalar, so a NULL column comes back as DBNull, which the tests check with
    ''' IsDBNull.
    ''' </summary>
    Private Shared Function Column(key As Long, name As String) As Object
        Return Db.Scalar("SELECT " & name & " FROM " & Contacts & " WHERE `Key` = @p0", key)
    End Function

    ''' <summary>
    ''' Each call uses a fresh Browser that loads the GDPR page before posting, so no state from one
    ''' call carries into the next. With no box, the button is posted alone. Otherwise one field is
    ''' sent with the value.
    ''' </summary>
    Private Shared Function Gdpr(button As String, Optional box As String = Nothing, Optional value As String = Nothing) As Browser
        Dim b As New Browser
        b.Get("/GDPR.aspx")
        b.Post(button, If(box Is Nothing, Nothing, New Dictionary(Of String, String) From {{box, value}}))
        Return b
    End Function

    <Fact>
    Public Sub Opt_in_link_records_the_opt_in_clears_the_UID_and_shows_its_panel()
        Dim uid As String = Nothing
        Dim key = NewContact(Db.Unique("Optin"), 0, uid)
        Dim b As New Browser
        ' v=1 is the opt-in value. The test expects OptIn to become 1, the UID to be cleared and
        ' OptInDate to be set.
        b.Get("/opt.aspx?UID=" & uid & "&v=1")
        Assert.Equal(HttpStatusCode.OK, b.Status)
        Assert.Contains("id=""pnl_opt_in_content""", b.Html)
        Assert.DoesNotContain("id=""pnl_opt_out_content""", b.Html)
        Assert.Equal(1, CInt(Column(key, "OptIn")))
        Assert.True(IsDBNull(Column(key, "UID")))
        ' The accepted window runs from ten minutes back to one minute ahead, which allows for a
        ' gap between the test host's clock and the database's.
        Assert.InRange(CDate(Column(key, "OptInDate")), DateTime.Now.AddMinutes(-10), DateTime.Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub Opt_out_link_records_the_opt_out_and_any_other_v_records_nothing()
        Dim uid As String = Nothing, other As String = Nothing
        ' The second contact is the control. It receives v=3, which must leave its OptIn at 1 and
        ' its UID in place.
        Dim key = NewContact(Db.Unique("Optout"), 1, uid), untouched = NewContact(Db.Unique("Optother"), 1, other)
        Dim b As New Browser
        b.Get("/opt.aspx?UID=" & uid & "&v=2")
        Assert.Contains("id=""pnl_opt_out_content""", b.Html)
        Assert.DoesNotContain("id=""pnl_opt_in_content""", b.Html)
        Assert.Equal(2, CInt(Column(key, "OptIn")))
        b.Get("/opt.aspx?UID=" & other & "&v=3")
        Assert.Equal(HttpStatusCode.OK, b.Status)
        ' The bare prefix rules out both pnl_opt_in_content and pnl_opt_out_content at once.
        Assert.DoesNotContain("pnl_opt_", b.Html)
        Assert.Equal(1, CInt(Column(untouched, "OptIn")))
        Assert.Equal(other, Column(untouched, "UID").ToString)
    End Sub

    <Fact>
    Public Sub Opting_back_in_after_the_opt_out_link_records_the_opt_in_and_shows_its_panel()
        Dim uid As String = Nothing
        Dim key = NewContact(Db.Unique("Optback"), 1, uid)
        Dim b As New Browser
        b.Get("/opt.aspx?UID=" & uid & "&v=2")
        ' Clearing OptInDate after the opt-out means the later non-null check proves that the
        ' button itself wrote a date.
        Db.Exec("UPDATE " & Contacts & " SET OptInDate = NULL WHERE `Key` = @p0", key)
        ' Posts from the same Browser, so the button acts on the page the opt-out link just
        ' rendered.
        b.Post("btn_opt_in")
        Assert.Contains("id=""pnl_opt_in_content""", b.Html)
        Assert.Equal(1, CInt(Column(key, "OptIn")))
        Assert.False(IsDBNull(Column(key, "OptInDate")))
    End Sub

    <Fact>
    Public Sub Opt_link_with_a_UID_no_contact_has_redirects_to_the_home_site()
        ' Redirects are switched off so that the 302 status and its Location header can be read
        ' directly.
        Using client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
            ' A fresh GUID matches no contact, which is the case under test.
            Dim response = client.GetAsync(Browser.BaseUrl & "/opt.aspx?UID=" & Guid.NewGuid.ToString & "&v=1").Result
            Assert.Equal(HttpStatusCode.Found, response.StatusCode)
            Assert.Equal("https://www.sydavia.co.uk/", response.Headers.Location.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub GDPR_tool_views_all_contacts_and_one_by_Key_or_by_UID()
        Dim first = Db.Unique("Gdprone"), second = Db.Unique("Gdprtwo"), uid As String = Nothing
        Dim key = NewContact(first, 0)
        NewContact(second, 0, uid)
        Dim b = Gdpr("btn_view_all")
        Assert.Contains(first, b.Html)
        Assert.Contains(second, b.Html)
        ' A search by Key must show only the first contact. A search by UID, sent upper-case so
        ' the lookup must ignore case, must show only the second.
        b = Gdpr("btn_view_record_by_key", "tb_view_key", key.ToString)
        Assert.Contains(first, b.Html)
        Assert.DoesNotContain(second, b.Html)
        b = Gdpr("btn_view_record_by_uid", "tb_view_uid", uid.ToUpper)
        Assert.Contains(second, b.Html)
        Assert.DoesNotContain(first, b.Html)
        ' Key 1 is numeric but matches no contact, "abc" fails the numeric check, and a malformed
        ' UID yields feedback containing "uniqueidentifier".
        Assert.Equal("Contact not found.", Gdpr("btn_view_record_by_key", "tb_view_key", "1").Text("lbl_feedback"))
        Assert.Equal("Key must be numeric", Gdpr("btn_view_record_by_key", "tb_view_key", "abc").Text("lbl_feedback"))
        Assert.Contains("uniqueidentifier", Gdpr("btn_view_record_by_uid", "tb_view_uid", "not-a-uid").Text("lbl_feedback"))
    End Sub

    <Fact>
    Public Sub GDPR_tool_zeroes_an_OptIn_and_gives_a_new_UID_that_the_opt_link_accepts()
        Dim old As String = Nothing
        Dim key = NewContact(Db.Unique("Gdprzero"), 2, old)
        ' The feedback echoes the key, for example "Record 9123456789 updated." for key
        ' 9123456789.
        Assert.Equal("Record " & key & " updated.", Gdpr("btn_zero_optin_value_by_key", "tb_update_key", key.ToString).Text("lbl_feedback"))
        Assert.Equal(0, CInt(Column(key, "OptIn")))
        ' The button's own feedback is not checked. Instead, the new UID is read back, must differ
        ' from the one NewContact set, and must be accepted by the opt-in link.
        Gdpr("btn_new_uid_value_by_key", "tb_update_key_guid", key.ToString)
        Dim uid = Column(key, "UID").ToString
        Assert.NotEqual(old, uid)
        Dim b As New Browser
        b.Get("/opt.aspx?UID=" & uid & "&v=1")
        Assert.Contains("id=""pnl_opt_in_content""", b.Html)
        Assert.Equal(1, CInt(Column(key, "OptIn")))
    End Sub

    <Fact>
    Public Sub GDPR_tool_resets_the_two_test_contacts()
        ' Resetting first puts the two fixed records in their reset state, whatever earlier runs
        ' left behind.
        Gdpr("btn_reset_test_records")
        Dim b As New Browser
        ' The opt-out link goes to the UID of record 1812001885 and the opt-in link to that of
        ' 1812001884. This changes both records, so the second reset has something to undo.
        b.Get("/opt.aspx?UID=bed34453-f86b-46da-99e5-efaaff61846e&v=2")
        b.Get("/opt.aspx?UID=c04f0ae0-9bc2-4102-bf38-f0a41ac9d47b&v=1")
        Assert.Equal(2, CInt(Column(1812001885, "OptIn")))
        Assert.True(IsDBNull(Column(1812001884, "UID")))
        ' The second reset must bring back OptIn 0, a NULL OptInDate and the original UIDs.
        Assert.Contains("Alex and Sam test records have been reset", Gdpr("btn_reset_test_records").Html)
        Assert.Equal(0, CInt(Column(1812001885, "OptIn")))
        Assert.True(IsDBNull(Column(1812001884, "OptInDate")))
        Assert.Equal("bed34453-f86b-46da-99e5-efaaff61846e", Column(1812001885, "UID").ToString)
        Assert.Equal("c04f0ae0-9bc2-4102-bf38-f0a41ac9d47b", Column(1812001884, "UID").ToString)
    End Sub
End Class
