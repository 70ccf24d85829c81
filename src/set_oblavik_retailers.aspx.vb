Imports System.Data.Common
Imports System.Text
Imports MySql.Data.MySqlClient

''' <summary>
''' Sets the oblavik flag on retailers listed in the temp_oblavik table.
''' </summary>
Public Class set_oblavik_retailers
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request, postbacks included. It clears the feedback and binds the grid to an
    ''' empty table before any click handler runs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Me.lbl_feedback.Text = String.Empty

        Me.gv_test.DataSource = New DataTable
        Me.gv_test.DataBind()

    End Sub

    ''' <summary>
    ''' For each temp_oblavik row, finds retailers that match both its account number and its
    ''' postcode. Only a unique match gets the flag. Rows with no match or several matches are left
    ''' alone.
    ''' </summary>
    Private Sub btn_action_Click(sender As Object, e As EventArgs) Handles btn_action.Click

        Dim dt As DataTable = get_dt_temp_oblavik()
        Dim int_total As Integer = 0
        Dim sb_feedback As New StringBuilder
        For Each dr As DataRow In dt.Rows
            Dim retailers = New retailer_collection
            ' The account number text is trimmed and converted to Integer. A non-numeric value
            ' throws and stops the run, while retailers already updated keep their flag.
            retailers.get_retailers_by_account_number_and_postcode(CType(dr("account_number").ToString.Trim, Integer), dr("postcode").ToString.Trim)
            If retailers.Count = 1 Then

                For Each r As retailer In retailers
                    r.update_oblavik_retailer_flag(1)
                    ' The postcode is HTML-encoded because the label text is rendered as markup.
                    sb_feedback.Append("<br>Retailer updated: " & CStr(r.account_number) & "," & Server.HtmlEncode(r.postcode))
                    int_total += 1
                Next

            End If
        Next
        ' The count line is written first. The per-retailer lines are appended after it.
        Me.lbl_feedback.Text = CStr(int_total) & " retailers updated"

        Me.lbl_feedback.Text += sb_feedback.ToString

    End Sub

    ''' <summary>
    ''' Returns all temp_oblavik rows in id order. It opens its own connection from the "sydavia_db"
    ''' configuration entry and always closes it in Finally.
    ''' </summary>
    Public Function get_dt_temp_oblavik() As DataTable

        Dim return_datatable = New DataTable
        Dim str_sql_statement = New StringBuilder
        Dim ds_temp As DataSet

        'connection to db
        Dim conn_string As String = System.Configuration.ConfigurationManager _
                                            .ConnectionStrings("sydavia_db") _
                                            .ConnectionString

        Dim conn_db As New MySqlConnection(conn_string)
        Try
        conn_db.Open()
        Dim cmd_db As New MySqlCommand
        cmd_db.Connection = conn_db

        'build the sql statement
        With str_sql_statement
            .Append("SELECT * FROM temp_oblavik ORDER BY id ASC")
        End With
        cmd_db.CommandText = str_sql_statement.ToString

        'get the data adapter
        Dim da_temp As DbDataAdapter
        da_temp = New MySqlDataAdapter()
        da_temp.SelectCommand = cmd_db
        ds_temp = New DataSet
        da_temp.Fill(ds_temp)

        Finally
        'close db connection
        conn_db.Close()
        conn_db.Dispose()
        End Try

        Return ds_temp.Tables(0)

    End Function

    ''' <summary>
    ''' Makes no changes; it lists the rows btn_action would skip. Rows with no match go in one
    ''' list, rows with several matches in another, and unique matches are not shown.
    ''' </summary>
    Private Sub btn_list_Click(sender As Object, e As EventArgs) Handles btn_list.Click

        Dim dt As DataTable = get_dt_temp_oblavik()
        Dim sb_feedback As New StringBuilder
        Dim sb_feedback_multiple As New StringBuilder
        For Each dr As DataRow In dt.Rows
            Dim retailers = New retailer_collection
            retailers.get_retailers_by_account_number_and_postcode(CType(dr("account_number").ToString.Trim, Integer), dr("postcode").ToString.Trim)
            Dim int_count As Integer = retailers.Count

            If int_count = 0 Then
                sb_feedback.Append("<br>0 matches " & dr("account_number").ToString.Trim & " " & dr("postcode").ToString.Trim)
            ElseIf int_count > 1 Then
                ' The match count is shown, e.g. "<br>2 matches 1234 AB1 2CD".
                sb_feedback_multiple.Append("<br>" & CStr(retailers.Count) & " matches " & dr("account_number").ToString.Trim & " " & dr("postcode").ToString.Trim)
            End If

        Next

        Me.lbl_feedback.Text = "Non matches<br>" & sb_feedback.ToString

        Me.lbl_feedback.Text += "<br><br>Multiple matches<br>" & sb_feedback_multiple.ToString

    End Sub
End Class
