' Web page that takes an online account request and emails it, built from an HTML template, to a
' fixed accounts mailbox. If that send succeeds, it emails the customer a confirmation and
' replaces the form with a confirmation panel. If it fails, an error label and a client-side popup
' appear and the form stays visible. The first load clears every field and shows the form. One
' emailer instance and one data array serve both sends, so the body and subject are cleared
' between them.
Imports System.Web.UI

Public Class online_account_request
    Inherits System.Web.UI.Page

    Dim form_error As Boolean
    ''' <summary>
    ''' Set to True only when the first send throws, and it decides whether the confirmation email
    ''' and panel swap happen.
    ''' </summary>
    Dim email_error As Boolean


    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        If (Not IsPostBack) Then
            reset_form()

            email_error = False
            lbl_email_send_error_message.Visible = False

            ph_online_request_form.Visible = True
            ph_confirmation.Visible = False
        End If

    End Sub

    Private Sub btn_submit_Click(sender As Object, e As EventArgs) Handles btn_submit.Click

        email_error = False
        lbl_email_send_error_message.Visible = False

        Dim emlHelper As New emailer

        ' Five elements, indexes 0 to 4, passed in this same order to both template builders.
        Dim email_data(4) As String

        email_data(0) = tb_company_name.Text.Trim
        email_data(1) = tb_account_number.Text.Trim
        email_data(2) = tb_contact_name.Text.Trim
        email_data(3) = tb_email.Text.Trim
        email_data(4) = tb_telephone.Text.Trim

        emlHelper.construct_email_body_online_account_request(Server.MapPath("/email_templates/online_account_request.html"), email_data)

        emlHelper.recipients = "accounts@supplier.example"
        Try
            emlHelper.send_email(0)
        Catch ex As Exception
            email_error = True
            lbl_email_send_error_message.Visible = True

            Dim sb As New System.Text.StringBuilder
            sb.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ' Registering through the update panel lets the popup script run after a partial
            ' postback as well as a full page load.
            ScriptManager.RegisterStartupScript(up_online_account_request, up_online_account_request.GetType, "show_error", sb.ToString, True)
            ph_online_request_form.Visible = True
            ph_confirmation.Visible = False
        End Try

        If Not email_error Then
            'email the customer saying the request has been logged
            emlHelper.email_body = String.Empty
            emlHelper.email_subject = String.Empty
            emlHelper.construct_email_body_online_account_request_confirmation(Server.MapPath("/email_templates/online_account_request_confirmation.html"), email_data)
            ' The customer's own trimmed address receives the confirmation, so a bad address fails
            ' silently here.
            emlHelper.recipients = tb_email.Text.Trim
            Try

                emlHelper.send_email(0)
            Catch ex As Exception
                'nothing to do in the event of an error because there is nothing the customer can do
            End Try

            ph_online_request_form.Visible = False
            ph_confirmation.Visible = True
        End If

    End Sub

    Sub reset_form()
        tb_account_number.Text = String.Empty
        tb_company_name.Text = String.Empty
        tb_contact_name.Text = String.Empty
        tb_email.Text = String.Empty
        tb_telephone.Text = String.Empty
    End Sub

End Class
