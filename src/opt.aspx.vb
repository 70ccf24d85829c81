''' <summary>
''' Records a contact's opt-in choice from a link. On the first GET it needs a non-blank UID and a v
''' of "1" or "2", loads the contact by UID, saves v with a timestamp, keeps the record key in
''' hf_rid and shows the panel for that choice, while an unknown UID redirects away. The opt-in
''' button posts back, reloads the contact by that key and records an opt in.
''' </summary>
Public Class _default4
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only on the first request, so a button postback never repeats the UID lookup or
        ' update.
        If IsPostBack = False Then
            Dim uid As String = Request.QueryString("UID")
            Dim v As String = Request.QueryString("v")

            ' Any other v, such as "3", or a blank UID skips everything and leaves both panels as
            ' the markup sets them.
            If ((uid IsNot Nothing AndAlso uid.Trim.Length <> 0) AndAlso ((v = "1") OrElse (v = "2"))) Then
                Dim o_external_sydavia_contact As New external_sydavia_contact
                o_external_sydavia_contact.get_external_sydavia_contact_by_UID(uid)

                ' A recordKey of 0 is how this code tells that no contact matched the UID.
                If (o_external_sydavia_contact.recordKey <> 0) Then

                    o_external_sydavia_contact.OptIn = v
                    ' The timestamp is stored as text in day-month-year order with a 24-hour time.
                    o_external_sydavia_contact.OptInDate = Now.ToString("dd-MM-yyyy HH:mm:ss")
                    o_external_sydavia_contact.update_OptIn()

                    hf_rid.Value = o_external_sydavia_contact.recordKey

                    Select Case v
                        Case "1"
                            pnl_opt_out_content.Visible = False
                            pnl_opt_in_content.Visible = True
                        Case "2"
                            pnl_opt_out_content.Visible = True
                            pnl_opt_in_content.Visible = False
                    End Select
                Else
                    Response.Redirect("https://www.sydavia.co.uk")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' v is fixed at 1 whatever the link said, so this always records an opt in, looking the
    ''' contact up by the key that the first load kept, since that load's update cleared the UID.
    ''' </summary>
    Private Sub btn_opt_in_Click(sender As Object, e As EventArgs) Handles btn_opt_in.Click
        Dim rid As String = hf_rid.Value.ToString.Trim
        Dim uid As String = Request.QueryString("UID")
        Dim v As String = 1
        ' The UID must still be in the query string, which the postback keeps because the form
        ' posts back to the same URL.
        If rid.Trim.Length <> 0 AndAlso uid IsNot Nothing AndAlso uid.Trim.Length <> 0 Then
            ' CLng throws if the hidden field holds non-numeric text.
            Dim o_external_sydavia_contact As New external_sydavia_contact(CLng(rid))

            If (o_external_sydavia_contact.recordKey = 0) Then
                Return
            End If

            o_external_sydavia_contact.OptIn = v
            o_external_sydavia_contact.OptInDate = Now.ToString("dd-MM-yyyy HH:mm:ss")
            o_external_sydavia_contact.update_OptIn()

            Select Case v
                Case "1"
                    pnl_opt_out_content.Visible = False
                    pnl_opt_in_content.Visible = True
                Case "2"
                    pnl_opt_out_content.Visible = True
                    pnl_opt_in_content.Visible = False
            End Select
        End If
    End Sub

End Class
