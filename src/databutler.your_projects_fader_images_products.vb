' Shared MySQL data-access functions for project records, their fader images and their linked
' products. Each function opens a connection with OpenDbConnection, builds a parameterized
' command, and then either fills a new DataSet and returns its first table, or runs an INSERT,
' UPDATE or DELETE. The two list functions build a WHERE clause from an optional DataTable of
' filter_column/filter_value rows and append a caller-supplied ORDER BY. Both are checked by
' regular expressions first. Save functions treat ID 0 as a new record to insert and any other ID
' as an update. Lock handling counts a row with active = -1 and a lock_timestamp over one hour old
' as expired, and unlocking clears lock_user_id and lock_timestamp for a user.
Partial Public Class databutler
    ''' <summary>
    ''' Returns your_projects rows with active &gt;= 0, each with its retailer's name, trading name
    ''' and location. Every row of dt_list_filters adds one equality condition, and all conditions
    ''' are combined with AND. order_string is validated by is_valid_order_string and then appended
    ''' after the WHERE clause as written. Throws ArgumentException for a rejected order string or
    ''' filter column before any query is sent.
    ''' </summary>
    Public Shared Function get_all_index_items_your_project_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection
        Dim db_command As MySql.Data.MySqlClient.MySqlCommand
        Dim db_data_adapter As MySql.Data.MySqlClient.MySqlDataAdapter

        ' The connection is opened before the Try, so the Finally only runs once a connection
        ' exists; if opening fails, the exception propagates with nothing to dispose.
        db_connection = OpenDbConnection()
        Try

        '   Now we look for the item
        db_command = New MySql.Data.MySqlClient.MySqlCommand
        With db_command
            .Connection = db_connection

            ' Validated before any SQL is built, because order_string is pasted into the statement
            ' text and cannot be passed as a parameter. Null, empty or whitespace passes and adds
            ' nothing but a space.
            If Not is_valid_order_string(order_string) Then
                Throw New ArgumentException("Invalid order clause.")
            End If

            Dim sql_select_string As New System.Text.StringBuilder
            ' The LEFT JOIN keeps projects with no matching retailer, whose retailer_* columns
            ' come back NULL. The fixed active >= 0 condition means every filter can be joined on
            ' with " AND".
            sql_select_string.Append("SELECT your_projects.*, retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location FROM your_projects LEFT JOIN retailers on retailers.id = your_projects.retailer_id WHERE your_projects.active >=0")

            If IsNothing(dt_list_filters) = False Then
                ' An empty filter table adds no conditions, so no dangling " AND" is written.
                If dt_list_filters.Rows.Count <> 0 Then
                    ' This " AND" links the first filter to the base condition; the loop below
                    ' adds " AND" only before the second and later filters.
                    sql_select_string.Append(" AND")
                    ' A 1-based counter gives each filter its own parameter name: @filter_value_1,
                    ' @filter_value_2 and so on.
                    Dim filter_increment As Integer = 0
                    For Each each_filter As DataRow In dt_list_filters.Rows
                        filter_increment += 1
                        ' The column name goes into the SQL text directly. Only letters, digits,
                        ' underscore and dot are allowed, so "your_projects.retailer_id" passes
                        ' while "id=1" or "id; x" throws ArgumentException.
                        If Not System.Text.RegularExpressions.Regex.IsMatch(each_filter("filter_column").ToString, "^[A-Za-z0-9_.]+$") Then
                            Throw New ArgumentException("Invalid filter column.")
                        End If
                        ' IsNumeric chooses the parameter type. A value such as "7" is bound as a
                        ' 16-bit integer via CInt, and "Oak" is bound as VarChar text.
                        If IsNumeric(each_filter("filter_value").ToString) = True Then
                            .Parameters.Add("@filter_value_" & filter_increment.ToString, MySql.Data.MySqlClient.MySqlDbType.Int16).Value = CInt(each_filter("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & filter_increment.ToString, MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = each_filter("filter_value").ToString
                        End If
                        ' Example: filter rows (retailer_id, "7") and (your_projects.name, "Oak")
                        ' give "WHERE your_projects.active >=0 AND retailer_id = @filter_value_1
                        ' AND your_projects.name = @filter_value_2".
                        If filter_increment > 1 Then
                            sql_select_string.Append(" AND")
                        End If
                        sql_select_string.Append(" " & each_filter("filter_column").ToString & " = @filter_value_" & filter_increment.ToString)
                    Next
                End If
            End If

            ' Appended last, so it follows the WHERE clause. A blank order_string leaves only a
            ' trailing space and MySQL uses its default row order.
            sql_select_string.Append(" " & order_string)

            .CommandText = sql_select_string.ToString
        End With


        Dim returned_dataset As DataSet
        returned_dataset = New DataSet
        db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        ' Fill opens a reader on the command and copies the result into the DataSet's first table,
        ' which is what the function returns. An empty result gives a table with columns but no
        ' rows.
        db_data_adapter.Fill(returned_dataset)
        ' Close and Dispose run here on success; the Finally disposes again, which also releases
        ' the connection when Fill or a validation step throws.
        db_connection.Close()
        db_connection.Dispose()

        Return returned_dataset.Tables(0)
        Finally
            db_connection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' True for null, empty or whitespace, meaning no ordering. Otherwise the string must be ORDER
    ''' BY followed by comma-separated column names made of letters, digits, underscore or dot, each
    ''' optionally followed by ASC or DESC, ignoring case. "order by name desc, id" passes, while
    ''' "ORDER BY RAND()" and "ORDER BY name LIMIT 5" fail.
    ''' </summary>
    Private Shared Function is_valid_order_string(ByVal order_string As String) As Boolean
        If String.IsNullOrWhiteSpace(order_string) Then
            Return True
        End If
        Return System.Text.RegularExpressions.Regex.IsMatch(order_string, "^\s*ORDER\s+BY\s+[A-Za-z0-9_.]+(\s+(ASC|DESC))?(\s*,\s*[A-Za-z0-9_.]+(\s+(ASC|DESC))?)*\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    '   For the lock timestamp, anything beyond 1 hour is deemed to have timed out.
    Public Shared Function get_expired_unused_your_project_record() As DataTable
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection
        Dim db_command As MySql.Data.MySqlClient.MySqlCommand
        Dim db_data_adapter As MySql.Data.MySqlClient.MySqlDataAdapter

        ' Finds at most one your_projects row that is locked (active = -1) and whose lock is more
        ' than an hour old, together with its retailer columns.
        db_connection = OpenDbConnection()
        Try

        '   Now we look for expired records
        db_command = New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection
        With db_command
            ' The cutoff is now minus one hour, formatted to whole seconds and parsed back by
            ' CDate, which drops fractions. At 14:30:15.8 the cutoff is 13:30:15, and only locks
            ' strictly earlier than that match.
            .Parameters.Add("@target_timestamp", MySql.Data.MySqlClient.MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1.0, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            ' LIMIT 1 returns a single expired row or an empty table. With no ORDER BY, the query
            ' does not define which expired row is picked when several match.
            .CommandText = "SELECT your_projects.*, retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location " &
                            "FROM your_projects LEFT JOIN retailers on retailers.id = your_projects.retailer_id WHERE your_projects.active =-1 AND your_projects.lock_timestamp < @target_timestamp LIMIT 1"
        End With

        Dim returned_dataset As DataSet = New DataSet
        db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()

        Return returned_dataset.Tables(0)
        Finally
            db_connection.Dispose()
        End Try
    End Function

    '   This function will release any record matching the user id and that has a lock_timestamp BEFORE the passed parameter target_timestamp
    Public Shared Sub your_project_unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection
        Dim db_command As MySql.Data.MySqlClient.MySqlCommand
        Dim db_data_adapter As MySql.Data.MySqlClient.MySqlDataAdapter

        ' Clears the lock on every your_projects row held by target_user_id. When
        ' target_lock_timestamp is given, only locks taken strictly before that moment are
        ' cleared.
        db_connection = OpenDbConnection()
        Try
        db_command = New MySql.Data.MySqlClient.MySqlCommand
        With db_command
            .Connection = db_connection
            ' The user id is bound as a 16-bit integer parameter and used in both UPDATE variants.
            .Parameters.Add("@target_user_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = target_user_id
            '   If we have a target timestamp
            If IsNothing(target_lock_timestamp) = False Then
                ' CDate parses the caller's string and it is reformatted as yyyy-MM-dd HH:mm:ss. A
                ' string CDate cannot read throws InvalidCastException before any SQL runs.
                .Parameters.Add("@target_lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                ' The comparison is strict, so a lock stamped exactly at target_lock_timestamp
                ' stays in place.
                .CommandText = "UPDATE your_projects SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                ' With no timestamp, every lock belonging to the user is released regardless of
                ' age.
                .CommandText = "UPDATE your_projects SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If
        End With
        Dim returned_dataset As DataSet
        returned_dataset = New DataSet
        db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        ' Fill executes the UPDATE statement. It produces no result set, so the DataSet stays
        ' empty and nothing is returned to the caller.
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()
        Finally
            db_connection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the your_project_fader_images rows whose id equals the given value. The result is
    ''' empty when no image has that id.
    ''' </summary>
    Public Shared Function get_your_project_fader_image_by_id(ByVal your_project_image_id As Integer) As DataTable
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection
        Dim db_command As MySql.Data.MySqlClient.MySqlCommand
        Dim db_data_adapter As MySql.Data.MySqlClient.MySqlDataAdapter

        db_connection = OpenDbConnection()
        Try
        db_command = New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            ' The id is bound as a 16-bit integer; the same parameter style is used by every id
            ' lookup in this class.
            .Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = your_project_image_id
            Dim sql_select_string As New System.Text.StringBuilder
            sql_select_string.Append("SELECT ")
            sql_select_string.Append("your_project_fader_images.* ")
            sql_select_string.Append("FROM your_project_fader_images ")
            sql_select_string.Append("WHERE your_project_fader_images.id = @id ORDER BY display_order ASC")
            .CommandText = sql_select_string.ToString
        End With

        Dim returned_dataset As DataSet
        returned_dataset = New DataSet
        db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()

        Return returned_dataset.Tables(0)
        Finally
            db_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every fader image whose your_project_id matches, sorted by display_order ascending.
    ''' The WHERE clause tests nothing but your_project_id.
    ''' </summary>
    Public Shared Function get_active_your_project_fader_images_by_your_project_id(ByVal target_your_project_id As Integer) As DataTable
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection
        Dim db_command As MySql.Data.MySqlClient.MySqlCommand
        Dim db_data_adapter As MySql.Data.MySqlClient.MySqlDataAdapter

        db_connection = OpenDbConnection()
        Try
        db_command = New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@target_your_project_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = target_your_project_id
            Dim sql_select_string As New System.Text.StringBuilder
            sql_select_string.Append("SELECT ")
            sql_select_string.Append("your_project_fader_images.* ")
            sql_select_string.Append("FROM your_project_fader_images ")
            sql_select_string.Append("WHERE your_project_fader_images.your_project_id = @target_your_project_id ORDER BY display_order ASC")
            .CommandText = sql_select_string.ToString
        End With

        Dim returned_dataset As DataSet
        returned_dataset = New DataSet
        db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()

        Return returned_dataset.Tables(0)
        Finally
            db_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns all fader images for one project, in ascending display_order, as an empty table when
    ''' the project has none.
    ''' </summary>
    Public Shared Function get_your_project_fader_images_by_your_project_id(ByVal target_your_project_id As Integer) As DataTable
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection
        Dim db_command As MySql.Data.MySqlClient.MySqlCommand
        Dim db_data_adapter As MySql.Data.MySqlClient.MySqlDataAdapter

        db_connection = OpenDbConnection()
        Try
        db_command = New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@target_your_project_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = target_your_project_id
            Dim sql_select_string As New System.Text.StringBuilder
            sql_select_string.Append("SELECT ")
            sql_select_string.Append("your_project_fader_images.* ")
            sql_select_string.Append("FROM your_project_fader_images ")
            sql_select_string.Append("WHERE your_project_fader_images.your_project_id = @target_your_project_id ORDER BY display_order ASC")
            .CommandText = sql_select_string.ToString
        End With

        Dim returned_dataset As DataSet
        returned_dataset = New DataSet
        db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()

        Return returned_dataset.Tables(0)
        Finally
            db_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' An ID of 0 marks a new image: it is inserted, and the new id from LAST_INSERT_ID is
    ''' returned. Any other ID updates that row and returns the same ID. The image's own ID is not
    ''' assigned here, so callers must use the return value after an insert.
    ''' </summary>
    Public Shared Function save_your_project_fader_image(ByRef this_your_project_fader_image As your_project_fader_image) As Integer
        Dim return_code As Integer
        If this_your_project_fader_image.ID = 0 Then

            return_code = add_your_project_fader_image(this_your_project_fader_image)

        Else
            update_your_project_fader_image(this_your_project_fader_image)
            return_code = this_your_project_fader_image.ID
        End If
        Return return_code
    End Function

    Private Shared Function add_your_project_fader_image(ByRef this_your_project_fader_image As your_project_fader_image) As Integer
        Using db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim db_command As New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            ' Each property is bound as a typed parameter: integers as Int16 and the filename as
            ' VarChar.
            .Parameters.Add("@active", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_fader_image.active
            .Parameters.Add("@your_project_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_fader_image.your_project_id
            .Parameters.Add("@original_filename", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_your_project_fader_image.original_filename
            .Parameters.Add("@image_position", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_fader_image.image_position
            .Parameters.Add("@display_order", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_fader_image.display_order
            ' lock_timestamp is written only when IsDate accepts it. Anything else, such as
            ' Nothing or an empty value, stores NULL, so an unlocked image has no lock time.
            If IsDate(this_your_project_fader_image.lock_timestamp) = True Then
                .Parameters.Add("@lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = this_your_project_fader_image.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_fader_image.lock_user_id
            .CommandText = "INSERT INTO your_project_fader_images (active, your_project_id, original_filename, image_position, display_order, lock_timestamp, lock_user_id) values " &
            "(@active, @your_project_id, @original_filename, @image_position, @display_order, @lock_timestamp, @lock_user_id)"
            ' ExecuteNonQuery runs the INSERT on db_connection; the second command must reuse this
            ' same open connection.
            .ExecuteNonQuery()
        End With

        '   Get the newly created record ID
        Dim db_command_two As New MySql.Data.MySqlClient.MySqlCommand
        with db_command_two
            .Connection = db_connection
            ' MySQL's LAST_INSERT_ID is tracked per connection, so it returns this INSERT's id
            ' only because it runs on the connection that did the insert, before that connection
            ' is closed.
            .CommandText = "SELECT LAST_INSERT_ID()"
        End With


        Dim returned_dataset As DataSet = New DataSet
        Dim db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command_two
        }
        db_data_adapter.Fill(returned_dataset)
        ' Closing after Fill is fine because the DataSet already holds the fetched value.
        db_connection.Close()
        db_connection.Dispose()

        Dim return_code As Integer = 0
        ' A count other than one leaves return_code at 0, the same value
        ' save_your_project_fader_image uses to mean an unsaved record.
        If returned_dataset.Tables(0).Rows.Count = 1 Then
            ' The result column is named after the expression text, which is why the item is read
            ' as "LAST_INSERT_ID()".
            return_code = CInt(returned_dataset.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If

        Return return_code
        End Using
    End Function

    ''' <summary>
    ''' Overwrites every stored column of the image row whose id matches the object's ID with the
    ''' object's current values.
    ''' </summary>
    Private Shared Sub update_your_project_fader_image(ByRef this_your_project_fader_image As your_project_fader_image)
        Using db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim db_command As New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_fader_image.ID
            .Parameters.Add("@active", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_fader_image.active
            .Parameters.Add("@your_project_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_fader_image.your_project_id
            .Parameters.Add("@original_filename", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_your_project_fader_image.original_filename
            .Parameters.Add("@image_position", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_fader_image.image_position
            .Parameters.Add("@display_order", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_fader_image.display_order
            ' Same rule as on insert: a value IsDate rejects clears the stored lock time to NULL.
            If IsDate(this_your_project_fader_image.lock_timestamp) = True Then
                .Parameters.Add("@lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = this_your_project_fader_image.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_fader_image.lock_user_id
            ' All columns are set, including lock_user_id and lock_timestamp, so the object must
            ' carry the current values of fields the caller did not mean to change. An ID matching
            ' no row updates nothing, and no error is raised.
            .CommandText = "UPDATE your_project_fader_images SET active=@active, your_project_id=@your_project_id, original_filename=@original_filename, image_position=@image_position, display_order=@display_order, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            .ExecuteNonQuery()
        End With
        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Returns every fader image with active &gt;= 0 across all projects, sorted by display_order
    ''' ascending, with no parameters.
    ''' </summary>
    Public Shared Function get_all_index_items_your_project_fader_image_collection() As DataTable
        Using db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim db_command As New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            Dim sql_select_string As New System.Text.StringBuilder
            sql_select_string.Append("SELECT ")
            sql_select_string.Append("your_project_fader_images.* ")
            sql_select_string.Append("FROM your_project_fader_images ")
            sql_select_string.Append("WHERE your_project_fader_images.active >=0 ORDER BY display_order ASC")
            .CommandText = sql_select_string.ToString
        End With

        Dim returned_dataset As DataSet = New DataSet
        Dim db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()
        Return returned_dataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Deletes the image row with the given id; an id matching no row deletes nothing.
    ''' </summary>
    Public Shared Sub delete_your_project_fader_image(ByVal your_project_image_id As Integer)
        Using db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim db_command As New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = your_project_image_id
            .CommandText = "DELETE FROM your_project_fader_images WHERE id=@id"
        End With

        Dim returned_dataset As DataSet = New DataSet
        Dim db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        ' Fill executes the DELETE statement; it yields no result set, so the DataSet stays empty.
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Same filter and order-string handling as get_all_index_items_your_project_collection_dt,
    ''' applied to your_project_fader_images with the base condition active &gt;= 0 and no joins.
    ''' Filter columns must therefore name columns of that table.
    ''' </summary>
    Public Shared Function get_all_index_items_your_project_fader_image_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection
        Dim db_command As MySql.Data.MySqlClient.MySqlCommand
        Dim db_data_adapter As MySql.Data.MySqlClient.MySqlDataAdapter

        db_connection = OpenDbConnection()
        Try

        '   Now we look for the item
        db_command = New MySql.Data.MySqlClient.MySqlCommand
        With db_command
            .Connection = db_connection

            Dim sql_select_string As New System.Text.StringBuilder

            sql_select_string.Append("SELECT ")
            sql_select_string.Append("your_project_fader_images.* ")
            sql_select_string.Append("FROM your_project_fader_images ")
            sql_select_string.Append("WHERE your_project_fader_images.active >=0")

            ' Checked before the filters are read, so a bad order string throws before any filter
            ' column is examined.
            If Not is_valid_order_string(order_string) Then
                Throw New ArgumentException("Invalid order clause.")
            End If

            If IsNothing(dt_list_filters) = False Then
                If dt_list_filters.Rows.Count <> 0 Then
                    ' The first " AND" attaches the filters to active >= 0; later filters get
                    ' their own " AND" in the loop.
                    sql_select_string.Append(" AND")
                    Dim filter_increment As Integer = 0
                    For Each each_filter As DataRow In dt_list_filters.Rows
                        filter_increment += 1
                        ' The column name is written into the SQL directly, so it is limited to
                        ' letters, digits, underscore and dot. Any other character throws
                        ' ArgumentException.
                        If Not System.Text.RegularExpressions.Regex.IsMatch(each_filter("filter_column").ToString, "^[A-Za-z0-9_.]+$") Then
                            Throw New ArgumentException("Invalid filter column.")
                        End If
                        If IsNumeric(each_filter("filter_value").ToString) = True Then
                            .Parameters.Add("@filter_value_" & filter_increment.ToString, MySql.Data.MySqlClient.MySqlDbType.Int16).Value = CInt(each_filter("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & filter_increment.ToString, MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = each_filter("filter_value").ToString
                        End If
                        If filter_increment > 1 Then
                            sql_select_string.Append(" AND")
                        End If
                        ' For a single filter (display_order, "3"), the WHERE clause becomes
                        ' "your_project_fader_images.active >=0 AND display_order =
                        ' @filter_value_1", with 3 bound as an integer.
                        sql_select_string.Append(" " & each_filter("filter_column").ToString & " = @filter_value_" & filter_increment.ToString)
                    Next
                End If
            End If

            sql_select_string.Append(" " & order_string)

            .CommandText = sql_select_string.ToString
        End With


        Dim returned_dataset As DataSet
        returned_dataset = New DataSet
        db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()

        Return returned_dataset.Tables(0)
        Finally
            db_connection.Dispose()
        End Try
    End Function

    '   For the lock timestamp, anything beyond 1 hour is deemed to have timed out.
    Public Shared Function get_expired_unused_your_project_fader_image_record() As DataTable
        ' Returns at most one fader image with active = -1 whose lock_timestamp is more than one
        ' hour old. It returns an empty table when none qualifies.
        Using db_connection = OpenDbConnection()
        Dim db_command As New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            ' The cutoff is computed the same way as for projects: now minus one hour, truncated
            ' to whole seconds through the format-and-CDate round trip.
            .Parameters.Add("@target_timestamp", MySql.Data.MySqlClient.MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1.0, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            Dim sql_select_string As New System.Text.StringBuilder
            sql_select_string.Append("SELECT ")
            sql_select_string.Append("your_project_fader_images.* ")
            sql_select_string.Append("FROM your_project_fader_images ")
            sql_select_string.Append("WHERE your_project_fader_images.active =-1 AND your_project_fader_images.lock_timestamp < @target_timestamp LIMIT 1")
            .CommandText = sql_select_string.ToString
        End With

        Dim returned_dataset As DataSet = New DataSet
        Dim db_data_adapter As New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()
        Return returned_dataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns the your_project_products row with the given id, with its product's range,
    ''' collection, finish and finish type details. The LEFT JOINs keep the row even when a linked
    ''' record is missing, leaving those columns NULL.
    ''' </summary>
    Public Shared Function get_your_project_product_by_id(ByVal your_project_product_id As Integer) As DataTable
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection
        Dim db_command As MySql.Data.MySqlClient.MySqlCommand
        Dim db_data_adapter As MySql.Data.MySqlClient.MySqlDataAdapter

        db_connection = OpenDbConnection()
        Try
        db_command = New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = your_project_product_id

            '   Explanation to myself: This have LEFT JOIN commands at the end because it must link directly to your_project_products instead of your_projects for the range and finish data
            Dim sql_select_string As New System.Text.StringBuilder

            sql_select_string.Append("SELECT ")
            sql_select_string.Append("your_project_products.*, ")
            sql_select_string.Append("products.range_id AS range_id, ")
            sql_select_string.Append("ranges.range_name AS range_name, ")
            sql_select_string.Append("collections.collection_name AS collection_name, ")
            sql_select_string.Append("collections.id AS collection_id, ")
            sql_select_string.Append("products.finish_id AS finish_id, ")
            sql_select_string.Append("finishes.finish_name AS finish_name,")
            sql_select_string.Append("finish_types.id as finish_type_id,")
            sql_select_string.Append("finish_types.include_in_name AS include_in_name, ")
            sql_select_string.Append("finish_types.name as finish_type_name ")
            sql_select_string.Append("FROM your_project_products ")
            sql_select_string.Append("LEFT JOIN products ON your_project_products.product_id=products.id ")
            sql_select_string.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            ' The collection is looked up by a subquery on ranges keyed by products.range_id,
            ' giving the collection of the product's range.
            sql_select_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sql_select_string.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sql_select_string.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' The multi-column ORDER BY matters only when several rows come back; it sorts by
            ' collection, then range, then finish type, then finish name.
            sql_select_string.Append("WHERE your_project_products.id = @id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_select_string.ToString
        End With

        Dim returned_dataset As DataSet
        returned_dataset = New DataSet
        db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()

        Return returned_dataset.Tables(0)
        Finally
            db_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every product linked to one project, with range, collection and finish details. Rows
    ''' are sorted by collection, range, finish type and finish name.
    ''' </summary>
    Public Shared Function get_active_your_project_products_by_your_project_id(ByVal target_your_project_id As Integer) As DataTable
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection
        Dim db_command As MySql.Data.MySqlClient.MySqlCommand
        Dim db_data_adapter As MySql.Data.MySqlClient.MySqlDataAdapter

        db_connection = OpenDbConnection()
        Try
        db_command = New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            ' The project id is the only parameter; every other condition in this query is fixed
            ' text.
            .Parameters.Add("@target_your_project_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = target_your_project_id

            '   Explanation to myself: This have LEFT JOIN commands at the end because it must link directly to your_project_products instead of your_projects for the range and finish data
            Dim sql_select_string As New System.Text.StringBuilder
            sql_select_string.Append("SELECT ")
            sql_select_string.Append("your_project_products.*, ")
            sql_select_string.Append("products.range_id AS range_id, ")
            sql_select_string.Append("ranges.range_name AS range_name, ")
            sql_select_string.Append("collections.collection_name AS collection_name, ")
            sql_select_string.Append("collections.id AS collection_id, ")
            sql_select_string.Append("products.finish_id AS finish_id, ")
            sql_select_string.Append("finishes.finish_name AS finish_name,")
            sql_select_string.Append("finish_types.id as finish_type_id,")
            sql_select_string.Append("finish_types.include_in_name AS include_in_name, ")
            sql_select_string.Append("finish_types.name as finish_type_name ")
            sql_select_string.Append("FROM your_project_products ")
            sql_select_string.Append("LEFT JOIN products ON your_project_products.product_id=products.id ")
            sql_select_string.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sql_select_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sql_select_string.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sql_select_string.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sql_select_string.Append("WHERE your_project_products.your_project_id = @target_your_project_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_select_string.ToString
        End With

        Dim returned_dataset As DataSet = New DataSet
        db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()

        Return returned_dataset.Tables(0)
        Finally
            db_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Like the project product list, but keeps only rows whose collection, range, finish type and
    ''' finish are active and public and whose product is public.
    ''' </summary>
    Public Shared Function get_active_public_your_project_products_by_your_project_id(ByVal target_your_project_id As Integer) As DataTable
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection
        Dim db_command As MySql.Data.MySqlClient.MySqlCommand
        Dim db_data_adapter As MySql.Data.MySqlClient.MySqlDataAdapter

        db_connection = OpenDbConnection()
        Try
        db_command = New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@target_your_project_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = target_your_project_id

            '   Explanation to myself: This have LEFT JOIN commands at the end because it must link directly to your_project_products instead of your_projects for the range and finish data
            Dim sql_select_string As New System.Text.StringBuilder
            sql_select_string.Append("SELECT ")
            sql_select_string.Append("your_project_products.*, ")
            sql_select_string.Append("products.range_id AS range_id, ")
            sql_select_string.Append("ranges.range_name AS range_name, ")
            sql_select_string.Append("collections.collection_name AS collection_name, ")
            sql_select_string.Append("collections.id AS collection_id, ")
            sql_select_string.Append("products.finish_id AS finish_id, ")
            sql_select_string.Append("finishes.finish_name AS finish_name,")
            sql_select_string.Append("finish_types.id as finish_type_id,")
            sql_select_string.Append("finish_types.include_in_name AS include_in_name, ")
            sql_select_string.Append("finish_types.name as finish_type_name ")
            sql_select_string.Append("FROM your_project_products ")
            sql_select_string.Append("LEFT JOIN products ON your_project_products.product_id=products.id ")
            sql_select_string.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sql_select_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sql_select_string.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sql_select_string.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")

            ' These tests are in the WHERE clause, so a row whose joined collection, range, finish
            ' type, finish or product is missing is dropped: NULL = 1 is not true. That makes
            ' these LEFT JOINs behave like inner joins for this query.
            sql_select_string.Append("WHERE collections.active=1 AND collections.public_item=1 AND ")
            sql_select_string.Append("ranges.active=1 AND ranges.public_item=1 AND ")
            sql_select_string.Append("finish_types.active=1 AND finish_types.public_item=1 AND ")
            sql_select_string.Append("finishes.active=1 AND finishes.public_item=1 AND ")
            sql_select_string.Append("products.public_item=1 AND ")

            ' The project condition closes the chain of AND conditions built above, which is why
            ' each preceding line ends with "AND ".
            sql_select_string.Append("your_project_products.your_project_id = @target_your_project_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_select_string.ToString
        End With

        Dim returned_dataset As DataSet = New DataSet
        db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()

        Return returned_dataset.Tables(0)
        Finally
            db_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns all product links for one project, with details from the LEFT JOINs, sorted by
    ''' collection, range, finish type and finish name.
    ''' </summary>
    Public Shared Function get_your_project_products_by_your_project_id(ByVal target_your_project_id As Integer) As DataTable
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection
        Dim db_command As MySql.Data.MySqlClient.MySqlCommand
        Dim db_data_adapter As MySql.Data.MySqlClient.MySqlDataAdapter

        db_connection = OpenDbConnection()
        Try
        db_command = New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@target_your_project_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = target_your_project_id

            '   Explanation to myself: This have LEFT JOIN commands at the end because it must link directly to your_project_products instead of your_projects for the range and finish data
            Dim sql_select_string As New System.Text.StringBuilder
            sql_select_string.Append("SELECT ")
            sql_select_string.Append("your_project_products.*, ")
            sql_select_string.Append("products.range_id AS range_id, ")
            sql_select_string.Append("ranges.range_name AS range_name, ")
            sql_select_string.Append("collections.collection_name AS collection_name, ")
            sql_select_string.Append("collections.id AS collection_id, ")
            sql_select_string.Append("products.finish_id AS finish_id, ")
            sql_select_string.Append("finishes.finish_name AS finish_name,")
            sql_select_string.Append("finish_types.id as finish_type_id,")
            sql_select_string.Append("finish_types.include_in_name AS include_in_name, ")
            sql_select_string.Append("finish_types.name as finish_type_name ")
            sql_select_string.Append("FROM your_project_products ")
            sql_select_string.Append("LEFT JOIN products ON your_project_products.product_id=products.id ")
            sql_select_string.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sql_select_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sql_select_string.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sql_select_string.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sql_select_string.Append("WHERE your_project_products.your_project_id = @target_your_project_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_select_string.ToString
        End With

        Dim returned_dataset As DataSet
        returned_dataset = New DataSet
        db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()

        Return returned_dataset.Tables(0)
        Finally
            db_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Filters on product_id rather than project, so the result lists every project's link to the
    ''' given product, one row per your_project_products record.
    ''' </summary>
    Public Shared Function get_your_project_products_by_product_id(ByVal target_product_id As Integer) As DataTable
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection
        Dim db_command As MySql.Data.MySqlClient.MySqlCommand
        Dim db_data_adapter As MySql.Data.MySqlClient.MySqlDataAdapter

        db_connection = OpenDbConnection()
        Try
        db_command = New MySql.Data.MySqlClient.MySqlCommand
        db_command.Connection = db_connection

        With db_command
            ' The product id is bound as a 16-bit integer parameter named @target_product_id.
            .Parameters.Add("@target_product_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = target_product_id

            '   Explanation to myself: This have LEFT JOIN commands at the end because it must link directly to your_project_products instead of your_projects for the range and finish data
            Dim sql_select_string As New System.Text.StringBuilder
            sql_select_string.Append("SELECT ")
            sql_select_string.Append("your_project_products.*, ")
            sql_select_string.Append("products.range_id AS range_id, ")
            sql_select_string.Append("ranges.range_name AS range_name, ")
            sql_select_string.Append("collections.collection_name AS collection_name, ")
            sql_select_string.Append("collections.id AS collection_id, ")
            sql_select_string.Append("products.finish_id AS finish_id, ")
            sql_select_string.Append("finishes.finish_name AS finish_name,")
            sql_select_string.Append("finish_types.id as finish_type_id,")
            sql_select_string.Append("finish_types.include_in_name AS include_in_name, ")
            sql_select_string.Append("finish_types.name as finish_type_name ")
            sql_select_string.Append("FROM your_project_products ")
            sql_select_string.Append("LEFT JOIN products ON your_project_products.product_id=products.id ")
            sql_select_string.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sql_select_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sql_select_string.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sql_select_string.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sql_select_string.Append("WHERE your_project_products.product_id = @target_product_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_select_string.ToString
        End With

        Dim returned_dataset As DataSet
        returned_dataset = New DataSet
        db_data_adapter = New MySql.Data.MySqlClient.MySqlDataAdapter With {
            .SelectCommand = db_command
        }
        db_data_adapter.Fill(returned_dataset)
        db_connection.Close()
        db_connection.Dispose()

        Return returned_dataset.Tables(0)
        Finally
            db_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Dispatches on ID: 0 calls add_your_project_product and returns its result. Any other ID
    ''' calls update_your_project_product and returns that same ID. The object is passed ByRef to
    ''' both calls.
    ''' </summary>
    Public Shared Function save_your_project_product(ByRef this_your_project_product As your_project_product) As Integer
        Dim return_code As Integer
        If this_your_project_product.ID = 0 Then

            return_code = add_your_project_product(this_your_project_product)

        Else
            update_your_project_product(this_your_project_product)
            return_code = this_your_project_product.ID
        End If
        Return return_code
    End Function

End Class
