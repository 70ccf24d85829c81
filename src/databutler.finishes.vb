' Reads and writes rows of the MySQL finishes table. The reads join finish_types to get a type
' name and the include_in_name flag, and some check products and product_images to decide which
' finishes a range or image can still take. Each method that reaches the database gets a
' connection from OpenDbConnection and builds a parameterized MySqlCommand. It runs the command
' through ExecuteNonQuery or a MySqlDataAdapter, closes the connection, and read methods return
' the first table of the filled DataSet. The two private writers copy a Sydavia.finish object onto
' the table's columns, and add_finish reads back the generated id on the same connection. Methods
' that take a comma-separated id list expand it into numbered parameters joined with OR, so no
' list value is spliced into the SQL text.
Imports MySql.Data.MySqlClient

Partial Public Class databutler
    ''' <summary>
    ''' Inserts one finish row and returns the id MySQL generated for it, or 0 if the id query gives
    ''' back no row. The object is only read here, even though it is passed ByRef.
    ''' </summary>
    Private Shared Function add_finish(ByRef this_finish As Sydavia.finish) As Integer
        Dim conn As MySqlConnection
        ' The connection is opened before Try, so the Finally block always has an object to
        ' dispose. If OpenDbConnection itself throws, nothing is left to clean up.
        conn = OpenDbConnection()
        Try


        Dim cmd As New MySqlCommand
        cmd.Connection = conn


        ' Parameters are added by name, so their order here need not match the column order in the
        ' INSERT text. Each name must still match a placeholder exactly.
        cmd.Parameters.Add("@active", MySqlDbType.Int16).Value = this_finish.active
        cmd.Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_finish.public_item
        cmd.Parameters.Add("@finish_name", MySqlDbType.VarChar).Value = this_finish.finish_name
        cmd.Parameters.Add("@finish_code", MySqlDbType.VarChar).Value = this_finish.finish_code
        cmd.Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = this_finish.finish_type_id
        cmd.Parameters.Add("@SEO_phrase", MySqlDbType.VarChar).Value = this_finish.SEO_phrase
        cmd.Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_finish.image_filename

        ' For each colour channel, a value that IsNumeric rejects, such as an empty string or
        ' Nothing, is stored as SQL NULL rather than failing conversion. For example, "128" is
        ' stored as 128 and "" is stored as NULL.
        If IsNumeric(this_finish.r_value) Then
            cmd.Parameters.Add("@r_value", MySqlDbType.Int16).Value = this_finish.r_value
        Else
            cmd.Parameters.Add("@r_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        If IsNumeric(this_finish.g_value) Then
            cmd.Parameters.Add("@g_value", MySqlDbType.Int16).Value = this_finish.g_value
        Else
            cmd.Parameters.Add("@g_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        If IsNumeric(this_finish.b_value) Then
            cmd.Parameters.Add("@b_value", MySqlDbType.Int16).Value = this_finish.b_value
        Else
            cmd.Parameters.Add("@b_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        If IsNumeric(this_finish.c_value) Then
            cmd.Parameters.Add("@c_value", MySqlDbType.Int16).Value = this_finish.c_value
        Else
            cmd.Parameters.Add("@c_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        If IsNumeric(this_finish.m_value) Then
            cmd.Parameters.Add("@m_value", MySqlDbType.Int16).Value = this_finish.m_value
        Else
            cmd.Parameters.Add("@m_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        If IsNumeric(this_finish.y_value) Then
            cmd.Parameters.Add("@y_value", MySqlDbType.Int16).Value = this_finish.y_value
        Else
            cmd.Parameters.Add("@y_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        If IsNumeric(this_finish.k_value) Then
            cmd.Parameters.Add("@k_value", MySqlDbType.Int16).Value = this_finish.k_value
        Else
            cmd.Parameters.Add("@k_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        cmd.Parameters.Add("@display_on_tab", MySqlDbType.Int16).Value = this_finish.display_on_tab
        cmd.Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_finish.display_order


        ' A lock_timestamp that IsDate cannot read as a date is written as NULL, which leaves the
        ' row unlocked by time.
        If IsDate(this_finish.lock_timestamp) Then
            cmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_finish.lock_timestamp
        Else
            cmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        cmd.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_finish.lock_user_id

        ' The column list and the values list must stay in the same order. Adding a column means
        ' adding its name, its placeholder and a matching Parameters.Add call.
        cmd.CommandText = "INSERT INTO finishes (active, public_item, finish_name, finish_code, finish_type_id, SEO_phrase, image_filename, r_value, g_value, b_value, c_value, m_value, y_value, k_value, display_on_tab, display_order, lock_timestamp, lock_user_id) values (@active, @public_item, @finish_name, @finish_code, @finish_type_id, @SEO_phrase, @image_filename, @r_value, @g_value, @b_value, @c_value, @m_value, @y_value, @k_value, @display_on_tab, @display_order, @lock_timestamp, @lock_user_id)"
        cmd.ExecuteNonQuery()


        cmd = Nothing


        ' LAST_INSERT_ID is tracked per connection, so this query must run on the same conn as the
        ' INSERT and before that connection is closed. On a different connection it would not
        ' return this row's id.
        Dim getID_cmd As New MySqlCommand
        getID_cmd.Connection = conn
        getID_cmd.CommandText = "SELECT LAST_INSERT_ID()"

        Dim new_id_da As New MySqlDataAdapter
        new_id_da.SelectCommand = getID_cmd
        Dim new_id_ds As New DataSet
        new_id_da.Fill(new_id_ds)

        ' The DataSet is already filled and disconnected, so the connection can be closed before
        ' the id is read out of it.
        conn.Close()
        conn.Dispose()

        ' The column in the result is literally named "LAST_INSERT_ID()", which is why the row is
        ' indexed by that string.
        Dim New_insert_id As Integer = 0
        If new_id_ds.Tables(0).Rows.Count = 1 Then
            New_insert_id = new_id_ds.Tables(0).Rows(0)("LAST_INSERT_ID()")
        End If
        Return New_insert_id
        Finally
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every editable column of the row whose id matches this_finish.ID, using the same
    ''' NULL rules for colour channels and lock_timestamp as add_finish. If no row has that id,
    ''' nothing changes and no error is raised.
    ''' </summary>
    Private Shared Sub update_finish(ByRef this_finish As Sydavia.finish)
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try


        Dim cmd As New MySqlCommand
        cmd.Connection = conn


        ' @id is used only in the WHERE clause, and id itself is never in the SET list, so an
        ' update can't move a row to a different id.
        cmd.Parameters.Add("@id", MySqlDbType.Int16).Value = this_finish.ID
        cmd.Parameters.Add("@active", MySqlDbType.Int16).Value = this_finish.active
        cmd.Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_finish.public_item
        cmd.Parameters.Add("@finish_name", MySqlDbType.VarChar).Value = this_finish.finish_name
        cmd.Parameters.Add("@finish_code", MySqlDbType.VarChar).Value = this_finish.finish_code
        cmd.Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = this_finish.finish_type_id
        cmd.Parameters.Add("@SEO_phrase", MySqlDbType.VarChar).Value = this_finish.SEO_phrase
        cmd.Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_finish.image_filename

        If IsNumeric(this_finish.r_value) Then
            cmd.Parameters.Add("@r_value", MySqlDbType.Int16).Value = this_finish.r_value
        Else
            cmd.Parameters.Add("@r_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        If IsNumeric(this_finish.g_value) Then
            cmd.Parameters.Add("@g_value", MySqlDbType.Int16).Value = this_finish.g_value
        Else
            cmd.Parameters.Add("@g_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        If IsNumeric(this_finish.b_value) Then
            cmd.Parameters.Add("@b_value", MySqlDbType.Int16).Value = this_finish.b_value
        Else
            cmd.Parameters.Add("@b_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        If IsNumeric(this_finish.c_value) Then
            cmd.Parameters.Add("@c_value", MySqlDbType.Int16).Value = this_finish.c_value
        Else
            cmd.Parameters.Add("@c_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        If IsNumeric(this_finish.m_value) Then
            cmd.Parameters.Add("@m_value", MySqlDbType.Int16).Value = this_finish.m_value
        Else
            cmd.Parameters.Add("@m_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        If IsNumeric(this_finish.y_value) Then
            cmd.Parameters.Add("@y_value", MySqlDbType.Int16).Value = this_finish.y_value
        Else
            cmd.Parameters.Add("@y_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        If IsNumeric(this_finish.k_value) Then
            cmd.Parameters.Add("@k_value", MySqlDbType.Int16).Value = this_finish.k_value
        Else
            cmd.Parameters.Add("@k_value", MySqlDbType.Int16).Value = DBNull.Value
        End If

        cmd.Parameters.Add("@display_on_tab", MySqlDbType.Int16).Value = this_finish.display_on_tab
        cmd.Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_finish.display_order

        If IsDate(this_finish.lock_timestamp) Then
            cmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_finish.lock_timestamp
        Else
            cmd.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        cmd.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_finish.lock_user_id

        ' The SET list mirrors the INSERT columns in add_finish, so a column added to one
        ' statement has to be added to the other as well.
        cmd.CommandText = "UPDATE finishes SET active=@active, public_item=@public_item, finish_name=@finish_name, finish_code=@finish_code, finish_type_id=@finish_type_id, SEO_phrase=@SEO_phrase, image_filename=@image_filename, r_value=@r_value, g_value=@g_value, b_value=@b_value, c_value=@c_value, m_value=@m_value, y_value=@y_value, k_value=@k_value, display_on_tab=@display_on_tab, display_order=@display_order, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
        cmd.ExecuteNonQuery()

        cmd = Nothing


        conn.Close()
        conn.Dispose()
        Finally
            conn.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Returns finishes with their type name and include_in_name, filtered by the two optional
    ''' flags. Only the pairs (0,0), (1,0) and (1,1) select a query.
    ''' </summary>
    Public Shared Function get_all_index_items_finish_collection(Optional ByVal target_active_state As Integer = 0, Optional ByVal target_public_state As Integer = 0) As DataTable
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try


        Dim cmd As New MySqlCommand
        With cmd
            .Connection = conn
            ' With the defaults (0,0), the query still keeps only finishes.active = 1, but it
            ' applies no condition to the finish type or to public_item.
            If target_active_state = 0 And target_public_state = 0 Then
                .CommandText = "SELECT finishes.*, finish_types.name AS finish_type_name, finish_types.include_in_name AS include_in_name FROM finishes LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id WHERE finishes.active =1"
            ElseIf target_active_state = 1 And target_public_state = 0 Then
                ' With (1,0), the type must also be active. Because that condition sits in WHERE,
                ' it removes finishes whose LEFT JOIN found no type row, since the type's active
                ' column is NULL for them.
                .CommandText = "SELECT finishes.*, finish_types.name AS finish_type_name, finish_types.include_in_name AS include_in_name FROM finishes LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id WHERE finishes.active=1 AND finish_types.active=1"
            ElseIf target_active_state = 1 And target_public_state = 1 Then
                ' With (1,1), the finish must be public as well as active, and its type must be
                ' active.
                .CommandText = "SELECT finishes.*, finish_types.name AS finish_type_name, finish_types.include_in_name AS include_in_name FROM finishes LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id WHERE finishes.active=1 AND finish_types.active=1 AND finishes.active=1 AND finishes.public_item=1"
            End If
        End With

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim return_ds As New DataSet
        da.Fill(return_ds)

        conn.Close()
        conn.Dispose()

        Return return_ds.Tables(0)
        Finally
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the finishes that a product in the range could use: those not yet taken by any product
    ''' in the range, plus the product's current finish so it stays selectable in the list.
    ''' </summary>
    Public Shared Function get_available_finishes_including_current_finish(ByVal range_id As Integer, ByVal current_product_finish_id As Integer) As DataTable
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try


        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        With cmd.Parameters
            .Add("@range_id", MySqlDbType.Int16).Value = range_id
            .Add("@current_product_finish_id", MySqlDbType.Int16).Value = current_product_finish_id
        End With

        ' AND binds tighter than OR, so the row whose id equals @current_product_finish_id is
        ' returned on the second branch alone. The active and NOT IN conditions apply only to the
        ' first branch.
        cmd.CommandText = "SELECT finishes.*, finish_types.name AS finish_type_name, finish_types.include_in_name AS include_in_name FROM finishes LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id WHERE finishes.active >=0 AND (finishes.id NOT IN (SELECT products.finish_id FROM products WHERE products.range_id = @range_id)) OR (finishes.id = @current_product_finish_id)"

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim return_ds As New DataSet
        da.Fill(return_ds)

        conn.Close()
        conn.Dispose()

        Return return_ds.Tables(0)
        Finally
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns finishes not yet paired with the range in product_images, sorted by the combined
    ''' type-and-finish name.
    ''' </summary>
    Public Shared Function get_available_finishes_by_range(ByVal range_id As Integer) As DataTable
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try


        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        With cmd.Parameters
            .Add("@range_id", MySqlDbType.Int16).Value = range_id
        End With

        Dim sb_sql As New Text.StringBuilder
        sb_sql.Append("SELECT ")
        sb_sql.Append("finishes.*,")
        sb_sql.Append("finish_types.name AS finish_type_name,")
        sb_sql.Append("finish_types.include_in_name AS include_in_name,")
        ' NULLIF turns an empty name into NULL, and CONCAT_WS skips NULL arguments, so no stray
        ' space appears. For example, type "Gloss" with finish "Red" gives "Gloss Red", type
        ' "Gloss" with finish "" gives "Gloss", and both empty gives an empty string.
        sb_sql.Append("CONCAT_WS(' ', NULLIF(finish_types.name, ''), NULLIF(finishes.finish_name, '')) as full_name_and_type ")
        sb_sql.Append("FROM finishes ")
        sb_sql.Append("LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id ")
        sb_sql.Append("WHERE finishes.active >=0 AND ")
        sb_sql.Append("(finishes.id NOT IN ")
        ' The subquery collects every finish already attached to an image of this range. Any
        ' finish in that set is left out, whatever image it was used with.
        sb_sql.Append("(SELECT product_images.finish_id FROM product_images WHERE product_images.range_id = @range_id) ")
        sb_sql.Append(") ")
        sb_sql.Append("order by full_name_and_type ASC")
        cmd.CommandText = sb_sql.ToString()

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim return_ds As New DataSet
        da.Fill(return_ds)

        conn.Close()
        conn.Dispose()

        Return return_ds.Tables(0)
        Finally
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Works like get_available_finishes_by_range, except that a finish counts as taken when a
    ''' product in the range uses it, rather than when an image row does.
    ''' </summary>
    Public Shared Function get_available_product_finishes_by_range(ByVal range_id As Integer) As DataTable
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try


        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        With cmd.Parameters
            .Add("@range_id", MySqlDbType.Int16).Value = range_id
        End With

        Dim sb_sql As New Text.StringBuilder
        sb_sql.Append("SELECT ")
        sb_sql.Append("finishes.*,")
        sb_sql.Append("finish_types.name AS finish_type_name,")
        sb_sql.Append("finish_types.include_in_name AS include_in_name,")
        sb_sql.Append("CONCAT_WS(' ', NULLIF(finish_types.name, ''), NULLIF(finishes.finish_name, '')) as full_name_and_type ")
        sb_sql.Append("FROM finishes ")
        sb_sql.Append("LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id ")
        sb_sql.Append("WHERE finishes.active >=0 AND ")
        sb_sql.Append("(finishes.id NOT IN ")
        ' This is the only line that differs from get_available_finishes_by_range, where the
        ' subquery reads product_images.
        sb_sql.Append("(SELECT products.finish_id FROM products WHERE products.range_id = @range_id) ")
        sb_sql.Append(") ")
        sb_sql.Append("order by full_name_and_type ASC")
        cmd.CommandText = sb_sql.ToString()

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim return_ds As New DataSet
        da.Fill(return_ds)

        conn.Close()
        conn.Dispose()

        Return return_ds.Tables(0)
        Finally
            conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns finishes that some product in the range uses but that are not yet paired with this
    ''' particular image in product_images. These are the finishes still free to attach to the
    ''' image.
    ''' </summary>
    Public Shared Function get_available_finishes_by_range_and_image(ByVal range_id As Integer, ByVal image_id As Integer) As DataTable
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try


        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        With cmd.Parameters
            .Add("@range_id", MySqlDbType.Int16).Value = range_id
            .Add("@image_id", MySqlDbType.Int16).Value = image_id
        End With

        Dim sb_sql As New Text.StringBuilder
        sb_sql.Append("SELECT finishes.*, finish_types.name AS finish_type_name, finish_types.include_in_name AS include_in_name, CONCAT_WS(' ', NULLIF(finish_types.name, ''), NULLIF(finishes.finish_name, '')) AS full_name_and_type ")
        sb_sql.Append("FROM finishes ")
        sb_sql.Append("LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id ")
        sb_sql.Append("WHERE finishes.active >=0 AND ")
        sb_sql.Append("(finishes.id NOT IN ")
        sb_sql.Append("(")
        sb_sql.Append("SELECT product_images.finish_id ")
        sb_sql.Append("FROM product_images ")
        ' The exclusion needs both range_id and image_id to match. A finish paired with another
        ' image of the same range can therefore still be returned.
        sb_sql.Append("WHERE product_images.range_id=@range_id AND product_images.image_id=@image_id) ")
        sb_sql.Append(") ")
        sb_sql.Append("AND ")
        ' The inclusion branch limits results to finishes that products in the range actually use.
        ' Both conditions must hold for a row to be returned.
        sb_sql.Append("(finishes.id IN ")
        sb_sql.Append(" (SELECT products.finish_id ")
        sb_sql.Append("FROM products ")
        sb_sql.Append("WHERE products.range_id = @range_id) ")
        sb_sql.Append(") ")
        sb_sql.Append("ORDER BY full_name_and_type ASC")

        cmd.CommandText = sb_sql.ToString()

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim return_ds As New DataSet
        da.Fill(return_ds)

        conn.Close()
        conn.Dispose()

        Return return_ds.Tables(0)
        Finally
            conn.Dispose()
        End Try

    End Function
    ''' <summary>Return an active, current finish based on an input finish code</summary>
    Public Shared Function get_current_active_finishes_by_finish_code(ByVal finish_code As String) As DataTable
        ' A finish code can match several rows, so the result may hold more than one finish,
        ' ordered by finish_name.
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try


        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        cmd.Parameters.Add("@finish_code", MySqlDbType.VarChar).Value = finish_code

        ' Only rows with active = 1 are returned, and an unknown code gives an empty table with
        ' the usual columns.
        cmd.CommandText = "SELECT finishes.*, finish_types.name AS finish_type_name,finish_types.include_in_name AS include_in_name FROM finishes LEFT JOIN finish_types ON finishes.finish_type_id=finish_types.id WHERE finishes.active=1 AND finishes.finish_code=@finish_code order by finishes.finish_name ASC"

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim return_ds As New DataSet
        da.Fill(return_ds)

        conn.Close()
        conn.Dispose()

        Return return_ds.Tables(0)
        Finally
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active finishes shown on a tab that are used by any of the listed products,
    ''' keeping one row per SEO_phrase.
    ''' </summary>
    Public Shared Function get_distinct_finishes_by_products_id_csv_dt(ByVal product_id_csv As String) As DataTable
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try

        Dim cmd As New MySqlCommand

        With cmd
            .Connection = conn

            Dim sqlString As New System.Text.StringBuilder
            sqlString.Append("select finishes.* from finishes where finishes.active=1 AND finishes.display_on_tab=1 AND finishes.id in ")
            sqlString.Append("(select products.finish_id from products where (")

            ' Each comma-separated piece becomes its own parameter. For example, "4,9" yields
            ' "products.id=@product_id_0 OR products.id=@product_id_1". An empty csv still yields
            ' one parameter holding an empty string.
            Dim var_Array() As String = product_id_csv.Split(",")
            Dim target_range_id_clause_string As String = String.Empty
            Dim param_index As Integer = 0

            For Each var In var_Array
                ' The clause string is empty only before the first id is added, so " OR " is
                ' placed only between terms.
                If target_range_id_clause_string.Trim.Length <> 0 Then
                    target_range_id_clause_string += " OR "
                End If
                Dim param_name As String = "@product_id_" & param_index
                target_range_id_clause_string += " products.id=" & param_name
                .Parameters.Add(param_name, MySqlDbType.VarChar).Value = var.ToString
                param_index += 1
            Next
            sqlString.Append(target_range_id_clause_string)
            sqlString.Append(")")
            ' Grouping by SEO_phrase collapses finishes that share a phrase into a single row, so
            ' the table holds at most one finish per phrase.
            sqlString.Append(") group by finishes.SEO_phrase")
            .CommandText = sqlString.ToString
        End With

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim return_ds As New DataSet
        da.Fill(return_ds)

        conn.Close()
        conn.Dispose()

        Return return_ds.Tables(0)
        Finally
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Permanently removes the finish row with the given id. Rows in products or product_images
    ''' that refer to it are not changed by this method.
    ''' </summary>
    Public Shared Sub delete_finish(ByVal finish_id As Integer)
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try

        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        'Setup command text and any required parameters
        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = finish_id
            .CommandText = "DELETE FROM finishes WHERE finishes.id=@id"
        End With

        ' The adapter's Fill is what executes the DELETE. The statement returns no result set, and
        ' the DataSet is discarded.
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim return_ds As New DataSet
        da.Fill(return_ds)

        conn.Close()
        conn.Dispose()
        Finally
            conn.Dispose()
        End Try
    End Sub
    ''' <summary>Return a full, filtered list of finishes by the csv of their range IDs</summary>
    Public Shared Function get_finishes_and_range_parent_by_range_id_csv_dt(ByVal range_id_csv As String, Optional ByVal target_active_state As Integer = 0, Optional ByVal target_public_state As Integer = 0) As DataTable

        ' The result is built before any query runs, so a blank csv can return an empty table
        ' without opening a connection.
        Dim return_dt As DataTable
        Dim default_dt As New DataTable

        ' A csv that is empty or only whitespace returns default_dt, a DataTable with no columns
        ' and no rows, instead of running a query with an empty OR clause.
        If range_id_csv.Trim.Length <> 0 Then
            Dim conn As MySqlConnection


            conn = OpenDbConnection()
            Try
            Dim cmd As New MySqlCommand
            cmd.Connection = conn

            Dim target_range_id_clause_string_sb As New System.Text.StringBuilder
            ' Each range id gets a numbered parameter. For example, "3,7" produces
            ' "products.range_id=@range_id_0 OR products.range_id=@range_id_1", wrapped in
            ' parentheses so it combines correctly with the other AND conditions.
            Dim range_ids() As String = range_id_csv.Split(",")
            For i As Integer = 0 To range_ids.Length - 1
                If i > 0 Then
                    target_range_id_clause_string_sb.Append(" OR ")
                End If
                target_range_id_clause_string_sb.Append("products.range_id=@range_id_" & i)
                cmd.Parameters.Add("@range_id_" & i, MySqlDbType.VarChar).Value = range_ids(i)
            Next

            Dim sql_sb As New System.Text.StringBuilder

            ' Only the flag pairs (0,0), (1,0) and (1,1) choose a query. Each query groups by
            ' finish_id, so a finish used in several of the listed ranges appears once, and
            ' results are sorted by range then finish.
            If target_active_state = 0 And target_public_state = 0 Then
                sql_sb.Append("select products.range_id, products.finish_id, finishes.finish_name from products ")
                sql_sb.Append("left join finishes on finishes.id = products.finish_id ")
                sql_sb.Append("WHERE (" & target_range_id_clause_string_sb.ToString & ") ")
                sql_sb.Append("GROUP BY products.finish_id order by range_id asc, finish_id asc")
            ElseIf target_active_state = 1 And target_public_state = 0 Then
                sql_sb.Append("select products.range_id, products.finish_id, finishes.finish_name from products ")
                sql_sb.Append("left join finishes on finishes.id = products.finish_id ")
                ' Testing finishes.active in WHERE also drops products whose LEFT JOIN found no
                ' finish, because the joined columns are NULL for them.
                sql_sb.Append("WHERE finishes.active=1 AND (" & target_range_id_clause_string_sb.ToString & ") ")
                sql_sb.Append("GROUP BY products.finish_id order by range_id asc, finish_id asc")
            ElseIf target_active_state = 1 And target_public_state = 1 Then
                sql_sb.Append("select products.range_id, products.finish_id, finishes.finish_name from products ")
                sql_sb.Append("left join finishes on finishes.id = products.finish_id ")
                ' The (1,1) variant also requires the product itself to be public, not just the
                ' finish.
                sql_sb.Append("WHERE finishes.active=1 AND finishes.public_item=1 AND products.public_item=1 AND (" & target_range_id_clause_string_sb.ToString & ") ")
                sql_sb.Append("GROUP BY products.finish_id order by range_id asc, finish_id asc")
            End If

            cmd.CommandText = sql_sb.ToString
            Dim da As New MySqlDataAdapter
            da.SelectCommand = cmd
            Dim return_ds As New DataSet
            da.Fill(return_ds)

            conn.Close()
            conn.Dispose()


            return_dt = return_ds.Tables(0)
            Finally
                conn.Dispose()
            End Try

        Else

            ' With no range ids, the caller gets a DataTable with no columns, so code reading
            ' finish_name or range_id from it must first check whether the table has any rows.
            return_dt = default_dt
        End If
        Return return_dt
    End Function
    ''' <summary>Return a list of finish IDs used by the products of a range ID</summary>
    Public Shared Function get_active_current_finishes_by_range_id(ByVal range_id As Integer) As DataTable
        ' Returns one row per distinct finish_id among the range's products. The query applies no
        ' active or public filter.
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try


        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        cmd.Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id


        Dim sql_sb As New System.Text.StringBuilder
        sql_sb.Append("select products.finish_id from products where products.range_id=@range_id group by finish_id")
        cmd.CommandText = sql_sb.ToString

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim return_ds As New DataSet
        da.Fill(return_ds)

        conn.Close()
        conn.Dispose()

        Return return_ds.Tables(0)
        Finally
            conn.Dispose()
        End Try
    End Function

    'used to build left hand menu
    Public Shared Function get_range_finishes_csv_by_range_dt(ByVal range_id As Integer) As DataTable
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try


        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        cmd.Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id


        Dim sql_sb As New System.Text.StringBuilder
        ' group_concat always produces exactly one row. For products with finish ids 2, 5 and 5 it
        ' yields "2,5", and for a range with no products children_csv is NULL.
        sql_sb.Append("select group_concat(DISTINCT products.finish_id SEPARATOR ',') as children_csv from products where products.range_id=@range_id")
        cmd.CommandText = sql_sb.ToString

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim return_ds As New DataSet
        da.Fill(return_ds)

        conn.Close()
        conn.Dispose()

        Return return_ds.Tables(0)
        Finally
            conn.Dispose()
        End Try
    End Function
    'used to build left hand menu
    Public Shared Function get_finish_type_finishes_csv_by_finish_type_dt(ByVal finish_type_id As Integer) As DataTable
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try


        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        cmd.Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = finish_type_id


        Dim sql_sb As New System.Text.StringBuilder
        ' Returns one row whose children_csv lists the type's finish ids in ascending order, for
        ' example "1,4,8". It includes inactive finishes, and it is NULL when the type has no
        ' finishes.
        sql_sb.Append("select group_concat(DISTINCT finishes.id ORDER BY finishes.id ASC SEPARATOR ',') as children_csv from finishes where finishes.finish_type_id=@finish_type_id")
        cmd.CommandText = sql_sb.ToString

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim return_ds As New DataSet
        da.Fill(return_ds)

        conn.Close()
        conn.Dispose()

        Return return_ds.Tables(0)
        Finally
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a single-row csv of the finishes that the range's products use and that also appear
    ''' in finish_id_csv, which is the intersection of the two sets.
    ''' </summary>
    Public Shared Function get_range_finishes_csv_by_range_and_permitted_finishes_dt(ByVal range_id As Integer, ByVal finish_id_csv As String) As DataTable
        Dim conn As MySqlConnection
        conn = OpenDbConnection()
        Try


        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        cmd.Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id

        Dim target_finish_id_clause_string_sb As New System.Text.StringBuilder
        ' Each permitted id becomes a numbered parameter joined by OR. For example, with the
        ' range's products using 1, 2 and 3, and a csv of "2,3,9", children_csv holds 2 and 3 and
        ' is NULL when nothing overlaps.
        Dim finish_ids() As String = finish_id_csv.Split(",")
        For i As Integer = 0 To finish_ids.Length - 1
            If i > 0 Then
                target_finish_id_clause_string_sb.Append(" OR ")
            End If
            target_finish_id_clause_string_sb.Append("products.finish_id=@finish_id_" & i)
            cmd.Parameters.Add("@finish_id_" & i, MySqlDbType.VarChar).Value = finish_ids(i)
        Next

        Dim sql_sb As New System.Text.StringBuilder
        ' DISTINCT without ORDER BY means the order of ids in children_csv is not fixed by this
        ' query.
        sql_sb.Append("select group_concat(DISTINCT products.finish_id SEPARATOR ',') as children_csv from products ")
        sql_sb.Append("where products.range_id=@range_id ")
        sql_sb.Append("AND (" & target_finish_id_clause_string_sb.ToString & ")")

        cmd.CommandText = sql_sb.ToString

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim return_ds As New DataSet
        da.Fill(return_ds)

        conn.Close()
        conn.Dispose()

        Return return_ds.Tables(0)
        Finally
            conn.Dispose()
        End Try
    End Function

End Class
