''' <summary>
''' A job per outside web service, run through its stand-in (stubs/WebServices, whose places.txt
''' holds LS1 4AP at 53.7960, -1.5479 and no "ZZ9 9ZZ").
''' </summary>
Public Class OutsideServicesTests

    ''' <summary>Geocodes a new retailer of the postcode on /set_retailer_location.aspx.</summary>
    <Theory>
    <InlineData("LS1 4AP", "have been updated", "53.7960000,-1.5479000")>
    <InlineData("ZZ9 9ZZ", "Location details could not be updated.", Nothing)>
    Public Sub Geocoding_a_retailer_stores_the_location_of_its_postcode(postcode As String, feedback As String, location As String)
        Dim id = Db.Exec("INSERT INTO retailers (name, account_number, postcode, country, active) VALUES (@p0, 7, @p1, 'UK', 1)", Db.Unique("Geo retailer"), postcode)
        Dim b = Browser.SignedIn()
        b.Get("/set_retailer_location.aspx")
        b.Post("lst_retailers", New Dictionary(Of String, String) From {{"lst_retailers", id.ToString}})
        Assert.Equal(postcode, b.Fields().First(Function(f) f.Key.EndsWith("tb_current_postcode")).Value)
        b.Post("btn_set_location")
        Assert.Contains(feedback, b.Text("lbl_feedback"))
        Dim stored = Db.Scalar("SELECT CONCAT(latitude, ',', longitude) FROM retailers WHERE id = @p0", id)
        Assert.Equal(location, If(IsDBNull(stored), Nothing, CStr(stored)))
    End Sub
End Class
