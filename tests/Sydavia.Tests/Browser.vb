''' <summary>
''' A browser for the tests: keeps cookies, follows redirects and posts a page's form back with
''' its fields (hidden, text, checked boxes, selected options) plus the pressed button.
''' </summary>
Public Class Browser
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080")
    Public ReadOnly Cookies As New CookieContainer
    Private ReadOnly client As HttpClient
    Public Property Html As String = ""
    Public Property Url As Uri
    Public Property Status As HttpStatusCode

    Public Sub New()
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = True}) With {.Timeout = TimeSpan.FromMinutes(3)}
    End Sub

    Private Function Absolute(path As String) As Uri
        If Url Is Nothing Then Return New Uri(New Uri(BaseUrl), path)
        Return New Uri(Url, path)
    End Function

    Private Function Take(response As HttpResponseMessage) As String
        Status = response.StatusCode
        Url = response.RequestMessage.RequestUri
        Html = response.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    Public Function [Get](path As String) As String
        Return Take(client.GetAsync(Absolute(path)).Result)
    End Function

    ''' <summary>The page sent as the Referer of the following requests (Nothing sends none).</summary>
    Public WriteOnly Property Referrer As String
        Set(value As String)
            client.DefaultRequestHeaders.Referrer = If(value Is Nothing, Nothing, Absolute(value))
        End Set
    End Property

    ''' <summary>The form's successful controls, by full name.</summary>
    Public Function Fields() As Dictionary(Of String, String)
        Dim f As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim name = Attr(m.Value, "name"), type = If(Attr(m.Value, "type"), "text").ToLower
            If name Is Nothing OrElse {"submit", "image", "button", "file", "reset"}.Contains(type) Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(m.Value, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            f(name) = If(Attr(m.Value, "value"), If(type = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name = Attr(m.Value, "name")
            Dim options = Regex.Matches(m.Groups(1).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            If name Is Nothing OrElse options.Count = 0 Then Continue For
            Dim chosen = options.Cast(Of Match).FirstOrDefault(Function(o) Regex.IsMatch(o.Value, "\bselected\b", RegexOptions.IgnoreCase))
            f(name) = Attr(If(chosen, options(0)).Value, "value")
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name = Attr(m.Value, "name")
            If name IsNot Nothing Then f(name) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ChrW(10), ChrW(13)))
        Next
        Return f
    End Function

    ''' <summary>The full name of the control whose name or ID ends with the given ID.</summary>
    Public Function NameOf_(id As String) As String
        For Each m As Match In Regex.Matches(Html, "<(input|select|textarea|a)\b[^>]*>", RegexOptions.IgnoreCase)
            Dim name = Attr(m.Value, "name")
            If name IsNot Nothing AndAlso (name = id OrElse name.EndsWith("$" & id)) Then Return name
            Dim href = Attr(m.Value, "href")
            If href IsNot Nothing AndAlso href.Contains("__doPostBack") Then
                Dim target = Regex.Match(href, "__doPostBack\('([^']*)'").Groups(1).Value
                If target = id OrElse target.EndsWith("$" & id) Then Return target
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Posts the form back as if the button (a Button, ImageButton or a LinkButton / AutoPostBack
    ''' control, found by the end of its ID) were pressed; values are set by the end of a field's name.
    ''' Files (file input ID, file name, content) make it a multipart post, as a browser uploads them.
    ''' </summary>
    Public Function Post(button As String, Optional values As Dictionary(Of String, String) = Nothing, Optional files As (Input As String, Name As String, Data As Byte())() = Nothing) As String
        Dim f = Fields()
        For Each kv In If(values, New Dictionary(Of String, String))
            Dim key = If(f.Keys.FirstOrDefault(Function(k) k = kv.Key OrElse k.EndsWith("$" & kv.Key)), If(NameOf_(kv.Key), kv.Key))
            If kv.Value Is Nothing Then f.Remove(key) Else f(key) = kv.Value
        Next
        If button IsNot Nothing Then
            Dim tag = Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase).Cast(Of Match).FirstOrDefault(Function(m) If(Attr(m.Value, "name"), "").EndsWith(button) AndAlso (If(Attr(m.Value, "name"), "") = button OrElse Attr(m.Value, "name").EndsWith("$" & button)) AndAlso {"submit", "image"}.Contains(If(Attr(m.Value, "type"), "").ToLower))
            If tag IsNot Nothing AndAlso Attr(tag.Value, "type").ToLower = "image" Then
                f(Attr(tag.Value, "name") & ".x") = "1" : f(Attr(tag.Value, "name") & ".y") = "1"
            ElseIf tag IsNot Nothing Then
                f(Attr(tag.Value, "name")) = Attr(tag.Value, "value")
            Else
                f("__EVENTTARGET") = If(NameOf_(button), button)
                f("__EVENTARGUMENT") = ""
            End If
        End If
        Dim form = Regex.Match(Html, "<form\b[^>]*>", RegexOptions.IgnoreCase).Value
        Dim action = WebUtility.HtmlDecode(If(Attr(form, "action"), Url.ToString))
        Dim content As HttpContent = New FormUrlEncodedContent(f)
        If files IsNot Nothing Then
            Dim parts As New MultipartFormDataContent
            For Each kv In f : parts.Add(New StringContent(kv.Value), kv.Key) : Next
            For Each file In files : parts.Add(New ByteArrayContent(file.Data), NameOf_(file.Input), file.Name) : Next
            content = parts
        End If
        Return Take(client.PostAsync(Absolute(action), content).Result)
    End Function

    ''' <summary>The ID of the list item button showing the text (list_v2 gives them static IDs).</summary>
    Public Function ListItem(text As String) As String
        Dim m = Regex.Match(Html, "<input type=""submit"" name=""[^""]*\$([^""$]+)"" value=""" & Regex.Escape(WebUtility.HtmlEncode(text)) & """")
        Assert.True(m.Success, "no list item " & text)
        Return m.Groups(1).Value
    End Function

    ''' <summary>Switches the open item to the form_tabs_v1 tab at the index.</summary>
    Public Sub Tab(index As Integer)
        Post(Nothing, New Dictionary(Of String, String) From {{"__EVENTTARGET", NameOf_("bl_tabs")}, {"__EVENTARGUMENT", CStr(index)}})
    End Sub

    Public Shared Function Attr(tag As String, name As String) As String
        Dim m = Regex.Match(tag, "\s" & name & "\s*=\s*(""([^""]*)""|'([^']*)')", RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Return WebUtility.HtmlDecode(If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value))
    End Function

    ''' <summary>The text of the element whose id ends with the given ID, tags removed.</summary>
    Public Function Text(id As String) As String
        Dim m = Regex.Match(Html, "<(\w+)\b[^>]*\bid=""[^""]*" & id & """[^>]*>(.*?)</\1>", RegexOptions.Singleline)
        Return WebUtility.HtmlDecode(Regex.Replace(m.Groups(2).Value, "<[^>]+>", "")).Trim
    End Function

    ''' <summary>A browser signed in as the seeded admin (or another user with its password).</summary>
    Public Shared Function SignedIn(Optional email As String = "admin@sydavia.local") As Browser
        Dim b As New Browser
        b.Get("/login/")
        b.Post("btn_login", New Dictionary(Of String, String) From {{"tb_email", email}, {"tb_password", "Admin123!"}})
        Return b
    End Function

    ''' <summary>A browser signed in as a new staff user of the test's own (Db.NewStaff).</summary>
    Public Shared Function SignedInStaff(Optional type As Integer = 1, Optional asm As Integer = 0) As (Id As Long, Browser As Browser)
        Dim user = Db.NewStaff(type, asm)
        Return (user.Id, SignedIn(user.Email))
    End Function
End Class
