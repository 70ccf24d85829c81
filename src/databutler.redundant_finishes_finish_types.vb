' Data-access routines on the shared databutler class that read and write redundant finishes and
' redundant finish types in MySQL. Each method opens its own connection through OpenDbConnection,
' builds a parameterised MySqlCommand, runs it through a MySqlDataAdapter into a new DataSet and
' hands back the first table, except save_redundant_finish_type, which writes. Methods that take
' comma-separated ids turn each id into its own numbered parameter joined with OR. Column names
' supplied by callers for filters and sorting are wrapped in backticks, and sort text must pass
' build_redundant_finish_order_by_clause before it reaches SQL. Records with active = -1 and the
' lock_user_id and lock_timestamp columns support a locking scheme that the expiry and unlock
' methods act on.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class databutler

    ''' <summary>
    ''' Returns the finishes with active &gt;= 0 that no product in the given range uses yet, with
    ''' their type name, include_in_name flag and a combined display name, sorted by that display
    ''' name.
    ''' </summary>
    Public Shared Function get_available_redundant_finishes_by_range(range_id As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("redundant_finishes.*,")
            sql_string.Append("redundant_finish_types.name AS finish_type_name,")
            sql_string.Append("redundant_finish_types.include_in_name AS include_in_name,")
            ' NULLIF turns an empty string into NULL and CONCAT_WS skips NULLs, so no stray space
            ' appears: type "Brushed" with finish "Nickel" gives "Brushed Nickel", while an empty
            ' or missing type gives just "Nickel".
            sql_string.Append("CONCAT_WS(' ', NULLIF(redundant_finish_types.name, ''), NULLIF(redundant_finishes.finish_name, '')) as full_name_and_type ")
            sql_string.Append("FROM redundant_finishes ")
            sql_string.Append("LEFT JOIN redundant_finish_types ON redundant_finishes.finish_type_id=redundant_finish_types.id ")
            ' active >= 0 leaves out rows with active = -1, the state that
            ' get_expired_unused_redundant_finish_record looks for.
            sql_string.Append("WHERE redundant_finishes.active >=0 AND ")
            sql_string.Append("(redundant_finishes.id NOT IN ")
            ' The subquery lists every finish already used by a product in this range, so the
            ' outer query keeps only finishes the range could still take.
            sql_string.Append("(SELECT products.finish_id FROM products WHERE products.range_id = @range_id) ")
            sql_string.Append(") ")
            sql_string.Append("order by full_name_and_type ASC")
            .CommandText = sql_string.ToString
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        ' A SELECT that matches nothing still yields Tables(0), with its columns and no rows, so
        ' callers get an empty table rather than an error.
        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns the active = 1 finishes whose finish_code equals the given code, with type name and
    ''' include_in_name flag, ordered by finish_name; the query allows several rows to share a code.
    ''' </summary>
    Public Shared Function get_current_active_redundant_finishes_by_finish_code(finish_code As String) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand
            .Parameters.Add("@finish_code", MySqlDbType.VarChar).Value = finish_code
            .CommandText = "SELECT redundant_finishes.*, redundant_finish_types.name AS finish_type_name,redundant_finish_types.include_in_name AS include_in_name FROM redundant_finishes LEFT JOIN redundant_finish_types ON redundant_finishes.finish_type_id=redundant_finish_types.id WHERE redundant_finishes.active=1 AND redundant_finishes.finish_code=@finish_code order by redundant_finishes.finish_name ASC"
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    Public Shared Function get_distinct_redundant_finishes_by_products_id_csv_dt(product_id_csv As String) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection
            Dim sql_string As New StringBuilder
            'Build up a query removing unrequired products
            sql_string.Append("select redundant_finishes.* from redundant_finishes where redundant_finishes.active=1 AND redundant_finishes.display_on_tab=1 AND redundant_finishes.id in ")
            sql_string.Append("(select products.finish_id from products where (")
            ' Splitting an empty string gives one empty element, so the loop always adds at least
            ' one condition; a Nothing argument throws on Split.
            Dim product_id_array As String() = product_id_csv.Split(",")
            Dim sql_csv As String = String.Empty
            Dim product_id_index As Integer = 0
            For Each this_product_id As String In product_id_array
                ' Each fragment starts with a space, so the trimmed length is tested; on the first
                ' pass sql_csv is empty and no leading OR is written.
                If sql_csv.Trim.Length <> 0 Then
                    sql_csv = sql_csv & " OR "
                End If
                product_id_index = product_id_index + 1
                .Parameters.Add("@product_id_" & product_id_index.ToString, MySqlDbType.VarChar).Value = this_product_id.Trim
                sql_csv = sql_csv & " products.id=@product_id_" & product_id_index.ToString
            Next
            sql_string.Append(sql_csv)
            sql_string.Append(")")

            ' Grouping by SEO_phrase gives one row per distinct phrase, so finishes that share a
            ' phrase appear once.
            sql_string.Append(") group by redundant_finishes.SEO_phrase asc")
            .CommandText = sql_string.ToString
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns a one-row table whose children_csv column holds the ids of every finish of the given
    ''' type, distinct and ascending, so ids 4, 9, 2 give "2,4,9"; GROUP_CONCAT yields NULL there
    ''' when no finish has the type.
    ''' </summary>
    Public Shared Function get_finish_type_redundant_finishes_csv_by_finish_type_dt(finish_type_id As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand
            .Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = finish_type_id
            Dim sql_string As New StringBuilder
            sql_string.Append("select group_concat(DISTINCT redundant_finishes.id ORDER BY redundant_finishes.id ASC SEPARATOR ',') as children_csv from redundant_finishes where redundant_finishes.finish_type_id=@finish_type_id")
            .CommandText = sql_string.ToString
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns, for the ranges in range_id_csv, the redundant_products finish ids with each finish
    ''' name and a range id, sorted by range then finish.
    ''' </summary>
    Public Shared Function get_redundant_finishes_and_range_parent_by_range_id_csv_dt(range_id_csv As String) As DataTable

        Dim ReturnTable As New DataTable
        ' Blank input returns a DataTable with no columns, so callers reading a column by name
        ' must first check for rows.
        If range_id_csv.Trim.Length = 0 Then
            Return ReturnTable
        End If

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection
            Dim sql_string_where_clause As New StringBuilder
            Dim range_id_index As Integer = 0
            For Each this_range_id As String In range_id_csv.Split(",")
                If range_id_index > 0 Then
                    sql_string_where_clause.Append(" OR ")
                End If
                range_id_index = range_id_index + 1
                .Parameters.Add("@range_id_" & range_id_index.ToString, MySqlDbType.VarChar).Value = this_range_id.Trim
                sql_string_where_clause.Append("redundant_products.range_id=@range_id_" & range_id_index.ToString)
            Next
            Dim sql_string As New StringBuilder
            sql_string.Append("select redundant_products.range_id, redundant_products.finish_id, redundant_finishes.finish_name from redundant_products ")
            sql_string.Append("left join redundant_finishes on redundant_finishes.id = redundant_products.finish_id ")
            sql_string.Append("where (" & sql_string_where_clause.ToString & ") ")
            ' Grouping by finish_id gives one row per finish across all the listed ranges, even
            ' when several ranges use it.
            sql_string.Append("GROUP BY redundant_products.finish_id order by range_id asc, finish_id asc")
            .CommandText = sql_string.ToString
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Like get_finish_type_redundant_finishes_csv_by_finish_type_dt, but only ids that also appear
    ''' in finish_id_csv are kept: type 3 with "5,8,11", where only 5 and 11 have type 3, gives
    ''' "5,11".
    ''' </summary>
    Public Shared Function get_redundant_finish_type_finishes_csv_by_finish_type_and_permitted_finishes_dt(finish_type_id As Integer, finish_id_csv As String) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand
            .Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = finish_type_id
            Dim sql_string_where_clause As New StringBuilder
            Dim finish_id_index As Integer = 0
            ' There is no blank-input guard here; an empty csv still adds one condition bound to
            ' an empty string, and Nothing throws on Split.
            For Each this_finish_id As String In finish_id_csv.Split(",")
                If finish_id_index > 0 Then
                    sql_string_where_clause.Append(" OR ")
                End If
                finish_id_index = finish_id_index + 1
                .Parameters.Add("@finish_id_" & finish_id_index.ToString, MySqlDbType.VarChar).Value = this_finish_id.Trim
                sql_string_where_clause.Append("redundant_finishes.id=@finish_id_" & finish_id_index.ToString)
            Next
            Dim sql_string As New StringBuilder
            sql_string.Append("select group_concat(DISTINCT redundant_finishes.id ORDER BY redundant_finishes.id ASC SEPARATOR ',') as children_csv from redundant_finishes where redundant_finishes.finish_type_id=@finish_type_id ")
            ' The OR list is wrapped in parentheses so it stays inside the AND with the type test;
            ' without them any single id would match regardless of type.
            sql_string.Append("AND (" & sql_string_where_clause.ToString & ")")
            .CommandText = sql_string.ToString
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Lists finishes with active &gt;= 0 plus type name and include_in_name, optionally narrowed
    ''' by equality filters and sorted by order_string, which must be empty or a validated "order
    ''' by" clause.
    ''' </summary>
    Public Shared Function get_all_index_items_redundant_finish_collection_dt(order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection
            'Build up an sql string containing the order by string, and any filters provided
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT redundant_finishes.*, redundant_finish_types.name AS finish_type_name, redundant_finish_types.include_in_name AS include_in_name FROM redundant_finishes LEFT JOIN redundant_finish_types ON redundant_finishes.finish_type_id=redundant_finish_types.id WHERE redundant_finishes.active >=0")
            ' Each filter row must carry filter_column and filter_value; a missing column throws
            ' when the row is read.
            If IsNothing(dt_list_filters) = False Then
                If dt_list_filters.Rows.Count <> 0 Then

                    Dim filter_value_application_count As Integer = 0
                    sql_string.Append(" AND")
                    For Each this_row As DataRow In dt_list_filters.Rows
                        filter_value_application_count = filter_value_application_count + 1
                        Dim filter_parameter_name As String = "@filter_value_" & filter_value_application_count.ToString
                        ' Numeric text such as "5" is bound as a number through CInt, and anything
                        ' else such as "oak" as a string, so the comparison matches the column's
                        ' type.
                        If IsNumeric(this_row.Item("filter_value").ToString) = True Then
                            .Parameters.Add(filter_parameter_name, MySqlDbType.Int16).Value = CInt(this_row.Item("filter_value").ToString)
                        Else
                            .Parameters.Add(filter_parameter_name, MySqlDbType.VarChar).Value = this_row.Item("filter_value").ToString
                        End If
                        If filter_value_application_count > 1 Then
                            sql_string.Append(" AND")
                        End If
                        ' Each dot-separated part is backtick-quoted with embedded backticks
                        ' doubled, so "redundant_finishes.active" becomes
                        ' `redundant_finishes`.`active` and the text stays a single identifier.
                        Dim filter_column As String = String.Join(".", this_row.Item("filter_column").ToString.Split("."c).Select(Function(column_part) "`" & column_part.Trim.Replace("`", "``") & "`"))
                        sql_string.Append(" " & filter_column & " = " & filter_parameter_name)
                    Next
                End If
            End If

            ' An empty order_string adds nothing, while invalid text throws ArgumentException
            ' here, before any query runs.
            sql_string.Append(" " & build_redundant_finish_order_by_clause(order_string))
            .CommandText = sql_string.ToString
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Rebuilds a caller's sort text as a quoted ORDER BY clause: "order by name asc,
    ''' redundant_finishes.id desc" becomes "ORDER BY `name` ASC, `redundant_finishes`.`id` DESC";
    ''' empty or Nothing input returns an empty string.
    ''' </summary>
    Private Shared Function build_redundant_finish_order_by_clause(order_string As String) As String

        ' If() maps Nothing to an empty string so Trim never runs on a null reference.
        Dim order_text As String = If(order_string, String.Empty).Trim
        If order_text.Length = 0 Then
            Return String.Empty
        End If
        ' The text must begin with "order by" in any case, with any whitespace between the words;
        ' Singleline lets the captured term list span line breaks.
        Dim order_match As Match = Regex.Match(order_text, "^order\s+by\s+(.+)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not order_match.Success Then
            Throw New ArgumentException("Invalid order clause.", "order_string")
        End If
        Dim order_terms As New List(Of String)
        ' Terms are split on commas, so a trailing comma leaves an empty term that the next check
        ' rejects.
        For Each this_term As String In order_match.Groups(1).Value.Split(","c)
            Dim term_parts As String() = this_term.Trim.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            ' A term may be a column alone or a column and a direction; "name asc nulls" has three
            ' parts and is rejected.
            If term_parts.Length = 0 OrElse term_parts.Length > 2 Then
                Throw New ArgumentException("Invalid order clause.", "order_string")
            End If
            Dim order_column As String = String.Join(".", term_parts(0).Split("."c).Select(Function(column_part) "`" & column_part.Trim.Replace("`", "``") & "`"))
            If term_parts.Length = 2 Then
                ' Direction is matched case-insensitively and written back in upper case, so
                ' "desc" becomes "DESC"; any other word throws.
                Dim order_direction As String = term_parts(1).ToUpperInvariant
                If order_direction <> "ASC" AndAlso order_direction <> "DESC" Then
                    Throw New ArgumentException("Invalid order clause.", "order_string")
                End If
                order_column = order_column & " " & order_direction
            End If
            order_terms.Add(order_column)
        Next
        Return "ORDER BY " & String.Join(", ", order_terms)

    End Function

    ''' <summary>
    ''' Returns at most one finish with active = -1 whose lock is more than an hour old, with type
    ''' name and include_in_name, or an empty table when none qualifies.
    ''' </summary>
    Public Shared Function get_expired_unused_redundant_finish_record() As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand
            'Declare the target time of an hour ago, to find records locked on the database more than an hour ago by design
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now()).ToString("yyyy-MM-dd HH:mm:ss"))
            .CommandText = "SELECT redundant_finishes.*, redundant_finish_types.name AS finish_type_name, redundant_finish_types.include_in_name AS include_in_name FROM redundant_finishes LEFT JOIN redundant_finish_types ON redundant_finishes.finish_type_id=redundant_finish_types.id WHERE redundant_finishes.active =-1 AND redundant_finishes.lock_timestamp < @target_timestamp LIMIT 1"
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Clears the lock on every finish held by target_user_id, or, when target_lock_timestamp is
    ''' given, only on those locked before that time.
    ''' </summary>
    Public Shared Sub redundant_finish_unlock_all_session_records(target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection
            'Lookup all redundant_finishes that belong to the same lock user as the target, and set them to unlocked.
            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id
            If IsNothing(target_lock_timestamp) = False Then
                ' CDate throws InvalidCastException on text that is not a date; the comparison is
                ' strict, so a lock taken exactly at the given time stays.
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE redundant_finishes SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE redundant_finishes SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If

        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        ' Fill runs the UPDATE; no result rows come back and the data set is left unused.
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Same columns and ordering as get_available_redundant_finishes_by_range, but covering every
    ''' finish with active &gt;= 0 rather than only those a range does not use.
    ''' </summary>
    Public Shared Function get_report_redundant_finishes() As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand

            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("redundant_finishes.*,")
            sql_string.Append("redundant_finish_types.name AS finish_type_name,")
            sql_string.Append("redundant_finish_types.include_in_name AS include_in_name,")
            sql_string.Append("CONCAT_WS(' ', NULLIF(redundant_finish_types.name, ''), NULLIF(redundant_finishes.finish_name, '')) as full_name_and_type ")
            sql_string.Append("FROM redundant_finishes ")
            sql_string.Append("LEFT JOIN redundant_finish_types ON redundant_finishes.finish_type_id=redundant_finish_types.id ")
            sql_string.Append("WHERE redundant_finishes.active >=0 ")
            sql_string.Append("order by full_name_and_type ASC")
            .CommandText = sql_string.ToString
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function


#Region "Redundant Finish Type"

    ''' <summary>
    ''' Returns the finish type rows with the given id, or an empty table when there are none.
    ''' </summary>
    Public Shared Function get_redundant_finish_type_by_id(redundant_finish_type_id As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand
            .Parameters.Add("@id", MySqlDbType.Int16).Value = redundant_finish_type_id
            .CommandText = "SELECT redundant_finish_types.* FROM redundant_finish_types WHERE redundant_finish_types.id = @id ORDER BY redundant_finish_types.name ASC"
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Inserts or updates one finish type keyed on the ID the caller has already set, and returns
    ''' that same ID; the shown code does not change the ByRef object.
    ''' </summary>
    Public Shared Function save_redundant_finish_type(ByRef this_redundant_finish_type As redundant_finish_type) As Integer

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim DupCount_DataSet As New DataSet
        Dim DupCount_Adaptor As New MySqlDataAdapter
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection
            'Populate the parameter values according to the object supplied
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_redundant_finish_type.ID
            .Parameters.Add("@redundant_status", MySqlDbType.Int16).Value = this_redundant_finish_type.redundant_status
            If IsDate(this_redundant_finish_type.redundant_timestamp) Then
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = CDate(this_redundant_finish_type.redundant_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_redundant_finish_type.active
            .Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_redundant_finish_type.public_item
            .Parameters.Add("@live", MySqlDbType.Int16).Value = this_redundant_finish_type.live

            .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_redundant_finish_type.name
            .Parameters.Add("@description", MySqlDbType.Text).Value = this_redundant_finish_type.description
            .Parameters.Add("@SEO_phrase", MySqlDbType.VarChar).Value = this_redundant_finish_type.SEO_phrase
            .Parameters.Add("@include_in_name", MySqlDbType.Int16).Value = this_redundant_finish_type.include_in_name
            .Parameters.Add("@display_on_site", MySqlDbType.Int16).Value = this_redundant_finish_type.display_on_site

            If IsDate(this_redundant_finish_type.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_redundant_finish_type.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_redundant_finish_type.lock_user_id

            .CommandText = "SELECT count(*) AS duplicate_count FROM redundant_finish_types WHERE id=@id"
        End With

        'Check for a potential duplicate
        DupCount_Adaptor.SelectCommand = this_DbCommand
        DupCount_Adaptor.Fill(DupCount_DataSet)
        ' A count of zero means no row has this id, so the record is inserted with the caller's
        ' id; otherwise every column of the existing row is overwritten.
        If DupCount_DataSet.Tables(0).Rows(0)("duplicate_count") = 0 Then
            'This is a unique entry, add the record
            With this_DbCommand
                .CommandText = "INSERT INTO redundant_finish_types (id, active, public_item, live, redundant_status, redundant_timestamp, name, description, SEO_phrase, include_in_name, display_on_site, lock_timestamp, lock_user_id) values (@id, @active, @public_item, @live, @redundant_status, @redundant_timestamp, @name, @description, @SEO_phrase, @include_in_name, @display_on_site, @lock_timestamp, @lock_user_id)"
                .ExecuteNonQuery()
            End With
        Else
            'The record already exists, perform an update
            With this_DbCommand
                ' The WHERE id=@id keeps the update to the one row; setting id to the same value
                ' leaves it unchanged.
                .CommandText = "UPDATE redundant_finish_types SET id=@id, active=@active, public_item=@public_item, live=@live, redundant_status=@redundant_status, redundant_timestamp=@redundant_timestamp, name=@name, description=@description, SEO_phrase=@SEO_phrase, include_in_name=@include_in_name, display_on_site=@display_on_site, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
                .ExecuteNonQuery()
            End With
        End If
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_redundant_finish_type.ID
        End Using

    End Function

    ''' <summary>
    ''' Returns a one-row table whose duplicate_count counts other types with the same name,
    ''' skipping existing_id, so renaming type 4 to "Satin" while type 9 is named "Satin" gives 1.
    ''' </summary>
    Public Shared Function redundant_finish_type_name_duplicate_count(redundant_finish_type_name As String, existing_id As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand
            .Parameters.Add("@name", MySqlDbType.VarChar).Value = redundant_finish_type_name
            .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id
            .CommandText = "SELECT count(*) AS duplicate_count FROM redundant_finish_types WHERE name=@name AND id<>@existing_id"
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns all finish types with active &gt;= 0, sorted by name.
    ''' </summary>
    Public Shared Function get_all_index_items_redundant_finish_type_collection() As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand
            .CommandText = "SELECT * FROM redundant_finish_types WHERE active >=0 ORDER BY name ASC"
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Walks from the range to its products, then to their finishes flagged display_on_tab, then to
    ''' those finishes' types, returning each type once because IN removes repeats.
    ''' </summary>
    Public Shared Function get_redundant_finish_types_by_products_in_range(target_range_id As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand
            .Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id
            .CommandText = "select redundant_finish_types.* from redundant_finish_types where redundant_finish_types.id in (select redundant_finishes.finish_type_id from redundant_finishes where redundant_finishes.display_on_tab=1 AND redundant_finishes.id in (select products.finish_id from products where products.range_id=@target_range_id)) order by redundant_finish_types.name asc"
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Unlike get_distinct_redundant_finishes_by_products_id_csv_dt, this reads redundant_products,
    ''' requires both the type and the finish to be active, and returns one row per type SEO_phrase.
    ''' </summary>
    Public Shared Function get_distinct_redundant_finish_types_by_products_id_csv_dt(product_id_csv As String) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection
            Dim sql_string As New StringBuilder
            'Build up a query removing unrequired products
            sql_string.Append(" select redundant_finish_types.* from redundant_finish_types where redundant_finish_types.active=1 AND redundant_finish_types.id in ")
            sql_string.Append("(select redundant_finishes.finish_type_id from redundant_finishes where redundant_finishes.active=1 AND redundant_finishes.display_on_tab=1 AND redundant_finishes.id in ")
            sql_string.Append("(select redundant_products.finish_id from redundant_products where (")
            Dim product_id_array As String() = product_id_csv.Split(",")
            Dim sql_csv As String = String.Empty
            Dim product_id_index As Integer = 0
            For Each this_product_id As String In product_id_array
                If sql_csv.Trim.Length <> 0 Then
                    sql_csv = sql_csv & " OR "
                End If
                product_id_index = product_id_index + 1
                .Parameters.Add("@product_id_" & product_id_index.ToString, MySqlDbType.VarChar).Value = this_product_id.Trim
                sql_csv = sql_csv & " redundant_products.id=@product_id_" & product_id_index.ToString
            Next
            sql_string.Append(sql_csv)
            sql_string.Append("))")

            sql_string.Append(") GROUP BY redundant_finish_types.SEO_phrase")
            .CommandText = sql_string.ToString
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns the finish types with active = 1, sorted by name.
    ''' </summary>
    Public Shared Function get_active_redundant_finish_types() As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand
            .CommandText = "SELECT redundant_finish_types.* FROM redundant_finish_types WHERE redundant_finish_types.active=1 ORDER BY redundant_finish_types.name ASC"
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Same as get_active_redundant_finish_types but also requires display_on_site = 1.
    ''' </summary>
    Public Shared Function get_dos_active_redundant_finish_types() As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand
            .CommandText = "SELECT redundant_finish_types.* FROM redundant_finish_types WHERE redundant_finish_types.display_on_site=1 AND redundant_finish_types.active=1 ORDER BY redundant_finish_types.name ASC"
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' For finish ids such as "3,7", returns the redundant finish types those rows of the finishes
    ''' table point to, each with one matching finish id and the type name; blank input returns a
    ''' table with no columns.
    ''' </summary>
    Public Shared Function get_finishes_and_redundant_finish_types_by_finish_id_csv_dt(finish_id_csv As String) As DataTable

        Dim ReturnTable As New DataTable
        If finish_id_csv.Trim.Length = 0 Then
            Return ReturnTable
        End If

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection
            Dim sql_string_where_clause As New StringBuilder
            Dim finish_id_index As Integer = 0
            For Each this_finish_id As String In finish_id_csv.Split(",")
                If finish_id_index > 0 Then
                    sql_string_where_clause.Append(" OR ")
                End If
                finish_id_index = finish_id_index + 1
                .Parameters.Add("@finish_id_" & finish_id_index.ToString, MySqlDbType.VarChar).Value = this_finish_id.Trim
                sql_string_where_clause.Append("finishes.id=@finish_id_" & finish_id_index.ToString)
            Next
            Dim sql_string As New StringBuilder
            sql_string.Append("select finishes.id as finish_id, redundant_finish_types.id as redundant_finish_type_id, redundant_finish_types.name as redundant_finish_type_name from redundant_finish_types ")
            sql_string.Append("left join finishes on finishes.finish_type_id = redundant_finish_types.id ")
            ' Filtering on finishes.id drops every type with no listed finish, so the LEFT JOIN
            ' here behaves like an inner join.
            sql_string.Append("where (" & sql_string_where_clause.ToString & ") ")
            ' Grouping by type id gives one row per type even when several listed finishes share
            ' it.
            sql_string.Append("GROUP BY redundant_finish_types.id ")
            .CommandText = sql_string.ToString
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns the finish types flagged display_on_site that some finish used by a product in any
    ''' listed range points to, sorted by name; there is no blank-input guard, and Nothing throws on
    ''' Split.
    ''' </summary>
    Public Shared Function get_dos_active_redundant_finish_types_in_use_by_ranges(range_id_csv As String) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        With this_DbCommand
            Dim sql_string_where_clause As New StringBuilder
            Dim range_id_index As Integer = 0
            For Each this_range_id As String In range_id_csv.Split(",")
                If range_id_index > 0 Then
                    sql_string_where_clause.Append(" OR ")
                End If
                range_id_index = range_id_index + 1
                .Parameters.Add("@range_id_" & range_id_index.ToString, MySqlDbType.VarChar).Value = this_range_id.Trim
                sql_string_where_clause.Append("ranges.id=@range_id_" & range_id_index.ToString)
            Next
            Dim sql_string As New StringBuilder
            sql_string.Append("select * from redundant_finish_types where redundant_finish_types.display_on_site=1 AND redundant_finish_types.id IN ")
            sql_string.Append("(")
            sql_string.Append("select finishes.finish_type_id from finishes where finishes.id in")
            sql_string.Append("(")
            sql_string.Append("select products.finish_id from products where products.range_id in")
            sql_string.Append("(")
            ' The innermost subquery turns the numbered range parameters into range ids; the outer
            ' levels map those to product finishes and then to finish types.
            sql_string.Append("select ranges.id from ranges where (" & sql_string_where_clause.ToString & ")")
            sql_string.Append(")")
            sql_string.Append(")")
            sql_string.Append(") order by redundant_finish_types.name ASC")
            .CommandText = sql_string.ToString
        End With

        Dim this_DataSet As New DataSet
        Dim this_Adaptor As New MySqlDataAdapter
        this_Adaptor.SelectCommand = this_DbCommand
        this_Adaptor.Fill(this_DataSet)
        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

#End Region

End Class
