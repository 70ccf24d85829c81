Imports System.Data.SqlClient

Public Class gdpr
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Loads every row of the contact view, sorted by surname, into the grid. The grid is emptied
    ''' first, so if the query fails only the error message shows and no results from an earlier
    ''' click remain.
    ''' </summary>
    Private Sub btn_view_all_Click(sender As Object, e As EventArgs) Handles btn_view_all.Click
        gv_test.DataSource = New DataTable
        gv_test.DataBind()
        Try
            Using conn As SqlConnection = databutler_external_sydavia.OpenDbConnection()
                Dim cmd_records As New SqlCommand
                cmd_records.CommandTimeout = 120 'seconds
                cmd_records.CommandText = "SELECT [Key],UID,Title,FirstName,Surname,OptIn,OptInDate,email FROM Vw12ContactDetails ORDER BY Surname ASC"
                cmd_records.CommandType = CommandType.Text
                cmd_records.Connection = conn
                Dim dr_ As SqlDataReader = cmd_records.ExecuteReader
                Dim dt As New DataTable
                ' DataTable.Load reads the reader to its end, so the connection can be closed
                ' before binding and the grid works from the in-memory table.
                dt.Load(dr_)
                conn.Close()


                gv_test.DataSource = dt
                gv_test.DataBind()

            End Using
        Catch ex As Exception
            lbl_feedback.Text = ex.Message.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Restores two fixed test contacts: it reads them by key, clears their opt-in through the
    ''' contact class, then writes back a fixed UID for each. The steps run in that order, and a
    ''' failure anywhere jumps to the Catch, so the later steps are skipped.
    ''' </summary>
    Private Sub btn_reset_test_records_Click(sender As Object, e As EventArgs) Handles btn_reset_test_records.Click
        gv_test.DataSource = New DataTable
        gv_test.DataBind()
        Try
            Using conn As SqlConnection = databutler_external_sydavia.OpenDbConnection()
                Dim cmd_records As New SqlCommand
                cmd_records.CommandTimeout = 120 'seconds
                cmd_records.CommandText = "SELECT [Key],UID,Title,FirstName,Surname,OptIn,OptInDate,email FROM Vw12ContactDetails WHERE (" & _
                                            "[Key] = 1812001885 OR " & _
                                            "[Key] = 1812001884" & _
                                            ") ORDER BY Surname ASC"
                cmd_records.CommandType = CommandType.Text
                cmd_records.Connection = conn
                Dim dr_ As SqlDataReader = cmd_records.ExecuteReader
                Dim dt As New DataTable
                dt.Load(dr_)
                conn.Close()

                'reset optin
                For Each dr As DataRow In dt.Rows
                    ' The loop runs after the connection is closed because it works on the loaded
                    ' table. Each row's key builds a contact object with OptIn 0 and an empty
                    ' OptInDate before reset_OptIn is called on it.
                    Dim ec As New external_sydavia_contact(dr("Key"), False) With {.OptIn = 0, .OptInDate = ""}
                    ec.reset_OptIn()
                Next

            End Using
            'reset UIDs
            reset_record(1812001885, "bed34453-f86b-46da-99e5-efaaff61846e")
            ' reset_record sets the label and rethrows on error, so if the first call fails, this
            ' second call and the success message are skipped.
            reset_record(1812001884, "c04f0ae0-9bc2-4102-bf38-f0a41ac9d47b")

            ' Appended with &= rather than assigned, so it follows any text already in the label,
            ' which this handler never clears.
            lbl_feedback.Text &= "<br>Alex and Sam test records have been reset"

        Catch ex As Exception
            lbl_feedback.Text = ex.Message.ToString
        End Try

    End Sub


    ''' <summary>
    ''' Sets the UID of the view row whose Key matches contact_id to target_UID, which is sent as a
    ''' string for SQL Server to convert to a uniqueidentifier. Errors are shown in the label and
    ''' then rethrown, so the caller stops too.
    ''' </summary>
    Sub reset_record(ByVal contact_id As Int64, ByVal target_UID As String)
        Try


            Using conn As SqlConnection = databutler_external_sydavia.OpenDbConnection()
                Dim cmd_record As New SqlCommand
                cmd_record.Parameters.AddWithValue("@recordKey", SqlDbType.BigInt).Value = contact_id
                cmd_record.Parameters.AddWithValue("@new_UID", SqlDbType.UniqueIdentifier).Value = target_UID
                cmd_record.CommandText = "UPDATE Vw12ContactDetails SET Vw12ContactDetails.UID=@new_UID WHERE Vw12ContactDetails.[Key]=@recordKey"
                cmd_record.CommandType = CommandType.Text
                cmd_record.Connection = conn
                ' The affected-row count is ignored, so a key with no matching row completes
                ' without error.
                cmd_record.ExecuteNonQuery()

                conn.Close()
            End Using
        Catch ex As Exception
            lbl_feedback.Text = ex.Message.ToString
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Shows the contact with the typed key, clearing the grid and label first so that no earlier
    ''' result or message is left on screen.
    ''' </summary>
    Private Sub btn_view_record_by_key_Click(sender As Object, e As EventArgs) Handles btn_view_record_by_key.Click
        gv_test.DataSource = New DataTable
        gv_test.DataBind()

        lbl_feedback.Text = String.Empty
        Try
            Dim t_key As String = tb_view_key.Text.Trim

            If IsNumeric(t_key) Then
                Dim ec As New external_sydavia_contact
                ' IsNumeric accepts decimals and CLng rounds them, so an entry of 12.6 looks up
                ' key 13.
                Dim dt As DataTable = ec.get_external_sydavia_contact_by_Key_dt(CLng(t_key))


                ' Rows.Count is used as a Boolean: zero rows goes to the not-found branch, and any
                ' other count shows the rows.
                If dt.Rows.Count Then

                    gv_test.DataSource = dt
                    gv_test.DataBind()

                    ' Cleared only on a hit, so after a miss the key stays in the box to be
                    ' corrected.
                    tb_view_key.Text = String.Empty

                Else
                    lbl_feedback.Text = "Contact not found."

                    gv_test.DataSource = New DataTable
                    gv_test.DataBind()
                End If

            Else
                lbl_feedback.Text = "Key must be numeric"
            End If
        Catch ex As Exception
            lbl_feedback.Text = ex.Message.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the key lookup but by UID. The only input check is that the trimmed text is not
    ''' empty.
    ''' </summary>
    Private Sub btn_view_record_by_uid_Click(sender As Object, e As EventArgs) Handles btn_view_record_by_uid.Click
        gv_test.DataSource = New DataTable
        gv_test.DataBind()

        lbl_feedback.Text = String.Empty
        Try
            Dim t_uid As String = tb_view_uid.Text.Trim
            ' Length is used as a Boolean, so an empty or all-space entry (length 0) gets the
            ' prompt.
            If t_uid.Trim.Length Then
                Dim ec As New external_sydavia_contact
                Dim dt As DataTable = ec.get_external_sydavia_contact_by_UID_dt(t_uid)


                If dt.Rows.Count Then

                    gv_test.DataSource = dt
                    gv_test.DataBind()

                    tb_view_uid.Text = String.Empty

                Else
                    lbl_feedback.Text = "Contact not found."

                    gv_test.DataSource = New DataTable
                    gv_test.DataBind()
                End If

            Else
                lbl_feedback.Text = "Please enter a UID"
            End If
        Catch ex As Exception
            lbl_feedback.Text = ex.Message.ToString
        End Try
    End Sub

    Private Sub btn_zero_optin_value_by_key_Click(sender As Object, e As EventArgs) Handles btn_zero_optin_value_by_key.Click
        gv_test.DataSource = New DataTable
        gv_test.DataBind()

        lbl_feedback.Text = String.Empty
        Try
            Dim t_key As String = tb_update_key.Text.Trim
            If IsNumeric(t_key) Then
                ' Convert.ToInt64 parses whole numbers only, so an entry such as 12.6 passes
                ' IsNumeric but throws here, and its message is shown by the Catch.
                Call zero_optIn(Convert.ToInt64(t_key))
                ' zero_optIn handles its own errors and does not rethrow, so the box is cleared
                ' even when the update failed.
                tb_update_key.Text = String.Empty
            Else
                lbl_feedback.Text = "Key must be numeric"
            End If
        Catch ex As Exception
            lbl_feedback.Text = ex.Message.ToString
        End Try
    End Sub


    ''' <summary>
    ''' Sets OptIn to 0 for the given key and leaves OptInDate unchanged, unlike the reset path. The
    ''' success message is written after the Using, so it appears only when the update raised no
    ''' error, but also when no row had that key.
    ''' </summary>
    Sub zero_optIn(ByVal target_Key As Int64)
        Try


            Using conn As SqlConnection = databutler_external_sydavia.OpenDbConnection()
                Dim cmd_record As New SqlCommand
                cmd_record.Parameters.AddWithValue("@recordKey", SqlDbType.BigInt).Value = target_Key
                cmd_record.CommandText = "UPDATE Vw12ContactDetails SET Vw12ContactDetails.OptIn=0 WHERE Vw12ContactDetails.[Key]=@recordKey"
                cmd_record.CommandType = CommandType.Text
                cmd_record.Connection = conn
                cmd_record.ExecuteNonQuery()

                conn.Close()
            End Using
            lbl_feedback.Text = "Record " & target_Key & " updated."
        Catch ex As Exception
            lbl_feedback.Text = ex.Message.ToString
        End Try
    End Sub

    Private Sub btn_new_uid_value_by_key_Click(sender As Object, e As EventArgs) Handles btn_new_uid_value_by_key.Click
        gv_test.DataSource = New DataTable
        gv_test.DataBind()

        lbl_feedback.Text = String.Empty
        Try
            Dim t_key As String = tb_update_key_guid.Text.Trim
            If IsNumeric(t_key) Then
                ' generate_new_uid also catches its own errors, so the box below is cleared
                ' whether or not the update succeeded.
                Call generate_new_uid(Convert.ToInt64(t_key))
                tb_update_key_guid.Text = String.Empty
            Else
                lbl_feedback.Text = "Key must be numeric"
            End If
        Catch ex As Exception
            lbl_feedback.Text = ex.Message.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Writes a freshly generated GUID into the row's UID, so each call gives a different value.
    ''' The previous UID is not kept anywhere.
    ''' </summary>
    Sub generate_new_uid(ByVal target_Key As Int64)
        Try
            Using conn As SqlConnection = databutler_external_sydavia.OpenDbConnection()
                Dim cmd_record As New SqlCommand
                cmd_record.Parameters.AddWithValue("@recordKey", SqlDbType.BigInt).Value = target_Key
                With cmd_record
                    .Parameters.AddWithValue("@new_UID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid().ToString()
                    .CommandText = "UPDATE Vw12ContactDetails SET Vw12ContactDetails.UID=@new_UID WHERE Vw12ContactDetails.[Key]=@recordKey"
                    .CommandType = CommandType.Text
                    .Connection = conn
                End With



                cmd_record.ExecuteNonQuery()

                conn.Close()
            End Using
            lbl_feedback.Text = "Record " & target_Key & " updated."
        Catch ex As Exception
            lbl_feedback.Text = ex.Message.ToString
        End Try
    End Sub
End Class
