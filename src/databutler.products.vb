' Reads product rows from a MySQL database and returns them as DataTables. Each query joins a
' product to its range, that range's collection, its finish and its finish type, so callers get
' names, colour components and image file names in one row. Each query method follows the same
' path: it takes a connection from OpenDbConnection and binds integer parameters by name. It then
' builds the SQL text in a StringBuilder, lets a MySqlDataAdapter fill a DataSet, closes and
' disposes the connection in a Finally block and returns the first table. The query methods differ
' in their WHERE filters and ORDER BY keys, which decide whether inactive, non-public, seasonal or
' non-caption rows appear; one further method deletes a product by id. Nothing is shared between
' calls, since every method opens and releases its own connection.
Imports MySql.Data.MySqlClient
Partial Public Class databutler

    ''' <summary>
    ''' Returns every product in the given range with no active or public filtering; a range with no
    ''' products gives an empty table with its columns, not Nothing.
    ''' </summary>
    Public Shared Function get_all_products_by_range_id(ByVal range_id As Integer) As DataTable
        ' This method owns the connection it receives and releases it in the Finally block below,
        ' so a caller must not expect it to stay open.
        Dim conn As MySqlConnection = OpenDbConnection()
        Dim comm As MySqlCommand = New MySqlCommand
        comm.Connection = conn
        With comm
            ' The range id is bound as a named parameter rather than pasted into the SQL text, so
            ' @range_id in the WHERE clause must keep exactly this name.
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id

            ' The statement is assembled from fixed fragments, each ending in a space so adjacent
            ' fragments do not run together.
            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT ")
            sb.Append("products.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name, ")
            sb.Append("collections.id AS collection_id, ")
            sb.Append("finishes.finish_name AS finish_name, ")
            sb.Append("finishes.finish_code AS finish_code, ")
            sb.Append("finishes.r_value AS r_value, ")
            sb.Append("finishes.g_value AS g_value, ")
            sb.Append("finishes.b_value AS b_value, ")
            sb.Append("finishes.image_filename AS finish_image_filename, ")
            sb.Append("finish_types.id as finish_type_id, ")
            sb.Append("finish_types.include_in_name AS include_in_name, ")
            sb.Append("finish_types.name as finish_type_name, ")
            ' NULLIF turns empty names into NULL and CONCAT_WS skips NULLs, so the space appears
            ' only between two real values: type 'Painted' with finish 'Ivory' gives 'Painted
            ' Ivory', while an empty type name gives just 'Ivory' with no leading space.
            sb.Append("CONCAT_WS(' ', NULLIF(finish_types.name, ''), NULLIF(finishes.finish_name, '')) as full_name_and_type ")
            sb.Append("FROM products ")
            sb.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            ' The collection is reached through the product's range by a scalar subquery; if the
            ' range row is missing, the subquery gives NULL, no collection matches, and the LEFT
            ' JOIN keeps the product with NULL collection columns.
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            ' Select-list aliases are not visible in an ON clause, so the unqualified
            ' finish_type_id here is matched against a column of a table already joined, not
            ' against the finish_type_id alias above.
            sb.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sb.Append("WHERE products.range_id=@range_id ")
            ' MySQL accepts select aliases in ORDER BY, so sorting uses the joined names and the
            ' computed full_name_and_type; rows whose names came back NULL sort first under ASC.
            sb.Append("ORDER BY collection_name ASC, range_name ASC, full_name_and_type ASC")
            .CommandText = sb.ToString
            Dim da As New MySqlDataAdapter
            da.SelectCommand = comm
            Dim ds As New DataSet
            ' The Finally block releases the connection even when Fill throws; the exception then
            ' propagates and the Return below is not reached.
            Try
                da.Fill(ds)
            Finally
                conn.Close()
                conn.Dispose()
            End Try
            ' Fill places the one SELECT result in Tables(0); zero matching rows still leave a
            ' table with columns and no rows.
            Return ds.Tables(0)
        End With
    End Function

    ''' <summary>
    ''' Same columns, joins and ordering as get_all_products_by_range_id, narrowed to products
    ''' flagged as sample doors.
    ''' </summary>
    Public Shared Function get_all_sample_door_products_by_range_id(ByVal range_id As Integer) As DataTable
        Dim conn As MySqlConnection = OpenDbConnection()
        Dim comm As MySqlCommand = New MySqlCommand
        comm.Connection = conn
        With comm
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id

            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT ")
            sb.Append("products.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name, ")
            sb.Append("collections.id AS collection_id, ")
            sb.Append("finishes.finish_name AS finish_name, ")
            sb.Append("finishes.finish_code AS finish_code, ")
            sb.Append("finishes.r_value AS r_value, ")
            sb.Append("finishes.g_value AS g_value, ")
            sb.Append("finishes.b_value AS b_value, ")
            sb.Append("finishes.image_filename AS finish_image_filename, ")
            sb.Append("finish_types.id as finish_type_id, ")
            sb.Append("finish_types.include_in_name AS include_in_name, ")
            sb.Append("finish_types.name as finish_type_name, ")
            sb.Append("CONCAT_WS(' ', NULLIF(finish_types.name, ''), NULLIF(finishes.finish_name, '')) as full_name_and_type ")
            sb.Append("FROM products ")
            sb.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            sb.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' Only rows whose sample_door equals 1 pass; a NULL or any other value excludes the
            ' product.
            sb.Append("WHERE products.range_id=@range_id AND products.sample_door=1 ")
            sb.Append("ORDER BY collection_name ASC, range_name ASC, full_name_and_type ASC")
            .CommandText = sb.ToString
            Dim da As New MySqlDataAdapter
            da.SelectCommand = comm
            Dim ds As New DataSet
            Try
                da.Fill(ds)
            Finally
                conn.Close()
                conn.Dispose()
            End Try
            Return ds.Tables(0)
        End With
    End Function

    ''' <summary>
    ''' Returns the range's products of one finish type, with no active or public filtering.
    ''' </summary>
    Public Shared Function get_available_products_by_range_id_finish_type_id(ByVal range_id As Integer, ByVal finish_type_id As Integer) As DataTable
        Dim conn As MySqlConnection = OpenDbConnection()
        Dim comm As MySqlCommand = New MySqlCommand
        comm.Connection = conn
        With comm
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            .Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = finish_type_id

            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT ")
            sb.Append("products.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name, ")
            sb.Append("collections.id AS collection_id, ")
            sb.Append("finishes.finish_name AS finish_name, ")
            sb.Append("finishes.finish_code AS finish_code, ")
            sb.Append("finishes.r_value AS r_value, ")
            sb.Append("finishes.g_value AS g_value, ")
            sb.Append("finishes.b_value AS b_value, ")
            sb.Append("finishes.image_filename AS finish_image_filename, ")
            sb.Append("finish_types.id as finish_type_id, ")
            sb.Append("finish_types.include_in_name AS include_in_name, ")
            ' No full_name_and_type column is computed here, so ordering uses finish_type_name and
            ' finish_name as two separate keys.
            sb.Append("finish_types.name as finish_type_name ")
            sb.Append("FROM products ")
            sb.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            sb.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' Testing finish_types.id in WHERE drops any product whose finish or finish type did
            ' not join: its finish_types.id is NULL and NULL = @finish_type_id is never true, so
            ' the LEFT JOIN behaves like an inner join for this query.
            sb.Append("WHERE products.range_id=@range_id AND finish_types.id = @finish_type_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sb.ToString
            Dim da As New MySqlDataAdapter
            da.SelectCommand = comm
            Dim ds As New DataSet
            Try
                da.Fill(ds)
            Finally
                conn.Close()
                conn.Dispose()
            End Try
            Return ds.Tables(0)
        End With
    End Function

    ''' <summary>
    ''' Returns a range's products of one finish type whose collection, range, finish type and
    ''' finish are all active and public, whose finish is shown on the tab, and optionally excluding
    ''' seasonal finishes; higher stock comes first.
    ''' </summary>
    Public Shared Function get_available_products_by_range_id_finish_type_id_stock_first(ByVal range_id As Integer, ByVal finish_type_id As Integer, ByVal include_seasonal As Boolean) As DataTable
        Dim conn As MySqlConnection = OpenDbConnection()
        Dim comm As MySqlCommand = New MySqlCommand
        comm.Connection = conn
        With comm
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            .Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = finish_type_id

            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT ")
            sb.Append("products.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name, ")
            sb.Append("collections.id AS collection_id, ")
            sb.Append("finishes.finish_name AS finish_name, ")
            sb.Append("finishes.finish_code AS finish_code, ")
            sb.Append("finishes.r_value AS r_value, ")
            sb.Append("finishes.g_value AS g_value, ")
            sb.Append("finishes.b_value AS b_value, ")
            sb.Append("finishes.image_filename AS finish_image_filename, ")
            sb.Append("finish_types.id as finish_type_id, ")
            sb.Append("finish_types.include_in_name AS include_in_name, ")
            sb.Append("finish_types.name as finish_type_name ")
            sb.Append("FROM products ")
            sb.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            sb.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' Every flag test on a joined table sits in WHERE, so a product missing any joined row
            ' has NULL flags and is filtered out.
            sb.Append("WHERE ")
            sb.Append("collections.active=1 AND collections.public_item =1 AND  ")
            sb.Append("ranges.active=1 AND ranges.public_item =1 AND  ")
            sb.Append("finish_types.active=1 AND finish_types.public_item =1 AND ")
            sb.Append("finishes.active=1 AND finishes.public_item =1 AND  ")
            sb.Append("products.public_item=1 AND ")
            ' With include_seasonal False only seasonal_finish = 0 rows remain; with True the
            ' clause is left out and seasonal and non-seasonal products both come back. Each
            ' fragment ends in 'AND ' so the final appended line closes the chain either way.
            If Not include_seasonal Then
                sb.Append("products.seasonal_finish = 0 AND ")
            End If
            ' products.stock DESC is the first sort key, so a row with stock 5 precedes one with
            ' stock 0 even when its collection name sorts later; the name keys only order rows of
            ' equal stock.
            sb.Append("finishes.display_on_tab=1 AND products.range_id=@range_id AND finish_types.id = @finish_type_id ORDER BY products.stock DESC, collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sb.ToString
            Dim da As New MySqlDataAdapter
            da.SelectCommand = comm
            Dim ds As New DataSet
            Try
                da.Fill(ds)
            Finally
                conn.Close()
                conn.Dispose()
            End Try
            Return ds.Tables(0)
        End With
    End Function

    ''' <summary>
    ''' Returns only seasonal products of a range under the same active, public and display_on_tab
    ''' filters as the stock-first query, but with no finish type filter and no stock ordering.
    ''' </summary>
    Public Shared Function get_available_products_by_range_id_seasonal(ByVal range_id As Integer) As DataTable
        Dim conn As MySqlConnection = OpenDbConnection()
        Dim comm As MySqlCommand = New MySqlCommand
        comm.Connection = conn
        With comm
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id

            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT ")
            sb.Append("products.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name, ")
            sb.Append("collections.id AS collection_id, ")
            sb.Append("finishes.finish_name AS finish_name, ")
            sb.Append("finishes.finish_code AS finish_code, ")
            sb.Append("finishes.r_value AS r_value, ")
            sb.Append("finishes.g_value AS g_value, ")
            sb.Append("finishes.b_value AS b_value, ")
            sb.Append("finishes.image_filename AS finish_image_filename, ")
            sb.Append("finish_types.id as finish_type_id, ")
            sb.Append("finish_types.include_in_name AS include_in_name, ")
            sb.Append("finish_types.name as finish_type_name ")
            sb.Append("FROM products ")
            sb.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            sb.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sb.Append("WHERE ")
            sb.Append("collections.active=1 AND collections.public_item =1 AND  ")
            sb.Append("ranges.active=1 AND ranges.public_item =1 AND  ")
            sb.Append("finish_types.active=1 AND finish_types.public_item =1 AND ")
            sb.Append("finishes.active=1 AND finishes.public_item =1 AND  ")
            sb.Append("products.public_item=1 AND ")

            ' This fixed clause is the mirror of the seasonal_finish = 0 clause that the
            ' stock-first query adds when include_seasonal is False.
            sb.Append("products.seasonal_finish = 1 AND ")

            ' display_on_tab = 1 on the finish is required here as in the stock-first query.
            sb.Append("finishes.display_on_tab=1 AND products.range_id=@range_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")

            .CommandText = sb.ToString
            Dim da As New MySqlDataAdapter
            da.SelectCommand = comm
            Dim ds As New DataSet
            Try
                da.Fill(ds)
            Finally
                conn.Close()
                conn.Dispose()
            End Try
            Return ds.Tables(0)
        End With
    End Function

    ''' <summary>
    ''' Lists products across all ranges; no parameter is bound, so the command runs with an empty
    ''' Parameters collection.
    ''' </summary>
    Public Shared Function get_all_index_items_product_collection() As DataTable
        Dim conn As MySqlConnection = OpenDbConnection()
        Dim comm As MySqlCommand = New MySqlCommand
        comm.Connection = conn
        With comm

            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT ")
            sb.Append("products.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name, ")
            sb.Append("collections.id AS collection_id, ")
            sb.Append("finishes.finish_name AS finish_name, ")
            sb.Append("finishes.finish_code AS finish_code, ")
            sb.Append("finishes.r_value AS r_value, ")
            sb.Append("finishes.g_value AS g_value, ")
            sb.Append("finishes.b_value AS b_value, ")
            sb.Append("finishes.image_filename AS finish_image_filename, ")
            sb.Append("finish_types.id as finish_type_id, ")
            sb.Append("finish_types.include_in_name AS include_in_name, ")
            sb.Append("finish_types.name as finish_type_name ")
            sb.Append("FROM products ")
            sb.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            sb.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' active >= 0 keeps 0, 1 or any larger value but excludes negative values and NULL, so
            ' a product with active -1 never appears in this list.
            sb.Append("WHERE products.active >= 0 ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sb.ToString
            Dim da As New MySqlDataAdapter
            da.SelectCommand = comm
            Dim ds As New DataSet
            Try
                da.Fill(ds)
            Finally
                conn.Close()
                conn.Dispose()
            End Try
            Return ds.Tables(0)
        End With
    End Function

    ''' <summary>
    ''' Deletes one product row by id and returns nothing.
    ''' </summary>
    Public Shared Sub delete_product(ByVal product_id As Integer)
        Dim conn As MySqlConnection = OpenDbConnection()
        Dim comm As MySqlCommand = New MySqlCommand
        comm.Connection = conn
        With comm
            .Parameters.Add("@id", MySqlDbType.Int16).Value = product_id
            .CommandText = "DELETE FROM products WHERE id=@id"
            Dim da As New MySqlDataAdapter
            ' The DELETE is executed through the adapter's Fill; it yields no result set, so the
            ' DataSet is left unused.
            da.SelectCommand = comm
            Dim ds As New DataSet
            ' If no row has this id, the statement affects nothing and no error is raised.
            Try
                da.Fill(ds)
            Finally
                conn.Close()
                conn.Dispose()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Returns products linked to an image through product_images, adding range_code to the usual
    ''' columns, with products.active &gt;= 0 as the only flag test.
    ''' </summary>
    Public Shared Function get_all_products_in_use_by_given_image_id(ByVal image_id As Integer) As DataTable
        Dim conn As MySqlConnection = OpenDbConnection()
        Dim comm As MySqlCommand = New MySqlCommand
        comm.Connection = conn
        With comm
            .Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id

            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT ")
            sb.Append("products.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("ranges.range_code AS range_code, ")
            sb.Append("collections.collection_name AS collection_name, ")
            sb.Append("collections.id AS collection_id, ")
            sb.Append("finishes.finish_name AS finish_name, ")
            sb.Append("finishes.finish_code AS finish_code, ")
            sb.Append("finishes.r_value AS r_value, ")
            sb.Append("finishes.g_value AS g_value, ")
            sb.Append("finishes.b_value AS b_value, ")
            sb.Append("finishes.image_filename AS finish_image_filename, ")
            sb.Append("finish_types.id as finish_type_id, ")
            sb.Append("finish_types.include_in_name AS include_in_name, ")
            sb.Append("finish_types.name as finish_type_name ")
            sb.Append("FROM products ")
            sb.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            sb.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' The IN subquery collects product ids linked to this image; a product listed twice
            ' for the same image still appears once, since IN tests membership instead of joining
            ' rows.
            sb.Append("WHERE products.active >= 0 AND products.id in (select product_id from product_images where image_id = @image_id) ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")

            .CommandText = sb.ToString
            Dim da As New MySqlDataAdapter
            da.SelectCommand = comm
            Dim ds As New DataSet
            Try
                da.Fill(ds)
            Finally
                conn.Close()
                conn.Dispose()
            End Try
            Return ds.Tables(0)
        End With
    End Function


    ''' <summary>
    ''' Returns image-linked products with range_description and range_code added, at a strictness
    ''' chosen by the two optional state arguments.
    ''' </summary>
    Public Shared Function get_all_products_in_use_by_given_image_id_dt(ByVal image_id As Integer, Optional target_active_state As Integer = Nothing, Optional target_public_state As Integer = Nothing) As DataTable
        Dim conn As MySqlConnection = OpenDbConnection()
        Dim comm As MySqlCommand = New MySqlCommand
        comm.Connection = conn
        With comm
            .Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id

            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT ")
            sb.Append("products.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("ranges.range_description AS range_description, ")
            sb.Append("ranges.range_code AS range_code, ")
            sb.Append("collections.collection_name AS collection_name, ")
            sb.Append("collections.id AS collection_id, ")
            sb.Append("finishes.finish_name AS finish_name, ")
            sb.Append("finishes.finish_code AS finish_code, ")
            sb.Append("finishes.r_value AS r_value, ")
            sb.Append("finishes.g_value AS g_value, ")
            sb.Append("finishes.b_value AS b_value, ")
            sb.Append("finishes.image_filename AS finish_image_filename, ")
            sb.Append("finish_types.id as finish_type_id, ")
            sb.Append("finish_types.include_in_name AS include_in_name, ")
            sb.Append("finish_types.name as finish_type_name ")
            sb.Append("FROM products ")
            sb.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            sb.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sb.Append("WHERE products.active >= 0 AND products.id in (select product_id from product_images where image_id = @image_id) ")
            ' An Integer cannot hold Nothing, so both optional arguments default to 0 and an
            ' explicit 0 behaves exactly like an omitted one. (0,0) requires joined rows with
            ' active >= 0; (1,0) requires active joined rows and a public product; (1,1) requires
            ' everything active and public. Any other pair, such as (0,1) or (2,2), matches no
            ' branch and adds nothing, so only the base WHERE applies.
            If target_active_state = Nothing And target_public_state = Nothing Then

                ' Even this loosest branch drops products whose range, collection, finish or
                ' finish type is missing, because NULL >= 0 is not true.
                sb.Append("AND collections.active>=0 ")
                sb.Append("AND ranges.active>=0 ")
                sb.Append("AND finishes.active>=0 ")
                sb.Append("AND finish_types.active>=0 ")
            ElseIf target_active_state = 1 And target_public_state = Nothing Then
                ' In this branch public_item is tested only on the product itself; the joined
                ' tables need only be active.
                sb.Append("AND products.public_item=1 ")
                sb.Append("AND collections.active=1 ")
                sb.Append("AND ranges.active=1 ")
                sb.Append("AND finishes.active=1 ")
                sb.Append("AND finish_types.active=1 ")
            ElseIf target_active_state = 1 And target_public_state = 1 Then
                sb.Append("AND products.public_item=1 ")
                sb.Append("AND collections.active=1 AND collections.public_item=1 ")
                sb.Append("AND ranges.active=1 AND ranges.public_item=1 ")
                sb.Append("AND finishes.active=1 AND finishes.public_item=1 ")
                sb.Append("AND finish_types.active=1 AND finish_types.public_item=1 ")
            End If
            ' The leading space keeps ORDER BY apart from the preceding text whichever branch ran,
            ' including when none appended anything.
            sb.Append(" ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")

            .CommandText = sb.ToString
            Dim da As New MySqlDataAdapter
            da.SelectCommand = comm
            Dim ds As New DataSet
            Try
                da.Fill(ds)
            Finally
                conn.Close()
                conn.Dispose()
            End Try
            Return ds.Tables(0)
        End With
    End Function

    'get_all_caption_products_in_use_by_given_image_id
    Public Shared Function get_all_caption_products_in_use_by_given_image_id(ByVal image_id As Integer) As DataTable
        ' Returns active, public products linked to an image, limited to collections flagged
        ' display_in_caption.
        Dim conn As MySqlConnection = OpenDbConnection()
        Dim comm As MySqlCommand = New MySqlCommand
        comm.Connection = conn
        With comm
            .Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id

            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT ")
            sb.Append("products.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name, ")
            sb.Append("collections.id AS collection_id, ")
            sb.Append("finishes.finish_name AS finish_name, ")
            sb.Append("finishes.finish_code AS finish_code, ")
            sb.Append("finishes.r_value AS r_value, ")
            sb.Append("finishes.g_value AS g_value, ")
            sb.Append("finishes.b_value AS b_value, ")
            sb.Append("finishes.image_filename AS finish_image_filename, ")
            sb.Append("finish_types.id as finish_type_id, ")
            sb.Append("finish_types.include_in_name AS include_in_name, ")
            sb.Append("finish_types.name as finish_type_name ")
            sb.Append("FROM products ")
            sb.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            ' The display_in_caption test in the ON clause alone would only blank the collection
            ' columns; the WHERE tests on collections below are what remove products whose
            ' collection is not shown in captions.
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) AND collections.display_in_caption=1 ")
            sb.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            sb.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sb.Append("WHERE ")
            sb.Append("collections.active=1 AND collections.public_item =1 AND  ")
            sb.Append("ranges.active=1 AND ranges.public_item =1 AND  ")
            sb.Append("finish_types.active=1 AND finish_types.public_item =1 AND ")
            sb.Append("finishes.active=1 AND finishes.public_item =1 AND  ")
            sb.Append("products.public_item=1 AND ")
            sb.Append("collections.display_in_caption=1 AND products.active >= 0 AND products.id in (select product_id from product_images where image_id = @image_id) ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sb.ToString
            Dim da As New MySqlDataAdapter
            da.SelectCommand = comm
            Dim ds As New DataSet
            Try
                da.Fill(ds)
            Finally
                conn.Close()
                conn.Dispose()
            End Try
            Return ds.Tables(0)
        End With
    End Function

    ''' <summary>
    ''' Same as the caption query, but finish types, finishes and products need not be public, so a
    ''' non-public product with an active finish and type is included; collections and ranges must
    ''' still be active and public.
    ''' </summary>
    Public Shared Function get_all_caption_products_in_use_by_given_image_id_admin(ByVal image_id As Integer) As DataTable
        Dim conn As MySqlConnection = OpenDbConnection()
        Dim comm As MySqlCommand = New MySqlCommand
        comm.Connection = conn
        With comm
            .Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id

            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT ")
            sb.Append("products.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name, ")
            sb.Append("collections.id AS collection_id, ")
            sb.Append("finishes.finish_name AS finish_name, ")
            sb.Append("finishes.finish_code AS finish_code, ")
            sb.Append("finishes.r_value AS r_value, ")
            sb.Append("finishes.g_value AS g_value, ")
            sb.Append("finishes.b_value AS b_value, ")
            sb.Append("finishes.image_filename AS finish_image_filename, ")
            sb.Append("finish_types.id as finish_type_id, ")
            sb.Append("finish_types.include_in_name AS include_in_name, ")
            sb.Append("finish_types.name as finish_type_name ")
            sb.Append("FROM products ")
            sb.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) AND collections.display_in_caption=1 ")
            sb.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            sb.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sb.Append("WHERE ")
            sb.Append("collections.active=1 AND collections.public_item =1 AND  ")
            sb.Append("ranges.active=1 AND ranges.public_item =1 AND  ")
            sb.Append("finish_types.active=1 AND ")
            sb.Append("finishes.active=1 AND  ")
            ' products.active >= 0 is the only product flag tested here, so product public_item
            ' has no effect on this result.
            sb.Append("collections.display_in_caption=1 AND products.active >= 0 AND products.id in (select product_id from product_images where image_id = @image_id) ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sb.ToString
            Dim da As New MySqlDataAdapter
            da.SelectCommand = comm
            Dim ds As New DataSet
            Try
                da.Fill(ds)
            Finally
                conn.Close()
                conn.Dispose()
            End Try
            Return ds.Tables(0)
        End With
    End Function

    ''' <summary>
    ''' Returns the active, public, caption-displayed products attached to a project through
    ''' your_project_products.
    ''' </summary>
    Public Shared Function get_all_products_in_use_by_given_your_kitchen_id(ByVal your_kitchen_id As Integer) As DataTable
        Dim conn As MySqlConnection = OpenDbConnection()
        Dim comm As MySqlCommand = New MySqlCommand
        comm.Connection = conn
        With comm
            ' The argument is your_kitchen_id but the parameter is named @target_project_id, and
            ' the subquery below refers to that name.
            .Parameters.Add("@target_project_id", MySqlDbType.Int16).Value = your_kitchen_id

            Dim sb As New System.Text.StringBuilder
            sb.Append("SELECT ")
            sb.Append("products.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name, ")
            sb.Append("collections.id AS collection_id, ")
            sb.Append("finishes.finish_name AS finish_name, ")
            sb.Append("finishes.finish_code AS finish_code, ")
            sb.Append("finishes.r_value AS r_value, ")
            sb.Append("finishes.g_value AS g_value, ")
            sb.Append("finishes.b_value AS b_value, ")
            sb.Append("finishes.image_filename AS finish_image_filename, ")
            sb.Append("finish_types.id as finish_type_id, ")
            sb.Append("finish_types.include_in_name AS include_in_name, ")
            sb.Append("finish_types.name as finish_type_name ")
            sb.Append("FROM products ")
            sb.Append("LEFT JOIN ranges ON products.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) AND collections.display_in_caption=1 ")
            sb.Append("LEFT JOIN finishes ON products.finish_id=finishes.id ")
            sb.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sb.Append("WHERE collections.active=1 AND collections.public_item=1 AND ")
            sb.Append("ranges.active=1 AND ranges.public_item=1 AND finishes.active=1 AND finishes.public_item=1 AND ")
            sb.Append("finishes.active=1 AND finishes.public_item=1 AND ")
            sb.Append("finish_types.active=1 AND finish_types.public_item=1 AND ")
            sb.Append("products.public_item=1 AND ")
            ' The IN subquery lists products attached to the given project id; a project with no
            ' products, or an unknown id, gives an empty table.
            sb.Append("collections.display_in_caption=1 AND products.active >= 0 AND products.id in (SELECT your_project_products.product_id FROM your_project_products WHERE your_project_products.your_project_id = @target_project_id) ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sb.ToString
            Dim da As New MySqlDataAdapter
            da.SelectCommand = comm
            Dim ds As New DataSet
            Try
                da.Fill(ds)
            Finally
                conn.Close()
                conn.Dispose()
            End Try
            Return ds.Tables(0)
        End With
    End Function


End Class
