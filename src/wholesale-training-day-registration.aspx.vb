' Runs a registration page for a training day. On every Init it rebuilds one radio button per
' training date, disabling fully booked dates and adding a status image. On submit it checks the
' fields in order, saves a km_training_reservation and emails both the customer and the marketing
' team. Three placeholders switch between the form, the validation message and the confirmation.
' The ID pattern "p_{ID}" around "rb_{ID}" is what lets the click handler read back which date was
' chosen.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class _default2
    Inherits System.Web.UI.Page
    Protected Sub page_Init(sender As Object, e As EventArgs) Handles Me.Init

        ' On the first time through, hide both feedback panels
        If Not IsPostBack Then
            ' On first load only the form is shown. Postbacks keep whatever visibility the last
            ' click handler set.
            ph_validation_feedback.Visible = False
            ph_registration_feedback.Visible = False
            ph_registration_form.Visible = True

            reset_form()
        End If

        ' This runs outside the IsPostBack check because dynamic controls must exist before
        ' postback data is applied; otherwise the click handler would find no Checked radio
        ' button.
        construct_date_radiobuttons()

    End Sub

    Public Sub reset_form()
        tb_retailer_name.Text = String.Empty
        tb_attendee_name_1.Text = String.Empty
        tb_attendee_name_2.Text = String.Empty
        tb_attendee_name_3.Text = String.Empty
        tb_contact_email.Text = String.Empty
        tb_contact_telephone.Text = String.Empty
    End Sub

    Public Sub construct_date_radiobuttons()

        Dim kmt_dates As New km_training_date_collection
        kmt_dates.get_all_index_items()

        ' Clearing first keeps Init from adding a second set of buttons if it runs again on the
        ' same control tree.
        ph_radio_buttons.Controls.Clear()

        For Each kmt_date As km_training_date In kmt_dates

            Dim new_p As New HtmlControls.HtmlGenericControl("p")
            new_p.ID = String.Format("p_{0}", kmt_date.ID)

            Dim new_radio_button As New RadioButton
            ' A static client ID makes the rendered id equal "rb_{ID}", so the label's for
            ' attribute below points at the real input.
            new_radio_button.ClientIDMode = ClientIDMode.Static
            new_radio_button.ID = String.Format("rb_{0}", kmt_date.ID)

            ' A disabled button cannot be chosen in the browser. The submit handler still reloads
            ' the date and checks fully_booked again on its own.
            If kmt_date.fully_booked = 1 Then
                new_radio_button.Enabled = False
            Else
                new_radio_button.Enabled = True
            End If

            ' A shared GroupName makes the dates mutually exclusive, so at most one button is
            ' Checked.
            new_radio_button.GroupName = "rbg_dates"

            Dim new_label As New HtmlControls.HtmlGenericControl("label")

            Dim ordinal_suffix As String = GetOrdinalSuffix(Day(CDate(kmt_date.training_day_date)))
            ' "*" is not a date format specifier, so it passes through as a literal placeholder.
            ' For day 22 the text holds "22*", which the Replace turns into "22nd".
            Dim labelText As String = CType(kmt_date.training_day_date, Date).ToString("dddd d* MMMM yyyy")
            labelText = labelText.Replace("*", ordinal_suffix)

            new_label.InnerText = labelText
            new_label.Attributes.Add("for", new_radio_button.ID)

            new_p.Controls.Add(new_radio_button)
            new_p.Controls.Add(new_label)

            ' A fully booked date shows only the fully booked image, even if limited_availability
            ' is also 1.
            If kmt_date.fully_booked = 1 Then
                Dim new_fully_booked_image As New HtmlControls.HtmlGenericControl("img")
                new_fully_booked_image.Attributes.Add("alt", "Fully booked")
                new_fully_booked_image.Attributes.Add("style", "padding-left: 10px; vertical-align:middle")
                new_fully_booked_image.Attributes.Add("src", "images/fully-booked.png")
                new_p.Controls.Add(new_fully_booked_image)
            ElseIf kmt_date.limited_availability = 1 Then
                Dim new_limited_availability_image As New HtmlControls.HtmlGenericControl("img")
                new_limited_availability_image.Attributes.Add("alt", "Limited availability")
                new_limited_availability_image.Attributes.Add("style", "padding-left: 10px; vertical-align:middle")
                new_limited_availability_image.Attributes.Add("src", "images/limited-availability.png")
                new_p.Controls.Add(new_limited_availability_image)
            End If

            ph_radio_buttons.Controls.Add(new_p)

        Next

    End Sub

    ''' <summary>
    ''' Builds the suffix from the number's text. The 11, 12 and 13 checks come before the 1, 2 and
    ''' 3 checks, so 11 gives "th", 21 gives "st", 12 gives "th" and 23 gives "rd".
    ''' </summary>
    Private Shared Function GetOrdinalSuffix(ByVal num As Integer) As String

        Dim number As String = num.ToString()

        If (number.EndsWith("11")) Then
            Return "th"
        End If

        If (number.EndsWith("12")) Then
            Return "th"
        End If

        If (number.EndsWith("13")) Then
            Return "th"
        End If

        If (number.EndsWith("1")) Then
            Return "st"
        End If

        If (number.EndsWith("2")) Then
            Return "nd"
        End If

        If (number.EndsWith("3")) Then
            Return "rd"
        End If

        Return "th"

    End Function

    Private Sub btn_submit_Click(sender As Object, e As EventArgs) Handles btn_submit.Click

        ' Each check below runs only while no earlier check has failed, so the first failure ends
        ' validation. No check records which field failed.
        Dim validation_failure As Boolean = False
        Dim chosen_kmt_date_id As String = String.Empty

        ' Retailer name mandatory
        If Not validation_failure Then
            If tb_retailer_name.Text.Trim.Length = 0 Then
                validation_failure = True
            End If
        End If

        ' At least one attendee name mandatory
        If Not validation_failure Then
            ' And evaluates all three tests. Validation fails only when every attendee box is
            ' blank after trimming.
            If tb_attendee_name_1.Text.Trim.Length = 0 And tb_attendee_name_2.Text.Trim.Length = 0 And tb_attendee_name_3.Text.Trim.Length = 0 Then
                validation_failure = True
            End If
        End If

        ' Contact email mandatory
        If Not validation_failure Then
            If tb_contact_email.Text.Trim.Length = 0 Then
                validation_failure = True
            End If
        End If

        ' Contact telephone mandatory
        If Not validation_failure Then
            If tb_contact_telephone.Text.Trim.Length = 0 Then
                validation_failure = True
            End If
        End If

        ' Has a date option been selected from the radio buttons?
        If Not validation_failure Then
            ' Every child of ph_radio_buttons is one of the "p" elements added in
            ' construct_date_radiobuttons. The date ID is the text after the underscore in
            ' "p_{ID}", and it is used to find the matching "rb_{ID}".
            For Each hgc As HtmlControls.HtmlGenericControl In ph_radio_buttons.Controls
                Dim radio_button As RadioButton = CType(hgc.FindControl(String.Format("rb_{0}", hgc.ID.Split("_"c)(1))), RadioButton)
                If radio_button.Checked Then
                    chosen_kmt_date_id = radio_button.ID.Split("_"c)(1)
                    Exit For
                End If
            Next
            If chosen_kmt_date_id.Trim.Length = 0 Then
                validation_failure = True
            ElseIf (New km_training_date(CInt(chosen_kmt_date_id))).fully_booked = 1 Then
                validation_failure = True
            End If
        End If

        ' On this occasion the data has passed validation - insert a new record into km_training_reservations
        If Not validation_failure Then

            ' The date is reloaded by ID and its date value is copied onto the reservation. The
            ' fully booked flag was checked again during validation above.
            Dim chosen_date As New km_training_date(CInt(chosen_kmt_date_id))

            Dim kmt_reservation As New km_training_reservation
            With kmt_reservation
                .active = 1
                .attend_date = chosen_date.training_day_date
                .retailer_name = tb_retailer_name.Text.Trim
                .attendee_name_1 = tb_attendee_name_1.Text.Trim
                .attendee_name_2 = tb_attendee_name_2.Text.Trim
                .attendee_name_3 = tb_attendee_name_3.Text.Trim
                .contact_email = tb_contact_email.Text.Trim
                .contact_telephone = tb_contact_telephone.Text.Trim
            End With

            ' The current time is stored as text in the server's current culture format.
            kmt_reservation.submission_timestamp = Now.ToString
            kmt_reservation.Save()

            ' Send confirmation email to customer
            Dim customer_confirmation_email As New emailer
            ' Server.MapPath turns the site-relative template path into a physical file path for
            ' the emailer.
            customer_confirmation_email.construct_email_body_km_training_reservation_customer(Server.MapPath("/kitchen-makers-training-day/email-templates/registration-confirmation.html"), kmt_reservation)
            customer_confirmation_email.recipients = tb_contact_email.Text.Trim
            customer_confirmation_email.send_email(0)

            ' Send details of the reservation to the marketing team
            Dim reservation_marketing_email As New emailer
            reservation_marketing_email.construct_email_body_km_training_reservation_marketing(Server.MapPath("/kitchen-makers-training-day/email-templates/registration.html"), kmt_reservation)
            reservation_marketing_email.recipients = "marketing@company.example"
            reservation_marketing_email.send_email(0)

            ' The form is cleared only on success. After a validation failure, the entered text
            ' stays in the boxes so the user can correct it.
            reset_form()
            ph_validation_feedback.Visible = False
            ph_registration_feedback.Visible = True
            ph_registration_form.Visible = False

        Else

            ' Only the generic validation panel is shown. The date buttons rebuilt in Init keep
            ' the posted selection.
            ph_validation_feedback.Visible = True
            ph_registration_feedback.Visible = False
            ph_registration_form.Visible = True

        End If

    End Sub

End Class
