Imports System.Web
Imports System.Web.Services
Public Class asm_retailer_search_report_email
    Implements System.Web.IHttpHandler

    Dim form_error As Boolean
    Dim search_start_date As Date
    Dim search_end_date As Date

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        context.Response.ContentType = "text/plain"
        ' The completion text is written before any work, and each failed send appends a line
        ' after it.
        context.Response.Write("ASM reports complete")

        form_error = False

        ' Asks for the top 20 retailers by views, in descending order, with both product flags
        ' False.
        Dim top_x As Integer = 20
        Dim is_desc As Boolean = True
        Dim sydavia_products As Boolean = False
        Dim killepitsch_products As Boolean = False

        ' The window runs from three months before today to yesterday.
        Dim search_start_base As Date = DateAdd(DateInterval.Month, -3, Date.Now)
        Dim search_end_base As Date = DateAdd(DateInterval.Day, -1, Date.Now)

        ' Building ddMMyyyyHHmmss strings and parsing them back sets the start at 00:00:00 and the
        ' end at 23:59:59, e.g. a run on day D covers D minus 3 months at midnight through D-1 at
        ' 23:59:59.
        Dim search_start_date_string As String = String.Format("{0}{1}{2}{3}", Day(search_start_base).ToString("00"), Month(search_start_base).ToString("00"), Year(search_start_base), "000000")
        Dim search_end_date_string As String = String.Format("{0}{1}{2}{3}", Day(search_end_base).ToString("00"), Month(search_end_base).ToString("00"), Year(search_end_base), "235959")

        search_start_date = Date.ParseExact(search_start_date_string, "ddMMyyyyHHmmss", System.Globalization.CultureInfo.CurrentCulture)
        search_end_date = Date.ParseExact(search_end_date_string, "ddMMyyyyHHmmss", System.Globalization.CultureInfo.CurrentCulture)

        ' Month names come from the two ends of the window, but the year comes only from the
        ' start, so a window crossing a year boundary shows the start year.
        Dim replacement_search_period_start As String = MonthName(Month(Me.search_start_date), False)
        Dim replacement_search_period_end As String = MonthName(Month(Me.search_end_date), False)
        Dim replacement_search_period_year As Integer = Year(Me.search_start_date)

        'loop through asms and create reports
        Dim asm_users = New user_base_collection
        ' The argument 20 is passed as given; its meaning sits in user_base_collection.
        asm_users.get_all_asm_users(20)

        For Each asm_user As user_base In asm_users

            Dim views_data As New track_retailer_view_collection
            Dim list_of_top_retailers As System.Data.DataTable

            list_of_top_retailers = views_data.get_ranked_retailer_views_via_mapping_dt(Me.search_start_date, Me.search_end_date, asm_user.asm_number, top_x, is_desc, sydavia_products, killepitsch_products)

            ' The Integer year is converted implicitly to String to fit the array.
            Dim replacements() As String = {asm_user.asm_number, asm_user.first_name, asm_user.surname, replacement_search_period_start, replacement_search_period_end, replacement_search_period_year}

            Dim new_email As New emailer
            new_email.construct_email_body_asm_retailer_search_report(context.Server.MapPath("/email_templates/asm_retailer_search_report.html"), replacements, list_of_top_retailers)

            new_email.recipients = asm_user.email
            new_email.cc_recipients = "sales.director@retail-portal.example,sales.admin@retail-portal.example"

            ' A failed send is recorded and reported by ASM number, and the loop continues with
            ' the remaining ASMs.
            Try
                new_email.send_email(0)
            Catch ex As Exception
                form_error = True
                context.Response.Write(String.Format("{0}Report email failed for ASM {1}", Environment.NewLine, asm_user.asm_number))
            End Try

        Next

    End Sub

    ''' <summary>
    ''' False makes ASP.NET create a new instance for each request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
