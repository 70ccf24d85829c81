Imports System.Data.Common
Imports System.Text
Imports MySql.Data.MySqlClient
Imports System.Text.RegularExpressions

''' <summary>
''' Fills each finish's separate red, green and blue values from its rgb text.
''' </summary>
Public Class populate_rgb
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Reads every finish and parses its rgb text, such as "rgb(12,34,56)". The regex takes what
    ''' lies between the first pair of brackets, giving "12,34,56". That splits into three parts,
    ''' which become r=12, g=34 and b=56. Only those three fields are set before Save.
    ''' </summary>
    Private Sub btn_populate_finish_rgb_values_Click(sender As Object, e As EventArgs) Handles btn_populate_finish_rgb_values.Click

        Me.lbl_feedback.Text = String.Empty

        Dim int_total_updated = 0

        'get datatable of finishes
        Dim dt_colours = Me.get_finishes_dt
        ' Each row is handled on its own. A part that is not numeric makes CType throw, which ends
        ' the whole run. Rows saved before that point stay saved.
        For Each dr_colour As DataRow In dt_colours.Rows

            'get value from rgb column in table
            If dr_colour("rgb").Trim.Length <> 0 Then

                ' When there are no brackets the match fails and the captured value is empty.
                ' Splitting it gives one element, so the row is skipped by the count check below.
                Dim string_rgb = Regex.Match(CType(dr_colour("rgb").trim, String), "\(([^)]*)\)").Groups(1).Value

                Dim rgb_values = string_rgb.Split(","c)

                'only populate rgb values when have all three values
                If rgb_values.Count = 3 Then
                    Dim colour = New finish(CType(dr_colour("id"), Integer), False)
                    With colour
                        .r_value = CType(rgb_values(0), Integer)
                        .g_value = CType(rgb_values(1), Integer)
                        .b_value = CType(rgb_values(2), Integer)
                        .Save()
                        ' The counter only counts rows that reached Save. Blank or malformed rows
                        ' do not add to it.
                        int_total_updated += 1
                    End With
                End If
            End If
        Next

        ' The label shows the count and the server's current time.
        Me.lbl_feedback.Text = String.Format("{0} Finish rgb cols populated {1}", int_total_updated, Now.ToString)

    End Sub

    ''' <summary>
    ''' Follows the same parsing and saving steps as the finishes handler. It reads the
    ''' redundant_finishes table and saves through redundant_finish.
    ''' </summary>
    Private Sub btn_populate_redundant_finish_rgb_values_Click(sender As Object, e As EventArgs) Handles btn_populate_redundant_finish_rgb_values.Click

        Me.lbl_feedback.Text = String.Empty

        Dim int_total_updated = 0

        'get datatable of redundant finishes
        Dim dt_colours = Me.get_redundant_finishes_dt
        For Each dr_colour As DataRow In dt_colours.Rows

            'get value from rgb column in table
            If dr_colour("rgb").Trim.Length <> 0 Then

                ' Same bracket capture as above. For example "rgb(1, 2, 3)" yields "1, 2, 3"
                ' before the split.
                Dim string_rgb = Regex.Match(CType(dr_colour("rgb").trim, String), "\(([^)]*)\)").Groups(1).Value

                Dim rgb_values = string_rgb.Split(","c)

                'only populate rgb values when have all three values
                If rgb_values.Count = 3 Then
                    Dim colour = New redundant_finish(CType(dr_colour("id"), Integer), False)
                    With colour
                        .r_value = CType(rgb_values(0), Integer)
                        .g_value = CType(rgb_values(1), Integer)
                        .b_value = CType(rgb_values(2), Integer)
                        .Save()
                        int_total_updated += 1
                    End With
                End If
            End If
        Next

        Me.lbl_feedback.Text = String.Format("{0} Redundant finish rgb cols populated {1}", int_total_updated, Now.ToString)

    End Sub

    ''' <summary>
    ''' Reads every finishes row with active &gt;= 0, in ascending id order. The connection string
    ''' comes from the "sydavia_db" entry in configuration.
    ''' </summary>
    Public Function get_finishes_dt() As DataTable

        Dim return_datatable = New DataTable
        Dim str_sql_statement = New StringBuilder
        Dim ds_temp As DataSet

        'connection to db
        Dim conn_string As String = System.Configuration.ConfigurationManager _
                                            .ConnectionStrings("sydavia_db") _
                                            .ConnectionString

        Dim conn_db As New MySqlConnection(conn_string)
        ' The Finally block closes and disposes the connection even if Open or Fill throws. The
        ' exception still reaches the caller.
        Try
        conn_db.Open()
        Dim cmd_db As New MySqlCommand
        cmd_db.Connection = conn_db

        'build the sql statement
        With str_sql_statement
            .Append("SELECT * FROM finishes WHERE active>=0 ORDER BY id ASC")
        End With
        cmd_db.CommandText = str_sql_statement.ToString

        'get the data adapter
        Dim da_temp As DbDataAdapter
        da_temp = New MySqlDataAdapter()
        da_temp.SelectCommand = cmd_db
        ds_temp = New DataSet
        ' Fill opens no second connection here, since the command's connection is already open.
        da_temp.Fill(ds_temp)

        Finally
        'close db connection
        conn_db.Close()
        conn_db.Dispose()
        End Try

        ' The single SELECT produces exactly one result table, which is Tables(0).
        Return ds_temp.Tables(0)

    End Function

    ''' <summary>
    ''' Works like get_finishes_dt but reads the redundant_finishes table. It uses the same active
    ''' and ordering filter.
    ''' </summary>
    Public Function get_redundant_finishes_dt() As DataTable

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
            .Append("SELECT * FROM redundant_finishes WHERE active>=0  ORDER BY id ASC")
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

End Class
