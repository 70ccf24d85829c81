Imports System.Web
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime
Imports system.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Each instance holds one outgoing message. A construct_email_body_* method reads an HTML template
''' file, fills its bracketed placeholders and sets email_body and email_subject. The caller sets
''' recipients, and optionally cc_recipients and attach_file_path, before calling send_email. Every
''' construct method overwrites both body and subject, so only the last one called before sending
''' takes effect.
''' </summary>
Public Class emailer

    ''' <summary>
    ''' Set by every construct method from the filled template's title element, then copied to the
    ''' message Subject by send_email.
    ''' </summary>
    Public Property email_subject As String
    ''' <summary>
    ''' Comma-separated list that send_email splits on commas without trimming. It is also searched
    ''' as whole comma-bounded entries when deciding whether to add the blind copy.
    ''' </summary>
    Public Property recipients As String
    ''' <summary>
    ''' Optional. When it is Nothing or only whitespace, no CC recipients are added.
    ''' </summary>
    Public Property cc_recipients As String
    ''' <summary>
    ''' Sent as HTML because send_email sets IsBodyHtml. Placeholders with no matching substitution
    ''' stay in the text as literal brackets.
    ''' </summary>
    Public Property email_body As String
    ''' <summary>
    ''' Only Nothing skips the attachment. Any other value is handed to the Attachment constructor
    ''' as a path.
    ''' </summary>
    Public Property attach_file_path As String

    ''' <summary>
    ''' Only test_mode = 1 sends to the fixed test mailbox alone. Any other value sends to
    ''' recipients and cc_recipients, plus a blind copy to that mailbox. Returns True only after
    ''' Send returns. Every exception, such as a bad address, a missing setting, a missing
    ''' attachment file or an SMTP failure, is caught and turned into False, so callers get no error
    ''' detail.
    ''' </summary>
    Public Function send_email(ByVal test_mode As Integer) As Boolean
        Try

            ' Disposing the message at the end of the Using block also releases any attachment
            ' stream it opened.
            Using ico As New MailMessage
            ' The sender comes from application state and is reused as the SMTP user name when a
            ' password is configured.
            ico.From = New MailAddress(HttpContext.Current.Application("send_from_email_address"))

            If test_mode = 1 Then
                ' In test mode the real recipients and CC list are ignored and no blind copy is
                ' added.
                ico.To.Add("test@webagency.example")
            Else
                For Each item In Split(recipients, ",")
                    ico.To.Add(item)
                Next
                ' Both tests are needed: Trim on Nothing would throw, and a whitespace-only value
                ' must not be split into blank addresses.
                If IsNothing(cc_recipients) = False Then
                    If cc_recipients.Trim.Length > 0 Then
                        For Each item In Split(cc_recipients, ",")
                            ico.CC.Add(item)
                        Next
                    End If
                End If

                If InStr("," & recipients & ",", ",test@webagency.example,") = 0 Then
                    ico.Bcc.Add("test@webagency.example")
                End If

            End If

            ico.Subject = email_subject
            ico.Body = email_body
            ' The templates are HTML, so the body is flagged as HTML rather than plain text.
            ico.IsBodyHtml = True

            If IsNothing(attach_file_path) = False Then
                ' The Attachment constructor opens the file immediately, so a wrong path fails
                ' here and the method returns False before anything is sent.
                ico.Attachments.Add(New Attachment(attach_file_path))
            End If

            ' The host name comes from application state. The client is disposed when the Using
            ' block ends.
            Using ic_smtp As New SmtpClient(HttpContext.Current.Application("smtp_server"))

            ' Len of a missing (Nothing) setting is 0, so credentials are set only when a
            ' non-empty password exists. Otherwise the client sends without explicit credentials.
            If Len(HttpContext.Current.Application("smtp_password")) <> 0 Then
                ic_smtp.Credentials = New NetworkCredential(HttpContext.Current.Application("send_from_email_address").ToString, HttpContext.Current.Application("smtp_password").ToString)
            End If
            ' Mono takes no deliveryMethod from <mailSettings>, so the configured one is applied here.
            Dim smtp_settings As System.Net.Configuration.SmtpSection = ConfigurationManager.GetSection("system.net/mailSettings/smtp")
            ' Copying the configured method means a pickup-directory setting writes the message as
            ' a file into the folder below instead of contacting the server.
            ic_smtp.DeliveryMethod = smtp_settings.DeliveryMethod
            ' Copied whatever the delivery method is. It only matters when the method is a
            ' specified pickup directory.
            ic_smtp.PickupDirectoryLocation = smtp_settings.SpecifiedPickupDirectory.PickupDirectoryLocation

            ' Send is synchronous, so reaching the Return means the server or the pickup folder
            ' accepted the message.
            ic_smtp.Send(ico)
            Return True
            End Using
            End Using

        Catch ex As Exception
            ' The exception is discarded, so a False result gives no way to tell which step
            ' failed.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' contents_array slots are 0 company name, 1 account number, 2 contact name, 3 email and 4
    ''' telephone. The array needs at least five entries, or indexing throws, and nothing here
    ''' catches it. Every value is HTML-encoded so user text cannot add markup to the body.
    ''' </summary>
    Public Sub construct_email_body_online_account_request(ByVal email_path As String, ByVal contents_array As String())

        ' This local shadows the email_body property, which is why the final assignment uses Me.
        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        ' VB Replace uses binary comparison by default, so placeholders must match case exactly,
        ' and every occurrence in the template is replaced.
        email_body = Replace(email_body, "[company_name]", encode_text(contents_array(0).ToString))
        email_body = Replace(email_body, "[account_number]", encode_text(contents_array(1).ToString))
        email_body = Replace(email_body, "[contact_name]", encode_text(contents_array(2).ToString))
        email_body = Replace(email_body, "[email]", encode_text(contents_array(3).ToString))
        email_body = Replace(email_body, "[telephone]", encode_text(contents_array(4).ToString))

        Me.email_body = email_body.ToString

        ' The subject is read after substitution, so a placeholder inside the title element
        ' already holds its value.
        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' Same five-slot layout and encoding as the request method, applied to a different template
    ''' file.
    ''' </summary>
    Public Sub construct_email_body_online_account_request_confirmation(ByVal email_path As String, ByVal contents_array As String())

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        email_body = Replace(email_body, "[company_name]", encode_text(contents_array(0).ToString))
        email_body = Replace(email_body, "[account_number]", encode_text(contents_array(1).ToString))
        email_body = Replace(email_body, "[contact_name]", encode_text(contents_array(2).ToString))
        email_body = Replace(email_body, "[email]", encode_text(contents_array(3).ToString))
        email_body = Replace(email_body, "[telephone]", encode_text(contents_array(4).ToString))

        Me.email_body = email_body.ToString

        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' contents_array slots are 0 event name, 1 name, 2 company, 3 email, 4 number attending, 5
    ''' date and 6 time code. At least seven entries are needed.
    ''' </summary>
    Public Sub construct_email_body_customer_event_registration(ByVal email_path As String, ByVal contents_array As String())
        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)

        ' The "-" stays in the email when slot 5 cannot be read as a date.
        Dim date_attending As String = "-"
        Try
            ' CDate parses with the current culture. The result is the day without a leading zero,
            ' the full month name (MonthName with False does not abbreviate) and the four-digit
            ' year, joined by spaces.
            date_attending = DateAndTime.Day(CDate(contents_array(5).ToString)) & " " & DateAndTime.MonthName(DateAndTime.Month(CDate(contents_array(5).ToString)), False) & " " & DateAndTime.Year(CDate(contents_array(5).ToString))
        Catch ex As Exception

        End Try

        Dim time_attending As String = "-"
        ' CInt throws on non-numeric text, and this conversion is outside the Try above, so slot 6
        ' must be numeric. Only 1 maps to Morning and 2 to Afternoon; other numbers leave "-".
        Select Case CInt(contents_array(6).ToString)
            Case 1
                time_attending = "Morning"
            Case 2
                time_attending = "Afternoon"
        End Select

        ' The placeholder is upper case here, and binary comparison means the template must use
        ' that exact casing.
        email_body = Replace(email_body, "[EVENTNAME]", encode_text(contents_array(0).ToString))
        email_body = Replace(email_body, "[from_name]", encode_text(contents_array(1).ToString))
        email_body = Replace(email_body, "[company]", encode_text(contents_array(2).ToString))
        email_body = Replace(email_body, "[from_email]", encode_text(contents_array(3).ToString))
        email_body = Replace(email_body, "[number_attending]", encode_text(contents_array(4).ToString))
        ' The date and time text is built inside this method from parsed values and fixed words,
        ' so it is inserted without encoding.
        email_body = Replace(email_body, "[date_attending]", date_attending)
        email_body = Replace(email_body, "[time_attending]", time_attending)

        Me.email_body = email_body.ToString

        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' Slots 0–4 match the account request layout and are encoded. Slot 5 is inserted as given, so
    ''' it can carry markup built by the caller.
    ''' </summary>
    Public Sub construct_email_body_sample_door_request(ByVal email_path As String, ByVal contents_array As String())

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        ' Because this value goes in first, any placeholder text inside it, such as [email], is
        ' replaced by the calls that follow.
        email_body = Replace(email_body, "[products_and_quantities]", contents_array(5).ToString)
        email_body = Replace(email_body, "[company_name]", encode_text(contents_array(0).ToString))
        email_body = Replace(email_body, "[account_number]", encode_text(contents_array(1).ToString))
        email_body = Replace(email_body, "[contact_name]", encode_text(contents_array(2).ToString))
        email_body = Replace(email_body, "[email]", encode_text(contents_array(3).ToString))
        email_body = Replace(email_body, "[telephone]", encode_text(contents_array(4).ToString))

        Me.email_body = email_body.ToString

        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' Slots are 0 recipient name, 1 sender name and 2 link. All three are inserted without
    ''' encoding, so the caller supplies HTML-ready text.
    ''' </summary>
    Public Sub construct_email_body_main_system_account_activation(ByVal email_path As String, ByVal contents_array As String())

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        email_body = Replace(email_body, "[recipient_name]", contents_array(0).ToString)
        email_body = Replace(email_body, "[sender_name]", contents_array(1).ToString)
        email_body = Replace(email_body, "[unique_link]", contents_array(2).ToString)

        Me.email_body = email_body.ToString

        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' Same three slots and raw insertion as the main-system activation method, using a different
    ''' template.
    ''' </summary>
    Public Sub construct_email_body_marketing_library_account_activation(ByVal email_path As String, ByVal contents_array As String())

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        email_body = Replace(email_body, "[recipient_name]", contents_array(0).ToString)
        email_body = Replace(email_body, "[sender_name]", contents_array(1).ToString)
        email_body = Replace(email_body, "[unique_link]", contents_array(2).ToString)

        Me.email_body = email_body.ToString

        Me.email_subject = GetTagText(email_body, "title")

    End Sub 

    ''' <summary>
    ''' Slots are 0 screen name and 1 link, both inserted as given.
    ''' </summary>
    Public Sub construct_email_body_password_reset(ByVal email_path As String, ByVal contents_array As String())

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)

        email_body = Replace(email_body, "[screen_name]", contents_array(0).ToString)
        email_body = Replace(email_body, "[unique_link]", contents_array(1).ToString)

        Me.email_body = email_body.ToString

        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' Slots are 0 name, 1 telephone, 2 email and 3 message. All four are encoded, because they
    ''' come from the person sending the enquiry.
    ''' </summary>
    Public Sub construct_email_body_contact_retailer(ByVal email_path As String, ByVal contents_array As String())

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)

        email_body = Replace(email_body, "[from_name]", encode_text(contents_array(0).ToString))
        email_body = Replace(email_body, "[from_telephone]", encode_text(contents_array(1).ToString))
        email_body = Replace(email_body, "[from_email]", encode_text(contents_array(2).ToString))
        email_body = Replace(email_body, "[message]", encode_text(contents_array(3).ToString))

        Me.email_body = email_body.ToString

        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' Slots 1–3 are encoded. Slots 0, 4 and 5 are inserted as given, so they may carry markup such
    ''' as line breaks between address lines.
    ''' </summary>
    Public Sub construct_email_body_request_printed_brochure(ByVal email_path As String, ByVal contents_array As String())

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        email_body = Replace(email_body, "[intro]", contents_array(0).ToString)
        email_body = Replace(email_body, "[title]", encode_text(contents_array(1).ToString))
        email_body = Replace(email_body, "[full_name]", encode_text(contents_array(2).ToString))
        email_body = Replace(email_body, "[email_address]", encode_text(contents_array(3).ToString))
        email_body = Replace(email_body, "[full_address]", contents_array(4).ToString)
        email_body = Replace(email_body, "[send_information]", contents_array(5).ToString)

        Me.email_body = email_body.ToString

        Me.email_subject = GetTagText(email_body, "title")

    End Sub 

    ''' <summary>
    ''' Needs 20 entries: two links in slots 0–1, then 18 detail fields in slots 2–19. None are
    ''' encoded.
    ''' </summary>
    Public Sub construct_email_body_retailer_update_details_request(ByVal email_path As String, ByVal contents_array As String())

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        email_body = Replace(email_body, "[unique_link_1]", contents_array(0).ToString)
        email_body = Replace(email_body, "[unique_link_2]", contents_array(1).ToString)

        ' The field order from here on matches the 18-entry order used by the confirm and correct
        ' methods, shifted up by two for the links.
        email_body = Replace(email_body, "[company_name]", contents_array(2).ToString)
        email_body = Replace(email_body, "[trading_name]", contents_array(3).ToString)
        email_body = Replace(email_body, "[address_1]", contents_array(4).ToString)
        email_body = Replace(email_body, "[address_2]", contents_array(5).ToString)
        email_body = Replace(email_body, "[address_3]", contents_array(6).ToString)
        email_body = Replace(email_body, "[address_4]", contents_array(7).ToString)
        email_body = Replace(email_body, "[postcode]", contents_array(8).ToString)
        email_body = Replace(email_body, "[country]", contents_array(9).ToString)
        email_body = Replace(email_body, "[email]", contents_array(10).ToString)
        email_body = Replace(email_body, "[telephone]", contents_array(11).ToString)
        email_body = Replace(email_body, "[opening_hours_monday]", contents_array(12).ToString)
        email_body = Replace(email_body, "[opening_hours_tuesday]", contents_array(13).ToString)
        email_body = Replace(email_body, "[opening_hours_wednesday]", contents_array(14).ToString)
        email_body = Replace(email_body, "[opening_hours_thursday]", contents_array(15).ToString)
        email_body = Replace(email_body, "[opening_hours_friday]", contents_array(16).ToString)
        email_body = Replace(email_body, "[opening_hours_saturday]", contents_array(17).ToString)
        email_body = Replace(email_body, "[opening_hours_sunday]", contents_array(18).ToString)
        email_body = Replace(email_body, "[description]", contents_array(19).ToString)

        Me.email_body = email_body.ToString

        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' contents_array supplies only the two links. updated_contents_list needs 18 entries in the
    ''' same field order as the correct method. Each entry is a flag/value pair rendered by
    ''' get_styled_value, so flagged fields stand out in bold.
    ''' </summary>
    Public Sub construct_email_body_retailer_update_details_confirm(ByVal email_path As String, ByVal contents_array As String(), ByVal updated_contents_list As List(Of List(Of String)))

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        email_body = Replace(email_body, "[unique_link_1]", contents_array(0).ToString)
        email_body = Replace(email_body, "[unique_link_2]", contents_array(1).ToString)

        email_body = Replace(email_body, "[company_name]", get_styled_value(updated_contents_list(0)))
        email_body = Replace(email_body, "[trading_name]", get_styled_value(updated_contents_list(1)))
        email_body = Replace(email_body, "[address_1]", get_styled_value(updated_contents_list(2)))
        email_body = Replace(email_body, "[address_2]", get_styled_value(updated_contents_list(3)))
        email_body = Replace(email_body, "[address_3]", get_styled_value(updated_contents_list(4)))
        email_body = Replace(email_body, "[address_4]", get_styled_value(updated_contents_list(5)))
        email_body = Replace(email_body, "[postcode]", get_styled_value(updated_contents_list(6)))
        email_body = Replace(email_body, "[country]", get_styled_value(updated_contents_list(7)))
        email_body = Replace(email_body, "[email]", get_styled_value(updated_contents_list(8)))
        email_body = Replace(email_body, "[telephone]", get_styled_value(updated_contents_list(9)))
        email_body = Replace(email_body, "[opening_hours_monday]", get_styled_value(updated_contents_list(10)))
        email_body = Replace(email_body, "[opening_hours_tuesday]", get_styled_value(updated_contents_list(11)))
        email_body = Replace(email_body, "[opening_hours_wednesday]", get_styled_value(updated_contents_list(12)))
        email_body = Replace(email_body, "[opening_hours_thursday]", get_styled_value(updated_contents_list(13)))
        email_body = Replace(email_body, "[opening_hours_friday]", get_styled_value(updated_contents_list(14)))
        email_body = Replace(email_body, "[opening_hours_saturday]", get_styled_value(updated_contents_list(15)))
        email_body = Replace(email_body, "[opening_hours_sunday]", get_styled_value(updated_contents_list(16)))
        email_body = Replace(email_body, "[description]", get_styled_value(updated_contents_list(17)))

        Me.email_body = email_body.ToString

        Me.email_subject = GetTagText(email_body, "title")

    End Sub
    ''' <summary>
    ''' Needs 18 entries in the shared field order, with no link slots. The values go in unencoded
    ''' and without ToString.
    ''' </summary>
    Public Sub construct_email_body_retailer_update_details_correct(ByVal email_path As String, ByVal contents_array As String())

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        email_body = Replace(email_body, "[company_name]", contents_array(0))
        email_body = Replace(email_body, "[trading_name]", contents_array(1))
        email_body = Replace(email_body, "[address_1]", contents_array(2))
        email_body = Replace(email_body, "[address_2]", contents_array(3))
        email_body = Replace(email_body, "[address_3]", contents_array(4))
        email_body = Replace(email_body, "[address_4]", contents_array(5))
        email_body = Replace(email_body, "[postcode]", contents_array(6))
        email_body = Replace(email_body, "[country]", contents_array(7))
        email_body = Replace(email_body, "[email]", contents_array(8))
        email_body = Replace(email_body, "[telephone]", contents_array(9))
        email_body = Replace(email_body, "[opening_hours_monday]", contents_array(10))
        email_body = Replace(email_body, "[opening_hours_tuesday]", contents_array(11))
        email_body = Replace(email_body, "[opening_hours_wednesday]", contents_array(12))
        email_body = Replace(email_body, "[opening_hours_thursday]", contents_array(13))
        email_body = Replace(email_body, "[opening_hours_friday]", contents_array(14))
        email_body = Replace(email_body, "[opening_hours_saturday]", contents_array(15))
        email_body = Replace(email_body, "[opening_hours_sunday]", contents_array(16))
        email_body = Replace(email_body, "[description]", contents_array(17))

        Me.email_body = email_body.ToString

        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' Element 0 is parsed as a number and element 1 is the text. For example, {"1", "Main St"}
    ''' gives &lt;span style="font-weight:600"&gt;Main St&lt;/span&gt; and {"0", "Main St"} gives
    ''' "Main St". A non-numeric flag makes CDbl throw. The text is not HTML-encoded.
    ''' </summary>
    Public Function get_styled_value(ByVal current_list_item As List(Of String)) As String

        Dim ret As String = String.Empty

        If CDbl(current_list_item(0)) = 1 Then
            ret = String.Format("<span style=""font-weight:600"">{0}</span>", current_list_item(1).ToString)
        Else
            ' Formatting with "{0}" yields the value unchanged.
            ret = String.Format("{0}", current_list_item(1).ToString)
        End If

        Return ret

    End Function

    ''' <summary>
    ''' The lookbehind and lookahead keep the tags themselves out of the match, and the comparison
    ''' ignores case. Without Singleline, "." stops at line breaks, so the opening and closing tags
    ''' must sit on one line. An opening tag with attributes does not match. The greedy ".*" means
    ''' two such elements on one line return everything from the first opening tag to the last
    ''' closing tag.
    ''' </summary>
    Public Function GetTagText(source As String, tag As String) As String
        ' For example, a source containing "<title>Password reset</title>" with tag "title" gives
        ' "Password reset". An empty element gives an empty string, not the fallback.
        Dim pattern As String = String.Format("(?<=<{0}>).*(?=</{0}>)", tag)
        Dim regex As New Regex(pattern, RegexOptions.IgnoreCase)

        If regex.IsMatch(source) Then
            ' Only the first match is returned.
            Return regex.Match(source).Value
        End If

        ' Fixed fallback subject, used only when no matching element is found.
        Return "Caltatra automated email"
    End Function


    ''' <summary>
    ''' Each row of dt_current_row_provided gives a tag_name, csv_column_value and
    ''' csv_column_number_zero_based. dt_validation_results rows carry the same column number with
    ''' an error_message. For example, a row with tag "postcode", value "AB1" and column 6, plus a
    ''' result row for column 6 saying "Invalid", turns [postcode] into "AB1" and [postcode_error]
    ''' into "Invalid".
    ''' </summary>
    Public Sub construct_email_body_auto_update_retailer_validation_error(ByVal email_path As String, ByVal dt_current_row_provided As DataTable, ByVal dt_validation_results As DataTable)

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)

        For Each current_row As DataRow In dt_current_row_provided.Rows

            ' Values are inserted without encoding. Template tags that have no row stay as literal
            ' text.
            email_body = Replace(email_body, "[" & current_row.Item("tag_name") & "]", current_row.Item("csv_column_value"))
            ' The column number is compared as a quoted literal in a DataTable.Select filter
            ' expression.
            Dim filter_criteria As String = "csv_column_number_zero_based='" & current_row.Item("csv_column_number_zero_based") & "'"
            Dim filtered_rows() As DataRow = dt_validation_results.Select(filter_criteria)

            ' When several results exist for one column, only the first returned row's message is
            ' shown.
            If filtered_rows.Count <> 0 Then
                email_body = Replace(email_body, "[" & current_row.Item("tag_name") & "_error]", filtered_rows(0).Item("error_message"))
            Else
                ' Clearing the placeholder keeps a literal [tag_error] out of the email when the
                ' column passed validation.
                email_body = Replace(email_body, "[" & current_row.Item("tag_name") & "_error]", "")
            End If

        Next

        Me.email_body = email_body.ToString
        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' Each row replaces [tag] with the incoming value and shows [original_tag] only when the value
    ''' changed. For example, an incoming "12 High St" against a stored "12 High St " is equal after
    ''' Trim, so the original is blanked; against "10 High St" it shows "10 High St".
    ''' </summary>
    Public Sub construct_email_body_auto_update_retailer_updated(ByVal email_path As String, ByVal dt_current_row_provided As DataTable)

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)

        For Each current_row As DataRow In dt_current_row_provided.Rows

            email_body = Replace(email_body, "[" & current_row.Item("tag_name") & "]", current_row.Item("csv_column_value"))

            ' ToString turns DBNull into an empty string, so a missing stored value compares as
            ' blank instead of throwing.
            If current_row.Item("csv_column_value").ToString.Trim <> current_row.Item("database_original_value").ToString.Trim Then
                email_body = Replace(email_body, "[original_" & current_row.Item("tag_name") & "]", current_row.Item("database_original_value"))
            Else
                email_body = Replace(email_body, "[original_" & current_row.Item("tag_name") & "]", "")
            End If

        Next

        Me.email_body = email_body.ToString
        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' contents_array slots 0, 1, 3, 4 and 5 are read: sales area, first name, quarter start month,
    ''' quarter end month and year. The block between the repeat markers is copied once per row of
    ''' dt_ranked_results.
    ''' </summary>
    Public Sub construct_email_body_asm_retailer_search_report(ByVal email_path As String, ByVal contents_array As String(), ByVal dt_ranked_results As DataTable)

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        ' Line breaks are removed first because "." in the repeat pattern cannot cross them, so a
        ' block spread over several template lines would not match. Only the Environment.NewLine
        ' sequence is removed, so other line endings remain.
        email_body = email_body.Replace(Environment.NewLine, "")
        email_body = Replace(email_body, "[sales_area]", contents_array(0).ToString)
        email_body = Replace(email_body, "[first_name]", contents_array(1).ToString)
        email_body = Replace(email_body, "[qtr_start_month]", contents_array(3).ToString)
        email_body = Replace(email_body, "[qtr_end_month]", contents_array(4).ToString)
        email_body = Replace(email_body, "[qtr_year]", contents_array(5).ToString)

        Dim repeat_section As New System.Text.StringBuilder
        ' The lazy group captures the text between the first start marker and the nearest end
        ' marker, without the markers themselves.
        Dim regex As Regex = New Regex("<!-- repeat_start_1 -->(.*?)<!-- repeat_end_1 -->")
        ' When the markers are missing, the failed match gives an empty group, every row adds
        ' nothing, and the later Regex.Replace leaves the body unchanged.
        Dim master_repeat As String = regex.Match(email_body).Groups(1).ToString()

        ' Rows are appended in table order. For example, three ranked rows produce three filled
        ' copies of the block, one after another.
        For Each row As DataRow In dt_ranked_results.Rows
            Dim templateItem As New System.Text.StringBuilder
            templateItem.Append(master_repeat)
            ' StringBuilder.Replace changes every occurrence within this copy only, leaving
            ' master_repeat intact for the next row.
            templateItem.Replace("[account_number]", row("retailer_account_number"))

            ' A blank or whitespace-only trading name, including DBNull (which ToString makes
            ' empty), falls back to retailer_name.
            If row("retailer_trading_name").ToString.Trim.Length <> 0 Then
                templateItem.Replace("[trading_name]", row("retailer_trading_name"))
            Else
                templateItem.Replace("[trading_name]", row("retailer_name"))
            End If

            templateItem.Replace("[views]", row("view_count"))
            repeat_section.Append(templateItem.ToString())

        Next

        ' Replaces each marker-delimited block, markers included, with the concatenated rows. With
        ' several blocks, each one receives the same content.
        email_body = System.Text.RegularExpressions.Regex.Replace(email_body, "<!-- repeat_start_1 -->(.*?)<!-- repeat_end_1 -->", repeat_section.ToString)

        Me.email_body = email_body.ToString
        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' contents_array slots are 0 sales area, 1 first name, 2 month, 3 year and 4 target URL. Each
    ''' retailer in the collection fills one copy of the repeat block, using the same marker
    ''' technique as the search report.
    ''' </summary>
    Public Sub construct_email_body_asm_prospective_retailers_report(ByVal email_path As String, ByVal contents_array As String(), ByVal prospective_retailers As retailer_collection)

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        email_body = email_body.Replace(Environment.NewLine, "")
        email_body = Replace(email_body, "[sales_area]", contents_array(0).ToString)
        email_body = Replace(email_body, "[first_name]", contents_array(1).ToString)
        email_body = Replace(email_body, "[month]", contents_array(2).ToString)
        email_body = Replace(email_body, "[year]", contents_array(3).ToString)
        email_body = Replace(email_body, "[target_url]", contents_array(4).ToString)

        Dim repeat_section As New System.Text.StringBuilder
        Dim regex As Regex = New Regex("<!-- repeat_start_1 -->(.*?)<!-- repeat_end_1 -->")
        Dim master_repeat As String = regex.Match(email_body).Groups(1).ToString()

        For Each retailer_row As retailer In prospective_retailers

            Dim templateItem As New System.Text.StringBuilder
            templateItem.Append(master_repeat)
            templateItem.Replace("[trading_name]", retailer_row.screen_name)

            Dim address As String = String.Empty

            ' Trim is called directly on these properties, so each one must be a string rather
            ' than Nothing.
            If retailer_row.address_1.Trim.Length <> 0 Then
                address = address & retailer_row.address_1.Trim & "<br>"
            End If
            If retailer_row.address_2.Trim.Length <> 0 Then
                address = address & retailer_row.address_2.Trim & "<br>"
            End If
            If retailer_row.address_3.Trim.Length <> 0 Then
                address = address & retailer_row.address_3.Trim & "<br>"
            End If
            If retailer_row.address_4.Trim.Length <> 0 Then
                address = address & retailer_row.address_4.Trim & "<br>"
            End If
            If retailer_row.postcode.Trim.Length <> 0 Then
                address = address & retailer_row.postcode.Trim
            End If
            address = address.Trim
            If address.EndsWith("<br>") Then
                ' Four characters is the length of "<br>".
                address = address.Remove(address.Length - 4)
            End If
            templateItem.Replace("[address]", address)


            ' See if there is a user account
            Dim retailer_users As New user_base_collection
            ' The collection is filled by get_all_users_by_retailer_id for this retailer's ID,
            ' once per retailer inside the loop.
            retailer_users.get_all_users_by_retailer_id(retailer_row.ID)

            Dim contact_name As String = String.Empty
            ' Every linked account's screen name goes in without encoding, separated by <br>. A
            ' retailer with no accounts gets an empty contact cell.
            For Each uRow As user_base In retailer_users
                contact_name = contact_name & uRow.screen_name & "<br>"
            Next
            contact_name = contact_name.Trim
            If contact_name.EndsWith("<br>") Then
                contact_name = contact_name.Remove(contact_name.Length - 4)
            End If
            templateItem.Replace("[contact_name]", contact_name)
            ' See if there is a user account

            ' Product Family
            Dim product_family As String = String.Empty
            ' Each of the three family flags that equals shop_types.prospective adds its own label
            ' and <br>. When none match, the cell is empty.
            If retailer_row.sydavia_retailer = retailer.shop_types.prospective Then
                product_family = product_family & "Sydavia<br>"
            End If
            If retailer_row.km_retailer = retailer.shop_types.prospective Then
                product_family = product_family & "Kitchen Makers<br>"
            End If
            If retailer_row.oblavik_retailer = retailer.shop_types.prospective Then
                product_family = product_family & "OBLAVIK<br>"
            End If
            product_family = product_family.Trim
            If product_family.EndsWith("<br>") Then
                product_family = product_family.Remove(product_family.Length - 4)
            End If
            templateItem.Replace("[product_family]", product_family)
            ' Product Family

            repeat_section.Append(templateItem.ToString())
        Next

        ' Swaps the marker-delimited block for the built rows, as the search report does.
        email_body = System.Text.RegularExpressions.Regex.Replace(email_body, "<!-- repeat_start_1 -->(.*?)<!-- repeat_end_1 -->", repeat_section.ToString)

        Me.email_body = email_body.ToString
        Me.email_subject = GetTagText(email_body, "title")

    End Sub
    ''' <summary>
    ''' The date is formatted with the current culture's full weekday and month names. The day has
    ''' no leading zero and is followed by a literal "*", which is then replaced by the ordinal
    ''' suffix; for example, day 22 becomes "22nd". Attendee names are joined before encoding.
    ''' </summary>
    Public Sub construct_email_body_km_training_reservation_customer(ByVal email_path As String, target_km_registration As km_training_reservation)

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)

        Dim ordinal As String = GetOrdinalSuffix(DateAndTime.Day(target_km_registration.attend_date))
        ' "*" is not a date format specifier, so ToString copies it through unchanged as a marker
        ' for the suffix.
        Dim attend_date As String = CDate(target_km_registration.attend_date).ToString("dddd d* MMMM yyyy")
        attend_date = attend_date.Replace("*", ordinal)

        ' Non-blank names are joined with ", ", and blanks add no extra separator. For example,
        ' names "A", blank and "C" give "A, C", and a blank first name with "B" second gives "B".
        ' The names must not be Nothing, because Trim is called on them.
        Dim attendee_names As String = String.Empty

        ' Trim is used only to test for blankness; the name itself is appended untrimmed.
        If target_km_registration.attendee_name_1.Trim.Length <> 0 Then
            attendee_names = attendee_names & target_km_registration.attendee_name_1
        End If

        If target_km_registration.attendee_name_2.Trim.Length <> 0 Then
            If attendee_names.Trim.Length <> 0 Then
                attendee_names = attendee_names & ", "
            End If
            attendee_names = attendee_names & target_km_registration.attendee_name_2
        End If

        If target_km_registration.attendee_name_3.Trim.Length <> 0 Then
            If attendee_names.Trim.Length <> 0 Then
                attendee_names = attendee_names & ", "
            End If
            attendee_names = attendee_names & target_km_registration.attendee_name_3
        End If

        ' The date text is built here from a date value, so it is inserted without encoding.
        email_body = Replace(email_body, "[attend_date]", attend_date)
        email_body = Replace(email_body, "[retailer_name]", encode_text(target_km_registration.retailer_name))
        ' The joined list is encoded as a whole; the ", " separators are unaffected by HtmlEncode.
        email_body = Replace(email_body, "[attendee_names]", encode_text(attendee_names))
        email_body = Replace(email_body, "[contact_email]", encode_text(target_km_registration.contact_email))
        email_body = Replace(email_body, "[contact_telephone]", encode_text(target_km_registration.contact_telephone))

        Me.email_body = email_body.ToString
        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' Builds the date and attendee list exactly as the customer method does; only the template
    ''' file differs.
    ''' </summary>
    Public Sub construct_email_body_km_training_reservation_marketing(ByVal email_path As String, target_km_registration As km_training_reservation)

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)

        Dim ordinal As String = GetOrdinalSuffix(DateAndTime.Day(target_km_registration.attend_date))
        Dim attend_date As String = CDate(target_km_registration.attend_date).ToString("dddd d* MMMM yyyy")
        attend_date = attend_date.Replace("*", ordinal)

        Dim attendee_names As String = String.Empty

        If target_km_registration.attendee_name_1.Trim.Length <> 0 Then
            attendee_names = attendee_names & target_km_registration.attendee_name_1
        End If

        If target_km_registration.attendee_name_2.Trim.Length <> 0 Then
            If attendee_names.Trim.Length <> 0 Then
                attendee_names = attendee_names & ", "
            End If
            attendee_names = attendee_names & target_km_registration.attendee_name_2
        End If

        If target_km_registration.attendee_name_3.Trim.Length <> 0 Then
            If attendee_names.Trim.Length <> 0 Then
                attendee_names = attendee_names & ", "
            End If
            attendee_names = attendee_names & target_km_registration.attendee_name_3
        End If

        email_body = Replace(email_body, "[attend_date]", attend_date)
        email_body = Replace(email_body, "[retailer_name]", encode_text(target_km_registration.retailer_name))
        email_body = Replace(email_body, "[attendee_names]", encode_text(attendee_names))
        email_body = Replace(email_body, "[contact_email]", encode_text(target_km_registration.contact_email))
        email_body = Replace(email_body, "[contact_telephone]", encode_text(target_km_registration.contact_telephone))

        Me.email_body = email_body.ToString
        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' Event title, duration and terms are inserted as given, so they can contain markup. The
    ''' registration's company, account number, contact name and email are encoded.
    ''' </summary>
    Public Sub construct_email_body_company_event_registration_to_sydavia(ByVal email_path As String, ByVal target_company_event As company_event, ByVal target_company_event_registration As company_event_registration)

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        email_body = Replace(email_body, "[event_name]", target_company_event.event_title)
        email_body = Replace(email_body, "[event_period]", target_company_event.event_duration)
        email_body = Replace(email_body, "[retailer_name]", encode_text(target_company_event_registration.company_name))
        email_body = Replace(email_body, "[account_number]", encode_text(target_company_event_registration.account_number))
        email_body = Replace(email_body, "[contact_name]", encode_text(target_company_event_registration.primary_contact_name))
        email_body = Replace(email_body, "[email_address]", encode_text(target_company_event_registration.email_address))
        email_body = Replace(email_body, "[t_and_c]", target_company_event.t_and_c)
        Me.email_body = email_body.ToString
        Me.email_subject = GetTagText(email_body, "title")

    End Sub
    ''' <summary>
    ''' Same substitutions and encoding as the event registration method above, applied to a
    ''' different template.
    ''' </summary>
    Public Sub construct_email_body_company_event_registration_to_retailer(ByVal email_path As String, ByVal target_company_event As company_event, ByVal target_company_event_registration As company_event_registration)

        Dim email_body As String = String.Empty
        email_body = IO.File.ReadAllText(email_path)
        email_body = Replace(email_body, "[event_name]", target_company_event.event_title)
        email_body = Replace(email_body, "[event_period]", target_company_event.event_duration)
        email_body = Replace(email_body, "[retailer_name]", encode_text(target_company_event_registration.company_name))
        email_body = Replace(email_body, "[account_number]", encode_text(target_company_event_registration.account_number))
        email_body = Replace(email_body, "[contact_name]", encode_text(target_company_event_registration.primary_contact_name))
        email_body = Replace(email_body, "[email_address]", encode_text(target_company_event_registration.email_address))
        email_body = Replace(email_body, "[t_and_c]", target_company_event.t_and_c)
        Me.email_body = email_body.ToString
        Me.email_subject = GetTagText(email_body, "title")

    End Sub

    ''' <summary>
    ''' Converts characters such as &lt;, &gt; and &amp; into HTML entities. For example, "Smith
    ''' &amp; Co" becomes "Smith &amp;amp; Co", which keeps submitted text from adding markup to the
    ''' email.
    ''' </summary>
    Private Shared Function encode_text(ByVal value As String) As String
        Return HttpUtility.HtmlEncode(value)
    End Function

    ''' <summary>
    ''' Endings 11, 12 and 13 are tested before 1, 2 and 3, so 11, 12 and 13 get "th" instead of
    ''' "st", "nd" and "rd". For example, 1 gives "st", 22 gives "nd", 23 gives "rd", 13 gives "th"
    ''' and 30 gives "th". It is called here with the day of the month.
    ''' </summary>
    Private Shared Function GetOrdinalSuffix(num As Integer) As String
        Dim numStr As String = num.ToString()

        If numStr.EndsWith("11") Then
            Return "th"
        ElseIf numStr.EndsWith("12") Then
            Return "th"
        ElseIf numStr.EndsWith("13") Then
            Return "th"
        ElseIf numStr.EndsWith("1") Then
            Return "st"
        ElseIf numStr.EndsWith("2") Then
            Return "nd"
        ElseIf numStr.EndsWith("3") Then
            Return "rd"
        Else
            Return "th"
        End If
    End Function


End Class
