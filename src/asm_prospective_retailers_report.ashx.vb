Imports System.Web
Imports System.Web.Services
Public Class asm_prospective_retailers_report
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Set when any email fails; each request gets a new instance because IsReusable is False, so
    ''' the flag starts False.
    ''' </summary>
    Dim form_error As Boolean
    Dim search_start_date As Date
    Dim search_end_date As Date

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        context.Response.ContentType = "text/plain"

        ' The month name and year of the previous month feed the email text.
        Dim search_month As String = MonthName(Month(DateAdd(DateInterval.Month, -1, Date.Now)), False)
        Dim search_year As String = Year(DateAdd(DateInterval.Month, -1, Date.Now)).ToString
        Dim current_date = DateAdd(DateInterval.Month, -1, Date.Now)
        Dim search_start_date = String.Format("{0}-{1}-01", Year(current_date), Month(current_date).ToString("00"))
        ' The last day of the previous month, found by adding one month to the start and
        ' subtracting a day.
        Dim search_end_date As Date = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, CDate(search_start_date)))
        Dim search_end_date_string = String.Format("{0}-{1}-{2}", Year(search_end_date), Month(search_end_date).ToString("00"), Day(search_end_date).ToString("00"))

        Dim asm_users = New user_base_collection
        asm_users.get_all_asm_users(0)

        For Each asm_user As user_base In asm_users

            ' A fresh GUID per ASM becomes both the report URL and, once sent, the user's
            ' auto_login_key, which the review page matches on.
            Dim report_link As String = Guid.NewGuid.ToString
            Dim current_report_url As String = String.Format("https://www.retail-portal.example/ProspectiveRetailers/{0}", report_link)

            Dim list_of_retailer As New retailer_collection
            list_of_retailer.get_prospective_retailers_by_user_asm_within_last_month(asm_user.asm_number, search_start_date, search_end_date_string)

            ' An ASM with no prospective retailers gets an empty key, so any earlier link no
            ' longer matches a user.
            If list_of_retailer.Count = 0 Then
                asm_user.auto_login_key = String.Empty
                asm_user.Save()

            Else

                ' The order of these values is positional for the template's replacements.
                Dim replacements() As String = {asm_user.asm_number, asm_user.first_name, search_month, search_year, current_report_url}

                Dim new_email As New emailer
                new_email.construct_email_body_asm_prospective_retailers_report(context.Server.MapPath("/email_templates/asm_prospective_retailers_report.html"), replacements, list_of_retailer)

                new_email.recipients = asm_user.email

                Try
                    new_email.send_email(0)
                Catch ex As Exception
                    form_error = True
                    ' On a send failure, the key is not saved and the loop moves on to the next
                    ' ASM, leaving the stored key unchanged.
                    Continue For
                End Try

                'update user with auto_login_key
                asm_user.auto_login_key = report_link
                asm_user.Save()

            End If

        Next

        ' The result text reports errors when at least one email failed.
        If form_error Then
            context.Response.Write("ASM reports completed with errors " + Date.Now.ToString)
        Else
            context.Response.Write("ASM reports complete " + Date.Now.ToString)
        End If

    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
