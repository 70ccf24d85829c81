''' <summary>Retailer self-service links and head-office review.</summary>
Public Class RetailerSelfServiceTests

    ''' <summary>A retailer of the tests' own; prospective is a date or Nothing.</summary>
    Friend Shared Function NewRetailer(name As String, Optional location As String = "", Optional prospective As Object = Nothing, Optional sydavia As Integer = 0, Optional km As Integer = 0, Optional oblavik As Integer = 0, Optional status As Integer = 0) As Long
        Return Db.Exec("INSERT INTO retailers (name, account_number, address_1, postcode, opening_hours_Mon, location, prospective_date, sydavia_retailer, km_retailer, oblavik_retailer, update_details_status, active) VALUES (@p0, @p1, 'Old Street', 'AB1 2CD', '9-5', @p2, @p3, @p4, @p5, @p6, @p7, 1)",
                       name, Random.Shared.Next(1000, 30000), location, If(prospective, DBNull.Value), sydavia, km, oblavik, status)
    End Function

    ''' <summary>The pending copy of a retailer's details that the admin e-mail's links point at.</summary>
    Private Shared Function Pending(retailerId As Long, name As String, Optional address As String = "Old Street") As String
        Dim token = Guid.NewGuid.ToString
        Db.Exec("INSERT INTO temp_retailers (retailer_id, update_token, name, address_1, postcode, opening_hours_Mon) VALUES (@p0, @p1, @p2, @p3, 'AB1 2CD', '10-4')", retailerId, token, name, address)
        Return token
    End Function

    Private Shared Function PendingCount(retailerId As Long) As Integer
        Return CInt(Db.Scalar("SELECT COUNT(*) FROM temp_retailers WHERE retailer_id=@p0", retailerId))
    End Function

    <Fact>
    Public Sub R1_confirming_the_details_sets_status_2_drops_the_pending_row_and_mails_the_details()
        Dim name = Db.Unique("Correct Kitchens"), id = NewRetailer(name, status:=1)
        Dim token = Pending(id, name, "Pending Road")
        Dim start = DateTime.Now
        Dim b As New Browser
        b.Get("/Retailer/CorrectDetails/" & token)
        Assert.Contains("confirming that your details are correct", b.Text("pnl_update_details_form"))
        Assert.Equal("2", Db.Value("SELECT update_details_status FROM retailers WHERE id=@p0", id))
        Assert.Equal(0, PendingCount(id))
        Dim sent = Assert.Single(Mail.Since(start, name))
        Assert.Contains("To: retailer.updates@company.example", sent)
        Assert.Contains("Address: Old Street", sent)
        Assert.DoesNotContain("Pending Road", sent)
    End Sub

    <Fact>
    Public Sub R2_submitted_details_are_held_as_pending_with_a_new_token_and_mailed_for_review()
        Dim name = Db.Unique("Update Kitchens"), id = NewRetailer(name, status:=1)
        Dim token = Pending(id, name)
        Dim b As New Browser
        b.Get("/Retailer/UpdateDetails/" & token)
        Assert.Equal(name, b.Fields()("tb_edit_retailer_name"))
        Assert.Equal("10-4", b.Fields()("tb_edit_retailer_hours_Mon"))
        Dim start = DateTime.Now
        b.Post("btn_submit_details", New Dictionary(Of String, String) From {{"tb_edit_retailer_address_1", " New Street "}, {"tb_edit_retailer_telephone", "0123 456"}})
        Assert.Contains("sent to us for review", b.Text("pnl_update_details_confirmation"))

        Dim newToken = Db.Value("SELECT update_token FROM temp_retailers WHERE retailer_id=@p0", id)
        Assert.NotEqual(token, newToken)
        Assert.Equal("New Street", Db.Value("SELECT address_1 FROM temp_retailers WHERE retailer_id=@p0", id))
        Assert.Equal("Old Street", Db.Value("SELECT address_1 FROM retailers WHERE id=@p0", id))
        Assert.Equal("3", Db.Value("SELECT update_details_status FROM retailers WHERE id=@p0", id))

        Dim sent = Assert.Single(Mail.Since(start, "New Street"))
        Assert.Contains("To: updates@retailer-portal.example", sent)
        Assert.Contains("<span style=""font-weight:600"">New Street</span>", sent)
        Assert.Contains("<span style=""font-weight:600"">0123 456</span>", sent)
        Assert.Contains("Company: " & name & "<br>", sent)
        Assert.Contains("https://www.retailer-portal.example/Retailer/AcceptUpdate/" & newToken, sent)
        Assert.Contains("https://www.retailer-portal.example/Retailer/DeclineUpdate/" & newToken, sent)

        b.Get("/Retailer/UpdateDetails/" & token)
        Assert.Contains("not valid", b.Text("pnl_invalid_request"))
    End Sub

    ''' <summary>Opens the review link of a fresh retailer's pending update (name + " Ltd", route + " Avenue").</summary>
    Private Shared Function Reviewed(route As String, panel As String) As (id As Long, name As String, token As String)
        Dim name = Db.Unique(route & " Kitchens"), id = NewRetailer(name, status:=3)
        Dim token = Pending(id, name & " Ltd", route & " Avenue")
        Dim b As New Browser
        b.Get("/Retailer/" & route & "/" & token)
        Assert.Contains(panel, b.Text("pnl_update_details_form"))
        Assert.Equal(0, PendingCount(id))
        Return (id, name, token)
    End Function

    <Fact>
    Public Sub B5_accepting_copies_the_pending_details_onto_the_retailer_once()
        Dim r = Reviewed("AcceptUpdate", "accepted")
        Assert.Equal(r.name & " Ltd|AcceptUpdate Avenue|10-4|4|2", Db.Value("SELECT CONCAT_WS('|', name, address_1, opening_hours_Mon, update_details_status, last_update_type) FROM retailers WHERE id=@p0", r.id))
        Dim b As New Browser
        b.Get("/Retailer/AcceptUpdate/" & r.token)
        Assert.Contains("not valid", b.Text("pnl_invalid_request"))
    End Sub

    <Fact>
    Public Sub B5_declining_keeps_the_retailer_details_and_drops_the_pending_row()
        Dim r = Reviewed("DeclineUpdate", "declined")
        Assert.Equal(r.name & "|Old Street|9-5|5|0", Db.Value("SELECT CONCAT_WS('|', name, address_1, opening_hours_Mon, update_details_status, last_update_type) FROM retailers WHERE id=@p0", r.id))
    End Sub

    <Fact>
    Public Sub Unknown_tokens_show_only_the_invalid_request_panel()
        Dim b As New Browser
        For Each route In {"UpdateDetails", "CorrectDetails", "AcceptUpdate", "DeclineUpdate"}
            b.Get("/Retailer/" & route & "/" & Guid.NewGuid.ToString)
            Assert.Equal(HttpStatusCode.OK, b.Status)
            Assert.Contains("not valid", b.Text("pnl_invalid_request"))
            Assert.DoesNotContain("id=""pnl_update_details_form""", b.Html)
        Next
    End Sub
End Class
