Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Support.UI

''' <summary>
''' A list page in a real browser, Debian's headless chromium through chromium-driver: the page's
''' own scripts post the list item and the form back through their update panels.
''' </summary>
Partial Public Class AdminListTests

    ''' <summary>
    ''' Drives a real headless browser so that the page's own scripts carry the list-item click and
    ''' the save through the update panels. The stored value is only checked after the driver has
    ''' been disposed.
    ''' </summary>
    <Fact>
    Public Sub In_a_browser_a_collection_opens_from_the_list_and_saves_a_change()
        Dim name = Db.Unique("Chromium coll"), id = NewCollection(name), staff = Db.NewStaff()
        Dim options As New ChromeOptions With {.BinaryLocation = "/usr/bin/chromium"}
        ' Headless mode needs no display. The other two flags let the browser start where its
        ' sandbox or its shared memory is not available.
        options.AddArguments("--headless=new", "--no-sandbox", "--disable-dev-shm-usage")
        Using driver As New ChromeDriver(ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver"), options)
            Dim wait As New WebDriverWait(driver, TimeSpan.FromSeconds(30))
            ' Matches on the end of the id because container controls prefix client ids. It polls
            ' for up to the 30-second wait until a matching element is displayed, which skips
            ' copies that are hidden or not yet rendered by a partial postback.
            Dim shown = Function(idEnd As String) wait.Until(Function(d) d.FindElements(By.CssSelector($"[id$='{idEnd}']")).FirstOrDefault(Function(e) e.Displayed))
            driver.Navigate.GoToUrl(Browser.BaseUrl & "/login/")
            shown("tb_email").SendKeys(staff.Email)
            shown("tb_password").SendKeys("Admin123!")
            shown("btn_login").Click()
            ' Waiting for the admin URL makes sure the sign-in has finished before the next
            ' navigation.
            wait.Until(Function(d) d.Url.Contains("/admin/"))
            driver.Navigate.GoToUrl(Browser.BaseUrl & "/admin/collections.aspx")
            ' Each list item is an input button whose value is "name (family)", so the new
            ' collection is found by that text.
            driver.FindElement(By.CssSelector($"input[value='{name} (Sydavia)']")).Click()
            Dim description = shown("tb_edit_collection_description")
            description.Clear()
            description.SendKeys("Words from a browser")
            shown("btn_edit_collection_save").Click()
            ' The save returns asynchronously. Waiting for the confirmation text means the row is
            ' written before the driver closes and the database is read.
            wait.Until(Function(d) d.FindElement(By.TagName("body")).Text.Contains(name & " (Sydavia) has been saved."))
        End Using
        Assert.Equal("Words from a browser", CStr(Value("collections", "description", id)))
    End Sub
End Class
