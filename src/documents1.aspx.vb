' Lists published documents as preview tiles that link to their PDFs, and hosts a printed-brochure
' request form on the same page. On the first request the form panel is shown and the repeater is
' bound, and each bound row gets its PDF link, a preview or fallback background image and its
' title. Submitting a valid form runs two bot checks: the hidden field must be blank and a
' validation cookie must be present. Passing both emails the request to the fulfilment recipients
' and switches to a confirmation panel. A spam verdict instead emails a diagnostic copy to a test
' recipient, and either spam or a failed send shows an error popup.
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports System.Web
Imports System.IO

Public Class documents1
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Panel visibility and the list are set only on the first request; postbacks rely on view
        ' state and on the submit handler to switch panels.
        If Not (IsPostBack) Then
            ph_brochure_form.Visible = True
            ph_brochure_form_confirmation.Visible = False
            ph_brochure_form_confirmation_find_retailer_link.Visible = False
            populate_literature()
        End If

        ' always set the Focus to the list box to Prevent browser form auto-fill
        lst_title.Focus()

    End Sub

    ''' <summary>
    ''' The collection object itself is bound, so each row's DataItem is a document, which
    ''' rpt_literature_ItemDataBound casts back.
    ''' </summary>
    Public Sub populate_literature()
        ' populate unordered list of all the documents for this site
        ' with a link to the PDF and the title of the document as text
        ' get a list of active documents (not deleted and publish date has passed)
        ' then pass the whole collection &
        ' grab the items from the control in the ItemDataBound event
        Dim document_list As New document_collection
        ' populate the collection of all active documents
        document_list.get_active_documents_by_site_name("sydavia")
        ' The repeater keeps this reference as its DataSource, so the ItemDataBound handler can
        ' reread and count it during binding.
        rpt_literature.DataSource = document_list
        rpt_literature.DataBind()

    End Sub

    ''' <summary>
    ''' Raised once for each row the repeater creates, footer included; the source is recounted on
    ''' every call, so an empty list is still detected when only the footer row exists.
    ''' </summary>
    Private Sub rpt_literature_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_literature.ItemDataBound

        ' Get count of datasource
        Dim ds = CType(rpt_literature.DataSource, IEnumerable)
        ' Cast(Of Object) lets LINQ Count run over the non-generic IEnumerable; three documents
        ' give 3 and take the Else branch.
        Dim ds_count = ds.Cast(Of Object)().Count
        ' if no records then show Empty message in footer
        If ds_count = 0 Then
            ' With no data there are no item rows, so the footer is the only row where the empty
            ' message can be revealed.
            If e.Item.ItemType = ListItemType.Footer Then

                Dim lit_message As Label = DirectCast(e.Item.FindControl("lbl_literature_empty"), Label)
                lit_message.Visible = True
            End If
        Else
            ' Header, footer and separator rows carry no document, so only item and alternating
            ' rows are filled.
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

                Dim document_item As document = CType(e.Item.DataItem, document)
                ' set link button url & text
                Dim document_image_button As HyperLink = DirectCast(e.Item.FindControl("hyp_square"), HyperLink)
                ' The PDF is addressed by document ID alone, so ID 42 links to
                ' ~/uploads/documents/pdf/42.pdf.
                document_image_button.NavigateUrl = String.Format("~/uploads/documents/pdf/{0}.pdf", document_item.ID)

                ' set div_container background image if file exists
                Dim container_div As HtmlGenericControl = e.Item.FindControl("div_image_container")
                ' path to preview image
                Dim preview_image_path As String = String.Format("/uploads/documents/preview_image/{0}.jpg", document_item.ID)
                ' Fallback used when no JPEG preview exists for the ID.
                Dim default_image_path As String = "/uploads/documents/preview_image/acrobat-icon.png"

                ' The check runs against the physical file on disk, while the style below uses the
                ' site-relative URL of the same file.
                If File.Exists(String.Format(Server.MapPath("~/uploads/documents/preview_image/{0}.jpg"), document_item.ID)) Then
                    container_div.Style.Add("background-image", String.Format("url('{0}')", preview_image_path))
                Else
                    ' show default image 'acrobat-icon '
                    container_div.Style.Add("background-image", String.Format("url('{0}')", default_image_path))

                End If
                ' set background-size to 65%
                container_div.Style.Add("background-size", "65%")

                ' The visible caption is the document title.
                Dim image_title As Label = DirectCast(e.Item.FindControl("lbl_image_title"), Label)
                image_title.Text = document_item.title

            End If


        End If

    End Sub

    Private Sub btn_submit_Click(sender As Object, e As EventArgs) Handles btn_submit.Click

        ' Nothing is checked or sent unless every page validator has passed.
        If Me.Page.IsValid Then

            Dim spam_detected As Boolean = False
            Dim is_hidden_field_complete As Boolean = False
            Dim cookie_exists As Boolean = False
            Dim form_complete As Boolean = False

            ' bot trap - checks that hidden_field is blank
            If hf_literature.Value.Trim.Length = 0 Then
                is_hidden_field_complete = True
            End If

            ' does a valid cookie exist?
            cookie_exists = find_cookie()

            ' Either failed check is enough; a blank hidden field with no cookie still sets
            ' spam_detected.
            If is_hidden_field_complete = False Or cookie_exists = False Then
                spam_detected = True
            End If

            If spam_detected = False Then


                Dim subscribe_to_future_informatiom As String = "* They have agreed to receiving further information via email or post *"
                ' A ticked cb_info is reported as an opt-out, and an unticked one as agreement.
                If cb_info.Checked Then
                    subscribe_to_future_informatiom = "* They have opted out of further information via email or post *"
                End If

                Dim email_address As String = tb_email_address.Text.Trim
                If email_address.Length = 0 Then
                    email_address = "Not given"
                End If

                Dim name As String = String.Empty
                ' Length is used as a Boolean, so any non-zero length counts as True; a blank
                ' first name leaves just the last name with no leading space.
                If tb_first_name.Text.Trim.Length Then
                    name = tb_first_name.Text.Trim & " "
                End If

                name = name & tb_last_name.Text.Trim

                Dim address As String = String.Empty

                ' Each part is HTML-encoded before being joined with <br> tags for the HTML email.
                ' Blank optional lines (address 2, address 3, county) are skipped, giving for
                ' example "1 High St<br>Town<br>AB1 2CD".
                address = address & HttpUtility.HtmlEncode(tb_address_1.Text.Trim)
                If tb_address_2.Text.Trim.Length Then
                    address = address & "<br>" & HttpUtility.HtmlEncode(tb_address_2.Text.Trim)
                End If

                If tb_address_3.Text.Trim.Length Then
                    address = address & "<br>" & HttpUtility.HtmlEncode(tb_address_3.Text.Trim)
                End If

                address = address & "<br>" & HttpUtility.HtmlEncode(tb_city_town.Text.Trim)

                If tb_county.Text.Trim.Length Then
                    address = address & "<br>" & HttpUtility.HtmlEncode(tb_county.Text.Trim)
                End If

                address = address & "<br>" & HttpUtility.HtmlEncode(tb_postcode.Text.Trim)


                ' The six entries are passed by position: message line, title, name, email,
                ' address, then the consent line.
                Dim m_substitutions() As String = {"The person below has requested a copy of the Sydavia brochure from the Sydavia website.", _
                lst_title.SelectedValue.ToString.Trim, _
                name, _
                email_address, _
                address, _
                subscribe_to_future_informatiom}

                Dim new_email As New emailer
                new_email.construct_email_body_request_printed_brochure(Server.MapPath("/email_templates/request_printed_brochure.html"), m_substitutions)

                new_email.recipients = "marketing@company.example,orders@fulfilment.example"

                ' Only a True result from send_email counts as completion; False leaves
                ' form_complete False and leads to the error path below.
                If new_email.send_email(0) Then


                    form_complete = True

                    ' The retailer link is offered only when a postcode was entered. The postcode
                    ' is kept in CommandArgument because the textbox is cleared just below.
                    If tb_postcode.Text.Trim.Length Then
                        lb_nearest_retailer.CommandArgument = tb_postcode.Text.Trim
                        ph_brochure_form_confirmation_find_retailer_link.Visible = True
                    End If

                    ' The inputs are reset so the form is empty if it is shown again.
                    lst_title.ClearSelection()
                    lst_title.SelectedIndex = 0
                    tb_address_1.Text = String.Empty
                    tb_address_2.Text = String.Empty
                    tb_address_3.Text = String.Empty
                    tb_city_town.Text = String.Empty
                    tb_county.Text = String.Empty
                    tb_email_address.Text = String.Empty
                    tb_first_name.Text = String.Empty
                    tb_last_name.Text = String.Empty
                    tb_postcode.Text = String.Empty
                    cb_info.Checked = False
                    ph_brochure_form.Visible = False
                    ph_brochure_form_confirmation.Visible = True

                End If

            End If

            ' Reached either for spam or for a clean submission whose send failed; clean input
            ' with send_email returning False still shows the error.
            If (spam_detected = False And form_complete = False) Or spam_detected = True Then

                ' send a message to test dept if spam was detected
                If spam_detected = True Then

                    ' The diagnostic message names each check that failed, so both reasons appear
                    ' when both checks fail.
                    Dim spam_form_message As String = String.Empty
                    spam_form_message = "Spam detected from the Sydavia brochure form on the Sydavia website."

                    If is_hidden_field_complete = False Then
                        spam_form_message = spam_form_message & " Hidden field was completed."
                    End If

                    If cookie_exists = False Then
                        spam_form_message = spam_form_message & " Form validation cookie could not found."
                    End If


                    Dim subscribe_to_future_informatiom As String = "* They have agreed to receiving further information via email or post *"
                    If cb_info.Checked Then
                        subscribe_to_future_informatiom = "* They have opted out of further information via email or post *"
                    End If

                    Dim email_address As String = tb_email_address.Text.Trim
                    If email_address.Length = 0 Then
                        email_address = "Not given"
                    End If

                    Dim name As String = String.Empty
                    If tb_first_name.Text.Trim.Length Then
                        name = tb_first_name.Text.Trim & " "
                    End If

                    name = name & tb_last_name.Text.Trim

                    Dim address As String = String.Empty

                    address = address & tb_address_1.Text.Trim
                    If tb_address_2.Text.Trim.Length Then
                        address = address & "<br>" & tb_address_2.Text.Trim
                    End If

                    If tb_address_3.Text.Trim.Length Then
                        address = address & "<br>" & tb_address_3.Text.Trim
                    End If

                    address = address & "<br>" & tb_city_town.Text.Trim

                    If tb_county.Text.Trim.Length Then
                        address = address & "<br>" & tb_county.Text.Trim
                    End If

                    address = address & "<br>" & tb_postcode.Text.Trim


                    Dim m_substitutions() As String = {spam_form_message, _
                    lst_title.SelectedValue.ToString.Trim, _
                    name, _
                    email_address, _
                    address, _
                    subscribe_to_future_informatiom}

                    Dim new_email As New emailer
                    new_email.construct_email_body_request_printed_brochure(Server.MapPath("/email_templates/request_printed_brochure.html"), m_substitutions)

                    ' Spam reports go to a separate recipient. The send result is ignored, so the
                    ' visitor sees the same error whether or not this report goes out.
                    new_email.recipients = "test@developer.example"

                    new_email.send_email(0)


                End If

                ' send message back to form - we cannot submit your request at this time.
                Dim error_message As New CustomValidator
                ' A failed CustomValidator added at runtime makes the page invalid and shows the
                ' message with the validation output for form_group.
                error_message.IsValid = False
                error_message.ErrorMessage = "We cannot submit your request at this time."
                error_message.ValidationGroup = "form_group"
                Page.Validators.Add(error_message)

                ' show the popup error message
                Dim jscript As StringBuilder = New StringBuilder()
                jscript.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
                ' The startup script runs after the response loads and makes the error popup
                ' visible.
                ScriptManager.RegisterStartupScript(pnl_form, pnl_form.GetType, "show_error", jscript.ToString(), True)
                ph_brochure_form.Visible = True
                ph_brochure_form_confirmation.Visible = False
                ' The form stays visible so the visitor can try again, and the confirmation panels
                ' are hidden.
                ph_brochure_form_confirmation_find_retailer_link.Visible = False

            End If

        End If

    End Sub

    ''' <summary>
    ''' Only the cookie's presence is checked; its value is not examined.
    ''' </summary>
    Private Function find_cookie() As Boolean

        Dim result As Boolean = False

        If (Request.Cookies("sydavia_browser_validation") IsNot Nothing) Then
            result = True
        End If

        Return result

    End Function

    Private Sub lb_nearest_retailer_Click(sender As Object, e As EventArgs) Handles lb_nearest_retailer.Click


        ' store postcode in session
        Dim new_postcode As LinkButton = CType(sender, LinkButton)
        ' The postcode comes from the CommandArgument set at submit time, not from the textbox,
        ' which was already cleared.
        Dim postcode As String = new_postcode.CommandArgument.ToString.Trim
        ' store in Session (farsearch page load routine reads & deletes it then redirect)
        Session("far_search_term") = postcode
        ' redirect to the retailer finder, which searches for the postcode
        Response.Redirect("~/find-a-retailer")


    End Sub
End Class
