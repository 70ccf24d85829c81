Imports System.Web
Imports System.Web.HttpContext
Imports System.Text
Imports MySql.Data.MySqlClient


Partial Public Class databutler

    ''' <summary>
    ''' Writes every editable column of one project_of_the_season row back to the database, matched
    ''' on its ID. The two date fields are sent as formatted text when IsDate accepts them and as
    ''' database NULL otherwise, so a blank or unparseable start date or lock time clears that
    ''' column instead of raising an error. If no row has that id, the UPDATE changes nothing and
    ''' does not fail.
    ''' </summary>
    Private Shared Sub update_project_of_the_season(ByRef this_project_of_the_season As project_of_the_season)
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        this_connection = OpenDbConnection()
        this_command = New MySqlCommand
        this_command.Connection = this_connection
        this_command.Parameters.Add("@redundant_record", MySqlDbType.Int16).Value = this_project_of_the_season.redundant_record
        this_command.Parameters.Add("@id", MySqlDbType.Int16).Value = this_project_of_the_season.ID
        this_command.Parameters.Add("@season_title", MySqlDbType.VarChar).Value = this_project_of_the_season.season_title
        this_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_project_of_the_season.active
        this_command.Parameters.Add("@project_type", MySqlDbType.Int16).Value = this_project_of_the_season.project_type
        ' IsDate decides between a value and NULL. A string that parses is reduced to its calendar
        ' day, so any time-of-day part is dropped before it reaches the Date column.
        If IsDate(this_project_of_the_season.season_start_date) Then
            this_command.Parameters.Add("@season_start_date", MySqlDbType.Date).Value = CType(this_project_of_the_season.season_start_date, Date).ToString("yyyy-MM-dd")
        Else
            this_command.Parameters.Add("@season_start_date", MySqlDbType.Date).Value = DBNull.Value
        End If

        this_command.Parameters.Add("@your_project_id_1", MySqlDbType.Int16).Value = this_project_of_the_season.your_project_id_1
        this_command.Parameters.Add("@your_project_id_2", MySqlDbType.Int16).Value = this_project_of_the_season.your_project_id_2
        this_command.Parameters.Add("@your_project_id_3", MySqlDbType.Int16).Value = this_project_of_the_season.your_project_id_3

        ' The lock time is formatted down to whole seconds, so any fractional part of the stored
        ' time is lost on save.
        If IsDate(this_project_of_the_season.lock_timestamp) Then
            this_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = CType(this_project_of_the_season.lock_timestamp, Date).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            this_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        this_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_project_of_the_season.lock_user_id


        ' Every listed column is overwritten from the object. The caller must pass a fully
        ' populated instance, because a field left at its default is written as that default.
        this_command.CommandText = "UPDATE project_of_the_season SET redundant_record=@redundant_record, active=@active, project_type=@project_type, season_title=@season_title, season_start_date=@season_start_date, your_project_id_1=@your_project_id_1, your_project_id_2=@your_project_id_2, your_project_id_3=@your_project_id_3, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
        Try
            this_command.ExecuteNonQuery()
        Finally
            this_command = Nothing
            this_connection.Close()
            this_connection.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns every project_of_the_season row whose active value is zero or more, which excludes
    ''' negative states such as the -1 rows that get_expired_unused_project_of_the_season_record
    ''' looks for. Only pos.* is selected, so the three left joins add no columns. Because they are
    ''' left joins, a row is kept even when a referenced project id has no match in your_projects.
    ''' </summary>
    Public Shared Function get_all_index_items_project_of_the_season_collection() As DataTable
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        this_command.Connection = this_connection
        With this_command
            Dim this_sb As New StringBuilder

            this_sb.Append("SELECT pos.* ")
            this_sb.Append("FROM project_of_the_season pos ")
            this_sb.Append("LEFT JOIN your_projects yk1 ON pos.your_project_id_1=yk1.id ")
            this_sb.Append("LEFT JOIN your_projects yk2 ON pos.your_project_id_2=yk2.id ")
            this_sb.Append("LEFT JOIN your_projects yk3 ON pos.your_project_id_3=yk3.id ")
            this_sb.Append("WHERE pos.active >=0")
            .CommandText = this_sb.ToString

        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        ' The single SELECT fills one table, so Tables(0) is the result. Finally disposes the
        ' connection again, which also covers an exception thrown inside Fill.
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        ' The DataSet is disconnected, so its rows stay readable after the connection is closed
        ' above.
        Return this_dataset.Tables(0)
        Finally
            this_connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds the latest active season of the given project_type that began on or before
    ''' target_date. Rows are limited to start dates at or before the target, sorted newest first,
    ''' and cut to one. For example, seasons starting on days 1, 10 and 20 of a month, with a target
    ''' of day 15, yield the day-10 season. An empty table means no matching season had started by
    ''' then.
    ''' </summary>
    Public Shared Function get_nearest_pos_by_date(target_date As Date, redundant_record_status As Integer, project_type As Integer) As DataTable
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        With this_command
            .Connection = this_connection
            .Parameters.Add("@target_date", MySqlDbType.Date).Value = target_date.ToString("yyyy-MM-dd")
            .Parameters.Add("@target_project_type", MySqlDbType.Int16).Value = project_type
            Dim this_sb As New StringBuilder
            this_sb.Append("SELECT pos.* ")
            this_sb.Append("FROM project_of_the_season pos ")
            this_sb.Append("LEFT JOIN your_projects yk1 ON pos.your_project_id_1=yk1.id ")
            this_sb.Append("LEFT JOIN your_projects yk2 ON pos.your_project_id_2=yk2.id ")
            this_sb.Append("LEFT JOIN your_projects yk3 ON pos.your_project_id_3=yk3.id ")
            this_sb.Append("WHERE ")
            ' Case 0 or 1 adds a filter on redundant_record and carries its own trailing AND, so
            ' the fixed condition below always follows a valid connector. Any other value adds
            ' nothing, and WHERE leads straight into the project_type test, so both flag states
            ' are included.
            Select Case redundant_record_status
                Case 0
                    this_sb.Append("pos.redundant_record = 0 AND ")
                Case 1
                    this_sb.Append("pos.redundant_record = 1 AND ")
                Case Else
            End Select
            ' Rows with a NULL season_start_date never qualify, because comparing NULL with the
            ' target date is not true.
            this_sb.Append("pos.project_type=@target_project_type AND pos.season_start_date <= @target_date AND pos.active=1 ORDER BY pos.season_start_date DESC LIMIT 1")

            .CommandText = this_sb.ToString
        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        Finally
            this_connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts the pos_votes rows that pair the given project id with this season's ID. COUNT over
    ''' no rows still returns one row, so the result is always a single-row table whose vote_count
    ''' is 0 when nobody has voted. Only the season object's ID is read, and neither ByRef argument
    ''' is modified here.
    ''' </summary>
    Public Shared Function get_pos_votes_by_yk(ByRef yk_id As Integer, ByRef this_project_of_the_season As project_of_the_season) As DataTable
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@target_yk_id", MySqlDbType.Int16).Value = yk_id
            .Parameters.Add("@target_pos_id", MySqlDbType.Int16).Value = this_project_of_the_season.ID
            Dim this_sb As New StringBuilder
            this_sb.Append("SELECT COUNT(id) AS vote_count FROM pos_votes WHERE pos_votes.pos_id=@target_pos_id AND pos_votes.your_project_id=@target_yk_id")
            .CommandText = this_sb.ToString
        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        Finally
            this_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes the project_of_the_season row with this id. The DELETE is run through the data
    ''' adapter's Fill, which executes the statement; the DataSet stays empty because a DELETE
    ''' returns no rows. An id that matches nothing deletes nothing.
    ''' </summary>
    Public Shared Sub delete_pos(pos_id As Integer)
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@pos_id", MySqlDbType.Int16).Value = pos_id
            Dim this_sb As New StringBuilder
            this_sb.Append("DELETE FROM project_of_the_season WHERE project_of_the_season.id=@pos_id")
            .CommandText = this_sb.ToString
        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Finally
            this_connection.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns seasons with redundant_record = 0 in which at least one of the three project slots
    ''' belongs to the target retailer. Each join matches only that retailer's projects, so
    ''' ykN.retailer_id is non-NULL exactly for the slots the retailer holds. For example, a season
    ''' whose slot 2 is retailer 5's project and whose slots 1 and 3 belong to others is returned
    ''' once for retailer 5. The active state is not checked.
    ''' </summary>
    Public Shared Function get_all_non_redundant_pos_by_retailer_id(target_retailer_id As Integer) As DataTable
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@target_retailer_id", MySqlDbType.Int16).Value = target_retailer_id
            Dim this_sb As New StringBuilder

            this_sb.Append("SELECT pos.* ")
            this_sb.Append("FROM project_of_the_season pos ")
            this_sb.Append("LEFT JOIN your_projects yk1 ON pos.your_project_id_1=yk1.id and yk1.retailer_id=@target_retailer_id ")
            this_sb.Append("LEFT JOIN your_projects yk2 ON pos.your_project_id_2=yk2.id and yk2.retailer_id=@target_retailer_id ")
            this_sb.Append("LEFT JOIN your_projects yk3 ON pos.your_project_id_3=yk3.id and yk3.retailer_id=@target_retailer_id ")
            this_sb.Append("WHERE pos.redundant_record=0 AND (yk1.retailer_id=@target_retailer_id OR yk2.retailer_id=@target_retailer_id OR yk3.retailer_id=@target_retailer_id)")
            .CommandText = this_sb.ToString

        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        Finally
            this_connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same base query as get_all_index_items_project_of_the_season_collection, narrowed
    ''' by an optional table of equality filters and ended by a caller-supplied tail. Each filter
    ''' row must supply filter_column, filter_value and instructor_id. The instructor_id value names
    ''' the parameter, so rows need distinct values there. order_string is appended verbatim after
    ''' the WHERE clause, so it should hold an ORDER BY clause or nothing.
    ''' </summary>
    Public Shared Function get_all_index_items_project_of_the_season_collection_dt(order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        With this_command
            .Connection = this_connection
            Dim this_sb As New StringBuilder
            this_sb.Append("SELECT pos.* ")
            this_sb.Append("FROM project_of_the_season pos ")
            this_sb.Append("LEFT JOIN your_projects yk1 ON pos.your_project_id_1=yk1.id ")
            this_sb.Append("LEFT JOIN your_projects yk2 ON pos.your_project_id_2=yk2.id ")
            this_sb.Append("LEFT JOIN your_projects yk3 ON pos.your_project_id_3=yk3.id ")
            this_sb.Append("WHERE pos.active >=0")

            If Not (IsNothing(dt_list_filters)) Then
                ' The leading " AND" joins the first filter to the active test, and later filters
                ' get their own " AND" from the numitems check. Two rows with ids 1 and 2 produce
                ' "WHERE pos.active >=0 AND colA = @filter_value_1 AND colB = @filter_value_2".
                If Not (dt_list_filters.Rows.Count = 0) Then
                    this_sb.Append(" AND")
                    Dim numitems As Integer = 0
                    Dim nRow As DataRow
                    For Each nRow In dt_list_filters.Rows
                        numitems = numitems + 1
                        ' Text that IsNumeric accepts is bound as an integer and anything else as
                        ' a string. For example, "3" is sent as the number 3 and "abc" as VarChar.
                        If IsNumeric(nRow("filter_value").ToString) Then
                            .Parameters.Add("@filter_value_" & nRow("instructor_id").ToString, MySqlDbType.Int16).Value = CType(nRow("filter_value").ToString, Integer)
                        Else
                            .Parameters.Add("@filter_value_" & nRow("instructor_id").ToString, MySqlDbType.VarChar).Value = nRow("filter_value").ToString
                        End If

                        If numitems > 1 Then
                            this_sb.Append(" AND")
                        End If

                        ' filter_column is written straight into the SQL text, so it must be a
                        ' column reference this query can resolve, such as pos.project_type. The
                        ' value itself always travels as a parameter.
                        this_sb.Append(" " & nRow("filter_column").ToString & " = @filter_value_" & nRow("instructor_id").ToString)

                    Next
                End If
            End If
            this_sb.Append(" " & order_string)
            .CommandText = this_sb.ToString
        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        Finally
            this_connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns at most one placeholder row (active = -1) whose lock_timestamp is more than an hour
    ''' old. With LIMIT 1 and no ORDER BY, the database decides which qualifying row comes back.
    ''' Rows with a NULL lock_timestamp never match, because a NULL comparison is not true. An empty
    ''' table means no such row exists.
    ''' </summary>
    Public Shared Function get_expired_unused_project_of_the_season_record() As DataTable
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        this_command.Connection = this_connection
        With this_command

            ' The cutoff is the server's local time minus one hour. Converting it to text with
            ' whole seconds and back to a Date drops fractions, so at 14:30:45.7 the cutoff is
            ' 13:30:45.
            this_command.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CType(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"), Date)
            Dim this_sb As New StringBuilder
            this_sb.Append("SELECT pos.* ")
            this_sb.Append("FROM project_of_the_season pos ")
            this_sb.Append("LEFT JOIN your_projects yk1 ON pos.your_project_id_1=yk1.id ")
            this_sb.Append("LEFT JOIN your_projects yk2 ON pos.your_project_id_2=yk2.id ")
            this_sb.Append("LEFT JOIN your_projects yk3 ON pos.your_project_id_3=yk3.id ")
            this_sb.Append("WHERE pos.active =-1 AND pos.lock_timestamp < @target_timestamp LIMIT 1")

            .CommandText = this_sb.ToString
        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        Finally
            this_connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Releases locks held by target_user_id by setting lock_user_id to 0 and lock_timestamp to
    ''' NULL on the matching project_of_the_season rows. When a timestamp is given, only locks taken
    ''' strictly before that moment are released and newer ones stay. When it is Nothing, all of
    ''' that user's locks are cleared. The UPDATE runs through Fill, which executes it and returns
    ''' no rows.
    ''' </summary>
    Public Shared Sub pos_unlock_all_session_records(target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        With this_command
            .Connection = this_connection

            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id

            If Not (IsNothing(target_lock_timestamp)) Then
                ' CType throws InvalidCastException for text that does not parse as a date, and it
                ' does so before any SQL is sent.
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CType(target_lock_timestamp, Date).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE project_of_the_season SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE project_of_the_season SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If

        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Finally
            this_connection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the range with this id together with its collection's name as collection_name. The
    ''' LEFT JOIN keeps the range when collection_id matches no collection, leaving collection_name
    ''' NULL. No active or public filter applies, so ranges in any state are returned; an unknown id
    ''' gives an empty table.
    ''' </summary>
    Public Shared Function get_range_by_id(range_id As Integer) As DataTable
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = range_id
            .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.id = @id ORDER BY ranges.range_name ASC"
        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        Finally
            this_connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Performs the same lookup but requires both the range and its collection to match the given
    ''' active and public values. Because collection columns are tested in WHERE, a range with no
    ''' collection row is dropped, so the LEFT JOIN behaves like an inner join here. For example,
    ''' with 1 and 1, a public range inside a non-public collection returns nothing.
    ''' </summary>
    Public Shared Function get_range_by_id_active_public_state(range_id As Integer, active_state As Integer, public_state As Integer) As DataTable
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = range_id
            .Parameters.Add("@active_state", MySqlDbType.Int16).Value = active_state
            .Parameters.Add("@public_state", MySqlDbType.Int16).Value = public_state
            .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.id=@id AND ranges.active=@active_state AND ranges.public_item=@public_state AND collections.active=@active_state AND collections.public_item=@public_state ORDER BY ranges.range_name ASC"
        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        Finally
            this_connection.Dispose()
        End Try
    End Function

    Public Shared Function save_range(ByRef this_range As range) As Integer
        Dim return_val As Integer
        If this_range.ID = 0 Then
            return_val = add_range(this_range)
        Else
            update_range(this_range)
            return_val = this_range.ID
        End If
        Return return_val
    End Function
    ''' <summary>
    ''' Inserts the range, then reads LAST_INSERT_ID() on the same still-open connection. MySQL
    ''' keeps that value per connection, so the second query must run before the connection is
    ''' closed or reused. The method returns 0 when the id query does not yield exactly one row.
    ''' </summary>
    Private Shared Function add_range(ByRef this_range As range) As Integer
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        Dim new_range_id As Integer
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        this_command.Connection = this_connection
        this_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_range.active
        this_command.Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_range.public_item
        this_command.Parameters.Add("@range_name", MySqlDbType.VarChar).Value = this_range.range_name
        this_command.Parameters.Add("@range_code", MySqlDbType.VarChar).Value = this_range.range_code
        this_command.Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_range.collection_id
        this_command.Parameters.Add("@range_description", MySqlDbType.VarChar).Value = this_range.range_description
        this_command.Parameters.Add("@SEO_phrase", MySqlDbType.VarChar).Value = this_range.SEO_phrase
        this_command.Parameters.Add("@page_title", MySqlDbType.VarChar).Value = this_range.page_title
        this_command.Parameters.Add("@page_description", MySqlDbType.Text).Value = this_range.page_description


        this_command.Parameters.Add("@bespoke_painted", MySqlDbType.Int16).Value = this_range.bespoke_painted
        this_command.Parameters.Add("@tailored_fit", MySqlDbType.Int16).Value = this_range.tailored_fit
        this_command.Parameters.Add("@simply_sydavia", MySqlDbType.Int16).Value = this_range.simply_sydavia


        If IsDate(this_range.lock_timestamp) Then
            ' Unlike the project_of_the_season save, the lock_timestamp is passed as stored rather
            ' than reformatted. Only the IsDate check chooses between the value and NULL.
            this_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_range.lock_timestamp
        Else
            this_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        this_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_range.lock_user_id

        ' The column list must stay in step with update_range, because a new column added to one
        ' statement and not the other would be saved only on insert or only on update.
        this_command.CommandText = "INSERT INTO ranges (active, public_item, range_name, range_code, collection_id, range_description, SEO_phrase, page_title, page_description, lock_timestamp, lock_user_id, bespoke_painted, tailored_fit, simply_sydavia) values (@active, @public_item, @range_name, @range_code, @collection_id, @range_description, @SEO_phrase, @page_title, @page_description, @lock_timestamp, @lock_user_id, @bespoke_painted, @tailored_fit, @simply_sydavia)"
        this_command.ExecuteNonQuery()
        this_command = Nothing


        this_command = New MySqlCommand
        this_command.Connection = this_connection
        ' A fresh command is needed here because the previous one carried the INSERT text and its
        ' parameters.
        this_command.CommandText = "SELECT LAST_INSERT_ID()"
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        new_range_id = 0
        If this_dataset.Tables(0).Rows.Count = 1 Then
            ' The query gives no alias, so the column is named after the expression text
            ' "LAST_INSERT_ID()". CType converts the returned number to Integer.
            new_range_id = CType(this_dataset.Tables(0).Rows(0)("LAST_INSERT_ID()"), Integer)

        End If
        Return new_range_id
        Finally
            this_connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every range column for this ID, including the lock fields, so the object must be
    ''' fully loaded before saving. An ID matching no row changes nothing.
    ''' </summary>
    Private Shared Sub update_range(ByRef this_range As range)
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        this_command.Connection = this_connection
        this_command.Parameters.Add("@id", MySqlDbType.Int16).Value = this_range.ID
        this_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_range.active
        this_command.Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_range.public_item
        this_command.Parameters.Add("@range_name", MySqlDbType.VarChar).Value = this_range.range_name
        this_command.Parameters.Add("@range_code", MySqlDbType.VarChar).Value = this_range.range_code
        this_command.Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_range.collection_id
        this_command.Parameters.Add("@range_description", MySqlDbType.VarChar).Value = this_range.range_description
        this_command.Parameters.Add("@SEO_phrase", MySqlDbType.VarChar).Value = this_range.SEO_phrase
        this_command.Parameters.Add("@page_title", MySqlDbType.VarChar).Value = this_range.page_title
        this_command.Parameters.Add("@page_description", MySqlDbType.Text).Value = this_range.page_description
        this_command.Parameters.Add("@bespoke_painted", MySqlDbType.Int16).Value = this_range.bespoke_painted
        this_command.Parameters.Add("@tailored_fit", MySqlDbType.Int16).Value = this_range.tailored_fit
        this_command.Parameters.Add("@simply_sydavia", MySqlDbType.Int16).Value = this_range.simply_sydavia

        If IsDate(this_range.lock_timestamp) Then
            this_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_range.lock_timestamp
        Else
            this_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        this_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_range.lock_user_id


        this_command.CommandText = "UPDATE ranges SET active=@active, public_item=@public_item, range_name=@range_name, range_code=@range_code, collection_id=@collection_id, range_description=@range_description, SEO_phrase=@SEO_phrase, page_title=@page_title, page_description=@page_description, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id, bespoke_painted=@bespoke_painted, tailored_fit=@tailored_fit, simply_sydavia=@simply_sydavia WHERE id=@id"
        this_command.ExecuteNonQuery()
        this_command = Nothing
        this_connection.Close()
        this_connection.Dispose()
        Finally
            this_connection.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Counts other ranges that already use range_name, excluding existing_id so a range being
    ''' edited does not clash with itself. A new range passes the 0 that save_range treats as
    ''' unsaved. The result is one row whose duplicate_count is 0 when the name is free.
    ''' </summary>
    Public Shared Function range_name_duplicate_count(range_name As String, existing_id As Integer) As DataTable
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@range_name", MySqlDbType.VarChar).Value = range_name
            .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id
            .CommandText = "SELECT count(*) AS duplicate_count FROM ranges WHERE range_name=@range_name AND id<>@existing_id"

        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        Finally
            this_connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists a collection's ranges with an active value of zero or more, sorted by range name. The
    ''' state of the collection itself is not checked.
    ''' </summary>
    Public Shared Function get_ranges_by_collection_id(collection_id As Integer) As DataTable
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        this_command.Connection = this_connection
        With this_command
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = collection_id
            .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ranges.active>= 0 AND ranges.collection_id=@collection_id ORDER BY ranges.range_name ASC"

        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        Finally
            this_connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Three flag pairs choose a query. (0,0) keeps non-negative states in both tables. (1,0)
    ''' requires both the range and its collection to be active. (1,1) additionally requires both to
    ''' be public. Collection columns are tested in WHERE, so ranges without a collection row are
    ''' left out. Results are sorted by collection name, then range name.
    ''' </summary>
    Public Shared Function get_all_index_items_range_collection(Optional target_active_state As Integer = 0, Optional target_public_state As Integer = 0) As DataTable
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        With this_command
            .Connection = this_connection
            If target_active_state = 0 And target_public_state = 0 Then
                .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE collections.active>=0 AND ranges.active>= 0 ORDER BY collection_name ASC, ranges.range_name ASC"
            ElseIf target_active_state = 1 And target_public_state = 0 Then
                .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE collections.active=1 AND ranges.active=1 ORDER BY collection_name ASC, ranges.range_name ASC"
            ElseIf target_active_state = 1 And target_public_state = 1 Then
                .CommandText = "SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE collections.active=1 AND ranges.active=1 AND collections.public_item=1 AND ranges.public_item=1 ORDER BY collection_name ASC, ranges.range_name ASC"

            End If
        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        Finally
            this_connection.Dispose()
        End Try
    End Function

    Public Shared Function get_active_range_sums_by_product_id_csv_dt(product_id_csv As String) As DataTable
        Dim this_connection As MySqlConnection
        Dim this_command As MySqlCommand
        Dim this_dataadapter As MySqlDataAdapter
        Dim this_dataset As DataSet
        this_connection = OpenDbConnection()
        Try
        this_command = New MySqlCommand
        With this_command
            .Connection = this_connection
            Dim where_statement As New StringBuilder
            Dim p_index As Integer = 0
            For Each p_id In product_id_csv.Split(","c)
                ' An " OR " is placed before every term except the first, using the fact that the
                ' built text is empty only before the first id is added.
                If Not where_statement.ToString.Trim.Length = 0 Then
                    where_statement.Append(" OR ")
                End If
                p_index = p_index + 1
                ' Each id is trimmed, so spaces after commas are harmless. It is bound as text,
                ' and MySQL converts it when comparing it with the products.id column.
                .Parameters.Add("@p_id_" & p_index.ToString, MySqlDbType.VarChar).Value = p_id.Trim
                where_statement.Append("products.id=@p_id_" & p_index.ToString)
            Next

            Dim sb_for_this_column As New StringBuilder
            sb_for_this_column.Append("SELECT sum(ranges.tailored_fit) AS tailored_fit_count, sum(ranges.bespoke_painted) AS bespoke_painted_count FROM ranges ")
            sb_for_this_column.Append("WHERE ranges.active=1 AND ranges.id IN (SELECT products.range_id FROM products WHERE (" & where_statement.ToString & "))")

            .CommandText = sb_for_this_column.ToString

        End With
        this_dataset = New DataSet
        this_dataadapter = New MySqlDataAdapter
        this_dataadapter.SelectCommand = this_command
        this_dataadapter.Fill(this_dataset)
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        Finally
            this_connection.Dispose()
        End Try
    End Function


End Class
