' Reads and writes teaser responses, ASM mappings, associated ranges, audit records and carousel
' images in a MySQL database, returning query results as DataTables. Each method gets its own open
' connection from OpenDbConnection, binds its values as command parameters, and either executes
' the command or fills a DataSet through a MySqlDataAdapter and returns its first table. After an
' insert, the methods read SELECT LAST_INSERT_ID() on the same connection to get the new row's
' key. The save methods choose by ID: zero means insert, anything else means update. Associated
' ranges also carry lock fields, which saves set and the unlock method clears.
Imports System.Web
Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class databutler

    Private Shared Function add_teaser_response(ByRef this_teaser_response As teaser_response) As Integer

        Dim cn As MySqlConnection = OpenDbConnection()
        Try

        Dim insert_cmd As New MySqlCommand
        insert_cmd.Connection = cn
        insert_cmd.Parameters.Add("@chosen_option", MySqlDbType.VarString).Value = this_teaser_response.chosen_option
        insert_cmd.Parameters.Add("@ip_address", MySqlDbType.VarString).Value = this_teaser_response.ip_address
        ' IsDate keeps CDate from throwing. A timestamp string that does not parse, such as an
        ' empty one, is stored as NULL. A parseable one is reformatted to 24-hour text, so 2:05:09
        ' PM becomes 14:05:09.
        If IsDate(this_teaser_response.response_timestamp) Then
            insert_cmd.Parameters.Add("@response_timestamp", MySqlDbType.Timestamp).Value = CDate(this_teaser_response.response_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            insert_cmd.Parameters.Add("@response_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
        End If

        insert_cmd.CommandText = "INSERT INTO teaser_responses (chosen_option, ip_address, response_timestamp) VALUES (@chosen_option, @ip_address, @response_timestamp)"

        ' LAST_INSERT_ID is tracked per connection in MySQL, so the following query must run on
        ' this same open cn, before it is closed, to see this insert's key.
        insert_cmd.ExecuteNonQuery()
        insert_cmd = Nothing

        Dim select_cmd As New MySqlCommand
        select_cmd.Connection = cn
        select_cmd.CommandText = "SELECT LAST_INSERT_ID()"
        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        ' Closing here does not affect the result, because Fill has already copied the row into
        ' select_ds.
        cn.Close()
        cn.Dispose()

        Dim new_id As Integer = 0
        If select_ds.Tables(0).Rows.Count = 1 Then
            ' The result column has no alias, so its name is the literal expression text
            ' "LAST_INSERT_ID()".
            new_id = select_ds.Tables(0).Rows(0).Item("LAST_INSERT_ID()")
        End If

        Return new_id
        Finally
            ' Finally releases the connection even when the insert or the ID query throws. On the
            ' normal path the connection has already been closed above.
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Overwrites all three data columns of the row whose id equals the object's ID. The timestamp
    ''' follows the same parse-or-NULL rule as the insert. An ID that matches no row changes nothing
    ''' and raises no error.
    ''' </summary>
    Private Shared Sub update_teaser_response(ByRef this_teaser_response As teaser_response)

        Using cn As MySqlConnection = OpenDbConnection()

        Dim update_cmd As New MySqlCommand
        update_cmd.Connection = cn
        update_cmd.Parameters.Add("@id", MySqlDbType.Int16).Value = this_teaser_response.ID
        update_cmd.Parameters.Add("@chosen_option", MySqlDbType.VarString).Value = this_teaser_response.chosen_option
        update_cmd.Parameters.Add("@ip_address", MySqlDbType.VarString).Value = this_teaser_response.ip_address
        If IsDate(this_teaser_response.response_timestamp) Then
            update_cmd.Parameters.Add("@response_timestamp", MySqlDbType.Timestamp).Value = CDate(this_teaser_response.response_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            update_cmd.Parameters.Add("@response_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
        End If
        update_cmd.CommandText = "UPDATE teaser_responses SET chosen_option=@chosen_option, ip_address=@ip_address, response_timestamp=@response_timestamp WHERE id=@id"

        update_cmd.ExecuteNonQuery()
        update_cmd = Nothing

        cn.Close()
        cn.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Returns every teaser response, newest first. Under DESC, MySQL places rows with a NULL
    ''' response_timestamp after all dated rows.
    ''' </summary>
    Public Shared Function get_all_index_items_teaser_response_collection() As DataTable

        Using cn As MySqlConnection = OpenDbConnection()

        Dim select_cmd As New MySqlCommand
        select_cmd.Connection = cn

        select_cmd.CommandText = "SELECT teaser_responses.* FROM teaser_responses ORDER BY teaser_responses.response_timestamp DESC "

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Every method opens its own connection here and must close and dispose it. If the
    ''' "sydavia_db" entry is missing from the config, the lookup returns Nothing and reading
    ''' ConnectionString throws.
    ''' </summary>
    Public Shared Function OpenDbConnection() As MySqlConnection

        Dim cn_str As String
        cn_str = System.Configuration.ConfigurationManager.ConnectionStrings("sydavia_db").ConnectionString
        Dim cn As New MySqlConnection(cn_str)
        ' Opening here means callers receive a live connection. A bad connection string, an
        ' unreachable server or rejected credentials surface as an exception from this call,
        ' before any command is built.
        cn.Open()

        Return cn

    End Function

    ''' <summary>
    ''' Returns the asm_mapping rows with the given id. An unmatched id yields an empty table rather
    ''' than Nothing.
    ''' </summary>
    Public Shared Function get_asm_mapping(asm_mapping_id As Integer) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()

        Dim select_cmd As New MySqlCommand
        select_cmd.Connection = cn
        With select_cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = asm_mapping_id
            .CommandText = "select * from asm_mapping where id = @id"
        End With

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' A filter_asm_number of 0 means "no filter" and returns every mapping. Rows are sorted by
    ''' asm_number, then by county within each number.
    ''' </summary>
    Public Shared Function get_all_index_items_dt_asm_mapping_collection(filter_asm_number As Integer) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()

        Dim select_cmd As New MySqlCommand
        With select_cmd
            .Connection = cn
            Dim string_builder As New System.Text.StringBuilder
            string_builder.Append("SELECT * FROM asm_mapping ")
            ' With a filter of 12, the text becomes "SELECT * FROM asm_mapping WHERE
            ' asm_mapping.asm_number=@asm_number ORDER BY ...". The trailing space in each
            ' appended piece keeps the keywords apart.
            If filter_asm_number <> 0 Then
                .Parameters.Add("@asm_number", MySqlDbType.VarString).Value = filter_asm_number
                string_builder.Append("WHERE asm_mapping.asm_number=@asm_number ")
            End If
            string_builder.Append("ORDER BY asm_mapping.asm_number ASC, asm_mapping.county ASC")
            .CommandText = string_builder.ToString
        End With

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns every mapping whose county equals county_name exactly as passed, ordered by
    ''' asm_number.
    ''' </summary>
    Public Shared Function get_asm_mappings_by_county_dt(county_name As String) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()

        Dim select_cmd As New MySqlCommand
        select_cmd.Connection = cn

        With select_cmd
            .Parameters.Add("@county_name", MySqlDbType.VarString).Value = county_name
            Dim string_builder As New System.Text.StringBuilder
            string_builder.Append("SELECT * FROM asm_mapping")
            string_builder.Append(" WHERE asm_mapping.county=@county_name")
            string_builder.Append(" ORDER BY asm_mapping.asm_number ASC")
            .CommandText = string_builder.ToString
        End With

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Both conditions must match, so the result holds only the mappings for that county and that
    ''' ASM number together.
    ''' </summary>
    Public Shared Function get_asm_mappings_by_county_asm_number_dt(county_name As String, asm_number As Integer) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()

        Dim select_cmd As New MySqlCommand
        select_cmd.Connection = cn

        With select_cmd
            .Parameters.Add("@county_name", MySqlDbType.VarString).Value = county_name
            .Parameters.Add("@asm_number", MySqlDbType.VarString).Value = asm_number
            Dim string_builder As New System.Text.StringBuilder
            string_builder.Append("SELECT * FROM asm_mapping ")
            string_builder.Append("WHERE asm_mapping.county=@county_name AND asm_mapping.asm_number=@asm_number ")
            string_builder.Append("ORDER BY asm_mapping.county ASC")
            .CommandText = string_builder.ToString
        End With

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' LEFT JOINs add the display names of both linked ranges. If range_1_id or range_2_id points
    ''' to no row in ranges, the associated range is still returned, with that name column NULL.
    ''' </summary>
    Public Shared Function get_associated_range_by_id(associated_range_id As Integer) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()

        Dim select_cmd As New MySqlCommand
        select_cmd.Connection = cn
        With select_cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = associated_range_id
            Dim string_builder As New System.Text.StringBuilder
            string_builder.Append("SELECT ar.*, r1.range_name range_1_name, r2.range_name range_2_name ")
            string_builder.Append("FROM associated_ranges ar ")
            string_builder.Append("LEFT JOIN ranges r1 ON ar.range_1_id= r1.id ")
            string_builder.Append("LEFT JOIN ranges r2 ON ar.range_2_id = r2.id ")
            string_builder.Append("WHERE ar.id=@id")
            .CommandText = string_builder.ToString
        End With

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Routes on ID: 0 inserts and returns the key MySQL assigned, for example 57. Any other ID,
    ''' such as 12, updates that row and returns 12 unchanged.
    ''' </summary>
    Public Shared Function save_associated_range(ByRef this_associated_range As associated_range) As Integer

        Dim new_id As Integer

        If this_associated_range.ID = 0 Then
            new_id = add_associated_range(this_associated_range)
        Else
            update_associated_range(this_associated_range)
            new_id = this_associated_range.ID
        End If

        Return new_id

    End Function

    ''' <summary>
    ''' Inserts an associated range with its active flag, both range ids and lock fields. It returns
    ''' the new id through LAST_INSERT_ID on the same connection, or 0 when that query does not
    ''' yield exactly one row.
    ''' </summary>
    Private Shared Function add_associated_range(ByRef this_associated_range As associated_range) As Integer

        Using cn As MySqlConnection = OpenDbConnection()

        Dim insert_cmd As New MySqlCommand
        insert_cmd.Connection = cn
        insert_cmd.Parameters.Add("@active", MySqlDbType.Int16).Value = this_associated_range.active
        insert_cmd.Parameters.Add("@range_1_id", MySqlDbType.Int16).Value = this_associated_range.range_1_id
        insert_cmd.Parameters.Add("@range_2_id", MySqlDbType.Int16).Value = this_associated_range.range_2_id
        ' Unlike the teaser methods, a lock_timestamp that passes IsDate is handed to the
        ' parameter as is, without reformatting. One that fails IsDate is stored as NULL.
        If IsDate(this_associated_range.lock_timestamp) Then
            insert_cmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_associated_range.lock_timestamp
        Else
            insert_cmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        insert_cmd.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_associated_range.lock_user_id
        insert_cmd.CommandText = "INSERT INTO associated_ranges (active, range_1_id, range_2_id, lock_timestamp, lock_user_id) values (@active, @range_1_id, @range_2_id, @lock_timestamp, @lock_user_id)"

        insert_cmd.ExecuteNonQuery()
        insert_cmd = Nothing

        Dim select_cmd As New MySqlCommand
        select_cmd.Connection = cn
        select_cmd.CommandText = "SELECT LAST_INSERT_ID()"
        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Dim new_id As Integer = 0
        If select_ds.Tables(0).Rows.Count = 1 Then
            new_id = select_ds.Tables(0).Rows(0).Item("LAST_INSERT_ID()")
        End If

        Return new_id
        End Using

    End Function

    ''' <summary>
    ''' Rewrites every column of the row with the given ID, including the lock fields. Passing
    ''' lock_user_id 0 and a non-date lock_timestamp therefore clears the lock.
    ''' </summary>
    Private Shared Sub update_associated_range(ByRef this_associated_range As associated_range)

        Using cn As MySqlConnection = OpenDbConnection()

        Dim update_cmd As New MySqlCommand
        update_cmd.Connection = cn
        update_cmd.Parameters.Add("@id", MySqlDbType.Int16).Value = this_associated_range.ID
        update_cmd.Parameters.Add("@active", MySqlDbType.Int16).Value = this_associated_range.active
        update_cmd.Parameters.Add("@range_1_id", MySqlDbType.Int16).Value = this_associated_range.range_1_id
        update_cmd.Parameters.Add("@range_2_id", MySqlDbType.Int16).Value = this_associated_range.range_2_id
        If IsDate(this_associated_range.lock_timestamp) Then
            update_cmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_associated_range.lock_timestamp
        Else
            update_cmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        update_cmd.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_associated_range.lock_user_id
        update_cmd.CommandText = "UPDATE associated_ranges SET active=@active, range_1_id=@range_1_id, range_2_id=@range_2_id, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"

        update_cmd.ExecuteNonQuery()
        update_cmd = Nothing

        cn.Close()
        cn.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Returns all associated ranges with active of 0 or more, which leaves out rows marked -1.
    ''' Rows are ordered by the joined first range name.
    ''' </summary>
    Public Shared Function get_all_index_items_associated_range_collection() As DataTable

        Using cn As MySqlConnection = OpenDbConnection()

        Dim select_cmd As New MySqlCommand
        With select_cmd
            .Connection = cn
            Dim string_builder As New System.Text.StringBuilder
            string_builder.Append("SELECT ar.*, r1.range_name range_1_name, r2.range_name range_2_name ")
            string_builder.Append("FROM associated_ranges ar ")
            string_builder.Append("LEFT JOIN ranges r1 ON ar.range_1_id= r1.id ")
            string_builder.Append("LEFT JOIN ranges r2 ON ar.range_2_id = r2.id ")
            string_builder.Append("WHERE ar.active>= 0 ORDER BY range_1_name ASC")
            .CommandText = string_builder.ToString
        End With

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Matches the target on either side of the pair, so the association between ranges 4 and 9 is
    ''' found for target 4 and for target 9. Rows with active -1 are excluded.
    ''' </summary>
    Public Shared Function get_associated_ranges_by_range_id(target_range_id As Integer) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()

        Dim select_cmd As New MySqlCommand
        With select_cmd
            .Connection = cn
            .Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id
            Dim string_builder As New System.Text.StringBuilder
            string_builder.Append("SELECT ar.*, r1.range_name range_1_name, r2.range_name range_2_name ")
            string_builder.Append("FROM associated_ranges ar ")
            string_builder.Append("LEFT JOIN ranges r1 ON ar.range_1_id= r1.id ")
            string_builder.Append("LEFT JOIN ranges r2 ON ar.range_2_id = r2.id ")
            string_builder.Append("WHERE ar.active>= 0 AND (ar.range_1_id=@target_range_id OR ar.range_2_id=@target_range_id) ORDER BY range_1_name ASC")
            .CommandText = string_builder.ToString
        End With

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' target_id has no declared type, and its value is passed straight to the Int16 parameter.
    ''' Deleting an id that does not exist removes nothing and raises no error.
    ''' </summary>
    Public Shared Sub delete_associated_range(target_id)

        Using cn As MySqlConnection = OpenDbConnection()

        Dim delete_cmd As New MySqlCommand
        delete_cmd.Connection = cn
        delete_cmd.Parameters.Add("@id", MySqlDbType.Int16).Value = target_id
        delete_cmd.CommandText = "DELETE FROM associated_ranges WHERE id=@id"
        delete_cmd.ExecuteNonQuery()

        cn.Close()
        cn.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Each filter row must have instructor_id, filter_column and filter_value columns. Each row
    ''' adds one equality condition to the base active filter. order_string is appended verbatim, so
    ''' the caller supplies the ORDER BY keywords themselves.
    ''' </summary>
    Public Shared Function get_all_index_items_associated_range_collection_dt(order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable

        Dim cn As MySqlConnection = OpenDbConnection()
        Try

        Dim select_cmd As New MySqlCommand
        With select_cmd
            .Connection = cn
            Dim string_builder As New System.Text.StringBuilder
            string_builder.Append("SELECT ar.*, r1.range_name range_1_name, r2.range_name range_2_name ")
            string_builder.Append("FROM associated_ranges ar ")
            string_builder.Append("LEFT JOIN ranges r1 ON ar.range_1_id= r1.id ")
            string_builder.Append("LEFT JOIN ranges r2 ON ar.range_2_id = r2.id ")
            ' The query always starts with a WHERE clause, so every filter condition joins it with
            ' AND.
            string_builder.Append("WHERE ar.active >=0")
            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count <> 0 Then
                    string_builder.Append(" AND")
                    Dim count As Integer = 0
                    For Each filter_row As DataRow In dt_list_filters.Rows
                        'Look for filter value in filter string, if yes add to where clause
                        count = count + 1
                        ' filter_value must convert to an integer, because CInt throws on text
                        ' like "abc". The parameter name comes from instructor_id, so each row
                        ' gets its own placeholder.
                        .Parameters.Add("@filter_value_" + filter_row("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(filter_row("filter_value").ToString)
                        If count > 1 Then
                            string_builder.Append(" AND")
                        End If
                        ' Column names cannot be bound as parameters, so they are spliced into the
                        ' SQL text. Before that, they must match a pattern of letters, digits,
                        ' underscores and dots. "ar.range_1_id" passes, while a name containing
                        ' spaces, quotes or semicolons throws.
                        If Not Regex.IsMatch(filter_row("filter_column").ToString, "^[A-Za-z0-9_.]+$") OrElse Not Regex.IsMatch(filter_row("instructor_id").ToString, "^[A-Za-z0-9_]+$") Then
                            Throw New ArgumentException("Invalid filter column.")
                        End If
                        ' For rows (3, ar.range_1_id, 7) and (5, ar.active, 1), this produces "
                        ' AND ar.range_1_id = @filter_value_3 AND ar.active = @filter_value_5".
                        ' The values 7 and 1 are bound to those names.
                        string_builder.Append(" " + filter_row("filter_column").ToString + " = " + "@filter_value_" + filter_row("instructor_id").ToString)
                    Next
                End If
            End If
            ' An empty or Nothing order_string skips the check. Otherwise only letters, digits,
            ' underscores, dots, commas, backticks and spaces are allowed, so "ORDER BY
            ' range_1_name ASC" passes.
            If Not String.IsNullOrEmpty(order_string) AndAlso Not Regex.IsMatch(order_string, "^[A-Za-z0-9_.,` ]*$") Then
                Throw New ArgumentException("Invalid order string.")
            End If
            string_builder.Append(" " + order_string)
            .CommandText = string_builder.ToString
        End With

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        Finally
            ' Finally releases the connection when the pattern checks throw an ArgumentException,
            ' or when the query fails.
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Finds at most one row, because of LIMIT 1, that is marked active -1 and whose lock is older
    ''' than one hour. Rows with a NULL lock_timestamp never satisfy the comparison and are never
    ''' returned.
    ''' </summary>
    Public Shared Function get_expired_unused_associated_range_record() As DataTable

        Using cn As MySqlConnection = OpenDbConnection()

        Dim select_cmd As New MySqlCommand
        With select_cmd
            .Connection = cn
            ' The cutoff is now minus one hour, formatted to whole seconds and parsed back. A
            ' current time of 14:30:45.8 gives a cutoff of 13:30:45.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(Microsoft.VisualBasic.DateInterval.Hour, -1, Now()).ToString("yyyy-MM-dd HH:mm:ss"))
            Dim string_builder As New System.Text.StringBuilder
            string_builder.Append("SELECT ar.*, r1.range_name range_1_name, r2.range_name range_2_name ")
            string_builder.Append("FROM associated_ranges ar ")
            string_builder.Append("LEFT JOIN ranges r1 ON ar.range_1_id= r1.id ")
            string_builder.Append("LEFT JOIN ranges r2 ON ar.range_2_id = r2.id ")
            string_builder.Append("WHERE ar.active =-1 AND ar.lock_timestamp < @target_timestamp LIMIT 1")
            .CommandText = string_builder.ToString
        End With

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Clears the lock on every associated range held by target_user_id. When target_lock_timestamp
    ''' is given, only locks taken before that moment are cleared, so newer ones stay in place.
    ''' </summary>
    Public Shared Sub associated_range_unlock_all_session_records(target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)

        Dim cn As MySqlConnection = OpenDbConnection()
        Try

        Dim select_cmd As New MySqlCommand
        With select_cmd
            .Connection = cn
            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id
            If Not IsNothing(target_lock_timestamp) Then
                ' A non-Nothing string that is not a date makes CDate throw before the command
                ' runs.
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE associated_ranges SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE associated_ranges SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If
        End With

        ' Fill executes the UPDATE through the adapter. The filled DataSet is never read
        ' afterwards.
        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        Finally
        ' The connection is closed in Finally, so it is released whether or not the update
        ' succeeds.
        cn.Close()
        cn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the audit rows with the given id, or an empty table if there are none.
    ''' </summary>
    Public Shared Function get_audit_by_id(audit_id As Integer) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()

        Dim select_cmd As New MySqlCommand
        select_cmd.Connection = cn
        With select_cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = audit_id
            .CommandText = "SELECT * FROM audit WHERE id=@id"
        End With

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Always inserts a new audit row, even when an ID is already present, and returns the new key.
    ''' This is unlike the save methods that route on ID.
    ''' </summary>
    Public Shared Function save_audit(ByRef this_audit As audit) As Integer

        Dim cn As MySqlConnection = OpenDbConnection()
        Try

        Dim insert_cmd As New MySqlCommand
        insert_cmd.Connection = cn

        With insert_cmd
            .Parameters.Add("@user_id", MySqlDbType.Int16).Value = this_audit.user_id
            ' There is no IsDate guard here, so audit_timestamp must parse as a date or CDate
            ' throws and nothing is inserted.
            .Parameters.Add("@audit_timestamp", MySqlDbType.DateTime).Value = CDate(this_audit.audit_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            .Parameters.Add("@item_name", MySqlDbType.VarString).Value = this_audit.item_name
            ' The before and after snapshots are stored as MediumBlob data. A Nothing array is
            ' stored as NULL instead of an empty blob.
            If Not IsNothing(this_audit.original_data_byte_array) Then
                .Parameters.Add("@original_data_byte_array", MySqlDbType.MediumBlob).Value = this_audit.original_data_byte_array
            Else
                .Parameters.Add("@original_data_byte_array", MySqlDbType.MediumBlob).Value = DBNull.Value
            End If
            If Not IsNothing(this_audit.new_data_byte_array) Then
                .Parameters.Add("@new_data_byte_array", MySqlDbType.MediumBlob).Value = this_audit.new_data_byte_array
            Else
                .Parameters.Add("@new_data_byte_array", MySqlDbType.MediumBlob).Value = DBNull.Value
            End If

            .CommandText = "INSERT INTO audit (user_id, audit_timestamp, item_name, original_data_byte_array, new_data_byte_array) values (@user_id, @audit_timestamp, @item_name, @original_data_byte_array, @new_data_byte_array)"

            .ExecuteNonQuery()
        End With
        insert_cmd = Nothing

        Dim select_cmd As New MySqlCommand
        select_cmd.Connection = cn
        select_cmd.CommandText = "SELECT LAST_INSERT_ID()"
        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Dim new_id As Integer = 0
        If select_ds.Tables(0).Rows.Count = 1 Then
            ' Returns 0 if the ID query does not yield exactly one row. Otherwise it returns the
            ' key of the audit row just inserted on this connection.
            new_id = select_ds.Tables(0).Rows(0).Item("LAST_INSERT_ID()")
        End If

        Return new_id
        Finally
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns every audit row, grouped by user and in time order within each user.
    ''' </summary>
    Public Shared Function get_all_index_items_audit_collection() As DataTable

        Using cn As MySqlConnection = OpenDbConnection()

        Dim select_cmd As New MySqlCommand
        select_cmd.Connection = cn
        select_cmd.CommandText = "SELECT audit.* FROM audit ORDER BY user_id ASC, audit_timestamp ASC"

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        End Using

    End Function



    ''' <summary>
    ''' Builds the WHERE clause only when filters exist. The first condition follows WHERE directly,
    ''' and later ones are prefixed with AND. The caller's order_string is appended after the same
    ''' pattern check as the associated-range list.
    ''' </summary>
    Public Shared Function get_all_index_items_audit_collection_dt(order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable

        Dim cn As MySqlConnection = OpenDbConnection()
        Try

        Dim select_cmd As New MySqlCommand
        With select_cmd
            .Connection = cn
            Dim string_builder As New System.Text.StringBuilder
            string_builder.Append("SELECT audit.* FROM audit")
            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count <> 0 Then
                    string_builder.Append(" WHERE")
                    Dim count As Integer = 0
                    For Each filter_row As DataRow In dt_list_filters.Rows
                        'Look for filter value in filter string, if yes add to where clause
                        count = count + 1
                        ' Numeric text is bound as an integer and anything else as a string, so
                        ' "42" matches as 42 and "login" as text. IsNumeric also accepts "3.7",
                        ' which CInt turns into 4.
                        If IsNumeric(filter_row("filter_value").ToString) Then
                            .Parameters.Add("@filter_value_" + filter_row("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(filter_row("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" + filter_row("instructor_id").ToString, MySqlDbType.VarString).Value = filter_row("filter_value").ToString
                        End If
                        If count > 1 Then
                            string_builder.Append(" AND")
                        End If
                        If Not Regex.IsMatch(filter_row("filter_column").ToString, "^[A-Za-z0-9_.]+$") OrElse Not Regex.IsMatch(filter_row("instructor_id").ToString, "^[A-Za-z0-9_]+$") Then
                            Throw New ArgumentException("Invalid filter column.")
                        End If
                        string_builder.Append(" " + filter_row("filter_column").ToString + " = " + "@filter_value_" + filter_row("instructor_id").ToString)
                    Next
                End If
            End If
            If Not String.IsNullOrEmpty(order_string) AndAlso Not Regex.IsMatch(order_string, "^[A-Za-z0-9_.,` ]*$") Then
                Throw New ArgumentException("Invalid order string.")
            End If
            ' With an empty order_string, only a trailing space is added and the rows come back in
            ' the server's default order.
            string_builder.Append(" " + order_string)
            .CommandText = string_builder.ToString
        End With

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        Finally
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns all columns of the carousel image with the given id. An unknown id gives an empty
    ''' table.
    ''' </summary>
    Public Shared Function get_carousel_image_by_id(carousel_image_id As Integer) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()

        Dim select_cmd As New MySqlCommand
        select_cmd.Connection = cn
        With select_cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = carousel_image_id
            Dim string_builder As New System.Text.StringBuilder
            string_builder.Append("SELECT ")
            string_builder.Append("carousel_images.* ")
            string_builder.Append("FROM carousel_images ")
            string_builder.Append("WHERE carousel_images.id=@id")
            .CommandText = string_builder.ToString
        End With

        Dim select_da As New MySqlDataAdapter
        select_da.SelectCommand = select_cmd
        Dim select_ds As New DataSet
        select_da.Fill(select_ds)

        cn.Close()
        cn.Dispose()

        Return select_ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Uses the same routing as the other save methods. ID 0 inserts and returns the new key, and
    ''' any other ID updates that image and returns its existing ID.
    ''' </summary>
    Public Shared Function save_carousel_image(ByRef this_carousel_image As carousel_image) As Integer

        Dim new_id As Integer

        If this_carousel_image.ID = 0 Then
            new_id = add_carousel_image(this_carousel_image)
        Else
            update_carousel_image(this_carousel_image)
            new_id = this_carousel_image.ID
        End If

        Return new_id

    End Function

End Class
