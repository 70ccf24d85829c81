Imports MySql.Data.MySqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports Newtonsoft.Json

Partial Public Class databutler

    'track_retailer_search Methods
    Private Shared Function add_track_retailer_search(ByRef this_track_retailer_search As track_retailer_search) As Integer
        ' The connection is not wrapped in Using here, because it must stay open across two
        ' commands. The Finally below closes it after both the INSERT and the LAST_INSERT_ID query
        ' have run, or as soon as either one throws.
        Dim db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        sqlCmd.Connection = db_connection

        ' The active value decides which reads see this row:
        ' get_all_index_items_track_retailer_search_collection takes 0 and above,
        ' get_active_track_retailer_search_collections takes only 1, and
        ' get_expired_unused_track_retailer_search_record takes only -1 together with an old lock.
        sqlCmd.Parameters.Add("@active", MySqlDbType.Int16).Value = this_track_retailer_search.active
        sqlCmd.Parameters.Add("@search_term", MySqlDbType.VarChar).Value = this_track_retailer_search.search_term

        ' tracked_timestamp is sent only if it parses as a date. It is then rewritten as a
        ' "yyyy-MM-dd HH:mm:ss" string. Any text that is not a date, including an empty one, is
        ' stored as NULL.
        If IsDate(this_track_retailer_search.tracked_timestamp) Then
            sqlCmd.Parameters.Add("@tracked_timestamp", MySqlDbType.DateTime).Value = CDate(this_track_retailer_search.tracked_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            sqlCmd.Parameters.Add("@tracked_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        If IsDate(this_track_retailer_search.lock_timestamp) Then
            ' Unlike tracked_timestamp, lock_timestamp is passed to the parameter as it stands,
            ' without reformatting.
            sqlCmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_track_retailer_search.lock_timestamp
        Else
            sqlCmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        sqlCmd.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_track_retailer_search.lock_user_id

        ' Parameters are bound by name, so adding them before the CommandText is set works. Each
        ' placeholder here must match one of the names added above.
        sqlCmd.CommandText = "INSERT INTO track_retailer_search (active, search_term, tracked_timestamp, lock_timestamp, lock_user_id) VALUES (@active, @search_term, @tracked_timestamp, @lock_timestamp, @lock_user_id)"

        Dim dbDataSet2 As New DataSet
        Try
            sqlCmd.ExecuteNonQuery()

            sqlCmd = Nothing

            ' LAST_INSERT_ID is kept per connection in MySQL. The query therefore has to run on
            ' the same connection as the INSERT, and before the Finally closes it. A fresh
            ' connection would not report this insert's id.
            Dim sqlCmd2 As New MySqlCommand
            sqlCmd2.Connection = db_connection

            sqlCmd2.CommandText = ("SELECT LAST_INSERT_ID()")

            Dim dbDataAdapter2 As New MySqlDataAdapter
            dbDataAdapter2.SelectCommand = sqlCmd2
            dbDataAdapter2.Fill(dbDataSet2)
        Finally
            db_connection.Close()
            db_connection.Dispose()
        End Try

        ' The result stays 0 unless the query gave back exactly one row. Callers of the add
        ' methods get 0 in that case.
        Dim new_index As Integer = 0
        If dbDataSet2.Tables(0).Rows.Count = 1 Then
            ' No alias is given in the query, so the result column is named by the literal
            ' expression text "LAST_INSERT_ID()".
            new_index = dbDataSet2.Tables(0).Rows(0).Item("LAST_INSERT_ID()")
        End If
        Return new_index
    End Function
    ''' <summary>
    ''' Every column of the row whose id matches the object's ID is overwritten with the object's
    ''' current values. If no row has that id, the UPDATE affects nothing and raises no error.
    ''' </summary>
    Private Shared Sub update_track_retailer_search(ByRef this_track_retailer_search As track_retailer_search)
        ' Using disposes the connection even if ExecuteNonQuery throws. On the normal path the
        ' explicit Close and Dispose below run first.
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        sqlCmd.Connection = db_connection

        sqlCmd.Parameters.Add("@id", MySqlDbType.Int16).Value = this_track_retailer_search.ID
        sqlCmd.Parameters.Add("@active", MySqlDbType.Int16).Value = this_track_retailer_search.active
        sqlCmd.Parameters.Add("@search_term", MySqlDbType.VarChar).Value = this_track_retailer_search.search_term

        If IsDate(this_track_retailer_search.tracked_timestamp) Then
            sqlCmd.Parameters.Add("@tracked_timestamp", MySqlDbType.DateTime).Value = CDate(this_track_retailer_search.tracked_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            sqlCmd.Parameters.Add("@tracked_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        If IsDate(this_track_retailer_search.lock_timestamp) Then
            sqlCmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_track_retailer_search.lock_timestamp
        Else
            sqlCmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        sqlCmd.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_track_retailer_search.lock_user_id

        sqlCmd.CommandText = "UPDATE track_retailer_search SET active=@active, search_term=@search_term, tracked_timestamp=@tracked_timestamp, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"

        sqlCmd.ExecuteNonQuery()

        sqlCmd = Nothing

        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' The filter "active &gt;=0" keeps rows with active 0 or 1 and leaves out rows marked -1. Rows
    ''' come oldest tracked first. In MySQL an ascending sort puts NULL tracked_timestamp values
    ''' ahead of all dates.
    ''' </summary>
    Public Shared Function get_all_index_items_track_retailer_search_collection() As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        sqlCmd.Connection = db_connection

        sqlCmd.CommandText = ("SELECT * FROM track_retailer_search WHERE active >=0 ORDER BY tracked_timestamp ASC")

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()

        ' A filled DataTable holds no link to the connection, so it can still be returned after
        ' the connection has been closed above.
        Return dbDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Only rows with active exactly 1 are returned. Rows with 0 or -1 are left out, which makes
    ''' this a narrower set than the index collection.
    ''' </summary>
    Public Shared Function get_active_track_retailer_search_collections() As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        sqlCmd.Connection = db_connection

        sqlCmd.CommandText = ("SELECT * FROM track_retailer_search WHERE active=1 ORDER BY tracked_timestamp ASC")

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()

        Return dbDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' The result starts from the non-negative-active rows and adds one equality test per row of
    ''' dt_list_filters. Each filter row must carry filter_column, filter_value and instructor_id.
    ''' Passing Nothing or an empty table adds no conditions.
    ''' </summary>
    Public Shared Function get_all_index_items_track_retailer_search_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        With sqlCmd
            .Connection = db_connection
            Dim sb_sql As New Text.StringBuilder
            sb_sql.Append("SELECT track_retailer_search.* FROM track_retailer_search WHERE active >=0")

            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count <> 0 Then
                    sb_sql.Append(" AND")

                    ' Worked case for two filter rows. Row one has filter_column "active",
                    ' filter_value "1" and instructor_id "7". Row two has "search_term", "abc" and
                    ' "9". Together they build "WHERE active >=0 AND active = @filter_value_7 AND
                    ' search_term = @filter_value_9". Only the second and later rows get their own
                    ' leading AND.
                    Dim filter_count As Integer = 0
                    For Each row_filter As DataRow In dt_list_filters.Rows
                        filter_count += 1
                        ' If the value reads as a number, it is bound as Int16 after CInt, which
                        ' rounds: "3.7" becomes 4. Any other text is bound as a string.
                        If IsNumeric(row_filter("filter_value").ToString) Then
                            ' Each parameter is named after the row's instructor_id. Every filter
                            ' row therefore needs a different instructor_id, so that each
                            ' condition has its own parameter.
                            .Parameters.Add("@filter_value_" & row_filter("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(row_filter("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & row_filter("instructor_id").ToString, MySqlDbType.VarChar).Value = row_filter("filter_value").ToString
                        End If

                        If filter_count > 1 Then
                            sb_sql.Append(" AND")
                        End If
                        ' The column name is copied into the SQL text as given. Only the compared
                        ' value travels as a parameter.
                        sb_sql.Append(" " & row_filter("filter_column").ToString & " = @filter_value_" & row_filter("instructor_id").ToString)
                    Next

                End If
            End If

            ' order_string is appended straight after the WHERE conditions. The caller supplies
            ' the whole clause, for example "ORDER BY tracked_timestamp ASC". An empty string adds
            ' only a space.
            sb_sql.Append(" " & order_string)

            .CommandText = sb_sql.ToString
        End With

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()

        Return dbDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns at most one row that has active -1 and a lock_timestamp older than one hour. There
    ''' is no ORDER BY, so the query does not fix which qualifying row comes back. A NULL
    ''' lock_timestamp never satisfies the "&lt;" test, so rows that have been unlocked are not
    ''' returned.
    ''' </summary>
    Public Shared Function get_expired_unused_track_retailer_search_record() As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        sqlCmd.Connection = db_connection

        With sqlCmd
            ' The cutoff is one hour before now. At 14:30 a lock set at 13:00 qualifies, and one
            ' set at 13:45 does not. Formatting to whole seconds and parsing back with CDate drops
            ' any fraction of a second.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            .CommandText = "SELECT track_retailer_search.* FROM track_retailer_search WHERE track_retailer_search.active =-1 AND track_retailer_search.lock_timestamp < @target_timestamp LIMIT 1"
        End With

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()

        Return dbDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Releases the locks held by one user by setting lock_user_id to 0 and lock_timestamp to NULL.
    ''' When a timestamp is given, only locks older than it are released. Released rows can no
    ''' longer be returned by get_expired_unused_track_retailer_search_record, because their
    ''' lock_timestamp is NULL.
    ''' </summary>
    Public Shared Sub track_retailer_search_unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        With sqlCmd
            .Connection = db_connection
            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id
            ' A string that CDate cannot parse throws before any SQL runs. Nothing releases every
            ' lock the user holds, whatever its age.
            If Not IsNothing(target_lock_timestamp) Then
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE track_retailer_search SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE track_retailer_search SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If
        End With

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        ' The UPDATE runs through the adapter's Fill. It yields no result rows, so the DataSet is
        ' not used afterwards.
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub


    'track_retailer_view Methods
    Public Shared Function get_track_retailer_view_by_id(ByVal track_retailer_view_id As Integer) As DataTable
        ' Looks up a single view row by id. The returned table is empty when no row has that id.
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        sqlCmd.Connection = db_connection

        With sqlCmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = track_retailer_view_id

            .CommandText = "SELECT track_retailer_view.* FROM track_retailer_view WHERE track_retailer_view.id = @id"
        End With

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()

        Return dbDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' An ID of 0 marks a record that is not yet stored. That case inserts a row and returns the
    ''' new id, for example 42. Any other ID updates that row and returns the same ID, for example
    ''' 15. The object's own ID field is not changed by this method.
    ''' </summary>
    Public Shared Function save_track_retailer_view(ByRef this_track_retailer_view As track_retailer_view) As Integer
        Dim this_id As Integer
        If this_track_retailer_view.ID = 0 Then
            this_id = add_track_retailer_view(this_track_retailer_view)
        Else
            update_track_retailer_view(this_track_retailer_view)
            this_id = this_track_retailer_view.ID
        End If
        Return this_id
    End Function
    Private Shared Function add_track_retailer_view(ByRef this_track_retailer_view As track_retailer_view) As Integer
        ' The same one-connection sequence as add_track_retailer_search is used here. The INSERT
        ' and LAST_INSERT_ID must share the connection that the Finally later closes.
        Dim db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        sqlCmd.Connection = db_connection

        sqlCmd.Parameters.Add("@active", MySqlDbType.Int16).Value = this_track_retailer_view.active
        sqlCmd.Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_track_retailer_view.retailer_id
        ' results_position is bound as a string, while referring_page and retailer_id are bound as
        ' Int16.
        sqlCmd.Parameters.Add("@results_position", MySqlDbType.VarChar).Value = this_track_retailer_view.results_position
        sqlCmd.Parameters.Add("@referring_page", MySqlDbType.Int16).Value = this_track_retailer_view.referring_page

        If IsDate(this_track_retailer_view.tracked_timestamp) Then
            sqlCmd.Parameters.Add("@tracked_timestamp", MySqlDbType.DateTime).Value = CDate(this_track_retailer_view.tracked_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            sqlCmd.Parameters.Add("@tracked_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        ' lock_timestamp goes to the parameter unformatted, the same way as in the search-table
        ' methods.
        If IsDate(this_track_retailer_view.lock_timestamp) Then
            sqlCmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_track_retailer_view.lock_timestamp
        Else
            sqlCmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        sqlCmd.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_track_retailer_view.lock_user_id

        sqlCmd.CommandText = "INSERT INTO track_retailer_view (active, retailer_id, results_position, referring_page, tracked_timestamp, lock_timestamp, lock_user_id) VALUES (@active, @retailer_id, @results_position, @referring_page, @tracked_timestamp, @lock_timestamp, @lock_user_id)"

        Dim dbDataSet2 As New DataSet
        Try
            sqlCmd.ExecuteNonQuery()

            sqlCmd = Nothing

            Dim sqlCmd2 As New MySqlCommand
            sqlCmd2.Connection = db_connection

            sqlCmd2.CommandText = ("SELECT LAST_INSERT_ID()")

            Dim dbDataAdapter2 As New MySqlDataAdapter
            dbDataAdapter2.SelectCommand = sqlCmd2
            dbDataAdapter2.Fill(dbDataSet2)
        Finally
            db_connection.Close()
            db_connection.Dispose()
        End Try

        Dim new_index As Integer = 0
        If dbDataSet2.Tables(0).Rows.Count = 1 Then
            new_index = dbDataSet2.Tables(0).Rows(0).Item("LAST_INSERT_ID()")
        End If
        Return new_index
    End Function
    ''' <summary>
    ''' Overwrites all non-id columns of the view row whose id equals the object's ID. This is
    ''' reached only through save_track_retailer_view, when the ID is non-zero.
    ''' </summary>
    Private Shared Sub update_track_retailer_view(ByRef this_track_retailer_view As track_retailer_view)
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        sqlCmd.Connection = db_connection

        sqlCmd.Parameters.Add("@id", MySqlDbType.Int16).Value = this_track_retailer_view.ID
        sqlCmd.Parameters.Add("@active", MySqlDbType.Int16).Value = this_track_retailer_view.active
        sqlCmd.Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_track_retailer_view.retailer_id
        sqlCmd.Parameters.Add("@results_position", MySqlDbType.VarChar).Value = this_track_retailer_view.results_position
        sqlCmd.Parameters.Add("@referring_page", MySqlDbType.Int16).Value = this_track_retailer_view.referring_page

        If IsDate(this_track_retailer_view.tracked_timestamp) Then
            sqlCmd.Parameters.Add("@tracked_timestamp", MySqlDbType.DateTime).Value = CDate(this_track_retailer_view.tracked_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            sqlCmd.Parameters.Add("@tracked_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        If IsDate(this_track_retailer_view.lock_timestamp) Then
            sqlCmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_track_retailer_view.lock_timestamp
        Else
            sqlCmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        sqlCmd.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_track_retailer_view.lock_user_id

        sqlCmd.CommandText = "UPDATE track_retailer_view SET active=@active, retailer_id=@retailer_id, results_position=@results_position, referring_page=@referring_page, tracked_timestamp=@tracked_timestamp, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"

        sqlCmd.ExecuteNonQuery()

        sqlCmd = Nothing

        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Includes every view row with active 0 or above, oldest tracked first. The -1 rows that the
    ''' expiry query looks for are left out.
    ''' </summary>
    Public Shared Function get_all_index_items_track_retailer_view_collection() As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        sqlCmd.Connection = db_connection

        sqlCmd.CommandText = ("SELECT * FROM track_retailer_view WHERE active >=0 ORDER BY tracked_timestamp ASC")

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()

        Return dbDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Only view rows with active exactly 1 are returned, ordered by tracked_timestamp.
    ''' </summary>
    Public Shared Function get_active_track_retailer_view_collections() As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        sqlCmd.Connection = db_connection

        sqlCmd.CommandText = ("SELECT * FROM track_retailer_view WHERE active=1 ORDER BY tracked_timestamp ASC")

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()

        Return dbDataSet.Tables(0)
        End Using
    End Function
    Public Shared Function get_all_index_items_track_retailer_view_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        With sqlCmd
            .Connection = db_connection
            Dim sb_sql As New Text.StringBuilder
            sb_sql.Append("SELECT track_retailer_view.* FROM track_retailer_view WHERE active >=0")

            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count <> 0 Then
                    sb_sql.Append(" AND")

                    Dim filter_count As Integer = 0
                    For Each row_filter As DataRow In dt_list_filters.Rows
                        filter_count += 1
                        ' Numeric-looking values are bound as rounded Int16 integers and
                        ' everything else as strings. For example, "12" becomes the integer 12,
                        ' and "12a" stays text.
                        If IsNumeric(row_filter("filter_value").ToString) Then
                            .Parameters.Add("@filter_value_" & row_filter("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(row_filter("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & row_filter("instructor_id").ToString, MySqlDbType.VarChar).Value = row_filter("filter_value").ToString
                        End If

                        If filter_count > 1 Then
                            sb_sql.Append(" AND")
                        End If
                        sb_sql.Append(" " & row_filter("filter_column").ToString & " = @filter_value_" & row_filter("instructor_id").ToString)
                    Next

                End If
            End If

            sb_sql.Append(" " & order_string)

            .CommandText = sb_sql.ToString
        End With

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()

        Return dbDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Finds at most one view row with active -1 whose lock is more than an hour old. Released
    ''' locks hold a NULL timestamp and never match.
    ''' </summary>
    Public Shared Function get_expired_unused_track_retailer_view_record() As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        sqlCmd.Connection = db_connection

        With sqlCmd
            ' The one-hour-back cutoff goes through a string and back through CDate, which keeps
            ' whole seconds only.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            .CommandText = "SELECT track_retailer_view.* FROM track_retailer_view WHERE track_retailer_view.active =-1 AND track_retailer_view.lock_timestamp < @target_timestamp LIMIT 1"
        End With

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()

        Return dbDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Clears lock_user_id to 0 and lock_timestamp to NULL on the view rows locked by the user.
    ''' When target_lock_timestamp is given, only locks older than it are cleared.
    ''' </summary>
    Public Shared Sub track_retailer_view_unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        With sqlCmd
            .Connection = db_connection
            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id
            If Not IsNothing(target_lock_timestamp) Then
                ' target_lock_timestamp must be a string that CDate can parse. Otherwise the
                ' conversion throws before the UPDATE is built.
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE track_retailer_view SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE track_retailer_view SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If
        End With

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Returns every view of one retailer whose tracked_timestamp lies within the range, with both
    ''' ends included. The active column is not checked, so rows marked -1 or 0 are returned as
    ''' well. Rows come in ascending time order.
    ''' </summary>
    Public Shared Function get_active_track_retailer_views_by_retailer_id_dt(ByVal retailer_id As Integer, ByVal search_start_date As Date, ByVal search_end_date As Date) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim sqlCmd As New MySqlCommand
        With sqlCmd
            .Connection = db_connection
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = retailer_id
            ' Both bounds are formatted to whole seconds. An end date given as midnight therefore
            ' leaves out later views on that same day.
            .Parameters.Add("@search_start_date", MySqlDbType.Timestamp).Value = search_start_date.ToString("yyyy-MM-dd HH:mm:ss")
            .Parameters.Add("@search_end_date", MySqlDbType.Timestamp).Value = search_end_date.ToString("yyyy-MM-dd HH:mm:ss")

            Dim sb_sql As New Text.StringBuilder
            sb_sql.Append("SELECT * FROM track_retailer_view ")
            sb_sql.Append("WHERE retailer_id=@retailer_id AND track_retailer_view.tracked_timestamp >= @search_start_date and track_retailer_view.tracked_timestamp <= @search_end_date ")
            sb_sql.Append("ORDER BY track_retailer_view.tracked_timestamp ASC")

            .CommandText = sb_sql.ToString
        End With

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()

        Return dbDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Counts views per retailer within the date range. Only retailers whose location appears among
    ''' the asm_mapping counties for the given asm number and product family are counted. The result
    ''' is ranked by count descending, then by name.
    ''' </summary>
    Public Shared Function get_ranked_retailer_views_via_mapping_dt(ByVal search_start_date As Date, ByVal search_end_date As Date, ByVal search_asm As Integer, ByVal search_product_family_id As Integer, ByVal include_sydavia_retailers As Boolean, ByVal include_oblavik_retailers As Boolean, ByVal include_km_retailers As Boolean) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim sqlCmd As New MySqlCommand
        With sqlCmd
            .Connection = db_connection
            .Parameters.Add("@search_start_date", MySqlDbType.Timestamp).Value = search_start_date.ToString("yyyy-MM-dd HH:mm:ss")
            .Parameters.Add("@search_end_date", MySqlDbType.Timestamp).Value = search_end_date.ToString("yyyy-MM-dd HH:mm:ss")
            .Parameters.Add("@search_asm", MySqlDbType.Int16).Value = search_asm
            .Parameters.Add("@search_product_family_id", MySqlDbType.Int16).Value = search_product_family_id

            Dim sb_sql As New Text.StringBuilder
            sb_sql.Append("SELECT retailers.name as retailer_name, retailers.trading_name as retailer_trading_name, retailers.account_number as retailer_account_number, track_retailer_view.retailer_id,COUNT(*) as view_count ")
            sb_sql.Append("FROM track_retailer_view ")
            ' The join is a LEFT JOIN, but the WHERE test on retailers.location still drops any
            ' view without a matching retailer row. A NULL location is never IN the county list.
            sb_sql.Append("LEFT JOIN retailers on retailers.id = track_retailer_view.retailer_id ")
            sb_sql.Append("WHERE track_retailer_view.tracked_timestamp >= @search_start_date and track_retailer_view.tracked_timestamp <= @search_end_date AND retailers.location IN ")
            sb_sql.Append("(SELECT asm_mapping.county FROM asm_mapping WHERE asm_mapping.asm_number = @search_asm AND asm_mapping.product_family_id=@search_product_family_id) ")

            ' The three flags are combined with OR inside one bracket. For example, sydavia and km
            ' set with oblavik clear give "AND (retailers.sydavia_retailer=1 OR
            ' retailers.km_retailer=1)". When all three are clear, no retailer-type condition is
            ' added at all.
            If (include_sydavia_retailers Or include_oblavik_retailers Or include_km_retailers) Then
                sb_sql.Append("AND (")
                If include_sydavia_retailers Then
                    sb_sql.Append("retailers.sydavia_retailer=1")
                    ' An OR is written only if a later flag will append a term. This keeps the
                    ' bracket from ending on a dangling OR.
                    If (include_oblavik_retailers Or include_km_retailers) Then
                        sb_sql.Append(" OR ")
                    End If
                End If

                If include_oblavik_retailers Then
                    sb_sql.Append("retailers.oblavik_retailer=1")
                    If include_km_retailers Then
                        sb_sql.Append(" OR ")
                    End If
                End If

                If include_km_retailers Then
                    sb_sql.Append("retailers.km_retailer=1")
                End If

                sb_sql.Append(")")
            End If

            ' Grouping by retailer_id gives one row per retailer, and COUNT(*) gives that
            ' retailer's number of views in the window.
            sb_sql.Append("GROUP BY track_retailer_view.retailer_id ")
            ' Retailers with equal view counts are ordered alphabetically by name.
            sb_sql.Append("ORDER BY view_count DESC, retailer_name ASC")

            .CommandText = sb_sql.ToString
        End With

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()

        Return dbDataSet.Tables(0)
        End Using
    End Function

    'user Methods
    Public Shared Function get_user_by_id(ByVal user_id As Integer) As DataTable
        ' Returns the user row together with its type name. The LEFT JOIN keeps users whose
        ' user_type matches no user_types row, and for those user_type_name is NULL.
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sqlCmd As New MySqlCommand
        sqlCmd.Connection = db_connection

        With sqlCmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = user_id
            .CommandText = "SELECT user_base.*, user_types.type_name AS user_type_name FROM user_base LEFT JOIN user_types ON user_base.user_type=user_types.id WHERE user_base.id = @id ORDER BY user_base.first_name ASC"
        End With

        Dim dbDataSet As New DataSet
        Dim dbDataAdapter As New MySqlDataAdapter
        dbDataAdapter.SelectCommand = sqlCmd
        dbDataAdapter.Fill(dbDataSet)

        db_connection.Close()
        db_connection.Dispose()

        Return dbDataSet.Tables(0)
        End Using
    End Function

End Class
