' Reads and writes MySQL tables of finish types, finishes, products and library images, mostly
' their redundant_ copies, as shared methods on the partial databutler class. Nearly every method
' follows one pattern. It takes a connection from OpenDbConnection and builds a parameterised
' MySqlCommand. Queries then run through a MySqlDataAdapter into a fresh DataSet whose first table
' is returned, while writes call ExecuteNonQuery. Methods taking a comma-separated id string split
' it into numbered parameters and OR the equality tests together, so the id values never enter the
' SQL text. The finish-type list validates its caller-supplied ORDER BY/LIMIT suffix with
' checked_order_clause before appending it, and the lock helpers work on the lock_user_id and
' lock_timestamp columns.
Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web


Partial Public Class databutler
    '************************************************************************************************
    '*** GET range_redundant_finish_types_csv_by_range
    '************************************************************************************************

    Public Shared Function get_range_redundant_finish_types_csv_by_range_dt(ByVal target_range_id As Integer) As DataTable

        ' Collects the distinct finish_type_id values of the finishes used by products in the
        ' given range and returns them as one row with a single children_csv column. For example,
        ' products whose finishes have types 4, 2 and 4 yield a value such as "4,2", with the
        ' order not fixed by the query. group_concat is an aggregate without GROUP BY, so exactly
        ' one row comes back even for a range with no products, and children_csv is then DBNull.
        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        verificationCommand.Connection = myConnection
        With verificationCommand
            .Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id
            ' The inner select maps the range to finish ids through products, and the outer select
            ' maps those finish ids to their types. The concatenated string is limited by the
            ' server's group_concat_max_len, so a very long type list comes back cut short.
            .CommandText = "select group_concat(DISTINCT finishes.finish_type_id SEPARATOR ',') as children_csv from finishes where finishes.id in (select products.finish_id from products where products.range_id=@target_range_id)"
        End With

        Dim this_dataset As New DataSet

        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        ' Fill executes the select and creates Tables(0) in the new DataSet, which the return
        ' below reads. The connection stays open until the explicit Close that follows.
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    '************************************************************************************************
    '*** GET redundant_range_redundant_finish_types_csv_by_range
    '************************************************************************************************

    Public Shared Function get_redundant_range_redundant_finish_types_csv_by_range_dt(ByVal target_range_id As Integer) As DataTable

        ' Same query shape as the range version above, but over redundant_finishes and
        ' redundant_products. It returns the distinct type ids of finishes used by a redundant
        ' range's products as a single children_csv row, which is DBNull when nothing matches.
        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        verificationCommand.Connection = myConnection
        With verificationCommand
            .Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id
            .CommandText = "select group_concat(DISTINCT redundant_finishes.finish_type_id SEPARATOR ',') as children_csv from redundant_finishes where redundant_finishes.id in (select redundant_products.finish_id from redundant_products where redundant_products.range_id=@target_range_id)"
        End With

        Dim this_dataset As New DataSet

        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    '************************************************************************************************
    '*** GET range_redundant_finish_types_csv_by_range_and_permitted_finishes
    '************************************************************************************************

    Public Shared Function get_range_redundant_finish_types_csv_by_range_and_permitted_finishes_dt(ByVal target_range_id As Integer, ByVal finish_id_csv As String) As DataTable

        ' Narrows the range-to-finish-type lookup to a caller-supplied list of finish ids. Only
        ' products of the range whose finish_id appears in finish_id_csv contribute types to
        ' children_csv.
        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        verificationCommand.Connection = myConnection
        With verificationCommand
            .Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id

            ' Each comma-separated piece becomes its own numbered, trimmed parameter. For example,
            ' "12, 15" gives @finish_id_0 = "12" and @finish_id_1 = "15", and the condition AND
            ' (products.finish_id=@finish_id_0 OR products.finish_id=@finish_id_1). An empty
            ' string still splits into one empty element, so the condition compares finish_id with
            ' an empty value instead of being left out.
            Dim finish_id_values() As String = Split(finish_id_csv, ",")
            Dim finish_id_conditions As New List(Of String)
            For finish_index As Integer = 0 To finish_id_values.Length - 1
                .Parameters.Add("@finish_id_" & finish_index, MySqlDbType.VarChar).Value = finish_id_values(finish_index).Trim
                finish_id_conditions.Add("products.finish_id=@finish_id_" & finish_index)
            Next

            ' The parentheses keep the OR chain together, so the range test is ANDed with the
            ' whole group rather than only with its first alternative.
            Dim finish_csv_conditions As String = "AND (" & String.Join(" OR ", finish_id_conditions) & ")"

            Dim sSQL As New StringBuilder
            sSQL.Append("select group_concat(DISTINCT finishes.finish_type_id SEPARATOR ',') as children_csv from finishes where finishes.id in ")
            ' The space after @target_range_id is needed because the appended condition begins
            ' directly with AND.
            sSQL.Append("(select products.finish_id from products where products.range_id=@target_range_id " & finish_csv_conditions & ")")
            .CommandText = sSQL.ToString

        End With

        Dim this_dataset As New DataSet

        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns one row per redundant finish type that owns at least one of the listed redundant
    ''' finishes, with the type id, the type name and a finish_id of that type. Empty or
    ''' whitespace-only input skips the query and returns a DataTable with no columns and no rows,
    ''' so callers cannot assume the three columns exist.
    ''' </summary>
    Public Shared Function get_redundant_finishes_and_redundant_finish_types_by_finish_id_csv_dt(ByVal finish_id_csv As String) As DataTable

        Dim output_dt As New DataTable

        If finish_id_csv.Trim.Length > 0 Then

            Using myConnection As MySqlConnection = OpenDbConnection()


            Dim verificationCommand As MySqlCommand = New MySqlCommand
            verificationCommand.Connection = myConnection
            With verificationCommand

                Dim finish_id_values() As String = Split(finish_id_csv, ",")
                Dim finish_id_conditions As New List(Of String)
                For finish_index As Integer = 0 To finish_id_values.Length - 1
                    .Parameters.Add("@finish_id_" & finish_index, MySqlDbType.VarChar).Value = finish_id_values(finish_index).Trim
                    ' These conditions test the finish's own id, redundant_finishes.id, whereas
                    ' the range methods test a product's finish_id.
                    finish_id_conditions.Add("redundant_finishes.id=@finish_id_" & finish_index)
                Next

                Dim finish_id_condition As New StringBuilder
                finish_id_condition.Append(String.Join(" OR ", finish_id_conditions))

                Dim sSQL As New StringBuilder
                sSQL.Append("select redundant_finishes.id as finish_id, redundant_finish_types.id as redundant_finish_type_id, redundant_finish_types.name as redundant_finish_type_name from redundant_finish_types ")
                ' The WHERE on redundant_finishes.id discards every finish type that has no
                ' matching finish, so this left join yields the same rows an inner join would.
                sSQL.Append("left join redundant_finishes on redundant_finishes.finish_type_id = redundant_finish_types.id ")
                sSQL.Append("where (" & finish_id_condition.ToString & ") ")
                ' Grouping by type collapses several listed finishes of one type into one row, and
                ' that row's finish_id is just one of them. For example, finishes 8 and 9 that are
                ' both of type 3 give a single type-3 row whose finish_id is 8 or 9.
                sSQL.Append("GROUP BY redundant_finish_types.id ")
                .CommandText = sSQL.ToString

            End With

            Dim this_dataset As New DataSet

            Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
            verificationAdapter.SelectCommand = verificationCommand
            verificationAdapter.Fill(this_dataset)

            myConnection.Close()
            myConnection.Dispose()

            ' output_dt is only replaced on this path. The Else branch keeps the empty table
            ' created at the start.
            output_dt = this_dataset.Tables(0)
            End Using

        Else
            'Return empty DT if no finish_id is provided
        End If

        Return output_dt

    End Function

    '************************************************************************************************
    '*** GET redundant_range_redundant_finish_types_csv_by_range_and_permitted_finishes
    '************************************************************************************************

    Public Shared Function get_redundant_range_redundant_finish_types_csv_by_range_and_permitted_finishes_dt(ByVal target_range_id As Integer, ByVal finish_id_csv As String) As DataTable

        ' Redundant-table counterpart of the permitted-finishes lookup. It finds the types of
        ' finishes used by products of a redundant range, counting only products whose finish_id
        ' appears in finish_id_csv. The CSV becomes numbered parameters exactly as in the
        ' non-redundant version.
        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        verificationCommand.Connection = myConnection
        With verificationCommand
            .Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id

            Dim finish_id_values() As String = Split(finish_id_csv, ",")
            Dim finish_id_conditions As New List(Of String)
            For finish_index As Integer = 0 To finish_id_values.Length - 1
                .Parameters.Add("@finish_id_" & finish_index, MySqlDbType.VarChar).Value = finish_id_values(finish_index).Trim
                finish_id_conditions.Add("redundant_products.finish_id=@finish_id_" & finish_index)
            Next

            Dim finish_csv_conditions As String = "AND (" & String.Join(" OR ", finish_id_conditions) & ")"

            Dim sSQL As New StringBuilder
            sSQL.Append("select group_concat(DISTINCT redundant_finishes.finish_type_id SEPARATOR ',') as children_csv from redundant_finishes where redundant_finishes.id in ")
            sSQL.Append("(select redundant_products.finish_id from redundant_products where redundant_products.range_id=@target_range_id " & finish_csv_conditions & ")")
            .CommandText = sSQL.ToString

        End With

        Dim this_dataset As New DataSet

        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    '************************************************************************************************
    '*** GET redundant_finish_types - linked to redundant finishes
    '************************************************************************************************

    Public Shared Function get_redundant_finish_types_linked_to_redundant_finishes() As DataTable

        ' Lists the full row of each redundant finish type that at least one redundant finish
        ' points to through finish_type_id, leaving out types that no finish uses. The query takes
        ' no parameters and has no ORDER BY, so the row order is whatever the server returns.
        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        verificationCommand.Connection = myConnection
        With verificationCommand

            Dim sSQL As New StringBuilder
            sSQL.Append("SELECT * FROM redundant_finish_types WHERE redundant_finish_types.id IN (SELECT redundant_finishes.finish_type_id FROM redundant_finishes)")
            .CommandText = sSQL.ToString

        End With

        Dim this_dataset As New DataSet

        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    '************************************************************************************************
    '*** GET all_index_items_redundant_finish_type_collection
    '************************************************************************************************

    Public Shared Function get_all_index_items_redundant_finish_type_collection(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable

        ' Validation runs before a connection is opened, so a rejected order string throws
        ' ArgumentException without touching the database.
        Dim checked_order As String = checked_order_clause(order_string)

        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        With verificationCommand
            .Connection = myConnection

            Dim sSQL As New StringBuilder
            ' active >=0 is the fixed base condition, so rows with a negative active value, such
            ' as the active = -1 rows the lock helper below looks for, never appear here. It also
            ' gives every filter a condition to attach to with AND.
            sSQL.Append("SELECT redundant_finish_types.* FROM redundant_finish_types WHERE active >=0")

            'deal with filters
            If IsNothing(dt_list_filters) = False Then
                ' Each filter row supplies filter_column and filter_value, and all filters are
                ' ANDed, with parameters numbered from 1. For example, rows (status, 1) and (name,
                ' oak) append " AND <status> = @filter_value_1 AND <name> = @filter_value_2". An
                ' empty filter table adds nothing.
                If dt_list_filters.Rows.Count > 0 Then
                    sSQL.Append(" AND")
                    Dim filter_counter As Integer = 0
                    For Each this_row As DataRow In dt_list_filters.Rows

                        filter_counter += 1

                        'check if filter_value is numeric and then add accordingly
                        If IsNumeric(this_row.Item("filter_value").ToString) = True Then
                            .Parameters.Add("@filter_value_" & filter_counter, MySqlDbType.Int16).Value = CInt(this_row.Item("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & filter_counter, MySqlDbType.VarChar).Value = this_row.Item("filter_value").ToString
                        End If

                        'add the filter condition
                        If filter_counter > 1 Then
                            sSQL.Append(" AND")
                        End If
                        ' The column name goes through quote_column_identifier, while the value
                        ' always travels as a parameter.
                        sSQL.Append(" " & quote_column_identifier(this_row.Item("filter_column").ToString) & " = @filter_value_" & filter_counter)

                    Next
                End If
            End If

            ' The validated order text goes last. An empty order string leaves only a trailing
            ' space.
            sSQL.Append(" " & checked_order)

            .CommandText = sSQL.ToString

        End With

        Dim this_dataset As New DataSet

        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Accepts only an optional ORDER BY list of plain or table-qualified column names, each
    ''' optionally followed by ASC or DESC, then an optional LIMIT with one or two numbers, with
    ''' nothing else around them. "ORDER BY name ASC, t.id DESC LIMIT 10, 20" passes, and "" passes
    ''' and is returned unchanged. "ORDER BY name;" fails on the semicolon and throws
    ''' ArgumentException, while Nothing returns an empty string.
    ''' </summary>
    Private Shared Function checked_order_clause(ByVal order_clause As String) As String
        If IsNothing(order_clause) Then
            Return String.Empty
        End If
        Dim column_pattern As String = "`?\w+`?(\s*\.\s*`?\w+`?)?(\s+(ASC|DESC))?"
        ' The ^ and $ anchors make the whole string match the pattern rather than just a part of
        ' it. IgnoreCase lets ORDER BY, ASC, DESC and LIMIT be written in any case.
        Dim clause_pattern As String = "^\s*(ORDER\s+BY\s+" & column_pattern & "(\s*,\s*" & column_pattern & ")*)?(\s+LIMIT\s+\d+(\s*,\s*\d+)?)?\s*$"
        If Not Regex.IsMatch(order_clause, clause_pattern, RegexOptions.IgnoreCase) Then
            ' The parameter name given to the exception is the caller's order_string, not this
            ' method's order_clause.
            Throw New ArgumentException("Invalid order clause.", "order_string")
        End If
        Return order_clause
    End Function

    '************************************************************************************************
    '*** REDUNDANT FINISH TYPE LOCK FUNCTIONS
    '************************************************************************************************

    Public Shared Function get_expired_unused_redundant_finish_type_record() As DataTable

        ' Finds a redundant finish type whose active value is -1 and whose lock_timestamp is more
        ' than an hour old, returning an empty table when none qualifies. LIMIT 1 returns at most
        ' one row even when several qualify. Rows with a NULL lock_timestamp never match, because
        ' comparing NULL gives no true result.
        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        With verificationCommand
            .Connection = myConnection

            ' Formatting to a seconds-precision string and converting back drops fractional
            ' seconds. For example, at 14:30:15.7 the cutoff becomes 13:30:15.
            Dim target_timestamp As Date = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            verificationCommand.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = target_timestamp

            .CommandText = "SELECT redundant_finish_types.* FROM redundant_finish_types WHERE redundant_finish_types.active =-1 AND redundant_finish_types.lock_timestamp < @target_timestamp LIMIT 1"
        End With

        Dim this_dataset As New DataSet
        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Releases a user's locks on redundant finish types by setting lock_user_id to 0 and
    ''' lock_timestamp to NULL. Without target_lock_timestamp every lock of that user is cleared.
    ''' With it, only locks set strictly before that moment are cleared, so passing 14:00 leaves a
    ''' lock taken at 14:05 the same day in place.
    ''' </summary>
    Public Shared Sub redundant_finish_type_unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)

        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        With verificationCommand
            .Connection = myConnection

            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id


            If IsNothing(target_lock_timestamp) = False Then
                ' The text is parsed with CDate and reformatted. Any date text CDate accepts works
                ' here, and text it cannot parse throws InvalidCastException before the update
                ' runs.
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE redundant_finish_types SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE redundant_finish_types SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If

        End With

        Dim this_dataset As New DataSet
        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        ' Fill is what executes the UPDATE here. The statement returns no rows, so this_dataset
        ' stays empty and is discarded, and the caller gets no count of released locks.
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()
        End Using

    End Sub

    '************************************************************************************************
    '*** REDUNDANT LIBRARY IMAGE SAVE
    '************************************************************************************************

    Public Shared Function save_redundant_library_image(ByRef this_redundant_library_image As redundant_library_image) As Integer

        ' Inserts a redundant_library_images row built from the object's fields and returns the
        ' row's id. The connection is not in a Using block, so the Try/Finally below is what
        ' closes it, including when the insert throws.
        Dim myConnection As MySqlConnection = OpenDbConnection()

        Dim modify_record_command As MySqlCommand = New MySqlCommand
        modify_record_command.Connection = myConnection

        ' The object's own ID is written to the id column. The return logic below falls back to
        ' LAST_INSERT_ID only when that ID is 0.
        modify_record_command.Parameters.Add("@ID", MySqlDbType.Int16).Value = this_redundant_library_image.ID
        modify_record_command.Parameters.Add("@redundant_status", MySqlDbType.Int16).Value = this_redundant_library_image.redundant_status
        modify_record_command.Parameters.Add("@redundant_image_file_processed", MySqlDbType.Int16).Value = this_redundant_library_image.redundant_image_file_processed

        ' Each optional date is stored only when IsDate accepts it, and anything else, including
        ' Nothing or an empty string, becomes SQL NULL instead of throwing. An accepted value is
        ' reformatted as a yyyy-MM-dd HH:mm:ss string before binding. The same rule is applied to
        ' the four dates further down.
        If IsDate(this_redundant_library_image.redundant_timestamp) = True Then
            modify_record_command.Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = CDate(this_redundant_library_image.redundant_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            modify_record_command.Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        modify_record_command.Parameters.Add("@original_filename", MySqlDbType.VarChar).Value = this_redundant_library_image.original_filename
        modify_record_command.Parameters.Add("@resolution", MySqlDbType.VarChar).Value = this_redundant_library_image.resolution
        modify_record_command.Parameters.Add("@photographer", MySqlDbType.VarChar).Value = this_redundant_library_image.photographer
        modify_record_command.Parameters.Add("@retouched", MySqlDbType.Int16).Value = this_redundant_library_image.retouched
        modify_record_command.Parameters.Add("@description", MySqlDbType.Text).Value = this_redundant_library_image.description
        modify_record_command.Parameters.Add("@sydavia_premium", MySqlDbType.Int16).Value = this_redundant_library_image.sydavia_premium
        modify_record_command.Parameters.Add("@real_kitchen", MySqlDbType.Int16).Value = this_redundant_library_image.real_kitchen
        modify_record_command.Parameters.Add("@seasonal_content", MySqlDbType.Int16).Value = this_redundant_library_image.seasonal_content
        modify_record_command.Parameters.Add("@publish", MySqlDbType.Int16).Value = this_redundant_library_image.publish

        If IsDate(this_redundant_library_image.original_file_date) = True Then
            modify_record_command.Parameters.Add("@original_file_date", MySqlDbType.Date).Value = CDate(this_redundant_library_image.original_file_date).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            modify_record_command.Parameters.Add("@original_file_date", MySqlDbType.Date).Value = DBNull.Value
        End If

        If IsDate(this_redundant_library_image.shoot_date) = True Then
            modify_record_command.Parameters.Add("@shoot_date", MySqlDbType.Date).Value = CDate(this_redundant_library_image.shoot_date).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            modify_record_command.Parameters.Add("@shoot_date", MySqlDbType.Date).Value = DBNull.Value
        End If

        If IsDate(this_redundant_library_image.discontinued_date) = True Then
            modify_record_command.Parameters.Add("@discontinued_date", MySqlDbType.Date).Value = CDate(this_redundant_library_image.discontinued_date).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            modify_record_command.Parameters.Add("@discontinued_date", MySqlDbType.Date).Value = DBNull.Value
        End If

        If IsDate(this_redundant_library_image.availability_date) = True Then
            modify_record_command.Parameters.Add("@availability_date", MySqlDbType.Date).Value = CDate(this_redundant_library_image.availability_date).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            modify_record_command.Parameters.Add("@availability_date", MySqlDbType.Date).Value = DBNull.Value
        End If

        modify_record_command.Parameters.Add("@redundant_notes", MySqlDbType.Text).Value = this_redundant_library_image.redundant_notes

        ' When successor_image_id is Nothing, 0 is bound instead of NULL, so images without a
        ' successor read back as 0.
        If IsNothing(this_redundant_library_image.successor_image_id) = False Then
            modify_record_command.Parameters.Add("@successor_image_id", MySqlDbType.Int16).Value = this_redundant_library_image.successor_image_id
        Else
            modify_record_command.Parameters.Add("@successor_image_id", MySqlDbType.Int16).Value = 0
        End If

        modify_record_command.CommandText = "INSERT INTO redundant_library_images (id, successor_image_id, redundant_status, redundant_image_file_processed, redundant_notes, redundant_timestamp, original_filename, resolution, photographer, retouched, description, sydavia_premium, real_kitchen, seasonal_content, publish, original_file_date, shoot_date, discontinued_date, availability_date) values (@id, @successor_image_id, @redundant_status, @redundant_image_file_processed, @redundant_notes, @redundant_timestamp, @original_filename, @resolution, @photographer, @retouched, @description, @sydavia_premium, @real_kitchen, @seasonal_content, @publish, @original_file_date, @shoot_date, @discontinued_date, @availability_date)"


        Dim this_image_dataset As New DataSet
        Try
            ' The insert and the id lookup share one open connection, which LAST_INSERT_ID
            ' requires because MySQL tracks it per connection. If the insert throws, the lookup is
            ' skipped and the exception leaves the method after Finally closes the connection.
            modify_record_command.ExecuteNonQuery()


            Dim get_inserted_id_command As New MySqlCommand
            get_inserted_id_command.Connection = myConnection
            get_inserted_id_command.CommandText = "SELECT LAST_INSERT_ID()"

            Dim this_image_adapter As New MySqlDataAdapter
            this_image_adapter.SelectCommand = get_inserted_id_command
            this_image_adapter.Fill(this_image_dataset)
        Finally
            myConnection.Close()
            myConnection.Dispose()
        End Try

        ' With a non-zero ID that ID is returned; otherwise returns 0 unless the select yields
        ' exactly one row. The column is read by the expression
        ' text "LAST_INSERT_ID()", which is the label MySQL gives an unaliased select expression.
        save_redundant_library_image = 0

        If this_image_dataset.Tables(0).Rows.Count = 1 Then
            save_redundant_library_image = CInt(this_image_dataset.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If

        If this_redundant_library_image.ID <> 0 Then
            save_redundant_library_image = this_redundant_library_image.ID
        End If


    End Function

    ''' <summary>
    ''' Returns the redundant_library_images row with this id. When no row has that id, the table
    ''' still carries the columns but has no rows.
    ''' </summary>
    Public Shared Function get_redundant_library_image_by_id(ByVal image_id As Integer) As DataTable

        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim get_image_command As New MySqlCommand
        get_image_command.Connection = myConnection
        With get_image_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = image_id
            .CommandText = "SELECT redundant_library_images.* FROM redundant_library_images WHERE redundant_library_images.id = @id"
        End With

        Dim this_image_dataset As New DataSet
        Dim this_image_adapter As New MySqlDataAdapter
        this_image_adapter.SelectCommand = get_image_command
        this_image_adapter.Fill(this_image_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_image_dataset.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns every redundant library image, unfiltered, in ascending id order.
    ''' </summary>
    Public Shared Function get_all_index_items_redundant_library_image_collection() As DataTable

        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        With verificationCommand
            .Connection = myConnection
            .CommandText = "SELECT * FROM redundant_library_images ORDER BY id ASC"
        End With

        Dim this_dataset As New DataSet

        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Walks from the range to its redundant products, then to their redundant_product_images
    ''' links, then to the linked images. Images are selected with IN rather than a join, so each
    ''' image comes back once even when several products of the range share it.
    ''' </summary>
    Public Shared Function get_redundant_library_images_by_range(ByVal range_id As Integer) As DataTable

        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        verificationCommand.Connection = myConnection
        With verificationCommand
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id

            Dim sSQL As New StringBuilder
            sSQL.Append("SELECT * FROM redundant_library_images WHERE redundant_library_images.id IN (SELECT redundant_product_images.image_id FROM redundant_product_images WHERE redundant_product_images.product_id IN (select redundant_products.id FROM redundant_products WHERE redundant_products.range_id=@range_id)) ORDER BY redundant_library_images.id ASC")
            .CommandText = sSQL.ToString

        End With

        Dim this_dataset As New DataSet

        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    Public Shared Function get_redundant_library_images_by_range_csv(ByVal range_id_csv As String) As DataTable

        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        With verificationCommand

            Dim range_id_values() As String = Split(range_id_csv, ",")
            Dim range_conditions As New List(Of String)
            For range_index As Integer = 0 To range_id_values.Length - 1
                .Parameters.Add("@range_id_" & range_index, MySqlDbType.VarChar).Value = range_id_values(range_index).Trim
                range_conditions.Add("redundant_products.range_id=@range_id_" & range_index)
            Next

            Dim range_condition_string As String = String.Empty
            range_condition_string = " " & String.Join(" OR ", range_conditions)

            ' The connection is attached after the parameters. Either order works as long as it is
            ' set before Fill runs.
            .Connection = myConnection

            Dim sSQL As New StringBuilder
            sSQL.Append("SELECT * FROM redundant_library_images WHERE redundant_library_images.id IN (SELECT redundant_product_images.image_id FROM redundant_product_images WHERE redundant_product_images.product_id IN (select redundant_products.id FROM redundant_products WHERE " & range_condition_string & ")) ORDER BY redundant_library_images.id ASC")
            .CommandText = sSQL.ToString

        End With

        Dim this_dataset As New DataSet

        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Fetches the redundant images whose ids appear in image_id_csv. For example, "5, 2" binds "5"
    ''' and "2" and returns rows 2 and 5 in that order because of ORDER BY id. An id listed twice
    ''' still returns its row once, and ids with no row are simply absent.
    ''' </summary>
    Public Shared Function get_redundant_library_images_by_image_id_csv(ByVal image_id_csv As String) As DataTable

        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        verificationCommand.Connection = myConnection
        With verificationCommand

            Dim image_id_values() As String = Split(image_id_csv, ",")
            Dim image_id_conditions As New List(Of String)
            For image_index As Integer = 0 To image_id_values.Length - 1
                .Parameters.Add("@image_id_" & image_index, MySqlDbType.VarChar).Value = image_id_values(image_index).Trim
                image_id_conditions.Add("id=@image_id_" & image_index)
            Next

            Dim condition_string As String = String.Empty
            ' The parentheses group the OR chain as one condition, which keeps it intact if a
            ' further AND condition is added after it.
            condition_string = "(" & String.Join(" OR ", image_id_conditions) & ")"

            .CommandText = "SELECT * FROM redundant_library_images WHERE " & condition_string & " ORDER BY id ASC"

        End With

        Dim this_dataset As New DataSet

        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Deletes the redundant_library_images row with this id. An id with no row deletes nothing and
    ''' raises no error.
    ''' </summary>
    Public Shared Sub delete_redundant_library_image(ByVal library_image_id As Integer)

        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim delete_command As New MySqlCommand
        delete_command.Connection = myConnection

        delete_command.Parameters.Add("@id", MySqlDbType.Int16).Value = library_image_id

        delete_command.CommandText = "DELETE FROM redundant_library_images WHERE id=@id"

        delete_command.ExecuteNonQuery()

        myConnection.Close()
        myConnection.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Returns the redundant images whose redundant_image_file_processed value is still 0, oldest
    ''' redundant_timestamp first. update_redunant_image_file_processed_status below writes that
    ''' column, so an image set to any other value drops out of this list.
    ''' </summary>
    Public Shared Function get_all_unprocessed_redundant_library_images() As DataTable

        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        With verificationCommand
            .Connection = myConnection
            .CommandText = "SELECT * FROM redundant_library_images WHERE redundant_library_images.redundant_image_file_processed=0 ORDER BY redundant_timestamp ASC"
        End With

        Dim this_dataset As New DataSet

        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Writes new_status into redundant_image_file_processed for one image id. An id with no row
    ''' updates nothing.
    ''' </summary>
    Public Shared Sub update_redunant_image_file_processed_status(ByVal item_id As Integer, ByVal new_status As Integer)

        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim update_command As New MySqlCommand
        update_command.Connection = myConnection

        update_command.Parameters.Add("@id", MySqlDbType.Int16).Value = item_id
        update_command.Parameters.Add("@new_status", MySqlDbType.Int16).Value = new_status

        update_command.CommandText = "UPDATE redundant_library_images SET redundant_image_file_processed=@new_status WHERE id=@id"
        update_command.ExecuteNonQuery()

        myConnection.Close()
        myConnection.Dispose()
        End Using

    End Sub

    '************************************************************************************************
    '*** GET redundant_product_by_id
    '************************************************************************************************

    Public Shared Function get_redundant_product_by_id(ByVal product_id As Integer) As DataTable

        ' Returns the redundant product with this id, together with its range name and its
        ' collection name and id. It also carries the finish's name, code, r/g/b values and image
        ' filename, plus the finish type's id, name and include_in_name value. Every join is a
        ' LEFT JOIN, so the product row still comes back when its range, collection, finish or
        ' type is missing, with those columns DBNull.
        Using myConnection As MySqlConnection = OpenDbConnection()

        Dim verificationCommand As MySqlCommand = New MySqlCommand
        verificationCommand.Connection = myConnection
        With verificationCommand
            .Parameters.Add("@id", MySqlDbType.Int16).Value = product_id

            Dim sSQL As New StringBuilder
            sSQL.Append("SELECT ")
            sSQL.Append("redundant_products.*, ")
            sSQL.Append("redundant_ranges.range_name AS range_name, ")
            sSQL.Append("redundant_collections.collection_name AS collection_name, ")
            sSQL.Append("redundant_collections.id AS collection_id, ")
            sSQL.Append("redundant_finishes.finish_name AS finish_name, ")
            sSQL.Append("redundant_finishes.finish_code AS finish_code, ")
            sSQL.Append("redundant_finishes.r_value AS r_value, ")
            sSQL.Append("redundant_finishes.g_value AS g_value, ")
            sSQL.Append("redundant_finishes.b_value AS b_value, ")
            sSQL.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sSQL.Append("redundant_finish_types.id as finish_type_id, ")
            sSQL.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sSQL.Append("redundant_finish_types.name as finish_type_name ")
            sSQL.Append("FROM redundant_products ")
            sSQL.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            ' The collection is found from the product's range_id through a correlated subquery on
            ' redundant_ranges rather than through the range row joined above. Both routes lead to
            ' the same collection_id.
            sSQL.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) ")
            sSQL.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            sSQL.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            ' The ORDER BY only affects the result when more than one product row has this id.
            sSQL.Append("WHERE redundant_products.id = @id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sSQL.ToString
        End With

        Dim this_dataset As New DataSet

        Dim verificationAdapter As MySqlDataAdapter = New MySqlDataAdapter
        verificationAdapter.SelectCommand = verificationCommand
        verificationAdapter.Fill(this_dataset)

        myConnection.Close()
        myConnection.Dispose()

        Return this_dataset.Tables(0)
        End Using

    End Function

    '************************************************************************************************
    '***
    '************************************************************************************************

End Class
