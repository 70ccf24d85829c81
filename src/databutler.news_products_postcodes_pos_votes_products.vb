Imports MySql
Imports MySql.Data
Imports MySql.Data.MySqlClient

Partial Public Class databutler
#Region "news_products"
    ''' <summary>
    ''' Builds the news-product list: each news_products row is LEFT JOINed to its product, range,
    ''' collection, finish and finish type. Missing links therefore give NULL columns rather than
    ''' dropping the row. The connection is opened before the Try and closed in Finally, so it is
    ''' released even when the query fails.
    ''' </summary>
    Public Shared Function get_all_index_items_news_product_collection_dt(order_string As String, optional dt_list_filters as DataTable = Nothing) As DataTable
        Dim cn As MySqlConnection = OpenDbConnection()
        Try
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            Dim stmt As New System.Text.StringBuilder
            stmt.Append("SELECT ")
            stmt.Append("news_products.*, ")
            stmt.Append("products.range_id AS range_id, ")
            stmt.Append("ranges.range_name AS range_name, ")
            stmt.Append("collections.collection_name AS collection_name, ")
            stmt.Append("collections.id AS collection_id, ")
            stmt.Append("products.finish_id AS finish_id, ")
            stmt.Append("finishes.finish_name AS finish_name,")
            stmt.Append("finish_types.id as finish_type_id,")
            stmt.Append("finish_types.include_in_name AS include_in_name, ")
            stmt.Append("finish_types.name as finish_type_name ")
            stmt.Append("FROM news_products ")
            stmt.Append("LEFT JOIN products ON news_products.product_id=products.id ")
            stmt.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            ' The subquery picks the collection_id of the product's own range. A product with no
            ' range, or a range with no collection, leaves the collection columns NULL.
            stmt.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            stmt.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            stmt.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' Rows with active = -1 are left out here; get_expired_unused_news_product_record
            ' selects exactly those rows. Any extra filters below are appended after this clause,
            ' joined by AND.
            stmt.Append("WHERE news_products.active >=0")
            ' A Nothing table or one with no rows adds no filter at all. The statement then ends
            ' after the active test.
            if Not IsNothing(dt_list_filters)
                If dt_list_filters.Rows.Count <> 0 Then
                    ' The first AND joins the filter block to the active test. Later ANDs are
                    ' added inside the loop only from the second row on, so the clause never ends
                    ' with a dangling AND.
                    stmt.Append(" AND")
                    Dim list_filter_count As Integer = 0
                    For Each list_filter_item As DataRow In dt_list_filters.Rows
                        list_filter_count = list_filter_count + 1
                        ' The value is bound as Int16 when IsNumeric accepts its text, and as
                        ' VarChar otherwise. For example, "12" binds the number 12 and "Draft"
                        ' binds the string. CInt rounds any fractional numeric text.
                        If IsNumeric(list_filter_item("filter_value").ToString) Then
                            ' The parameter name is built from the row's instructor_id. Each
                            ' filter row therefore needs a distinct instructor_id, or two rows
                            ' would produce the same parameter name.
                            .Parameters.Add("@filter_value_" & list_filter_item("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(list_filter_item("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & list_filter_item("instructor_id").ToString, MySqlDbType.VarChar).Value = list_filter_item("filter_value").ToString
                        End If
                        If list_filter_count > 1 Then
                            stmt.Append(" AND")
                        End If
                        ' filter_column is written into the SQL as text, so it must be a valid
                        ' column reference for this join. With rows (colA, 5) and (colB, 9), the
                        ' clause becomes "WHERE news_products.active >=0 AND colA =
                        ' @filter_value_5 AND colB = @filter_value_9".
                        stmt.Append(" " & list_filter_item("filter_column").ToString & " = @filter_value_" & list_filter_item("instructor_id").ToString)
                    Next
                End If
            end if
            ' order_string is appended verbatim after a space. It must be a complete clause such
            ' as "ORDER BY ..." or an empty string.
            stmt.Append(" " & order_string)
            .CommandText = stmt.ToString()
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd}
        da.Fill(ds)
        ' Fill creates the result table even when no rows match. Callers get an empty DataTable
        ' rather than Nothing.
        Return ds.Tables(0)
        Finally
        cn.Close()
        cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns at most one news product with active = -1 whose lock_timestamp is more than an hour
    ''' old. It uses the same joins as the list query, so the row has the same shape.
    ''' </summary>
    Public Shared Function get_expired_unused_news_product_record() As DataTable
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            ' The cutoff is the current time minus one hour, formatted and parsed back with CDate,
            ' which drops fractions of a second. At 14:30:15.7 the cutoff becomes 13:30:15.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            Dim stmt As New System.Text.StringBuilder
            stmt.Append("SELECT ")
            stmt.Append("news_products.*, ")
            stmt.Append("products.range_id AS range_id, ")
            stmt.Append("ranges.range_name AS range_name, ")
            stmt.Append("collections.collection_name AS collection_name, ")
            stmt.Append("collections.id AS collection_id, ")
            stmt.Append("products.finish_id AS finish_id, ")
            stmt.Append("finishes.finish_name AS finish_name,")
            stmt.Append("finish_types.id as finish_type_id,")
            stmt.Append("finish_types.include_in_name AS include_in_name, ")
            stmt.Append("finish_types.name as finish_type_name ")
            stmt.Append("FROM news_products ")
            stmt.Append("LEFT JOIN products ON news_products.product_id=products.id ")
            stmt.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            stmt.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            stmt.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            stmt.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' LIMIT 1 hands back only the first qualifying row. Callers get an empty table when no
            ' row has been locked long enough.
            stmt.Append("WHERE news_products.active =-1 AND news_products.lock_timestamp < @target_timestamp LIMIT 1")
            .CommandText = stmt.ToString()
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd}
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
        End Using
    End Function
#End Region

#Region "postcode_lookup"
    ''' <summary>
    ''' Looks up one postcode_lookup row by id. An unknown id yields an empty table.
    ''' </summary>
    Public Shared Function get_postcode_lookup_by_id(postcode_lookup_id As Integer) As DataTable
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = postcode_lookup_id
            .CommandText = "SELECT postcode_lookup.* FROM postcode_lookup WHERE postcode_lookup.id = @id ORDER BY postcode_lookup.postcode_districts ASC"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd}
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Finds the first postcode_lookup row whose comma-separated postcode_districts list contains
    ''' target_outcode as a whole entry.
    ''' </summary>
    Public Shared Function get_postcode_lookup_by_outcode(target_outcode As String) As DataTable
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            ' The outcode is wrapped in commas here, and the stored list is wrapped in commas in
            ' the SQL. This makes only complete entries match. For example, with districts
            ' "AB1,AB10" searching "AB1" looks for ",AB1," in ",AB1,AB10," and matches the first
            ' entry. Searching "AB" matches nothing.
            .Parameters.Add("@target_outcode_string", MySqlDbType.VarString).Value = String.Format(",{0},", target_outcode)
            ' The match is exact text, so stored entries must not carry spaces around the commas.
            ' With "AB1, AB10", the outcode "AB10" would not be found. LIMIT 1 returns only the
            ' first matching row if several lists contain the outcode.
            .CommandText = "SELECT * from postcode_lookup WHERE LOCATE(@target_outcode_string, CONCAT(',',postcode_lookup.postcode_districts,',')) > 0 LIMIT 1"

        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd}
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns every postcode_lookup row sorted by its district list text.
    ''' </summary>
    Public Shared Function get_all_index_items_postcode_lookup_collection() As DataTable
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .CommandText = "SELECT postcode_lookup.* FROM postcode_lookup ORDER BY postcode_lookup.postcode_districts ASC"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd}
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
        End Using
    End Function
#End Region

#Region "pos_votes"
    ''' <summary>
    ''' Looks up one pos_votes row by id. An unknown id yields an empty table.
    ''' </summary>
    Public Shared Function get_pos_vote_by_id(pos_vote_id As Integer) As DataTable
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = pos_vote_id
            .CommandText = "SELECT pos_votes.* FROM pos_votes WHERE pos_votes.id = @id"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd}
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns at most one vote matching both the IP address and the pos_id. An empty table means
    ''' no vote from that address has been recorded for that pos_id.
    ''' </summary>
    Public Shared Function get_pos_vote_by_ip_pos_id(current_ip_address As String, current_pos_id as integer) As DataTable
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .Parameters.Add("@current_ip_address", MySqlDbType.VarChar).Value = current_ip_address
            .Parameters.Add("@current_pos_id", MySqlDbType.Int16).Value = current_pos_id
            .CommandText = "SELECT pos_votes.* FROM pos_votes WHERE pos_votes.ip_address=@current_ip_address AND pos_votes.pos_id=@current_pos_id LIMIT 1"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd}
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' An ID of 0 marks an unsaved vote: it is inserted and the new id is returned. Any other ID
    ''' updates that row and returns the same ID. The insert path does not write the new id back
    ''' into this_pos_vote, so callers must keep the returned value.
    ''' </summary>
    Public Shared Function save_pos_vote(ByRef this_pos_vote as pos_vote) As Integer
        If this_pos_vote.ID = 0 Then
            Return add_pos_vote(this_pos_vote)
        Else
            update_pos_vote(this_pos_vote)
            Return this_pos_vote.ID
        End If
    End Function
    ''' <summary>
    ''' Inserts a vote and reads back its generated id. Both commands share one connection, which is
    ''' released in Finally.
    ''' </summary>
    Private Shared Function add_pos_vote(ByRef this_pos_vote as pos_vote) As Integer
        Dim cn As MySqlConnection = OpenDbConnection()
        Try
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .Parameters.Add("@pos_id", MySqlDbType.Int16).Value = this_pos_vote.pos_id
            .Parameters.Add("@your_project_id", MySqlDbType.Int16).Value = this_pos_vote.your_project_id
            .Parameters.Add("@ip_address", MySqlDbType.VarChar).Value = this_pos_vote.ip_address
            ' A vote_timestamp that IsDate accepts is stored as "yyyy-MM-dd HH:mm:ss", dropping
            ' any fraction of a second. Anything else, including an empty value, is stored as
            ' NULL.
            If IsDate(this_pos_vote.vote_timestamp) Then
                .Parameters.Add("@vote_timestamp", MySqlDbType.Timestamp).Value = CDate(this_pos_vote.vote_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@vote_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
            End If
            .CommandText = "INSERT INTO pos_votes (pos_id, your_project_id, ip_address, vote_timestamp) VALUES (@pos_id, @your_project_id, @ip_address, @vote_timestamp)"
            .ExecuteNonQuery()
        End With
        ' LAST_INSERT_ID() reports the id generated on the current connection. It must therefore
        ' run on the same cn as the INSERT, before that connection is closed.
        Dim cmd_return_id As MySqlCommand = New MySqlCommand
        cmd_return_id.Connection = cn
        With cmd_return_id
            .CommandText = "SELECT LAST_INSERT_ID()"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd_return_id}
        da.Fill(ds)
        ' The result stays 0 if the read-back returns no row. That is the same value save_pos_vote
        ' treats as "not yet saved".
        Dim newID As Integer = 0
        If ds.Tables(0).Rows.Count = 1 Then
            newID = CInt(ds.Tables(0).Rows(0)("LAST_INSERT_ID()"))
        End If
        Return newID
        Finally
        cn.Close()
        cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every editable column of the vote whose id matches this_pos_vote.ID. An ID with
    ''' no matching row changes nothing and raises no error.
    ''' </summary>
    Private Shared Sub update_pos_vote(ByRef this_pos_vote as pos_vote)
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_pos_vote.ID
            .Parameters.Add("@pos_id", MySqlDbType.Int16).Value = this_pos_vote.pos_id
            .Parameters.Add("@your_project_id", MySqlDbType.Int16).Value = this_pos_vote.your_project_id
            .Parameters.Add("@ip_address", MySqlDbType.VarChar).Value = this_pos_vote.ip_address
            ' The timestamp follows the same rule as the insert: a valid date is formatted to
            ' whole seconds, and anything else clears the column to NULL.
            If IsDate(this_pos_vote.vote_timestamp) Then
                .Parameters.Add("@vote_timestamp", MySqlDbType.Timestamp).Value = CDate(this_pos_vote.vote_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@vote_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
            End If
            .CommandText = "UPDATE pos_votes SET pos_id=@pos_id, your_project_id=@your_project_id, ip_address=@ip_address, vote_timestamp=@vote_timestamp WHERE id=@id"
            .ExecuteNonQuery()
        End With
        cn.Close()
        cn.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Returns every vote, oldest vote_timestamp first. In MySQL ascending order, rows with a NULL
    ''' timestamp come before dated ones.
    ''' </summary>
    Public Shared Function get_all_index_items_pos_vote_collection() As DataTable
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .CommandText = "SELECT pos_votes.* FROM pos_votes ORDER BY pos_votes.vote_timestamp ASC"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd}
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
        End Using
    End Function
#End Region

#Region "products"
    ''' <summary>
    ''' Loads one product with its range, collection, finish and finish-type details. That includes
    ''' the finish colour channels, finish code and finish image filename. The ORDER BY has no
    ''' effect on a single id but keeps the statement in line with the range queries below.
    ''' </summary>
    Public Shared Function get_product_by_id(product_id As Integer) As DataTable
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = product_id
            Dim stmt As New System.Text.StringBuilder
            stmt.Append("SELECT ")
            stmt.Append("products.*, ")
            stmt.Append("ranges.range_name AS range_name, ")
            stmt.Append("collections.collection_name AS collection_name, ")
            stmt.Append("collections.id AS collection_id, ")
            stmt.Append("finishes.finish_name AS finish_name, ")
            stmt.Append("finishes.finish_code AS finish_code, ")
            stmt.Append("finishes.r_value AS r_value, ")
            stmt.Append("finishes.g_value AS g_value, ")
            stmt.Append("finishes.b_value AS b_value, ")
            stmt.Append("finishes.image_filename AS finish_image_filename, ")
            stmt.Append("finish_types.id as finish_type_id, ")
            stmt.Append("finish_types.include_in_name AS include_in_name, ")
            stmt.Append("finish_types.name as finish_type_name, ")
            ' NULLIF turns empty names into NULL, which CONCAT_WS then skips, so no stray spaces
            ' appear. Type "Matt" with finish "White" gives "Matt White". An empty type with
            ' "White" gives "White". Both empty give an empty string.
            stmt.Append("CONCAT_WS(' ', NULLIF(finish_types.name, ''), NULLIF(finishes.finish_name, '')) as full_name_and_type ")
            stmt.Append("FROM products ")
            stmt.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            ' As in the news query, the collection comes from the product's range via a subquery.
            ' A product without a range gets NULL collection columns.
            stmt.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            stmt.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            stmt.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            stmt.Append("WHERE products.id = @id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = stmt.ToString()
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd}
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Follows the same rule as save_pos_vote: ID 0 inserts and returns the new id, and any other
    ''' ID updates and returns itself. The object's ID is not changed on insert.
    ''' </summary>
    Public Shared Function save_product(ByRef this_product As product) As Integer
        If this_product.ID = 0 Then
            Return add_product(this_product)
        Else
            update_product(this_product)
            Return this_product.ID
        End If
    End Function
    ''' <summary>
    ''' Inserts a product and reads its generated id on the same connection. The connection is
    ''' closed in Finally whether or not either command fails.
    ''' </summary>
    Private Shared Function add_product(ByRef this_product As product) As Integer
        Dim cn As MySqlConnection = OpenDbConnection()
        Try
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_product.active
            .Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_product.public_item
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_product.range_id
            .Parameters.Add("@finish_id", MySqlDbType.Int16).Value = this_product.finish_id
            .Parameters.Add("@stock", MySqlDbType.Int16).Value = this_product.stock
            .Parameters.Add("@seasonal_finish", MySqlDbType.Int16).Value = this_product.seasonal_finish
            .Parameters.Add("@new_finish", MySqlDbType.Int16).Value = this_product.new_finish
            .Parameters.Add("@sample_door", MySqlDbType.Int16).Value = this_product.sample_door
            .Parameters.Add("@sample_door_image_filename", MySqlDbType.VarChar).Value = this_product.sample_door_image_filename
            ' Unlike the vote timestamp, the lock time is passed through as its own value rather
            ' than reformatted. A value IsDate rejects clears the lock time to NULL.
            If IsDate(this_product.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.Datetime).Value = this_product.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.Datetime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_product.lock_user_id
            .CommandText = "INSERT INTO products (active, public_item, range_id, finish_id, stock, seasonal_finish, new_finish, sample_door, sample_door_image_filename, lock_timestamp, lock_user_id) values (@active, @public_item, @range_id, @finish_id, @stock, @seasonal_finish, @new_finish, @sample_door, @sample_door_image_filename, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()
        End With
        ' This read-back relies on LAST_INSERT_ID being scoped to the connection, so it must stay
        ' on cn. It returns 0 if no row comes back.
        Dim cmd_return_id As MySqlCommand = New MySqlCommand
        cmd_return_id.Connection = cn
        With cmd_return_id
            .CommandText = "SELECT LAST_INSERT_ID()"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd_return_id}
        da.Fill(ds)
        Dim newID As Integer = 0
        If ds.Tables(0).Rows.Count = 1 Then
            newID = CInt(ds.Tables(0).Rows(0)("LAST_INSERT_ID()"))
        End If
        Return newID
        Finally
        cn.Close()
        cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes every product column, including the lock fields, back to the row with
    ''' this_product.ID. Callers must therefore pass a fully populated product, because any field
    ''' left at its default overwrites the stored value.
    ''' </summary>
    Private Shared Sub update_product(ByRef this_product As product)
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_product.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_product.active
            .Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_product.public_item
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_product.range_id
            .Parameters.Add("@finish_id", MySqlDbType.Int16).Value = this_product.finish_id
            .Parameters.Add("@stock", MySqlDbType.Int16).Value = this_product.stock
            .Parameters.Add("@seasonal_finish", MySqlDbType.Int16).Value = this_product.seasonal_finish
            .Parameters.Add("@new_finish", MySqlDbType.Int16).Value = this_product.new_finish
            .Parameters.Add("@sample_door", MySqlDbType.Int16).Value = this_product.sample_door
            .Parameters.Add("@sample_door_image_filename", MySqlDbType.VarChar).Value = this_product.sample_door_image_filename
            If IsDate(this_product.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.Datetime).Value = this_product.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.Datetime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_product.lock_user_id
            .CommandText = "UPDATE products SET active=@active, public_item=@public_item, range_id=@range_id, finish_id=@finish_id, stock=@stock, seasonal_finish=@seasonal_finish, new_finish=@new_finish, sample_door=@sample_door, sample_door_image_filename=@sample_door_image_filename, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            .ExecuteNonQuery()
        End With
        cn.Close()
        cn.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Counts other products that already use this range and finish pair. The result is one row
    ''' with a duplicate_count column.
    ''' </summary>
    Public Shared Function product_range_finish_duplicate_count(range_id as integer, finish_id as integer, existing_id as integer) as DataTable
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            .Parameters.Add("@finish_id", MySqlDbType.Int16).Value = finish_id
            .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id
            ' The id<>@existing_id test keeps the product being edited from counting against
            ' itself. For a new product the caller can pass 0, the unsaved ID used by
            ' save_product. A count above 0 means the pair is already taken.
            .CommandText = "SELECT count(*) AS duplicate_count FROM products WHERE range_id=@range_id AND finish_id=@finish_id AND id<>@existing_id"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd}
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns all products in one range with their finish details. The order is collection, range,
    ''' finish type and finish name, so the output groups by type before finish.
    ''' </summary>
    Public Shared Function get_available_products_by_range_id(range_id as integer) as DataTable
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim stmt As New System.Text.StringBuilder
            stmt.Append("SELECT ")
            stmt.Append("products.*, ")
            stmt.Append("ranges.range_name AS range_name, ")
            stmt.Append("collections.collection_name AS collection_name, ")
            stmt.Append("collections.id AS collection_id, ")
            stmt.Append("finishes.finish_name AS finish_name, ")
            stmt.Append("finishes.finish_code AS finish_code, ")
            stmt.Append("finishes.r_value AS r_value, ")
            stmt.Append("finishes.g_value AS g_value, ")
            stmt.Append("finishes.b_value AS b_value, ")
            stmt.Append("finishes.image_filename AS finish_image_filename, ")
            stmt.Append("finish_types.id as finish_type_id, ")
            stmt.Append("finish_types.include_in_name AS include_in_name, ")
            stmt.Append("finish_types.name as finish_type_name ")
            stmt.Append("FROM products ")
            stmt.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            stmt.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            stmt.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            stmt.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            stmt.Append("WHERE products.range_id=@range_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = stmt.ToString()
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd}
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Narrows a range's products to a set of finish ids given as comma-separated text. The result
    ''' has the same columns and order as get_available_products_by_range_id.
    ''' </summary>
    Public Shared Function get_available_products_by_range_id_finish_id_csv(range_id as integer, finish_id_csv as string) as DataTable
        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = cn
        With cmd
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim finish_id_stmt As New System.Text.StringBuilder
            ' Splitting on commas yields one entry per value. An empty string still yields one
            ' empty entry, so the OR group is never empty. A Nothing string fails here with an
            ' exception.
            Dim finish_id_values As String() = finish_id_csv.Split(","c)
            finish_id_stmt.Append(" AND (")
            ' Each entry gets its own numbered parameter, and the entries are joined with OR
            ' inside parentheses. "3, 7" becomes " AND (products.finish_id=@finish_id_0 OR
            ' products.finish_id=@finish_id_1)".
            For finish_id_index As Integer = 0 To finish_id_values.Length - 1
                If finish_id_index > 0 Then
                    finish_id_stmt.Append(" OR ")
                End If
                finish_id_stmt.Append("products.finish_id=@finish_id_" & finish_id_index.ToString)
                ' Values are trimmed before binding, so spaces after commas do not matter. They
                ' are bound as VarChar text, not as numbers.
                .Parameters.Add("@finish_id_" & finish_id_index.ToString, MySqlDbType.VarChar).Value = finish_id_values(finish_id_index).Trim
            Next
            finish_id_stmt.Append(")")
            Dim stmt As New System.Text.StringBuilder
            stmt.Append("SELECT ")
            stmt.Append("products.*, ")
            stmt.Append("ranges.range_name AS range_name, ")
            stmt.Append("collections.collection_name AS collection_name, ")
            stmt.Append("collections.id AS collection_id, ")
            stmt.Append("finishes.finish_name AS finish_name, ")
            stmt.Append("finishes.finish_code AS finish_code, ")
            stmt.Append("finishes.r_value AS r_value, ")
            stmt.Append("finishes.g_value AS g_value, ")
            stmt.Append("finishes.b_value AS b_value, ")
            stmt.Append("finishes.image_filename AS finish_image_filename, ")
            stmt.Append("finish_types.id as finish_type_id, ")
            stmt.Append("finish_types.include_in_name AS include_in_name, ")
            stmt.Append("finish_types.name as finish_type_name ")
            stmt.Append("FROM products ")
            stmt.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            stmt.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            stmt.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            stmt.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            stmt.Append("WHERE products.range_id=@range_id ")
            ' The parenthesised OR group is attached after the range test. The range filter
            ' therefore applies to every listed finish id, not just the first.
            stmt.Append(finish_id_stmt.ToString)
            stmt.Append(" ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = stmt.ToString()
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter With {.SelectCommand = cmd}
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
        End Using
    End Function
#End Region

End Class
