Imports MySql.Data.MySqlClient
Imports System.Web
Imports Newtonsoft.Json
Imports System.Text
Imports System.Security.Cryptography

Partial Public Class databutler

    ''' <summary>
    ''' Builds the admin retailer list with a display count per retailer, optionally narrowed to the
    ''' logged-in area manager's counties and to exact-match filters, then sorted by the caller's
    ''' clause. order_string is appended as raw text after any HAVING part, so it must be a complete
    ''' ORDER BY clause or empty. Every row of dt_list_filters is read for its filter_column,
    ''' filter_value and instructor_id columns.
    ''' </summary>
    Public Shared Function get_all_index_items_retailer_collection_dt(order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable
        Dim dt As DataTable
        Dim conn As MySqlConnection
        Dim sda As MySqlDataAdapter
        Dim cmd As MySqlCommand
        Dim ds As DataSet
        Dim sb_sql As New StringBuilder

        conn = OpenDbConnection()
        cmd = New MySqlCommand
        With cmd
            .Connection = conn
            ' COUNT(rd.id) counts only matched display rows, because the LEFT JOIN leaves rd.id
            ' NULL for a retailer with no displays. Such a retailer gets display_count 0 and
            ' has_displays 0, and one with three displays gets 3 and 1.
            sb_sql.Append("SELECT r.*, COUNT(rd.id)>0 AS has_displays, COUNT(rd.id) AS display_count ")
            sb_sql.Append("FROM retailers r ")
            sb_sql.Append("LEFT JOIN retailer_displays rd ON r.id = rd.retailer_id ")
            ' A negative active value keeps a row off this list. This includes the -1 rows that
            ' get_expired_unused_retailer_record picks up.
            sb_sql.Append("WHERE r.active>=0 ")

            'asm filter
            If HttpContext.Current.Session(HttpContext.Current.Application("user_type")) = general_tools.user_types.company_admin And HttpContext.Current.Session(HttpContext.Current.Application("user_asm_number")) > 0 Then
                ' The county restriction applies only when the session's user type is
                ' company_admin and its area manager number is above zero. The session keys are
                ' first read from Application values. Any other user sees every retailer, and only
                ' r.location is matched against the mapped counties.
                .Parameters.Add("@user_asm_number", MySqlDbType.Int16).Value = CInt(HttpContext.Current.Session(HttpContext.Current.Application("user_asm_number")))
                sb_sql.Append("AND r.location IN (SELECT asm_mapping.county FROM asm_mapping WHERE asm_mapping.asm_number=@user_asm_number) ")
            End If

            ' Grouping by r.id gives one row per retailer, so the display join does not repeat
            ' retailers.
            sb_sql.Append("GROUP BY r.id ")

            ' The filters go into HAVING rather than WHERE. They are applied after grouping, so
            ' they can test the computed has_displays and display_count as well as retailer
            ' columns. A Nothing table or one with no rows adds no HAVING at all.
            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count <> 0 Then
                    sb_sql.Append(" HAVING")
                    Dim i_filters As Integer = 0
                    For Each drFilter As DataRow In dt_list_filters.Rows
                        i_filters += 1
                        ' A value that looks numeric is bound as Int16 and anything else as a
                        ' string. The parameter name takes the row's instructor_id, so each filter
                        ' row needs its own distinct instructor_id.
                        If IsNumeric(drFilter("filter_value").ToString) Then
                            .Parameters.Add("@filter_value_" & drFilter("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(drFilter("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & drFilter("instructor_id").ToString, MySqlDbType.VarChar).Value = drFilter("filter_value").ToString
                        End If
                        ' Only the second and later conditions get a leading AND. Two rows, with
                        ' instructor_id 1 and 2, give " HAVING has_displays = @filter_value_1 AND
                        ' location = @filter_value_2".
                        If i_filters > 1 Then
                            sb_sql.Append(" AND")
                        End If
                        ' filter_column is written into the SQL as text, not bound. It must name a
                        ' column of the select list or of retailers, or the query fails when it
                        ' runs.
                        sb_sql.Append(" " & drFilter("filter_column").ToString & " = @filter_value_" & drFilter("instructor_id").ToString)
                    Next
                End If
            End If

            ' order_string follows the GROUP BY and HAVING, which is the only place MySQL accepts
            ' an ORDER BY in this statement.
            sb_sql.Append(" " & order_string)
            .CommandText = sb_sql.ToString
        End With

        sda = New MySqlDataAdapter
        sda.SelectCommand = cmd
        ds = New DataSet
        ' The connection is closed in Finally whether or not Fill throws. ds.Tables(0) is read
        ' only after a fill that succeeded.
        Try
            sda.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

        dt = ds.Tables(0)
        Return dt
    End Function

    ''' <summary>
    ''' Returns at most one retailer whose active value is -1 and whose lock_timestamp is more than
    ''' an hour old. The row is chosen by the query alone, with no ORDER BY. A NULL lock_timestamp
    ''' makes the comparison unknown, so such rows never match. The table is empty when nothing
    ''' qualifies.
    ''' </summary>
    Public Shared Function get_expired_unused_retailer_record() As DataTable
        Dim dt As DataTable
        Dim conn As MySqlConnection
        Dim sda As MySqlDataAdapter
        Dim cmd As MySqlCommand
        Dim ds As DataSet

        conn = OpenDbConnection()
        cmd = New MySqlCommand
        cmd.Connection = conn
        With cmd
            ' The cutoff is the web server's local clock minus one hour. At 14:30:00 it is
            ' 13:30:00, so a lock taken at 13:29:59 qualifies and one taken at 13:30:00 does not.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            .CommandText = "SELECT retailers.* FROM retailers WHERE retailers.active =-1 AND retailers.lock_timestamp < @target_timestamp LIMIT 1"
        End With

        sda = New MySqlDataAdapter
        sda.SelectCommand = cmd
        ds = New DataSet
        Try
            sda.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

        dt = ds.Tables(0)
        Return dt
    End Function

    ''' <summary>
    ''' Releases edit locks held by one user by setting lock_user_id to 0 and lock_timestamp to
    ''' NULL. With a timestamp given, only locks taken strictly before it are released, so a lock
    ''' taken at that moment or later survives. Without one, every lock the user holds is cleared.
    ''' </summary>
    Public Shared Sub retailer_unlock_all_session_records(target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        Dim conn As MySqlConnection
        Dim sda As MySqlDataAdapter
        Dim cmd As MySqlCommand
        Dim ds As DataSet

        conn = OpenDbConnection()
        cmd = New MySqlCommand
        With cmd
            .Connection = conn
            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id
            If Not IsNothing(target_lock_timestamp) Then
                ' CDate parses the string with the current culture and throws if it is not a date.
                ' It is then re-formatted to the MySQL datetime text form.
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE retailers SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE retailers SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If
        End With

        ' The UPDATE runs when the adapter's Fill executes the command. No result set comes back,
        ' so the DataSet stays empty and nothing is returned to the caller.
        sda = New MySqlDataAdapter
        sda.SelectCommand = cmd
        ds = New DataSet
        Try
            sda.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads every row of retailers_live, with no filter or ordering. The row order is whatever the
    ''' server returns.
    ''' </summary>
    Public Shared Function get_temp_live_retailers_dt() As DataTable
        Dim dt As DataTable
        Dim conn As MySqlConnection
        Dim sda As MySqlDataAdapter
        Dim cmd As MySqlCommand
        Dim ds As DataSet

        conn = OpenDbConnection()
        cmd = New MySqlCommand
        cmd.Connection = conn
        With cmd
            Dim sb_sql As New StringBuilder
            sb_sql.Append("SELECT * FROM retailers_live")
            .CommandText = sb_sql.ToString
        End With

        sda = New MySqlDataAdapter
        sda.SelectCommand = cmd
        ds = New DataSet
        Try
            sda.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

        dt = ds.Tables(0)
        Return dt
    End Function

    ''' <summary>
    ''' Returns every retailer whose account_number equals the argument, with no limit on rows. The
    ''' Object argument is bound as it is under an Int16 parameter, so the caller must pass
    ''' something that converts to a small integer.
    ''' </summary>
    Public Shared Function get_retailers_by_account_number(current_account_number As Object) As DataTable
        Dim dt As DataTable
        Dim conn As MySqlConnection
        Dim sda As MySqlDataAdapter
        Dim cmd As MySqlCommand
        Dim ds As DataSet

        conn = OpenDbConnection()
        cmd = New MySqlCommand
        cmd.Connection = conn
        With cmd
            ' An account number that matches no retailer gives an empty table, not an error.
            .Parameters.Add("@current_account_number", MySqlDbType.Int16).Value = current_account_number
            .CommandText = "SELECT * FROM retailers WHERE account_number=@current_account_number"
        End With

        sda = New MySqlDataAdapter
        sda.SelectCommand = cmd
        ds = New DataSet
        Try
            sda.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

        dt = ds.Tables(0)
        Return dt
    End Function

    ''' <summary>
    ''' Changes the id of a single retailers row in place. A current_id that matches no row updates
    ''' nothing and raises no error. The Try starts after the command is built, so the connection is
    ''' closed even when the UPDATE fails.
    ''' </summary>
    Public Shared Sub update_retailer_id(current_id As Integer, new_id As Integer)
        Dim conn As MySqlConnection
        Dim cmd As MySqlCommand

        conn = OpenDbConnection()
        cmd = New MySqlCommand
        cmd.Connection = conn
        cmd.Parameters.Add("@current_id", MySqlDbType.Int16).Value = current_id
        cmd.Parameters.Add("@new_id", MySqlDbType.Int16).Value = new_id
        cmd.CommandText = "UPDATE retailers SET id=@new_id WHERE id=@current_id"
        Try
            cmd.ExecuteNonQuery()
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a retailer with its id supplied by the caller rather than generated. The column list
    ''' leaves out sydavia_id, trading_name, image_filename, fifty_percent_displays and the three
    ''' brand flags, so those columns take whatever the table supplies on insert. A missing
    ''' coordinate or a non-date value is stored as NULL, as in update_retailer.
    ''' </summary>
    Public Shared Sub add_retailer_with_id(ByRef this_retailer As retailer)
        Dim conn As MySqlConnection
        Dim sda As MySqlDataAdapter
        Dim cmd As MySqlCommand
        Dim ds As DataSet

        conn = OpenDbConnection()
        ' The Try covers both the insert and the following query, so the connection is closed if
        ' either one fails.
        Try
        With New MySqlCommand
            .Connection = conn
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_retailer.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_retailer.active
            .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_retailer.name
            .Parameters.Add("@account_number", MySqlDbType.Int16).Value = this_retailer.account_number
            .Parameters.Add("@address_1", MySqlDbType.VarChar).Value = this_retailer.address_1
            .Parameters.Add("@address_2", MySqlDbType.VarChar).Value = this_retailer.address_2
            .Parameters.Add("@address_3", MySqlDbType.VarChar).Value = this_retailer.address_3
            .Parameters.Add("@address_4", MySqlDbType.VarChar).Value = this_retailer.address_4
            .Parameters.Add("@postcode", MySqlDbType.VarChar).Value = this_retailer.postcode
            .Parameters.Add("@country", MySqlDbType.VarChar).Value = this_retailer.country
            .Parameters.Add("@email", MySqlDbType.VarChar).Value = this_retailer.email
            .Parameters.Add("@web_address", MySqlDbType.VarChar).Value = this_retailer.web_address
            .Parameters.Add("@telephone", MySqlDbType.VarChar).Value = this_retailer.telephone
            .Parameters.Add("@opening_hours_Mon", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Mon
            .Parameters.Add("@opening_hours_Tue", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Tue
            .Parameters.Add("@opening_hours_Wed", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Wed
            .Parameters.Add("@opening_hours_Thur", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Thur
            .Parameters.Add("@opening_hours_Fri", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Fri
            .Parameters.Add("@opening_hours_Sat", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Sat
            .Parameters.Add("@opening_hours_Sun", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Sun
            .Parameters.Add("@description", MySqlDbType.Text).Value = this_retailer.description
            .Parameters.Add("@sydavia_premium", MySqlDbType.Int16).Value = this_retailer.sydavia_premium
            ' IsNothing guards the coordinates, so a retailer without a geocode is inserted with
            ' NULL latitude and longitude. The searchable queries in this class require both to be
            ' set.
            If Not IsNothing(this_retailer.longitude) Then
                .Parameters.Add("@longitude", MySqlDbType.Decimal).Value = this_retailer.longitude
            Else
                .Parameters.Add("@longitude", MySqlDbType.Decimal).Value = DBNull.Value
            End If
            If Not IsNothing(this_retailer.latitude) Then
                .Parameters.Add("@latitude", MySqlDbType.Decimal).Value = this_retailer.latitude
            Else
                .Parameters.Add("@latitude", MySqlDbType.Decimal).Value = DBNull.Value
            End If
            .Parameters.Add("@location", MySqlDbType.VarChar).Value = this_retailer.location
            .Parameters.Add("@location_city", MySqlDbType.VarChar).Value = this_retailer.location_city
            .Parameters.Add("@cross_system_key", MySqlDbType.VarChar).Value = this_retailer.cross_system_key
            If IsDate(this_retailer.creation_date) Then
                ' creation_date is passed as it is, not re-formatted to a date-only string. Unlike
                ' in update_retailer, its time of day is not cut off before it is written.
                .Parameters.Add("@creation_date", MySqlDbType.DateTime).Value = this_retailer.creation_date
            Else
                .Parameters.Add("@creation_date", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            If IsDate(this_retailer.update_details_timestamp) Then
                .Parameters.Add("@update_details_timestamp", MySqlDbType.Timestamp).Value = CDate(this_retailer.update_details_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@update_details_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
            End If
            .Parameters.Add("@update_details_status", MySqlDbType.Int16).Value = this_retailer.update_details_status
            If IsDate(this_retailer.last_update_timestamp) Then
                .Parameters.Add("@last_update_timestamp", MySqlDbType.Timestamp).Value = CDate(this_retailer.last_update_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@last_update_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
            End If
            .Parameters.Add("@last_update_type", MySqlDbType.Int16).Value = this_retailer.last_update_type
            If IsDate(this_retailer.prospective_date) Then
                ' prospective_date keeps only its date part. A retailer without one is inserted
                ' with NULL, and the prospective queries then skip it.
                .Parameters.Add("@prospective_date", MySqlDbType.Date).Value = CDate(this_retailer.prospective_date).ToString("yyyy-MM-dd")
            Else
                .Parameters.Add("@prospective_date", MySqlDbType.Timestamp).Value = DBNull.Value
            End If
            If IsDate(this_retailer.lock_timestamp) Then
                ' lock_timestamp is passed unformatted as a DateTime, while the other timestamps
                ' are converted to "yyyy-MM-dd HH:mm:ss" text.
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_retailer.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_retailer.lock_user_id
            ' The VALUES list follows the column list one to one. A column added to one list needs
            ' its parameter added to the other in the same position.
            .CommandText = "INSERT INTO retailers (id, active, name, account_number, address_1, address_2, address_3, address_4, postcode, country, email, web_address, telephone, opening_hours_Mon, opening_hours_Tue, opening_hours_Wed, opening_hours_Thur, opening_hours_Fri, opening_hours_Sat, opening_hours_Sun, description, sydavia_premium, longitude, latitude, location, location_city, cross_system_key, creation_date, update_details_timestamp, update_details_status, last_update_timestamp, last_update_type, prospective_date, lock_timestamp, lock_user_id) values (@id, @active, @name, @account_number, @address_1, @address_2, @address_3, @address_4, @postcode, @country, @email, @web_address, @telephone, @opening_hours_Mon, @opening_hours_Tue, @opening_hours_Wed, @opening_hours_Thur, @opening_hours_Fri, @opening_hours_Sat, @opening_hours_Sun, @description, @sydavia_premium, @longitude, @latitude, @location, @location_city, @cross_system_key, @creation_date, @update_details_timestamp, @update_details_status, @last_update_timestamp, @last_update_type, @prospective_date, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()
        End With

        ' LAST_INSERT_ID() is scoped to the connection, so this query must run on conn, the same
        ' connection that ran the insert.
        cmd = New MySqlCommand
        cmd.Connection = conn
        cmd.CommandText = "SELECT LAST_INSERT_ID()"

        sda = New MySqlDataAdapter
        sda.SelectCommand = cmd
        ds = New DataSet
        sda.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns retailers whose account number and postcode both match. The postcode is compared as
    ''' the exact string passed, so different spacing in the stored value will not match.
    ''' </summary>
    Public Shared Function get_retailers_by_account_number_and_postcode(current_account_number As Integer, current_postcode As String) As DataTable
        Dim dt As DataTable
        Dim conn As MySqlConnection
        Dim sda As MySqlDataAdapter
        Dim cmd As MySqlCommand
        Dim ds As DataSet

        conn = OpenDbConnection()
        cmd = New MySqlCommand
        cmd.Connection = conn
        With cmd
            .Parameters.Add("@current_account_number", MySqlDbType.Int16).Value = current_account_number
            .Parameters.Add("@postcode", MySqlDbType.VarChar).Value = current_postcode
            .CommandText = "SELECT * FROM retailers WHERE account_number=@current_account_number AND postcode=@postcode"
        End With

        sda = New MySqlDataAdapter
        sda.SelectCommand = cmd
        ds = New DataSet
        Try
            sda.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

        dt = ds.Tables(0)
        Return dt
    End Function

    ''' <summary>
    ''' Returns the display with the given id, with its product's range, collection, finish and
    ''' finish-type names added. Every join is LEFT, so a display whose product or lookup rows are
    ''' missing still comes back, with those columns NULL. An unknown id gives an empty table.
    ''' </summary>
    Public Shared Function get_retailer_display_by_id(retailer_display_id As Integer) As DataTable
        Dim dt As DataTable
        Dim conn As MySqlConnection
        Dim sda As MySqlDataAdapter
        Dim cmd As MySqlCommand
        Dim ds As DataSet

        conn = OpenDbConnection()
        cmd = New MySqlCommand
        cmd.Connection = conn
        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = retailer_display_id
            Dim sb_sql As New StringBuilder
            sb_sql.Append("SELECT ")
            sb_sql.Append("retailer_displays.*, ")
            sb_sql.Append("products.range_id AS range_id, ")
            sb_sql.Append("ranges.range_name AS range_name, ")
            sb_sql.Append("collections.collection_name AS collection_name, ")
            sb_sql.Append("collections.id AS collection_id, ")
            sb_sql.Append("products.finish_id AS finish_id, ")
            sb_sql.Append("finishes.finish_name AS finish_name,")
            sb_sql.Append("finish_types.id as finish_type_id,")
            sb_sql.Append("finish_types.include_in_name AS include_in_name, ")
            sb_sql.Append("finish_types.name as finish_type_name ")
            sb_sql.Append("FROM retailer_displays ")
            sb_sql.Append("LEFT JOIN products ON retailer_displays.product_id=products.id ")
            sb_sql.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            ' The collection is looked up through a subquery on ranges, keyed by the product's
            ' range_id. The subquery must return at most one row.
            sb_sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb_sql.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sb_sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' The ORDER BY uses the aliases from the select list. The same ordering is shared by
            ' the other display queries below, so their lists sort alike.
            sb_sql.Append("WHERE retailer_displays.id = @id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sb_sql.ToString
        End With

        sda = New MySqlDataAdapter
        sda.SelectCommand = cmd
        ds = New DataSet
        Try
            sda.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

        dt = ds.Tables(0)
        Return dt
    End Function

    ''' <summary>
    ''' Finds the display that links a retailer to a product. If the pair occurs more than once,
    ''' LIMIT 1 keeps only the first row in the name ordering. An empty table means the retailer has
    ''' no display of that product.
    ''' </summary>
    Public Shared Function get_retailer_display_by_retailer_id_product_id(retailer_id As Integer, product_id As Integer) As DataTable
        Dim dt As DataTable
        Dim conn As MySqlConnection
        Dim sda As MySqlDataAdapter
        Dim cmd As MySqlCommand
        Dim ds As DataSet

        conn = OpenDbConnection()
        cmd = New MySqlCommand
        cmd.Connection = conn
        With cmd
            .Parameters.Add("@product_id", MySqlDbType.Int16).Value = product_id
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = retailer_id
            Dim sb_sql As New StringBuilder
            sb_sql.Append("SELECT ")
            sb_sql.Append("retailer_displays.*, ")
            sb_sql.Append("products.range_id AS range_id, ")
            sb_sql.Append("ranges.range_name AS range_name, ")
            sb_sql.Append("collections.collection_name AS collection_name, ")
            sb_sql.Append("collections.id AS collection_id, ")
            sb_sql.Append("products.finish_id AS finish_id, ")
            sb_sql.Append("finishes.finish_name AS finish_name,")
            sb_sql.Append("finish_types.id as finish_type_id,")
            sb_sql.Append("finish_types.include_in_name AS include_in_name, ")
            sb_sql.Append("finish_types.name as finish_type_name ")
            sb_sql.Append("FROM retailer_displays ")
            sb_sql.Append("LEFT JOIN products ON retailer_displays.product_id=products.id ")
            sb_sql.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sb_sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb_sql.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sb_sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' Both conditions are on retailer_displays itself, so the LEFT JOINs never remove the
            ' matching display. They only add its names.
            sb_sql.Append("WHERE retailer_displays.retailer_id = @retailer_id AND retailer_displays.product_id=@product_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC LIMIT 1")
            .CommandText = sb_sql.ToString
        End With

        sda = New MySqlDataAdapter
        sda.SelectCommand = cmd
        ds = New DataSet
        Try
            sda.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

        dt = ds.Tables(0)
        Return dt
    End Function

    ''' <summary>
    ''' Returns a retailer's displays whose collection is mapped to the given product family.
    ''' product_family_collections is LEFT JOINed, but the WHERE test on its product_family_id drops
    ''' rows where it is NULL, so displays with no family mapping are left out.
    ''' </summary>
    Public Shared Function get_active_retailer_displays_by_retailer_id_product_family_id(target_retailer_id As Integer, target_product_family_id As Integer) As DataTable
        Dim dt As DataTable
        Dim conn As MySqlConnection
        Dim sda As MySqlDataAdapter
        Dim cmd As MySqlCommand
        Dim ds As DataSet

        conn = OpenDbConnection()
        cmd = New MySqlCommand
        cmd.Connection = conn
        With cmd
            .Parameters.Add("@target_retailer_id", MySqlDbType.Int16).Value = target_retailer_id
            .Parameters.Add("@target_product_family_id", MySqlDbType.Int16).Value = target_product_family_id
            Dim sb_sql As New StringBuilder
            sb_sql.Append("SELECT ")
            sb_sql.Append("retailer_displays.*, ")
            sb_sql.Append("products.range_id AS range_id, ")
            sb_sql.Append("ranges.range_name AS range_name, ")
            sb_sql.Append("collections.collection_name AS collection_name, ")
            sb_sql.Append("collections.id AS collection_id, ")
            sb_sql.Append("products.finish_id AS finish_id, ")
            sb_sql.Append("finishes.finish_name AS finish_name,")
            sb_sql.Append("finish_types.id as finish_type_id,")
            sb_sql.Append("finish_types.include_in_name AS include_in_name, ")
            sb_sql.Append("finish_types.name as finish_type_name, ")
            sb_sql.Append("product_family_collections.product_family_id AS product_family_id ")
            sb_sql.Append("FROM retailer_displays ")
            sb_sql.Append("LEFT JOIN products ON retailer_displays.product_id=products.id ")
            sb_sql.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sb_sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb_sql.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sb_sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' A collection mapped to several families yields one joined row per mapping. The WHERE
            ' keeps only the row for the target family, so each display appears once for that
            ' family.
            sb_sql.Append("LEFT JOIN product_family_collections ON product_family_collections.collection_id=collections.id ")
            sb_sql.Append("WHERE retailer_displays.retailer_id = @target_retailer_id AND product_family_collections.product_family_id=@target_product_family_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sb_sql.ToString
        End With

        sda = New MySqlDataAdapter
        sda.SelectCommand = cmd
        ds = New DataSet
        Try
            sda.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

        dt = ds.Tables(0)
        Return dt
    End Function

    ''' <summary>
    ''' Returns one row per range among a retailer's displays, optionally limited to the range ids
    ''' in range_id_csv. An empty or whitespace-only string adds no range filter, so every range the
    ''' retailer displays is returned. The argument must not be Nothing, because Trim is called on
    ''' it.
    ''' </summary>
    Public Shared Function get_active_retailer_displays_by_retailer_id_range_id_csv(target_retailer_id As Integer, range_id_csv As String) As DataTable
        Dim dt As DataTable
        Dim conn As MySqlConnection
        Dim sda As MySqlDataAdapter
        Dim cmd As MySqlCommand
        Dim ds As DataSet

        conn = OpenDbConnection()
        cmd = New MySqlCommand
        cmd.Connection = conn
        With cmd
            .Parameters.Add("@target_retailer_id", MySqlDbType.Int16).Value = target_retailer_id
            Dim sb_range As New StringBuilder
            If range_id_csv.Trim.Length <> 0 Then
                ' Each comma-separated entry becomes its own trimmed string parameter, and the
                ' entries are joined with OR. "3, 7" gives "AND (range_id=@range_id_0 OR
                ' range_id=@range_id_1)" bound to "3" and "7". A trailing comma adds an
                ' empty-string entry that is still bound.
                Dim range_ids As String() = range_id_csv.Split(","c)
                sb_range.Append("AND (")
                For i_range As Integer = 0 To range_ids.Length - 1
                    If i_range > 0 Then
                        sb_range.Append(" OR ")
                    End If
                    .Parameters.Add("@range_id_" & i_range.ToString, MySqlDbType.VarChar).Value = range_ids(i_range).Trim
                    sb_range.Append("range_id=@range_id_" & i_range.ToString)
                Next
                sb_range.Append(")")
            End If
            Dim sb_sql As New StringBuilder
            sb_sql.Append("SELECT ")
            sb_sql.Append("retailer_displays.*,")
            sb_sql.Append("products.range_id AS range_id, ")
            sb_sql.Append("ranges.range_name AS range_name, ")
            sb_sql.Append("collections.collection_name AS collection_name, ")
            sb_sql.Append("collections.id AS collection_id, ")
            sb_sql.Append("products.finish_id AS finish_id, ")
            sb_sql.Append("finishes.finish_name AS finish_name,")
            sb_sql.Append("finish_types.id as finish_type_id,")
            sb_sql.Append("finish_types.include_in_name AS include_in_name, ")
            sb_sql.Append("finish_types.name as finish_type_name ")
            sb_sql.Append("FROM retailer_displays ")
            sb_sql.Append("LEFT JOIN products ON retailer_displays.product_id=products.id ")
            sb_sql.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sb_sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb_sql.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sb_sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' The tab separates the retailer condition from the range fragment, which starts with
            ' AND and has no leading space. The fragment ends with a closing parenthesis, and that
            ' is enough to separate it from the GROUP BY that follows directly.
            sb_sql.Append("WHERE retailer_displays.retailer_id = @target_retailer_id " & vbTab)
            sb_sql.Append(sb_range.ToString)
            ' Grouping by range_id collapses all displays in a range to one row. Which display
            ' supplies the remaining columns of that row is not fixed by the query, so per-display
            ' fields such as finish names should not be relied on here.
            sb_sql.Append("GROUP BY range_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC ")
            .CommandText = sb_sql.ToString
        End With

        sda = New MySqlDataAdapter
        sda.SelectCommand = cmd
        ds = New DataSet
        Try
            sda.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

        ' The table is read only after Fill has succeeded and the connection has been closed in
        ' Finally.
        dt = ds.Tables(0)
        Return dt
    End Function

End Class
