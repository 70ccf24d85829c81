Imports System.IO
Imports System.Text.RegularExpressions

Public Class import_retailers
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the parsed CSV rows between requests in ViewState under the key dt_source_data. Until
    ''' a table is stored, each Get builds and returns a fresh empty table with the 26 string
    ''' columns below. Rows are filled by column index, so the column order must match the field
    ''' order in the CSV.
    ''' </summary>
    Public Property dt_source_data As DataTable
        Get
            If IsNothing(ViewState("dt_source_data")) Then

                Dim dt As New DataTable("dt_source_data")
                With dt
                    .Columns.Add("sydavia_id", GetType(String))
                    .Columns.Add("name", GetType(String))
                    .Columns.Add("trading_name", GetType(String))
                    .Columns.Add("account_number", GetType(String))
                    .Columns.Add("asm", GetType(String))
                    .Columns.Add("address_1", GetType(String))
                    .Columns.Add("address_2", GetType(String))
                    .Columns.Add("address_3", GetType(String))
                    .Columns.Add("address_4", GetType(String))
                    .Columns.Add("postcode", GetType(String))
                    .Columns.Add("country", GetType(String))
                    .Columns.Add("email", GetType(String))
                    .Columns.Add("telephone", GetType(String))
                    .Columns.Add("opening_hours_Mon", GetType(String))
                    .Columns.Add("opening_hours_Tue", GetType(String))
                    .Columns.Add("opening_hours_Wed", GetType(String))
                    .Columns.Add("opening_hours_Thur", GetType(String))
                    .Columns.Add("opening_hours_Fri", GetType(String))
                    .Columns.Add("opening_hours_Sat", GetType(String))
                    .Columns.Add("opening_hours_Sun", GetType(String))
                    .Columns.Add("description", GetType(String))
                    .Columns.Add("sydavia_premium", GetType(String))
                    .Columns.Add("fifty_precent_displays", GetType(String))
                    .Columns.Add("sydavia_retailer", GetType(String))
                    .Columns.Add("km_retailer", GetType(String))
                    .Columns.Add("oblavik_retailer", GetType(String))


                End With

                Return dt
            Else
                Return ViewState("dt_source_data")
            End If
        End Get
        Set(value As DataTable)
            ViewState("dt_source_data") = value
        End Set
    End Property

    ''' <summary>
    ''' The CSV to import, kept in ViewState. When nothing has been stored, the Get maps a fixed
    ''' site path, so the first load reads that default file.
    ''' </summary>
    Public Property current_source_file_path As String
        Get
            If IsNothing(ViewState("current_source_file_path")) Then
                ' Default source file
                Return Server.MapPath("/web_tools/import_retailer_data/retailers_view.csv")
            Else
                Return ViewState("current_source_file_path")
            End If
        End Get
        Set(value As String)
            ViewState("current_source_file_path") = value
        End Set
    End Property

    ''' <summary>
    ''' The file is read and previewed only on the first request. On a postback such as the import
    ''' click, the rows come back from ViewState and the file is not read again.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            ph_data_source_preview.Visible = True
            ph_import_complete.Visible = False

            extract_source_data_from_file()

            write_source_data_preview_to_page()

        End If

    End Sub

    Public Sub write_source_data_preview_to_page()

        If Not IsNothing(dt_source_data) Then
            gv_retailers_source_data_preview.DataSource = dt_source_data
            gv_retailers_source_data_preview.DataBind()
        End If

    End Sub

    Public Sub extract_source_data_from_file()

        ' While nothing is stored in ViewState, this clears a throwaway table returned by the Get.
        ' The Clone below copies only the schema, so rows from an earlier read never mix with the
        ' new ones.
        dt_source_data.Rows.Clear()

        Dim new_dt_source_data As DataTable = dt_source_data.Clone
        Dim line As String = ""

        ' A missing file adds no rows and raises no error, and the stored table is not replaced.
        If File.Exists(current_source_file_path) Then

            ' The Finally closes the reader even when a line throws, but the exception still
            ' leaves this method, and the table is then not replaced.
            Dim sr As New StreamReader(current_source_file_path)
            Dim count As Integer = 0

            Try
            Do While sr.Peek <> -1

                line = sr.ReadLine.ToString

                If count >= 1 Then

                    ' Define the Regex to match strings enclosed by quotes and commas.
                    Dim r As Regex = New Regex(",(?=(?:[^""]*""[^""]*"")*(?![^""]*""))")
                    ' Split the incoming string
                    Dim items() As String = r.Split(line)
                    ' The split above breaks only on commas followed by an even number of quotes
                    ' up to the end of the line, so commas inside quoted fields are kept. For
                    ' example, 12,"Smith, J",x gives 12, "Smith, J" (with its quotes) and x.
                    Dim nrw As DataRow = new_dt_source_data.NewRow

                    Dim col_count As Integer = 0
                    For Each itm As String In items

                        ' Fields beyond the 26 columns are dropped. A short line leaves its
                        ' trailing columns DBNull.
                        If col_count >= new_dt_source_data.Columns.Count Then Exit For

                        itm = itm.ToString.Trim

                        ' One leading quote is stripped. A trailing quote is stripped only when
                        ' the first quote left in the value is its last character. For "Smith, J",
                        ' the opening quote goes, leaving Smith, J" whose only quote is at
                        ' position 9 of 9, so it goes too.
                        If itm.Length <> 0 Then
                            If InStr(itm, """") = 1 Then itm = Right(itm, itm.Length - 1)
                            If InStr(itm, """") = itm.Length Then itm = Left(itm, itm.Length - 1)
                        End If

                        ' Remove any non standard 7-bit ASCII characters
                        itm = System.Text.RegularExpressions.Regex.Replace(itm, "[^\u001F-\u007F]", " ").Trim

                        ' Each character outside U+001F to U+007F becomes a space before trimming,
                        ' so Café is stored as Caf.
                        nrw(col_count) = itm

                        col_count = col_count + 1

                    Next

                    ' Only add row if it contains numeric data in the first column (Sydavia ID)
                    If IsNumeric(nrw.Item(0)) Then
                        ' A row is kept only when its first field passes IsNumeric. Blank lines or
                        ' stray text rows fail this test and are dropped without notice.
                        new_dt_source_data.Rows.Add(nrw)
                    End If

                End If

                count = count + 1
            Loop

            ' Assigning through the property stores the finished table in ViewState, which is
            ' where the import click reads it from. This only happens after the whole file has
            ' been read without an exception.
            dt_source_data = new_dt_source_data
            new_dt_source_data = Nothing

            Finally
            sr.Close()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Imports each previewed row in three stages: the retailer record, its default library
    ''' permissions, then an auto log-in user. The last two stages run only if the retailer itself
    ''' was added. One report row is written per source row, and a row counts as imported only when
    ''' all three stages succeed.
    ''' </summary>
    Private Sub btn_import_retailers_Click(sender As Object, e As EventArgs) Handles btn_import_retailers.Click

        Dim dt_report As New DataTable("dt_import_report")
        dt_report.Columns.Add("sydavia_id", GetType(String))
        dt_report.Columns.Add("new_website_retailer_id", GetType(String))
        dt_report.Columns.Add("retailer_added", GetType(String))
        dt_report.Columns.Add("marketing_library_permissions_added", GetType(String))
        dt_report.Columns.Add("auto_login_user_added", GetType(String))
        dt_report.Columns.Add("import_status", GetType(String))

        Dim success_count As Integer = 0
        Dim fail_count As Integer = 0

        lit_import_complete_report.Text = String.Empty

        For Each rtl_r As DataRow In dt_source_data.Rows

            'Define flags for sucessful import
            Dim success_retailer_base_add As Boolean = False
            Dim success_retailer_base_add_message As String = String.Empty
            Dim success_library_permissions_add As Boolean = False
            ' These stay N/A when the retailer stage fails or is skipped, which shows in the
            ' report that the later stages were never attempted.
            Dim success_library_permissions_messgae As String = "N/A"
            Dim success_auto_login_user_add As Boolean = False
            Dim success_auto_login_user_message As String = "N/A"
            Dim success_final_status As String = String.Empty

            Dim new_report_row = dt_report.NewRow
            ' Stays 0 unless Save returns an ID, so a failed row reports 0 as its website retailer
            ' ID.
            Dim new_retailer_id As Integer = 0

            ' Determine if the retailer already exists
            Dim rtl As New retailer

            rtl.get_retailer_by_sydavia_id(rtl_r.Item("sydavia_id"))

            ' A non-zero ID means a retailer with this sydavia_id was found. The row is then
            ' reported as a failed duplicate instead of being added a second time.
            If rtl.ID <> 0 Then
                success_retailer_base_add = False
                success_retailer_base_add_message = "FAILED sydavia_id already exists"

            Else

                ' First write the retailer to the database -------------------------------------------------
                Try

                    ' One timestamp string, zero-padded with a 24-hour clock, is used for both
                    ' creation_date and last_update_timestamp, so the two match exactly.
                    Dim creation_now As String = Now.ToString("yyyy-MM-dd HH:mm:ss")

                    Dim new_retailer As New retailer
                    With new_retailer
                        .sydavia_id = rtl_r.Item("sydavia_id")
                        .active = 1
                        ' Replace removes every occurrence of the text NULL, so a field holding
                        ' just NULL becomes empty. account_number and sydavia_id are copied
                        ' without this step.
                        .name = rtl_r.Item("name").replace("NULL", "")
                        .trading_name = rtl_r.Item("trading_name").replace("NULL", "")
                        .account_number = rtl_r.Item("account_number")
                        .image_filename = ""
                        .address_1 = rtl_r.Item("address_1").replace("NULL", "")
                        .address_2 = rtl_r.Item("address_2").replace("NULL", "")
                        .address_3 = rtl_r.Item("address_3").replace("NULL", "")
                        .address_4 = rtl_r.Item("address_4").replace("NULL", "")
                        .country = rtl_r.Item("country").replace("NULL", "")
                        .description = rtl_r.Item("description").replace("NULL", "")
                        .email = rtl_r.Item("email").replace("NULL", "")
                        .opening_hours_Mon = rtl_r.Item("opening_hours_Mon").replace("NULL", "")
                        .opening_hours_Tue = rtl_r.Item("opening_hours_Tue").replace("NULL", "")
                        .opening_hours_Wed = rtl_r.Item("opening_hours_Wed").replace("NULL", "")
                        .opening_hours_Thur = rtl_r.Item("opening_hours_Thur").replace("NULL", "")
                        .opening_hours_Fri = rtl_r.Item("opening_hours_Fri").replace("NULL", "")
                        .opening_hours_Sat = rtl_r.Item("opening_hours_Sat").replace("NULL", "")
                        .opening_hours_Sun = rtl_r.Item("opening_hours_Sun").replace("NULL", "")
                        .postcode = rtl_r.Item("postcode").replace("NULL", "")
                        .telephone = rtl_r.Item("telephone").replace("NULL", "")

                        ' Convert.ToInt32 throws when a flag field is empty or not a whole number.
                        ' For example, a DBNull left by a short line becomes "" and fails here.
                        ' The Catch below turns any exception in this block, including one from
                        ' Save, into a FAILED message, and the later stages are then skipped.
                        .sydavia_premium = Convert.ToInt32(rtl_r.Item("sydavia_premium").ToString.Trim)
                        .fifty_percent_displays = Convert.ToInt32(rtl_r.Item("fifty_precent_displays").ToString.Trim)
                        .oblavik_retailer = Convert.ToInt32(rtl_r.Item("oblavik_retailer").ToString.Trim)
                        .km_retailer = Convert.ToInt32(rtl_r.Item("km_retailer").ToString.Trim)
                        .sydavia_retailer = Convert.ToInt32(rtl_r.Item("sydavia_retailer").ToString.Trim)

                        .longitude = Nothing
                        .latitude = Nothing
                        .location = ""
                        .location_city = ""
                        .cross_system_key = ""
                        .creation_date = creation_now
                        .last_update_timestamp = creation_now
                        .last_update_type = retailer.last_update_types.Admin
                        .lock_timestamp = ""
                        .lock_user_id = 0
                    End With

                    ' Save returns the new retailer's ID, which the permission stage, the log-in
                    ' stage and the report all use.
                    new_retailer_id = new_retailer.Save

                    ' Set flag for sucessful add
                    success_retailer_base_add = True
                    success_retailer_base_add_message = "OK"

                Catch ex As Exception
                    success_retailer_base_add = False
                    success_retailer_base_add_message = "FAILED " & ex.Message.ToString
                End Try

            End If

            ' Next add the default library permissions --------------------------------------------------
            If success_retailer_base_add Then
                Try
                    Dim new_lib_perms As New library_permission_collection
                    ' Called with the new ID and three zeros. The permissions page instead passes
                    ' each retailer's own sydavia, km and oblavik flags.
                    new_lib_perms.create_default_library_permissions(new_retailer_id, 0, 0, 0)

                    ' If this stage fails, the retailer stays saved but the row is reported
                    ' FAILED. A rerun of the same file then rejects that row as a duplicate.
                    success_library_permissions_add = True

                    success_library_permissions_messgae = "OK"
                Catch ex As Exception
                    success_library_permissions_add = False
                    success_library_permissions_messgae = "FAILED " & ex.Message.ToString
                End Try
            End If

            ' Next add the auto login user for the retailer --------------------------------------------------
            If success_retailer_base_add Then
                Try
                    Dim ubc As New user_base_collection
                    ' Existing generic users for the new ID are loaded, so the Count check below
                    ' creates at most one auto log-in user per retailer.
                    ubc.get_generic_users_by_retailer_id(new_retailer_id)

                    ' Failsafe to stop auto log-in user duplicating
                    If ubc.Count = 0 Then

                        ' The saved retailer is reloaded, and the user's first name is built from
                        ' its stored account number and screen name. For example, A123 and Shop
                        ' give A123 Shop.
                        Dim rtl_added As New retailer(new_retailer_id, False)

                        ' The stored password is the hash of a fresh salt followed by this random
                        ' GUID. The GUID itself exists only in this local variable.
                        Dim token As String = Guid.NewGuid.ToString

                        ' Create the Auto log-in user
                        Dim new_retailer_login As New user_base
                        With new_retailer_login
                            .active = 1
                            .first_name = String.Format("{0} {1}", rtl_added.account_number, rtl_added.screen_name)
                            .surname = "Auto log-in account"
                            .email = "-"
                            .user_type = constants.auth_role_types.import
                            .retailer_id = rtl_added.ID
                            .generic_user = 1   ' flag as retailer base auto log-in user setup
                            .reset_token = String.Empty
                            .reset_request_timestamp = String.Empty


                            Dim sec As New security_tools
                            Dim salt As String = sec.GenerateRandomSalt
                            Dim password_hash As String = sec.get_hash(salt & token)

                            ' Add the salt and password hash and save
                            .salt = salt
                            .password = password_hash
                            .reset_token = ""
                            .reset_request_timestamp = ""
                            .lock_timestamp = ""
                            .lock_user_id = 0
                            .Save()

                        End With

                    End If

                    ' This is set even when a generic user already existed and nothing was
                    ' created, so that case also reports OK.
                    success_auto_login_user_add = True
                    success_auto_login_user_message = "OK"

                Catch ex As Exception
                    success_auto_login_user_add = False
                    success_auto_login_user_message = "FAILED " & ex.Message.ToString
                End Try
            End If

            ' Confirm the import stats ----------------------------------------------------------------
            If success_retailer_base_add And success_library_permissions_add And success_auto_login_user_add Then
                success_count = success_count + 1
                success_final_status = "OK"
            Else
                fail_count = fail_count + 1
                success_final_status = "FAILED"
            End If

            ' Write the record to the report table ----------------------------------------------------
            new_report_row("sydavia_id") = rtl_r.Item("sydavia_id")
            ' This is 0 when the retailer stage failed or the row was a duplicate.
            new_report_row("new_website_retailer_id") = new_retailer_id
            new_report_row("retailer_added") = success_retailer_base_add_message
            new_report_row("marketing_library_permissions_added") = success_library_permissions_messgae
            new_report_row("auto_login_user_added") = success_auto_login_user_message
            new_report_row("import_status") = success_final_status

            dt_report.Rows.Add(new_report_row)

        Next

        ' Report the success count
        Dim success_report As String = String.Format("<p>{0} retailers were successfully imported.</p>", success_count)

        ' Report the failure count
        success_report = success_report & (String.Format("<p>{0} retailers failed to successfully import.</p>", fail_count))

        ' The literal receives raw HTML paragraphs that hold the two counts.
        lit_import_complete_report.Text = success_report

        ' Create the report table and write it out

        gv_import_report.DataSource = dt_report
        gv_import_report.DataBind()

        ' Swaps the preview panel for the completion panel, which shows the counts and the per-row
        ' report grid.
        ph_data_source_preview.Visible = False
        ph_import_complete.Visible = True

    End Sub

End Class
