' Reads and writes the MySQL retailers table for the partial databutler class. Each method opens
' its own connection through OpenDbConnection, binds its values as named, typed parameters, runs
' one statement and closes the connection before returning, so no method shares state with another
' or depends on call order. Queries fill a DataSet and return its first table; writes call
' ExecuteNonQuery and return nothing. The website searches build a brand filter at run time and
' splice it into a fixed query that joins retailers to their displays, products, ranges and
' product family collections, counting displays per retailer. The prospective queries pick rows by
' brand flag values together with prospective_date.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json.JsonConvert
Imports Newtonsoft.Json
Imports System.Web.HttpContext
Imports System.Text
Imports System.Web
Imports System.Web.Script.Serialization
Partial Public Class databutler


    ' Retailers - Classes

    Private Shared Sub update_retailer(ByRef this_retailer As retailer)
        ' The connection is opened before the Try, and the Finally below closes it whether
        ' parameter binding or the UPDATE succeeds or throws.
        Dim con As MySqlConnection = OpenDbConnection()
        Dim sql_cmd As New MySqlCommand
        sql_cmd.Connection = con
        'Setup the SQL command parameters on a sql command        
        Try
        ' Parameters are matched by name, so the order they are added need not follow the UPDATE
        ' text, but every name in that text needs exactly one parameter. An ID that matches no row
        ' updates nothing and raises no error.
        sql_cmd.Parameters.Add("@id", MySqlDbType.Int16).Value = this_retailer.ID
        sql_cmd.Parameters.Add("@sydavia_id", MySqlDbType.Int64).Value = this_retailer.sydavia_id
        sql_cmd.Parameters.Add("@active", MySqlDbType.Int16).Value = this_retailer.active
        sql_cmd.Parameters.Add("@name", MySqlDbType.VarChar).Value = this_retailer.name
        sql_cmd.Parameters.Add("@trading_name", MySqlDbType.VarChar).Value = this_retailer.trading_name
        sql_cmd.Parameters.Add("@account_number", MySqlDbType.Int16).Value = this_retailer.account_number
        sql_cmd.Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_retailer.image_filename
        sql_cmd.Parameters.Add("@address_1", MySqlDbType.VarChar).Value = this_retailer.address_1
        sql_cmd.Parameters.Add("@address_2", MySqlDbType.VarChar).Value = this_retailer.address_2
        sql_cmd.Parameters.Add("@address_3", MySqlDbType.VarChar).Value = this_retailer.address_3
        sql_cmd.Parameters.Add("@address_4", MySqlDbType.VarChar).Value = this_retailer.address_4
        sql_cmd.Parameters.Add("@postcode", MySqlDbType.VarChar).Value = this_retailer.postcode
        sql_cmd.Parameters.Add("@country", MySqlDbType.VarChar).Value = this_retailer.country
        sql_cmd.Parameters.Add("@email", MySqlDbType.VarChar).Value = this_retailer.email
        sql_cmd.Parameters.Add("@web_address", MySqlDbType.VarChar).Value = this_retailer.web_address
        sql_cmd.Parameters.Add("@telephone", MySqlDbType.VarChar).Value = this_retailer.telephone
        sql_cmd.Parameters.Add("@opening_hours_Mon", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Mon
        sql_cmd.Parameters.Add("@opening_hours_Tue", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Tue
        sql_cmd.Parameters.Add("@opening_hours_Wed", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Wed
        sql_cmd.Parameters.Add("@opening_hours_Thur", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Thur
        sql_cmd.Parameters.Add("@opening_hours_Fri", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Fri
        sql_cmd.Parameters.Add("@opening_hours_Sat", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Sat
        sql_cmd.Parameters.Add("@opening_hours_Sun", MySqlDbType.VarChar).Value = this_retailer.opening_hours_Sun
        sql_cmd.Parameters.Add("@description", MySqlDbType.Text).Value = this_retailer.description
        sql_cmd.Parameters.Add("@sydavia_premium", MySqlDbType.Int16).Value = this_retailer.sydavia_premium
        sql_cmd.Parameters.Add("@fifty_percent_displays", MySqlDbType.Int16).Value = this_retailer.fifty_percent_displays
        sql_cmd.Parameters.Add("@oblavik_retailer", MySqlDbType.Int16).Value = this_retailer.oblavik_retailer
        sql_cmd.Parameters.Add("@sydavia_retailer", MySqlDbType.Int16).Value = this_retailer.sydavia_retailer
        sql_cmd.Parameters.Add("@km_retailer", MySqlDbType.Int16).Value = this_retailer.km_retailer
        ' A retailer with no longitude or latitude gets DBNull, so the column becomes SQL NULL.
        ' The searches below require both coordinates to be non-NULL, so such a retailer drops out
        ' of them.
        If Not IsNothing(this_retailer.longitude) Then
            sql_cmd.Parameters.Add("@longitude", MySqlDbType.Decimal).Value = this_retailer.longitude
        Else
            sql_cmd.Parameters.Add("@longitude", MySqlDbType.Decimal).Value = DBNull.Value
        End If
        If Not IsNothing(this_retailer.latitude) Then
            sql_cmd.Parameters.Add("@latitude", MySqlDbType.Decimal).Value = this_retailer.latitude
        Else
            sql_cmd.Parameters.Add("@latitude", MySqlDbType.Decimal).Value = DBNull.Value
        End If
        sql_cmd.Parameters.Add("@location", MySqlDbType.VarChar).Value = this_retailer.location
        sql_cmd.Parameters.Add("@location_city", MySqlDbType.VarChar).Value = this_retailer.location_city
        sql_cmd.Parameters.Add("@cross_system_key", MySqlDbType.VarChar).Value = this_retailer.cross_system_key
        ' Values that IsDate accepts are parsed with CDate and sent as text. creation_date keeps
        ' only the yyyy-MM-dd part, so any time of day is lost. Values that IsDate rejects,
        ' including Nothing, are written as NULL.
        If IsDate(this_retailer.creation_date) Then
            sql_cmd.Parameters.Add("@creation_date", MySqlDbType.DateTime).Value = CDate(this_retailer.creation_date).ToString("yyyy-MM-dd")
        Else
            sql_cmd.Parameters.Add("@creation_date", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        ' Timestamps keep the time as HH:mm:ss on a 24-hour clock, so an afternoon time keeps its
        ' hour, for example 14 rather than 02.
        If IsDate(this_retailer.update_details_timestamp) Then
            sql_cmd.Parameters.Add("@update_details_timestamp", MySqlDbType.Timestamp).Value = CDate(this_retailer.update_details_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            sql_cmd.Parameters.Add("@update_details_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
        End If
        sql_cmd.Parameters.Add("@update_details_status", MySqlDbType.Int16).Value = this_retailer.update_details_status
        ' A NULL prospective_date hides the row from both prospective queries at the end of this
        ' class, since each of them requires prospective_date IS NOT NULL.
        If IsDate(this_retailer.prospective_date) Then
            sql_cmd.Parameters.Add("@prospective_date", MySqlDbType.Date).Value = CDate(this_retailer.prospective_date).ToString("yyyy-MM-dd")
        Else
            sql_cmd.Parameters.Add("@prospective_date", MySqlDbType.Timestamp).Value = DBNull.Value
        End If
        If IsDate(this_retailer.last_update_timestamp) Then
            sql_cmd.Parameters.Add("@last_update_timestamp", MySqlDbType.Timestamp).Value = CDate(this_retailer.last_update_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            sql_cmd.Parameters.Add("@last_update_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
        End If
        sql_cmd.Parameters.Add("@last_update_type", MySqlDbType.Int16).Value = this_retailer.last_update_type
        If IsDate(this_retailer.lock_timestamp) Then
            sql_cmd.Parameters.Add("@lock_timestamp", MySqlDbType.Timestamp).Value = CDate(this_retailer.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            sql_cmd.Parameters.Add("@lock_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
        End If
        sql_cmd.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_retailer.lock_user_id
        'Define the SQL command to execute
        sql_cmd.CommandText = "UPDATE retailers SET sydavia_id=@sydavia_id, active=@active, name=@name, trading_name=@trading_name, account_number=@account_number, image_filename=@image_filename, address_1=@address_1, address_2=@address_2, address_3=@address_3, address_4=@address_4, postcode=@postcode, country=@country, email=@email, web_address=@web_address, telephone=@telephone, opening_hours_Mon=@opening_hours_Mon, opening_hours_Tue=@opening_hours_Tue, opening_hours_Wed=@opening_hours_Wed, opening_hours_Thur=@opening_hours_Thur, opening_hours_Fri=@opening_hours_Fri, opening_hours_Sat=@opening_hours_Sat, opening_hours_Sun=@opening_hours_Sun, description=@description, sydavia_premium=@sydavia_premium, fifty_percent_displays=@fifty_percent_displays, oblavik_retailer=@oblavik_retailer, sydavia_retailer=@sydavia_retailer, km_retailer=@km_retailer, longitude=@longitude, latitude=@latitude, location=@location, location_city=@location_city, cross_system_key=@cross_system_key, creation_date=@creation_date, update_details_timestamp=@update_details_timestamp, update_details_status=@update_details_status, last_update_timestamp=@last_update_timestamp, last_update_type=@last_update_type, prospective_date=@prospective_date, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
        'Execute the command
        sql_cmd.ExecuteNonQuery()
        sql_cmd = Nothing
        Finally
        ' This runs on success and on failure alike. Any exception from binding or executing still
        ' reaches the caller after the connection is disposed.
        con.Close()
        con.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns a one-row table whose duplicate_count column counts other rows carrying the same
    ''' name. Excluding existing_id lets a retailer being edited keep its own name. For example,
    ''' with name A on ids 3 and 7, calling with A and 3 gives 1. An id that no row has counts every
    ''' row with that name.
    ''' </summary>
    Public Shared Function retailer_name_duplicate_count(ByVal retailer_name As String, ByVal existing_id As Integer) As DataTable
        Using con As MySqlConnection = OpenDbConnection()
        Dim sql_cmd As New MySqlCommand
        sql_cmd.Connection = con
        With sql_cmd
            .Parameters.Add("@name", MySqlDbType.VarChar).Value = retailer_name
            .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id
            .CommandText = "SELECT count(*) AS duplicate_count FROM retailers WHERE name=@name AND id<>@existing_id"
        End With
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        da.SelectCommand = sql_cmd
        da.Fill(ds)
        ' Fill has already copied the rows into the DataSet, so the returned DataTable stays
        ' readable after the connection closes. The Using block disposes the connection again at
        ' its end.
        con.Close()
        con.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Lists rows whose active value is zero or more, in name order, so negative active values are
    ''' left out.
    ''' </summary>
    Public Shared Function get_all_index_items_retailer_collection() As DataTable
        Using con As MySqlConnection = OpenDbConnection()
        Dim sql_cmd As New MySqlCommand
        sql_cmd.Connection = con
        sql_cmd.CommandText = "SELECT * FROM retailers WHERE active >=0 ORDER BY name ASC"
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        da.SelectCommand = sql_cmd
        da.Fill(ds)
        con.Close()
        con.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Uses the same active filter as the name-ordered list but orders by id.
    ''' </summary>
    Public Shared Function get_all_retailers_order_by_id() As DataTable
        Using con As MySqlConnection = OpenDbConnection()
        Dim sql_cmd As New MySqlCommand
        sql_cmd.Connection = con
        sql_cmd.CommandText = "SELECT * FROM retailers WHERE active >=0 ORDER BY id ASC"
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        da.SelectCommand = sql_cmd
        da.Fill(ds)
        con.Close()
        con.Dispose()
        Return ds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Each retailer row is multiplied by its joined display rows, then grouped back to one row per
    ''' retailer, with display_count counting the surviving display rows. The family test keeps
    ''' retailers with no displays (their product_family_id is NULL) and keeps display rows of the
    ''' target family or with no family link. A retailer whose displays all link only to other
    ''' families is dropped. product_family_id, collection_id and range_id come from one row of each
    ''' group, not from a fixed one.
    ''' </summary>
    Public Shared Function get_all_searchable_retailer_collection_by_website_dt(ByVal sydavia_retailer As Integer, ByVal km_retailer As Integer, ByVal oblavik_retailer As Integer, ByVal target_product_family_id As Integer) As DataTable
        Using con As MySqlConnection = OpenDbConnection()
        Dim sql_cmd As New MySqlCommand
        sql_cmd.Connection = con
        Dim ds As DataSet
        With sql_cmd
            Dim sb As StringBuilder = New StringBuilder
            ' All three flags are bound every time, but only those named in the fragment built
            ' below are used by the query.
            .Parameters.Add("@sydavia_retailer", MySqlDbType.Int16).Value = sydavia_retailer
            .Parameters.Add("@km_retailer", MySqlDbType.Int16).Value = km_retailer
            .Parameters.Add("@oblavik_retailer", MySqlDbType.Int16).Value = oblavik_retailer
            .Parameters.Add("@target_product_family_id", MySqlDbType.Int16).Value = target_product_family_id
            Dim sb_where As StringBuilder = New StringBuilder
            ' A brand condition is added only for a flag passed as 1, and the conditions are
            ' joined with AND, so a retailer must carry every requested brand. A flag passed as 0
            ' adds no condition and does not exclude retailers of that brand. With sydavia and
            ' oblavik set to 1 this yields "AND ( retailers.sydavia_retailer=@sydavia_retailer AND
            ' retailers.oblavik_retailer=@oblavik_retailer )". With no flag at 1 the fragment stays
            ' empty and no brand filter applies.
            If sydavia_retailer = 1 Or km_retailer = 1 Or oblavik_retailer = 1 Then
                sb_where.AppendLine("AND (")
                If sydavia_retailer = 1 Then
                    sb_where.AppendLine("retailers.sydavia_retailer=@sydavia_retailer")
                End If
                If km_retailer = 1 Then
                    ' Before each later condition, " AND " is written only if an earlier condition
                    ' was already written, so the parentheses never open with a bare AND.
                    If sydavia_retailer = 1 Then
                        sb_where.AppendLine(" AND ")
                    End If
                    sb_where.AppendLine("retailers.km_retailer=@km_retailer")
                End If
                If oblavik_retailer = 1 Then
                    If sydavia_retailer = 1 Or km_retailer = 1 Then
                        sb_where.AppendLine(" AND ")
                    End If
                    sb_where.AppendLine("retailers.oblavik_retailer=@oblavik_retailer")
                End If
                sb_where.AppendLine(")")
            End If

            sb.AppendLine("SELECT ")
            sb.AppendLine("product_family_collections.product_family_id AS product_family_id, ")
            sb.AppendLine("ranges.collection_id AS collection_id, ")
            sb.AppendLine("products.range_id AS range_id, ")
            sb.AppendLine("COUNT(retailer_displays.retailer_id) AS display_count, ")
            sb.AppendLine("retailers.* ")
            sb.AppendLine("FROM retailers ")
            sb.AppendLine("LEFT JOIN retailer_displays ON retailer_displays.retailer_id=retailers.id ")
            sb.AppendLine("LEFT JOIN products ON retailer_displays.product_id=products.id ")
            sb.AppendLine("LEFT JOIN ranges ON products.range_id = ranges.id ")
            sb.AppendLine("LEFT JOIN product_family_collections ON product_family_collections.collection_id = ranges.collection_id ")
            ' The fragment starts with AND, so it can follow retailers.active=1 directly.
            ' AppendLine adds line breaks, which keep the tokens apart. Only active retailers with
            ' both coordinates set are returned.
            sb.AppendLine("WHERE retailers.active=1 " & sb_where.ToString & " AND retailers.latitude is not NULL AND retailers.longitude IS NOT NULL AND (product_family_id=@target_product_family_id OR product_family_id IS NULL) group by retailers.id")

            .CommandText = sb.ToString
            ds = New DataSet
            Dim da As New MySqlDataAdapter
            da.SelectCommand = sql_cmd
            da.Fill(ds)
            ' ds is declared outside the With block, so the filled DataSet is still reachable for
            ' the return after the connection is closed here.
            con.Close()
            con.Dispose()
        End With
        Return ds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Uses the same query as get_all_searchable_retailer_collection_by_website_dt without the
    ''' product family test. As a result, display_count counts every display of a retailer, and no
    ''' retailer is dropped because of the families of its displays.
    ''' </summary>
    Public Shared Function get_all_searchable_retailer_collection_by_website_any_product_family_dt(ByVal sydavia_retailer As Integer, ByVal km_retailer As Integer, ByVal oblavik_retailer As Integer) As DataTable
        Using con As MySqlConnection = OpenDbConnection()
        Dim sql_cmd As New MySqlCommand
        sql_cmd.Connection = con
        Dim ds As DataSet
        With sql_cmd
            Dim sb As StringBuilder = New StringBuilder
            .Parameters.Add("@sydavia_retailer", MySqlDbType.Int16).Value = sydavia_retailer
            .Parameters.Add("@km_retailer", MySqlDbType.Int16).Value = km_retailer
            .Parameters.Add("@oblavik_retailer", MySqlDbType.Int16).Value = oblavik_retailer
            Dim sb_where As StringBuilder = New StringBuilder
            ' This fragment is built by the same steps as in the family-filtered search, so both
            ' searches give the same brand filter for the same flags.
            If sydavia_retailer = 1 Or km_retailer = 1 Or oblavik_retailer = 1 Then
                sb_where.AppendLine("AND (")
                If sydavia_retailer = 1 Then
                    sb_where.AppendLine("retailers.sydavia_retailer=@sydavia_retailer")
                End If
                If km_retailer = 1 Then
                    If sydavia_retailer = 1 Then
                        sb_where.AppendLine(" AND ")
                    End If
                    sb_where.AppendLine("retailers.km_retailer=@km_retailer")
                End If
                If oblavik_retailer = 1 Then
                    If sydavia_retailer = 1 Or km_retailer = 1 Then
                        sb_where.AppendLine(" AND ")
                    End If
                    sb_where.AppendLine("retailers.oblavik_retailer=@oblavik_retailer")
                End If
                sb_where.AppendLine(")")
            End If

            sb.AppendLine("SELECT ")
            sb.AppendLine("product_family_collections.product_family_id AS product_family_id, ")
            sb.AppendLine("ranges.collection_id AS collection_id, ")
            sb.AppendLine("products.range_id AS range_id, ")
            sb.AppendLine("COUNT(retailer_displays.retailer_id) AS display_count, ")
            sb.AppendLine("retailers.* ")
            sb.AppendLine("FROM retailers ")
            sb.AppendLine("LEFT JOIN retailer_displays ON retailer_displays.retailer_id=retailers.id ")
            sb.AppendLine("LEFT JOIN products ON retailer_displays.product_id=products.id ")
            sb.AppendLine("LEFT JOIN ranges ON products.range_id = ranges.id ")
            sb.AppendLine("LEFT JOIN product_family_collections ON product_family_collections.collection_id = ranges.collection_id ")
            sb.AppendLine("WHERE retailers.active=1 " & sb_where.ToString & " AND retailers.latitude is not NULL AND retailers.longitude IS NOT NULL group by retailers.id")

            .CommandText = sb.ToString
            ds = New DataSet
            Dim da As New MySqlDataAdapter
            da.SelectCommand = sql_cmd
            da.Fill(ds)
            con.Close()
            con.Dispose()
        End With
        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Unlike the website searches, the oblavik flag must equal the value passed exactly, so 0 or 2
    ''' select those retailers instead.
    ''' </summary>
    Public Shared Function get_all_searchable_retailer_collection_dt(ByVal oblavik_retailer As Integer) As DataTable
        ' Only displays are joined, so display_count counts all displays of each retailer and no
        ' product, range or family columns are returned. Rows without both coordinates are
        ' excluded.
        Using con As MySqlConnection = OpenDbConnection()
        Dim sql_cmd As New MySqlCommand
        sql_cmd.Connection = con
        Dim ds As DataSet
        With sql_cmd
            Dim sb As StringBuilder = New StringBuilder
            .Parameters.Add("@oblavik_retailer", MySqlDbType.Int16).Value = oblavik_retailer
            sb.AppendLine("SELECT retailers.*, COUNT(retailer_displays.retailer_id) AS display_count ")
            sb.AppendLine("FROM retailers LEFT JOIN retailer_displays ON retailer_displays.retailer_id=retailers.id ")
            sb.AppendLine("WHERE retailers.active=1 AND retailers.oblavik_retailer=@oblavik_retailer AND retailers.latitude is not NULL AND retailers.longitude IS NOT NULL group by retailers.id")
            .CommandText = sb.ToString
            ds = New DataSet
            Dim da As New MySqlDataAdapter
            da.SelectCommand = sql_cmd
            da.Fill(ds)
            con.Close()
            con.Dispose()
        End With
        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Only the ID is read from this_retailer, and the object itself is not changed. Both
    ''' coordinate columns are overwritten with the Decimal arguments, which cannot be Nothing, so
    ''' this path never clears them to NULL; update_retailer does that instead.
    ''' </summary>
    Public Shared Sub update_retailer_location_data(ByVal this_retailer As retailer, ByVal latitude As Decimal, ByVal longitude As Decimal)
        Using con As MySqlConnection = OpenDbConnection()
        Dim sql_cmd As New MySqlCommand
        sql_cmd.Connection = con
        sql_cmd.Parameters.Add("@id", MySqlDbType.Int16).Value = this_retailer.ID
        sql_cmd.Parameters.Add("@latitude", MySqlDbType.Decimal).Value = latitude
        sql_cmd.Parameters.Add("@longitude", MySqlDbType.Decimal).Value = longitude
        sql_cmd.CommandText = "UPDATE retailers SET longitude=@longitude, latitude=@latitude WHERE id=@id"
        sql_cmd.ExecuteNonQuery()
        con.Close()
        con.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Only oblavik_retailer is written. The other brand flags and fields stay as they are.
    ''' </summary>
    Public Shared Sub update_oblavik_retailer_flag(ByVal this_retailer As retailer, ByVal target_value As Integer)
        ' Any integer is written as given. The searches treat 1 as membership,
        ' get_all_searchable_retailer_collection_dt matches the stored value exactly, and the
        ' prospective queries look for 2 or for anything but 1.
        Using con As MySqlConnection = OpenDbConnection()
        Dim sql_cmd As New MySqlCommand
        sql_cmd.Connection = con
        sql_cmd.Parameters.Add("@id", MySqlDbType.Int16).Value = this_retailer.ID
        sql_cmd.Parameters.Add("@target_value", MySqlDbType.Int16).Value = target_value
        sql_cmd.CommandText = "UPDATE retailers SET oblavik_retailer=@target_value WHERE id=@id"
        sql_cmd.ExecuteNonQuery()
        con.Close()
        con.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' This statement deletes only the matching retailers row. An id with no row deletes nothing
    ''' and raises no error, and the Finally closes the connection even if the DELETE throws.
    ''' </summary>
    Public Shared Sub delete_retailer(ByVal item_id As Integer)
        Dim con As MySqlConnection = OpenDbConnection()
        Dim sql_cmd As New MySqlCommand
        sql_cmd.Connection = con
        sql_cmd.Parameters.Add("@id", MySqlDbType.Int16).Value = item_id
        sql_cmd.CommandText = "DELETE FROM retailers WHERE id=@id"

        Try
        sql_cmd.ExecuteNonQuery()
        Finally
        con.Close()
        con.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Selects prospective retailers: any brand flag equals 2, and prospective_date lies within the
    ''' given range, with both ends included. location must also be one of the county values mapped
    ''' to target_asm_number in asm_mapping. If that number has no mapping, the IN list is empty and
    ''' no rows are returned.
    ''' </summary>
    Public Shared Function get_prospective_retailers_by_user_asm_within_last_month(ByVal target_asm_number As Integer, ByVal last_month_start_date As String, ByVal last_month_end_date As String) As DataTable
        Dim con As MySqlConnection = OpenDbConnection()
        Dim sql_cmd As New MySqlCommand
        sql_cmd.Connection = con
        Try
        With sql_cmd
            Dim sb As StringBuilder = New StringBuilder
            .Parameters.Add("@target_asm_number", MySqlDbType.Int16).Value = target_asm_number
            ' CDate parses each date string using the current culture and throws
            ' InvalidCastException on unparseable text. Because this happens inside the Try, the
            ' Finally still closes the connection.
            .Parameters.Add("@last_month_start_date", MySqlDbType.Date).Value = CDate(last_month_start_date).ToString("yyyy-MM-dd")
            .Parameters.Add("@last_month_end_date", MySqlDbType.Date).Value = CDate(last_month_end_date).ToString("yyyy-MM-dd")
            sb.AppendLine("SELECT * FROM retailers WHERE (retailers.sydavia_retailer=2 or retailers.km_retailer=2 or retailers.oblavik_retailer=2) AND retailers.prospective_date IS NOT NULL AND retailers.prospective_date >= @last_month_start_date and retailers.prospective_date <= @last_month_end_date and retailers.location IN ")
            sb.AppendLine("(")
            sb.AppendLine("SELECT asm_mapping.county FROM asm_mapping WHERE asm_mapping.asm_number=@target_asm_number")
            sb.AppendLine(")")
            sb.AppendLine("ORDER BY retailers.name ASC")

            .CommandText = sb.ToString
        End With
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        da.SelectCommand = sql_cmd
        da.Fill(ds)
        ' The Return sits inside the Try, so the Finally closes the connection after the table has
        ' been filled and before the caller receives it.
        Return ds.Tables(0)
        Finally
        con.Close()
        con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds prospective rows that have expired: no brand flag equals 1, and prospective_date is
    ''' set and earlier than expiry_date. A row whose flag is NULL fails the comparison with 1 and
    ''' is not returned.
    ''' </summary>
    Public Shared Function get_expired_prospective_retailers(ByVal expiry_date As String) As DataTable
        Dim con As MySqlConnection = OpenDbConnection()
        Dim sql_cmd As New MySqlCommand
        sql_cmd.Connection = con
        Try
        With sql_cmd
            Dim sb As StringBuilder = New StringBuilder
            .Parameters.Add("@expiry_date", MySqlDbType.Date).Value = CDate(expiry_date).ToString("yyyy-MM-dd")
            sb.AppendLine("SELECT * FROM retailers WHERE retailers.sydavia_retailer <> 1 AND retailers.km_retailer <> 1 AND retailers.oblavik_retailer <> 1 and retailers.prospective_date IS NOT NULL AND ")
            ' DATEDIFF subtracts the second date from the first and gives whole days, so a value
            ' below zero means prospective_date is strictly before expiry_date. For example, a
            ' date one day earlier gives -1 and is selected, while the same day gives 0 and is
            ' not.
            sb.AppendLine("DATEDIFF(retailers.prospective_date, DATE(@expiry_date)) < 0")

            .CommandText = sb.ToString
        End With
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        da.SelectCommand = sql_cmd
        da.Fill(ds)
        Return ds.Tables(0)
        Finally
        con.Close()
        con.Dispose()
        End Try
    End Function

End Class
