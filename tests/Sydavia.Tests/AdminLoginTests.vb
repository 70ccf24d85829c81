Imports System.Security.Cryptography

Public Class AdminLoginTests

    ''' <summary>A user of its own (password "Secret123!"), stored the way login_v3 hashes: Base64(SHA-512(salt &amp; password)).</summary>
    Private Shared Function NewUser(user_type As Integer, Optional reset_token As String = "") As String
        Dim email = Db.Unique("login").Replace(" ", "_") & "@test.local"
        Dim salt = Guid.NewGuid.ToString("N")
        Dim hash = Convert.ToBase64String(SHA512.HashData(Encoding.UTF8.GetBytes(salt & "Secret123!")))
        Db.Exec("INSERT INTO user_base (user_type, active, first_name, surname, email, password, salt, reset_token) VALUES (@p0, 1, 'Test', 'User', @p1, @p2, @p3, @p4)", user_type, email, hash, salt, reset_token)
        Return email
    End Function

    Private Shared Function SignIn(email As String, Optional password As String = "Secret123!", Optional remember As Boolean = False) As Browser
        Dim b As New Browser
        b.Get("/login/")
        Dim values As New Dictionary(Of String, String) From {{"tb_email", email}, {"tb_password", password}}
        If remember Then values("cb_remember_me_login") = "on"
        b.Post("btn_login", values)
        Return b
    End Function

    Private Shared Function SessionCookie(b As Browser) As String
        Return b.Cookies.GetCookies(New Uri(Browser.BaseUrl))("cn_sydavia_main_user_session")?.Value
    End Function

    <Fact>
    Public Sub Seeded_admin_signs_in_and_is_sent_on_to_the_retailers_list()
        Dim b = Browser.SignedIn()
        Assert.Equal("/admin/retailers.aspx", b.Url.AbsolutePath)
        Assert.Contains("session_id=", SessionCookie(b))
    End Sub
End Class
