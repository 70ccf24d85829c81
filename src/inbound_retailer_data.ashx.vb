' Imports retailer rows from a CSV file on the server, one line at a time, and either reports
' validation errors or creates or updates the matching retailer record. Each line is split into 23
' fields by a quote-aware regex. The fields are copied into a per-row table of tag name, CSV value
' and database value, then checked column by column. A row with any error is sent as an alert
' email built from that table and a table of errors. A valid row is matched to an existing
' retailer by its ID, compared field by field, saved only when something differs, and reported in
' a summary email. The HTTP response carries only a final status line, plus a note for each error
' email that could not be sent.
Imports System.Web
Imports System.Web.Services
Imports System.Data
Imports System.Net.Mail
Imports System.IO
Imports Newtonsoft
Imports System.Text.RegularExpressions

''' <summary>
''' ASP.NET creates this handler and calls ProcessRequest, which does the whole import in one pass
''' over the file.
''' </summary>
Public Class inbound_retailer_data
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Despite the name, a row must have exactly this many fields. Both more and fewer are rejected
    ''' before any field is validated.
    ''' </summary>
    Dim minimum_column_count As Integer = 23
    ''' <summary>
    ''' Resolved when the handler is constructed, so construction must happen during a request that
    ''' has a current HttpContext. The trailing slash lets the file name be appended directly.
    ''' </summary>
    Dim target_csv_path As String = System.Web.HttpContext.Current.Server.MapPath("~/inbound_email_attachments/")
    ''' <summary>
    ''' Joined to target_csv_path to form the full path that is checked and read. Its extension is
    ''' what the .csv check in ProcessRequest tests.
    ''' </summary>
    Dim target_csv_filename As String = "test_1.csv"
    ''' <summary>
    ''' Splits on a comma only when an even number of double quotes follows it, which means the
    ''' comma is outside a quoted field. For example, 1,"a,b",c splits into 1, "a,b" and c. The
    ''' quotes stay in the value, because only Trim is applied afterwards.
    ''' </summary>
    Dim regex_csv_parser As Regex = New Regex(",(?=(?:[^""]*""[^""]*"")*(?![^""]*""))")
    Dim regex_email_parser As Regex = New Regex("^\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*$")
    ''' <summary>
    ''' Column layout for retailer fields, filled with columns at the start of each request. The
    ''' per-row processing below uses its own dt_row_data table instead.
    ''' </summary>
    Dim dt_retailer_structure As New DataTable

    ''' <summary>
    ''' Checks the file name and that the file exists, then reads and handles the file line by line.
    ''' Each line is validated, then either alerted by email or saved and reported by email. The
    ''' response gets either a completion line or a failure message.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Columns.Add throws on a duplicate name, so this block runs only once per instance.
        ' IsReusable returning False is what gives every request a fresh instance.
        dt_retailer_structure.Columns.Add("sydavia_retailer_id")
        dt_retailer_structure.Columns.Add("active")
        dt_retailer_structure.Columns.Add("name")
        dt_retailer_structure.Columns.Add("trading_name")
        dt_retailer_structure.Columns.Add("account_number")
        dt_retailer_structure.Columns.Add("ASM")
        dt_retailer_structure.Columns.Add("address_1")
        dt_retailer_structure.Columns.Add("address_2")
        dt_retailer_structure.Columns.Add("address_3")
        dt_retailer_structure.Columns.Add("address_4")
        dt_retailer_structure.Columns.Add("postcode")
        dt_retailer_structure.Columns.Add("country")
        dt_retailer_structure.Columns.Add("email")
        dt_retailer_structure.Columns.Add("telephone")
        dt_retailer_structure.Columns.Add("opening_hours_Mon")
        dt_retailer_structure.Columns.Add("opening_hours_Tue")
        dt_retailer_structure.Columns.Add("opening_hours_Wed")
        dt_retailer_structure.Columns.Add("opening_hours_Thu")
        dt_retailer_structure.Columns.Add("opening_hours_Fri")
        dt_retailer_structure.Columns.Add("opening_hours_Sat")
        dt_retailer_structure.Columns.Add("opening_hours_Sun")
        dt_retailer_structure.Columns.Add("description")
        dt_retailer_structure.Columns.Add("premium")

        ' These two values decide only the final response text. Row-level failures are tracked
        ' separately in error_processing_occured.
        Dim continue_processing As Boolean = True
        Dim failure_message As String = String.Empty

        'Check file is CSV
        If Right(target_csv_filename, 4) <> ".csv" Then
            ' This is reached only when the last four characters of the file name are not ".csv".
            ' In that case, no file access or row processing happens.
            continue_processing = False
            failure_message = "<p>Update failed: invalid file type. A .csv file is required.</p><p>No retailer data was affected.</p>"
        End If

        If continue_processing Then

            'Check file is on server
            If File.Exists(target_csv_path & target_csv_filename) Then

                Dim row_csv As String = String.Empty
                ' Counts every line, starting at 1, and is used in log and response messages. The
                ' first line is treated as data like any other, so a header line would fail the ID
                ' check and produce an error email.
                Dim row_counter As Integer = 0

                ' The Using block disposes the reader, and closes the file, when the loop ends or
                ' an exception escapes.
                Using csv_file_stream_reader As StreamReader = New StreamReader(target_csv_path & target_csv_filename)

                'Loop through each row, doing one row at a time
                While csv_file_stream_reader.Peek <> -1

                    'Variables
                    Dim error_processing_occured As Boolean = False
                    ' Collects messages for this row only. A new builder is created on each pass
                    ' of the loop.
                    Dim log As New System.Text.StringBuilder
                    log.AppendLine("---")

                    'Read row
                    row_counter += 1
                    ' Peek returning something other than -1 means at least one more line exists,
                    ' so ReadLine does not return Nothing here. A blank line yields a single empty
                    ' field and so fails the column count.
                    row_csv = csv_file_stream_reader.ReadLine.ToString()

                    ' Split row into columns
                    Dim column_values As Array = regex_csv_parser.Split(row_csv)

                    'Make sure correct amount of columns on row
                    If column_values.Length <> minimum_column_count Then
                        ' When the count is wrong, all field validation below is skipped. The row
                        ' still goes to the error email, with dt_row_data filled but an empty
                        ' validation table.
                        error_processing_occured = True
                        log.AppendLine("Error on row " & row_counter & ". Row does not contain the minimum amount of columns required.")
                    End If

                    'Build row data table of this data

                    ' Create a structured datatable
                    Dim dt_row_data As New DataTable
                    ' Holds one row per CSV field. Both the error email and the success email
                    ' receive this table, and for existing retailers it also carries the stored
                    ' values beside the CSV values.
                    dt_row_data.Columns.Add("csv_column_number_zero_based")
                    dt_row_data.Columns.Add("tag_name")
                    dt_row_data.Columns.Add("database_original_value")
                    dt_row_data.Columns.Add("csv_column_value")

                    ' Stays in step with the For Each. It is used both to pick the tag name and to
                    ' index column_values.
                    Dim column_counter_zero_based As Integer = 0

                    ' Visits every field produced by the split, including any beyond 23, so a
                    ' malformed row is still fully reported.
                    For Each value In column_values

                        Dim column_name As String = ""

                        ' These tag names are what the comparison loop matches on, and they differ
                        ' from dt_retailer_structure in places (company_name against name,
                        ' opening_hours_monday against opening_hours_Mon). Any field past index 22
                        ' gets an empty tag.
                        Select Case column_counter_zero_based
                            Case 0
                                column_name = "sydavia_retailer_id"
                            Case 1
                                column_name = "active"
                            Case 2
                                column_name = "company_name"
                            Case 3
                                column_name = "trading_name"
                            Case 4
                                column_name = "account_number"
                            Case 5
                                column_name = "asm"
                            Case 6
                                column_name = "address_1"
                            Case 7
                                column_name = "address_2"
                            Case 8
                                column_name = "address_3"
                            Case 9
                                column_name = "address_4"
                            Case 10
                                column_name = "postcode"
                            Case 11
                                column_name = "country"
                            Case 12
                                column_name = "email"
                            Case 13
                                column_name = "telephone"
                            Case 14
                                column_name = "opening_hours_monday"
                            Case 15
                                column_name = "opening_hours_tuesday"
                            Case 16
                                column_name = "opening_hours_wednesday"
                            Case 17
                                column_name = "opening_hours_thursday"
                            Case 18
                                column_name = "opening_hours_friday"
                            Case 19
                                column_name = "opening_hours_saturday"
                            Case 20
                                column_name = "opening_hours_sunday"
                            Case 21
                                column_name = "description"
                            Case 22
                                column_name = "premium"
                        End Select

                        Dim dt_row_data_single_row As DataRow = dt_row_data.NewRow
                        dt_row_data_single_row.Item("csv_column_number_zero_based") = column_counter_zero_based
                        dt_row_data_single_row.Item("tag_name") = column_name
                        ' Stays empty for new retailers. For an existing retailer, the comparison
                        ' loop fills it from the loaded record.
                        dt_row_data_single_row.Item("database_original_value") = String.Empty
                        ' Leading and trailing spaces are removed, so " abc " and "abc" compare as
                        ' equal later. Surrounding quotes are kept.
                        dt_row_data_single_row.Item("csv_column_value") = column_values(column_counter_zero_based).ToString.Trim

                        dt_row_data.Rows.Add(dt_row_data_single_row)

                        column_counter_zero_based += 1

                    Next

                    'Validation
                    Dim dt_validation_error_table As New DataTable
                    ' Gets one row per failed check. The checks are independent If blocks, so one
                    ' CSV row can record several errors at once, such as a bad ID and a bad email.
                    dt_validation_error_table.Columns.Add("csv_column_number_zero_based")
                    dt_validation_error_table.Columns.Add("csv_column_name")
                    dt_validation_error_table.Columns.Add("csv_column_value")
                    dt_validation_error_table.Columns.Add("error_message")

                    'Validate if columns have no errors so far
                    If error_processing_occured = False Then

                        'Validate sydavia retailer ID
                        If column_values(0).ToString.Trim.Length = 0 Then
                            ' Missing and non-numeric IDs are separate branches of one If, so the
                            ' ID column adds at most one error.
                            error_processing_occured = True
                            log.AppendLine("Error on row " & row_counter & ". Sydavia ID is missing. Numeric value required.")

                            Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                            dt_new_row.Item("csv_column_number_zero_based") = "0"
                            dt_new_row.Item("csv_column_name") = "sydavia_retailer_id"
                            dt_new_row.Item("csv_column_value") = column_values(0).ToString.Trim
                            dt_new_row.Item("error_message") = "Sydavia ID is missing. Numeric value required."
                            dt_validation_error_table.Rows.Add(dt_new_row)

                        ElseIf Long.TryParse(column_values(0).ToString.Trim, Nothing) = False Then
                            ' Long.TryParse with default styles allows an optional sign and
                            ' surrounding spaces, but rejects decimals and separators. For
                            ' example, "12" passes, while "12.0" and "1,000" fail, as does
                            ' anything outside the Long range.
                            error_processing_occured = True
                            log.AppendLine("Error on row " & row_counter & ". Sydavia ID at column 1 is not BIG INT.")

                            Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                            dt_new_row.Item("csv_column_number_zero_based") = "0"
                            dt_new_row.Item("csv_column_name") = "sydavia_retailer_id"
                            dt_new_row.Item("csv_column_value") = column_values(0).ToString.Trim
                            dt_new_row.Item("error_message") = "Sydavia ID is not BIG INT."
                            dt_validation_error_table.Rows.Add(dt_new_row)

                        End If

                        'Validate active flag
                        Dim active_flag As String = column_values(1).ToString.Trim
                        ' The active flag goes through three exclusive checks, each with its own
                        ' message: empty, not numeric, then not equal to 0 or 1.
                        If active_flag.Length = 0 Then
                            error_processing_occured = True
                            log.AppendLine("Error on row " & row_counter & ". Active flag is missing. Numeric value of 1 or 0 required.")

                            Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                            dt_new_row.Item("csv_column_number_zero_based") = "1"
                            dt_new_row.Item("csv_column_name") = "active"
                            dt_new_row.Item("csv_column_value") = column_values(1).ToString.Trim
                            dt_new_row.Item("error_message") = "Active flag is missing. Numeric value of 1 or 0 required."
                            dt_validation_error_table.Rows.Add(dt_new_row)

                        ElseIf IsNumeric(active_flag) = False Then
                            ' IsNumeric accepts forms such as "1.0" or " 01", so those move on to
                            ' the range check rather than failing here.
                            error_processing_occured = True
                            log.AppendLine("Error on row " & row_counter & ". Active flag is not a number. Numeric value of 1 or 0 required.")

                            Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                            dt_new_row.Item("csv_column_number_zero_based") = "1"
                            dt_new_row.Item("csv_column_name") = "active"
                            dt_new_row.Item("csv_column_value") = column_values(1).ToString.Trim
                            dt_new_row.Item("error_message") = "Active flag is not a number. Numeric value of 1 or 0 required."
                            dt_validation_error_table.Rows.Add(dt_new_row)

                        ElseIf active_flag <> 0 And active_flag <> 1 Then
                            ' Comparing the string with 0 and 1 converts it to a number, so "1.0"
                            ' and "01" count as 1, while "2" or "0.5" are out of range. Both sides
                            ' of And are evaluated, which is harmless because the value is already
                            ' known to be numeric.
                            error_processing_occured = True
                            log.AppendLine("Error on row " & row_counter & ". Active flag is out of range. Numeric value of 1 or 0 required.")

                            Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                            dt_new_row.Item("csv_column_number_zero_based") = "1"
                            dt_new_row.Item("csv_column_name") = "active"
                            dt_new_row.Item("csv_column_value") = column_values(1).ToString.Trim
                            dt_new_row.Item("error_message") = "Active flag is out of range. Numeric value of 1 or 0 required."
                            dt_validation_error_table.Rows.Add(dt_new_row)

                        End If


                        'Validate company name
                        If column_values(2).ToString.Trim.Length = 0 Then
                            ' Only emptiness is checked for the name. trading_name, the address
                            ' fields, postcode, country, telephone, opening hours and description
                            ' are not validated at all.
                            error_processing_occured = True
                            log.AppendLine("Error on row " & row_counter & ". Retailer name is empty. Value required.")

                            Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                            dt_new_row.Item("csv_column_number_zero_based") = "2"
                            dt_new_row.Item("csv_column_name") = "company_name"
                            dt_new_row.Item("csv_column_value") = column_values(2).ToString.Trim
                            dt_new_row.Item("error_message") = "Retailer name is empty. Value required."
                            dt_validation_error_table.Rows.Add(dt_new_row)
                        End If

                        'Validate account_number
                        Dim account_number_value As String = column_values(4).ToString.Trim
                        ' The account number must be present, numeric, and within the Integer
                        ' range, because it is later converted with CInt.
                        If account_number_value.Length = 0 Then
                            error_processing_occured = True
                            log.AppendLine("Error on row " & row_counter & ". Account number is missing. Numeric value required.")

                            Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                            dt_new_row.Item("csv_column_number_zero_based") = "4"
                            dt_new_row.Item("csv_column_name") = "account_number"
                            dt_new_row.Item("csv_column_value") = column_values(4).ToString.Trim
                            dt_new_row.Item("error_message") = "Account number is missing. Numeric value required."
                            dt_validation_error_table.Rows.Add(dt_new_row)

                        ElseIf IsNumeric(account_number_value) = False OrElse CDbl(account_number_value) < Integer.MinValue OrElse CDbl(account_number_value) > Integer.MaxValue Then
                            ' OrElse stops evaluation at the first true test, so CDbl never runs
                            ' on a non-numeric value. Decimals pass this check and are rounded
                            ' later by CInt: "12.5" becomes 12 and "12.7" becomes 13. Out-of-range
                            ' values also get the "not a number" message.
                            error_processing_occured = True
                            log.AppendLine("Error on row " & row_counter & ". Account number is not a number. Numeric value required.")

                            Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                            dt_new_row.Item("csv_column_number_zero_based") = "4"
                            dt_new_row.Item("csv_column_name") = "account_number"
                            dt_new_row.Item("csv_column_value") = column_values(4).ToString.Trim
                            dt_new_row.Item("error_message") = "Account number is not a number. Numeric value required."
                            dt_validation_error_table.Rows.Add(dt_new_row)
                        End If

                        'Validate ASM
                        If column_values(5).ToString.Trim.Length <> 0 And Int16.TryParse(column_values(5).ToString.Trim, Nothing) = False Then
                            ' ASM may be blank. Otherwise it must parse as Int16, so "40000" fails
                            ' because the limit is 32767. With And, TryParse also runs on blank
                            ' values, but its result is ignored whenever the length test is false.
                            error_processing_occured = True
                            log.AppendLine("Error on row " & row_counter & ". ASM at column 5 is not INT.")

                            Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                            dt_new_row.Item("csv_column_number_zero_based") = "5"
                            dt_new_row.Item("csv_column_name") = "asm"
                            dt_new_row.Item("csv_column_value") = column_values(5).ToString.Trim
                            dt_new_row.Item("error_message") = "ASM at column 5 is not INT."
                            dt_validation_error_table.Rows.Add(dt_new_row)
                        End If

                        'Validate email_address_1
                        Dim email_address_1 As String = column_values(12).ToString.Trim
                        ' Email is optional. The regex is applied only when a value is present.
                        If email_address_1.Length <> 0 Then
                            If regex_email_parser.IsMatch(email_address_1) = False Then
                                error_processing_occured = True
                                log.AppendLine("Error on row " & row_counter & ". Email address is invalid.")

                                Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                                dt_new_row.Item("csv_column_number_zero_based") = "12"
                                dt_new_row.Item("csv_column_name") = "email"
                                dt_new_row.Item("csv_column_value") = column_values(12).ToString.Trim
                                dt_new_row.Item("error_message") = "Email address is invalid."
                                dt_validation_error_table.Rows.Add(dt_new_row)
                            End If
                        End If

                        'Validate Sydavia premium flag
                        Dim premium_flag As String = column_values(22).ToString.Trim
                        ' The premium flag follows the same three exclusive checks as the active
                        ' flag, and passes the same numeric forms.
                        If premium_flag.Length = 0 Then
                            error_processing_occured = True
                            log.AppendLine("Error on row " & row_counter & ". Sydavia Premium flag is missing. Numeric value of 1 or 0 required.")

                            Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                            dt_new_row.Item("csv_column_number_zero_based") = "22"
                            dt_new_row.Item("csv_column_name") = "premium"
                            dt_new_row.Item("csv_column_value") = column_values(22).ToString.Trim
                            dt_new_row.Item("error_message") = "Sydavia Premium flag is missing. Numeric value of 1 or 0 required."
                            dt_validation_error_table.Rows.Add(dt_new_row)

                        ElseIf IsNumeric(premium_flag) = False Then
                            error_processing_occured = True
                            log.AppendLine("Error on row " & row_counter & ". Sydavia Premium flag is not a number. Numeric value of 1 or 0 required.")

                            Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                            dt_new_row.Item("csv_column_number_zero_based") = "22"
                            dt_new_row.Item("csv_column_name") = "premium"
                            dt_new_row.Item("csv_column_value") = column_values(22).ToString.Trim
                            dt_new_row.Item("error_message") = "Sydavia Premium flag is not a number. Numeric value of 1 or 0 required."
                            dt_validation_error_table.Rows.Add(dt_new_row)
                        ElseIf premium_flag <> 0 And premium_flag <> 1 Then
                            error_processing_occured = True
                            log.AppendLine("Error on row " & row_counter & ". Sydavia Premium flag is out of range. Numeric value of 1 or 0 required.")

                            Dim dt_new_row As DataRow = dt_validation_error_table.NewRow
                            dt_new_row.Item("csv_column_number_zero_based") = "22"
                            dt_new_row.Item("csv_column_name") = "premium"
                            dt_new_row.Item("csv_column_value") = column_values(22).ToString.Trim
                            dt_new_row.Item("error_message") = "Sydavia Premium flag is out of range. Numeric value of 1 or 0 required."
                            dt_validation_error_table.Rows.Add(dt_new_row)
                        End If

                    End If 'If error_processing_occured = False Then

                    'If we have processed all the columns and validation error occured then send an email alert, otherwise update retailer data
                    If error_processing_occured = True Then
                        ' Any error, whether from the column count or a field check, leads here.
                        ' No retailer is loaded or saved for this row, and the loop continues with
                        ' the next line.
                        Dim email As New emailer
                        email.construct_email_body_auto_update_retailer_validation_error(context.Server.MapPath("/email_templates/retailer_update_error.html"), dt_row_data, dt_validation_error_table)
                        email.recipients = "retailer-alerts@mailhost.example"
                        ' Exceptions from sending are swallowed. Only a False return is reported,
                        ' as a line written to the response ahead of the final status message.
                        Try
                            If Not email.send_email(0) Then
                                context.Response.Write("<p>Validation errors on row " & row_counter & " could not be emailed.</p>")
                            End If
                        Catch ex As Exception
                            'not possible to send email
                        End Try

                    Else
                        'Build data to add to SQL

                        'Declare variables
                        Dim sydavia_retailer_id As Long = CLng(column_values(0).ToString.Trim)
                        ' These conversions rely on the validation above, which has already
                        ' guaranteed a numeric 0 or 1 here. The same holds for the ID on the line
                        ' before and for the premium flag further down.
                        Dim active As Integer = CInt(column_values(1).ToString.Trim)
                        Dim name As String = column_values(2).ToString.Trim
                        Dim trading_name As String = column_values(3).ToString.Trim
                        ' CInt rounds to the nearest even integer on ties, so a validated "12.5"
                        ' is stored as 12.
                        Dim account_number As Integer = CInt(column_values(4).ToString.Trim)

                        ' Stays 0 when the ASM field is blank.
                        Dim asm As Integer
                        If column_values(5).ToString.Trim.Length <> 0 Then
                            asm = CInt(column_values(5).ToString.Trim)
                        End If

                        Dim address_1 As String = column_values(6).ToString.Trim
                        Dim address_2 As String = column_values(7).ToString.Trim
                        Dim address_3 As String = column_values(8).ToString.Trim
                        Dim address_4 As String = column_values(9).ToString.Trim
                        Dim postcode As String = column_values(10).ToString.Trim
                        Dim country As String = column_values(11).ToString.Trim

                        Dim description As String = column_values(21).ToString.Trim

                        Dim email As String = column_values(12).ToString.Trim
                        Dim telephone As String = column_values(13).ToString.Trim

                        Dim opening_hours_Mon As String = column_values(14).ToString.Trim
                        Dim opening_hours_Tue As String = column_values(15).ToString.Trim
                        Dim opening_hours_Wed As String = column_values(16).ToString.Trim
                        Dim opening_hours_Thur As String = column_values(17).ToString.Trim
                        Dim opening_hours_Fri As String = column_values(18).ToString.Trim
                        Dim opening_hours_Sat As String = column_values(19).ToString.Trim
                        Dim opening_hours_Sun As String = column_values(20).ToString.Trim

                        'Sydavia premium status
                        Dim sydavia_premium As Integer = CInt(column_values(22).ToString.Trim)

                        'Load matching retailer if exists
                        Dim r As New retailer
                        ' The lookup fills r when a retailer with this ID exists. Otherwise it
                        ' leaves r at its defaults, and the save-mode test below relies on that.
                        r.get_retailer_by_sydavia_id(sydavia_retailer_id)

                        'Decide if this is an save or an update, 1 = SAVE, 2 = UPDATE
                        Dim save_mode As Integer = 1
                        ' ID differing from its type's default value is taken to mean the lookup
                        ' found a record. Save mode 2 then updates that record in place.
                        If r.ID <> Nothing Then
                            save_mode = 2
                        End If
                        ' Only new retailers (mode 1) skip the comparison and are always saved.
                        log.AppendLine("Row " & row_counter & " save mode = " & save_mode)

                        'We only need to update if there are differences between the CSV and the database.
                        Dim update_required As Boolean = False

                        'Populate table with original values and compare to the new CSV values.
                        If save_mode = 2
                            ' Fills in each stored value next to its CSV value, then sets
                            ' update_required if any pair differs. A single difference is enough
                            ' to save the whole record.
                            For Each dr As DataRow In dt_row_data.Rows
                                ' The tag "asm" has no case here, so its stored value stays empty.
                                ' Any non-blank ASM in the CSV therefore counts as a difference.
                                Select Case dr.Item("tag_name")
                                    Case "sydavia_retailer_id"
                                        dr.Item("database_original_value") = r.sydavia_id
                                    Case "active"
                                        dr.Item("database_original_value") = r.active
                                    Case "company_name"
                                        dr.Item("database_original_value") = r.name
                                    Case "trading_name"
                                        dr.Item("database_original_value") = r.trading_name
                                    Case "account_number"
                                        dr.Item("database_original_value") = r.account_number
                                    Case "address_1"
                                        dr.Item("database_original_value") = r.address_1
                                    Case "address_2"
                                        dr.Item("database_original_value") = r.address_2
                                    Case "address_3"
                                        dr.Item("database_original_value") = r.address_3
                                    Case "address_4"
                                        dr.Item("database_original_value") = r.address_4
                                    Case "postcode"
                                        dr.Item("database_original_value") = r.postcode
                                    Case "country"
                                        dr.Item("database_original_value") = r.country
                                    Case "email"
                                        dr.Item("database_original_value") = r.email
                                    Case "telephone"
                                        dr.Item("database_original_value") = r.telephone
                                    Case "opening_hours_monday"
                                        dr.Item("database_original_value") = r.opening_hours_Mon
                                    Case "opening_hours_tuesday"
                                        dr.Item("database_original_value") = r.opening_hours_Tue
                                    Case "opening_hours_wednesday"
                                        dr.Item("database_original_value") = r.opening_hours_Wed
                                    Case "opening_hours_thursday"
                                        dr.Item("database_original_value") = r.opening_hours_Thur
                                    Case "opening_hours_friday"
                                        dr.Item("database_original_value") = r.opening_hours_Fri
                                    Case "opening_hours_saturday"
                                        dr.Item("database_original_value") = r.opening_hours_Sat
                                    Case "opening_hours_sunday"
                                        dr.Item("database_original_value") = r.opening_hours_Sun
                                    Case "description"
                                        dr.Item("database_original_value") = r.description
                                    Case "premium"
                                        dr.Item("database_original_value") = r.sydavia_premium
                                End Select

                                'Compare new values to old
                                If dr.Item("csv_column_value") <> dr.Item("database_original_value")
                                    ' Columns created without a type hold strings, so the stored
                                    ' value is compared as text. For example, a CSV "Main St"
                                    ' against a stored "Main St." is a difference, and so is any
                                    ' formatting change to a number.
                                    update_required = True
                                End If

                            Next
                        Else
                            ' New retailers are always saved.
                            update_required = True
                        End If

                        'Do the update
                        If update_required = True
                            ' All CSV fields overwrite the record, including those that did not
                            ' change.
                            With r
                                .active = active
                                .name = name
                                .trading_name = trading_name
                                .account_number = account_number
                                .address_1 = address_1
                                .address_2 = address_2
                                .address_3 = address_3
                                .address_4 = address_4
                                .postcode = postcode
                                .country = country
                                .description = description
                                .email = email
                                .telephone = telephone
                                .opening_hours_Mon = opening_hours_Mon
                                .opening_hours_Tue = opening_hours_Tue
                                .opening_hours_Wed = opening_hours_Wed
                                .opening_hours_Thur = opening_hours_Thur
                                .opening_hours_Fri = opening_hours_Fri
                                .opening_hours_Sat = opening_hours_Sat
                                .opening_hours_Sun = opening_hours_Sun
                                .sydavia_premium = sydavia_premium

                                'Special things we only do for new retailers
                                If save_mode = 1 Then
                                    ' sydavia_id and creation_date are set only on create. An
                                    ' update keeps the values already stored, and the lookup above
                                    ' has already matched on this ID.
                                    .sydavia_id = sydavia_retailer_id
                                    ' New records start with empty location, location_city,
                                    ' image_filename and cross_system_key, because the CSV has no
                                    ' columns for these.
                                    .location = String.Empty
                                    .location_city = String.Empty
                                    .image_filename = String.Empty
                                    .cross_system_key = String.Empty
                                    ' Server local time, formatted as text in year-month-day
                                    ' hour:minute:second order.
                                    .creation_date = Now.ToString("yyyy-MM-dd HH:mm:ss")
                                End If

                                ' Set on every save, for both new and updated records. No save
                                ' happens, and this stays unchanged, when no field differed.
                                .last_update_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
                                .Save()
                            End With
                        End If

                        'Send email detailing system updates
                        Dim update_email As New emailer
                        ' Sent for every valid row, even when no save was needed. In update mode,
                        ' dt_row_data lets the email show the stored and CSV values side by side.
                        update_email.construct_email_body_auto_update_retailer_updated(context.Server.MapPath("/email_templates/retailer_update_success.html"), dt_row_data)
                        update_email.recipients = "retailer-alerts@mailhost.example"
                        Try
                            ' The return value is ignored, and exceptions are swallowed, so a
                            ' failed success email leaves no trace in the response.
                            update_email.send_email(0)
                        Catch ex As Exception
                            'not possible to send email
                        End Try

                    End If 'End of validation

                    'Write log if nothing has gone wrong and end of the line
                    If error_processing_occured = False Then
                        ' Added only for rows that passed validation, whether or not a save took
                        ' place.
                        log.AppendLine("Row " & row_counter & " processed successfully.")
                    End If
                    log.AppendLine("---")
                    log = Nothing

                End While

                csv_file_stream_reader.Close()
                End Using

            Else
                ' With the file missing, no rows are read and the failure message replaces the
                ' completion line.
                continue_processing = False
                failure_message = "<p>Update failed: CSV file does not exist.</p><p>No retailer data was affected.</p>"
            End If
        End If

        ' continue_processing only reflects the file type and file exists checks. Rows that failed
        ' validation still end with this completion message and are reported by email, or in the
        ' response when that email cannot be sent.
        If continue_processing = True Then
            context.Response.Write("PROCESS COMPLETE - view debug log/emails for details")
        Else
            context.Response.Write(failure_message)
        End If

    End Sub


    ''' <summary>
    ''' Returning False means ASP.NET does not reuse the instance. Each request then gets fresh
    ''' fields, including a path resolved against its own context and a structure table without
    ''' columns.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
