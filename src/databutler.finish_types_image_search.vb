Imports MySql.Data.MySqlClient
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Partial Public Class databutler

    '###############################################################################################################################################################

    Public Shared Function get_finishes_and_finish_types_by_finish_id_csv_dt(finish_id_csv As String, Optional target_active_state As Integer = 0, Optional target_public_state As Integer = 0) As DataTable
        ' Returns one row per finish type that owns at least one of the listed finishes, with that
        ' type's id and name plus one matching finish id. The table stays empty, with no columns,
        ' when the list is blank.
        Dim dt_results As New DataTable

        ' A nonzero trimmed length converts to True, so a csv of only spaces skips the query
        ' entirely. A Nothing csv throws here on Trim.
        If finish_id_csv.Trim.Length Then
            ' Every query method in this class follows the same pattern: take a connection from
            ' databutler.OpenDbConnection, build one MySqlCommand on it, run that command through
            ' MySqlDataAdapter.Fill, and then close and dispose the connection in a Finally block.
            Dim cso As MySqlConnection = databutler.OpenDbConnection
            Dim cmd As MySqlCommand = New MySqlCommand
            Dim data_adapter As MySqlDataAdapter
            Dim ds As DataSet
            cmd.Connection = cso

            ' Build the finish filter
            Dim sb_finish_filter As StringBuilder = New StringBuilder
            ' Each comma-separated id gets its own numbered parameter and OR term. For "3, 7" the
            ' filter becomes finishes.id=@finish_id_0 OR finishes.id=@finish_id_1, with the values
            ' "3" and "7" after Trim removes the space.
            Dim finish_ids() As String = finish_id_csv.Split(","c)
            For i As Integer = 0 To finish_ids.Length - 1
                If i > 0 Then sb_finish_filter.Append(" OR ")
                sb_finish_filter.Append("finishes.id=@finish_id_" & i)
                ' AddWithValue binds each id as a string, so the comparison with the numeric id
                ' column happens on the server.
                cmd.Parameters.AddWithValue("@finish_id_" & i, finish_ids(i).Trim)
            Next

            ' Build sql state
            Dim sb_sql_state As StringBuilder = New StringBuilder
            ' Only three flag pairs build a statement: 0/0 applies no state filter, 1/0 requires
            ' both the finish and its finish type to be active, and 1/1 also requires both to be
            ' public. Any other pair, such as 0/1, leaves the command without statement text.
            If target_active_state = 0 And target_public_state = 0 Then
                sb_sql_state.Append("SELECT finishes.id as finish_id, finish_types.id as finish_type_id, finish_types.name as finish_type_name from finish_types ")
                sb_sql_state.Append("left join finishes on finishes.finish_type_id = finish_types.id ")
                ' Although written as a left join, the where clause on finishes.id keeps only
                ' finish types that have at least one listed finish.
                sb_sql_state.Append("where (" & sb_finish_filter.ToString & ") ")
                ' Grouping by finish type collapses several matching finishes of one type into a
                ' single row. finish_id is not aggregated, so it carries one of that type's
                ' matched finish ids.
                sb_sql_state.Append("GROUP BY finish_types.id ")
            ElseIf target_active_state = 1 And target_public_state = 0 Then
                ' Uses the same select and join as the unfiltered branch, but both tables' active
                ' flags must be 1.
                sb_sql_state.Append("SELECT finishes.id as finish_id, finish_types.id as finish_type_id, finish_types.name as finish_type_name from finish_types ")
                sb_sql_state.Append("left join finishes on finishes.finish_type_id = finish_types.id ")
                sb_sql_state.Append("WHERE finishes.active=1 AND finish_types.active=1 AND (" & sb_finish_filter.ToString & ") ")
                sb_sql_state.Append("GROUP BY finish_types.id ")
            ElseIf target_active_state = 1 And target_public_state = 1 Then
                ' Adds public_item=1 on both tables to the active conditions of the previous
                ' branch.
                sb_sql_state.Append("SELECT finishes.id as finish_id, finish_types.id as finish_type_id, finish_types.name as finish_type_name from finish_types ")
                sb_sql_state.Append("left join finishes on finishes.finish_type_id = finish_types.id ")
                sb_sql_state.Append("WHERE finishes.active=1 AND finishes.public_item=1 AND finish_types.active=1 AND finish_types.public_item=1 AND (" & sb_finish_filter.ToString & ") ")
                sb_sql_state.Append("GROUP BY finish_types.id ")
            End If
            ' The OR filter is always wrapped in parentheses so its terms cannot escape the AND
            ' conditions before it.
            cmd.CommandText = sb_sql_state.ToString

            ds = New DataSet
            data_adapter = New MySqlDataAdapter
            data_adapter.SelectCommand = cmd
            ' The Finally block runs whether or not Fill succeeds. An exception from Fill still
            ' reaches the caller after the connection is closed.
            Try
                data_adapter.Fill(ds)
            Finally
                cso.Close()
                cso.Dispose()
            End Try
            ' Fill adds the result set as the first table of the DataSet, and that table replaces
            ' the empty placeholder created at the top.
            dt_results = ds.Tables(0)
        End If

        Return dt_results
    End Function

    ''' <summary>
    ''' Walks down from collections to ranges, products, finishes and finish types. At each level it
    ''' keeps only active and public rows; products need only public_item. The result is the
    ''' displayable finish types used by products in the listed ranges, sorted by name. Unlike the
    ''' finish-list methods there is no blank-list check, so a Nothing csv throws at Split.
    ''' </summary>
    Public Shared Function get_dos_active_public_finish_types_in_use_by_ranges(range_id_csv As String) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso

        ' Build the range filter
        Dim sb_range_filter As StringBuilder = New StringBuilder
        ' For "12,15" the range filter becomes ranges.id=@range_id_0 OR ranges.id=@range_id_1,
        ' with each value trimmed and bound as a string.
        Dim range_ids() As String = range_id_csv.Split(","c)
        For i As Integer = 0 To range_ids.Length - 1
            If i > 0 Then sb_range_filter.Append(" OR ")
            sb_range_filter.Append("ranges.id=@range_id_" & i)
            cmd.Parameters.AddWithValue("@range_id_" & i, range_ids(i).Trim)
        Next

        ' Build sql state
        Dim sb_sql_state As StringBuilder = New StringBuilder
        ' The tab characters only indent the generated SQL text. Nesting comes from the
        ' parentheses, and each one opened here is closed by a later append, innermost first.
        sb_sql_state.Append("SELECT * FROM finish_types WHERE finish_types.display_on_site=1 AND finish_types.active=1 AND finish_types.public_item=1 AND finish_types.id IN ")
        sb_sql_state.Append(vbTab & "( ")
        sb_sql_state.Append(vbTab & vbTab & "SELECT finishes.finish_type_id FROM finishes WHERE finishes.active=1 AND finishes.public_item=1 AND finishes.id IN ")
        sb_sql_state.Append(vbTab & vbTab & vbTab & "( ")
        sb_sql_state.Append(vbTab & vbTab & vbTab & vbTab & "SELECT products.finish_id FROM products WHERE products.public_item=1 AND products.range_id IN ")
        sb_sql_state.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "(")
        ' A range qualifies only if it is active, public and in the id list, and belongs to a
        ' collection that is itself active and public.
        sb_sql_state.Append(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "SELECT ranges.id FROM ranges WHERE ranges.active=1 AND ranges.public_item=1 AND (" & sb_range_filter.ToString & ") AND ranges.collection_id IN ")
        sb_sql_state.Append(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "( ")
        sb_sql_state.Append(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "SELECT collections.id FROM collections WHERE collections.active=1 AND collections.public_item=1 ")
        sb_sql_state.Append(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ") ")
        sb_sql_state.Append(vbTab & vbTab & vbTab & vbTab & vbTab & ") ")
        sb_sql_state.Append(vbTab & vbTab & vbTab & ") ")
        sb_sql_state.Append(vbTab & ")")
        ' ORDER BY follows the closing parenthesis with no space between them; the parenthesis
        ' already separates the tokens for the SQL parser.
        sb_sql_state.Append("ORDER BY finish_types.name ASC ")
        cmd.CommandText = sb_sql_state.ToString

        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        ' The result carries every finish_types column because of SELECT *.
        Return ds.Tables(0)

    End Function

    '###############################################################################################################################################################

    Public Shared Sub delete_finish_type(finish_type_id As Integer)
        ' Deletes the finish type row with the given id. The DELETE runs through the adapter's
        ' Fill, which executes the command even though there is no result set, so the DataSet gets
        ' no table and is discarded. Rows in other tables that refer to this id are not changed
        ' here.
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        ' The id is bound with the Int16 type, as are the other single-id parameters in this
        ' class.
        cmd.Parameters.Add("@id", MySqlDbType.Int16).Value = finish_type_id
        cmd.CommandText = "DELETE FROM finish_types WHERE finish_types.id=@id"
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns a single row whose children_csv column lists the finish type ids of all finishes
    ''' used by products in the given range, comma-separated and without repeats, e.g. "2,5,9".
    ''' GROUP_CONCAT aggregates over all matched rows, so a range with no products still yields one
    ''' row, with children_csv as DBNull.
    ''' </summary>
    Public Shared Function get_range_finish_types_csv_by_range_dt(target_range_id As Integer) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        cmd.Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id
        ' DISTINCT inside GROUP_CONCAT removes repeats when several finishes of one type appear in
        ' the range. The order of ids in the list is not fixed by an ORDER BY.
        cmd.CommandText = "select group_concat(DISTINCT finishes.finish_type_id SEPARATOR ',') as children_csv from finishes where finishes.id in (select products.finish_id from products where products.range_id=@target_range_id)"
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function


    ''' <summary>
    ''' Mirrors get_range_finish_types_csv_by_range_dt against the redundant_finishes and
    ''' redundant_products tables and returns the same single-row children_csv shape.
    ''' </summary>
    Public Shared Function get_redundant_range_finish_types_csv_by_range_dt(target_range_id As Integer) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        cmd.Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id
        cmd.CommandText = "select group_concat(DISTINCT redundant_finishes.finish_type_id SEPARATOR ',') as children_csv from redundant_finishes where redundant_finishes.id in (select redundant_products.finish_id from redundant_products where redundant_products.range_id=@target_range_id)"
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Works like get_range_finish_types_csv_by_range_dt but considers only products whose
    ''' finish_id is in finish_id_csv. The csv therefore holds the finish types reachable from those
    ''' permitted finishes within the range.
    ''' </summary>
    Public Shared Function get_range_finish_types_csv_by_range_and_permitted_finishes_dt(target_range_id As Integer, finish_id_csv As String) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        cmd.Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id

        Dim sb_sql_state As StringBuilder = New StringBuilder
        Dim sb_finish_id As New StringBuilder
        Dim finish_ids() As String = finish_id_csv.Split(","c)
        ' The clause is built complete with its leading AND and parentheses. For range 4 and
        ' "10,11" the subquery ends with range_id=@target_range_id AND
        ' (products.finish_id=@finish_id_0 OR products.finish_id=@finish_id_1).
        sb_finish_id.Append("AND (")
        For i As Integer = 0 To finish_ids.Length - 1
            If i > 0 Then sb_finish_id.Append(" OR ")
            sb_finish_id.Append("products.finish_id=@finish_id_" & i)
            cmd.Parameters.AddWithValue("@finish_id_" & i, finish_ids(i).Trim)
        Next
        sb_finish_id.Append(")")
        sb_sql_state.Append("select group_concat(DISTINCT finishes.finish_type_id SEPARATOR ',') as children_csv from finishes where finishes.id in ")
        ' The range parameter and the finish-id terms must both hold for a product to count.
        sb_sql_state.Append("(select products.finish_id from products where products.range_id=@target_range_id " & sb_finish_id.ToString() & ")")
        cmd.CommandText = sb_sql_state.ToString
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    '###############################################################################################################################################################

    Public Shared Function get_redundant_finishes_and_finish_types_by_finish_id_csv_dt(finish_id_csv As String) As DataTable
        ' Redundant-table counterpart of get_finishes_and_finish_types_by_finish_id_csv_dt,
        ' without the state options. Finish types are still read from finish_types but matched
        ' through redundant_finishes ids, giving one row per finish type.
        Dim dt_results As New DataTable

        ' A blank list again returns an empty DataTable with no columns, and Nothing throws on
        ' Trim.
        If finish_id_csv.Trim.Length Then
            Dim cso As MySqlConnection = databutler.OpenDbConnection
            Dim cmd As MySqlCommand = New MySqlCommand
            Dim data_adapter As MySqlDataAdapter
            Dim ds As DataSet
            cmd.Connection = cso

            ' Build the finish filter
            Dim sb_finish_filter As StringBuilder = New StringBuilder
            Dim finish_ids() As String = finish_id_csv.Split(","c)
            For i As Integer = 0 To finish_ids.Length - 1
                If i > 0 Then sb_finish_filter.Append(" OR ")
                sb_finish_filter.Append("redundant_finishes.id=@finish_id_" & i)
                cmd.Parameters.AddWithValue("@finish_id_" & i, finish_ids(i).Trim)
            Next

            ' Build sql state
            Dim sb_sql_state As StringBuilder = New StringBuilder
            sb_sql_state.Append("select redundant_finishes.id as finish_id, finish_types.id as finish_type_id, finish_types.name as finish_type_name from finish_types ")
            sb_sql_state.Append("left join redundant_finishes on redundant_finishes.finish_type_id = finish_types.id ")
            ' As in the non-redundant version, the where clause on redundant_finishes.id removes
            ' finish types with no listed finish.
            sb_sql_state.Append("where (" & sb_finish_filter.ToString & ") ")
            sb_sql_state.Append("GROUP BY finish_types.id ")

            cmd.CommandText = sb_sql_state.ToString
            ds = New DataSet
            data_adapter = New MySqlDataAdapter
            data_adapter.SelectCommand = cmd
            Try
                data_adapter.Fill(ds)
            Finally
                cso.Close()
                cso.Dispose()
            End Try
            dt_results = ds.Tables(0)
        End If

        Return dt_results
    End Function

    ''' <summary>
    ''' Redundant-table counterpart of
    ''' get_range_finish_types_csv_by_range_and_permitted_finishes_dt. It filters redundant_products
    ''' by the permitted finish ids and collects redundant_finishes finish types into children_csv.
    ''' </summary>
    Public Shared Function get_redundant_range_finish_types_csv_by_range_and_permitted_finishes_dt(target_range_id As Integer, finish_id_csv As String) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        cmd.Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id
        Dim sb_sql_state As StringBuilder = New StringBuilder
        Dim sb_finish_id As New StringBuilder
        Dim finish_ids() As String = finish_id_csv.Split(","c)
        sb_finish_id.Append("AND (")
        For i As Integer = 0 To finish_ids.Length - 1
            If i > 0 Then sb_finish_id.Append(" OR ")
            sb_finish_id.Append("redundant_products.finish_id=@finish_id_" & i)
            cmd.Parameters.AddWithValue("@finish_id_" & i, finish_ids(i).Trim)
        Next
        sb_finish_id.Append(")")
        ' The result is one row. children_csv is DBNull when no permitted redundant product exists
        ' in the range.
        sb_sql_state.Append("select group_concat(DISTINCT redundant_finishes.finish_type_id SEPARATOR ',') as children_csv from redundant_finishes where redundant_finishes.id in ")
        sb_sql_state.Append("(select redundant_products.finish_id from redundant_products where redundant_products.range_id=@target_range_id " & sb_finish_id.ToString() & ")")
        cmd.CommandText = sb_sql_state.ToString
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    '###############################################################################################################################################################

    Public Shared Function get_finish_types_linked_to_redundant_finishes() As DataTable
        ' Returns full finish_types rows for every finish type still referenced by at least one
        ' redundant_finishes row. No parameters are bound.
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso

        ' Build sql state
        Dim sb_sql_state As StringBuilder = New StringBuilder
        sb_sql_state.Append("SELECT * FROM finish_types WHERE finish_types.id IN (SELECT redundant_finishes.finish_type_id FROM redundant_finishes)")
        cmd.CommandText = sb_sql_state.ToString

        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists finish_types rows for an index page, optionally narrowed by equality filters and
    ''' ordered by a caller-supplied clause. order_string is appended as-is after a space, so it
    ''' must be a complete clause such as "ORDER BY name ASC" or blank. Each filter row must provide
    ''' filter_column, filter_value and instructor_id.
    ''' </summary>
    Public Shared Function get_all_index_items_finish_type_collection(order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        With cmd
            .Connection = cso
            Dim sb_sql_state As StringBuilder = New StringBuilder()
            ' active >=0 leaves out rows with a negative active value, such as the active=-1 rows
            ' that get_expired_unused_finish_type_record looks for.
            sb_sql_state.Append("SELECT finish_types.* FROM finish_types WHERE active >=0")

            If Not IsNothing(dt_list_filters) Then
                ' Count converts to Boolean, so a filter table with no rows adds nothing. The
                ' first AND is written here, and the loop adds AND only between later terms.
                If dt_list_filters.Rows.Count Then
                    sb_sql_state.Append(" AND")

                    Dim i As Integer = 0
                    For Each drFilter As DataRow In dt_list_filters.Rows
                        i += 1
                        ' Numeric values are bound as Int16 after CInt, which rounds halves to
                        ' even, so "2.5" gives 2. Any other value is bound as VarChar text.
                        If IsNumeric(drFilter("filter_value").ToString) Then
                            ' Each parameter name ends with the row's instructor_id, so filter
                            ' rows need distinct instructor_id values to get distinct parameters.
                            .Parameters.Add("@filter_value_" & drFilter("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(drFilter("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & drFilter("instructor_id").ToString, MySqlDbType.VarChar).Value = CStr(drFilter("filter_value").ToString)
                        End If

                        If i > 1 Then
                            sb_sql_state.Append(" AND")
                        End If
                        ' filter_column goes into the SQL exactly as given. A first row with
                        ' filter_column "active", filter_value "1" and instructor_id "7" adds "
                        ' active = @filter_value_7" after the AND already written, and each later
                        ' row is prefixed with its own AND.
                        sb_sql_state.Append(" " & drFilter("filter_column").ToString & " = @filter_value_" & drFilter("instructor_id").ToString)
                    Next
                End If
            End If

            sb_sql_state.Append(" " & order_string)
            .CommandText = sb_sql_state.ToString
        End With

        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    '###############################################################################################################################################################

    Public Shared Function get_expired_unused_finish_type_record() As DataTable
        ' Finds at most one finish type with active=-1 whose lock_timestamp is older than one hour
        ' before the current local time. Rows with a NULL lock_timestamp never match, because
        ' comparing NULL is not true.
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        ' Formatting to whole seconds and parsing back with CDate drops fractional seconds, so at
        ' 14:30:15.7 the cutoff is 13:30:15.
        cmd.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
        ' LIMIT 1 without ORDER BY returns whichever qualifying row the server produces first, so
        ' each call yields zero or one record.
        cmd.CommandText = "SELECT finish_types.* FROM finish_types WHERE finish_types.active =-1 AND finish_types.lock_timestamp < @target_timestamp LIMIT 1"
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    '###############################################################################################################################################################

    Public Shared Sub finish_type_unlock_all_session_records(target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        ' Releases a user's edit locks on finish types by setting lock_user_id to 0 and
        ' lock_timestamp to NULL. With no timestamp, every lock held by that user is cleared; with
        ' one, only locks taken before it are cleared. The UPDATE runs through Fill and produces
        ' no table.
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        With cmd
            .Connection = cso
            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id
            If Not IsNothing(target_lock_timestamp) Then
                ' CDate parses the string using the current culture, and the result is reformatted
                ' as yyyy-MM-dd HH:mm:ss for the Timestamp parameter. Text that CDate cannot parse
                ' throws InvalidCastException before the update runs.
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE finish_types SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE finish_types SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If
        End With

        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
    End Sub

    '###############################################################################################################################################################

    Public Shared Function get_all_product_ids() As DataTable
        ' Returns every product id with no filter or ordering.
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        cmd.CommandText = "SELECT id from products"
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns product ids except those whose range_id is 109 or whose finish_id is 91, since both
    ''' inequalities must hold. Rows with a NULL range_id or finish_id are also left out, because a
    ''' comparison with NULL is not true.
    ''' </summary>
    Public Shared Function get_all_product_ids_excluding_supporting() As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        cmd.CommandText = "SELECT id from products WHERE range_id <> 109 and finish_id <> 91"
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    Public Shared Function get_product_ids_by_finishes(finish_id_csv As String) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        ' The whole WHERE text comes from construct_multi_finish_sql_statement. This command binds
        ' no parameters, so that text must carry its own values.
        cmd.CommandText = "SELECT id from products WHERE " & databutler.construct_multi_finish_sql_statement(finish_id_csv)
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    Public Shared Function get_product_ids_by_ranges(range_id_csv As String) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        ' The condition text comes from construct_multi_range_sql_statement, with no parameters
        ' added here.
        cmd.CommandText = "SELECT id from products WHERE " & databutler.construct_multi_range_sql_statement(range_id_csv)
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    Public Shared Function get_product_ids_by_range_finish_pairs(range_finish_pairs As String) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        ' The condition text comes from construct_multi_range_finish_pairs_sql_statement and is
        ' appended after WHERE unchanged.
        cmd.CommandText = "SELECT id from products WHERE " & databutler.construct_multi_range_finish_pairs_sql_statement(range_finish_pairs)
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns library_images rows linked through product_images to the listed products, filtered
    ''' by publish: 0 gives only unpublished images, 1 only published ones, and 2 either. Any other
    ''' value leaves CommandText unset.
    ''' </summary>
    Public Shared Function get_admin_images_by_product_ids(product_id_csv As String, publish_filter As Integer) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        With cmd
            .Connection = cso

            Select Case publish_filter
                Case 0 ' Private Image
                    ' All three statements share the product subquery built by
                    ' construct_multi_product_sql_statement and differ only in the publish
                    ' condition.
                    .CommandText = "SELECT * from library_images WHERE publish=0 AND ID IN (SELECT image_id FROM product_images WHERE " & databutler.construct_multi_product_sql_statement(product_id_csv) & " )"
                Case 1 ' Public Image
                    .CommandText = "SELECT * from library_images WHERE publish=1 AND ID IN (SELECT image_id FROM product_images WHERE " & databutler.construct_multi_product_sql_statement(product_id_csv) & " )"
                Case 2 ' Either public or private
                    .CommandText = "SELECT * from library_images WHERE ID IN (SELECT image_id FROM product_images WHERE " & databutler.construct_multi_product_sql_statement(product_id_csv) & " )"
            End Select
            ' The adapter and Fill sit inside the With block but use the same command. ds is
            ' declared outside the block so it can be returned after End With.
            ds = New DataSet
            data_adapter = New MySqlDataAdapter
            data_adapter.SelectCommand = cmd
            Try
                data_adapter.Fill(ds)
            Finally
                cso.Close()
                cso.Dispose()
            End Try
        End With


        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns only published images for the listed products. sydavia_premium=1 includes every
    ''' published image. Any other value, including the default 0, also requires the image's
    ''' sydavia_premium column to be 0.
    ''' </summary>
    Public Shared Function get_images_by_product_ids(product_id_csv As String, Optional sydavia_premium As Integer = 0) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        With cmd
            .Connection = cso
            If sydavia_premium = 1 Then
                .CommandText = "SELECT * from library_images WHERE publish=1 AND ID IN (SELECT image_id FROM product_images WHERE " & databutler.construct_multi_product_sql_statement(product_id_csv) & " )"
            Else
                .CommandText = "SELECT * from library_images WHERE publish=1 AND sydavia_premium = 0 AND ID IN (SELECT image_id FROM product_images WHERE " & databutler.construct_multi_product_sql_statement(product_id_csv) & " )"
            End If

            ds = New DataSet
            data_adapter = New MySqlDataAdapter
            data_adapter.SelectCommand = cmd
            Try
                data_adapter.Fill(ds)
            Finally
                cso.Close()
                cso.Dispose()
            End Try
        End With

        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns one row with range_ids and finish_ids, each a de-duplicated list separated by
    ''' GROUP_CONCAT's default comma, taken from the products linked to the image. Both columns are
    ''' DBNull when the image has no linked products.
    ''' </summary>
    Public Shared Function get_image_ranges_and_finishes_csvs(image_id As Integer) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        cmd.Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id
        cmd.CommandText = "SELECT GROUP_CONCAT(DISTINCT range_id) As range_ids, GROUP_CONCAT(DISTINCT finish_id) as finish_ids FROM products WHERE id in(select product_id from product_images where image_id=@image_id)"
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the same shape as get_image_ranges_and_finishes_csvs, read from redundant_products
    ''' through redundant_product_images.
    ''' </summary>
    Public Shared Function get_redundant_image_ranges_and_finishes_csvs(image_id As Integer) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        cmd.Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id
        cmd.CommandText = "SELECT GROUP_CONCAT(DISTINCT range_id) As range_ids, GROUP_CONCAT(DISTINCT finish_id) as finish_ids FROM redundant_products WHERE id in(select product_id from redundant_product_images where image_id=@image_id)"
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns one row per product_images link of the image, with range and finish names and codes,
    ''' sorted by range name. Flag pairs 0/0, 1/0 and 1/1 choose no state filter, active only, or
    ''' active and public; any other pair leaves the command without statement text.
    ''' </summary>
    Public Shared Function get_image_ranges_and_finishes(image_id As Integer, Optional target_active_state As Integer = 0, Optional target_public_state As Integer = 0) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        cmd.Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id
        Dim sb_sql_state As StringBuilder = New StringBuilder

        ' In this branch all joins stay outer, so a link whose range or finish row no longer
        ' exists still appears, with DBNull names and codes.
        If (target_active_state = 0 And target_public_state = 0) Then
            sb_sql_state.Append("SELECT ")
            sb_sql_state.Append("ranges.range_name AS range_name,")
            sb_sql_state.Append("ranges.range_code As range_code,")
            sb_sql_state.Append("finishes.finish_name AS finish_name,")
            sb_sql_state.Append("finishes.finish_code As finish_code,")
            sb_sql_state.Append("product_images.range_id AS range_id,")
            sb_sql_state.Append("product_images.finish_id AS finish_id ")
            sb_sql_state.Append("FROM product_images ")
            sb_sql_state.Append("Left Join ranges ON ranges.id = product_images.range_id ")
            sb_sql_state.Append("Left Join finishes ON finishes.id = product_images.finish_id ")
            sb_sql_state.Append("WHERE image_id =@image_id ")
            sb_sql_state.Append("ORDER BY range_name ASC")
        ElseIf (target_active_state = 1 And target_public_state = 0) Then
            ' range_id and finish_id come from product_images itself, not from the joined tables,
            ' so they are filled even where a name is missing.
            sb_sql_state.Append("SELECT ranges.range_name AS range_name, ranges.range_code AS range_code, finishes.finish_name AS finish_name, finishes.finish_code AS finish_code,product_images.range_id AS range_id,product_images.finish_id AS finish_id ")
            sb_sql_state.Append("FROM product_images ")
            sb_sql_state.Append("LEFT JOIN collections ON collections.id=product_images.collection_id ")
            sb_sql_state.Append("LEFT JOIN ranges ON ranges.id = product_images.range_id ")
            sb_sql_state.Append("LEFT JOIN finishes ON finishes.id = product_images.finish_id ")
            sb_sql_state.Append("LEFT JOIN finish_types ON finish_types.id = product_images.finish_type_id ")
            sb_sql_state.Append("LEFT JOIN products ON products.id = product_images.product_id ")
            sb_sql_state.Append("WHERE ")
            sb_sql_state.Append("product_images.image_id=@image_id ")
            sb_sql_state.Append("AND ")
            ' Conditions on the joined tables in WHERE drop any link whose collection, range,
            ' finish or finish type row is missing, since NULL=1 is not true. In this branch the
            ' LEFT JOINs therefore behave like inner joins.
            sb_sql_state.Append("collections.active=1 ")
            sb_sql_state.Append("AND ")
            sb_sql_state.Append("ranges.active=1 ")
            sb_sql_state.Append("AND ")
            sb_sql_state.Append("finishes.active=1 ")
            sb_sql_state.Append("AND ")
            sb_sql_state.Append("finish_types.active=1 ")
            sb_sql_state.Append("ORDER BY range_name ASC ")
        ElseIf (target_active_state = 1 And target_public_state = 1) Then
            sb_sql_state.Append("SELECT ranges.range_name AS range_name, ranges.range_code AS range_code, finishes.finish_name AS finish_name, finishes.finish_code AS finish_code,product_images.range_id AS range_id,product_images.finish_id AS finish_id ")
            sb_sql_state.Append("FROM product_images ")
            sb_sql_state.Append("LEFT JOIN collections ON collections.id=product_images.collection_id ")
            sb_sql_state.Append("LEFT JOIN ranges ON ranges.id = product_images.range_id ")
            sb_sql_state.Append("LEFT JOIN finishes ON finishes.id = product_images.finish_id ")
            sb_sql_state.Append("LEFT JOIN finish_types ON finish_types.id = product_images.finish_type_id ")
            sb_sql_state.Append("LEFT JOIN products ON products.id = product_images.product_id ")
            sb_sql_state.Append("WHERE ")
            sb_sql_state.Append("product_images.image_id=@image_id ")
            sb_sql_state.Append("AND ")
            ' Each of the four joined levels must be both active and public for a link to be
            ' listed.
            sb_sql_state.Append("collections.active=1 AND collections.public_item=1 ")
            sb_sql_state.Append("AND ")
            sb_sql_state.Append("ranges.active=1 AND ranges.public_item=1 ")
            sb_sql_state.Append("AND ")
            sb_sql_state.Append("finishes.active=1 AND finishes.public_item=1 ")
            sb_sql_state.Append("AND ")
            sb_sql_state.Append("finish_types.active=1 AND finish_types.public_item=1 ")
            sb_sql_state.Append("ORDER BY range_name ASC ")
        End If
        cmd.CommandText = sb_sql_state.ToString
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns full products rows for every product linked to the image through product_images. An
    ''' image with no links gives an empty table that still has the products columns.
    ''' </summary>
    Public Shared Function get_products_by_image_id(image_id As Integer) As DataTable
        Dim cso As MySqlConnection = databutler.OpenDbConnection
        Dim cmd As MySqlCommand = New MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim ds As DataSet
        cmd.Connection = cso
        cmd.Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id
        cmd.CommandText = "SELECT * from products WHERE ID in (SELECT product_id FROM product_images WHERE image_id=@image_id)"
        ds = New DataSet
        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = cmd
        Try
            data_adapter.Fill(ds)
        Finally
            cso.Close()
            cso.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

End Class
