''' <summary>
''' Runs event registration for an event whose ID comes from the route: the first request checks the
''' ID, loads the company_event and picks a view mode from its registration dates. set_page_content
''' then shows the placeholders for that mode. The submit handler checks the form, saves a
''' company_event_registration, sends two template-based emails and switches to the confirmation
''' mode. Mode, event and registration live in ViewState, so the event loaded on the first request
''' is the one the postback submit uses, and set_page_content must run only after current_view_mode
''' is set.
''' </summary>
Public Class sydavia_event_registration
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Used only to format the opening date shown in mode 2.
    ''' </summary>
    Dim current_toolbox As New toolbox()


#Region "Properties"
    Public Property current_view_mode As Integer
        '0 = show form - non-confirmation log
        '1 = show confirmation message - confirmation_log
        '2 = show registration not opened - to log
        '3 = registration now closed
        '4 = invalid event ID
        Get
            ' An empty ViewState reads as mode 0, the form view, so any path in Page_Load that
            ' sets no mode falls back to the form.
            If ViewState("current_view_mode") Is Nothing Then
                Return 0
            Else
                Return CType(ViewState("current_view_mode"), Integer)
            End If
        End Get
        Set(value As Integer)
            ViewState("current_view_mode") = value
        End Set
    End Property
    Public Property current_event_id As Integer
        Get
            ' An ID of 0 marks an invalid or missing event.
            If ViewState("current_event_id") Is Nothing Then
                Return 0
            Else
                Return CType(ViewState("current_event_id"), Integer)
            End If
        End Get
        Set(value As Integer)
            ViewState("current_event_id") = value
        End Set
    End Property
    Public Property current_company_event As company_event
        Get
            ' ViewState holds only serializable objects, so company_event must be serializable to
            ' be kept across postbacks.
            If ViewState("current_company_event") Is Nothing Then
                Return Nothing
            Else
                Return CType(ViewState("current_company_event"), company_event)
            End If
        End Get
        Set(value As company_event)
            ViewState("current_company_event") = value
        End Set
    End Property
    Public Property current_company_event_registration As company_event_registration
        Get
            ' Stays Nothing until a submit passes validation.
            If ViewState("current_company_event_registration") Is Nothing Then
                Return Nothing
            Else
                Return CType(ViewState("current_company_event_registration"), company_event_registration)
            End If
        End Get
        Set(value As company_event_registration)
            ViewState("current_company_event_registration") = value
        End Set
    End Property

#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Postbacks skip this block and keep the mode and content already stored in ViewState.
        If Not IsPostBack Then
            current_company_event = Nothing
            current_company_event_registration = Nothing
            'first - validate the event ID
            If Me.Page.RouteData.Values("event_id").ToString.Trim.Length <> 0 Then
                ' Only numeric route text goes on to a lookup; anything else ends in mode 4.
                If IsNumeric(Me.Page.RouteData.Values("event_id").ToString.Trim) Then
                    current_event_id = CType(Me.Page.RouteData.Values("event_id").ToString.Trim, Integer)
                    current_company_event = New company_event(current_event_id)
                    ' The code treats an ID of 0 after construction as no matching event.
                    If current_company_event.ID <> 0 Then
                        'we have a valid event - now lets see where we are with registration.
                        If DateDiff(DateInterval.Day, Today(), CType(current_company_event.registration_opening_date, Date)) > 0 Then
                            'event not open for registration yet, show opening date
                            current_view_mode = 2
                        ElseIf DateDiff(DateInterval.Day, Now(), CType(current_company_event.registration_closing_date, Date)) < 0 Then
                            'event has now closed for registration, show closing message
                            current_view_mode = 3
                        ElseIf DateDiff(DateInterval.Day, Now(), CType(current_company_event.registration_opening_date, Date)) <= 0 And DateDiff(DateInterval.Day, Now(), CType(current_company_event.registration_closing_date, Date)) >= 0 Then
                            ' Reached when opening is today or earlier and closing is today or
                            ' later, for example opening 5 days ago (-5) and closing in 2 days
                            ' (2); earlier branches already catch opening 3 days ahead (3 > 0,
                            ' mode 2) or closing 2 days ago (-2 < 0, mode 3).
                            current_view_mode = 0
                        End If
                    Else
                        'invalid event ID
                        current_company_event = Nothing
                        ' Clearing both the event and the ID keeps later code from using an
                        ' unmatched event.
                        current_event_id = 0
                        current_view_mode = 4
                    End If
                Else
                    'invalid event ID
                    current_event_id = 0
                    current_view_mode = 4
                End If
            Else
                'invalid event ID
                current_event_id = 0
                current_view_mode = 4
            End If
            ' Runs once the mode is decided so the first render matches it.
            set_page_content()
        End If

    End Sub

    ''' <summary>
    ''' Every placeholder and literal is reset before the mode's own set is enabled, so a mode
    ''' outside 0 to 4 renders an empty page.
    ''' </summary>
    Public Sub set_page_content()
        'hide all content first
        ph_registration_form.Visible = False
        ph_registration_confirmation.Visible = False
        ph_registration_not_yet_open.Visible = False
        ph_registration_now_closed.Visible = False
        ph_invalid_request.Visible = False

        ph_event_heading.Visible = False
        ph_t_and_c.Visible = False

        lit_event_title.Text = String.Empty
        lit_event_duration.Text = String.Empty
        lit_registration_opens_date.Text = String.Empty

        ' Modes 0 to 3 expect current_company_event to be loaded; mode 2 reads it directly without
        ' a null check.
        Select Case current_view_mode
            Case 0
                'registration form view
                set_event_header()
                set_event_t_and_c()
                ph_event_heading.Visible = True
                ph_registration_form.Visible = True
                ph_t_and_c.Visible = True
            Case 1
                'confirmation view (form complete, data logged etc)
                set_event_header()
                set_event_t_and_c()
                ' Guards the case where mode 1 is set without a saved registration.
                If Not IsNothing(current_company_event_registration) Then
                    ' Values typed by the user are HTML-encoded before they go into the literals.
                    lit_confirmation_company_name.Text = Server.HtmlEncode(current_company_event_registration.company_name)
                    lit_confirmation_account_number.Text = Server.HtmlEncode(current_company_event_registration.account_number)
                    lit_confirmation_primary_contact_name.Text = Server.HtmlEncode(current_company_event_registration.primary_contact_name)
                    lit_confirmation_email_address.Text = Server.HtmlEncode(current_company_event_registration.email_address)
                End If
                ph_event_heading.Visible = True
                ph_registration_confirmation.Visible = True
                ph_t_and_c.Visible = True
            Case 2
                'registration is not open yet
                set_event_header()
                set_event_t_and_c()
                ' Only mode 2 fills this literal; for the other modes it stays empty from the
                ' reset above.
                lit_registration_opens_date.Text = current_toolbox.get_readable_date(current_company_event.registration_opening_date)
                ph_event_heading.Visible = True
                ph_registration_not_yet_open.Visible = True
            Case 3
                'registration now closed
                set_event_header()
                set_event_t_and_c()
                ph_event_heading.Visible = True
                ph_registration_now_closed.Visible = True
            Case 4
                'invalid request
                ph_invalid_request.Visible = True
        End Select
    End Sub

    Public Sub set_event_header()
        'sets the text for company event:
        lit_event_title.Text = String.Empty
        ' Clearing first means a missing event leaves blank fields rather than text from an
        ' earlier render.
        lit_event_duration.Text = String.Empty
        If Not IsNothing(current_company_event) Then
            lit_event_title.Text = current_company_event.event_title
            lit_event_duration.Text = current_company_event.event_duration
        End If
    End Sub

    Public Sub set_event_t_and_c()
        'sets the text for company event:
        lit_t_and_c_content.Text = String.Empty
        If Not IsNothing(current_company_event) Then
            ' The terms text is trimmed before display.
            lit_t_and_c_content.Text = current_company_event.t_and_c.ToString.Trim
        End If
    End Sub

    Private Sub btn_submit_Click(sender As Object, e As EventArgs) Handles btn_submit.Click
        Dim field_error As Boolean = False
        ' Clearing the stored registration means a failed validation leaves no earlier
        ' registration in ViewState.
        current_company_event_registration = Nothing

        'first validate all NOT NULL fields are complete... note that doesn't guarantee an accurate email address or account number but that'll have to do!
        If tb_register_account_number.Text.Trim.Length = 0 Or tb_register_company_name.Text.Trim.Length = 0 Or tb_register_email_address.Text.Trim.Length = 0 Or tb_register_primary_contact_name.Text.Trim.Length = 0 Or Not cb_register_confirm_t_c.Checked Then
            field_error = True
        End If

        If Not field_error Then
            'log the registration data
            current_company_event_registration = New company_event_registration
            With current_company_event_registration
                ' Uses the event loaded from ViewState on the first request.
                .event_id = current_company_event.ID
                .company_name = tb_register_company_name.Text.Trim
                .account_number = tb_register_account_number.Text.Trim
                .primary_contact_name = tb_register_primary_contact_name.Text.Trim
                .email_address = tb_register_email_address.Text.Trim
                ' Validation requires the box to be ticked, so Convert.ToInt16(True) always stores
                ' 1 here.
                .opt_in = Convert.ToInt16(cb_register_confirm_t_c.Checked)
                ' Stored as text with a 24-hour clock, in year-month-day order so that values sort
                ' by time.
                .registration_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
                ' The record is saved before either email, and both emails are built from this
                ' saved object.
                .Save()
            End With

            'send a confirmation email to the company and to the retailer contact.
            Dim new_email_to_sydavia As New emailer
            ' Server.MapPath resolves the template path from the site root.
            new_email_to_sydavia.construct_email_body_company_event_registration_to_sydavia(Server.MapPath("/registration_v2/email_templates/event-registration-sydavia.html"), current_company_event, current_company_event_registration)
            new_email_to_sydavia.recipients = "marketing@company.example"
            new_email_to_sydavia.send_email(0)
            Dim new_email_to_retailer As New emailer
            new_email_to_retailer.construct_email_body_company_event_registration_to_retailer(Server.MapPath("/registration_v2/email_templates/event-registration-retailer.html"), current_company_event, current_company_event_registration)
            ' The second email goes to the address typed on the form.
            new_email_to_retailer.recipients = current_company_event_registration.email_address
            new_email_to_retailer.send_email(0)
            'now set the confirmation screen
            current_view_mode = 1
            ' The mode is switched to confirmation and the page redrawn within the same postback.
            set_page_content()
        End If
    End Sub
End Class
