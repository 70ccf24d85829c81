''' <summary>
''' Rewrites every generic user of every retailer into a standard auto-login account. For each
''' retailer it loads that retailer's generic users and resets their names, email, type, reset and
''' lock fields. Each password is replaced with a hash of a fresh random salt and GUID. Each user is
''' saved on its own, and the total is reported.
''' </summary>
Public Class update_auto_login_account_formatting
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then
            Me.lbl_feedback.Text = String.Empty
        End If

    End Sub

    Private Sub btn_update_accounts_Click(sender As Object, e As EventArgs) Handles btn_update_accounts.Click

        Dim int_users_updated As Integer = 0
        Dim retailers = New retailer_collection
        retailers.get_all_index_items()
        For Each r As retailer In retailers

            Dim user_collection = New user_base_collection
            user_collection.get_generic_users_by_retailer_id(r.ID)

            For Each u As user_base In user_collection

                With u
                    .active = 1
                    ' For example, account number 1234 with screen name "Acme" gives the first
                    ' name "1234 Acme".
                    .first_name = String.Format("{0} {1}", r.account_number, r.screen_name)
                    .surname = "Auto log-in account"
                    .email = "-"
                    .user_type = enu_user_types.retailer
                    .retailer_id = r.ID
                    .generic_user = 1 ' True
                    .reset_token = String.Empty
                    .reset_request_timestamp = String.Empty

                    With u

                        Dim sec_tool = New security_tools

                        'hash and salt record
                        Dim salt = sec_tool.GenerateRandomSalt
                        ' The hashed input is the salt plus a new GUID that is never stored or
                        ' shown. No one can know the resulting password, so it cannot be typed at
                        ' a login.
                        Dim hash = sec_tool.get_hash(salt & Guid.NewGuid.ToString)
                        .salt = salt
                        .password = hash

                        .reset_token = ""
                        .reset_request_timestamp = ""
                        .lock_timestamp = ""
                        .lock_user_id = 0

                        ' Saves one user at a time. An exception stops the loop, but users saved
                        ' before it keep their changes.
                        .Save()

                        int_users_updated += 1

                    End With

                End With

            Next
        Next

        Me.lbl_feedback.Text = String.Format("Auto-login account formatting complete. {0} user accounts updated.", int_users_updated)

    End Sub
End Class
