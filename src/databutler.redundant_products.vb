' Reads and writes rows of the redundant_products table in MySQL for a shared partial data class.
' Every method opens its own connection through OpenDbConnection, builds one parameterised
' MySqlCommand, runs it through a MySqlDataAdapter or ExecuteNonQuery, and returns the first
' DataTable of the filled DataSet. Most lookups join the same four tables: ranges, collections
' (through the range's collection_id), finishes and finish types. They then narrow the rows by
' range, finish, finish type, sample-door flag or image link. The save method chooses between
' insert and update by counting rows with the caller's ID, so callers set ID before saving.
Imports System.Web.HttpContext
Imports MySql.Data.MySqlClient
Imports System.Text
Imports Newtonsoft.Json

Partial Public Class databutler
    ''' <summary>
    ''' Saves one product and returns the ID it was saved under, which is always the caller's own ID
    ''' because nothing here generates or reads back a new key. The same command object carries all
    ''' fifteen parameters through three statements: a count, then either INSERT or UPDATE. So every
    ''' parameter added in the With block must match a placeholder in both write statements. ByRef
    ''' lets a caller see changes to the object, but this method does not modify it.
    ''' </summary>
    Public Shared Function save_redundant_product(ByRef this_redundant_product As redundant_product) As Integer
        ' The Using block disposes the connection on exit, including when Fill or ExecuteNonQuery
        ' throws, so the later explicit Close and Dispose calls only matter on the normal path.
        Using object_connection As MySqlConnection = OpenDbConnection()
        Dim object_data_set As New DataSet
        Dim object_data_adapter As New MySqlDataAdapter
        Dim object_command As New MySqlCommand
        ' Parameters are bound once and reused by the SELECT, INSERT and UPDATE texts set later,
        ' because only CommandText changes between executions.
        With object_command
            .Connection = object_connection
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_redundant_product.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_redundant_product.active
            .Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_redundant_product.public_item
            .Parameters.Add("@redundant_status", MySqlDbType.Int16).Value = this_redundant_product.redundant_status
            .Parameters.Add("@live", MySqlDbType.Int16).Value = this_redundant_product.live
            ' IsDate accepts anything convertible to a date, so the value is converted with CDate
            ' and reformatted as "yyyy-MM-dd HH:mm:ss". For example "3/4/2021 14:05" becomes a
            ' string MySQL reads as a DATETIME. Anything else, including Nothing or an empty
            ' string, is stored as SQL NULL.
            If IsDate(this_redundant_product.redundant_timestamp) Then
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = CDate(this_redundant_product.redundant_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                ' DBNull.Value writes NULL into redundant_timestamp for both the insert and the
                ' update path.
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_redundant_product.range_id
            .Parameters.Add("@finish_id", MySqlDbType.Int16).Value = this_redundant_product.finish_id
            .Parameters.Add("@stock", MySqlDbType.Int16).Value = this_redundant_product.stock
            .Parameters.Add("@seasonal_finish", MySqlDbType.Int16).Value = this_redundant_product.seasonal_finish
            .Parameters.Add("@new_finish", MySqlDbType.Int16).Value = this_redundant_product.new_finish
            .Parameters.Add("@sample_door", MySqlDbType.Int16).Value = this_redundant_product.sample_door
            .Parameters.Add("@sample_door_image_filename", MySqlDbType.VarChar).Value = this_redundant_product.sample_door_image_filename
            ' Unlike redundant_timestamp, the lock timestamp is passed through as its original
            ' value once IsDate accepts it, leaving conversion to the connector.
            If IsDate(this_redundant_product.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_redundant_product.lock_timestamp
            Else
                ' A non-date lock timestamp clears the column to NULL, so saving an object without
                ' a valid lock time also removes any stored lock time.
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_redundant_product.lock_user_id
            ' count(*) always returns exactly one row even when no product matches, which is why
            ' Rows(0) below can be read without an empty-table check.
            .CommandText = "SELECT count(*) AS duplicate_count FROM redundant_products WHERE id=@id"
        End With
        object_data_adapter.SelectCommand = object_command
        object_data_adapter.Fill(object_data_set)
        ' The comparison relies on late binding of the count value. A count of 0 means the ID is
        ' unused, so the row is inserted; any other count updates the existing row. For example,
        ' ID 42 with no stored row gives count 0 and takes the INSERT path.
        If object_data_set.Tables(0).Rows(0)("duplicate_count") = 0 Then
            ' The INSERT writes the caller's ID explicitly, so the table's own key generation, if
            ' any, is not used here.
            object_command.CommandText = "INSERT INTO redundant_products (id, redundant_status, redundant_timestamp, live, active, public_item, range_id, finish_id, stock, seasonal_finish, new_finish, sample_door, sample_door_image_filename, lock_timestamp, lock_user_id) values (@id, @redundant_status, @redundant_timestamp, @live, @active, @public_item, @range_id, @finish_id, @stock, @seasonal_finish, @new_finish, @sample_door, @sample_door_image_filename, @lock_timestamp, @lock_user_id)"
            object_command.ExecuteNonQuery()
        Else
            ' Setting id=@id in the SET list rewrites the key to the value it already has, since
            ' the WHERE matches the same @id. The row's identity therefore never changes on
            ' update.
            object_command.CommandText = "UPDATE redundant_products SET id=@id, redundant_status=@redundant_status, redundant_timestamp=@redundant_timestamp, live=@live, active=@active, public_item=@public_item, range_id=@range_id, finish_id=@finish_id, stock=@stock, seasonal_finish=@seasonal_finish, new_finish=@new_finish, sample_door=@sample_door, sample_door_image_filename=@sample_door_image_filename, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            object_command.ExecuteNonQuery()
        End If
        ' Closing here happens before the return, and the enclosing Using disposes the connection
        ' again on exit.
        object_connection.Close()
        object_connection.Dispose()

        ' Returns the input ID unchanged, whichever of the two write paths ran.
        Return this_redundant_product.ID
        End Using
    End Function
    ''' <summary>
    ''' Counts other products that already use the given range and finish pair, ignoring the row
    ''' whose id equals existing_id. A product being edited therefore does not count as its own
    ''' duplicate. For example, if ids 10 and 12 both have range 3 and finish 7, calling with
    ''' existing_id 10 returns 1.
    ''' </summary>
    Public Shared Function redundant_product_range_finish_duplicate_count(range_id As Integer, finish_id As Integer, existing_id As Integer) As DataTable
        Using object_connection As MySqlConnection = OpenDbConnection()
        Dim object_command As New MySqlCommand
        object_command.Connection = object_connection
        With object_command
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            .Parameters.Add("@finish_id", MySqlDbType.Int16).Value = finish_id
            .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id
            ' The result is a one-row table with a single duplicate_count column; callers read
            ' Rows(0)("duplicate_count") to decide whether the pair is taken.
            .CommandText = "SELECT count(*) AS duplicate_count FROM redundant_products WHERE range_id=@range_id AND finish_id=@finish_id AND id<>@existing_id"
        End With
        Dim object_data_adapter As New MySqlDataAdapter
        object_data_adapter.SelectCommand = object_command
        Dim object_data_set As New DataSet
        object_data_adapter.Fill(object_data_set)
        object_connection.Close()
        object_connection.Dispose()
        ' The table outlives the connection because the adapter copied every row into the DataSet
        ' during Fill.
        Return object_data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns every product in one range with display fields from its range, collection, finish
    ''' and finish type. LEFT JOINs keep products whose related rows are missing, with NULLs in
    ''' those columns.
    ''' </summary>
    Public Shared Function get_available_redundant_products_by_range_id(range_id As Integer) As DataTable
        Using object_connection As MySqlConnection = OpenDbConnection()
        Dim object_command As New MySqlCommand
        object_command.Connection = object_connection
        With object_command
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            ' redundant_products.* comes first, so the joined columns are appended after all
            ' product columns under the aliases listed here.
            sql_string.Append("redundant_products.*, ")
            sql_string.Append("redundant_ranges.range_name AS range_name, ")
            sql_string.Append("redundant_collections.collection_name AS collection_name, ")
            sql_string.Append("redundant_collections.id AS collection_id, ")
            sql_string.Append("redundant_finishes.finish_name AS finish_name, ")
            sql_string.Append("redundant_finishes.finish_code AS finish_code, ")
            sql_string.Append("redundant_finishes.r_value AS r_value, ")
            sql_string.Append("redundant_finishes.g_value AS g_value, ")
            sql_string.Append("redundant_finishes.b_value AS b_value, ")
            sql_string.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sql_string.Append("redundant_finish_types.id as finish_type_id, ")
            sql_string.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sql_string.Append("redundant_finish_types.name as finish_type_name ")
            sql_string.Append("FROM redundant_products ")
            sql_string.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            ' The collection is found through a subquery that reads the product's range's
            ' collection_id, rather than joining on the already-joined ranges row. A product whose
            ' range is missing gets a NULL collection.
            sql_string.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) ")
            sql_string.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            ' An alias defined in the SELECT list cannot be used in an ON clause, so the
            ' unqualified finish_type_id here resolves to a column of a table joined earlier.
            sql_string.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            ' MySQL allows SELECT aliases in ORDER BY, so rows sort by collection name, then range
            ' name, finish type name and finish name, all ascending.
            sql_string.Append("WHERE redundant_products.range_id=@range_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_string.ToString
        End With
        Dim object_data_adapter As New MySqlDataAdapter
        object_data_adapter.SelectCommand = object_command
        Dim object_data_set As New DataSet
        object_data_adapter.Fill(object_data_set)
        object_connection.Close()
        object_connection.Dispose()
        Return object_data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Same query as the range lookup, further limited to finishes listed in a comma-separated
    ''' string. Each listed id becomes its own numbered parameter, so the id text is never spliced
    ''' into the SQL.
    ''' </summary>
    Public Shared Function get_available_redundant_products_by_range_id_finish_id_csv(range_id As Integer, finish_id_csv As String) As DataTable
        Using object_connection As MySqlConnection = OpenDbConnection()
        Dim object_command As New MySqlCommand
        object_command.Connection = object_connection
        With object_command
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim finish_id_csv_conditions_string As New StringBuilder
            ' Split always returns at least one element, so an empty string yields a single empty
            ' entry and the OR group below is never empty.
            Dim finish_ids As String() = finish_id_csv.Split(","c)
            finish_id_csv_conditions_string.Append(" AND (")
            ' Builds " AND (redundant_products.finish_id=@finish_id_0 OR
            ' redundant_products.finish_id=@finish_id_1 ...)". For example, "5, 8,11" gives three
            ' conditions bound to "5", "8" and "11" after trimming.
            For finish_index As Integer = 0 To finish_ids.Length - 1
                If finish_index > 0 Then finish_id_csv_conditions_string.Append(" OR ")
                finish_id_csv_conditions_string.Append("redundant_products.finish_id=@finish_id_" & finish_index)
                ' Values are bound as strings, so MySQL compares each one against the numeric
                ' finish_id column by converting types.
                .Parameters.Add("@finish_id_" & finish_index, MySqlDbType.VarChar).Value = finish_ids(finish_index).Trim
            Next
            ' The parentheses keep the OR group from escaping the preceding range_id condition, so
            ' only finishes in the given range match.
            finish_id_csv_conditions_string.Append(")")
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("redundant_products.*, ")
            sql_string.Append("redundant_ranges.range_name AS range_name, ")
            sql_string.Append("redundant_collections.collection_name AS collection_name, ")
            sql_string.Append("redundant_collections.id AS collection_id, ")
            sql_string.Append("redundant_finishes.finish_name AS finish_name, ")
            sql_string.Append("redundant_finishes.finish_code AS finish_code, ")
            sql_string.Append("redundant_finishes.r_value AS r_value, ")
            sql_string.Append("redundant_finishes.g_value AS g_value, ")
            sql_string.Append("redundant_finishes.b_value AS b_value, ")
            sql_string.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sql_string.Append("redundant_finish_types.id as finish_type_id, ")
            sql_string.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sql_string.Append("redundant_finish_types.name as finish_type_name ")
            sql_string.Append("FROM redundant_products ")
            sql_string.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            sql_string.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) ")
            sql_string.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            sql_string.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            sql_string.Append("WHERE redundant_products.range_id=@range_id ")
            ' The finish condition block starts with " AND", so it must follow a WHERE clause that
            ' already has at least one condition.
            sql_string.Append(finish_id_csv_conditions_string.ToString)
            sql_string.Append(" ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_string.ToString
        End With
        Dim object_data_adapter As New MySqlDataAdapter
        object_data_adapter.SelectCommand = object_command
        Dim object_data_set As New DataSet
        object_data_adapter.Fill(object_data_set)
        object_connection.Close()
        object_connection.Dispose()
        Return object_data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns all products in one range and adds a combined full_name_and_type column, which also
    ''' drives the final sort order.
    ''' </summary>
    Public Shared Function get_all_redundant_products_by_range_id(range_id As Integer) As DataTable
        Using object_connection As MySqlConnection = OpenDbConnection()
        Dim object_command As New MySqlCommand
        object_command.Connection = object_connection
        With object_command
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("redundant_products.*, ")
            sql_string.Append("redundant_ranges.range_name AS range_name, ")
            sql_string.Append("redundant_collections.collection_name AS collection_name, ")
            sql_string.Append("redundant_collections.id AS collection_id, ")
            sql_string.Append("redundant_finishes.finish_name AS finish_name, ")
            sql_string.Append("redundant_finishes.finish_code AS finish_code, ")
            sql_string.Append("redundant_finishes.r_value AS r_value, ")
            sql_string.Append("redundant_finishes.g_value AS g_value, ")
            sql_string.Append("redundant_finishes.b_value AS b_value, ")
            sql_string.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sql_string.Append("redundant_finish_types.id as finish_type_id, ")
            sql_string.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sql_string.Append("redundant_finish_types.name as finish_type_name, ")
            ' NULLIF turns empty names into NULL, and CONCAT_WS skips NULL arguments, so no stray
            ' spaces appear. For example, type "Matt" and finish "White" give "Matt White", while
            ' an empty type gives just "White".
            sql_string.Append("CONCAT_WS(' ', NULLIF(redundant_finish_types.name, ''), NULLIF(redundant_finishes.finish_name, '')) as full_name_and_type ")
            sql_string.Append("FROM redundant_products ")
            sql_string.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            sql_string.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) ")
            sql_string.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            sql_string.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            sql_string.Append("WHERE redundant_products.range_id=@range_id ")
            ' Sorting on full_name_and_type orders rows by type and finish together as one string,
            ' where the available-products queries sort the two fields separately.
            sql_string.Append("ORDER BY collection_name ASC, range_name ASC, full_name_and_type ASC")
            .CommandText = sql_string.ToString
        End With
        Dim object_data_adapter As New MySqlDataAdapter
        object_data_adapter.SelectCommand = object_command
        Dim object_data_set As New DataSet
        object_data_adapter.Fill(object_data_set)
        object_connection.Close()
        object_connection.Dispose()
        Return object_data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Same result shape as the all-products lookup for a range, restricted to rows flagged as
    ''' sample doors.
    ''' </summary>
    Public Shared Function get_all_sample_door_redundant_products_by_range_id(range_id As Integer) As DataTable
        Using object_connection As MySqlConnection = OpenDbConnection()
        Dim object_command As New MySqlCommand
        object_command.Connection = object_connection
        With object_command
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("redundant_products.*, ")
            sql_string.Append("redundant_ranges.range_name AS range_name, ")
            sql_string.Append("redundant_collections.collection_name AS collection_name, ")
            sql_string.Append("redundant_collections.id AS collection_id, ")
            sql_string.Append("redundant_finishes.finish_name AS finish_name, ")
            sql_string.Append("redundant_finishes.finish_code AS finish_code, ")
            sql_string.Append("redundant_finishes.r_value AS r_value, ")
            sql_string.Append("redundant_finishes.g_value AS g_value, ")
            sql_string.Append("redundant_finishes.b_value AS b_value, ")
            sql_string.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sql_string.Append("redundant_finish_types.id as finish_type_id, ")
            sql_string.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sql_string.Append("redundant_finish_types.name as finish_type_name, ")
            sql_string.Append("CONCAT_WS(' ', NULLIF(redundant_finish_types.name, ''), NULLIF(redundant_finishes.finish_name, '')) as full_name_and_type ")
            sql_string.Append("FROM redundant_products ")
            sql_string.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            sql_string.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) ")
            sql_string.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            sql_string.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            ' Only sample_door exactly 1 matches, so rows where it is 0, NULL or any other value
            ' are left out.
            sql_string.Append("WHERE redundant_products.range_id=@range_id AND redundant_products.sample_door=1 ")
            sql_string.Append("ORDER BY collection_name ASC, range_name ASC, full_name_and_type ASC")
            .CommandText = sql_string.ToString
        End With
        Dim object_data_adapter As New MySqlDataAdapter
        object_data_adapter.SelectCommand = object_command
        Dim object_data_set As New DataSet
        object_data_adapter.Fill(object_data_set)
        object_connection.Close()
        object_connection.Dispose()
        Return object_data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns products in one range whose finish belongs to the given finish type, with the same
    ''' columns and ordering as the plain range lookup.
    ''' </summary>
    Public Shared Function get_available_redundant_products_by_range_id_finish_type_id(range_id As Integer, finish_type_id As Integer) As DataTable
        Using object_connection As MySqlConnection = OpenDbConnection()
        Dim object_command As New MySqlCommand
        object_command.Connection = object_connection
        With object_command
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            .Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = finish_type_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("redundant_products.*, ")
            sql_string.Append("redundant_ranges.range_name AS range_name, ")
            sql_string.Append("redundant_collections.collection_name AS collection_name, ")
            sql_string.Append("redundant_collections.id AS collection_id, ")
            sql_string.Append("redundant_finishes.finish_name AS finish_name, ")
            sql_string.Append("redundant_finishes.finish_code AS finish_code, ")
            sql_string.Append("redundant_finishes.r_value AS r_value, ")
            sql_string.Append("redundant_finishes.g_value AS g_value, ")
            sql_string.Append("redundant_finishes.b_value AS b_value, ")
            sql_string.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sql_string.Append("redundant_finish_types.id as finish_type_id, ")
            sql_string.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sql_string.Append("redundant_finish_types.name as finish_type_name ")
            sql_string.Append("FROM redundant_products ")
            sql_string.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            sql_string.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) ")
            sql_string.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            sql_string.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            ' Testing redundant_finish_types.id in WHERE drops every row where that LEFT JOIN
            ' found no type, so only products with a matching type are returned.
            sql_string.Append("WHERE redundant_products.range_id=@range_id AND redundant_finish_types.id = @finish_type_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_string.ToString
        End With
        Dim object_data_adapter As New MySqlDataAdapter
        object_data_adapter.SelectCommand = object_command
        Dim object_data_set As New DataSet
        object_data_adapter.Fill(object_data_set)
        object_connection.Close()
        object_connection.Dispose()
        Return object_data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Same filter as the finish-type lookup, but limited to finishes flagged display_on_tab=1 and
    ''' sorted so the highest stock values come first.
    ''' </summary>
    Public Shared Function get_available_redundant_products_by_range_id_finish_type_id_stock_first(range_id As Integer, finish_type_id As Integer) As DataTable
        Using object_connection As MySqlConnection = OpenDbConnection()
        Dim object_command As New MySqlCommand
        object_command.Connection = object_connection
        With object_command
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            .Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = finish_type_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("redundant_products.*, ")
            sql_string.Append("redundant_ranges.range_name AS range_name, ")
            sql_string.Append("redundant_collections.collection_name AS collection_name, ")
            sql_string.Append("redundant_collections.id AS collection_id, ")
            sql_string.Append("redundant_finishes.finish_name AS finish_name, ")
            sql_string.Append("redundant_finishes.finish_code AS finish_code, ")
            sql_string.Append("redundant_finishes.r_value AS r_value, ")
            sql_string.Append("redundant_finishes.g_value AS g_value, ")
            sql_string.Append("redundant_finishes.b_value AS b_value, ")
            sql_string.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sql_string.Append("redundant_finish_types.id as finish_type_id, ")
            sql_string.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sql_string.Append("redundant_finish_types.name as finish_type_name ")
            sql_string.Append("FROM redundant_products ")
            sql_string.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            sql_string.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) ")
            sql_string.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            sql_string.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            ' stock DESC is the leading sort key, and the name sort only breaks ties between equal
            ' stock values. Because the WHERE filters on display_on_tab, a product with no finish
            ' row is excluded.
            sql_string.Append("WHERE redundant_finishes.display_on_tab=1 AND redundant_products.range_id=@range_id AND redundant_finish_types.id = @finish_type_id ORDER BY redundant_products.stock DESC, collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_string.ToString
        End With
        Dim object_data_adapter As New MySqlDataAdapter
        object_data_adapter.SelectCommand = object_command
        Dim object_data_set As New DataSet
        object_data_adapter.Fill(object_data_set)
        object_connection.Close()
        object_connection.Dispose()
        Return object_data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns products from every range and collection, with no parameter, as one list sorted by
    ''' collection, range, type and finish.
    ''' </summary>
    Public Shared Function get_all_index_items_redundant_product_collection() As DataTable
        Using object_connection As MySqlConnection = OpenDbConnection()
        Dim object_command As New MySqlCommand
        object_command.Connection = object_connection
        With object_command
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("redundant_products.*, ")
            sql_string.Append("redundant_ranges.range_name AS range_name, ")
            sql_string.Append("redundant_collections.collection_name AS collection_name, ")
            sql_string.Append("redundant_collections.id AS collection_id, ")
            sql_string.Append("redundant_finishes.finish_name AS finish_name, ")
            sql_string.Append("redundant_finishes.finish_code AS finish_code, ")
            sql_string.Append("redundant_finishes.r_value AS r_value, ")
            sql_string.Append("redundant_finishes.g_value AS g_value, ")
            sql_string.Append("redundant_finishes.b_value AS b_value, ")
            sql_string.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sql_string.Append("redundant_finish_types.id as finish_type_id, ")
            sql_string.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sql_string.Append("redundant_finish_types.name as finish_type_name ")
            sql_string.Append("FROM redundant_products ")
            sql_string.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            sql_string.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) ")
            sql_string.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            sql_string.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            ' active >= 0 keeps zero and positive values. It leaves out negative values and NULL,
            ' because a comparison with NULL is never true.
            sql_string.Append("WHERE redundant_products.active >= 0 ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_string.ToString
        End With
        Dim object_data_adapter As New MySqlDataAdapter
        object_data_adapter.SelectCommand = object_command
        Dim object_data_set As New DataSet
        object_data_adapter.Fill(object_data_set)
        object_connection.Close()
        object_connection.Dispose()
        Return object_data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Removes the single product with the given id; an id with no row deletes nothing and raises
    ''' no error.
    ''' </summary>
    Public Shared Sub delete_redundant_product(redundant_product_id As Integer)
        Using object_connection As MySqlConnection = OpenDbConnection()
        Dim object_command As New MySqlCommand
        object_command.Connection = object_connection
        With object_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = redundant_product_id
            .CommandText = "DELETE FROM redundant_products WHERE id=@id"
        End With
        Dim object_data_adapter As New MySqlDataAdapter
        object_data_adapter.SelectCommand = object_command
        Dim object_data_set As New DataSet
        ' Fill is what executes the DELETE. The statement returns no result set, so the DataSet
        ' receives no table, and nothing is read from it.
        object_data_adapter.Fill(object_data_set)
        object_connection.Close()
        object_connection.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Returns products with non-negative active values that are linked to one image through
    ''' redundant_product_images. It adds the range description and code to the usual joined
    ''' columns.
    ''' </summary>
    Public Shared Function get_all_redundant_products_in_use_by_given_image_id(image_id As Integer) As DataTable
        Using object_connection As MySqlConnection = OpenDbConnection()
        Dim object_command As New MySqlCommand
        object_command.Connection = object_connection
        With object_command
            .Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("redundant_products.*, ")
            sql_string.Append("redundant_ranges.range_name AS range_name, ")
            ' Only this image lookup selects range_description and range_code, so callers that
            ' read those columns must use it.
            sql_string.Append("redundant_ranges.range_description AS range_description, ")
            sql_string.Append("redundant_ranges.range_code AS range_code, ")
            sql_string.Append("redundant_collections.collection_name AS collection_name, ")
            sql_string.Append("redundant_collections.id AS collection_id, ")
            sql_string.Append("redundant_finishes.finish_name AS finish_name, ")
            sql_string.Append("redundant_finishes.finish_code AS finish_code, ")
            sql_string.Append("redundant_finishes.r_value AS r_value, ")
            sql_string.Append("redundant_finishes.g_value AS g_value, ")
            sql_string.Append("redundant_finishes.b_value AS b_value, ")
            sql_string.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sql_string.Append("redundant_finish_types.id as finish_type_id, ")
            sql_string.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sql_string.Append("redundant_finish_types.name as finish_type_name ")
            sql_string.Append("FROM redundant_products ")
            sql_string.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            sql_string.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) ")
            sql_string.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            sql_string.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            ' The IN subquery matches product ids listed against the image, so a product linked to
            ' the image more than once still appears only once.
            sql_string.Append("WHERE redundant_products.active >= 0 AND redundant_products.id in (select product_id from redundant_product_images where image_id = @image_id) ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_string.ToString
        End With
        Dim object_data_adapter As New MySqlDataAdapter
        object_data_adapter.SelectCommand = object_command
        Dim object_data_set As New DataSet
        object_data_adapter.Fill(object_data_set)
        object_connection.Close()
        object_connection.Dispose()
        Return object_data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Caption variant of the image lookup: same image link and active filter, but only for
    ''' products whose collection is flagged display_in_caption=1.
    ''' </summary>
    Public Shared Function get_all_caption_redundant_products_in_use_by_given_image_id(image_id As Integer) As DataTable
        Using object_connection As MySqlConnection = OpenDbConnection()
        Dim object_command As New MySqlCommand
        object_command.Connection = object_connection
        With object_command
            .Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("redundant_products.*, ")
            sql_string.Append("redundant_ranges.range_name AS range_name, ")
            sql_string.Append("redundant_collections.collection_name AS collection_name, ")
            sql_string.Append("redundant_collections.id AS collection_id, ")
            sql_string.Append("redundant_finishes.finish_name AS finish_name, ")
            sql_string.Append("redundant_finishes.finish_code AS finish_code, ")
            sql_string.Append("redundant_finishes.r_value AS r_value, ")
            sql_string.Append("redundant_finishes.g_value AS g_value, ")
            sql_string.Append("redundant_finishes.b_value AS b_value, ")
            sql_string.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sql_string.Append("redundant_finish_types.id as finish_type_id, ")
            sql_string.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sql_string.Append("redundant_finish_types.name as finish_type_name ")
            sql_string.Append("FROM redundant_products ")
            sql_string.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            ' The extra ON condition leaves the collection columns NULL for collections not marked
            ' for captions.
            sql_string.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) AND redundant_collections.display_in_caption=1 ")
            sql_string.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            sql_string.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            ' Repeating display_in_caption=1 in WHERE removes the rows whose collection columns
            ' were left NULL by the join, so the result keeps only products in caption
            ' collections.
            sql_string.Append("WHERE redundant_collections.display_in_caption=1 AND redundant_products.active >= 0 AND redundant_products.id in (select product_id from redundant_product_images where image_id = @image_id) ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_string.ToString
        End With
        Dim object_data_adapter As New MySqlDataAdapter
        object_data_adapter.SelectCommand = object_command
        Dim object_data_set As New DataSet
        object_data_adapter.Fill(object_data_set)
        object_connection.Close()
        object_connection.Dispose()
        Return object_data_set.Tables(0)
        End Using
    End Function
End Class
