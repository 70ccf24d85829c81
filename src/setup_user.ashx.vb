' HTTP handler run after login. It reloads the session user's record, stores their type and asm
' number in session, and redirects by type. Session key names come from Application entries.
' IRequiresSessionState gives the handler access to session data.
Imports System.Web
Imports System.Web.SessionState

Public Class setup_user : Implements System.Web.IHttpHandler, IRequiresSessionState

    Sub ProcessRequest(ByVal context As HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        ' This fallback is used if not logged in, the stored id isn't numeric, or no user with
        ' that id is found.
        Dim target_url As String = "default.aspx"

        If context.Session.Item(context.Application.Item("user_logged_in")) = True And
            IsNumeric(context.Session.Item(context.Application.Item("user_session_id"))) Then
            Dim ubm_1 As New user_base(CInt(context.Session.Item(context.Application.Item("user_session_id"))), False)
            ' ID stays 0 when no matching user is loaded, so session values are set only for a
            ' real user.
            If ubm_1.ID <> 0 Then
                context.Session.Item(context.Application.Item("user_type")) = ubm_1.user_type
                context.Session.Item(context.Application.Item("user_asm_number")) = ubm_1.asm_number

                ' Master and company admins go to the retailers admin page. Any other type goes to
                ' the login default page.
                Select Case ubm_1.user_type
                    Case general_tools.user_types.master_admin, general_tools.user_types.company_admin
                        target_url = "~/admin/retailers.aspx"
                    Case Else
                        target_url = "~/login/default.aspx"
                End Select
            End If
        End If

        context.Response.Redirect(target_url)

    End Sub

    ''' <summary>
    ''' False means the handler instance is not reused across requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
