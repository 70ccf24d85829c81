Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Math

Imports Newtonsoft.Json


Partial Public Class databutler

    'REDUNDANT RANGES
    Public Shared Function get_active_current_redundant_range_associates_by_range_id(ByVal range_id As Integer) As System.Data.DataTable
        ' The connection opened here is closed and disposed in the Finally below, even when Fill
        ' throws, and the exception still reaches the caller.
        Dim connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand()
        command.Connection = connection

        With command.Parameters
            .Add("@range_id", MySqlDbType.Int16).Value = range_id
        End With

        Dim sql As New StringBuilder
        ' The LEFT JOIN keeps ranges that have no collection row, and collection_name then comes
        ' back NULL. Rows are returned whatever their active value.
        sql.Append("SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges ")
        sql.Append("LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id ")
        sql.Append("WHERE ")
        ' A pair in associated_ranges can be stored either way round, so this subquery and the one
        ' after the OR each collect the partner on one side. For a link stored as (2,11), asking
        ' for range 2 finds 11 here, and asking for 11 finds 2 in the second subquery.
        sql.Append("redundant_ranges.id in (select associated_ranges.range_2_id from associated_ranges where associated_ranges.range_1_id=@range_id) ")
        sql.Append("or ")
        sql.Append("redundant_ranges.id in (select associated_ranges.range_1_id from associated_ranges where associated_ranges.range_2_id=@range_id)")
        command.CommandText = sql.ToString

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = command
        Try
            da.Fill(ds)
        Finally
            connection.Close()
            connection.Dispose()
        End Try
        ' The table is empty if the range has no associates. The connection is already closed at
        ' this point, because the DataTable holds its rows in memory.
        Return ds.Tables(0)
    End Function

    Public Shared Function get_active_current_redundant_range_associates_by_product_id_csv(ByVal product_id_csv As String) As System.Data.DataTable
        Dim connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand()
        With command
            .Connection = connection

            Dim associates_list_sql As New StringBuilder
            Dim product_index As Integer = 0
            ' An empty csv still splits into one empty element, so at least one condition is
            ' always built. Each element is bound as given, without trimming.
            For Each this_product_id As String In product_id_csv.Split(",")
                ' The builder is empty only on the first pass, so " OR " goes between conditions
                ' and never before the first one. The input "4,9" becomes
                ' "products.id=@product_id_0 OR products.id=@product_id_1".
                If associates_list_sql.ToString.Trim.Length <> 0 Then
                    associates_list_sql.Append(" OR ")
                End If
                associates_list_sql.Append("products.id=@product_id_" & product_index)
                ' AddWithValue binds each id as a string. The numbered names keep the parameters
                ' distinct, so the csv can hold any number of ids.
                .Parameters.AddWithValue("@product_id_" & product_index, this_product_id)
                product_index += 1
            Next

            'create the SQL that takes RS and R
            Dim sql As New StringBuilder
            sql.Append("SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges ")
            sql.Append("LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id ")
            sql.Append("WHERE ")
            ' This goes from the given products to their range ids and then to the partners of
            ' those ranges. If products 4 and 9 sit in ranges 2 and 6, and associated_ranges holds
            ' (2,11) and (15,6), the result is ranges 11 and 15.
            sql.Append("redundant_ranges.id in (select associated_ranges.range_2_id from associated_ranges where associated_ranges.range_1_id IN (SELECT products.range_id From products WHERE (" & associates_list_sql.ToString & ")))")
            sql.Append(" OR ")
            ' The same OR text and parameters serve both subqueries, which cover links stored
            ' either way round.
            sql.Append("redundant_ranges.id in (select associated_ranges.range_1_id from associated_ranges where associated_ranges.range_2_id IN (SELECT products.range_id From products WHERE (" & associates_list_sql.ToString & ")))")
            .CommandText = sql.ToString

            Dim ds As New DataSet
            Dim da As New MySqlDataAdapter
            da.SelectCommand = command
            Try
                da.Fill(ds)
            Finally
                connection.Close()
                connection.Dispose()
            End Try
            Return ds.Tables(0)
        End With
    End Function

    ''' <summary>
    ''' The result is always one row, because group_concat is an aggregate with no GROUP BY.
    ''' children_csv holds the distinct ids from range_id_csv that belong to collection_id. It is
    ''' NULL when none match.
    ''' </summary>
    Public Shared Function get_redundant_collection_ranges_csv_by_collection_and_permitted_collections_dt(ByVal collection_id As Integer, ByVal range_id_csv As String) As System.Data.DataTable
        Dim connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand()
        command.Connection = connection

        command.Parameters.Add("@collection_id", MySqlDbType.Int16).Value = collection_id

        Dim sql_range_ors As New StringBuilder
        Dim range_index As Integer = 0
        For Each this_range_id As String In range_id_csv.Split(",")
            ' range_index is 0 only for the first id, so " OR " joins the later ones. The input
            ' "3,8" becomes "redundant_ranges.id=@range_id_0 OR redundant_ranges.id=@range_id_1".
            If range_index > 0 Then
                sql_range_ors.Append(" OR ")
            End If
            sql_range_ors.Append("redundant_ranges.id=@range_id_" & range_index)
            command.Parameters.AddWithValue("@range_id_" & range_index, this_range_id)
            range_index += 1
        Next

        Dim sql As New StringBuilder
        ' group_concat has no ORDER BY here, so the order of ids in the csv is left to the server.
        ' With collection 5 and input "3,8,12", where only 3 and 12 are in collection 5, the
        ' result holds 3 and 12.
        sql.Append("select group_concat(DISTINCT redundant_ranges.id separator ',') as children_csv ")
        sql.Append("from redundant_ranges ")
        sql.Append("where redundant_ranges.collection_id=@collection_id ")
        ' The brackets make the OR'd id list a single condition, so collection_id still applies to
        ' every id.
        sql.Append("AND (" & sql_range_ors.ToString & ")")

        command.CommandText = sql.ToString

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = command
        Try
            da.Fill(ds)
        Finally
            connection.Close()
            connection.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    Public Shared Function get_all_index_items_redundant_range_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As System.Data.DataTable
        Dim connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand()
        With command
            .Connection = connection

            Dim sql As New StringBuilder
            sql.Append("SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges ")
            sql.Append("LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id ")
            ' active >= 0 leaves out the -1 placeholder rows that
            ' get_expired_unused_redundant_range_record looks for. Filter conditions are appended
            ' to this clause.
            sql.Append("WHERE redundant_ranges.active >=0")

            'Manage the filters
            If Not IsNothing(dt_list_filters) Then
                ' " AND" is added only when at least one filter row exists, so an empty table
                ' leaves the base WHERE clause as it is.
                If dt_list_filters.Rows.Count <> 0 Then
                    sql.Append(" AND")
                    Dim filter_count As Integer = 0
                    For Each dr As DataRow In dt_list_filters.Rows
                        filter_count += 1

                        ' Each filter row needs filter_column, filter_value and instructor_id
                        ' columns. A numeric filter_value is bound as an integer and anything else
                        ' as text.
                        If IsNumeric(dr("filter_value").ToString) Then
                            ' instructor_id forms the parameter name, so it must be unique across
                            ' the filter rows. Two rows with the same instructor_id would add the
                            ' same parameter twice.
                            command.Parameters.Add("@filter_value_" & dr("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(dr("filter_value").ToString)
                        Else
                            command.Parameters.Add("@filter_value_" & dr("instructor_id").ToString, MySqlDbType.VarChar).Value = dr("filter_value").ToString
                        End If
                        ' The first condition follows the " AND" added above. Each later one gets
                        ' its own " AND", so all filters must hold together.
                        If filter_count > 1 Then
                            sql.Append(" AND")
                        End If
                        sql.Append(" " & dr("filter_column").ToString & " = @filter_value_" & dr("instructor_id").ToString)
                    Next
                End If
            End If
            ' order_string is appended after the WHERE clause as it is, so it must carry its own
            ' keyword, for example "ORDER BY redundant_ranges.id ASC". An empty string leaves the
            ' rows unsorted.
            sql.Append(" " & order_string)
            .CommandText = sql.ToString
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = command
        Try
            da.Fill(ds)
        Finally
            connection.Close()
            connection.Dispose()
        End Try
        Return ds.Tables(0)
    End Function

    Public Shared Function get_expired_unused_redundant_range_record() As System.Data.DataTable
        Dim connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command.Parameters
            ' Going through the formatted string drops fractional seconds. At 14:30:15.7 the
            ' cutoff becomes 13:30:15.
            .Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
        End With


        Dim sql As String = "SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges " &
                            "LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id " &
                            "WHERE redundant_ranges.active =-1 AND redundant_ranges.lock_timestamp < @target_timestamp LIMIT 1"
        command.CommandText = sql

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = command
        Try
            da.Fill(ds)
        Finally
            connection.Close()
            connection.Dispose()
        End Try
        ' The table holds one row at most, or none if no placeholder has expired.
        Return (ds.Tables(0))
    End Function

    Public Shared Sub redundant_range_unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        'used by handle-session-locked-data.aspx?operator=unlock_all - this sets a lock_user_id to zero (unlocked) if the target user id still owns a lock on that record. To be used at logout so that, once logged out fully, permission to make a full change, for example, is not held for the rest of the lock period
        Dim connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand()
        With command
            .Connection = connection

            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id

            If Not IsNothing(target_lock_timestamp) Then
                ' With a timestamp, only locks this user took before that moment are released.
                ' Given "2024-01-01 10:00:00", a lock from 09:59 is cleared and one from 10:05 is
                ' kept.
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE redundant_ranges SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                ' Without a timestamp, every lock this user holds on redundant_ranges is released,
                ' whatever its age.
                .CommandText = "UPDATE redundant_ranges SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If

        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = command
        Try
            ' Fill sends the UPDATE through the adapter. No result set comes back, so ds is never
            ' read.
            da.Fill(ds)
        Finally
            connection.Close()
            connection.Dispose()
        End Try
    End Sub

    'retailers
    Public Shared Function get_retailer_by_id(ByVal retailer_id As Integer) As System.Data.DataTable
        'meant to fetch a specific retailer by id
        Dim connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand()
        command.Connection = connection

        With command
            ' The lookup is on the primary key, so the ORDER BY has at most one row to sort.
            .Parameters.Add("@id", MySqlDbType.Int16).Value = retailer_id
            .CommandText = "SELECT retailers.* " &
                           "FROM retailers " &
                           "WHERE retailers.id = @id " &
                           "ORDER BY retailers.name ASC"
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = command
        Try
            da.Fill(ds)
        Finally
            connection.Close()
            connection.Dispose()
        End Try
        Return ds.Tables(0)
    End Function
    Public Shared Function get_retailer_by_sydavia_id(ByVal sydavia_id As Long) As System.Data.DataTable
        'meant to fetch a specific retailer by sydavia id
        Dim connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand()
        command.Connection = connection

        With command
            ' sydavia_id is bound as Int64 to match the Long parameter.
            .Parameters.Add("@sydavia_id", MySqlDbType.Int64).Value = sydavia_id
            .CommandText = "SELECT retailers.* " &
                           "FROM retailers " &
                           "WHERE retailers.sydavia_id = @sydavia_id " &
                           "ORDER BY retailers.name ASC"
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = command
        Try
            da.Fill(ds)
        Finally
            connection.Close()
            connection.Dispose()
        End Try
        Return ds.Tables(0)
    End Function
    Public Shared Function get_retailer_by_name(ByVal retailer_name As String) As System.Data.DataTable
        'meant to fetch a specific retailer by name
        Dim connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand()
        command.Connection = connection

        With command
            .Parameters.Add("@retailer_name", MySqlDbType.VarChar).Value = retailer_name
            ' The name must match exactly as the database compares it. Several retailers with the
            ' same name all come back, sorted by name.
            .CommandText = "SELECT retailers.* " &
                           "FROM retailers " &
                           "WHERE retailers.name=@retailer_name " &
                           "ORDER BY retailers.name ASC"
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = command
        Try
            da.Fill(ds)
        Finally
            connection.Close()
            connection.Dispose()
        End Try
        Return ds.Tables(0)
    End Function
    Public Shared Function get_retailer_by_account_number(ByVal account_number As Integer) As System.Data.DataTable
        'meant to fetch a specific retailer by account number
        Dim connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand()
        command.Connection = connection

        With command
            .Parameters.Add("@account_number", MySqlDbType.Int16).Value = account_number
            ' LIMIT 1 returns at most one row, even if several retailers share the account number.
            ' Which one comes back is left to the server, because there is no ORDER BY.
            .CommandText = "SELECT retailers.* " &
                           "FROM retailers " &
                           "WHERE retailers.account_number=@account_number " &
                           "LIMIT 1"
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = command
        Try
            da.Fill(ds)
        Finally
            connection.Close()
            connection.Dispose()
        End Try
        Return ds.Tables(0)
    End Function
    Public Shared Function save_retailer(ByRef this_retailer As retailer) As Integer
        'returns an integer representing the PK of the record in the database (for both edit and update cases)

        If this_retailer.ID = 0 Then
            'this is a new record, so use the add function
            Return add_retailer(this_retailer)
        Else
            'this is an effective update
            update_retailer(this_retailer)
            ' The update path returns the existing ID unchanged. On the insert path the object's
            ' ID is not set here, so the caller must take the new id from the return value.
            Return this_retailer.ID
        End If
    End Function
    Private Shared Function add_retailer(ByRef this_retailer As retailer) As Integer
        Dim connection As MySqlConnection = OpenDbConnection()

        Dim command As New MySqlCommand
        command.Connection = connection

        With command.Parameters
            .Add("@sydavia_id", MySqlDbType.Int64).Value = this_retailer.sydavia_id
            .Add("@active", MySqlDbType.Int16).Value = this_retailer.active
            .Add("@name", MySqlDbType.VarChar).Value = this_retailer.name
            .Add("@trading_name", MySqlDbType.VarChar).Value = this_retailer.trading_name
            .Add("@account_number", MySqlDbType.Int16).Value = this_retailer.account_number
            .Add("@image_filename", MySqlDbType.VarChar).Value = this_retailer.image_filename
            .Add("@address_1", MySqlDbType.VarChar).Value = this_retailer.address_1
            .Add("@address_2", MySqlDbType.VarChar).Value = this_retailer.address_2
            .Add("@address_3", MySqlDbType.VarChar).Value = this_retailer.address_3
            .Add("@address_4", MySqlDbType.VarChar).Value = this_retailer.address_4
            .Add("@postcode", MySqlDbType.VarChar).Value = this_retailer.postcode
            .Add("@country", MySqlDbType.VarChar).Value = this_retailer.country
            .Add("@email", MySqlDbType.VarChar).Value = this_retailer.email
            .Add("@web_address", MySqlDbType.VarChar).Value = this_retailer.web_address
            .Add("@telephone", MySqlDbType.VarChar).Value = this_retailer.telephone
            .Add("@opening_hours_Mon", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Mon
            .Add("@opening_hours_Tue", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Tue
            .Add("@opening_hours_Wed", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Wed
            .Add("@opening_hours_Thur", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Thur
            .Add("@opening_hours_Fri", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Fri
            .Add("@opening_hours_Sat", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Sat
            .Add("@opening_hours_Sun", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Sun
            .Add("@description", MySqlDbType.Text).Value = this_retailer.description
            .Add("@sydavia_premium", MySqlDbType.Int16).Value = this_retailer.sydavia_premium
            .Add("@fifty_percent_displays", MySqlDbType.Int16).Value = this_retailer.fifty_percent_displays
            .Add("@oblavik_retailer", MySqlDbType.Int16).Value = this_retailer.oblavik_retailer
            .Add("@sydavia_retailer", MySqlDbType.Int16).Value = this_retailer.sydavia_retailer
            .Add("@km_retailer", MySqlDbType.Int16).Value = this_retailer.km_retailer

            ' A coordinate that is Nothing is stored as NULL rather than as a value.
            If Not IsNothing(this_retailer.longitude) Then
                .Add("@longitude", MySqlDbType.Decimal).Value = this_retailer.longitude
            Else
                .Add("@longitude", MySqlDbType.Decimal).Value = DBNull.Value
            End If
            If Not IsNothing(this_retailer.latitude) Then
                .Add("@latitude", MySqlDbType.Decimal).Value = this_retailer.latitude
            Else
                .Add("@latitude", MySqlDbType.Decimal).Value = DBNull.Value
            End If

            .Add("@location", MySqlDbType.VarChar).Value = this_retailer.location
            .Add("@location_city", MySqlDbType.VarChar).Value = this_retailer.location_city
            .Add("@cross_system_key", MySqlDbType.VarChar).Value = this_retailer.cross_system_key
            ' Anything IsDate rejects is stored as NULL. A valid creation_date is sent as date
            ' text only, so its time part is dropped, and 2023-05-04 16:20 is stored as
            ' 2023-05-04.
            If IsDate(this_retailer.creation_date) Then
                .Add("@creation_date", MySqlDbType.DateTime).Value = CDate(this_retailer.creation_date).ToString("yyyy-MM-dd")
            Else
                .Add("@creation_date", MySqlDbType.DateTime).Value = DBNull.Value
            End If

            If IsDate(this_retailer.update_details_timestamp) Then
                ' Timestamps are sent as text without fractional seconds, so 09:15:42.9 is stored
                ' as 09:15:42.
                .Add("@update_details_timestamp", MySqlDbType.Timestamp).Value = CDate(this_retailer.update_details_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Add("@update_details_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
            End If

            .Add("@update_details_status", MySqlDbType.Int16).Value = this_retailer.update_details_status

            If IsDate(this_retailer.prospective_date) Then
                .Add("@prospective_date", MySqlDbType.Date).Value = CDate(this_retailer.prospective_date).ToString("yyyy-MM-dd")
            Else
                .Add("@prospective_date", MySqlDbType.Timestamp).Value = DBNull.Value
            End If


            If IsDate(this_retailer.last_update_timestamp) Then
                .Add("@last_update_timestamp", MySqlDbType.Timestamp).Value = CDate(this_retailer.last_update_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Add("@last_update_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
            End If

            .Add("@last_update_type", MySqlDbType.Int16).Value = this_retailer.last_update_type

            ' A lock_timestamp that IsDate rejects is stored as NULL, which leaves the new record
            ' without a lock time.
            If IsDate(this_retailer.lock_timestamp) Then
                .Add("@lock_timestamp", MySqlDbType.Timestamp).Value = CDate(this_retailer.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Add("@lock_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
            End If

            .Add("@lock_user_id", MySqlDbType.Int16).Value = this_retailer.lock_user_id

        End With

        With command
            ' Parameters are matched by name, not by position. The values list follows the same
            ' order as the column list, including prospective_date after last_update_type.
            .CommandText = "INSERT INTO retailers (sydavia_id, active, name, trading_name, account_number, image_filename, address_1, address_2, address_3, address_4, postcode, country, email, web_address, telephone, opening_hours_Mon, opening_hours_Tue, opening_hours_Wed, opening_hours_Thur, opening_hours_Fri, opening_hours_Sat, opening_hours_Sun, description, sydavia_premium, fifty_percent_displays, oblavik_retailer, sydavia_retailer, km_retailer, longitude, latitude, location, location_city, cross_system_key, creation_date, update_details_timestamp, update_details_status, last_update_timestamp, last_update_type, prospective_date, lock_timestamp, lock_user_id) values (@sydavia_id, @active, @name, @trading_name, @account_number, @image_filename, @address_1, @address_2, @address_3, @address_4, @postcode, @country, @email, @web_address, @telephone, @opening_hours_Mon, @opening_hours_Tue, @opening_hours_Wed, @opening_hours_Thur, @opening_hours_Fri, @opening_hours_Sat, @opening_hours_Sun, @description, @sydavia_premium, @fifty_percent_displays, @oblavik_retailer, @sydavia_retailer, @km_retailer, @longitude, @latitude, @location, @location_city, @cross_system_key, @creation_date, @update_details_timestamp, @update_details_status, @last_update_timestamp, @last_update_type, @prospective_date, @lock_timestamp, @lock_user_id)"
            Try
                .ExecuteNonQuery()
            Catch
                connection.Close()
                connection.Dispose()
                Throw
            End Try
        End With

        ' LAST_INSERT_ID is kept per connection, so this SELECT must run on the same connection as
        ' the INSERT and before it is closed. Run on a fresh connection, it would not return the
        ' id of this row.
        Dim new_command As New MySqlCommand
        new_command.Connection = connection
        new_command.CommandText = "SELECT LAST_INSERT_ID()"

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = new_command
        Try
            da.Fill(ds)
        Finally
            connection.Close()
            connection.Dispose()
        End Try

        'now return the last insert id
        Dim new_insert_id As Integer = 0
        ' new_insert_id stays 0 if the SELECT returns no row, so 0 is the value a caller can check
        ' for.
        If ds.Tables(0).Rows.Count = 1 Then
            ' The result column takes its name from the expression itself, so "LAST_INSERT_ID()"
            ' is the key used to read it.
            new_insert_id = CInt(ds.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If

        Return new_insert_id
    End Function

End Class
