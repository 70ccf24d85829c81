Imports MySql.Data.MySqlClient
Imports System.Data.Common
Imports System.Data
Imports System.Text

Partial Public Class databutler


#Region "Finishes"

    ''' <summary>
    ''' Returns a one-row table whose children_csv column joins, in ascending order and separated by
    ''' commas, the ids from finish_id_csv that belong to finish_type_id. When none of them match,
    ''' group_concat gives NULL in that single row, and MySQL's group_concat_max_len setting caps
    ''' the joined length.
    ''' </summary>
    Public Shared Function get_finish_type_finishes_csv_by_finish_type_and_permitted_finishes_dt(ByVal finish_type_id As Integer, ByVal finish_id_csv As String) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = finish_type_id

            ' Each CSV element gets its own named parameter, so the ids are never written into the
            ' SQL text. An empty CSV still splits into one blank element, which gives a single
            ' condition comparing finishes.id to an empty string.
            Dim finish_id_list() As String = finish_id_csv.Split(","c)
            Dim sb_finish_id_or_list As New StringBuilder
            For finish_index As Integer = 0 To finish_id_list.Length - 1
                If finish_index > 0 Then
                    sb_finish_id_or_list.Append(" OR ")
                End If
                sb_finish_id_or_list.Append("finishes.id=@finish_id_" & finish_index.ToString)
                .Parameters.Add("@finish_id_" & finish_index.ToString, MySqlDbType.VarChar).Value = finish_id_list(finish_index).Trim
            Next

            Dim sb_sql As New StringBuilder
            ' DISTINCT inside group_concat means a repeated id such as "3,3" in the input shows up
            ' once in children_csv.
            sb_sql.Append("select group_concat(DISTINCT finishes.id ORDER BY finishes.id ASC SEPARATOR ',') as children_csv from finishes where finishes.finish_type_id=@finish_type_id ")
            sb_sql.Append("AND (" & sb_finish_id_or_list.ToString & ")")

            .CommandText = sb_sql.ToString
        End With

        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        ' The DataSet is filled before the connection closes and keeps its own copy of the rows,
        ' so the returned table can still be read after Close.
        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns finishes joined to their type's name and include_in_name flag, ordered by
    ''' display_order. The LEFT JOIN keeps a finish whose type row is missing and fills both type
    ''' columns with NULL.
    ''' </summary>
    Public Shared Function get_all_active_finishes(Optional ByVal target_active_state As Integer = 0, Optional ByVal target_public_state As Integer = 0) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command
            Dim sb As New StringBuilder

            ' The default pair (0,0) and the active-only pair (1,0) build the same filter on
            ' active=1. Only the pair (1,1) adds the public_item=1 condition.
            If target_active_state = 0 And target_public_state = 0 Then
                sb.Append("SELECT " & _
                          "finishes.*, " & _
                          "finish_types.name AS finish_type_name, " & _
                          "finish_types.include_in_name AS include_in_name " & _
                          "FROM finishes " & _
                          "LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id " & _
                          "WHERE finishes.active=1 " & _
                          "ORDER BY finishes.display_order ASC")
            ElseIf target_active_state = 1 And target_public_state = 0 Then
                sb.Append("SELECT " & _
                          "finishes.*, " & _
                          "finish_types.name AS finish_type_name, " & _
                          "finish_types.include_in_name AS include_in_name " & _
                          "FROM finishes " & _
                          "LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id " & _
                          "WHERE finishes.active=1 " & _
                          "ORDER BY finishes.display_order ASC")
            ElseIf target_active_state = 1 And target_public_state = 1 Then
                sb.Append("SELECT " & _
                          "finishes.*, " & _
                          "finish_types.name AS finish_type_name, " & _
                          "finish_types.include_in_name AS include_in_name " & _
                          "FROM finishes " & _
                          "LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id " & _
                          "WHERE finishes.active=1 AND finishes.public_item=1 " & _
                          "ORDER BY finishes.display_order ASC")
            End If

            .CommandText = sb.ToString
        End With
        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Uses the same three flag pairs as get_all_active_finishes, each narrowed to finishes whose
    ''' finish_type_id equals target_finish_type_id.
    ''' </summary>
    Public Shared Function get_finishes_by_finish_type_id(ByVal target_finish_type_id As Integer, Optional ByVal target_active_state As Integer = 0 _
                                                     , Optional ByVal target_public_state As Integer = 0) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@target_finish_type_id", MySqlDbType.Int16).Value = target_finish_type_id
            Dim sb As New StringBuilder

            ' As in get_all_active_finishes, both (0,0) and (1,0) filter on active=1, and only
            ' (1,1) also requires public_item=1.
            If target_active_state = 0 And target_public_state = 0 Then
                sb.Append("SELECT " & _
                          "finishes.*, " & _
                          "finish_types.name AS finish_type_name, " & _
                          "finish_types.include_in_name AS include_in_name " & _
                          "FROM finishes " & _
                          "LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id " & _
                          "WHERE finishes.active=1 AND finishes.finish_type_id=@target_finish_type_id " & _
                          "ORDER BY finishes.display_order ASC")
            ElseIf target_active_state = 1 And target_public_state = 0 Then
                sb.Append("SELECT " & _
                          "finishes.*, " & _
                          "finish_types.name AS finish_type_name, " & _
                          "finish_types.include_in_name AS include_in_name " & _
                          "FROM finishes " & _
                          "LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id " & _
                          "WHERE finishes.active=1 AND finishes.finish_type_id=@target_finish_type_id " & _
                          "ORDER BY finishes.display_order ASC")
            ElseIf target_active_state = 1 And target_public_state = 1 Then
                sb.Append("SELECT " & _
                          "finishes.*, " & _
                          "finish_types.name AS finish_type_name, " & _
                          "finish_types.include_in_name AS include_in_name " & _
                          "FROM finishes " & _
                          "LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id " & _
                          "WHERE finishes.active=1 AND finishes.public_item=1 AND finishes.finish_type_id=@target_finish_type_id " & _
                          "ORDER BY finishes.display_order ASC")
            End If

            .CommandText = sb.ToString

        End With
        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' The condition active&gt;=0 keeps inactive finishes as well as active ones but leaves out
    ''' negative active values, such as the -1 rows that get_expired_unused_finish_record looks for.
    ''' </summary>
    Public Shared Function get_all_finishes_by_finish_type_id(ByVal target_finish_type_id As Integer) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@target_finish_type_id", MySqlDbType.Int16).Value = target_finish_type_id
            Dim sb As New StringBuilder
            sb.Append("SELECT " & _
                      "finishes.*, " & _
                      "finish_types.name AS finish_type_name, " & _
                      "finish_types.include_in_name AS include_in_name " & _
                      "FROM finishes " & _
                      "LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id " & _
                      "WHERE finishes.active>=0 AND finishes.finish_type_id=@target_finish_type_id " & _
                      "ORDER BY finishes.display_order ASC")
            .CommandText = sb.ToString

        End With
        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Selects the same rows as get_all_finishes_by_finish_type_id but returns only the finishes
    ''' columns, with no type join, sorted alphabetically.
    ''' </summary>
    Public Shared Function get_all_finishes_by_finish_type_id_order_by_name_code(ByVal target_finish_type_id As Integer) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@target_finish_type_id", MySqlDbType.Int16).Value = target_finish_type_id
            Dim sb As New StringBuilder
            sb.Append("SELECT finishes.* FROM finishes ")
            sb.Append("WHERE finishes.active>=0 AND finishes.finish_type_id=@target_finish_type_id ")
            ' finish_code breaks ties when two finishes in the type share the same finish_name.
            sb.Append("ORDER BY finishes.finish_name ASC, finishes.finish_code asc")
            .CommandText = sb.ToString

        End With
        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function


    ''' <summary>
    ''' Builds the index listing of finishes with active&gt;=0, adds one equality condition for each
    ''' row of dt_list_filters, and then appends order_string. Every filter row must carry
    ''' filter_column, filter_value and instructor_id. Both filter_column and order_string are
    ''' written into the SQL text as they stand, so they must be a real column name and a complete
    ''' clause such as "ORDER BY finishes.display_order ASC", or an empty string.
    ''' </summary>
    Public Shared Function get_all_index_items_finish_collection_dt(ByVal order_string As String, _
                                                                    Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        With this_command
            .Connection = this_connection
            Dim sb As New StringBuilder
            sb.Append("SELECT " & _
                      "finishes.*, " & _
                      "finish_types.name AS finish_type_name, " & _
                      "finish_types.include_in_name AS include_in_name " & _
                      "FROM finishes " & _
                      "LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id " & _
                      "WHERE finishes.active >=0")

            ' test for a valid parameter collection
            If Not IsNothing(dt_list_filters) Then
                ' A filter table with no rows counts the same as no filters, so the leading AND is
                ' only added when at least one condition will follow it.
                If dt_list_filters.Rows.Count <> 0 Then
                    sb.Append(" AND")

                    Dim loop_count As Integer = 0
                    ' the filters collection exists, iterate
                    For Each this_datarow As DataRow In dt_list_filters.Rows

                        ' track the loop count so we don't apply an AND where WHERE has just been declared
                        loop_count += 1

                        'append the filter to the sql command text
                        If IsNumeric(this_datarow("filter_value").ToString) Then
                            ' the filter value is numeric, this is most likely the instructor ID. Formatting allows for multiple instructors
                            .Parameters.Add("@filter_value_" & this_datarow("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(this_datarow("filter_value").ToString)
                        Else
                            ' the value being filtered is not a number. Proceed as normal
                            .Parameters.Add("@filter_value_" & this_datarow("instructor_id").ToString, MySqlDbType.VarChar).Value = this_datarow("filter_value").ToString
                        End If

                        ' For example, the rows (finish_type_id, 5, 1) and (finish_code, BR, 2)
                        ' give "WHERE finishes.active >=0 AND finish_type_id = @filter_value_1 AND
                        ' finish_code = @filter_value_2". The value 5 is bound as a number because
                        ' IsNumeric accepts it, and BR is bound as text.
                        If loop_count > 1 Then
                            sb.Append(" AND")
                        End If

                        ' The parameter name comes from instructor_id rather than from the loop
                        ' position, so each filter row needs a distinct instructor_id. Two rows
                        ' with the same value would add the same parameter name twice.
                        sb.Append(" " & this_datarow("filter_column").ToString & " = @filter_value_" & this_datarow("instructor_id").ToString)

                    Next
                    ' end for each filter

                End If
                ' end valid detected
            End If
            ' end valid parameter collection


            sb.Append(" " & order_string)
            ' order_string follows the last filter directly. It must start with its own keyword,
            ' because the only thing placed in front of it is a single space.
            .CommandText = sb.ToString

        End With
        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns at most one finish whose active value is -1 and whose lock_timestamp is more than an
    ''' hour old. An empty table means no row qualifies, and a NULL lock_timestamp never passes the
    ''' "&lt;" test.
    ''' </summary>
    Public Shared Function get_expired_unused_finish_record() As DataTable
        Using this_Connection As MySqlConnection = OpenDbConnection()
        Dim this_Command As New MySqlCommand()
        this_Command.Connection = this_Connection
        With this_Command
            ' The cutoff is the current time minus one hour. For example, at 14:30:45.8 the cutoff
            ' is 13:30:45, because formatting and then CDate drop the fractional seconds.
            this_command.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            .CommandText = "SELECT finishes.*, " & _
                                      "finish_types.name AS finish_type_name, " & _
                                      "finish_types.include_in_name AS include_in_name " & _
                                      "FROM finishes " & _
                                      "LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id " & _
                                      "WHERE finishes.active =-1 AND finishes.lock_timestamp < @target_timestamp LIMIT 1"
        End With
        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_Command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_Connection.Close()
        this_Connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Releases the finish locks held by target_user_id by setting lock_user_id to 0 and
    ''' lock_timestamp to NULL. With a timestamp given, only locks older than it are released;
    ''' without one, every finish lock held by that user is cleared.
    ''' </summary>
    Public Shared Sub finish_unlock_all_session_records(ByVal target_user_id As Integer, _
                                                        Optional ByVal target_lock_timestamp As String = Nothing)
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        With this_command
            .Connection = this_connection

            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id

            ' target_lock_timestamp must be a string that CDate can parse. Otherwise the
            ' conversion throws before the UPDATE is sent.
            If Not IsNothing(target_lock_timestamp) Then
                ' this command is a session timeout
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE finishes SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                ' page is unloading, perform system wide check
                .CommandText = "UPDATE finishes SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If

        End With
        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        ' Fill executes the UPDATE through the adapter. No result set comes back, so the DataSet
        ' stays empty and is not used.
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Lists every finish with active&gt;=0, along with its type columns and a combined display
    ''' name, sorted by that name.
    ''' </summary>
    Public Shared Function get_report_finishes() As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command
            Dim sb As New StringBuilder
            sb.Append("SELECT ")
            sb.Append("finishes.*,")
            sb.Append("finish_types.name AS finish_type_name,")
            sb.Append("finish_types.include_in_name AS include_in_name,")
            ' NULLIF turns empty strings into NULL, and CONCAT_WS skips NULL arguments, so no
            ' stray space appears. For example, type "Oak" with finish name "Natural" gives "Oak
            ' Natural", and with an empty finish name it gives just "Oak". The alias
            ' full_name_and_type is then used in ORDER BY.
            sb.Append("CONCAT_WS(' ', NULLIF(finish_types.name, ''), " & _
                      "NULLIF(finishes.finish_name, '')) as full_name_and_type ")
            sb.Append("FROM finishes ")
            sb.Append("LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id ")
            sb.Append("WHERE finishes.active >=0 ")
            sb.Append("order by full_name_and_type ASC")


            .CommandText = sb.ToString
        End With
        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using

    End Function

#End Region

#Region "Finish Types"

    ''' <summary>
    ''' Returns the finish_types rows whose id equals finish_type_id, or an empty table when none
    ''' match.
    ''' </summary>
    Public Shared Function get_finish_type_by_id(ByVal finish_type_id As Integer) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = finish_type_id
            .CommandText = "SELECT finish_types.* FROM finish_types WHERE finish_types.id = @id ORDER BY finish_types.name ASC"
        End With
        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' An ID of 0 marks a record not yet stored: it is inserted and the new id is returned. Any
    ''' other ID updates the existing row and returns that ID. The object's ID field is not set by
    ''' the insert, so callers need the return value to learn the new id.
    ''' </summary>
    Public Shared Function save_finish_type(ByRef this_finish_type As finish_type) As Integer
        If this_finish_type.ID = 0 Then
            Return add_finish_type(this_finish_type)
        Else
            update_finish_type(this_finish_type)
            Return this_finish_type.ID
        End If
    End Function

    ''' <summary>
    ''' Inserts the finish type and then reads LAST_INSERT_ID(). MySQL keeps that value per
    ''' connection, so the query must run on this same connection, after ExecuteNonQuery and before
    ''' the connection closes.
    ''' </summary>
    Private Shared Function add_finish_type(ByRef this_finish_type As finish_type) As Integer
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command

            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_finish_type.active
            .Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_finish_type.public_item
            .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_finish_type.name
            .Parameters.Add("@description", MySqlDbType.Text).Value = this_finish_type.description
            .Parameters.Add("@SEO_phrase", MySqlDbType.VarChar).Value = this_finish_type.SEO_phrase
            .Parameters.Add("@include_in_name", MySqlDbType.Int16).Value = this_finish_type.include_in_name
            .Parameters.Add("@display_on_site", MySqlDbType.Int16).Value = this_finish_type.display_on_site
            ' lock_timestamp is bound only when IsDate accepts it. Anything else, including
            ' Nothing or an empty string, is stored as SQL NULL.
            If IsDate(this_finish_type.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_finish_type.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_finish_type.lock_user_id

            .CommandText = "INSERT INTO finish_types (active, public_item, name, description, SEO_phrase, include_in_name, display_on_site, lock_timestamp, lock_user_id) values (@active, @public_item, @name, @description, @SEO_phrase, @include_in_name, @display_on_site, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()

        End With

        Dim get_latest_ID_command As New MySqlCommand()
        get_latest_ID_command.Connection = this_connection
        get_latest_ID_command.CommandText = "SELECT LAST_INSERT_ID()"
        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = get_latest_ID_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Dim return_int As Integer = 0
        ' If the lookup does not yield exactly one row, the function returns 0, the same value
        ' save_finish_type treats as "not yet stored".
        If get_DataSet.Tables(0).Rows.Count = 1 Then
            return_int = CInt(get_DataSet.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If
        Return return_int
        End Using
    End Function

    ''' <summary>
    ''' Overwrites every stored column of the finish_types row whose id equals this_finish_type.ID
    ''' with the object's current values, including the two lock fields. If no row has that id,
    ''' nothing changes.
    ''' </summary>
    Private Shared Sub update_finish_type(ByRef this_finish_type As finish_type)
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_finish_type.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_finish_type.active
            .Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_finish_type.public_item
            .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_finish_type.name
            .Parameters.Add("@description", MySqlDbType.Text).Value = this_finish_type.description
            .Parameters.Add("@SEO_phrase", MySqlDbType.VarChar).Value = this_finish_type.SEO_phrase
            .Parameters.Add("@include_in_name", MySqlDbType.Int16).Value = this_finish_type.include_in_name
            .Parameters.Add("@display_on_site", MySqlDbType.Int16).Value = this_finish_type.display_on_site
            ' The lock_timestamp rule matches add_finish_type: a value IsDate rejects is written
            ' as NULL, which clears any existing timestamp.
            If IsDate(this_finish_type.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_finish_type.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_finish_type.lock_user_id

            .CommandText = "UPDATE finish_types SET " & _
                                              "active=@active, " & _
                                              "public_item=@public_item, " & _
                                              "name=@name, " & _
                                              "description=@description, " & _
                                              "SEO_phrase=@SEO_phrase, " & _
                                              "include_in_name=@include_in_name, " & _
                                              "display_on_site=@display_on_site, " & _
                                              "lock_timestamp=@lock_timestamp, " & _
                                              "lock_user_id=@lock_user_id " & _
                                              "WHERE id=@id"
            .ExecuteNonQuery()
        End With
        this_connection.Close()
        this_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Counts finish_types rows that share finish_type_name, leaving out the row whose id is
    ''' existing_id. Passing the record's own ID keeps it from counting itself. The result is one
    ''' row with a duplicate_count column.
    ''' </summary>
    Public Shared Function finish_type_name_duplicate_count(ByVal finish_type_name As String, ByVal existing_id As Integer) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@name", MySqlDbType.VarChar).Value = finish_type_name
            .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id
            .CommandText = "SELECT count(*) AS duplicate_count FROM finish_types WHERE name=@name AND id<>@existing_id"
        End With
        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns every finish type with active&gt;=0, sorted by name, for the index listing.
    ''' </summary>
    Public Shared Function get_all_index_items_finish_type_collection() As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection

        this_command.CommandText = "SELECT * FROM finish_types WHERE active >=0 ORDER BY name ASC"

        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Walks down from the range. The range must be active and public and belong to an active,
    ''' public collection. Its public products supply finish ids, and those finishes must be active,
    ''' public and marked display_on_tab. The types of those finishes are returned by name, but only
    ''' if they are active and public. If the range fails any of these checks, the table is empty.
    ''' </summary>
    Public Shared Function get_finish_types_by_products_in_range(ByVal target_range_id As Integer, ByVal include_seasonal As Boolean) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id
            Dim sb As New StringBuilder
            sb.Append("SELECT finish_types.* FROM finish_types WHERE finish_types.active=1 AND finish_types.public_item=1 AND finish_types.id IN ")
            sb.Append("(")
            sb.Append("SELECT finishes.finish_type_id FROM finishes ")
            sb.Append("WHERE finishes.active=1 AND finishes.public_item=1 AND finishes.display_on_tab=1 AND finishes.id in ")
            sb.Append("(")
            sb.Append("SELECT products.finish_id ")
            sb.Append("FROM products ")
            sb.Append("WHERE products.public_item=1 ")
            ' When include_seasonal is True, seasonal_finish is not checked at all, so seasonal
            ' and non-seasonal products both count.
            If include_seasonal = False Then
                ' this is a broad filter, but will handle all expected operations
                sb.Append("AND products.seasonal_finish = 0  ")
            End If
            sb.Append("AND products.range_id IN  ")
            sb.Append("(")
            sb.Append("SELECT ranges.id FROM ranges WHERE ranges.id=@target_range_id AND ranges.active=1 AND ranges.public_item=1 AND ranges.collection_id IN ")
            sb.Append("(")
            sb.Append("SELECT collections.id FROM collections WHERE collections.active=1 AND collections.public_item=1")
            sb.Append(")")
            sb.Append(")")
            sb.Append(")")
            sb.Append(")")
            sb.Append("ORDER BY finish_types.name ASC")
            .CommandText = sb.ToString

        End With
        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Gets the distinct finish types by a csv string containing ID's of products.
    ''' </summary>
    ''' <param name="product_id_csv">The product identifier CSV.</param>
    ''' <returns>System.Data.DataTable.</returns>
    Public Shared Function get_distinct_finish_types_by_products_id_csv_dt(ByVal product_id_csv As String) As DataTable
        ' Unlike get_finish_types_by_products_in_range, this query checks active flags but no
        ' public_item flags and applies no ORDER BY. GROUP BY SEO_phrase returns one row per
        ' distinct phrase, so types that share a phrase collapse into a single row.
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        With this_command
            .Connection = this_connection

            Dim sb_sql As New StringBuilder
            sb_sql.Append(" select finish_types.* from finish_types where finish_types.active=1 AND finish_types.id in ")
            sb_sql.Append("(select finishes.finish_type_id from finishes where finishes.active=1 AND finishes.display_on_tab=1 AND finishes.id in ")
            sb_sql.Append("(select products.finish_id from products where (")

            ' For example, "12, 15" builds " products.id=@product_id_0 OR
            ' products.id=@product_id_1" inside the parentheses opened just above, with the
            ' trimmed values "12" and "15".
            Dim csv_list() As String = product_id_csv.Split(","c)
            Dim target_product_list As String = String.Empty
            Dim element_index As Integer = 0
            For Each this_element In csv_list
                ' An OR is needed only once the list already holds a condition. element_index
                ' keeps each parameter name unique even when the same product id appears twice in
                ' the CSV.
                If target_product_list.Trim.Length <> 0 Then
                    target_product_list = target_product_list & " OR "
                End If
                target_product_list = target_product_list & " products.id=@product_id_" & element_index.ToString
                .Parameters.Add("@product_id_" & element_index.ToString, MySqlDbType.VarChar).Value = this_element.ToString.Trim
                element_index += 1
            Next

            sb_sql.Append(target_product_list)
            sb_sql.Append("))")
            sb_sql.Append(") GROUP BY finish_types.SEO_phrase")
            .CommandText = sb_sql.ToString
        End With

        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns only finish types with active=1, by name, with no public_item or display_on_site
    ''' check.
    ''' </summary>
    Public Shared Function get_active_finish_types() As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command
            .CommandText = "SELECT finish_types.* FROM finish_types WHERE finish_types.active=1 ORDER BY finish_types.name ASC"
        End With

        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Every choice requires display_on_site=1. The default (0,0) uses active&gt;=0, so unlike the
    ''' finish queries it includes inactive types; (1,0) requires active=1, and (1,1) also requires
    ''' public_item=1.
    ''' </summary>
    Public Shared Function get_dos_active_finish_types(Optional ByVal target_active_state As Integer = 0, Optional ByVal target_public_state As Integer = 0) As System.Data.DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        With this_command
            .Connection = this_connection
            If target_active_state = 0 And target_public_state = 0 Then
                .CommandText = "SELECT finish_types.* FROM finish_types WHERE finish_types.display_on_site=1 AND finish_types.active>=0 ORDER BY finish_types.name ASC"
            ElseIf target_active_state = 1 And target_public_state = 0 Then
                .CommandText = "SELECT finish_types.* FROM finish_types WHERE finish_types.display_on_site=1 AND finish_types.active=1 ORDER BY finish_types.name ASC"
            ElseIf target_active_state = 1 And target_public_state = 1 Then
                .CommandText = "SELECT finish_types.* FROM finish_types WHERE finish_types.display_on_site=1 AND finish_types.active=1 AND finish_types.public_item=1 ORDER BY finish_types.name ASC"
            End If
        End With

        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Builds the same query as get_dos_active_finish_types called with (1,1): types shown on site,
    ''' active and public, sorted by name.
    ''' </summary>
    Public Shared Function get_dos_active_public_finish_types() As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand()
        this_command.Connection = this_connection
        With this_command
            .CommandText = "SELECT finish_types.* FROM finish_types WHERE finish_types.display_on_site=1 AND finish_types.active=1 AND finish_types.public_item=1 ORDER BY finish_types.name ASC"
        End With

        Dim get_DataAdapter As New MySqlDataAdapter()
        get_DataAdapter.SelectCommand() = this_command
        Dim get_DataSet As New DataSet()
        get_DataAdapter.Fill(get_DataSet)

        this_connection.Close()
        this_connection.Dispose()

        Return get_DataSet.Tables(0)
        End Using
    End Function

#End Region

End Class
