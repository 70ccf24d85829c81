' Data-access functions on the shared databutler class that read and write MySQL rows for
' redundant products, for their images, and for the links between product families and
' collections. Each function that queries opens its own connection with OpenDbConnection and
' builds a parameterised MySqlCommand. It then either fills a DataSet and returns its first table
' or runs a write. The two index-list functions use the same filter-row layout and
' check_order_string, so caller-chosen equality filters and an ORDER BY suffix pass regex checks
' before they join the SQL text. Rows with active = -1 are left out of the listings that filter on
' active >= 0, and the expired-record functions pick them up once their lock_timestamp is over an
' hour old.
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Web.HttpUtility
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json.Linq

Partial Public Class databutler

    ''' <summary>
    ''' Returns the redundant products linked to one kitchen through
    ''' your_kitchen_redundant_products, with range, collection, finish and finish-type columns
    ''' flattened into each row and sorted by collection, range, finish type and finish name.
    ''' </summary>
    Public Shared Function get_all_redundant_products_in_use_by_given_your_kitchen_id(ByVal your_kitchen_id As Integer) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        'set up data adapter
        Dim dataadapter As MySqlDataAdapter
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            ' The kitchen id is the only value bound into this query; everything else in the SQL
            ' text is fixed.
            .Parameters.Add("@target_kitchen_id", MySqlDbType.Int16).Value = your_kitchen_id
            Dim sqlquery As New StringBuilder

            sqlquery.Append("SELECT ")
            sqlquery.Append("redundant_products.*, ")
            sqlquery.Append("redundant_ranges.range_name AS range_name, ")
            sqlquery.Append("redundant_collections.collection_name AS collection_name, ")
            sqlquery.Append("redundant_collections.id AS collection_id, ")
            sqlquery.Append("redundant_finishes.finish_name AS finish_name, ")
            sqlquery.Append("redundant_finishes.finish_code AS finish_code, ")
            sqlquery.Append("redundant_finishes.r_value AS r_value, ")
            sqlquery.Append("redundant_finishes.g_value AS g_value, ")
            sqlquery.Append("redundant_finishes.b_value AS b_value, ")
            sqlquery.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sqlquery.Append("redundant_finish_types.id as finish_type_id, ")
            sqlquery.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sqlquery.Append("redundant_finish_types.name as finish_type_name ")
            sqlquery.Append("FROM redundant_products ")
            sqlquery.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            ' The collection is found through the product's range, and the join only matches
            ' collections flagged display_in_caption=1.
            sqlquery.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) AND redundant_collections.display_in_caption=1 ")
            sqlquery.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            sqlquery.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            ' Because the WHERE clause also requires display_in_caption=1, a product whose range
            ' has no collection, or whose collection is not shown in captions, is dropped even
            ' though the join is LEFT. Rows with active below 0 (such as -1) are excluded as well.
            sqlquery.Append("WHERE redundant_collections.display_in_caption=1 AND redundant_products.active >= 0 AND redundant_products.id in (SELECT your_kitchen_redundant_products.redundant_product_id FROM your_kitchen_redundant_products WHERE your_kitchen_redundant_products.your_kitchen_id = @target_kitchen_id) ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")

            .CommandText = sqlquery.ToString()
        End With

        Dim thisDataSet As New DataSet
        dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisDataSet)
        ' Close and Dispose run before the table is returned, and the Using block disposes the
        ' connection again on exit, including when Fill throws.
        dbconn.Close()
        dbconn.Dispose()
        ' Fill puts the single result set into Tables(0); when no product matches, the table has
        ' its columns but no rows.
        Return thisDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Lists products from the handles collection whose images appear in the fader images of the
    ''' given range, each tagged with its own parent range and a range product image filename.
    ''' </summary>
    Public Shared Function get_all_handle_redundant_products_featured_in_range_images_by_range_id_dt(ByVal target_range As Integer) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dataadapter As MySqlDataAdapter
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            Dim sqlquery As New StringBuilder
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = target_range
            ' The handles collection id is fixed in code rather than passed by the caller, so both
            ' handle queries depend on it.
            .Parameters.Add("@handles_collection_id", MySqlDbType.Int16).Value = 7

            sqlquery.Append("select ")
            sqlquery.Append("redundant_ranges.id as parent_range_id,")
            sqlquery.Append("redundant_ranges.range_name as parent_range_name, ")
            sqlquery.Append("redundant_ranges.range_code as parent_range_code,")
            sqlquery.Append("redundant_products.id as redundant_product_id,")
            sqlquery.Append("range_product_images.image_filename AS range_handle_image_filename ")
            sqlquery.Append("from redundant_products ")
            sqlquery.Append("join redundant_ranges on redundant_products.range_id=redundant_ranges.id ")
            ' Joining range_product_images can give one product several rows, one per image of its
            ' range, before the GROUP BY below.
            sqlquery.Append("join range_product_images on redundant_ranges.id=range_product_images.range_id ")
            sqlquery.Append("where ")
            ' Limits the products to ranges that belong to the handles collection.
            sqlquery.Append("redundant_products.range_id in (select redundant_ranges.id from redundant_ranges where redundant_ranges.collection_id=@handles_collection_id)")
            ' Keeps products that have a redundant_product_images row whose image_id is among the
            ' image_filename values that range_fader_images holds for the requested range.
            sqlquery.Append("and redundant_products.id in (select redundant_product_images.product_id from redundant_product_images where redundant_product_images.image_id IN (select range_fader_images.image_filename from range_fader_images where range_fader_images.range_id=@range_id))")
            ' GROUP BY returns one row per product id; when a range has several product images,
            ' the query does not fix which range_handle_image_filename is returned.
            sqlquery.Append("group by redundant_products.id")
            .CommandText = sqlquery.ToString()
        End With

        Dim thisDataSet As New DataSet
        dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisDataSet)
        dbconn.Close()
        dbconn.Dispose()
        Return thisDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Same handle lookup as the range version, but matched against a single image id, and without
    ''' an image filename column.
    ''' </summary>
    Public Shared Function get_all_handle_redundant_products_featured_in_image_by_image_id_dt(ByVal target_image_id As Integer) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dataadapter As MySqlDataAdapter
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            Dim sqlquery As New StringBuilder
            .Parameters.Add("@image_id", MySqlDbType.Int16).Value = target_image_id
            .Parameters.Add("@handles_collection_id", MySqlDbType.Int16).Value = 7

            sqlquery.Append("select ")
            sqlquery.Append("redundant_ranges.id as parent_range_id,")
            sqlquery.Append("redundant_ranges.range_name as parent_range_name, ")
            sqlquery.Append("redundant_ranges.range_code as parent_range_code,")
            sqlquery.Append("redundant_products.id as redundant_product_id ")
            sqlquery.Append("from redundant_products ")
            sqlquery.Append("join redundant_ranges on redundant_products.range_id=redundant_ranges.id ")
            sqlquery.Append("where ")
            sqlquery.Append("redundant_products.range_id in (select redundant_ranges.id from redundant_ranges where redundant_ranges.collection_id=@handles_collection_id)")
            ' A product qualifies when any of its redundant_product_images rows has exactly this
            ' image_id.
            sqlquery.Append("and redundant_products.id in (select redundant_product_images.product_id from redundant_product_images where redundant_product_images.image_id = @image_id)")
            sqlquery.Append("group by redundant_products.id")

            .CommandText = sqlquery.ToString()
        End With

        Dim thisDataSet As New DataSet
        dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisDataSet)
        dbconn.Close()
        dbconn.Dispose()
        Return thisDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Builds the admin list of redundant products with the same flattened columns as the kitchen
    ''' query, plus optional equality filters and an ORDER BY suffix from the caller. Filter rows
    ''' must carry filter_column, filter_value and instructor_id columns.
    ''' </summary>
    Public Shared Function get_all_index_items_redundant_product_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        'set up data adapter
        Dim dataadapter As MySqlDataAdapter
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            Dim sqlquery As New StringBuilder

            sqlquery.Append("SELECT ")
            sqlquery.Append("redundant_products.*, ")
            sqlquery.Append("redundant_ranges.range_name AS range_name, ")
            sqlquery.Append("redundant_collections.collection_name AS collection_name, ")
            sqlquery.Append("redundant_collections.id AS collection_id, ")
            sqlquery.Append("redundant_finishes.finish_name AS finish_name, ")
            sqlquery.Append("redundant_finishes.finish_code AS finish_code, ")
            sqlquery.Append("redundant_finishes.r_value AS r_value, ")
            sqlquery.Append("redundant_finishes.g_value AS g_value, ")
            sqlquery.Append("redundant_finishes.b_value AS b_value, ")
            sqlquery.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sqlquery.Append("redundant_finish_types.id as finish_type_id, ")
            sqlquery.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sqlquery.Append("redundant_finish_types.name as finish_type_name ")
            sqlquery.Append("FROM redundant_products ")
            sqlquery.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            ' Unlike the kitchen query, no display_in_caption condition applies here, so every
            ' collection is joined.
            sqlquery.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) ")
            sqlquery.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            sqlquery.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            ' The base condition keeps each filter clause behind an AND, so the WHERE clause is
            ' valid with or without filters.
            sqlquery.Append("WHERE redundant_products.active >= 0")

            If Not IsNothing(dt_list_filters) Then
                ' An empty filter table counts as False here, so no AND is appended and only the
                ' base condition applies.
                If dt_list_filters.Rows.Count Then
                    sqlquery.Append(" AND")
                    Dim counter As Integer = 0
                    For Each filter_row As DataRow In dt_list_filters.Rows
                        counter = counter + 1
                        ' IsNumeric decides the parameter type. For example, "12" is bound as the
                        ' Int16 value 12, and "12.5" also passes IsNumeric and CInt rounds it to
                        ' 12 (to the even neighbour). Text such as "oak" is bound as VarChar.
                        If IsNumeric(filter_row("filter_value").ToString) Then
                            ' The parameter name comes from the row's instructor_id, so rows with
                            ' the same instructor_id produce the same parameter name.
                            .Parameters.Add("@filter_value_" & filter_row("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(filter_row("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & filter_row("instructor_id").ToString, MySqlDbType.VarChar).Value = filter_row("filter_value").ToString
                        End If
                        If counter > 1 Then
                            sqlquery.Append(" AND")
                        End If
                        ' Only letters, digits, underscore, dot and backtick are allowed in a
                        ' column name, because the column text is placed into the SQL directly
                        ' rather than bound. Anything else throws ArgumentException before the
                        ' command runs.
                        If Not Regex.IsMatch(filter_row("filter_column").ToString, "^[A-Za-z0-9_.`]+$") Then
                            Throw New ArgumentException("Invalid filter column")
                        End If
                        ' For example, the rows (redundant_products.range_id, "12", 3) and
                        ' (redundant_products.finish_id, "4", 5) produce "WHERE
                        ' redundant_products.active >= 0 AND redundant_products.range_id =
                        ' @filter_value_3 AND redundant_products.finish_id = @filter_value_5".
                        sqlquery.Append(" " & filter_row("filter_column").ToString & " = @filter_value_" & filter_row("instructor_id").ToString)
                    Next
                End If
            End If
            ' The order string is checked here and then appended verbatim; a blank or Nothing
            ' value adds only a space, so the result keeps the database's own order.
            check_order_string(order_string)
            sqlquery.Append(" " & order_string)
            .CommandText = sqlquery.ToString()
        End With

        Dim thisDataSet As New DataSet
        dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisDataSet)
        dbconn.Close()
        dbconn.Dispose()
        Return thisDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Shared by both index-list functions. It returns normally when the order clause is acceptable
    ''' and throws ArgumentException otherwise.
    ''' </summary>
    Private Shared Sub check_order_string(ByVal order_string As String)
        ' Blank input is allowed, because it means no ORDER BY at all.
        If String.IsNullOrWhiteSpace(order_string) Then
            Return
        End If
        ' Accepts ORDER BY followed by one or more comma-separated column names, each optionally
        ' ASC or DESC, in any letter case. For example, "order by collection_name desc, id"
        ' passes, but "ORDER BY RAND()" or anything with quotes, semicolons or spaces inside a
        ' name fails.
        If Not Regex.IsMatch(order_string, "^\s*ORDER\s+BY\s+[A-Za-z0-9_.`]+(\s+(ASC|DESC))?(\s*,\s*[A-Za-z0-9_.`]+(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid order string")
        End If
    End Sub
    ''' <summary>
    ''' Returns at most one product row with active = -1 whose lock_timestamp is more than an hour
    ''' in the past, with the same flattened columns as the listings. Without an ORDER BY, which of
    ''' several such rows comes back is not fixed.
    ''' </summary>
    Public Shared Function get_expired_unused_redundant_product_record() As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        'set up data adapter
        Dim dataadapter As MySqlDataAdapter
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            ' The cutoff is now minus one hour, formatted to whole seconds and parsed back. For
            ' example, at 14:30:45.700 the cutoff becomes 13:30:45, and records locked at 13:30:44
            ' or earlier qualify.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now()).ToString("yyyy-MM-dd HH:mm:ss"))
            Dim sqlquery As New StringBuilder

            sqlquery.Append("SELECT ")
            sqlquery.Append("redundant_products.*, ")
            sqlquery.Append("redundant_ranges.range_name AS range_name, ")
            sqlquery.Append("redundant_collections.collection_name AS collection_name, ")
            sqlquery.Append("redundant_collections.id AS collection_id, ")
            sqlquery.Append("redundant_finishes.finish_name AS finish_name, ")
            sqlquery.Append("redundant_finishes.finish_code AS finish_code, ")
            sqlquery.Append("redundant_finishes.r_value AS r_value, ")
            sqlquery.Append("redundant_finishes.g_value AS g_value, ")
            sqlquery.Append("redundant_finishes.b_value AS b_value, ")
            sqlquery.Append("redundant_finishes.image_filename AS finish_image_filename, ")
            sqlquery.Append("redundant_finish_types.id as finish_type_id, ")
            sqlquery.Append("redundant_finish_types.include_in_name AS include_in_name, ")
            sqlquery.Append("redundant_finish_types.name as finish_type_name ")
            sqlquery.Append("FROM redundant_products ")
            sqlquery.Append("LEFT JOIN redundant_ranges ON redundant_products.range_id=redundant_ranges.id ")
            sqlquery.Append("LEFT JOIN redundant_collections ON redundant_collections.id = (select redundant_ranges.collection_id from redundant_ranges where redundant_ranges.id=redundant_products.range_id) ")
            sqlquery.Append("LEFT JOIN redundant_finishes ON redundant_products.finish_id=redundant_finishes.id ")
            sqlquery.Append("LEFT JOIN redundant_finish_types ON finish_type_id=redundant_finish_types.id ")
            ' lock_timestamp must be strictly earlier than the cutoff, and LIMIT 1 caps the result
            ' to a single row.
            sqlquery.Append("WHERE redundant_products.active =-1 AND redundant_products.lock_timestamp < @target_timestamp LIMIT 1")
            .CommandText = sqlquery.ToString()
        End With
        Dim thisDataSet As New DataSet
        dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisDataSet)
        dbconn.Close()
        dbconn.Dispose()
        Return thisDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Fetches the family-collection row with the given id; the table is empty when no row has that
    ''' id.
    ''' </summary>
    Public Shared Function get_redundant_product_family_coll_by_id(ByVal redundant_product_family_coll_id As Integer) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        'set up data adapter
        Dim dataadapter As MySqlDataAdapter
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            .Parameters.Add("@id", MySqlDbType.Int16).Value = redundant_product_family_coll_id

            'build SQL query
            Dim sqlquery As New StringBuilder

            sqlquery.Append("SELECT ")
            sqlquery.Append("redundant_product_family_collections.* ")
            sqlquery.Append("FROM redundant_product_family_collections ")
            sqlquery.Append("WHERE redundant_product_family_collections.id = @id")
            .CommandText = sqlquery.ToString()
        End With
        Dim thisDataSet As New DataSet
        dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisDataSet)
        dbconn.Close()
        dbconn.Dispose()
        Return thisDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Fetches every family-collection row for one collection, whatever its active value.
    ''' </summary>
    Public Shared Function get_redundant_product_family_coll_by_collection_id(ByVal collection_id As Integer) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        'set up data adapter
        Dim dataadapter As MySqlDataAdapter
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = collection_id

            'build SQL query
            Dim sqlquery As New StringBuilder

            sqlquery.Append("SELECT ")
            sqlquery.Append("redundant_product_family_collections.* ")
            sqlquery.Append("FROM redundant_product_family_collections ")
            sqlquery.Append("WHERE redundant_product_family_collections.collection_id = @collection_id")
            .CommandText = sqlquery.ToString()
        End With
        Dim thisDataSet As New DataSet
        dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisDataSet)
        dbconn.Close()
        dbconn.Dispose()
        Return thisDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Writes a family-collection object as an insert or an update, decided by whether a row with
    ''' its ID already exists. It returns the object's ID unchanged and reads no generated key back.
    ''' </summary>
    Public Shared Function save_redundant_product_family_coll(ByRef this_redundant_product_family_coll As redundant_product_family_coll) As Integer
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim thisDataSet As New DataSet
        Dim dataadapter As New MySqlDataAdapter
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_redundant_product_family_coll.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_redundant_product_family_coll.active
            .Parameters.Add("@live", MySqlDbType.Int16).Value = this_redundant_product_family_coll.live
            .Parameters.Add("@redundant_status", MySqlDbType.Int16).Value = this_redundant_product_family_coll.redundant_status
            ' A redundant_timestamp that IsDate accepts is bound as "yyyy-MM-dd HH:mm:ss" text,
            ' and any other value is bound as NULL.
            If IsDate(this_redundant_product_family_coll.redundant_timestamp) Then
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = CDate(this_redundant_product_family_coll.redundant_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = this_redundant_product_family_coll.product_family_id
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_redundant_product_family_coll.collection_id

            ' lock_timestamp follows the same NULL rule but is bound as the object's value without
            ' formatting.
            If IsDate(this_redundant_product_family_coll.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_redundant_product_family_coll.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_redundant_product_family_coll.lock_user_id

            ' Every parameter is bound before this count query, because the same command object,
            ' with its parameters, is reused for the INSERT or UPDATE that follows.
            .CommandText = "SELECT count(*) AS duplicate_count FROM redundant_product_family_collections WHERE id=@id"

        End With

        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisDataSet)

        ' COUNT(*) always yields exactly one row, so Rows(0) exists even when the table has no
        ' matching id.
        If thisDataSet.Tables(0).Rows(0)("duplicate_count") = 0 Then
            ' No existing row, so the record is inserted with the caller's id rather than one
            ' chosen by the database.
            dbcomm.CommandText = "INSERT INTO redundant_product_family_collections (id, active, live, redundant_status, redundant_timestamp, product_family_id, collection_id, lock_timestamp, lock_user_id) values (@id, @active, @live, @redundant_status, @redundant_timestamp, @product_family_id, @collection_id, @lock_timestamp, @lock_user_id)"
            dbcomm.ExecuteNonQuery()
        Else
            ' An existing row is overwritten in every column, with id set to the same value it is
            ' matched on.
            dbcomm.CommandText = "UPDATE redundant_product_family_collections SET id=@id, active=@active, live=@live, redundant_status=@redundant_status, redundant_timestamp=@redundant_timestamp, product_family_id=@product_family_id, collection_id=@collection_id, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            dbcomm.ExecuteNonQuery()
        End If

        dbconn.Close()
        dbconn.Dispose()
        ' The ID is whatever the caller put in the object, whether the path taken was INSERT or
        ' UPDATE.
        Return this_redundant_product_family_coll.ID
        End Using
    End Function
    ''' <summary>
    ''' Lists one product family's collection links, leaving out rows with negative active values.
    ''' </summary>
    Public Shared Function get_redundant_product_family_colls_by_product_family_id(ByVal product_family_id As Integer) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        'set up data adapter
        Dim dataadapter As MySqlDataAdapter
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            .Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = product_family_id

            'build SQL query
            Dim sqlquery As New StringBuilder

            sqlquery.Append("SELECT ")
            sqlquery.Append("redundant_product_family_collections.* ")
            sqlquery.Append("FROM redundant_product_family_collections ")
            sqlquery.Append("WHERE redundant_product_family_collections.active >= 0 AND redundant_product_family_collections.product_family_id=@product_family_id")
            .CommandText = sqlquery.ToString()
        End With
        Dim thisDataSet As New DataSet
        dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisDataSet)
        dbconn.Close()
        dbconn.Dispose()
        Return thisDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Removes the family-collection row with the given id.
    ''' </summary>
    Public Shared Sub delete_redundant_product_family_coll(ByVal redundant_product_family_coll_id As Integer)
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            .Parameters.Add("@id", MySqlDbType.Int16).Value = redundant_product_family_coll_id
            .CommandText = "DELETE FROM redundant_product_family_collections WHERE id=@id"
        End With
        Dim thisdataset As New DataSet
        Dim dataadapter As New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        ' Fill executes the DELETE; the DataSet it fills is not read afterwards.
        dataadapter.Fill(thisdataset)
        dbconn.Close()
        dbconn.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Returns product family names and ids linked to any of the collection ids in a
    ''' comma-separated list. A blank list returns an empty DataTable without touching the database,
    ''' and the list must not be Nothing because Trim is called on it.
    ''' </summary>
    Public Shared Function get_redundant_product_family_colls_by_collection_id_csv_dt(ByVal collection_id_csv As String) As DataTable
        Dim empty_datatable As New DataTable
        ' Trim.Length is zero for blank input, which counts as False and leads to the empty-table
        ' branch.
        If collection_id_csv.Trim.Length Then
            Using dbconn As MySqlConnection = OpenDbConnection()
            'set up data adapter
            Dim dataadapter As MySqlDataAdapter
            Dim dbcomm As New MySqlCommand
            With dbcomm
                .Connection = dbconn
                Dim search_query As New StringBuilder

                'build search query
                Dim id_list As String() = collection_id_csv.Split(","c)
                ' Each list element gets its own numbered parameter joined by OR. For example, "3,
                ' 5,9" gives @collection_id_0="3", @collection_id_1="5" and @collection_id_2="9",
                ' with the clause "collection_id = @collection_id_0 OR ... = @collection_id_2".
                For id_index As Integer = 0 To id_list.Length - 1
                    If id_index > 0 Then
                        search_query.Append(" OR ")
                    End If
                    search_query.Append("redundant_product_family_collections.collection_id = @collection_id_" & id_index)
                    ' Elements are trimmed and bound as VarChar text, so no id text enters the SQL
                    ' itself; an empty element, as from a trailing comma, is bound as an empty
                    ' string.
                    .Parameters.Add("@collection_id_" & id_index, MySqlDbType.VarChar).Value = id_list(id_index).Trim
                Next
                Dim sqlquery As New StringBuilder
                sqlquery.Append("select product_families.name as product_family_name, product_families.id as product_family_id, redundant_product_family_collections.collection_id as collection_id from redundant_product_family_collections ")
                sqlquery.Append("left join product_families on product_families.id = redundant_product_family_collections.product_family_id ")
                ' The LEFT JOIN keeps link rows whose product family is missing, with NULL name
                ' and id for those rows.
                sqlquery.Append("WHERE (" & search_query.ToString & ")")

                .CommandText = sqlquery.ToString()

            End With
            Dim thisDataSet As New DataSet
            dataadapter = New MySqlDataAdapter
            dataadapter.SelectCommand = dbcomm
            dataadapter.Fill(thisDataSet)
            dbconn.Close()
            dbconn.Dispose()
            Return thisDataSet.Tables(0)
            End Using
        Else
            ' The empty table has no columns, unlike a query result with zero rows.
            Return empty_datatable
        End If

    End Function
    ''' <summary>
    ''' Returns a single row whose children_csv holds the distinct collection ids linked to a
    ''' product family, joined by commas. For example, links to collections 4, 4 and 9 yield "4,9".
    ''' With no links, the row is still returned and children_csv is NULL.
    ''' </summary>
    Public Shared Function get_redundant_product_family_colls_csv_by_product_family_id_dt(ByVal product_family_id As Integer) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        'set up data adapter
        Dim dataadapter As MySqlDataAdapter
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            .Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = product_family_id
            Dim sqlquery As New StringBuilder
            sqlquery.Append("select group_concat(DISTINCT redundant_product_family_collections.collection_id separator ',') as children_csv from redundant_product_family_collections where redundant_product_family_collections.product_family_id=@product_family_id")
            .CommandText = sqlquery.ToString()
        End With

        Dim thisDataSet As New DataSet
        dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisDataSet)
        dbconn.Close()
        dbconn.Dispose()
        Return thisDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Like the previous function but restricted to the collection ids in the permitted list, so
    ''' the csv holds only ids that are both linked to the family and permitted. A blank list
    ''' returns an empty table with no columns.
    ''' </summary>
    Public Shared Function get_redundant_product_family_colls_csv_by_product_family_id_and_permitted_collections_dt(ByVal product_family_id As Integer, ByVal collection_id_csv As String) As DataTable
        Dim empty_datatable As New DataTable
        If collection_id_csv.Trim.Length Then
            Using dbconn As MySqlConnection = OpenDbConnection()
            'set up data adapter
            Dim dataadapter As MySqlDataAdapter
            Dim dbcomm As New MySqlCommand
            With dbcomm
                .Connection = dbconn
                .Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = product_family_id
                Dim search_query As New StringBuilder
                Dim id_list As String() = collection_id_csv.Split(","c)
                For id_index As Integer = 0 To id_list.Length - 1
                    If id_index > 0 Then
                        search_query.Append(" OR ")
                    End If
                    search_query.Append("redundant_product_family_collections.collection_id=@collection_id_" & id_index)
                    ' Binding works as in the csv lookup above: one trimmed VarChar parameter per
                    ' list element, named by its position.
                    .Parameters.Add("@collection_id_" & id_index, MySqlDbType.VarChar).Value = id_list(id_index).Trim
                Next
                Dim sqlquery As New StringBuilder
                sqlquery.Append("select group_concat(DISTINCT redundant_product_family_collections.collection_id separator ',') as children_csv from redundant_product_family_collections where redundant_product_family_collections.product_family_id=@product_family_id ")
                ' The parentheses keep the OR chain inside one condition. Without them, "family
                ' AND a OR b" would let collection b match rows of any product family.
                sqlquery.Append("AND (" & search_query.ToString & ")")
                .CommandText = sqlquery.ToString()
            End With

            Dim thisDataSet As New DataSet
            dataadapter = New MySqlDataAdapter
            dataadapter.SelectCommand = dbcomm
            dataadapter.Fill(thisDataSet)
            dbconn.Close()
            dbconn.Dispose()
            Return thisDataSet.Tables(0)
            End Using
        Else
            Return empty_datatable
        End If
    End Function

    ''' <summary>
    ''' Admin list of family-collection rows with the same filter and ordering rules as the
    ''' redundant product index list, applied to this table's own columns.
    ''' </summary>
    Public Shared Function get_all_index_items_redundant_product_family_colls_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        'set up data adapter
        Dim dataadapter As MySqlDataAdapter
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            Dim sqlquery As New StringBuilder

            sqlquery.Append("SELECT ")
            sqlquery.Append("redundant_product_family_collections.* ")
            sqlquery.Append("FROM redundant_product_family_collections ")
            ' Rows with negative active, such as -1, are hidden from the list, just as in the
            ' product index list.
            sqlquery.Append("WHERE redundant_product_family_collections.active >= 0")
            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count Then
                    sqlquery.Append(" AND")
                    Dim counter As Integer = 0
                    For Each filter_row As DataRow In dt_list_filters.Rows
                        counter = counter + 1
                        If IsNumeric(filter_row("filter_value").ToString) Then
                            .Parameters.Add("@filter_value_" & filter_row("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(filter_row("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & filter_row("instructor_id").ToString, MySqlDbType.VarChar).Value = filter_row("filter_value").ToString
                        End If
                        If counter > 1 Then
                            sqlquery.Append(" AND")
                        End If
                        ' The same column-name check as in the product list keeps unbound text to
                        ' plain identifiers before it is appended.
                        If Not Regex.IsMatch(filter_row("filter_column").ToString, "^[A-Za-z0-9_.`]+$") Then
                            Throw New ArgumentException("Invalid filter column")
                        End If
                        sqlquery.Append(" " & filter_row("filter_column").ToString & " = @filter_value_" & filter_row("instructor_id").ToString)
                    Next
                End If
            End If
            ' Runs the same order-string check, so an invalid ORDER BY throws before any SQL
            ' executes.
            check_order_string(order_string)
            sqlquery.Append(" " & order_string)
            .CommandText = sqlquery.ToString()
        End With

        Dim thisDataSet As New DataSet
        dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisDataSet)
        dbconn.Close()
        dbconn.Dispose()
        Return thisDataSet.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Finds at most one family-collection row with active = -1 whose lock is over an hour old,
    ''' using the same cutoff rule as the product version.
    ''' </summary>
    Public Shared Function get_expired_unused_redundant_product_family_coll_record() As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        'set up data adapter
        Dim dataadapter As MySqlDataAdapter
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            ' For example, a call at 09:05:12 gives a cutoff of 08:05:12, and only locks strictly
            ' older than that qualify.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now()).ToString("yyyy-MM-dd HH:mm:ss"))
            Dim sqlquery As New StringBuilder

            sqlquery.Append("SELECT ")
            sqlquery.Append("redundant_product_family_collections.* ")
            sqlquery.Append("FROM redundant_product_family_collections ")
            sqlquery.Append("WHERE redundant_product_family_collections.active =-1 AND redundant_product_family_collections.lock_timestamp < @target_timestamp LIMIT 1")
            .CommandText = sqlquery.ToString()
        End With

        Dim thisDataSet As New DataSet
        dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisDataSet)
        dbconn.Close()
        dbconn.Dispose()
        Return thisDataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Fetches the redundant_product_images row with the given id; the table is empty when none
    ''' matches.
    ''' </summary>
    Public Shared Function get_redundant_product_image(ByVal item_id As Integer) As DataTable
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcomm As New MySqlCommand
        With dbcomm
            .Connection = dbconn
            .Parameters.Add("@id", MySqlDbType.Int16).Value = item_id
            .CommandText = "SELECT * FROM redundant_product_images WHERE id = @id"
        End With
        Dim thisdataset As New DataSet
        Dim dataadapter As New MySqlDataAdapter
        dataadapter.SelectCommand = dbcomm
        dataadapter.Fill(thisdataset)
        dbconn.Close()
        dbconn.Dispose()
        Return thisdataset.Tables(0)
        End Using
    End Function

End Class
