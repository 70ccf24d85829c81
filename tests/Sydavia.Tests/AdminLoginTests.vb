''' <summary>
''' Tests sign-in, sign-out and the password flows over HTTP, each test creating its own user in
''' user_base with a salted hash from Db.PasswordHash. SignIn posts the email and password, and
''' optionally the remember-me box, from a fresh Browser. The asserts read the landing URL, the
''' feedback labels, the session cookies and the stored session_id, which reads "" once a session
''' has ended or never started. The reset and activation tests find the mail sent since the test
''' began and follow the token in its link. A logout or a second sign-in replaces the stored
''' session, so an earlier browser is sent back to the login page.
''' </summary>
Public Class AdminLoginTests

    ''' <summary>A user of its own (password "Secret123!"), stored the way login_v3 hashes.</summary>
    Private Shared Function NewUser(user_type As Integer, Optional reset_token As String = "") As String
        ' Spaces are replaced because the unique name becomes the local part of an email address.
        Dim email = Db.Unique("login").Replace(" ", "_") & "@test.local"
        ' Each user gets a new salt. The stored hash is Db.PasswordHash of that salt and the
        ' password, matching the scheme named in the summary.
        Dim salt = Guid.NewGuid.ToString("N")
        Dim hash = Db.PasswordHash(salt, "Secret123!")
        ' reset_token defaults to an empty string for a plain user. Tests pass a GUID to set up a
        ' pending reset or activation.
        Db.Exec("INSERT INTO user_base (user_type, active, first_name, surname, email, password, salt, reset_token) VALUES (@p0, 1, 'Tess', 'User', @p1, @p2, @p3, @p4)", user_type, email, hash, salt, reset_token)
        Return email
    End Function

    Private Shared Function SignIn(email As String, Optional password As String = "Secret123!", Optional remember As Boolean = False) As Browser
        Dim b As New Browser
        b.Get("/login/")
        Dim values As New Dictionary(Of String, String) From {{"tb_email", email}, {"tb_password", password}}
        ' The checkbox is only posted when it is ticked, as a browser sends no value for an
        ' unticked box.
        If remember Then values("cb_remember_me_login") = "on"
        b.Post("btn_login", values)
        Return b
    End Function

    Private Shared Function Cookie(b As Browser, name As String) As String
        ' The null-conditional ?. gives Nothing when the cookie is absent, which tests check with
        ' Assert.Null.
        Return b.Cookies.GetCookies(New Uri(Browser.BaseUrl))(name)?.Value
    End Function

    Private Shared Function StoredSession(email As String) As String
        ' Convert.ToString turns DBNull into "", so a user with no session reads as "".
        Return Convert.ToString(Db.Scalar("SELECT session_id FROM user_base WHERE email=@p0", email))
    End Function

    ''' <summary>An admin page on admin.Master that the user is shown while signed in.</summary>
    Private Const AdminPage As String = "/admin/people.aspx"

    Private Shared Function OnAdminPage(email As String) As Browser
        Dim b = SignIn(email)
        b.Get(AdminPage)
        Return b
    End Function

    <Fact>
    Public Sub Seeded_admin_signs_in_and_is_sent_on_to_the_retailers_list()
        Dim b = Browser.SignedIn()
        Assert.Equal("/admin/retailers.aspx", b.Url.AbsolutePath)
        ' A successful sign-in sets a session cookie carrying session_id and a temporary marker
        ' cookie.
        Assert.Contains("session_id=", Cookie(b, "cn_sydavia_main_user_session"))
        Assert.Equal("session_alive=1", Cookie(b, "cn_sydavia_main_user_temp_session"))
    End Sub

    <Fact>
    Public Sub Setup_user_sends_area_managers_on_and_other_users_and_strangers_back_to_login()
        ' Type 4 lands on the retailers list but sees no collections link.
        Dim asm = SignIn(NewUser(4))
        Assert.Equal("/admin/retailers.aspx", asm.Url.AbsolutePath)
        asm.Get(AdminPage)
        Assert.Contains("hyp_retailers", asm.Html)
        Assert.DoesNotContain("hyp_collections", asm.Html)

        ' Type 3 is sent back to the login page, as is a request to setup_user.ashx with no
        ' session at all.
        Dim library = SignIn(NewUser(3))
        Assert.Equal("/login/default.aspx", library.Url.AbsolutePath)

        Dim stranger As New Browser
        stranger.Get("/login/setup_user.ashx")
        Assert.Equal("/login/default.aspx", stranger.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub Wrong_password_or_unknown_email_is_refused_with_no_session()
        Dim email = NewUser(1)
        ' A wrong password and an unknown email get the same message and no session cookie.
        For Each b In {SignIn(email, "Wrong123!"), SignIn("nobody_" & email)}
            Assert.StartsWith("/login/", b.Url.AbsolutePath)
            Assert.Contains("Your email address and password combination was not recognised", b.Text("lbl_login_feedback"))
            Assert.Null(Cookie(b, "cn_sydavia_main_user_session"))
        Next
        ' A failed attempt writes no session id.
        Assert.Equal("", StoredSession(email))
    End Sub

    <Fact>
    Public Sub Empty_email_is_caught_by_the_form()
        Dim b = SignIn("")
        Assert.Contains("You must enter your email address and password", b.Text("lbl_login_feedback"))
        ' The validation-error class may come before or after the id in the tag, hence the two
        ' alternatives.
        Assert.Matches("class=""validation-error""[^>]*tb_email|tb_email[^>]*class=""validation-error""", b.Html)
        Assert.Null(Cookie(b, "cn_sydavia_main_user_session"))
    End Sub

    <Fact>
    Public Sub Signing_out_ends_the_session_and_admin_pages_then_redirect_to_login()
        Dim email = NewUser(1)
        Dim b = OnAdminPage(email)
        Assert.Equal("Tess", b.Text("lbl_first_name"))
        Assert.Contains("hyp_collections", b.Html)
        b.Post("btn_logout")
        Assert.Equal("/login/", b.Url.AbsolutePath)
        ' Logout empties the stored session_id, so the next admin GET redirects to login.
        Assert.Equal("", StoredSession(email))
        b.Get(AdminPage)
        Assert.Equal("/login/", b.Url.AbsolutePath)
        Assert.Contains("btn_login", b.Html)
    End Sub

    <Fact>
    Public Sub Remember_me_keeps_the_email_for_the_next_sign_in()
        Dim email = NewUser(1)
        Dim b = SignIn(email, remember:=True)
        b.Get("/login/")
        ' Field keys are full names with the login_control$ prefix.
        Assert.Equal(email, b.Fields()("login_control$tb_email"))
        Assert.Equal("on", b.Fields()("login_control$cb_remember_me_login"))
    End Sub

    <Fact>
    Public Sub Forgotten_password_mail_link_sets_a_new_password_that_signs_in()
        Dim email = NewUser(1)
        Dim start = DateTime.Now
        Dim b As New Browser
        b.Get("/login/?vm=2")
        b.Post("btn_reminder", New Dictionary(Of String, String) From {{"tb_reminder_email_address", email}})
        Assert.Contains("A password reset email has been sent", b.Text("lbl_login_feedback"))

        Dim sent = Assert.Single(Mail.Since(start, email))
        Assert.Contains("Subject: Reset your Sydavia password", sent)
        Assert.Contains("Dear Tess User", sent)
        ' The link may be HTML-escaped (&amp;) or plain. Each alternative captures the
        ' 36-character GUID in its own group.
        Dim link = Regex.Match(sent, "https://[^""<\s]*/login/\?vm=3&amp;rt=([0-9a-f-]{36})|https://[^""<\s]*/login/\?vm=3&rt=([0-9a-f-]{36})")
        ' Only one group matches, so joining both gives the token.
        Dim token = link.Groups(1).Value & link.Groups(2).Value
        Assert.NotEqual("", token)

        ' Until the reset is done the old password no longer signs in.
        Dim blocked = SignIn(email)
        ' While a reset is pending, the old password is refused with this notice and no session.
        Assert.Contains("A password reset has been requested", blocked.Html)
        Assert.Null(Cookie(blocked, "cn_sydavia_main_user_session"))

        b.Get("/login/?vm=3&rt=" & token)
        b.Post("btn_submit_new_password", New Dictionary(Of String, String) From {{"tb_new_password", "Changed123!"}, {"tb_repeat_new_password", "Changed123!"}})
        Assert.Contains("Your password has been successfully reset.", b.Text("lbl_login_feedback"))
        Assert.Equal("/admin/retailers.aspx", SignIn(email, "Changed123!").Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub Reset_form_refuses_an_unknown_token_and_mismatched_passwords()
        Dim b As New Browser
        b.Get("/login/?vm=3&rt=" & Guid.NewGuid.ToString)
        Assert.Contains("This reset link is not valid.", b.Html)
        ' NameOf_ gives Nothing when no such field is on the page, so the password form is not
        ' shown for an unknown token.
        Assert.Null(b.NameOf_("tb_new_password"))

        Dim token = Guid.NewGuid.ToString
        Dim email = NewUser(1, token)
        b.Get("/login/?vm=3&rt=" & token)
        b.Post("btn_submit_new_password", New Dictionary(Of String, String) From {{"tb_new_password", "Changed123!"}, {"tb_repeat_new_password", "Other1234!"}})
        Assert.Contains("The passwords do not match.", b.Html)
        ' Mismatched passwords leave the token stored, so the link still works.
        Assert.Equal(token, Convert.ToString(Db.Scalar("SELECT reset_token FROM user_base WHERE email=@p0", email)))
    End Sub

    <Fact>
    Public Sub Activation_link_sets_the_first_password_of_a_new_account()
        Dim token = Guid.NewGuid.ToString
        Dim email = NewUser(1, token)
        Dim b As New Browser
        b.Get("/login/?vm=1&rt=" & token)
        b.Post("btn_submit_activation", New Dictionary(Of String, String) From {{"tb_activate_password", "Started123!"}, {"tb_activate_repeat_password", "Started123!"}})
        Assert.Contains("your account has now been activated", b.Text("lbl_login_feedback"))
        Assert.Equal("/admin/retailers.aspx", SignIn(email, "Started123!").Url.AbsolutePath)

        ' Activation uses up the token, so opening the same link again is refused.
        b.Get("/login/?vm=1&rt=" & token)
        Assert.Contains("This activation link is not valid.", b.Html)
    End Sub

    <Fact>
    Public Sub A_second_sign_in_to_the_same_account_ends_the_first_session()
        Dim email = NewUser(1)
        Dim first = SignIn(email)
        Dim second = SignIn(email)
        first.Get(AdminPage)
        ' The second sign-in replaced the stored session_id, so the first browser's cookie no
        ' longer matches it.
        Assert.Equal("/login/", first.Url.AbsolutePath)
        Assert.Contains("logged out as another user has logged in with your account", first.Text("lbl_login_feedback"))
        second.Get(AdminPage)
        Assert.Contains("btn_logout", second.Html)
    End Sub

    <Fact>
    Public Sub Admin_pages_arm_the_auto_logout_after_the_interval_and_its_hidden_button_signs_out()
        Dim email = NewUser(1)
        Dim b = OnAdminPage(email)
        ' 1800000 ms is 30 minutes, the interval passed to the script's timer.
        Assert.Contains("SessionExpireAlert(1800000);", b.Html)
        Assert.Contains("id=""btn_popup_prompt_hidden_logout""", b.Html)
        Dim script = New Browser().Get("/script/list.js")
        Assert.Contains("function SessionExpireAlert(", script)
        Assert.Contains("getElementById('btn_popup_prompt_hidden_logout').click()", script)

        ' Posting the hidden button does what the script's timer would do when it clicks it.
        b.Post("btn_popup_prompt_hidden_logout")
        ' The automatic logout lands on the login page with vm=0.1, which shows its own message.
        Assert.Equal("?vm=0.1", b.Url.Query)
        Assert.Contains("You have been automatically logged out.", b.Text("lbl_login_feedback"))
        Assert.Equal("", StoredSession(email))
    End Sub

    <Fact>
    Public Sub Finishes_and_literature_pages_mark_their_own_nav_link()
        Dim b = SignIn(NewUser(1))
        b.Get("/admin/finishes.aspx")
        ' \w* allows any naming-container prefix before the link's id.
        Assert.Matches("id=""\w*hyp_finishes"" class=""selected""", b.Html)
        b.Get("/admin/documents.aspx")
        Assert.Matches("id=""\w*hyp_literature"" class=""selected""", b.Html)
    End Sub
End Class
