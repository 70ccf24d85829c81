' Reads and writes three MySQL tables through shared static helpers. It covers links between
' product families and collections, product-to-image links, and project-of-the-season records.
' Every method opens its own connection with OpenDbConnection, binds the values it needs as named
' command parameters, and either executes a statement or fills a DataSet and returns its first
' table. Inserts that need the new key read LAST_INSERT_ID() on the connection that ran the INSERT
' before closing it. The save methods choose insert or update by whether the object's ID is 0.
' Filter and sort text supplied by callers reaches the index query only through quote_identifier
' and build_order_clause, which wrap column names in backticks and accept only a narrow ORDER BY
' shape.
Imports MySql.Data.MySqlClient
Imports System.Text

Partial Public Class databutler
#Region "PRODUCT_FAMILY_COLLS"
    ''' <summary>
    ''' Inserts one family-to-collection row and returns its new id, or 0 when the id query does not
    ''' yield exactly one row. The connection is closed in the Finally block, and the result is read
    ''' from the DataSet afterwards, so the id lookup must finish inside the Try block.
    ''' </summary>
    Private Shared Function add_product_family_coll(ByRef this_product_family_coll As product_family_coll) As Integer
        Dim db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand
        Dim get_last_insert_id_command As MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim data_set As DataSet
        Dim last_insert_user_id As Integer

        Try
        'INSERT COMMAND
        db_command = New MySqlCommand()
        db_command.Connection = db_connection

        db_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_product_family_coll.active
        db_command.Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = this_product_family_coll.product_family_id
        db_command.Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_product_family_coll.collection_id

        ' A lock_timestamp that IsDate rejects, such as Nothing or a non-date string, is stored as
        ' NULL instead of failing the insert.
        If IsDate(this_product_family_coll.lock_timestamp) Then
            db_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_product_family_coll.lock_timestamp
        Else
            db_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        db_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_product_family_coll.lock_user_id
        db_command.CommandText = "INSERT INTO product_family_collections (active, product_family_id, collection_id, lock_timestamp, lock_user_id) values (@active, @product_family_id, @collection_id, @lock_timestamp, @lock_user_id)"
        db_command.ExecuteNonQuery()
        db_command = Nothing

        'GET INSERTED ID
        get_last_insert_id_command = New MySqlCommand()
        ' LAST_INSERT_ID() is tracked per connection, so this query must run on the connection
        ' that performed the INSERT and before that connection is closed; a fresh connection would
        ' not report this insert's id.
        get_last_insert_id_command.Connection = db_connection
        get_last_insert_id_command.CommandText = "SELECT LAST_INSERT_ID()"

        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = get_last_insert_id_command
        data_set = New DataSet
        data_adapter.Fill(data_set)
        Finally
        ' This runs whether or not the INSERT or the id query throws, so the connection is
        ' released on every path; an exception still propagates to the caller after this.
        db_connection.Close()
        db_connection.Dispose()
        End Try

        last_insert_user_id = 0
        ' On success the adapter yields one row whose column is literally named
        ' "LAST_INSERT_ID()", matching the SELECT text above; any other row count leaves the
        ' result at 0.
        If data_set.Tables(0).Rows.Count = 1 Then
            last_insert_user_id = CInt(data_set.Tables(0).Rows(0)("LAST_INSERT_ID()"))
        End If
        Return last_insert_user_id
    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose id equals the object's ID, using the same NULL rule
    ''' for lock_timestamp as the insert; an ID that matches no row changes nothing and raises no
    ''' error.
    ''' </summary>
    Private Shared Sub update_product_family_coll(ByRef this_product_family_coll As product_family_coll)
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand

        'UPDATE COMMAND
        db_command = New MySqlCommand()
        db_command.Connection = db_connection


        db_command.Parameters.Add("@id", MySqlDbType.Int16).Value = this_product_family_coll.ID
        db_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_product_family_coll.active
        db_command.Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = this_product_family_coll.product_family_id
        db_command.Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_product_family_coll.collection_id

        If IsDate(this_product_family_coll.lock_timestamp) Then
            db_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_product_family_coll.lock_timestamp
        Else
            db_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        db_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_product_family_coll.lock_user_id

        db_command.CommandText = "UPDATE product_family_collections SET active=@active, product_family_id=@product_family_id, collection_id=@collection_id, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
        db_command.ExecuteNonQuery()
        db_command = Nothing

        'CLEAN UP
        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Returns every column of the links for one product family, excluding rows with a negative
    ''' active value.
    ''' </summary>
    Public Shared Function get_product_family_colls_by_product_family_id(ByVal product_family_id As Integer) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand

        db_command = New MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = product_family_id

            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("product_family_collections.* ")
            sql_string.Append("FROM product_family_collections ")
            ' Rows with active below 0, such as the active = -1 rows that
            ' get_expired_unused_product_family_coll_record looks for, are left out of this
            ' listing.
            sql_string.Append("WHERE product_family_collections.active >= 0 AND product_family_collections.product_family_id=@product_family_id")

            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = db_command
        Dim data_set As New DataSet
        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Removes a single family-to-collection link by its own id, not by family or collection.
    ''' </summary>
    Public Shared Sub delete_product_family_coll(ByVal product_family_coll_id As Integer)
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand

        db_command = New MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = product_family_coll_id
            .CommandText = "DELETE FROM product_family_collections WHERE id=@id"
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = db_command
        Dim data_set As New DataSet
        ' The DELETE is executed through the adapter's Fill call, and no result from it is read.
        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Lists the product families linked to any of the comma-separated collection ids, with the
    ''' family name, family id and collection id on each row.
    ''' </summary>
    Public Shared Function get_product_family_colls_by_collection_id_csv_dt(ByVal collection_id_csv As String) As DataTable
        Dim dt_return_data As New DataTable

        ' A blank or whitespace-only list returns a new DataTable with no columns and no rows, and
        ' no database call is made.
        If collection_id_csv.Trim.Length = 0 Then
            Return dt_return_data
        End If

        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand

        db_command = New MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            Dim where_string As New StringBuilder
            ' Each piece of the list gets its own trimmed string parameter. For example, "3, 7"
            ' becomes "collection_id = @collection_id_0 OR collection_id = @collection_id_1" with
            ' values "3" and "7", so no list text is ever placed in the SQL itself.
            Dim collection_ids() As String = collection_id_csv.Split(","c)
            For i As Integer = 0 To collection_ids.Length - 1
                If i > 0 Then where_string.Append(" OR ")
                where_string.Append("product_family_collections.collection_id = @collection_id_" & i)
                .Parameters.AddWithValue("@collection_id_" & i, collection_ids(i).Trim)
            Next

            Dim sql_string As New StringBuilder
            ' The LEFT JOIN keeps a link row even when its product family is missing; in that case
            ' product_family_name and product_family_id come back as NULL.
            sql_string.Append("select product_families.name as product_family_name, product_families.id as product_family_id, product_family_collections.collection_id as collection_id from product_family_collections ")
            sql_string.Append("left join product_families on product_families.id = product_family_collections.product_family_id ")
            sql_string.Append("WHERE (" & where_string.ToString & ")")

            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = db_command
        Dim data_set As New DataSet
        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()

        Return data_set.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns a one-row table whose children_csv column holds the family's distinct collection ids
    ''' joined by commas. For example, links to collections 4, 4 and 9 give "4,9".
    ''' </summary>
    Public Shared Function get_product_family_colls_csv_by_product_family_id_dt(ByVal product_family_id As Integer) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand

        db_command = New MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = product_family_id

            Dim sql_string As New StringBuilder
            ' With no GROUP BY this aggregate always yields exactly one row; when the family has
            ' no links, children_csv is NULL rather than an empty string.
            sql_string.Append("select group_concat(DISTINCT product_family_collections.collection_id separator ',') as children_csv from product_family_collections where product_family_collections.product_family_id=@product_family_id")

            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = db_command
        Dim data_set As New DataSet
        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Same one-row children_csv result as the method above, but it only counts collections that
    ''' also appear in the supplied comma-separated list, so it returns the intersection of the
    ''' family's collections and the permitted ones.
    ''' </summary>
    Public Shared Function get_product_family_colls_csv_by_product_family_id_and_permitted_collections_dt(ByVal product_family_id As Integer, ByVal collection_id_csv As String) As DataTable
        Dim dt_return_data As New DataTable

        ' A blank permitted list returns an empty, column-less DataTable instead of a row with
        ' NULL, so callers must handle both shapes.
        If collection_id_csv.Trim.Length = 0 Then
            Return dt_return_data
        End If

        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand

        db_command = New MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = product_family_id

            Dim permitted_collections_where_clause As New StringBuilder
            Dim collection_ids() As String = collection_id_csv.Split(","c)
            For i As Integer = 0 To collection_ids.Length - 1
                If i > 0 Then permitted_collections_where_clause.Append(" OR ")
                permitted_collections_where_clause.Append("product_family_collections.collection_id=@collection_id_" & i)
                .Parameters.AddWithValue("@collection_id_" & i, collection_ids(i).Trim)
            Next

            Dim sql_string As New StringBuilder
            sql_string.Append("select group_concat(DISTINCT product_family_collections.collection_id separator ',') as children_csv from product_family_collections where product_family_collections.product_family_id=@product_family_id ")
            ' The permitted ids are ORed inside parentheses so that the product_family_id
            ' condition still applies to every alternative. For example, family 12 with "4,9"
            ' matches rows of family 12 whose collection is 4 or 9.
            sql_string.Append("AND (" & permitted_collections_where_clause.ToString & ")")

            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = db_command
        Dim data_set As New DataSet
        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Builds the index listing of non-negative active links. An optional table of filter rows with
    ''' filter_column and filter_value is ANDed onto the WHERE clause, and a caller-supplied ORDER
    ''' BY is appended after validation.
    ''' </summary>
    Public Shared Function get_all_index_items_product_family_colls_collection_dt(ByVal order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable
        Dim db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand

        Try
        db_command = New MySqlCommand()
        With db_command
            .Connection = db_connection
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("product_family_collections.* ")
            sql_string.Append("FROM product_family_collections ")
            sql_string.Append("WHERE product_family_collections.active >= 0")

            ' Both a missing filter table and an empty one leave the query with only the active >=
            ' 0 condition.
            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count <> 0 Then
                    sql_string.Append(" AND")
                    Dim i As Integer = 0
                    For Each rowFilter As DataRow In dt_list_filters.Rows
                        i += 1
                        'SET THE PARAMETER VALUE ONLY ONCE
                        If IsNumeric(rowFilter("filter_value").ToString) Then
                            ' Numeric-looking values are bound as integers and everything else as
                            ' text. For example, "12" is sent as 12 and "oak" as "oak"; the
                            ' counter starts at 1, so the first parameter is @filter_value_1.
                            .Parameters.Add("@filter_value_" & i, MySqlDbType.Int16).Value = CInt(rowFilter("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & i, MySqlDbType.VarChar).Value = rowFilter("filter_value").ToString
                        End If

                        'USE THE PARAMETER AS MANY TIMES AS NEEDED
                        If i > 1 Then
                            sql_string.Append(" AND")
                        End If
                        ' The column name is wrapped in backticks and never bound as a parameter.
                        ' For example, rows (active, 1) and (product_family_id, 12) produce "...
                        ' active >= 0 AND `active` = @filter_value_1 AND `product_family_id` =
                        ' @filter_value_2".
                        sql_string.Append(" " & quote_identifier(rowFilter("filter_column").ToString) & " = @filter_value_" & i)
                    Next
                End If
            End If
            ' A blank order_string adds only a trailing space; a malformed one throws
            ' ArgumentException before the query runs, and the Finally block still closes the
            ' connection.
            sql_string.Append(" " & build_order_clause(order_string))

            .CommandText = sql_string.ToString()
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = db_command
        Dim data_set As New DataSet
        data_adapter.Fill(data_set)
        ' The table is taken before Finally closes the connection, and it remains usable
        ' afterwards because the DataSet holds its rows in memory.
        Return data_set.Tables(0)
        Finally
        db_connection.Close()
        db_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Wraps each dot-separated part in backticks and doubles any backtick inside a part. For
    ''' example, "product_family_collections.id" becomes "`product_family_collections`.`id`" and
    ''' "a`b" becomes "`a``b`"; an empty input gives "``".
    ''' </summary>
    Private Shared Function quote_identifier(ByVal identifier As String) As String
        Dim parts() As String = identifier.Trim.Split("."c)
        For p As Integer = 0 To parts.Length - 1
            parts(p) = "`" & parts(p).Replace("`", "``") & "`"
        Next
        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Accepts only "ORDER BY" followed by comma-separated terms, each being a column name with an
    ''' optional ASC or DESC, and rebuilds the clause with quoted names. For example, "order by name
    ''' desc, id" returns "ORDER BY `name` DESC, `id`".
    ''' </summary>
    Private Shared Function build_order_clause(ByVal order_string As String) As String
        If String.IsNullOrWhiteSpace(order_string) Then Return String.Empty
        Dim clause As String = order_string.Trim
        ' The check runs on the trimmed text, so "ORDER BY " with nothing after it trims to "ORDER
        ' BY", fails here and throws. A tab instead of a space after BY also throws.
        If Not clause.StartsWith("ORDER BY ", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Unsupported order clause.", "order_string")
        End If
        ' Substring(9) removes exactly the nine characters of "ORDER BY " that the check above
        ' guaranteed are present.
        Dim terms() As String = clause.Substring(9).Split(","c)
        For t As Integer = 0 To terms.Length - 1
            Dim words() As String = terms(t).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            ' An empty term, as in "ORDER BY a,,b", or a term with three words, as in "name DESC
            ' NULLS", is rejected here.
            If words.Length = 0 OrElse words.Length > 2 Then
                Throw New ArgumentException("Unsupported order clause.", "order_string")
            End If
            Dim direction As String = String.Empty
            If words.Length = 2 Then
                If String.Equals(words(1), "ASC", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(words(1), "DESC", StringComparison.OrdinalIgnoreCase) Then
                    direction = " " & words(1).ToUpperInvariant()
                Else
                    Throw New ArgumentException("Unsupported order clause.", "order_string")
                End If
            End If
            ' The direction is rewritten in upper case, so "desc" is emitted as "DESC". The column
            ' word goes through quote_identifier, so "t.col" becomes "`t`.`col`".
            terms(t) = quote_identifier(words(0)) & direction
        Next
        Return "ORDER BY " & String.Join(", ", terms)
    End Function

    ''' <summary>
    ''' Returns at most one row that has active = -1 and a lock_timestamp more than an hour old.
    ''' Rows with a NULL lock_timestamp never match, because comparing NULL with &lt; is not true.
    ''' </summary>
    Public Shared Function get_expired_unused_product_family_coll_record() As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand

        db_command = New MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            ' The cutoff is the current local time minus one hour, formatted to whole seconds and
            ' parsed back with CDate, which drops any fraction of a second before the value is
            ' bound.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now()).ToString("yyyy-MM-dd HH:mm:ss"))

            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("product_family_collections.* ")
            sql_string.Append("FROM product_family_collections ")
            ' LIMIT 1 without ORDER BY means that, when several rows qualify, which one is
            ' returned is not fixed by this query.
            sql_string.Append("WHERE product_family_collections.active =-1 AND product_family_collections.lock_timestamp < @target_timestamp LIMIT 1")

            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = db_command
        Dim data_set As New DataSet
        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function
#End Region

#Region "BACKEND_PRODUCT_IMAGES"
    ''' <summary>
    ''' Returns the product_images row whose id matches, or an empty table with the table's columns
    ''' when none does.
    ''' </summary>
    Public Shared Function get_product_image_link(ByVal item_id As Integer) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand = New MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = item_id
            .CommandText = "SELECT * FROM product_images WHERE id = @id"
        End With

        Dim data_adapter As MySqlDataAdapter = New MySqlDataAdapter()
        data_adapter.SelectCommand = db_command
        Dim data_set As DataSet = New DataSet()
        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' An ID of 0 means the row is new and must be inserted; any other value updates the row with
    ''' that id. Neither path assigns a new id back to the object.
    ''' </summary>
    Public Shared Sub save_product_image_link(ByRef this_product_image_link As product_image)
        If this_product_image_link.ID = 0 Then
            'INSERT
            add_product_image_link(this_product_image_link)
        Else
            'UPDATE
            update_product_image_link(this_product_image_link)
        End If
    End Sub

    ''' <summary>
    ''' Inserts a new link between an image and a product, collection, range, finish type and
    ''' finish; the database chooses the row id, and this method does not read it back.
    ''' </summary>
    Private Shared Sub add_product_image_link(ByRef this_product_image_link As product_image)
        Using db_connection As MySqlConnection = OpenDbConnection()
        'INSERT COMMAND
        Dim db_command As New MySqlCommand()
        db_command.Connection = db_connection

        db_command.Parameters.Add("@image_id", MySqlDbType.Int16).Value = this_product_image_link.image_id
        db_command.Parameters.Add("@product_id", MySqlDbType.Int16).Value = this_product_image_link.product_id
        db_command.Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_product_image_link.collection_id
        db_command.Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_product_image_link.range_id
        db_command.Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = this_product_image_link.finish_type_id
        db_command.Parameters.Add("@finish_id", MySqlDbType.Int16).Value = this_product_image_link.finish_id

        db_command.CommandText = "INSERT INTO product_images (image_id, product_id, collection_id, range_id, finish_type_id, finish_id) values (@image_id, @product_id, @collection_id, @range_id, @finish_type_id, @finish_id)"
        db_command.ExecuteNonQuery()

        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Rewrites every link column of the row identified by the object's ID; an ID matching no row
    ''' changes nothing.
    ''' </summary>
    Private Shared Sub update_product_image_link(ByRef this_product_image_link As product_image)
        Using db_connection As MySqlConnection = OpenDbConnection()
        'UPDATE COMMAND
        Dim db_command As New MySqlCommand()
        db_command.Connection = db_connection

        db_command.Parameters.Add("@id", MySqlDbType.Int16).Value = this_product_image_link.ID
        db_command.Parameters.Add("@image_id", MySqlDbType.Int16).Value = this_product_image_link.image_id
        db_command.Parameters.Add("@product_id", MySqlDbType.Int16).Value = this_product_image_link.product_id
        db_command.Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_product_image_link.collection_id
        db_command.Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_product_image_link.range_id
        db_command.Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = this_product_image_link.finish_type_id
        db_command.Parameters.Add("@finish_id", MySqlDbType.Int16).Value = this_product_image_link.finish_id

        db_command.CommandText = "UPDATE product_images SET image_id=@image_id, product_id=@product_id, collection_id=@collection_id, range_id=@range_id, finish_type_id=@finish_type_id, finish_id=@finish_id WHERE id=@id"
        db_command.ExecuteNonQuery()

        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes one link by its row id, while drop_all_links_by_image_id below removes every link of
    ''' an image at once.
    ''' </summary>
    Public Shared Sub delete_product_image_link(ByVal item_id As Integer)
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim db_command As New MySqlCommand()
        db_command.Connection = db_connection
        db_command.Parameters.Add("@id", MySqlDbType.Int16).Value = item_id

        db_command.CommandText = "DELETE FROM product_images WHERE id=@id"
        db_command.ExecuteNonQuery()
        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes every product_images row that points at the given image, whatever product,
    ''' collection or range it is linked to.
    ''' </summary>
    Public Shared Sub drop_all_links_by_image_id(ByVal image_id As Integer)
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim db_command As New MySqlCommand()
        db_command.Connection = db_connection
        db_command.Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id

        db_command.CommandText = "DELETE FROM product_images WHERE image_id=@image_id"
        db_command.ExecuteNonQuery()
        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Moves image links from one collection to another, but only those in the given range. For
    ''' example, (5, 8, 2) changes collection 5 to 8 on range-2 rows and leaves range-3 rows in
    ''' collection 5 as they are.
    ''' </summary>
    Public Shared Sub update_product_image_collection_id_by_collection_id_range_id(ByVal original_collection_id As Integer, ByVal new_collection_id As Integer, ByVal target_range_id As Integer)
        Using db_connection As MySqlConnection = OpenDbConnection()
        'UPDATE COMMAND
        Dim db_command As New MySqlCommand()
        db_command.Connection = db_connection

        db_command.Parameters.Add("@original_collection_id", MySqlDbType.Int16).Value = original_collection_id
        db_command.Parameters.Add("@new_collection_id", MySqlDbType.Int16).Value = new_collection_id
        db_command.Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = target_range_id

        db_command.CommandText = "UPDATE product_images SET product_images.collection_id=@new_collection_id WHERE product_images.collection_id=@original_collection_id AND product_images.range_id=@target_range_id"
        db_command.ExecuteNonQuery()

        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Returns every image link ordered by product_id, with no filtering on any column.
    ''' </summary>
    Public Shared Function get_all_index_items_product_images() As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand = New MySqlCommand()
        db_command.Connection = db_connection
        db_command.CommandText = "SELECT * FROM product_images order by product_images.product_id ASC"

        Dim data_adapter As MySqlDataAdapter = New MySqlDataAdapter()
        data_adapter.SelectCommand = db_command
        Dim data_set As DataSet = New DataSet()
        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Lists all links that use one image; drop_all_links_by_image_id deletes this same set.
    ''' </summary>
    Public Shared Function get_all_links_by_image_id(ByVal image_id As Integer) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand = New MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id
            .CommandText = "SELECT * FROM product_images WHERE image_id=@image_id"
        End With

        Dim data_adapter As MySqlDataAdapter = New MySqlDataAdapter()
        data_adapter.SelectCommand = db_command
        Dim data_set As DataSet = New DataSet()
        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Lists all image links of one product, across every collection, range and finish.
    ''' </summary>
    Public Shared Function get_all_links_by_product_id(ByVal product_id As Integer) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand = New MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@product_id", MySqlDbType.Int16).Value = product_id
            .CommandText = "SELECT * FROM product_images WHERE product_id=@product_id"
        End With

        Dim data_adapter As MySqlDataAdapter = New MySqlDataAdapter()
        data_adapter.SelectCommand = db_command
        Dim data_set As DataSet = New DataSet()
        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Finds the images used by any listed product and returns every link of those images,
    ''' including links to products not in the list. For example, if product 5 uses image 20 and
    ''' product 8 also uses it, both rows come back.
    ''' </summary>
    Public Shared Function get_all_image_links_affected_by_discontinued_product_csv(ByVal product_id_csv As String) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand = New MySqlCommand()
        db_command.Connection = db_connection

        Dim where_string As String = String.Empty

        ' Each comma-separated id is bound as its own trimmed string parameter @product_id_0,
        ' @product_id_1 and so on. An empty input string splits into one empty piece and so
        ' produces a single condition.
        Dim product_ids() As String = product_id_csv.Split(","c)
        For i As Integer = 0 To product_ids.Length - 1
            If i > 0 Then where_string &= " OR "
            where_string &= "product_id=@product_id_" & i
            db_command.Parameters.AddWithValue("@product_id_" & i, product_ids(i).Trim)
        Next
        where_string = "(" & where_string & ")"

        ' The parenthesised OR list sits inside the subquery, and the outer query orders by
        ' image_id so that all links of one image are grouped together.
        db_command.CommandText = "SELECT * FROM product_images WHERE image_id IN (SELECT image_id FROM product_images WHERE " & where_string & ") ORDER BY image_id ASC"

        Dim data_adapter As MySqlDataAdapter = New MySqlDataAdapter()
        data_adapter.SelectCommand = db_command
        Dim data_set As DataSet = New DataSet()
        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Collects the distinct image ids referenced by collections, range product images, range fader
    ''' images and product sample doors, as a single image_id column in ascending order.
    ''' </summary>
    Public Shared Function get_unique_image_ids_in_use_by_website_dt() As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand = New MySqlCommand()
        db_command.Connection = db_connection

        Dim sql_string As New StringBuilder
        ' Each source stores the id as text in a filename column, so CAST AS UNSIGNED turns it
        ' into a number that the four SELECTs can share; rows whose value is '0', or '' for sample
        ' doors, are skipped.
        sql_string.Append("SELECT CAST(collections.image_filename AS UNSIGNED) AS image_id FROM collections WHERE collections.image_filename <> '0' ")
        sql_string.Append("UNION ")
        sql_string.Append("SELECT CAST(range_product_images.image_filename AS UNSIGNED) AS image_id FROM range_product_images  WHERE range_product_images.image_filename <> '0' ")
        sql_string.Append("UNION ")
        sql_string.Append("SELECT CAST(range_fader_images.image_filename AS UNSIGNED) AS image_id FROM range_fader_images WHERE range_fader_images.image_filename <> '0' ")
        sql_string.Append("UNION ")
        sql_string.Append("SELECT CAST(products.sample_door_image_filename AS UNSIGNED) AS image_id FROM products WHERE products.sample_door_image_filename <> '' ")
        ' UNION already removes duplicates across the four sources, so an id used in both
        ' collections and products appears once. The trailing ORDER BY sorts the combined result.
        sql_string.Append("GROUP BY image_id ORDER BY image_id ASC")

        db_command.CommandText = sql_string.ToString

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = db_command
        Dim data_set As New DataSet

        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function

#End Region

#Region "PROJECT_OF_THE_SEASON"
    ''' <summary>
    ''' Returns the project_of_the_season row with the given id, with its columns only.
    ''' </summary>
    Public Shared Function get_project_of_the_season_by_id(ByVal project_of_the_season_id As Integer) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection
        Dim db_command As MySqlCommand

        db_command = New MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = project_of_the_season_id

            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT pos.* ")
            sql_string.Append("FROM project_of_the_season pos ")
            ' Only pos.* is selected, so these LEFT JOINs add no columns to the result, and they
            ' keep the season row even when a linked project id matches nothing.
            sql_string.Append("LEFT JOIN your_projects yk1 ON pos.your_project_id_1=yk1.id ")
            sql_string.Append("LEFT JOIN your_projects yk2 ON pos.your_project_id_2=yk2.id ")
            sql_string.Append("LEFT JOIN your_projects yk3 ON pos.your_project_id_3=yk3.id ")
            sql_string.Append("WHERE pos.id=@id")

            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = db_command
        Dim data_set As New DataSet
        data_adapter.Fill(data_set)
        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Routes to insert or update by whether the object's ID is 0, and returns the id that
    ''' identifies the record afterwards.
    ''' </summary>
    Public Shared Function save_project_of_the_season(ByRef this_project_of_the_season As project_of_the_season) As Integer
        'RETURNS:   0 IF SAVE FAILED
        '           - IF INSERT, RETURNS ID OF THE INSERTED RECORD: 1,2,3,4,....
        '           - IF UPDATE. RETURNS THE ORIGINAL ID
        Dim return_id As Integer
        If this_project_of_the_season.ID = 0 Then
            'INSERT
            return_id = add_project_of_the_season(this_project_of_the_season)
        Else
            'UPDATE
            update_project_of_the_season(this_project_of_the_season)
            ' The update path returns the object's own ID without reading anything back from the
            ' database.
            return_id = this_project_of_the_season.ID
        End If
        Return return_id
    End Function

    ''' <summary>
    ''' Inserts one season record and returns its new id, using the same same-connection
    ''' LAST_INSERT_ID() read and Finally clean-up as add_product_family_coll.
    ''' </summary>
    Private Shared Function add_project_of_the_season(ByRef this_project_of_the_season As project_of_the_season) As Integer
        Dim db_connection As MySqlConnection = OpenDbConnection()
        Dim db_command As MySqlCommand
        Dim get_last_insert_id_command As MySqlCommand
        Dim data_adapter As MySqlDataAdapter
        Dim data_set As DataSet
        Dim last_insert_user_id As Integer

        Try
        'INSERT COMMAND
        db_command = New MySqlCommand()
        db_command.Connection = db_connection

        db_command.Parameters.Add("@redundant_record", MySqlDbType.Int16).Value = this_project_of_the_season.redundant_record
        db_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_project_of_the_season.active
        db_command.Parameters.Add("@project_type", MySqlDbType.Int16).Value = this_project_of_the_season.project_type
        db_command.Parameters.Add("@season_title", MySqlDbType.VarChar).Value = this_project_of_the_season.season_title

        ' A valid start date is sent as a "yyyy-MM-dd" string, so any time part is dropped and
        ' only the day is stored; a value that IsDate rejects is stored as NULL.
        If IsDate(this_project_of_the_season.season_start_date) Then
            db_command.Parameters.Add("@season_start_date", MySqlDbType.Date).Value = CDate(this_project_of_the_season.season_start_date).ToString("yyyy-MM-dd")
        Else
            db_command.Parameters.Add("@season_start_date", MySqlDbType.Date).Value = DBNull.Value
        End If
        db_command.Parameters.Add("@your_project_id_1", MySqlDbType.Int16).Value = this_project_of_the_season.your_project_id_1
        db_command.Parameters.Add("@your_project_id_2", MySqlDbType.Int16).Value = this_project_of_the_season.your_project_id_2
        db_command.Parameters.Add("@your_project_id_3", MySqlDbType.Int16).Value = this_project_of_the_season.your_project_id_3

        If IsDate(this_project_of_the_season.lock_timestamp) Then
            db_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_project_of_the_season.lock_timestamp
        Else
            db_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        db_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_project_of_the_season.lock_user_id

        db_command.CommandText = "INSERT INTO project_of_the_season (redundant_record, active, project_type, season_title, season_start_date, your_project_id_1, your_project_id_2, your_project_id_3, lock_timestamp, lock_user_id) VALUES (@redundant_record, @active, @project_type, @season_title, @season_start_date, @your_project_id_1, @your_project_id_2, @your_project_id_3, @lock_timestamp, @lock_user_id)"
        db_command.ExecuteNonQuery()
        db_command = Nothing

        'GET INSERTED ID
        get_last_insert_id_command = New MySqlCommand()
        get_last_insert_id_command.Connection = db_connection
        ' This must follow the INSERT on this same open connection, because LAST_INSERT_ID()
        ' reports only the last insert made on the current connection.
        get_last_insert_id_command.CommandText = "SELECT LAST_INSERT_ID()"

        data_adapter = New MySqlDataAdapter
        data_adapter.SelectCommand = get_last_insert_id_command
        data_set = New DataSet
        data_adapter.Fill(data_set)
        Finally
        db_connection.Close()
        db_connection.Dispose()
        End Try

        ' A result with anything other than one row leaves 0, which save_project_of_the_season
        ' passes on to its caller as the failed-save value.
        last_insert_user_id = 0
        If data_set.Tables(0).Rows.Count = 1 Then
            last_insert_user_id = CInt(data_set.Tables(0).Rows(0)("LAST_INSERT_ID()"))
        End If
        Return last_insert_user_id
    End Function

#End Region

End Class
