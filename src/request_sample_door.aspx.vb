' Builds a sample door request page from the database and emails the request on submit. On every
' load, including postbacks, set_page_content rebuilds one block per active range, each with an
' image, codes, a quantity box and a hidden description for every sample door product. It records
' each block's ID suffix in list_textbox_ids, so dynamic controls get their posted values back
' before the click handler reads them. btn_submit_Click uses those suffixes to find non-blank
' quantities and emails them with the contact fields. Only when the send succeeds does it save the
' request and show the confirmation panel; otherwise it forces a validation error and reveals an
' error popup.
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class request_sample_door
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page instances do not survive between requests, so this list is refilled by set_page_content
    ''' on every load and is empty until that runs.
    ''' </summary>
    Dim list_textbox_ids As New List(Of String)

    ''' <summary>
    ''' Panel visibility and form clearing happen only on the first request so typed contact details
    ''' survive a postback, while set_page_content runs every time because dynamic controls must
    ''' exist again before events fire.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then
            ph_no_samples_available.Visible = False
            ph_registration_form.Visible = False
            ph_registration_form_confirmation.Visible = False
            clear_form()
        End If

        ' This must run during Load, before btn_submit_Click, or FindControl there finds no
        ' quantity box and reading its Text fails.
        set_page_content()

    End Sub

    Sub set_page_content()

        Dim list_ranges As New range_collection
        list_ranges.get_current_active_ranges_with_sample_door_products()

        ' With no ranges nothing is built, so list_textbox_ids stays empty and a submit would only
        ' report that no quantities were given.
        If list_ranges.Count = 0 Then
            ph_no_samples_available.Visible = True
            ph_registration_form.Visible = False
            ph_registration_form_confirmation.Visible = False
            Exit Sub
        End If

        ph_no_samples_available.Visible = False
        ph_registration_form.Visible = True
        ph_registration_form_confirmation.Visible = False

        For Each range_object As range In list_ranges

            Dim div_range As New HtmlControls.HtmlGenericControl("div")
            ' Every generated ID is derived from database IDs, so the same tree with the same IDs
            ' is rebuilt on postback and posted values map back to the right boxes.
            div_range.ID = String.Format("div_sample_range_container_{0}", range_object.ID)
            div_range.Attributes.Add("class", "sample_range_container")

            ph_sample_ranges_and_products.Controls.Add(div_range)

            Dim lit_header As New Literal
            lit_header.ID = String.Format("lit_range_header_{0}", range_object.ID)
            lit_header.Text = String.Format("<h2>{0}</h2>", range_object.range_name)
            div_range.Controls.Add(lit_header)

            Dim div_finishes As New HtmlControls.HtmlGenericControl("div")
            div_finishes.ID = String.Format("div_sample_finishes_{0}", range_object.ID)
            div_finishes.Attributes.Add("class", "sample_finishes")

            Dim list_products As New product_collection
            list_products.get_all_sample_door_products_by_range_id(range_object.ID)

            For Each product As product In list_products

                Dim div_finish As New HtmlControls.HtmlGenericControl("div")
                div_finish.ID = String.Format("div_sample_finish_{0}_{1}", range_object.ID, product.ID)
                div_finish.Attributes.Add("class", "sample_finish_container")

                div_finishes.Controls.Add(div_finish)

                ' image
                Dim sample_door_image_url As String = String.Empty
                Dim img_product_image As New Image
                Dim sample_door_filename As String = product.sample_door_image_filename.Trim

                sample_door_image_url = String.Format("https://images.example/uploads/thumbnails/{0}.jpg", sample_door_filename)

                img_product_image.ImageUrl = sample_door_image_url
                div_finish.Controls.Add(img_product_image)

                ' range_code - finish_code
                Dim p_range_finish_code As New HtmlControls.HtmlGenericControl("p")
                p_range_finish_code.ID = String.Format("p_range_code_finish_code_{0}_{1}_{2}_{3}", range_object.ID, product.ID, product.finish_id, product.finish_type_id)
                p_range_finish_code.InnerText = String.Format("{0}-{1}", range_object.range_code, product.finish_code)
                div_finish.Controls.Add(p_range_finish_code)

                ' finish_type_finish
                Dim p_finish_type_finish As New HtmlControls.HtmlGenericControl("p")
                p_finish_type_finish.ID = String.Format("p_finish_type_finish_{0}_{1}_{2}_{3}", range_object.ID, product.ID, product.finish_id, product.finish_type_id)
                p_finish_type_finish.InnerText = String.Format("{0} {1}", product.finish_type_name, product.finish_name)
                div_finish.Controls.Add(p_finish_type_finish)

                ' quantity
                Dim p_quantity As New HtmlControls.HtmlGenericControl("p")
                p_quantity.ID = String.Format("p_quantity_{0}_{1}_{2}_{3}", range_object.ID, product.ID, product.finish_id, product.finish_type_id)
                p_quantity.InnerHtml = "Quantity<br>"
                div_finish.Controls.Add(p_quantity)

                Dim tb_quantity As New TextBox
                ' For range 3, product 12, finish 5 and finish type 2 this gives
                ' tbQuantity_3_12_5_2, and the hidden field becomes hfProductInfo_3_12_5_2.
                ' btn_submit_Click rebuilds both names from the suffix stored below, so the three
                ' formats must change together.
                tb_quantity.ID = String.Format("tbQuantity_{0}_{1}_{2}_{3}", range_object.ID, product.ID, product.finish_id, product.finish_type_id)
                tb_quantity.CssClass = "ultra_narrow"
                tb_quantity.Text = String.Empty
                p_quantity.Controls.Add(tb_quantity)

                ' hidden field used to save product details


                Dim hf_product_info As New HiddenField
                hf_product_info.ID = String.Format("hfProductInfo_{0}_{1}_{2}_{3}", range_object.ID, product.ID, product.finish_id, product.finish_type_id)
                ' Holds the readable product line for the email, for example range code AB, finish
                ' code 01, then range name, finish type name and finish name, giving "AB-01 name
                ' type finish".
                hf_product_info.Value = String.Format("{0}-{1} {2} {3} {4}", range_object.range_code, product.finish_code, range_object.range_name, product.finish_type_name, product.finish_name)
                div_finish.Controls.Add(hf_product_info)

                list_textbox_ids.Add(String.Format("{0}_{1}_{2}_{3}", range_object.ID, product.ID, product.finish_id, product.finish_type_id))

            Next

            div_range.Controls.Add(div_finishes)

        Next

    End Sub

    Sub clear_form()
        tb_account_number.Text = String.Empty
        tb_company_name.Text = String.Empty
        tb_contact_name.Text = String.Empty
        tb_email_address.Text = String.Empty
        tb_telephone.Text = String.Empty
    End Sub

    Private Sub btn_submit_Click(sender As Object, e As EventArgs) Handles btn_submit.Click

        If Me.Page.IsValid Then

            Dim sb_html_products_requested As New Text.StringBuilder
            Dim sb_text_products_requested As New Text.StringBuilder

            ' get product details
            For Each textbox_id In list_textbox_ids

                ' Blank quantities are skipped; any other text, numeric or not, is passed on
                ' exactly as typed after trimming.
                Dim tb_quantity As TextBox = DirectCast(Me.ph_sample_ranges_and_products.FindControl(String.Format("tbQuantity_{0}", textbox_id)), TextBox)
                If tb_quantity.Text.Trim.Length = 0 Then
                    Continue For
                End If
                Dim hf_product_info As HiddenField = DirectCast(Me.ph_sample_ranges_and_products.FindControl(String.Format("hfProductInfo_{0}", textbox_id)), HiddenField)

                ' The HTML list encodes the user's quantity and the description for the email
                ' body. The plain-text list, stored with the request, is not encoded and ends each
                ' entry with ". ".
                sb_html_products_requested.Append(String.Format("<p>{0} x {1}</p>", Server.HtmlEncode(tb_quantity.Text.Trim), Server.HtmlEncode(hf_product_info.Value.ToString.Trim)))
                sb_text_products_requested.Append(String.Format("{0} x {1}. ", tb_quantity.Text.Trim, hf_product_info.Value.ToString.Trim))

            Next

            ' If every box was blank, both lists get a placeholder, so neither the email nor the
            ' stored record has an empty samples section.
            If sb_html_products_requested.ToString.Length = 0 Then
                sb_html_products_requested.Append("<p>No quantities provided</p>")
                sb_text_products_requested.Append("No quantities provided.")
            End If

            ' email requests
            Dim email_values(5) As String

            ' The array has six slots, 0 to 5: the five trimmed contact fields, then the HTML
            ' product list. All of them go to construct_email_body_sample_door_request with the
            ' template path.
            email_values(0) = tb_company_name.Text.Trim
            email_values(1) = tb_account_number.Text.Trim
            email_values(2) = tb_contact_name.Text.Trim
            email_values(3) = tb_email_address.Text.Trim
            email_values(4) = tb_telephone.Text.Trim
            email_values(5) = sb_html_products_requested.ToString

            Dim mailer As New emailer

            mailer.construct_email_body_sample_door_request(Server.MapPath("/email_templates/request_sample_door.html"), email_values)
            mailer.recipients = "sales@doors.example"

            ' store request in db
            If mailer.send_email(0) Then

                ' The request is stored only after send_email returns True, so a failed send
                ' leaves no database record. The date is saved as local time formatted to text,
                ' not as a date value.
                Dim sample_door_request = New sample_door_request With {
                   .active = 1,
                   .company_name = tb_company_name.Text.Trim,
                   .account_number = tb_account_number.Text.Trim,
                   .contact_name = tb_contact_name.Text.Trim,
                   .email = tb_email_address.Text.Trim,
                   .telephone = tb_telephone.Text.Trim,
                   .samples = sb_text_products_requested.ToString.Trim,
                   .request_date = Now.ToString("yyyy-MM-dd HH:mm:ss")
                }

                sample_door_request.Save()

                ' show feedback
                clear_form()
                ph_no_samples_available.Visible = False
                ph_registration_form.Visible = False
                ph_registration_form_confirmation.Visible = True

            Else

                ' Adding a validator that is already invalid makes the page invalid and shows this
                ' message for form_group. The form stays visible with its entries, so the user can
                ' retry.
                Dim custom_validator As New CustomValidator
                custom_validator.IsValid = False
                custom_validator.ErrorMessage = "We cannot submit your request at this time."
                custom_validator.ValidationGroup = "form_group"

                Me.Page.Validators.Add(custom_validator)

                Dim str_javascript As Text.StringBuilder = New Text.StringBuilder
                str_javascript.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")

                ' Registered through ScriptManager against pnl_form so it also runs after partial
                ' postbacks. The "show_error" key keeps it from being added twice, and True makes
                ' the framework wrap it in script tags.
                ScriptManager.RegisterStartupScript(pnl_form, pnl_form.GetType(), "show_error", str_javascript.ToString(), True)
                ph_no_samples_available.Visible = False
                ph_registration_form.Visible = True
                ph_registration_form_confirmation.Visible = False

            End If

        End If

    End Sub

End Class
