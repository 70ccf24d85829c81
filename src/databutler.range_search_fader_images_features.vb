Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class databutler

	Public Shared Sub range_unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		With dbcomm
			.Connection = dbconn
			.Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id 'set up the parameter
			If Not IsNothing(target_lock_timestamp) Then 'validate on the timestamp if it is set
				.Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss") 'check that the timestamp cookie for the interface
				.CommandText = "UPDATE ranges SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
			Else 'no timestamp given, just unlock
				.CommandText = "UPDATE ranges SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
			End If
		End With
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Sub

	Public Shared Function get_range_search_results_dt(ByVal finish_types_csv As String) As DataTable
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		dbcomm.Connection = dbconn 'set the command object connection
		With dbcomm
			Dim sb As New System.Text.StringBuilder 'set up the string builder
			Dim ft_sb As New System.Text.StringBuilder 'set up the finish types StringBuilder
			If finish_types_csv.Trim.Length <> 0 Then
				Dim finish_type_ids() As String = finish_types_csv.Split(","c)
				For i As Integer = 0 To finish_type_ids.Length - 1
					If i > 0 Then ft_sb.Append(" OR ")
					ft_sb.Append("finishes.finish_type_id=@finish_type_id_" & i)
					.Parameters.Add("@finish_type_id_" & i, MySqlDbType.VarChar).Value = finish_type_ids(i)
				Next
			End If
			sb.Append("SELECT ")
			sb.Append("ranges.*, ") 'Range information
			sb.Append("collections.collection_name as collection_name,") 'Collection information
			sb.Append("range_product_images.image_filename as door_image_filename ") 'image information
			sb.Append("FROM ranges ") 'from rangesposts
			sb.Append("LEFT join collections on collections.id=ranges.collection_id ") 'join to the collections table
			sb.Append("LEFT join range_product_images on range_product_images.range_id=ranges.id and range_product_images.search_image=1 ") 'join to the images table
			sb.Append("WHERE ranges.active = 1 ") 'we want the enabled items
			sb.Append("AND ranges.id IN (SELECT products.range_id FROM products WHERE products.finish_id IN (SELECT finishes.id FROM finishes WHERE " & ft_sb.ToString & " )) ") 'filter based on finish type
			sb.Append("GROUP BY ranges.id") 'exclude any duplicate entries
			.CommandText = sb.ToString 'set the command text
		End With
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Return this_dataset.Tables(0) 'return the datatable
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function
	Public Shared Function get_active_public_site_ranges_dt() As DataTable
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		dbcomm.Connection = dbconn 'set the command object connection
		With dbcomm
			Dim sb As New System.Text.StringBuilder 'set up the string builder
			sb.Append("SELECT ")
			sb.Append("ranges.*, ") 'Range information
			sb.Append("collections.collection_name as collection_name,") 'Collection information
			sb.Append("range_product_images.image_filename as door_image_filename ") 'image information
			sb.Append("FROM ranges ") 'from rangesposts
			sb.Append("LEFT join collections on collections.id=ranges.collection_id ") 'join to the collections table
			sb.Append("LEFT join range_product_images on range_product_images.range_id=ranges.id and range_product_images.search_image=1 ") 'join to the images table
			sb.Append("WHERE collections.active = 1 AND collections.public_item=1 AND ranges.active = 1 AND ranges.public_item=1 And collections.display_on_sydavia_site=1 ") 'we want the enabled items
			sb.Append("GROUP BY ranges.id") 'exclude any duplicate entries
			.CommandText = sb.ToString 'set the command text
		End With
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Return this_dataset.Tables(0) 'return the datatable
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function
	Public Shared Function get_active_public_finish_types_by_range_id_finish_types_csv_dt(ByVal target_range_id As Integer, ByVal finish_types_csv As String) As DataTable
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		dbcomm.Connection = dbconn 'set the command object connection
		With dbcomm
			.Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id 'set the prepared statement parameters
			Dim sb As New System.Text.StringBuilder 'set up the string builder
			Dim ft_sb As New System.Text.StringBuilder 'set up the finish types StringBuilder
			If finish_types_csv.Trim.Length <> 0 Then
				Dim finish_type_ids() As String = finish_types_csv.Split(","c)
				For i As Integer = 0 To finish_type_ids.Length - 1
					If i > 0 Then ft_sb.Append(" OR ")
					ft_sb.Append("finish_types.id=@finish_type_id_" & i)
					.Parameters.Add("@finish_type_id_" & i, MySqlDbType.VarChar).Value = finish_type_ids(i)
				Next
			End If

			sb.AppendLine("SELECT finish_types.* FROM finish_types ")
			sb.AppendLine("WHERE (" & ft_sb.ToString & ") AND finish_types.active=1 AND finish_types.public_item=1 AND finish_types.id in ")
			sb.AppendLine("	( ")
			sb.AppendLine("		SELECT finishes.finish_type_id FROM finishes WHERE finishes.active=1 AND finishes.public_item=1 AND finishes.id in ") 'only select from active+public finishes
			sb.AppendLine("			( ")
			sb.AppendLine("				SELECT products.finish_id FROM products WHERE products.range_id=@target_range_id AND products.active=1 AND products.public_item=1 ") 'only select from active+public products
			sb.AppendLine("				AND products.range_id IN ") 'glue to the range_id
			sb.AppendLine("					( ")
			sb.AppendLine("						SELECT ranges.id FROM ranges WHERE ranges.active=1 AND ranges.public_item=1 AND ranges.collection_id IN ") 'constrain the range to be active + public
			sb.AppendLine("						( ")
			sb.AppendLine("							SELECT collections.id FROM collections WHERE collections.active=1 AND collections.public_item=1 ") 'constrain the collections to be active + public
			sb.AppendLine("						) ")
			sb.AppendLine("					) ")
			sb.AppendLine("			) ")
			sb.AppendLine("	) ")
			sb.AppendLine("ORDER BY finish_types.name ASC ") 'sort by the finish name
			.CommandText = sb.ToString 'set the command text
		End With
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Return this_dataset.Tables(0) 'return the datatable
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function
	Public Shared Function get_range_associates_by_range_id(ByVal range_id As Integer) As DataTable
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		dbcomm.Connection = dbconn 'set the command object connection
		With dbcomm
			.Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id 'set the prepared statement parameters

			Dim sb As New System.Text.StringBuilder 'set up the string builder
			sb.Append("SELECT ranges.*, collections.collection_name AS collection_name FROM ranges LEFT JOIN collections ON ranges.collection_id=collections.id WHERE ")
			sb.Append("ranges.id in (select associated_ranges.range_2_id from associated_ranges where associated_ranges.range_1_id=@range_id) ")
			sb.Append("or ")
			sb.Append("ranges.id in (select associated_ranges.range_1_id from associated_ranges where associated_ranges.range_2_id=@range_id)")
			.CommandText = sb.ToString 'set the command text
		End With
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Return this_dataset.Tables(0) 'return the datatable
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function

	Public Shared Function construct_multi_collection_id_sql_statement(ByVal collection_id_csv As String) As String
		Dim collection_id_array() As String = Split(collection_id_csv, ",")
		Dim min_array_element_count As Integer = 0
		Dim max_array_element_count As Integer = UBound(collection_id_array, 1)
		Dim ret_str As String = " ("
		For min_array_element_count = 0 To max_array_element_count
			ret_str += "collection_id = " & Long.Parse(collection_id_array(min_array_element_count).Trim).ToString & " OR "
		Next
		If Right(ret_str, 3) = "OR " Then ret_str = Left(ret_str, Len(ret_str) - 3)
		ret_str += ")"
		Return ret_str
	End Function
	Public Shared Function get_report_ranges_dt() As DataTable
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		dbcomm.Connection = dbconn 'set the command object connection
		With dbcomm

			Dim sb As New System.Text.StringBuilder 'set up the string builder
			sb.Append("SELECT ")
			sb.Append("ranges.*, ") 'Range information
			sb.Append("collections.collection_name as collection_name,") 'Collection information
			sb.Append("range_product_images.image_filename as door_image_filename ") 'image information
			sb.Append("FROM ranges ") 'from rangesposts
			sb.Append("LEFT join collections on collections.id=ranges.collection_id ") 'join to the collections table
			sb.Append("LEFT join range_product_images on range_product_images.range_id=ranges.id and range_product_images.search_image=1 ") 'join to the images table
			sb.Append("WHERE ranges.active = 1 AND collections.active=1 AND collections.display_on_sydavia_site=1 ") 'we want the enabled items
			sb.Append("GROUP BY ranges.id ORDER BY ranges.range_name ASC") 'exclude any duplicate entries

			.CommandText = sb.ToString 'set the command text
		End With
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Return this_dataset.Tables(0) 'return the datatable
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function

	Public Shared Function get_range_fader_image_by_id(ByVal range_image_id As Integer) As DataTable
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		dbcomm.Connection = dbconn 'set the command object connection
		With dbcomm
			.Parameters.Add("@id", MySqlDbType.Int16).Value = range_image_id 'set up the parameter
			Dim sb As New System.Text.StringBuilder 'set up the string builder
			sb.Append("SELECT ")
			sb.Append("range_fader_images.*, ")
			sb.Append("ranges.range_name AS range_name, ")
			sb.Append("collections.collection_name AS collection_name ")
			sb.Append(" FROM range_fader_images ")
			sb.Append("LEFT JOIN ranges on range_fader_images.range_id=ranges.id ")
			sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_fader_images.range_id) ")
			sb.Append("WHERE range_fader_images.id=@id ORDER BY collection_name ASC, range_name ASC ")
			.CommandText = sb.ToString 'set the command text
		End With
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Return this_dataset.Tables(0) 'return the datatable
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function

	Public Shared Function save_range_fader_image(ByRef this_range_fader_image As range_fader_image) As Integer
		'check if we are saving a new record, or updating an existing one
		If this_range_fader_image.ID = 0 Then
			Return add_range_fader_image(this_range_fader_image) 'no ID yet, add the record and return the new ID
		Else
			update_range_fader_image(this_range_fader_image) 'ID set, update the record, no need to return
			Return this_range_fader_image.ID
		End If
	End Function

	Private Shared Function add_range_fader_image(ByRef this_range_fader_image As range_fader_image) As Integer
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		With dbcomm
			.Connection = dbconn 'set the command object connection
			.Parameters.Add("@active", MySqlDbType.Int16).Value = this_range_fader_image.active
			.Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_range_fader_image.range_id
			.Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_range_fader_image.image_filename
			.Parameters.Add("@image_position", MySqlDbType.Int16).Value = this_range_fader_image.image_position
			.Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_range_fader_image.display_order
			'lock_timestamp comes from the model as an object from CDate (eg Date)
			If IsDate(this_range_fader_image.lock_timestamp) Then
				.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_range_fader_image.lock_timestamp
			Else
				.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
			End If
			.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_range_fader_image.lock_user_id
			.CommandText = "INSERT INTO range_fader_images (active, range_id, image_filename, image_position, display_order, lock_timestamp, lock_user_id) values (@active, @range_id, @image_filename, @image_position, @display_order, @lock_timestamp, @lock_user_id)"
			.ExecuteNonQuery() 'run the command without refilling a dataset/datatable
		End With

		'In order to obtain the new ID, we run a second command on the same connection that retrieves the last inserted ID from the DB for this table
		Dim dbcomm2 As New MySqlCommand 'prep the second command object
		dbcomm2.Connection = dbconn 'set the command object connection
		dbcomm2.CommandText = "SELECT LAST_INSERT_ID()"
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm2 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection

		Dim new_id As Integer = 0
		If this_dataset.Tables(0).Rows.Count = 1 Then new_id = CInt(this_dataset.Tables(0).Rows(0).Item("LAST_INSERT_ID()")) 'this should always be the case
		Return new_id 'return the new ID
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function

	Private Shared Sub update_range_fader_image(ByRef this_range_fader_image As range_fader_image)
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		With dbcomm
			.Connection = dbconn 'set the command object connection
			.Parameters.Add("@id", MySqlDbType.Int16).Value = this_range_fader_image.ID
			.Parameters.Add("@active", MySqlDbType.Int16).Value = this_range_fader_image.active
			.Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_range_fader_image.range_id
			.Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_range_fader_image.image_filename
			.Parameters.Add("@image_position", MySqlDbType.Int16).Value = this_range_fader_image.image_position
			.Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_range_fader_image.display_order
			If IsDate(this_range_fader_image.lock_timestamp) Then
				.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_range_fader_image.lock_timestamp
			Else
				.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
			End If
			.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_range_fader_image.lock_user_id
			.CommandText = "UPDATE range_fader_images SET active=@active, range_id=@range_id, image_filename=@image_filename, image_position=@image_position, display_order=@display_order, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
			.ExecuteNonQuery() 'run the command without refilling a dataset/datatable
		End With
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Sub

	Public Shared Function get_range_fader_images_by_range_id(ByVal range_id As Integer) As DataTable
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		dbcomm.Connection = dbconn 'set the command object connection
		With dbcomm
			.Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id 'set up the parameters
			Dim sb As New System.Text.StringBuilder 'set up the string builder
			sb.Append("SELECT ")
			sb.Append("range_fader_images.*, ")
			sb.Append("ranges.range_name AS range_name, ")
			sb.Append("collections.collection_name AS collection_name ")
			sb.Append(" FROM range_fader_images ")
			sb.Append("LEFT JOIN ranges on range_fader_images.range_id=ranges.id ")
			sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_fader_images.range_id) ")
			sb.Append("WHERE range_fader_images.active >= 0 AND range_fader_images.range_id=@range_id ORDER BY range_fader_images.display_order ASC")
			.CommandText = sb.ToString 'set the command text
		End With
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Return this_dataset.Tables(0) 'return the datatable
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function
	Public Shared Sub delete_range_fader_image(ByVal range_image_id As Integer)
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		With dbcomm
			.Connection = dbconn 'set the command object connection
			.Parameters.Add("@id", MySqlDbType.Int16).Value = range_image_id 'set the parameters
			.CommandText = "DELETE FROM range_fader_images WHERE id=@id" 'do the command
		End With
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Sub

	Public Shared Function get_range_fader_images_by_image_id_csv(ByVal image_id_csv As String) As DataTable
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		dbcomm.Connection = dbconn 'set the command object connection
		With dbcomm
			Dim sb As New System.Text.StringBuilder 'set up the string builder
			Dim rp_sb As New System.Text.StringBuilder 'set up the extra operators string builder
			Dim image_ids() As String = image_id_csv.Split(","c)
			For i As Integer = 0 To image_ids.Length - 1
				If i > 0 Then rp_sb.Append(" OR ")
				rp_sb.Append("range_fader_images.image_filename=@image_id_" & i)
				If IsNumeric(image_ids(i)) Then
					.Parameters.Add("@image_id_" & i, MySqlDbType.Decimal).Value = CDec(image_ids(i))
				Else
					.Parameters.Add("@image_id_" & i, MySqlDbType.VarChar).Value = image_ids(i)
				End If
			Next
			sb.Append("SELECT ")
			sb.Append("range_fader_images.*, ")
			sb.Append("ranges.range_name AS range_name, ")
			sb.Append("collections.collection_name AS collection_name ")
			sb.Append("FROM range_fader_images ")
			sb.Append("LEFT JOIN ranges on range_fader_images.range_id=ranges.id ")
			sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_fader_images.range_id) ")
			sb.Append("WHERE ")
			sb.Append(rp_sb.ToString)
			.CommandText = sb.ToString 'set the command text
		End With
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Return this_dataset.Tables(0) 'return the datatable
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function


	Public Shared Function get_all_index_items_range_fader_images_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		dbcomm.Connection = dbconn 'set the command object connection
		Dim sb As New System.Text.StringBuilder 'set up the string builder for the filters (we need to do the filters below, and then add into this string in the right order)
		sb.Append("SELECT ")
		sb.Append("range_fader_images.*, ")
		sb.Append("ranges.range_name AS range_name, ")
		sb.Append("collections.collection_name AS collection_name ")
		sb.Append(" FROM range_fader_images ")
		sb.Append("LEFT JOIN ranges on range_fader_images.range_id=ranges.id ")
		sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_fader_images.range_id) ")
		sb.Append("WHERE range_fader_images.active >= 0") 'we want the enabled items
		'Add in the filtering
		If Not IsNothing(dt_list_filters) Then 'only run if a dt_list_filters list is submitted
			If Not dt_list_filters.Rows.Count = 0 Then
				sb.Append(" AND")
				Dim min_target_filter As Integer = 0

				'loop through the filters in the list
				For Each dr As DataRow In dt_list_filters.Rows
					min_target_filter += 1
					If IsNumeric(dr.Item("filter_value").ToString) Then
						dbcomm.Parameters.Add("@filter_value_" & dr.Item("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(dr.Item("filter_value").ToString) 'set up the filter parameter
					Else
						dbcomm.Parameters.Add("@filter_value_" & dr.Item("instructor_id").ToString, MySqlDbType.VarChar).Value = dr.Item("filter_value").ToString 'set up the filter parameter
					End If
					If min_target_filter > 1 Then sb.Append(" AND")
					sb.Append(" " & dr.Item("filter_column").ToString & " = @filter_value_" & dr.Item("instructor_id").ToString)
				Next
			End If
		End If
		sb.Append(" " & order_string) 'string has preceding whitespace
		dbcomm.CommandText = sb.ToString 'set the command text
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Return this_dataset.Tables(0) 'return the datatable
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function

	Public Shared Function get_expired_unused_range_fader_image_record() As DataTable
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		dbcomm.Connection = dbconn 'set the command object connection
		With dbcomm
			.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss")) ' set the target timestamp
			Dim sb As New System.Text.StringBuilder 'set up the string builder
			sb.Append("SELECT ")
			sb.Append("range_fader_images.*, ")
			sb.Append("ranges.range_name AS range_name, ")
			sb.Append("collections.collection_name AS collection_name ")
			sb.Append(" FROM range_fader_images ")
			sb.Append("LEFT JOIN ranges on range_fader_images.range_id=ranges.id ")
			sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_fader_images.range_id) ")
			sb.Append("WHERE range_fader_images.active =-1 AND range_fader_images.lock_timestamp < @target_timestamp LIMIT 1")
			.CommandText = sb.ToString 'set the command text
		End With
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Return this_dataset.Tables(0) 'return the datatable
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function

	Public Shared Function get_range_feature_by_id(ByVal range_feature_id As Integer) As DataTable
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		dbcomm.Connection = dbconn 'set the command object connection
		With dbcomm
			.Parameters.Add("@id", MySqlDbType.Int16).Value = range_feature_id 'set up the parameters
			Dim sb As New System.Text.StringBuilder 'set up the string builder
			sb.Append("SELECT ")
			sb.Append("range_features.*, ")
			sb.Append("ranges.range_name AS range_name, ")
			sb.Append("collections.collection_name AS collection_name, ")
			sb.Append("features.name as feature_name, ")
			sb.Append("features.description AS feature_description ")
			sb.Append("FROM range_features ")
			sb.Append("LEFT JOIN ranges on range_features.range_id=ranges.id ")
			sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_features.range_id) ")
			sb.Append("LEFT JOIN features ON range_features.feature_id=features.id ")
			sb.Append("WHERE range_features.id = @id ORDER BY collection_name ASC, range_name ASC")
			.CommandText = sb.ToString 'set the command text
		End With
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection
		Return this_dataset.Tables(0) 'return the datatable
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function
	Public Shared Function save_range_feature(ByRef this_range_feature As range_feature) As Integer
		'check if we are saving a new record, or updating an existing one
		If this_range_feature.ID = 0 Then
			Return add_range_feature(this_range_feature) 'no ID yet, add the record and return the new ID
		Else
			update_range_feature(this_range_feature) 'ID set, update the record, no need to return
			Return this_range_feature.ID
		End If
	End Function
	Private Shared Function add_range_feature(ByRef this_range_feature As range_feature) As Integer
		Dim dbconn As MySqlConnection = OpenDbConnection() 'open the db connection
		Try
		Dim dbcomm As New MySqlCommand 'prep the command object
		With dbcomm
			.Connection = dbconn 'set the command object connection
			.Parameters.Add("@active", MySqlDbType.Int16).Value = this_range_feature.active
			.Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_range_feature.range_id
			.Parameters.Add("@feature_id", MySqlDbType.Int16).Value = this_range_feature.feature_id
			'lock_timestamp comes from the model as an object from CDate (eg Date)
			If IsDate(this_range_feature.lock_timestamp) Then
				.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_range_feature.lock_timestamp
			Else
				.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
			End If
			.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_range_feature.lock_user_id
			.CommandText = "INSERT INTO range_features (active, range_id, feature_id, lock_timestamp, lock_user_id) values (@active, @range_id, @feature_id, @lock_timestamp, @lock_user_id)"
			.ExecuteNonQuery() 'run the command without refilling a dataset/datatable
		End With

		'In order to obtain the new ID, we run a second command on the same connection that retrieves the last inserted ID from the DB for this table
		Dim dbcomm2 As New MySqlCommand 'prep the second command object
		dbcomm2.Connection = dbconn 'set the command object connection
		dbcomm2.CommandText = "SELECT LAST_INSERT_ID()"
		Dim dbdataadapt As New MySqlDataAdapter 'prepare the data adapter object
		dbdataadapt.SelectCommand = dbcomm2 'set the data adapter command
		Dim this_dataset As New DataSet 'prepare the dataset object
		dbdataadapt.Fill(this_dataset) 'fill the dataset
		dbconn.Close() 'close the db connection
		dbconn.Dispose() 'dispose the db connection

		Dim new_id As Integer = 0
		If this_dataset.Tables(0).Rows.Count = 1 Then new_id = CInt(this_dataset.Tables(0).Rows(0).Item("LAST_INSERT_ID()")) 'this should always be the case
		Return new_id 'return the new ID
		Finally
			dbconn.Dispose() 'dispose the db connection
		End Try
	End Function

End Class
