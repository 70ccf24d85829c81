Imports MySql.Data.MySqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json

Partial Public Class databutler
#Region "get_all_handle_products_featured_in_range_images_by_range_id()"
	'Get the range handle data
	'This allows us to assemble the product range handle accessory images and internal links
	'to the handle products
	'basic schema
	' is of the form:
	' parent_collection_id | parent_range_id | parent_range_name | parent_range_code | parent_range_description |
	' product_id | range_handle_image_filename

	'e.g.
	' "5" | "12" | "Chloe" | "Traditional" | "Traditonal English" | "261" | "test_image"

	Public Shared Function get_all_handle_products_featured_in_range_images_by_range_id_dt(ByVal target_range As Integer) As DataTable

		Dim dt_db_output As DataTable

		' The Using block disposes the connection even if the query throws; the explicit Close and
		' Dispose further down only release it earlier on the normal path.
		Using db_conn As MySqlConnection = databutler.OpenDbConnection()
		Dim db_comm As New MySqlCommand()
		db_comm.Connection = db_conn

		With db_comm

			Dim sql As New System.Text.StringBuilder

			' The target range is used only inside the fader-image subquery at the end of the
			' WHERE clause. The product rows themselves come from other ranges.
			.Parameters.Add("@range_id", MySqlDbType.Int16).Value = target_range
			' This collection id is bound as a parameter. The other handle lookup in this class
			' writes its collection ids into the SQL text instead.
			.Parameters.Add("@handles_collection_id", MySqlDbType.Int16).Value = 7

			sql.Append("SELECT ")
			sql.Append("collections.id AS parent_collection_id, ")
			sql.Append("ranges.id as parent_range_id, ")
			sql.Append("ranges.range_name as parent_range_name, ")
			sql.Append("ranges.range_code as parent_range_code, ")
			sql.Append("ranges.range_description as parent_range_description, ")
			sql.Append("products.id as product_id, ")
			sql.Append("range_product_images.image_filename AS range_handle_image_filename ")

			' Every join here is an inner join, so a product is dropped if it has no range, if its
			' range has no collection, or if its range has no row in range_product_images.
			sql.Append("FROM products  ")
			sql.Append("JOIN ranges on products.range_id=ranges.id ")
			sql.Append("JOIN collections ON collections.id = ranges.collection_id ")
			' Range images are matched to the product's own range, not the target range. A range
			' with several images gives one row per image for each product until the GROUP BY
			' collapses them.
			sql.Append("JOIN range_product_images on ranges.id=range_product_images.range_id  ")
			sql.Append("WHERE  ")
			' The parent collection and range must both be active and public. That applies to the
			' product's own range, not to the range passed in.
			sql.Append("collections.active=1 AND collections.public_item=1 AND ranges.active=1 AND ranges.public_item=1 AND ")

			'we are only interested in handle products here which must be in the handles collection. Make sure we are not picking up area of use handles or lock images which feature identical handles
			'this rather complicated filter achieves that
			sql.Append("products.range_id in (select ranges.id from ranges where ranges.collection_id=@handles_collection_id) ")
			' The lookup is a chain: target range, then its range_fader_images.image_filename
			' values, then product_images rows whose image_id is in that set, then their product
			' ids. Only products shown in one of the target range's fader images survive.
			sql.Append("and products.id in (select product_images.product_id from product_images where product_images.image_id IN (select range_fader_images.image_filename from range_fader_images where range_fader_images.range_id=@range_id)) ")

			' Grouping leaves one row per product. Which range_product_images row supplies
			' range_handle_image_filename is not fixed by the query, so a range with several
			' images can report any one of them.
			sql.Append("GROUP BY products.id")

			.CommandText = sql.ToString

			Dim ds_output As New DataSet
			Dim da As MySqlDataAdapter = New MySqlDataAdapter With {
				.SelectCommand = db_comm
			}

			' There is a single SELECT statement, so Fill puts its result set in Tables(0). No
			' matches gives an empty table, not Nothing.
			da.Fill(ds_output)

			' A DataSet keeps its rows after the connection closes, so reading Tables(0) below
			' still works. Disposing again when the Using block ends does no harm.
			db_conn.Close()
			db_conn.Dispose()

			dt_db_output = ds_output.Tables(0)
		End With

		' Returning inside Using still runs the disposal before control leaves the function.
		Return dt_db_output
		End Using

	End Function
#End Region

#Region "get_all_handle_products_featured_in_image_by_image_id()"
	'Get the range handle data
	'This allows us to assemble the product range handle accessory images and internal links
	'to the handle products
	'basic schema
	' is of the form:
	' parent_range_id | parent_range_name | parent_range_code | product_id

	'e.g.
	' "12" | "Chloe" | "Traditional" | "261"

	Public Shared Function get_all_handle_products_featured_in_image_by_image_id_dt(ByVal target_image_id As Integer) As DataTable

		Dim dt_db_output As DataTable

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()
		Dim db_comm As New MySqlCommand()
		db_comm.Connection = db_conn

		With db_comm

			Dim sql As New System.Text.StringBuilder

			' The image id is the only input. Every returned product must have a product_images
			' row with exactly this image_id.
			.Parameters.Add("@image_id", MySqlDbType.Int16).Value = target_image_id

			' Unlike the range-based version above, this one has no active or public filter and no
			' image filename column. Inactive ranges can therefore appear.
			sql.Append("select ")
			sql.Append("ranges.id as parent_range_id,")
			sql.Append("ranges.range_name as parent_range_name, ")
			sql.Append("ranges.range_code as parent_range_code,")
			sql.Append("products.id as product_id ")

			sql.Append("from products ")
			sql.Append("join ranges on products.range_id=ranges.id ")
			sql.Append("where ")
			'restrict to those in handle collection
			sql.Append("products.range_id in (select ranges.id from ranges where ranges.collection_id=7 OR ranges.collection_id=20 OR ranges.collection_id=21)")
			' The SQL fragments are joined without spaces around the closing parentheses, for
			' example "21)and" and ")group". MySQL still parses these because a parenthesis ends a
			' token.
			sql.Append("and products.id in (select product_images.product_id from product_images where product_images.image_id = @image_id)")

			' The range join gives one row per product and the IN subquery adds no rows, so
			' grouping by product id leaves the row count as it is.
			sql.Append("group by products.id")

			.CommandText = sql.ToString

			Dim ds_output As New DataSet
			Dim da As MySqlDataAdapter = New MySqlDataAdapter With {
				.SelectCommand = db_comm
			}

			da.Fill(ds_output)

			db_conn.Close()
			db_conn.Dispose()

			dt_db_output = ds_output.Tables(0)
		End With

		Return dt_db_output
		End Using

	End Function
#End Region

#Region "get_product_by_range_finish()"
	'a basic resource function
	Public Shared Function get_product_by_range_finish(ByVal range_id As Integer, ByVal finish_id As Integer) As DataTable

		Dim dt As DataTable

		' This connection and command setup is repeated in every reader in this class. Each call
		' opens its own connection, and nothing is shared between calls.
		Using db_connection As MySqlConnection = databutler.OpenDbConnection()
		Dim db_command As New MySqlCommand()
		db_command.Connection = db_connection

		With db_command

			' Both ids are bound as Int16 parameters, so the values passed must fit that type.
			.Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
			.Parameters.Add("@finish_id", MySqlDbType.Int16).Value = finish_id

			Dim sql As New System.Text.StringBuilder

			sql.Append("SELECT ")
			sql.Append("products.*, ")
			sql.Append("ranges.range_name AS range_name, ")
			sql.Append("collections.collection_name AS collection_name, ")
			sql.Append("collections.id AS collection_id, ")
			sql.Append("finishes.finish_name AS finish_name, ")
			sql.Append("finishes.finish_code AS finish_code, ")
			sql.Append("finishes.r_value AS r_value, ")
			sql.Append("finishes.g_value AS g_value, ")
			sql.Append("finishes.b_value AS b_value, ")
			sql.Append("finishes.image_filename AS finish_image_filename, ")
			sql.Append("finish_types.id as finish_type_id, ")
			sql.Append("finish_types.include_in_name AS include_in_name, ")
			sql.Append("finish_types.name as finish_type_name, ")
			' NULLIF turns empty strings into NULL, and CONCAT_WS skips NULL arguments. Type "A"
			' with name "B" gives "A B". Type "A" with an empty name gives just "A", with no
			' trailing space. If both are empty the result is an empty string.
			sql.Append("CONCAT_WS(' ', NULLIF(finish_types.name, ''), NULLIF(finishes.finish_name, '')) as full_name_and_type ")
			sql.Append("FROM products ")
			sql.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
			' The correlated subquery finds the same collection as ranges.collection_id. A product
			' with no range gets NULL collection columns instead of being dropped.
			sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
			sql.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
			' The unqualified finish_type_id in the ON clause must name exactly one column among
			' the tables joined so far. A SELECT alias cannot be used in a join condition.
			sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
			' Range and finish together can still match several products. Callers get every match,
			' with no ORDER BY, so the row order is not fixed.
			sql.Append("WHERE products.range_id=@range_id and products.finish_id=@finish_id")

			.CommandText = sql.ToString

			Dim ds_output As New DataSet
			Dim da As MySqlDataAdapter = New MySqlDataAdapter With {
				.SelectCommand = db_command
			}

			da.Fill(ds_output)

			db_connection.Close()
			db_connection.Dispose()

			dt = ds_output.Tables(0)

		End With

		Return dt
		End Using

	End Function

#End Region

#Region "get_all_products_range_unique_by_product_family_and_finish_id"
	''' <summary>
	''' Lists one product per range in a finish, limited to ranges whose collection belongs to the
	''' given product family. The rows are sorted for display by range name and then range code.
	''' </summary>
	Public Shared Function get_all_products_range_unique_by_product_family_and_finish_id(ByVal target_product_family_id As Integer, ByVal target_finish_id As Integer) As DataTable

		Dim dt As DataTable

		Using db_connection As MySqlConnection = databutler.OpenDbConnection()
		Dim db_command As New MySqlCommand()
		db_command.Connection = db_connection

		With db_command

			.Parameters.Add("@target_product_family_id", MySqlDbType.Int16).Value = target_product_family_id
			.Parameters.Add("@target_finish_id", MySqlDbType.Int16).Value = target_finish_id

			Dim sql As New System.Text.StringBuilder

			sql.Append("SELECT ")
			sql.Append("product_family_collections.product_family_id AS product_family_collection_product_family_id, collections.id AS collections_collection_id, ranges.id AS ranges_range_id, ranges.range_name AS ranges_range_name, ranges.range_code AS ranges_range_code, products.* ")
			sql.Append("FROM products ")
			sql.Append("LEFT JOIN ranges ON ranges.id = products.range_id ")
			sql.Append("LEFT JOIN collections ON collections.id = ranges.collection_id ")
			' The join is written as LEFT JOIN, but the WHERE test on
			' product_family_collections.product_family_id removes rows with no family link, so it
			' behaves like an inner join.
			sql.Append("LEFT JOIN product_family_collections ON product_family_collections.collection_id = collections.id ")
			sql.Append("WHERE ")
			sql.Append("products.finish_id = @target_finish_id ")
			sql.Append("AND ")
			sql.Append("product_family_collections.product_family_id = @target_product_family_id ")
			' Grouping by range_id keeps one row per range. The products.* columns come from
			' whichever matching product in that range the server picks.
			sql.Append("GROUP BY products.range_id ")
			' ORDER BY can use the aliases defined in the SELECT list, which is why the prefixed
			' alias names appear here.
			sql.Append("ORDER BY ranges_range_name ASC, ranges_range_code ASC")

			.CommandText = sql.ToString

			Dim ds_output As New DataSet
			Dim da As MySqlDataAdapter = New MySqlDataAdapter With {
				.SelectCommand = db_command
			}

			da.Fill(ds_output)

			db_connection.Close()
			db_connection.Dispose()

			dt = ds_output.Tables(0)

		End With

		Return dt
		End Using

	End Function

#End Region

#Region "get_all_products_by_finish_id()"
	'called by the finish image reorder page on load
	Public Shared Function get_all_products_by_finish_id(ByVal finish_id As Integer) As DataTable

		Dim dt As DataTable

		Using db_connection As MySqlConnection = databutler.OpenDbConnection()
		Dim db_command As New MySqlCommand()
		db_command.Connection = db_connection

		With db_command

			' Unlike the range and finish lookup, this query does not filter on active, so
			' products at any active value, including -1, are returned.
			.Parameters.Add("@finish_id", MySqlDbType.Int16).Value = finish_id

			Dim sql As New System.Text.StringBuilder

			sql.Append("SELECT ")
			sql.Append("products.*, ")
			sql.Append("ranges.range_name AS range_name, ")
			sql.Append("collections.collection_name AS collection_name, ")
			sql.Append("collections.id AS collection_id, ")
			sql.Append("finishes.finish_name AS finish_name, ")
			sql.Append("finishes.finish_code AS finish_code, ")
			sql.Append("finishes.r_value AS r_value, ")
			sql.Append("finishes.g_value AS g_value, ")
			sql.Append("finishes.b_value AS b_value, ")
			sql.Append("finishes.image_filename AS finish_image_filename, ")
			sql.Append("finish_types.id as finish_type_id, ")
			sql.Append("finish_types.include_in_name AS include_in_name, ")
			sql.Append("finish_types.name as finish_type_name, ")
			sql.Append("CONCAT_WS(' ', NULLIF(finish_types.name, ''), NULLIF(finishes.finish_name, '')) as full_name_and_type ")
			sql.Append("FROM products ")
			sql.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
			sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
			sql.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
			sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
			sql.Append("WHERE products.finish_id=@finish_id ")
			' full_name_and_type is sorted as the computed string. Products with the same
			' collection and range are therefore ordered by type name first, then by finish name.
			sql.Append("ORDER BY collection_name ASC, range_name ASC, full_name_and_type ASC")

			.CommandText = sql.ToString

			Dim ds_output As New DataSet
			Dim da As MySqlDataAdapter = New MySqlDataAdapter With {
				.SelectCommand = db_command
			}

			da.Fill(ds_output)

			db_connection.Close()
			db_connection.Dispose()

			dt = ds_output.Tables(0)

		End With

		Return dt
		End Using

	End Function
#End Region

#Region "get_all_index_items_product_collection_dt()"
	''' <summary>
	''' order_string is appended to the SQL as raw text after the WHERE clause, so it must be a
	''' complete ORDER BY clause (for example "ORDER BY name ASC") or an empty string.
	''' </summary>
	Public Shared Function get_all_index_items_product_collection_dt(order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable

		Dim dt_db_output As DataTable

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()
		Dim db_comm As New MySqlCommand()
		With db_comm

			.Connection = db_conn

			Dim sql As New System.Text.StringBuilder

			sql.Append("SELECT ")
			sql.Append("products.*, ")
			sql.Append("ranges.range_name AS range_name, ")
			sql.Append("collections.collection_name AS collection_name, ")
			sql.Append("collections.id AS collection_id, ")
			sql.Append("finishes.finish_name AS finish_name, ")
			sql.Append("finishes.finish_code AS finish_code, ")
			sql.Append("finishes.r_value AS r_value, ")
			sql.Append("finishes.g_value AS g_value, ")
			sql.Append("finishes.b_value AS b_value, ")
			sql.Append("finishes.image_filename AS finish_image_filename, ")
			sql.Append("finish_types.id as finish_type_id, ")
			sql.Append("finish_types.include_in_name AS include_in_name, ")
			sql.Append("finish_types.name as finish_type_name ")
			sql.Append("FROM products ")
			sql.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
			sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
			sql.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
			sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
			' active >= 0 excludes rows whose active value is -1, which are the rows
			' get_expired_unused_product_record looks for.
			sql.Append("WHERE products.active >= 0")

			' Each filter row must have filter_column, filter_value and instructor_id columns. A
			' Nothing table or an empty table adds no conditions.
			If Not IsNothing(dt_list_filters) Then
				If dt_list_filters.Rows.Count <> 0 Then

					sql.Append(" AND")
					' The counter only decides whether an AND goes before a condition. The first
					' condition uses the AND appended just above.
					Dim param_counter As Integer = 0
					For Each row As DataRow In dt_list_filters.Rows
						param_counter += 1
						'first, determine whether we are dealing with a numeric id or a string
						If IsNumeric(row.Item("filter_value").ToString) Then '*****Note we are using instructor_id here as the value is always unique. We need the unique element to ensure we are using a different string for each filter
							' IsNumeric also accepts decimals, and CInt rounds them to the nearest
							' even number on a tie. For example, "3.5" binds 4 and "2.5" binds 2.
							.Parameters.Add("@filter_value_" & row.Item("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(row.Item("filter_value").ToString)
						Else
							' Values that are not numeric are bound as text, so filter_column is
							' compared with a string parameter.
							.Parameters.Add("@filter_value_" & row.Item("instructor_id").ToString, MySqlDbType.VarChar).Value = row.Item("filter_value").ToString
						End If

						' With two filter rows the clause becomes " AND colA = @filter_value_x AND
						' colB = @filter_value_y", where x and y are the rows' instructor_id
						' values.
						If param_counter > 1 Then
							sql.Append(" AND")
						End If
						' filter_column goes into the SQL text as it stands, so it must be a valid
						' column reference in this join, for example products.range_id. Two rows
						' with the same instructor_id would register the same parameter name
						' twice.
						sql.Append(" " & row.Item("filter_column").ToString & " = @filter_value_" & row.Item("instructor_id").ToString)
					Next
				End If
			End If

			sql.Append(" " & order_string)

			.CommandText = sql.ToString

		End With

		' The adapter is created after the With block ends but still inside Using, so db_conn is
		' still open when Fill runs.
		Dim ds_output As New DataSet
		Dim da As MySqlDataAdapter = New MySqlDataAdapter With {
			.SelectCommand = db_comm
			}

		da.Fill(ds_output)

		db_conn.Close()
		db_conn.Dispose()

		dt_db_output = ds_output.Tables(0)

		Return dt_db_output
		End Using

	End Function
#End Region

#Region "get_expired_unused_product_record()"
	Public Shared Function get_expired_unused_product_record() As DataTable

		Dim dt_db_output As DataTable

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()
		Dim db_comm As New MySqlCommand
		db_comm.Connection = db_conn

		' The cutoff is one hour before the current local time. It is formatted to whole seconds
		' and parsed back, so 14:30:15.7 becomes 13:30:15.
		db_comm.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))

		Dim sql As New System.Text.StringBuilder

		sql.Append("SELECT ")
		sql.Append("products.*, ")
		sql.Append("ranges.range_name AS range_name, ")
		sql.Append("collections.collection_name AS collection_name, ")
		sql.Append("collections.id AS collection_id, ")
		sql.Append("finishes.finish_name AS finish_name, ")
		sql.Append("finishes.finish_code AS finish_code, ")
		sql.Append("finishes.r_value AS r_value, ")
		sql.Append("finishes.g_value AS g_value, ")
		sql.Append("finishes.b_value AS b_value, ")
		sql.Append("finishes.image_filename AS finish_image_filename, ")
		sql.Append("finish_types.id as finish_type_id, ")
		sql.Append("finish_types.include_in_name AS include_in_name, ")
		sql.Append("finish_types.name as finish_type_name ")
		sql.Append("FROM products ")
		sql.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
		sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
		sql.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
		sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
		' Only rows with active = -1 whose lock_timestamp is older than the cutoff match. A NULL
		' lock_timestamp never satisfies "<". LIMIT 1 with no ORDER BY returns at most one row,
		' and which one is not fixed.
		sql.Append("WHERE products.active =-1 AND products.lock_timestamp < @target_timestamp LIMIT 1")

		db_comm.CommandText = sql.ToString

		Dim ds As New DataSet
		Dim da As New MySqlDataAdapter
		da.SelectCommand = db_comm
		da.Fill(ds)

		db_conn.Close()
		db_conn.Dispose()

		dt_db_output = ds.Tables(0)

		Return dt_db_output
		End Using

	End Function
#End Region

#Region "Product Family"

#Region "get_product_family_by_id(ByVal product_family_id As Integer) As DataTable"
	Public Shared Function get_product_family_by_id(ByVal product_family_id As Integer) As DataTable

		Dim dt_db_output As DataTable

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()
		Dim db_comm As New MySqlCommand()
		db_comm.Connection = db_conn

		With db_comm

			' The family id is bound as Int16, so ids larger than that type cannot be passed here.
			.Parameters.Add("@id", MySqlDbType.Int16).Value = product_family_id

			' The id filter matches at most one row when id is unique, so the ORDER BY only
			' matters if it does not.
			.CommandText = "SELECT product_families.* " _
						 & "FROM product_families " _
						 & "WHERE " _
						 & "product_families.id = @id " _
						 & "ORDER BY product_families.name ASC"

			Dim ds As New DataSet
			Dim da As New MySqlDataAdapter
			da.SelectCommand = db_comm
			da.Fill(ds)

			db_conn.Close()
			db_conn.Dispose()

			dt_db_output = ds.Tables(0)

		End With

		Return dt_db_output
		End Using

	End Function
#End Region

#Region "save_product_family(ByRef this_product_family As product_family) As Integer"
	''' <summary>
	''' ID 0 marks an unsaved family. The result is the new id from the insert, or the existing ID
	''' after an update. This method never writes the new id back into the ByRef object, so callers
	''' must use the return value.
	''' </summary>
	Public Shared Function save_product_family(ByRef this_product_family As product_family) As Integer

		Dim return_val As Integer

		If this_product_family.ID = 0 Then 'this is a new object, add it

			return_val = add_product_family(this_product_family)

		Else 'this is an existing object, update it

			update_product_family(this_product_family)

			return_val = this_product_family.ID

		End If

		Return return_val

	End Function
#End Region

#Region "add_product_family(ByRef this_product_family As product_family) As Integer"
	''' <summary>
	''' The insert and the LAST_INSERT_ID query below must use the same open connection.
	''' LAST_INSERT_ID is tracked per connection, so a fresh connection would not see this insert's
	''' id.
	''' </summary>
	Private Shared Function add_product_family(ByRef this_product_family As product_family) As Integer

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()

		'insert into Database
		With New MySqlCommand

			.Connection = db_conn

			.Parameters.Add("@active", MySqlDbType.Int16).Value = this_product_family.active
			.Parameters.Add("@name", MySqlDbType.VarChar).Value = this_product_family.name
			' IsDate decides between the stored value and NULL. A lock_timestamp that does not
			' read as a date is saved as NULL instead of raising an error.
			If IsDate(this_product_family.lock_timestamp) Then
				.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_product_family.lock_timestamp
			Else
				.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
			End If
			.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_product_family.lock_user_id

			.CommandText = "INSERT INTO product_families (active, name, lock_timestamp, lock_user_id) " &
						   "values (@active, @name, @lock_timestamp, @lock_user_id)"

			' ExecuteNonQuery runs while db_conn is still open. The connection is closed only
			' after the id has been read back.
			.ExecuteNonQuery()

		End With

		'get new ID
		Dim db_comm_last_id As New MySqlCommand
		With db_comm_last_id
			.Connection = db_conn
			' The column returned is named with the literal expression text, which is why the
			' lookup below uses "LAST_INSERT_ID()" as the key.
			.CommandText = "SELECT LAST_INSERT_ID()"
		End With

		Dim ds_last_inserted As New DataSet
		Dim da As New MySqlDataAdapter
		da.SelectCommand = db_comm_last_id
		da.Fill(ds_last_inserted)

		db_conn.Close()
		db_conn.Dispose()

		' If the id query returns no row, the function returns 0. That is the same value
		' save_product_family treats as "not yet saved".
		Dim return_id As Integer = 0

		If ds_last_inserted.Tables(0).Rows.Count = 1 Then

			' LAST_INSERT_ID returns an unsigned 64-bit value, and CInt converts it to Integer. An
			' id beyond Integer range would throw here.
			return_id = CInt(ds_last_inserted.Tables(0).Rows(0)("LAST_INSERT_ID()"))

		End If

		Return return_id
		End Using

	End Function

#End Region

#Region "update_product_family(ByRef this_product_family As product_family)"
	''' <summary>
	''' Every column is overwritten from the object, including the lock fields. The caller must
	''' supply the complete current state, not only the changed fields.
	''' </summary>
	Private Shared Sub update_product_family(ByRef this_product_family As product_family)

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()

		With New MySqlCommand

			.Connection = db_conn

			' The WHERE clause matches on the object's ID. An ID that matches no row updates
			' nothing, and no error is raised.
			.Parameters.Add("@id", MySqlDbType.Int16).Value = this_product_family.ID
			.Parameters.Add("@active", MySqlDbType.Int16).Value = this_product_family.active
			.Parameters.Add("@name", MySqlDbType.VarChar).Value = this_product_family.name
			' This follows the same rule as the insert: a lock_timestamp that fails IsDate is
			' stored as NULL.
			If IsDate(this_product_family.lock_timestamp) Then
				.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_product_family.lock_timestamp
			Else
				.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
			End If
			.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_product_family.lock_user_id

			.CommandText = "UPDATE product_families SET " &
						   "active=@active, " &
						   "name=@name, " &
						   "lock_timestamp=@lock_timestamp, " &
						   "lock_user_id=@lock_user_id " &
						   "WHERE id=@id"

			.ExecuteNonQuery()

		End With

		db_conn.Close()
		db_conn.Dispose()
		End Using

	End Sub
#End Region

#Region "product_family_name_duplicate_count(ByVal product_family_name As String, ByVal existing_id As Integer) As DataTable"
	''' <summary>
	''' Counts other families with the same name. Excluding existing_id stops a family being counted
	''' as its own duplicate when edited. A new family passes 0, so every family with that name is
	''' counted. The single row holds duplicate_count, and 0 means the name is free.
	''' </summary>
	Public Shared Function product_family_name_duplicate_count(ByVal product_family_name As String, ByVal existing_id As Integer) As DataTable

		Dim dt_db_output As DataTable

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()
		Dim db_comm As New MySqlCommand()
		db_comm.Connection = db_conn

		With db_comm

			.Parameters.Add("@name", MySqlDbType.VarChar).Value = product_family_name
			.Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id

			' Whether names differing only in case or trailing spaces count as equal depends on
			' the column's collation, not on this code.
			.CommandText = "SELECT count(*) AS duplicate_count FROM product_families " _
						 & "WHERE name=@name AND id<>@existing_id"

			Dim ds As New DataSet
			Dim da As New MySqlDataAdapter
			da.SelectCommand = db_comm
			da.Fill(ds)

			db_conn.Close()
			db_conn.Dispose()

			dt_db_output = ds.Tables(0)

		End With

		Return dt_db_output
		End Using

	End Function
#End Region

#Region "get_all_index_items_product_family_collection()"
	Public Shared Function get_all_index_items_product_family_collection() As DataTable

		Dim dt_db_output As DataTable

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()
		Dim db_comm As New MySqlCommand()
		db_comm.Connection = db_conn

		' active >= 0 lists active and inactive families but leaves out rows with -1.
		db_comm.CommandText = "SELECT * FROM product_families WHERE active >=0 ORDER BY name ASC"

		Dim ds_output As New DataSet
		Dim da As MySqlDataAdapter = New MySqlDataAdapter With {
			.SelectCommand = db_comm
			}

		da.Fill(ds_output)

		db_conn.Close()
		db_conn.Dispose()

		dt_db_output = ds_output.Tables(0)

		Return dt_db_output
		End Using

	End Function
#End Region

#Region "get_active_product_families()"
	Public Shared Function get_active_product_families() As DataTable

		Dim dt_db_output As DataTable

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()
		Dim db_comm As New MySqlCommand()
		db_comm.Connection = db_conn

		' Only families with active = 1 are returned here.
		db_comm.CommandText = "SELECT * FROM product_families WHERE active=1 ORDER BY name ASC"

		Dim ds_output As New DataSet
		Dim da As MySqlDataAdapter = New MySqlDataAdapter With {
			.SelectCommand = db_comm
			}

		da.Fill(ds_output)

		db_conn.Close()
		db_conn.Dispose()

		dt_db_output = ds_output.Tables(0)

		Return dt_db_output
		End Using

	End Function

#End Region

#Region "get_active_product_families_linked_to_redundant_collections()"
	Public Shared Function get_active_product_families_linked_to_redundant_collections() As DataTable

		Dim dt_db_output As DataTable

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()
		Dim db_comm As New MySqlCommand()
		db_comm.Connection = db_conn

		With db_comm

			Dim sql As New System.Text.StringBuilder
			' Only active families with at least one row in redundant_product_family_collections
			' are returned. A family listed there several times still appears once, because IN
			' does not multiply rows.
			sql.Append("SELECT product_families.* From product_families WHERE product_families.active=1 AND product_families.id IN ")
			sql.Append("(")
			sql.Append("SELECT redundant_product_family_collections.product_family_id FROM redundant_product_family_collections")
			sql.Append(")")

			.CommandText = sql.ToString

			Dim ds_output As New DataSet
			Dim da As MySqlDataAdapter = New MySqlDataAdapter With {
				.SelectCommand = db_comm
			}

			da.Fill(ds_output)

			db_conn.Close()
			db_conn.Dispose()

			dt_db_output = ds_output.Tables(0)

		End With

		Return dt_db_output
		End Using

	End Function
#End Region

#Region "get_product_family_csv_by_collection_id_csv()"
	Public Shared Function get_product_family_csv_by_collection_id_csv(ByVal collection_id_csv As String) As String

		Dim out_pf_id_csv As String

		Dim dummy_string As String = String.Empty

		' An input that is empty or only spaces skips the database entirely.
		If collection_id_csv.Trim.Length <> 0 Then

			Dim dt_output As DataTable

			Using db_conn As MySqlConnection = databutler.OpenDbConnection()
			Dim db_comm As New MySqlCommand
			db_comm.Connection = db_conn

			With db_comm

				Dim sql_where As New System.Text.StringBuilder
				' An input of "3, 5" splits into "3" and " 5". After trimming, these become
				' @collection_id_0 = "3" and @collection_id_1 = "5", joined with OR.
				Dim collection_ids() As String = Split(collection_id_csv, ",")
				For id_index As Integer = 0 To collection_ids.Length - 1
					If id_index > 0 Then
						sql_where.Append(" OR ")
					End If
					sql_where.Append("product_family_collections.collection_id = @collection_id_" & id_index)
					' The ids are bound as VarChar, and MySQL converts them when comparing with
					' the collection_id column.
					.Parameters.Add("@collection_id_" & id_index, MySqlDbType.VarChar).Value = collection_ids(id_index).Trim
				Next

				Dim sql As New System.Text.StringBuilder
				' With no GROUP BY, the aggregate always returns exactly one row. DISTINCT removes
				' repeated family ids, and the ids come back as one comma-separated string.
				sql.Append("SELECT GROUP_CONCAT(DISTINCT product_family_collections.product_family_id SEPARATOR ',') AS product_family_id_csv FROM product_family_collections ")
				sql.Append("WHERE (" & sql_where.ToString & ")")
				.CommandText = sql.ToString

				Dim ds As New DataSet
				Dim da As New MySqlDataAdapter
				da.SelectCommand = db_comm
				da.Fill(ds)

				db_conn.Close()
				db_conn.Dispose()

				dt_output = ds.Tables(0)

			End With

			' When nothing matches, GROUP_CONCAT returns NULL, and the DBNull's ToString gives an
			' empty string. The result can therefore be passed straight to
			' get_product_families_by_id_csv, which takes the same comma-separated form.
			out_pf_id_csv = dt_output.Rows(0).Item("product_family_id_csv").ToString.Trim
			End Using

		Else
			out_pf_id_csv = dummy_string
		End If

		Return out_pf_id_csv

	End Function
#End Region

#Region "get_product_families_by_id_csv()"
	Public Shared Function get_product_families_by_id_csv(ByVal product_family_id_csv As String) As DataTable

		Dim dt_db_output As DataTable

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()
		Dim db_comm As New MySqlCommand()
		db_comm.Connection = db_conn

		With db_comm

			Dim sql_where As New System.Text.StringBuilder
			' There is no empty-input guard here, unlike the collection lookup above. An empty csv
			' still splits into one empty element and binds one empty parameter.
			Dim product_family_ids() As String = Split(product_family_id_csv, ",")
			For id_index As Integer = 0 To product_family_ids.Length - 1
				If id_index > 0 Then
					sql_where.Append(" OR ")
				End If
				sql_where.Append("product_families.id = @product_family_id_" & id_index)
				' Each id gets its own numbered parameter, so the number of OR terms always equals
				' the number of comma-separated entries.
				.Parameters.Add("@product_family_id_" & id_index, MySqlDbType.VarChar).Value = product_family_ids(id_index).Trim
			Next

			Dim sql As New System.Text.StringBuilder
			' Inactive families are filtered out even if their ids are in the list, so the table
			' can have fewer rows than ids were passed.
			sql.Append("SELECT * FROM product_families WHERE active=1 AND (" & sql_where.ToString & ") ORDER BY name ASC")
			.CommandText = sql.ToString

			Dim ds_output As New DataSet
			Dim da As MySqlDataAdapter = New MySqlDataAdapter With {
			.SelectCommand = db_comm
			}

			da.Fill(ds_output)

			db_conn.Close()
			db_conn.Dispose()

			dt_db_output = ds_output.Tables(0)

		End With

		Return dt_db_output
		End Using

	End Function
#End Region

#End Region

#Region "Product Family Collection"

#Region "get_product_family_coll_by_id(ByVal product_family_coll_id As Integer) As DataTable"
	Public Shared Function get_product_family_coll_by_id(ByVal product_family_coll_id As Integer) As DataTable

		Dim dt_db_output As DataTable

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()
		Dim db_comm As New MySqlCommand()
		db_comm.Connection = db_conn

		With db_comm

			' The lookup is by the link row's own id, not by family or collection. At most one row
			' comes back when id is unique.
			.Parameters.Add("@id", MySqlDbType.Int16).Value = product_family_coll_id

			Dim sql As New System.Text.StringBuilder
			sql.Append("SELECT ")
			sql.Append("product_family_collections.* ")
			sql.Append("FROM product_family_collections ")
			sql.Append("WHERE product_family_collections.id = @id")

			.CommandText = sql.ToString

			Dim ds As New DataSet
			Dim da As New MySqlDataAdapter
			da.SelectCommand = db_comm
			da.Fill(ds)

			db_conn.Close()
			db_conn.Dispose()

			dt_db_output = ds.Tables(0)

		End With

		Return dt_db_output
		End Using

	End Function
#End Region

#Region "get_product_family_coll_by_collection_id(ByVal collection_id As Integer) As DataTable"
	Public Shared Function get_product_family_coll_by_collection_id(ByVal collection_id As Integer) As DataTable

		Dim dt_db_output As DataTable

		Using db_conn As MySqlConnection = databutler.OpenDbConnection()
		Dim db_comm As New MySqlCommand()
		db_comm.Connection = db_conn

		With db_comm

			' One collection can be linked to several families, so this can return several link
			' rows or none.
			.Parameters.Add("@collection_id", MySqlDbType.Int16).Value = collection_id

			Dim sql As New System.Text.StringBuilder
			sql.Append("SELECT ")
			sql.Append("product_family_collections.* ")
			sql.Append("FROM product_family_collections ")
			sql.Append("WHERE product_family_collections.collection_id = @collection_id")

			.CommandText = sql.ToString

			Dim ds As New DataSet
			Dim da As New MySqlDataAdapter
			da.SelectCommand = db_comm
			da.Fill(ds)

			db_conn.Close()
			db_conn.Dispose()

			dt_db_output = ds.Tables(0)

		End With

		Return dt_db_output
		End Using

	End Function
#End Region

#Region "save_product_family_coll(ByRef this_product_family_coll As product_family_coll) As Integer"
	''' <summary>
	''' ID 0 means a new link row: the add path's return value is passed back. Any other ID runs the
	''' update path and returns that ID unchanged, the same as save_product_family.
	''' </summary>
	Public Shared Function save_product_family_coll(ByRef this_product_family_coll As product_family_coll) As Integer

		Dim return_val As Integer

		If this_product_family_coll.ID = 0 Then 'this is a new object, add it

			return_val = add_product_family_coll(this_product_family_coll)

		Else 'this is an existing object, update it

			update_product_family_coll(this_product_family_coll)

			return_val = this_product_family_coll.ID

		End If

		Return return_val

	End Function
#End Region

#End Region

End Class
