Imports MySql.Data.MySqlClient
Partial Public Class databutler

    ''' <summary>
    ''' Returns at most one range unit with active = -1 whose lock is more than an hour old,
    ''' together with its range and collection names. It returns an empty table when none qualifies.
    ''' </summary>
    Public Shared Function get_expired_unused_range_unit_record() As DataTable
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command
            ' The cutoff is one hour before now. Formatting it to whole seconds and parsing it
            ' back drops fractions: at 14:30:15.678 the cutoff becomes 13:30:15.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            Dim final_sql As New System.Text.StringBuilder
            final_sql.Append("SELECT ")
            final_sql.Append("range_units.*, ")
            final_sql.Append("ranges.range_name AS range_name, ")
            final_sql.Append("collections.collection_name AS collection_name ")
            final_sql.Append(" FROM range_units ")
            final_sql.Append("LEFT JOIN ranges on range_units.range_id=ranges.id ")
            ' The collection is found through the unit's range, so this matches collections.id to
            ' the collection_id of the range already joined above. A unit with no range, or a
            ' range with no collection, still comes back with NULL names because both joins are
            ' LEFT joins.
            final_sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_units.range_id) ")
            ' A NULL lock_timestamp never satisfies the < comparison, so unlocked rows are never
            ' picked. LIMIT 1 caps the result at one row per call.
            final_sql.Append("WHERE range_units.active =-1 AND range_units.lock_timestamp < @target_timestamp LIMIT 1")

            .CommandText = final_sql.ToString
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        ' The Using block disposes the connection again when it ends. It also does so when Fill
        ' throws, and in that case these two lines are never reached.
        connection.Close()
        connection.Dispose()

        ' Fill creates the result table even when no rows match, so callers get an empty table
        ' rather than Nothing.
        Return objDataset.Tables(0)
        End Using
    End Function


    ''' <summary>
    ''' Returns zero or one row, because the filter is the primary id. The ORDER BY has no effect on
    ''' a single match.
    ''' </summary>
    Public Shared Function get_redundant_coll_by_id(ByVal coll_id As Integer) As DataTable
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = coll_id

            .CommandText = "SELECT redundant_collections.* FROM redundant_collections WHERE redundant_collections.id = @id ORDER BY redundant_collections.collection_name ASC"
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()

        Return objDataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Inserts the collection if no row has its ID, otherwise overwrites every stored column with
    ''' the object's values. It returns the ID it was given, because no generated key is read back.
    ''' </summary>
    Public Shared Function save_redundant_coll(ByRef this_redundant_coll As redundant_coll) As Integer
        Using conn As MySqlConnection = OpenDbConnection()

        Dim returned_dataset As DataSet = New DataSet
        Dim da As MySqlDataAdapter = New MySqlDataAdapter
        Dim command As MySqlCommand = New MySqlCommand
        ' Every parameter is added once, before any SQL is set. The count query, the INSERT and
        ' the UPDATE below all reuse this same parameter set.
        With command
            .Connection = conn
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_redundant_coll.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_redundant_coll.active
            .Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_redundant_coll.public_item
            .Parameters.Add("@live", MySqlDbType.Int16).Value = this_redundant_coll.live
            .Parameters.Add("@redundant_status", MySqlDbType.Int16).Value = this_redundant_coll.redundant_status

            ' Any value IsDate accepts is normalised to a whole-second string. Anything else, such
            ' as an empty string, is stored as NULL.
            If IsDate(this_redundant_coll.redundant_timestamp) = True Then
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = CDate(this_redundant_coll.redundant_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = System.DBNull.Value
            End If

            .Parameters.Add("@collection_name", MySqlDbType.VarChar).Value = this_redundant_coll.collection_name
            .Parameters.Add("@collection_full_name", MySqlDbType.VarChar).Value = this_redundant_coll.collection_full_name
            .Parameters.Add("@description", MySqlDbType.Text).Value = this_redundant_coll.description
            .Parameters.Add("@image_filename", MySqlDbType.Text).Value = this_redundant_coll.image_filename

            .Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_redundant_coll.display_order
            .Parameters.Add("@display_on_sydavia_site", MySqlDbType.Int16).Value = this_redundant_coll.display_on_sydavia_site

            .Parameters.Add("@display_on_oblavik_site", MySqlDbType.Int16).Value = this_redundant_coll.display_on_oblavik_site
            .Parameters.Add("@display_in_caption", MySqlDbType.Int16).Value = this_redundant_coll.display_in_caption

            ' Unlike redundant_timestamp above, a valid lock_timestamp is passed through without
            ' reformatting. A non-date value is stored as NULL, which the expired-record and
            ' unlock queries treat as unlocked.
            If IsDate(this_redundant_coll.lock_timestamp) = True Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_redundant_coll.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = System.DBNull.Value
            End If

            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_redundant_coll.lock_user_id

            .CommandText = "SELECT count(*) AS duplicate_count FROM redundant_collections WHERE id=@id"
        End With

        da.SelectCommand = command
        da.Fill(returned_dataset)

        ' A count of 0 means the ID is new, so the row is inserted with that explicit ID. Any
        ' other count leads to the UPDATE branch.
        If returned_dataset.Tables(0).Rows(0).Item("duplicate_count") = 0 Then
            command.CommandText = "INSERT INTO redundant_collections (id, active, public_item, live, redundant_status, redundant_timestamp, collection_name, collection_full_name, description, image_filename, display_order, display_on_sydavia_site, display_on_oblavik_site, display_in_caption, lock_timestamp, lock_user_id) " &
                                                   "values (@id, @active, @public_item, @live, @redundant_status, @redundant_timestamp, @collection_name, @collection_full_name, @description, @image_filename, @display_order, @display_on_sydavia_site, @display_on_oblavik_site, @display_in_caption, @lock_timestamp, @lock_user_id)"
            command.ExecuteNonQuery()
        Else
            ' Setting id=@id rewrites the key with the value it already has, because the WHERE
            ' clause matches on the same parameter.
            command.CommandText = "UPDATE redundant_collections SET id=@id, active=@active, public_item=@public_item, live=@live, redundant_status=@redundant_status, redundant_timestamp=@redundant_timestamp, collection_name=@collection_name, collection_full_name=@collection_full_name, description=@description, image_filename=@image_filename, display_order=@display_order, display_on_sydavia_site=@display_on_sydavia_site, display_on_oblavik_site=@display_on_oblavik_site, display_in_caption=@display_in_caption, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            command.ExecuteNonQuery()
        End If

        conn.Close()
        conn.Dispose()

        Return this_redundant_coll.ID
        End Using
    End Function

    ''' <summary>
    ''' Returns a one-row table whose duplicate_count is the number of other collections with this
    ''' name. For example, if "Oak" exists on ids 3 and 7, passing existing_id 3 gives 1. An id that
    ''' is not in the table counts every row with the name.
    ''' </summary>
    Public Shared Function redundant_collection_name_duplicate_count(ByVal collection_name As String, ByVal existing_id As Integer) As DataTable
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command
            .Parameters.Add("@collection_name", MySqlDbType.VarChar).Value = collection_name
            .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id

            .CommandText = "SELECT count(*) AS duplicate_count FROM redundant_collections WHERE redundant_collections.collection_name=@collection_name AND redundant_collections.id<>@existing_id"
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()

        Return objDataset.Tables(0)
        End Using
    End Function


    ''' <summary>
    ''' active &gt;= 0 leaves out the active = -1 rows, which only the expired-record queries
    ''' return.
    ''' </summary>
    Public Shared Function get_all_index_items_redundant_coll_collection() As DataTable
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command
            .CommandText = "SELECT * FROM redundant_collections WHERE redundant_collections.active >=0 ORDER BY redundant_collections.collection_name ASC"
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()

        Return objDataset.Tables(0)
        End Using
    End Function

    Public Shared Function get_available_library_permission_redundant_collections_by_retailer(ByVal retailer_id As Integer) As DataTable
        'This function returns a list of redundant collections the retailer doesn't already have library permissions for - it is used in the create new library_permission dialogue
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = retailer_id

            Dim final_sql As New System.Text.StringBuilder
            final_sql.Append("SELECT redundant_collections.* FROM redundant_collections WHERE ")
            final_sql.Append("redundant_collections.active >=0 AND ")
            ' NOT IN follows SQL null rules. A NULL collection_id among this retailer's
            ' permissions makes the test unknown for every collection, and the result is then
            ' empty.
            final_sql.Append("(redundant_collections.id NOT IN (SELECT library_permissions.collection_id FROM library_permissions WHERE library_permissions.retailer_id = @retailer_id)) ORDER BY redundant_collections.collection_name ASC")
            .CommandText = final_sql.ToString
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()

        Return objDataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Only active = 1 qualifies here, so rows with active 0 that the index lists include are left
    ''' out.
    ''' </summary>
    Public Shared Function get_active_redundant_coll_collections() As DataTable
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command
            .CommandText = "SELECT * FROM redundant_collections WHERE redundant_collections.active=1 ORDER BY redundant_collections.collection_name ASC"
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()

        Return objDataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Requires active = 1 and one site's display flag set to 1. Rows are sorted by display_order
    ''' first, then by full name within equal orders.
    ''' </summary>
    Public Shared Function get_active_redundant_coll_collections_for_website() As DataTable
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command
            .CommandText = "SELECT * FROM redundant_collections WHERE redundant_collections.active=1 AND redundant_collections.display_on_sydavia_site=1 ORDER BY redundant_collections.display_order ASC, redundant_collections.collection_full_name ASC"
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()

        Return objDataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Lists collections with their product family, optionally narrowed by filter rows. Each filter
    ''' row needs filter_column, filter_value and instructor_id columns.
    ''' </summary>
    Public Shared Function get_all_index_items_redundant_coll_collection_dt(ByVal order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        With command
            .Connection = connection

            Dim final_sql As New System.Text.StringBuilder
            ' These are inner joins, so a collection with no product family link is omitted. A
            ' collection linked to several families appears once per family.
            final_sql.Append("SELECT redundant_collections.*, redundant_product_family_collections.product_family_id as product_family_id, product_families.name as product_family_name FROM redundant_collections ")
            final_sql.Append("join redundant_product_family_collections on redundant_product_family_collections.collection_id = redundant_collections.id ")
            final_sql.Append("join product_families on product_families.id = redundant_product_family_collections.product_family_id ")

            final_sql.Append("WHERE redundant_collections.active >=0")
            ' With Nothing or an empty filter table, only the active >= 0 condition applies.
            If IsNothing(dt_list_filters) = False Then
                If dt_list_filters.Rows.Count <> 0 Then
                    final_sql.Append(" AND")
                    Dim row_count As Integer = 0

                    ' For rows (live, "1", instructor_id 4) and (collection_name, "Oak", 9), the
                    ' clause becomes "active >=0 AND live = @filter_value_4 AND collection_name =
                    ' @filter_value_9". The leading AND comes from above, and each later row adds
                    ' its own.
                    For Each row As DataRow In dt_list_filters.Rows
                        row_count = row_count + 1

                        ' A numeric value is bound as an integer. CInt rounds half to even, so
                        ' "12.5" binds as 12 and "13.5" as 14. Any other value is bound as text.
                        If IsNumeric(row.Item("filter_value").ToString) Then
                            .Parameters.Add("@filter_value_" & row.Item("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(row.Item("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & row.Item("instructor_id").ToString, MySqlDbType.VarChar).Value = row.Item("filter_value").ToString
                        End If

                        If row_count > 1 Then
                            final_sql.Append(" AND")
                        End If

                        final_sql.Append(" " & row.Item("filter_column").ToString & " = @filter_value_" & row.Item("instructor_id").ToString)
                    Next
                End If
            End If

            ' order_string is appended after a space, so the caller passes the whole clause, such
            ' as an ORDER BY. An empty string leaves the rows unordered.
            final_sql.Append(" " & order_string)

            .CommandText = final_sql.ToString
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()

        Return objDataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Same stale-record rule as get_expired_unused_range_unit_record: at most one active = -1
    ''' collection whose lock is older than one hour.
    ''' </summary>
    Public Shared Function get_expired_unused_redundant_coll_record() As DataTable
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command
            ' The cutoff is truncated to whole seconds, the same way as in the range-unit query.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            .CommandText = "SELECT redundant_collections.* FROM redundant_collections WHERE redundant_collections.active =-1 AND redundant_collections.lock_timestamp < @target_timestamp LIMIT 1"
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()

        Return objDataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Releases locks held by one user by writing lock_user_id 0 and a NULL timestamp.
    ''' </summary>
    Public Shared Sub redundant_collection_unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        With command
            .Connection = connection
            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id

            ' With a timestamp, only that user's locks older than it are released. For example,
            ' "2:00 PM" leaves a lock taken at 2:05 PM in place. Without one, all of the user's
            ' locks are released.
            If Not IsNothing(target_lock_timestamp) Then
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE redundant_collections SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE redundant_collections SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        ' Fill runs the UPDATE, and nothing is read from the dataset afterwards.
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()
        End Using
    End Sub


    ''' <summary>
    ''' Returns each collection whose id appears as collection_id in at least one redundant_ranges
    ''' row. GROUP BY reduces the subquery to distinct ids. No active filter or ordering is applied.
    ''' </summary>
    Public Shared Function get_active_redundant_coll_collections_linked_to_redundant_ranges() As DataTable
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command

            Dim final_sql As New System.Text.StringBuilder
            final_sql.Append("SELECT redundant_collections.* FROM redundant_collections WHERE redundant_collections.id IN")
            final_sql.Append("(")
            final_sql.Append("SELECT redundant_ranges.collection_id FROM redundant_ranges GROUP BY redundant_ranges.collection_id")
            final_sql.Append(")")

            .CommandText = final_sql.ToString

        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()

        Return objDataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' The LEFT JOIN keeps a finish whose finish_type_id matches no type, with NULL
    ''' finish_type_name and include_in_name.
    ''' </summary>
    Public Shared Function get_redundant_finish_by_id(ByVal finish_id As Integer) As DataTable
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = finish_id

            .CommandText = "SELECT redundant_finishes.*, redundant_finish_types.name AS finish_type_name, redundant_finish_types.include_in_name AS include_in_name FROM redundant_finishes LEFT JOIN redundant_finish_types ON redundant_finishes.finish_type_id=redundant_finish_types.id WHERE redundant_finishes.id = @id ORDER BY redundant_finishes.finish_name ASC"
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()

        Return objDataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Same pattern as save_redundant_coll. A count by ID chooses INSERT or UPDATE, and the ID
    ''' passed in is returned unchanged.
    ''' </summary>
    Public Shared Function save_redundant_finish(ByRef this_redundant_finish As redundant_finish) As Integer
        Using conn As MySqlConnection = OpenDbConnection()

        Dim returned_dataset As DataSet = New DataSet
        Dim da As MySqlDataAdapter = New MySqlDataAdapter
        Dim command As MySqlCommand = New MySqlCommand
        With command
            .Connection = conn
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_redundant_finish.ID
            .Parameters.Add("@redundant_status", MySqlDbType.Int16).Value = this_redundant_finish.redundant_status

            ' Values IsDate accepts are stored as whole-second strings. Anything else is stored as
            ' NULL.
            If IsDate(this_redundant_finish.redundant_timestamp) = True Then
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = CDate(this_redundant_finish.redundant_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = System.DBNull.Value
            End If
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_redundant_finish.active
            .Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_redundant_finish.public_item
            .Parameters.Add("@live", MySqlDbType.Int16).Value = this_redundant_finish.live
            .Parameters.Add("@finish_name", MySqlDbType.VarChar).Value = this_redundant_finish.finish_name
            .Parameters.Add("@finish_code", MySqlDbType.VarChar).Value = this_redundant_finish.finish_code
            .Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = this_redundant_finish.finish_type_id
            .Parameters.Add("@SEO_phrase", MySqlDbType.VarChar).Value = this_redundant_finish.SEO_phrase
            .Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_redundant_finish.image_filename

            ' Each of the seven single-letter value fields is bound only when IsNumeric accepts
            ' it. "0" stores 0, while an empty string or text stores NULL.
            If IsNumeric(this_redundant_finish.r_value) Then
                .Parameters.Add("@r_value", MySqlDbType.Int16).Value = this_redundant_finish.r_value
            Else
                .Parameters.Add("@r_value", MySqlDbType.Int16).Value = System.DBNull.Value
            End If
            If IsNumeric(this_redundant_finish.g_value) Then
                .Parameters.Add("@g_value", MySqlDbType.Int16).Value = this_redundant_finish.g_value
            Else
                .Parameters.Add("@g_value", MySqlDbType.Int16).Value = System.DBNull.Value
            End If
            If IsNumeric(this_redundant_finish.b_value) Then
                .Parameters.Add("@b_value", MySqlDbType.Int16).Value = this_redundant_finish.b_value
            Else
                .Parameters.Add("@b_value", MySqlDbType.Int16).Value = System.DBNull.Value
            End If
            If IsNumeric(this_redundant_finish.c_value) Then
                .Parameters.Add("@c_value", MySqlDbType.Int16).Value = this_redundant_finish.c_value
            Else
                .Parameters.Add("@c_value", MySqlDbType.Int16).Value = System.DBNull.Value
            End If
            If IsNumeric(this_redundant_finish.m_value) Then
                .Parameters.Add("@m_value", MySqlDbType.Int16).Value = this_redundant_finish.m_value
            Else
                .Parameters.Add("@m_value", MySqlDbType.Int16).Value = System.DBNull.Value
            End If
            If IsNumeric(this_redundant_finish.y_value) Then
                .Parameters.Add("@y_value", MySqlDbType.Int16).Value = this_redundant_finish.y_value
            Else
                .Parameters.Add("@y_value", MySqlDbType.Int16).Value = System.DBNull.Value
            End If
            If IsNumeric(this_redundant_finish.k_value) Then
                .Parameters.Add("@k_value", MySqlDbType.Int16).Value = this_redundant_finish.k_value
            Else
                .Parameters.Add("@k_value", MySqlDbType.Int16).Value = System.DBNull.Value
            End If

            .Parameters.Add("@display_on_tab", MySqlDbType.Int16).Value = this_redundant_finish.display_on_tab

            ' A valid lock_timestamp is passed as it is, without reformatting; a non-date value
            ' becomes NULL.
            If IsDate(this_redundant_finish.lock_timestamp) = True Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_redundant_finish.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = System.DBNull.Value
            End If

            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_redundant_finish.lock_user_id

            .CommandText = "SELECT count(*) AS duplicate_count FROM redundant_finishes WHERE id=@id"
        End With

        da.SelectCommand = command
        da.Fill(returned_dataset)

        ' A count of 0 means no finish has this ID, so it is inserted with the caller's ID.
        ' Otherwise the existing row is overwritten with every field of the object.
        If returned_dataset.Tables(0).Rows(0).Item("duplicate_count") = 0 Then
            command.CommandText = "INSERT INTO redundant_finishes (id, redundant_status, redundant_timestamp, active, public_item, live, finish_name, finish_code, finish_type_id, SEO_phrase, image_filename, r_value, g_value, b_value, c_value, m_value, y_value, k_value, display_on_tab, lock_timestamp, lock_user_id) " &
                                                     "values (@id, @redundant_status, @redundant_timestamp, @active, @public_item, @live, @finish_name, @finish_code, @finish_type_id, @SEO_phrase, @image_filename, @r_value, @g_value, @b_value, @c_value, @m_value, @y_value, @k_value, @display_on_tab, @lock_timestamp, @lock_user_id)"
            command.ExecuteNonQuery()
        Else
            command.CommandText = "UPDATE redundant_finishes SET id=@id, redundant_status=@redundant_status, redundant_timestamp=@redundant_timestamp, active=@active, public_item=@public_item, live=@live, finish_name=@finish_name, finish_code=@finish_code, finish_type_id=@finish_type_id, SEO_phrase=@SEO_phrase, image_filename=@image_filename, r_value=@r_value, g_value=@g_value, b_value=@b_value, c_value=@c_value, m_value=@m_value, y_value=@y_value, k_value=@k_value, display_on_tab=@display_on_tab, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            command.ExecuteNonQuery()
        End If


        conn.Close()
        conn.Dispose()

        Return this_redundant_finish.ID
        End Using
    End Function


    ''' <summary>
    ''' Returns all finishes with active &gt;= 0, each with its type name and include_in_name from a
    ''' LEFT JOIN. No ORDER BY is applied, so row order is whatever the server returns.
    ''' </summary>
    Public Shared Function get_all_index_items_redundant_finish_collection() As DataTable
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command
            .CommandText = "SELECT redundant_finishes.*, redundant_finish_types.name AS finish_type_name, redundant_finish_types.include_in_name AS include_in_name FROM redundant_finishes LEFT JOIN redundant_finish_types ON redundant_finishes.finish_type_id=redundant_finish_types.id WHERE redundant_finishes.active >=0"
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()

        Return objDataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Lists finishes not yet used by any product in the range, so a new product can take one. The
    ''' OR branch also returns the finish with id current_product_finish_id even when a product in
    ''' the range already uses it, so the finish already assigned stays in the list.
    ''' </summary>
    Public Shared Function get_available_redundant_finishes_including_current_finish(ByVal range_id As Integer, ByVal current_product_finish_id As Integer) As DataTable
        Using connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            .Parameters.Add("@current_product_finish_id", MySqlDbType.Int16).Value = current_product_finish_id

            .CommandText = "SELECT redundant_finishes.*, redundant_finish_types.name AS finish_type_name, redundant_finish_types.include_in_name AS include_in_name FROM redundant_finishes LEFT JOIN redundant_finish_types ON redundant_finishes.finish_type_id=redundant_finish_types.id WHERE redundant_finishes.active >=0 AND (redundant_finishes.id NOT IN (SELECT products.finish_id FROM products WHERE products.range_id = @range_id)) OR (redundant_finishes.id = @current_product_finish_id)"
        End With

        Dim objDataset As New DataSet
        Dim objAdapter As New MySqlDataAdapter
        objAdapter.SelectCommand = command
        objAdapter.Fill(objDataset)
        connection.Close()
        connection.Dispose()

        Return objDataset.Tables(0)
        End Using
    End Function


End Class
