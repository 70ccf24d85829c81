''' <summary>
''' Checks that two public pages render. A page reached by an extensionless route shows its heading
''' inside the main layout and sets a browser-validation cookie. The literature builder handler
''' lists only the active documents of the requested type, checked against rows the test inserts
''' with unique titles.
''' </summary>
Public Class FoundationTests

    <Fact>
    Public Sub Accessories_page_renders_inside_the_main_master()
        Dim b As New Browser
        b.Get("/OurAccessories")
        Assert.Equal(HttpStatusCode.OK, b.Status)
        Assert.Contains("<h1>Our Accessories</h1>", b.Html)
        Assert.Contains("hyp_our_collections", b.Html)
        Assert.Contains("sydavia_browser_validation", b.Cookies.GetCookieHeader(New Uri(Browser.BaseUrl)))
    End Sub

    <Fact>
    Public Sub Literature_builder_lists_the_active_documents_of_the_type()
        Dim first = Db.Unique("Brochure A"), second = Db.Unique("Brochure B"), other = Db.Unique("Price guide")
        Dim sql = "INSERT INTO documents (title, product_family_id, pdf_original_filename, pdf_file_date, document_type, document_category, active) VALUES (@p0, 20, 'brochure.pdf', CURDATE(), @p1, 0, 1)"
        Db.Exec(sql, first, 1)
        Db.Exec(sql, second, 1)
        ' doc_type=1 is requested below, so both type-1 titles must appear and the type-2 title
        ' must not.
        Db.Exec(sql, other, 2)
        Dim b As New Browser
        Dim html = b.Get("/order_online_literature_builder.ashx?doc_type=1")
        Assert.Contains("<h2 class=""block"">Brochures</h2>", html)
        Assert.Contains(first, html)
        Assert.Contains(second, html)
        Assert.DoesNotContain(other, html)
    End Sub
End Class
