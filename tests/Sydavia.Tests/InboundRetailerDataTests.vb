''' <summary>The inbound retailer CSV: each row creates or updates a retailer by its id, or mails why not.</summary>
Public Class InboundRetailerDataTests
    ''' <summary>
    ''' The reply the handler sends once it has gone through the file; the validation test expects
    ''' it even when rows fail, so failures are reported by mail and not in the reply.
    ''' </summary>
    Private Shared ReadOnly Complete As String = "PROCESS COMPLETE - view debug log/emails for details"

    Private Shared Function Csv() As String
        ' The handler reads this fixed file, so Import writes it here; the relative path climbs
        ' from the test output folder to the source tree, and the last test relies on the file
        ' being gone afterwards.
        Return IO.Path.Combine(AppContext.BaseDirectory, "../../../../../src/inbound_email_attachments/test_1.csv")
    End Function

    ''' <summary>Runs the import on the lines (the file is removed afterwards) and returns the reply.</summary>
    Private Shared Function Import(ParamArray lines As String()) As String
        ' Rows are joined with bare line feeds and a final one is added, so the last row ends like
        ' the others.
        IO.File.WriteAllText(Csv(), String.Join(vbLf, lines) & vbLf)
        Try
            ' Finally deletes the file whether the request returns or throws, so no file is left
            ' for a later import or for the missing-file check to read.
            Return New Browser().Get("/inbound_retailer_data.ashx")
        Finally
            IO.File.Delete(Csv())
        End Try
    End Function

    Private Shared Function Row(id As String, name As String, trading As String, Optional active As String = "1", Optional account As String = "4321", Optional email As String = "shop@example.test") As String
        ' 23 comma-separated columns: as Stored shows, the 7th lands in address_1, the 9th in
        ' address_3, the 20th in opening_hours_Sat and the last two in description and
        ' sydavia_premium.
        Return $"{id},{active},{name},{trading},{account},,1 High St,,Town,,AB1 2CD,UK,{email},0123,9-5,9-5,9-5,9-5,9-5,10-4,closed,Fitted kitchens,1"
    End Function

    Private Shared Function NewId() As Long
        ' NextInt64 excludes its upper bound, so ids run from 10000000000 to 99999999998, always
        ' 11 digits, which makes a clash with rows from earlier runs unlikely.
        Return Random.Shared.NextInt64(10000000000L, 99999999999L)
    End Function

    Private Shared Function Stored(sydaviaId As Long) As String
        ' CONCAT_WS skips NULL columns, so a missing value shifts the later fields; the last two
        ' fields are 1 when the creation and update times were set.
        Return Db.Value("SELECT CONCAT_WS('|', name, trading_name, account_number, address_1, address_3, email, opening_hours_Sat, description, sydavia_premium, active, creation_date IS NOT NULL, last_update_timestamp IS NOT NULL) FROM retailers WHERE sydavia_id=@p0", sydaviaId)
    End Function

    <Fact>
    Public Sub M4_a_valid_row_with_a_new_id_creates_the_retailer_and_mails_the_report()
        Dim id = NewId(), name = Db.Unique("Inbound Kitchens")
        Dim start = DateTime.Now
        Assert.Equal(Complete, Import(Row(id, name, "Inbound Trading")))
        ' Traced from Row's defaults: account 4321, address 1 High St and Town, Saturday hours
        ' 10-4, description, premium 1, active 1, then 1 and 1 for both timestamps.
        Assert.Equal($"{name}|Inbound Trading|4321|1 High St|Town|shop@example.test|10-4|Fitted kitchens|1|1|1|1", Stored(id))
        Dim sent = Assert.Single(Mail.Since(start, name))
        Assert.Contains("To: retailer-alerts@mailhost.example", sent)
        Assert.Contains("Subject: Retailer update processed", sent)
        ' Report cells are field, new value, previous value; a created retailer has an empty
        ' previous value.
        Assert.Contains($"<td>sydavia_retailer_id</td><td>{id}</td><td></td>", sent)
    End Sub

    <Fact>
    Public Sub M4_a_row_with_a_known_id_updates_that_retailer_and_mails_the_previous_values()
        Dim id = NewId(), name = Db.Unique("Inbound Update")
        Dim retailer = RetailerSelfServiceTests.NewRetailer(name)
        ' Giving an existing retailer this id turns the row into an update, and the old trading
        ' name gives the report a previous value to show.
        Db.Exec("UPDATE retailers SET sydavia_id=@p0, trading_name='Old Trading' WHERE id=@p1", id, retailer)
        Dim start = DateTime.Now
        Assert.Equal(Complete, Import(Row(id, name, "New Trading")))
        ' The same primary key proves the row updated the retailer instead of inserting another.
        Assert.Equal(retailer, CLng(Db.Scalar("SELECT id FROM retailers WHERE sydavia_id=@p0", id)))
        Assert.StartsWith($"{name}|New Trading|4321|1 High St|Town|", Stored(id))
        Dim sent = Assert.Single(Mail.Since(start, name))
        Assert.Contains("<td>trading_name</td><td>New Trading</td><td>Old Trading</td>", sent)
        Assert.Contains($"<td>company_name</td><td>{name}</td><td></td>", sent)
    End Sub

    <Fact>
    Public Sub M4_rows_that_fail_validation_mail_the_errors_and_later_rows_still_import()
        Dim bad = Db.Unique("Inbound Bad"), shortRow = Db.Unique("Inbound Short"), good = Db.Unique("Inbound Good"), goodId = NewId()
        Dim start = DateTime.Now
        ' The first row fails four checks at once, the second has only three columns, and the
        ' third is valid and must still be imported after both failures.
        Assert.Equal(Complete, Import(Row("12x", bad, "", "7", "abc", "not-an-email"), $"{NewId()},1,{shortRow}", Row(goodId, good, "")))
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM retailers WHERE name IN (@p0, @p1)", bad, shortRow)))
        Assert.StartsWith(good & "|", Stored(goodId))

        Dim sent = Assert.Single(Mail.Since(start, bad))
        Assert.Contains("Subject: Retailer update failed", sent)
        Assert.Contains("<td>sydavia_retailer_id</td><td>12x</td><td>Sydavia ID is not BIG INT.</td>", sent)
        Assert.Contains("<td>active</td><td>7</td><td>Active flag is out of range. Numeric value of 1 or 0 required.</td>", sent)
        Assert.Contains("<td>account_number</td><td>abc</td><td>Account number is not a number. Numeric value required.</td>", sent)
        Assert.Contains("<td>email</td><td>not-an-email</td><td>Email address is invalid.</td>", sent)
        ' Each failing row gets its own failure mail, found here by the short row's name.
        Assert.Contains("Subject: Retailer update failed", Assert.Single(Mail.Since(start, shortRow)))

        ' Import's Finally has already deleted the file, so a bare request finds none.
        Assert.Contains("Update failed: CSV file does not exist.", New Browser().Get("/inbound_retailer_data.ashx"))
    End Sub
End Class
