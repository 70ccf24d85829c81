Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class login_v3
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Double allows the sub-modes 0.1 and 0.2, which share the login view but show different
    ''' messages. It is kept in ViewState so it survives postbacks, and it defaults to 0 (login)
    ''' when unset.
    ''' </summary>
    Public Property view_mode As Double
        Get
            If ViewState("view_mode") Is Nothing Then
                Return 0
            Else
                Return ViewState("view_mode")
            End If
        End Get
        Set(ByVal value As Double)
            ViewState("view_mode") = value
        End Set
    End Property

    Public Property login_url As String
        Get
            If ViewState("login_url") Is Nothing Then
                Return String.Empty
            Else
                Return ViewState("login_url")
            End If
        End Get
        Set(ByVal value As String)
            ViewState("login_url") = value
        End Set
    End Property

    Public Property logout_url As String
        Get
            If ViewState("logout_url") Is Nothing Then
                Return String.Empty
            Else
                Return ViewState("logout_url")
            End If
        End Get
        Set(ByVal value As String)
            ViewState("logout_url") = value
        End Set
    End Property

    Public Property feedback_message As String
        Get
            If ViewState("feedback_message") Is Nothing Then
                Return String.Empty
            Else
                Return ViewState("feedback_message")
            End If
        End Get
        Set(ByVal value As String)
            ViewState("feedback_message") = value
        End Set
    End Property

    ''' <summary>
    ''' Order matters: the requested view mode is read first, then the login checks may override it
    ''' (4 or 0), and setup_view_mode runs last so the panels reflect the final mode.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'stop the browser caching the page so the login and logout buttons update properly
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Dim myUrl = HttpContext.Current.Request.Url.AbsolutePath.ToString()

        get_requested_view_mode()

        'If the user is not logged in (or the temporary session cookie has gone) mark the
        'session as logged out and send the user to the login page unless they are already on it.
        If Not Session(Application("user_logged_in")) Or Request.Cookies(Application("user_temp_session_cookie_name")) Is Nothing Then
            Session(Application("user_logged_in")) = False

            ' Only a first request away from a login URL is redirected. Any URL containing
            ' "/login" counts, and postbacks are never redirected here.
            If Not IsPostBack AndAlso InStr(myUrl, "/login") = 0 Then
                Response.Redirect("/login")
            End If
        Else
            'if the user is logged in, make sure no other session has started with the same user account.
            'Another session will have a different session ID to this user, ending the session for this user.
            Dim current_user As New user_base(Session(Application("user_session_id")), False)
            ' session_match fails when another sign-in has written a newer session_id for this
            ' account.
            If current_user.session_match() = False Then
                'current user account has been logged into somewhere else and this session has ended for current user
                'update events table
                Dim events As New events_controller
                events.session_terminated("Session terminated", e)

                Session(Application("user_logged_in")) = False
                Session(Application("user_session_id")) = 0
                Response.Redirect("/login/?vm=0.2")
            Else
                If InStr(myUrl, "/login") = 0 Then
                    view_mode = 4
                    lbl_first_name.Text = current_user.first_name

                    ' btn_logout_Click reads the user ID back from CommandArgument on whichever of
                    ' the three buttons was clicked.
                    btn_logout.CommandArgument = current_user.ID
                    btn_popup_prompt_logout.CommandArgument = current_user.ID
                    btn_popup_prompt_hidden_logout.CommandArgument = current_user.ID

                    'show the auto logout prompt when the logout interval has passed
                    Dim popup_prompt_script_length As Integer = CInt(Application("auto_logout_interval")) * 1000 * 60
                    ' The interval is stored in minutes and passed in milliseconds, e.g. 20
                    ' minutes gives 20 * 1000 * 60 = 1,200,000.
                    ScriptManager.RegisterStartupScript(Me.Page, Me.GetType(), "SessionAlert",
                        "SessionExpireAlert(" & popup_prompt_script_length & ");", True)
                Else
                    'user is logged in but has requested the login page, end their session
                    view_mode = 0
                    ' Opening the login page while signed in ends the session here. Only the
                    ' session variables are reset; cookies and the user table entry are left as
                    ' they are.
                    Dim events As New events_controller
                    events.session_terminated("Session terminated", e)

                    Session(Application("user_logged_in")) = False
                    Session(Application("user_session_id")) = 0
                End If
            End If
        End If

        'initialise view mode
        setup_view_mode()
    End Sub

    ''' <summary>
    ''' vm is read only on the first request; on postbacks view_mode comes from ViewState. A
    ''' non-numeric or out-of-range vm is ignored, leaving the current or default mode.
    ''' </summary>
    Public Sub get_requested_view_mode()
        If Not IsPostBack Then
            'if user is requesting a specified view mode check it's valid (numeric then in valid range)
            If Request.QueryString("vm") IsNot Nothing AndAlso IsNumeric(Request.QueryString("vm").Trim()) Then
                ' IsNumeric has already passed, so the implicit string to Double conversion
                ' succeeds.
                Dim requested_view_mode As Double = Request.QueryString("vm").Trim()
                'only accept specific view modes
                'Views:
                '0 \ login
                '1 \ activate account
                '2 \ account requests password reset form
                '3 \ password reset form
                '4 \ logged in
                '5 \ account is under reset
                If requested_view_mode >= 0 And requested_view_mode <= 5 Then
                    view_mode = requested_view_mode
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every panel is hidden first so only the panel for the current mode shows. Click handlers
    ''' must call this again after changing view_mode, because Page_Load has already run for the old
    ''' mode.
    ''' </summary>
    Public Sub setup_view_mode()
        'get features
        'login
        'activate account
        'reset password
        'account is logged in
        pnl_login.Visible = False
        pnl_activate_account.Visible = False
        pnl_request_password_reset.Visible = False
        pnl_reset_password.Visible = False
        pnl_logged_in.Visible = False
        pnl_account_under_reset.Visible = False

        Select Case view_mode
            Case 0, 0.1, 0.2
                'log in view
                'checks if user chose 'remember me' and retrieves the email address
                'from the cookie if they did. The password textbox is left blank.
                pnl_login.Visible = True
                ' Prefill only on first load so a postback does not overwrite what the user typed.
                If Not IsPostBack Then
                    If Request.Cookies(Application("user_login_cookie_name")) IsNot Nothing Then
                        'login cookie exists. Populate sign in form with the email address,
                        'the password must be entered manually.
                        tb_email.Text = Request.Cookies(Application("user_login_cookie_name"))("e").ToString

                        'keep the sign-in user remembered
                        cb_remember_me_login.Checked = True
                    Else
                        'no login cookie so 'remember me' is not ticked
                        tb_email.Text = ""
                        tb_password.Attributes.Add("value", "")
                        cb_remember_me_login.Checked = False
                    End If
                End If

                'show feedback messages if any
                Select Case view_mode
                    Case 0
                        ' A non-zero length counts as True. The message is cleared after display
                        ' so it appears once and not on later postbacks.
                        If feedback_message.Trim.Length Then
                            lbl_login_feedback.Text = feedback_message.Trim.ToString()
                            lbl_login_feedback.Visible = True
                            feedback_message = String.Empty
                        End If
                    Case 0.1
                        ' The 0.1 and 0.2 messages are fixed and stay while the view mode stays.
                        lbl_login_feedback.Text = "You have been automatically logged out."
                        lbl_login_feedback.Visible = True
                    Case 0.2
                        lbl_login_feedback.Text = "You have been logged out as another user has logged in with your account."
                        lbl_login_feedback.Visible = True
                End Select

            Case 1
                'activate account (create password)
                pnl_activate_account.Visible = True
                ' The token lookup runs on every render, including the postback of the create
                ' password button. ID 0 means no user matched the token.
                Dim incoming_rt As String = Request.QueryString("rt")
                Dim user_activate As New user_base
                user_activate.get_user_by_reset_token(incoming_rt, 1)
                If user_activate.ID <> 0 Then
                    'stop flickering where account not found message flickers on screen momentarily on pressing the create password button
                    'because it has to recheck the user based on the reset token passed in the query string
                    pnl_account_not_found.Visible = False
                    pnl_create_password_form.Visible = True
                Else
                    pnl_account_not_found.Visible = True
                    pnl_create_password_form.Visible = False
                End If

            Case 2
                'reset password (request a new reset account password from the signin page)
                pnl_request_password_reset.Visible = True
            Case 3
                'reset password (click reset_token link in the email)
                pnl_reset_password.Visible = True
                Dim incoming_rt As String = Request.QueryString("rt")
                Dim user_reset As New user_base
                user_reset.get_user_by_reset_token(incoming_rt, 1)
                If user_reset.ID <> 0 Then
                    'stop flickering where reset token not found message flickers on screen momentarily on pressing the reset password button
                    'because it has to recheck the user based on the reset token passed in the query string
                    pnl_reset_token_not_found.Visible = False
                    ' The success panel stays hidden in both branches.
                    pnl_account_reset.Visible = False
                    pnl_reset_password_form.Visible = True
                Else
                    pnl_reset_token_not_found.Visible = True
                    pnl_account_reset.Visible = False
                    pnl_reset_password_form.Visible = False
                End If

            Case 4
                'user logged in view
                pnl_logged_in.Visible = True
            Case 5
                'account is in reset state. user must check incoming email for password reset
                'link.
                pnl_account_under_reset.Visible = True
                pnl_login.Visible = False
        End Select
    End Sub

    ''' <summary>
    ''' The same message is shown for an unknown email and a wrong password, so the reply does not
    ''' reveal which addresses have accounts.
    ''' </summary>
    Private Sub btn_login_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_login.Click
        '---------------------------------------------------------------------------
        'sign-in button pressed
        '---------------------------------------------------------------------------

        'check user input
        Dim validation_error As Boolean = False
        lbl_login_feedback.Text = ""
        lbl_login_feedback.Visible = False


        If Len(Trim(tb_email.Text)) = 0 Then
            'check for empty email field
            tb_email.CssClass = "validation-error"
            validation_error = True
        Else
            tb_email.CssClass = ""
        End If

        If Len(Trim(tb_password.Text)) = 0 Then
            'check for empty password field
            tb_password.CssClass = "validation-error"
            validation_error = True
        Else
            tb_password.CssClass = ""
        End If

        'find user based on email address supplied.
        If validation_error = False Then
            Dim currentUser As New user_base
            currentUser.get_user_by_email(tb_email.Text, 1)

            ' A non-zero ID means a user with this email was found.
            If currentUser.ID Then
                'current_user_base exists
                Dim security As New security_tools
                ' The stored salt is prefixed to the typed password and hashed, then compared with
                ' the stored hash.
                Dim entered_salt_and_password As String = security.get_hash(currentUser.salt & tb_password.Text.Trim)
                If entered_salt_and_password = currentUser.password Then
                    'the email and password matches . Login successful.

                    'check if user.reset_token exists. Only the ones that have had a reset request will have a reset token.
                    'The reset token gets deleted for a user once they have activated or reset their password.
                    Dim isAccountUnderReset As Boolean = False
                    ' Any non-empty reset token blocks sign-in even when the password is correct.
                    ' The account then shows view 5 until activation or reset clears the token.
                    If Len(currentUser.reset_token) Then
                        isAccountUnderReset = True
                    End If

                    If isAccountUnderReset = False Then
                        'track user login
                        Dim login_timestamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
                        ' A new GUID on every sign-in replaces the stored session_id. Any other
                        ' browser still using this account then fails session_match in Page_Load
                        ' and is logged out with vm=0.2.
                        Dim authentication_session As String = Guid.NewGuid().ToString()
                        With currentUser
                            .login_timestamp = login_timestamp
                            .session_id = authentication_session
                            .Save()
                        End With

                        'store authentication session ID in cookie. If the login timestamp is set
                        'in the user table it is assumed user is logged in. if login timestamp in
                        'user table is set to blank/null then they are assumed logged out
                        add_session_cookie(authentication_session, login_timestamp)

                        'add the temp cookie which lasts for the browser session (cookie kept alive
                        'until browser is closed)
                        add_temp_session_cookie()

                        'set session variables to identify who is logged in
                        Session(Application("user_logged_in")) = True
                        ' Page_Load reads this ID to load the user and check the session.
                        Session(Application("user_session_id")) = currentUser.ID

                        'Update the login cookie with the entered email address if they ticked remember me box
                        If cb_remember_me_login.Checked = True Then
                            ' Only the email is kept; add_login_cookie always writes a blank "p"
                            ' value.
                            add_login_cookie(tb_email.Text.Trim, tb_password.Text.Trim)
                        Else
                            'Expire the login cookie to delete it
                            delete_login_cookie()
                        End If

                        'Redirect to the webpage set up in the control
                        Response.Redirect(login_url)
                    Else
                        'show the account under reset pane
                        view_mode = 5
                        ' Page_Load already set up the panels for the old mode, so they are
                        ' rebuilt here.
                        setup_view_mode()
                    End If
                Else
                    '(fail password is incorrect for current user found in table)
                    lbl_login_feedback.Text = "<p class=""feedback"">Your email address and password combination was not recognised, please try again.</p>"
                    lbl_login_feedback.Visible = True
                End If
            Else
                '(fail user email address is not in user table)
                lbl_login_feedback.Text = "<p class=""feedback"">Your email address and password combination was not recognised, please try again.</p>"
                lbl_login_feedback.Visible = True
            End If
        Else
            lbl_login_feedback.Text = "<p class=""feedback"">You must enter your email address and password, please try again.</p>"
            lbl_login_feedback.Visible = True
        End If
    End Sub

    Private Sub lb_open_view_mode_reset_password_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lb_open_view_mode_reset_password.Click
        '---------------------------------------------------------------------------
        'password reset button in 'sign-in' pane pressed. THIS IS NOT FROM THE EMAIL
        'LINK WHICH IS ACTUAL password reset BUTTON.
        '---------------------------------------------------------------------------

        view_mode = 2
        setup_view_mode()

    End Sub

    Private Sub btn_cancel_reset_password_Click(sender As Object, e As EventArgs) Handles btn_cancel_reset_password.Click
        '---------------------------------------------------------------------------
        'user changed their minds and decided NOT to send the 'reset password' request
        'in the sign in form in login mode, view mode 0.
        '---------------------------------------------------------------------------
        view_mode = 0
        setup_view_mode()
    End Sub

    ''' <summary>
    ''' The same confirmation is shown whether or not the email matches an account.
    ''' </summary>
    Protected Sub btn_reminder_Click(sender As Object, e As EventArgs) Handles btn_reminder.Click
        Dim validation_error As Boolean = False
        lbl_reminder_feedback.Text = ""
        lbl_reminder_feedback.Visible = False


        If Len(Trim(tb_reminder_email_address.Text)) = 0 Then
            'check for empty email field
            tb_reminder_email_address.CssClass = "validation-error"
            validation_error = True
        Else
            tb_reminder_email_address.CssClass = ""
        End If

        'find user based on email address supplied.
        If validation_error = False Then
            Dim currentUser As New user_base
            currentUser.get_user_by_email(tb_reminder_email_address.Text, 1)
            If currentUser.ID Then
                'CREATE RESET REQUEST
                'change user table details and send the email, prompting user to check email.
                Dim validation_link As String
                Dim reset_token As String = Guid.NewGuid.ToString()
                Dim reset_request_timestamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
                validation_link = "https://www.sydavia.example/" & logout_url & "?vm=3&rt=" & reset_token
                Dim previous_reset_token = currentUser.reset_token
                Dim previous_reset_request_timestamp = currentUser.reset_request_timestamp

                With currentUser
                    ' Setting a token also blocks sign-in until the reset is completed.
                    .reset_token = reset_token
                    .reset_request_timestamp = reset_request_timestamp
                    .Save()
                End With

                'send the password reset email to the user
                Dim arr_details(1) As String
                arr_details(0) = currentUser.screen_name
                arr_details(1) = validation_link
                Dim reset_password_email As New emailer
                reset_password_email.construct_email_body_password_reset(Server.MapPath("/email_templates/password_reset.html"), arr_details)
                reset_password_email.recipients = currentUser.email
                Try
                    If Not reset_password_email.send_email(0) Then
                        'the email could not be sent, so put back the previous reset details
                        currentUser.reset_token = previous_reset_token
                        currentUser.reset_request_timestamp = previous_reset_request_timestamp
                        currentUser.Save()
                    End If

                Catch ex As Exception

                End Try
            End If

            'blank the reminder textbox
            tb_reminder_email_address.Text = ""

            'set login feedback form back to signin pane. The user is not told whether the
            'email address belongs to an account.
            view_mode = 0
            ' setup_view_mode shows this once in view 0 and then clears it.
            feedback_message = "<p class=""feedback"">A password reset email has been sent to the email address provided.</p><p>You should receive the email within the next few minutes. Please quit your browser then click the link in the email.</p><br>"
            setup_view_mode()
        Else
            lbl_reminder_feedback.Text = "<p class=""feedback"">Please enter your email address and try again.</p>"
            lbl_reminder_feedback.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Page.IsValid depends on the required, regex and compare validators on the create password
    ''' form. The token is read again from the query string, which the postback keeps.
    ''' </summary>
    Private Sub btn_submit_activation_Click(sender As Object, e As EventArgs) Handles btn_submit_activation.Click
        'update the user record with password and salt
        If Me.Page.IsValid Then
            Dim reset_token As String = Request.QueryString("rt")
            Dim user_update As New user_base
            ' With a missing or empty token no lookup is made, ID stays 0 and nothing is saved.
            If Not String.IsNullOrEmpty(reset_token) Then
                user_update.get_user_by_reset_token(reset_token, 1)
            End If

            If user_update.ID <> 0 Then
                'reset token no longer required. generate a new password salt and set the reset token blank
                user_update.reset_token = ""

                'save password and entry in user table using password typed in
                Dim security As New security_tools
                ' A fresh salt is generated for each new password, so the old hash no longer
                ' applies. Clearing reset_token re-enables sign-in.
                Dim salt As String = security.GenerateRandomSalt()
                Dim new_password As String = security.get_hash(salt & tb_activate_password.Text.Trim)
                user_update.salt = salt
                user_update.password = new_password

                'remove password reset entries from user entry
                user_update.Save()

                'Show message of password login and ask to sign in with their password
                feedback_message = "Your password was set successfully and your account has now been activated."
                ' Back to the login view with the success message. The user must sign in with the
                ' new password.
                view_mode = 0
                setup_view_mode()
            End If
        End If
    End Sub

    ''' <summary>
    ''' vm=2 opens the request password reset form.
    ''' </summary>
    Private Sub btn_request_new_reset_Click(sender As Object, e As EventArgs) Handles btn_request_new_reset.Click
        '---------------------------------------------------------------------------
        'user needs to request a new password reset as their password reset token was not found.
        'Redirects to the login pane with request password reset form displayed so user can
        'submit reset password request
        '---------------------------------------------------------------------------
        Response.Redirect(logout_url & "?vm=2")
    End Sub

    Private Sub btn_submit_new_password_Click(sender As Object, e As EventArgs) Handles btn_submit_new_password.Click
        If Me.Page.IsValid Then
            Dim reset_token As String = Request.QueryString("rt")
            Dim user_reset As New user_base
            If Not String.IsNullOrEmpty(reset_token) Then
                user_reset.get_user_by_reset_token(reset_token, 1)
            End If

            If user_reset.ID <> 0 Then
                'reset token no longer required. generate a new password salt and set the reset token blank
                user_reset.reset_token = ""

                'save password and entry in user table using password typed in
                Dim security As New security_tools
                Dim salt As String = security.GenerateRandomSalt()
                Dim new_password As String = security.get_hash(salt & tb_new_password.Text.Trim)
                user_reset.salt = salt
                user_reset.password = new_password
                user_reset.reset_token = ""
                ' Unlike activation, the reset flow also clears the request timestamp.
                user_reset.reset_request_timestamp = ""

                'remove password reset entries from user entry
                user_reset.Save()

                'Show message of password login and ask to sign in with their password
                feedback_message = "Your password has been successfully reset."
                view_mode = 0
                setup_view_mode()
            End If

        End If
    End Sub

    ''' <summary>
    ''' One handler serves all three logout buttons. Only the hidden one leads to the "automatically
    ''' logged out" message (vm=0.1).
    ''' </summary>
    Protected Sub btn_logout_Click(sender As Object, e As EventArgs) Handles btn_logout.Click, btn_popup_prompt_logout.Click, btn_popup_prompt_hidden_logout.Click
        'get user ID we want to log out
        Dim clicked_button As Button = CType(sender, Button)
        Dim user_id As String = clicked_button.CommandArgument.Trim.ToString

        Dim logout_view_mode As Double = 0
        If clicked_button.ID = "btn_popup_prompt_hidden_logout" Then
            logout_view_mode = 0.1
        End If

        'get user from ID so we can update the user base table sign in/sign out status.
        Dim logout_user As New user_base(user_id, False)

        'update events table
        Dim events As New events_controller
        events.session_terminated("Session terminated", e)

        'check the session cookie matches the user's current session ID and login timestamp
        'from the user table. If all matches the session information in the user table can be cleared.
        Dim login_sessions_match As Boolean = False
        If Request.Cookies(Application("user_session_cookie_name")) IsNot Nothing Then
            'session cookie exists (user is marked as currently logged in)
            If Request.Cookies(Application("user_session_cookie_name"))("session_id").ToString() = logout_user.session_id.Trim And DateDiff(DateInterval.Second, CType(Request.Cookies(Application("user_session_cookie_name"))("session_start_timestamp").ToString, Date), CType(logout_user.login_timestamp, Date)) = 0 Then
                login_sessions_match = True
            End If
        End If

        ' When the values do not match, the stored session is left alone; the cookies and session
        ' here are still cleared below.
        If login_sessions_match = True Then
            'update user table
            logout_user.session_id = ""
            logout_user.login_timestamp = ""
            logout_user.Save()
        End If

        'delete cookie
        delete_session_cookie()

        'leave the 'remember me' login cookie be.
        delete_temp_session_cookie()

        'reset session variables
        Session.Abandon()

        'clear welcome text
        lbl_first_name.Text = ""

        'Redirect to login page
        Response.Redirect("/login/?vm=" & CStr(logout_view_mode))


    End Sub

    ''' <summary>
    ''' The cookie stores only the email; "p" is always blank. Its 30-day expiry is renewed on each
    ''' sign-in with remember me ticked.
    ''' </summary>
    Public Sub add_login_cookie(ByVal cookie_username As String, ByVal cookie_password As String)
        Response.Cookies(Application("user_login_cookie_name"))("e") = cookie_username
        Response.Cookies(Application("user_login_cookie_name"))("p") = ""
        Response.Cookies(Application("user_login_cookie_name")).Expires = DateTime.Now.AddDays(30)
    End Sub

    Public Sub delete_login_cookie()
        ' Expiring the cookie is only written when the browser sent it.
        If Request.Cookies(Application("user_login_cookie_name")) IsNot Nothing Then
            Response.Cookies(Application("user_login_cookie_name"))("e") = ""
            Response.Cookies(Application("user_login_cookie_name"))("p") = ""
            Response.Cookies(Application("user_login_cookie_name")).Expires = DateTime.Now
        End If
    End Sub

    Public Sub add_session_cookie(ByVal session_id As String, ByVal session_start_timestamp As String)
        Response.Cookies(Application("user_session_cookie_name"))("session_id") = session_id
        Response.Cookies(Application("user_session_cookie_name"))("session_start_timestamp") = session_start_timestamp
        ' The 30-day cookie alone does not keep a user signed in. Page_Load also requires the temp
        ' cookie, which ends when the browser closes.
        Response.Cookies(Application("user_session_cookie_name")).Expires = DateTime.Now.AddDays(30)
    End Sub


    Public Sub add_temp_session_cookie()
        'cookie without an expiry lasts until the browser is closed
        Response.Cookies(Application("user_temp_session_cookie_name"))("session_alive") = "1"
    End Sub

    Public Sub delete_temp_session_cookie()
        'expire the cookie so the browser deletes it
        Response.Cookies(Application("user_temp_session_cookie_name")).Expires = DateTime.Now
    End Sub

    Public Sub delete_session_cookie()
        'Get user info from cookie
        If Request.Cookies(Application("user_session_cookie_name")) IsNot Nothing Then
            'Set the values of the cookie to empty strings
            Response.Cookies(Application("user_session_cookie_name"))("session_id") = ""
            Response.Cookies(Application("user_session_cookie_name"))("session_start_timestamp") = ""

            'In addition the expiration date must be changed so the browser deletes the cookie.
            Response.Cookies(Application("user_session_cookie_name")).Expires = DateTime.Now

        End If

    End Sub

#Region "get control that triggered a post back"
    Private Function getPostBackControlID() As String

        Try
            Dim postback_control As Control = Nothing

            Dim ctrlname As String = Page.Request.Params("__EVENTTARGET")
            If ctrlname IsNot Nothing AndAlso ctrlname <> String.Empty Then
                postback_control = Page.FindControl(ctrlname)
            Else
                Dim ctrlStr As String = String.Empty
                Dim c As Control = Nothing
                For Each ctl As String In Page.Request.Form
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If
                    If TypeOf c Is System.Web.UI.WebControls.Button OrElse TypeOf c Is System.Web.UI.WebControls.ImageButton Then
                        postback_control = c
                        Exit For
                    End If
                Next
            End If

            getPostBackControlID = postback_control.ID
        Catch ex As Exception
            getPostBackControlID = "auto"
        End Try
    End Function
#End Region

End Class
