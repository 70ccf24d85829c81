' Data-access routines for two tables, news_fader_images and news_products, kept in matching
' regions. Each reading or writing routine follows one pattern. It gets a connection from
' OpenDbConnection and builds a parameterized MySqlCommand. It runs the command, with
' ExecuteNonQuery for inserts and updates and a MySqlDataAdapter's Fill for reads and deletes. It
' then closes the connection and returns the first DataTable of the filled DataSet. The save
' routines choose insert or update by whether the object's ID is 0, and an insert reads back its
' key with LAST_INSERT_ID on the same connection. The active column separates states: queries
' testing active >= 0 leave out rows marked -1, and get_expired_unused_news_fader_image_record
' looks for -1 rows whose lock is over an hour old.
Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json


Partial Public Class databutler


#Region "news fader images"



    ''' <summary>
    '''  retrieves a specific record 
    ''' </summary>
    ''' <param name="news_image_id">the id of the requested record </param>
    ''' <returns>a datatable containing the requested record</returns>
    Public Shared Function get_news_fader_image_by_id(news_image_id As Integer) As DataTable

        ' Unlike the routines below, this one has no Using block, so the Try/Finally further down
        ' is what releases the connection if Fill throws.
        Dim cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW
            .Parameters.Add("@id", MySqlDbType.Int16).Value = news_image_id

            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.Append("SELECT ")
            sbSQL.Append("news_fader_images.* ")
            sbSQL.Append("FROM news_fader_images ")
            sbSQL.Append("WHERE news_fader_images.id = @id ORDER BY display_order ASC")

            .CommandText = sbSQL.ToString
        End With


        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSW
        Dim dsSW As DataSet = New DataSet
        Try
            daSW.Fill(dsSW)
        Finally
            cnSW.Close()
            cnSW.Dispose()
        End Try

        ' Fill creates the table even when no row matches, so the caller gets an empty table
        ' rather than an error and should check Rows.Count.
        Return dsSW.Tables(0)

    End Function

    ''' <summary>
    ''' Gives the fader images of one news item whose active flag is exactly 1, so rows at 0 are
    ''' excluded as well as -1 rows.
    ''' </summary>
    Public Shared Function get_active_news_fader_images_by_news_id(target_news_id As Integer) As DataTable

        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW
            .Parameters.Add("@target_news_id", MySqlDbType.Int16).Value = target_news_id

            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.Append("SELECT ")
            sbSQL.Append("news_fader_images.* ")
            sbSQL.Append("FROM news_fader_images ")
            ' Only active images, so -1 drafts stay out, in the same order as
            ' get_news_fader_images_by_news_id.
            sbSQL.Append("WHERE news_fader_images.news_id = @target_news_id AND news_fader_images.active = 1 ORDER BY display_order ASC")

            .CommandText = sbSQL.ToString
        End With


        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSW
        Dim dsSW As DataSet = New DataSet
        daSW.Fill(dsSW)

        ' The filled DataSet no longer needs the connection, so Tables(0) can still be returned
        ' after this close; End Using then disposes the connection again.
        cnSW.Close()
        cnSW.Dispose()

        Return dsSW.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns every fader image of one news item whatever its active value, so -1, 0 and 1 rows
    ''' all come back, sorted by display_order ascending.
    ''' </summary>
    Public Shared Function get_news_fader_images_by_news_id(target_news_id As Integer) As DataTable

        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW
            .Parameters.Add("@target_news_id", MySqlDbType.Int16).Value = target_news_id

            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.Append("SELECT ")
            sbSQL.Append("news_fader_images.* ")
            sbSQL.Append("FROM news_fader_images ")
            sbSQL.Append("WHERE news_fader_images.news_id = @target_news_id ORDER BY display_order ASC")

            .CommandText = sbSQL.ToString
        End With


        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSW
        Dim dsSW As DataSet = New DataSet
        daSW.Fill(dsSW)

        cnSW.Close()
        cnSW.Dispose()

        Return dsSW.Tables(0)
        End Using

    End Function


    ''' <summary>
    ''' ID 0 marks an object not yet stored. For a new object the generated id comes back only as
    ''' the return value; this_news_fader_image.ID itself is not changed despite ByRef, so the
    ''' caller must use the result. For an existing object the row is updated and its own ID is
    ''' returned.
    ''' </summary>
    Public Shared Function save_news_fader_image(ByRef this_news_fader_image As news_fader_image) As Integer
        If this_news_fader_image.ID = 0 Then
            Return add_news_fader_image(this_news_fader_image)
        Else
            update_news_fader_image(this_news_fader_image)
            Return this_news_fader_image.ID
        End If
    End Function

    ''' <summary>
    ''' Inserts one row from the object's fields and returns the key MySQL generated for it, or 0 if
    ''' that key could not be read back.
    ''' </summary>
    Private Shared Function add_news_fader_image(ByRef this_news_fader_image As news_fader_image) As Integer
        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_news_fader_image.active
            .Parameters.Add("@news_id", MySqlDbType.Int16).Value = this_news_fader_image.news_id
            .Parameters.Add("@original_filename", MySqlDbType.VarChar).Value = this_news_fader_image.original_filename
            .Parameters.Add("@image_position", MySqlDbType.Int16).Value = this_news_fader_image.image_position
            .Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_news_fader_image.display_order

            ' A lock_timestamp that IsDate does not accept is written as NULL instead of being
            ' converted, so an unset lock clears the column.
            If IsDate(this_news_fader_image.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_news_fader_image.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If

            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_news_fader_image.lock_user_id

            ' id is left out of the column list so the database assigns it; the SELECT
            ' LAST_INSERT_ID() that follows picks that value up.
            .CommandText = "INSERT INTO news_fader_images (active, news_id, original_filename, image_position, display_order, lock_timestamp, lock_user_id) values (@active, @news_id, @original_filename, @image_position, @display_order, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()
        End With

        ' MySQL keeps LAST_INSERT_ID per connection, so this query must run on cnSW before it is
        ' closed below; on a fresh connection it would not report this insert.
        Dim cmSWR As MySqlCommand = New MySqlCommand
        cmSWR.Connection = cnSW
        cmSWR.CommandText = "SELECT LAST_INSERT_ID()"
        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSWR
        Dim dsSWr As DataSet = New DataSet
        daSW.Fill(dsSWr)

        cnSW.Close()
        cnSW.Dispose()

        ' new_id stays 0 unless exactly one row comes back; a returned key of 42 gives new_id 42,
        ' which save_news_fader_image hands to its caller.
        Dim new_id As Integer = 0
        If dsSWr.Tables(0).Rows.Count = 1 Then
            new_id = CInt(dsSWr.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If

        Return new_id
        End Using

    End Function

    ''' <summary>
    ''' Overwrites every stored column of the row whose id equals the object's ID; if no row has
    ''' that id the UPDATE changes nothing and nothing is reported.
    ''' </summary>
    Private Shared Sub update_news_fader_image(ByRef this_news_fader_image As news_fader_image)
        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_news_fader_image.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_news_fader_image.active
            .Parameters.Add("@news_id", MySqlDbType.Int16).Value = this_news_fader_image.news_id
            .Parameters.Add("@original_filename", MySqlDbType.VarChar).Value = this_news_fader_image.original_filename
            .Parameters.Add("@image_position", MySqlDbType.Int16).Value = this_news_fader_image.image_position
            .Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_news_fader_image.display_order

            If IsDate(this_news_fader_image.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_news_fader_image.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If

            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_news_fader_image.lock_user_id

            ' Every column is taken from the object, so fields the caller never loaded are
            ' overwritten with whatever the object holds.
            .CommandText = "UPDATE news_fader_images SET active=@active, news_id=@news_id, original_filename=@original_filename, image_position=@image_position, display_order=@display_order, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            .ExecuteNonQuery()
        End With

        cnSW.Close()
        cnSW.Dispose()
        End Using

    End Sub

    ''' <summary>
    '''  retrieves all active records 
    ''' </summary>
    ''' <returns>a datatable containing all active records ordered by display order</returns>
    Public Shared Function get_all_index_items_news_fader_image_collection() As DataTable

        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW

            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.Append("SELECT ")
            sbSQL.Append("news_fader_images.* ")
            sbSQL.Append("FROM news_fader_images ")
            ' Rows at active -1 are left out by the >= 0 test while 0 and 1 both come back, sorted
            ' by display_order across all news items together.
            sbSQL.Append("WHERE news_fader_images.active >=0 ORDER BY display_order ASC")

            .CommandText = sbSQL.ToString

        End With

        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSW
        Dim dsSW As DataSet = New DataSet
        daSW.Fill(dsSW)

        cnSW.Close()
        cnSW.Dispose()


        Return dsSW.Tables(0)
        End Using

    End Function

    ''' <summary>
    '''   deletes a specific record 
    ''' </summary>
    ''' <param name="news_image_id">the id of the target record</param>
    Public Shared Sub delete_news_fader_image(news_image_id As Integer)

        ' Removes one fader image row by id; nothing here touches related records or files.
        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW

            .Parameters.Add("@id", MySqlDbType.Int16).Value = news_image_id
            .CommandText = "DELETE FROM news_fader_images WHERE id=@id"

            Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
            daSW.SelectCommand = cmSW
            Dim dsSW As DataSet = New DataSet
            ' Fill executes the DELETE; it yields no result set, so dsSW stays empty and is
            ' discarded.
            daSW.Fill(dsSW)

        End With

        cnSW.Close()
        cnSW.Dispose()
        End Using

    End Sub

    ''' <summary>
    '''  retrieves all active records in a specific order within a specific list filter  
    ''' </summary>
    ''' <param name="order_string">the order in which the calling rotuine requires the results to be returned</param>
    ''' <param name="dt_list_filters">a structured datatable containing column field and filter data</param>
    ''' <returns>a datatable containing all active records ordered by the order_string param and within list filters</returns>
    Public Shared Function get_all_index_items_news_fader_image_collection_dt(order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable

        ' Same base query as get_all_index_items_news_fader_image_collection, but the caller
        ' supplies equality filters and the ordering clause. Each filter row must provide
        ' filter_column, filter_value and instructor_id; the last only names the parameter.
        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        Dim sbSQL As New System.Text.StringBuilder
        sbSQL.Append("SELECT ")
        sbSQL.Append("news_fader_images.* ")
        sbSQL.Append("FROM news_fader_images ")
        ' No trailing space here, because the filter text and the order clause each begin with
        ' their own leading space.
        sbSQL.Append("WHERE news_fader_images.active >=0")

        ' Nothing or an empty table skips filtering, leaving only the active >= 0 condition.
        If Not IsNothing(dt_list_filters) AndAlso dt_list_filters.Rows.Count <> 0 Then

            ' This first AND joins the filters onto active >= 0; the counter check below adds AND
            ' only between later filters. With two rows the text becomes "WHERE
            ' news_fader_images.active >=0 AND colA = @filter_value_k1 AND colB =
            ' @filter_value_k2".
            sbSQL.Append(" AND")
            Dim counter As Integer = 0
            For Each row As DataRow In dt_list_filters.Rows
                counter = counter + 1
                ' instructor_id is reduced to letters, digits and underscores and used as the
                ' parameter suffix, so "k-1" gives @filter_value_k1; two rows whose keys reduce to
                ' the same text produce the same parameter name.
                Dim filter_key As String = Regex.Replace(row("instructor_id").ToString, "[^\w]", "")
                ' Values IsNumeric accepts are bound as Int16 through CInt, so "7" is compared as
                ' the number 7; anything else is bound as text.
                If IsNumeric(row("filter_value").ToString) Then
                    cmSW.Parameters.Add("@filter_value_" & filter_key, MySqlDbType.Int16).Value = CInt(row("filter_value").ToString)
                Else
                    cmSW.Parameters.Add("@filter_value_" & filter_key, MySqlDbType.VarChar).Value = row("filter_value").ToString
                End If
                If counter > 1 Then
                    sbSQL.Append(" AND")
                End If
                ' The column name is reduced to word characters and dots so it can sit in the SQL
                ' text as table.column; only the value travels as a parameter.
                sbSQL.Append(" " & Regex.Replace(row("filter_column").ToString, "[^\w\.]", "") & " = @filter_value_" & filter_key)
            Next

        End If

        ' order_string is placed in the SQL text, not bound, so the caller passes the whole
        ' clause, e.g. "ORDER BY display_order ASC". Characters other than word characters, dots,
        ' commas and spaces are removed. Nothing becomes an empty string, leaving no ORDER BY.
        sbSQL.Append(" " & Regex.Replace(If(order_string, ""), "[^\w\., ]", ""))
        cmSW.CommandText = sbSQL.ToString

        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSW
        Dim dsSW As DataSet = New DataSet
        daSW.Fill(dsSW)

        cnSW.Close()
        cnSW.Dispose()

        Return dsSW.Tables(0)
        End Using

    End Function


    ''' <summary>
    ''' Finds at most one fader image still at active -1 whose lock_timestamp is older than the
    ''' cutoff, so a caller can take expired unused records one at a time; an empty table means none
    ''' are left. Rows with a NULL lock_timestamp never satisfy the &lt; comparison.
    ''' </summary>
    Public Shared Function get_expired_unused_news_fader_image_record() As DataTable

        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW


        With cmSW
            ' The cutoff is now minus one hour, formatted and parsed back, which drops fractional
            ' seconds: at 14:30:15.7 the cutoff becomes 13:30:15. Now() is local server time, so
            ' stored lock times are compared against that clock.
            cmSW.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now()).ToString("yyyy-MM-dd HH:mm:ss"))

            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.Append("SELECT ")
            sbSQL.Append("news_fader_images.* ")
            sbSQL.Append("FROM news_fader_images ")
            sbSQL.Append("WHERE news_fader_images.active =-1 AND news_fader_images.lock_timestamp < @target_timestamp LIMIT 1")

            .CommandText = sbSQL.ToString
        End With


        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSW
        Dim dsSW As DataSet = New DataSet
        daSW.Fill(dsSW)

        cnSW.Close()
        cnSW.Dispose()

        Return dsSW.Tables(0)
        End Using

    End Function

#End Region

#Region "news products"

    ''' <summary>
    '''  retrieves a specific record 
    ''' </summary>
    ''' <param name="news_product_id">the id of the requested record </param>
    ''' <returns>a datatable containing the requested record</returns>
    Public Shared Function get_news_product_by_id(news_product_id As Integer) As DataTable

        ' Reads one news_products row by id with names from its product's range, collection,
        ' finish and finish type attached; the LEFT JOINs keep the row when a lookup finds
        ' nothing, leaving those columns NULL.
        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW
            .Parameters.Add("@id", MySqlDbType.Int16).Value = news_product_id

            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.Append("SELECT ")
            sbSQL.Append("news_products.*, ")
            sbSQL.Append("products.range_id AS range_id, ")
            sbSQL.Append("ranges.range_name AS range_name, ")
            sbSQL.Append("collections.collection_name AS collection_name, ")
            sbSQL.Append("collections.id AS collection_id, ")
            sbSQL.Append("products.finish_id AS finish_id, ")
            sbSQL.Append("finishes.finish_name AS finish_name,")
            sbSQL.Append("finish_types.id as finish_type_id,")
            sbSQL.Append("finish_types.include_in_name AS include_in_name, ")
            sbSQL.Append("finish_types.name as finish_type_name ")
            sbSQL.Append("FROM news_products ")
            sbSQL.Append("LEFT JOIN products ON news_products.product_id=products.id ")
            sbSQL.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            ' The collection is matched through a subquery that looks up collection_id in ranges
            ' by products.range_id, not through the ranges row joined above.
            sbSQL.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sbSQL.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sbSQL.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' Collection, range, finish type and finish name is the sort order shared by every
            ' joined news_products query in this region.
            sbSQL.Append("WHERE news_products.id = @id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")

            .CommandText = sbSQL.ToString
        End With


        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSW
        Dim dsSW As DataSet = New DataSet
        daSW.Fill(dsSW)

        cnSW.Close()
        cnSW.Dispose()

        Return dsSW.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Same joined columns as get_news_products_by_news_id, limited to public products whose
    ''' collection, range, finish and finish type are all active and public.
    ''' </summary>
    Public Shared Function get_active_public_news_products_by_news_id(target_news_id As Integer) As DataTable

        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW
            .Parameters.Add("@target_news_id", MySqlDbType.Int16).Value = target_news_id

            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.Append("SELECT ")
            sbSQL.Append("news_products.*, ")
            sbSQL.Append("products.range_id AS range_id, ")
            sbSQL.Append("ranges.range_name AS range_name, ")
            sbSQL.Append("collections.collection_name AS collection_name, ")
            sbSQL.Append("collections.id AS collection_id, ")
            sbSQL.Append("products.finish_id AS finish_id, ")
            sbSQL.Append("finishes.finish_name AS finish_name,")
            sbSQL.Append("finish_types.id as finish_type_id,")
            sbSQL.Append("finish_types.include_in_name AS include_in_name, ")
            sbSQL.Append("finish_types.name as finish_type_name ")
            sbSQL.Append("FROM news_products ")
            sbSQL.Append("LEFT JOIN products ON news_products.product_id=products.id ")
            sbSQL.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sbSQL.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sbSQL.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sbSQL.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' These conditions test columns of LEFT JOINed tables, so a news product whose
            ' product, range, collection, finish or finish type is missing gets NULL there, fails
            ' the test and is dropped. news_products.active is not part of this filter.
            sbSQL.Append("WHERE collections.active=1 and collections.public_item=1 AND ")
            sbSQL.Append("ranges.active=1 and ranges.public_item=1 AND ")
            sbSQL.Append("finishes.active=1 and finishes.public_item=1 AND ")
            sbSQL.Append("finish_types.active=1 and finish_types.public_item=1 AND ")
            sbSQL.Append("products.public_item=1 AND ")
            sbSQL.Append("news_products.news_id = @target_news_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")

            .CommandText = sbSQL.ToString
        End With


        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSW
        Dim dsSW As DataSet = New DataSet
        daSW.Fill(dsSW)

        cnSW.Close()
        cnSW.Dispose()

        Return dsSW.Tables(0)
        End Using

    End Function


    ''' <summary>
    ''' Lists every news_products row for one news item regardless of its active value or any
    ''' publication flag, with the same joined names and ordering as the public variant above.
    ''' </summary>
    Public Shared Function get_news_products_by_news_id(target_news_id As Integer) As DataTable

        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW
            .Parameters.Add("@target_news_id", MySqlDbType.Int16).Value = target_news_id

            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.Append("SELECT ")
            sbSQL.Append("news_products.*, ")
            sbSQL.Append("products.range_id AS range_id, ")
            sbSQL.Append("ranges.range_name AS range_name, ")
            sbSQL.Append("collections.collection_name AS collection_name, ")
            sbSQL.Append("collections.id AS collection_id, ")
            sbSQL.Append("products.finish_id AS finish_id, ")
            sbSQL.Append("finishes.finish_name AS finish_name,")
            sbSQL.Append("finish_types.id as finish_type_id,")
            sbSQL.Append("finish_types.include_in_name AS include_in_name, ")
            sbSQL.Append("finish_types.name as finish_type_name ")
            sbSQL.Append("FROM news_products ")
            sbSQL.Append("LEFT JOIN products ON news_products.product_id=products.id ")
            sbSQL.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sbSQL.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sbSQL.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sbSQL.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sbSQL.Append("WHERE news_products.news_id = @target_news_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")

            .CommandText = sbSQL.ToString
        End With


        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSW
        Dim dsSW As DataSet = New DataSet
        daSW.Fill(dsSW)

        cnSW.Close()
        cnSW.Dispose()

        Return dsSW.Tables(0)
        End Using

    End Function


    ''' <summary>
    ''' Every news_products row that points at one product, across all news items, with the same
    ''' joined columns and ordering.
    ''' </summary>
    Public Shared Function get_news_products_by_product_id(target_product_id As Integer) As DataTable

        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW
            .Parameters.Add("@target_product_id", MySqlDbType.Int16).Value = target_product_id

            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.Append("SELECT ")
            sbSQL.Append("news_products.*, ")
            sbSQL.Append("products.range_id AS range_id, ")
            sbSQL.Append("ranges.range_name AS range_name, ")
            sbSQL.Append("collections.collection_name AS collection_name, ")
            sbSQL.Append("collections.id AS collection_id, ")
            sbSQL.Append("products.finish_id AS finish_id, ")
            sbSQL.Append("finishes.finish_name AS finish_name,")
            sbSQL.Append("finish_types.id as finish_type_id,")
            sbSQL.Append("finish_types.include_in_name AS include_in_name, ")
            sbSQL.Append("finish_types.name as finish_type_name ")
            sbSQL.Append("FROM news_products ")
            sbSQL.Append("LEFT JOIN products ON news_products.product_id=products.id ")
            sbSQL.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sbSQL.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sbSQL.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sbSQL.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sbSQL.Append("WHERE news_products.product_id = @target_product_id ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")

            .CommandText = sbSQL.ToString
        End With


        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSW
        Dim dsSW As DataSet = New DataSet
        daSW.Fill(dsSW)

        cnSW.Close()
        cnSW.Dispose()

        Return dsSW.Tables(0)
        End Using

    End Function

    ''' <summary>
    '''   saves the data for a news_product object 
    ''' </summary>
    ''' <param name="this_news_product">the news_product object that will be saved by this routine</param>
    ''' <returns>the id of the saved record</returns>
    Public Shared Function save_news_product(ByRef this_news_product As news_product) As Integer
        ' Same insert-or-update rule as save_news_fader_image: ID 0 inserts and returns the
        ' generated id without writing it into this_news_product.ID; any other ID updates that row
        ' and returns the ID.
        If this_news_product.ID = 0 Then
            Return add_news_product(this_news_product)
        Else
            update_news_product(this_news_product)
            Return this_news_product.ID
        End If
    End Function

    ''' <summary>
    ''' Inserts the link row without checking for an existing pairing of news_id and product_id;
    ''' news_product_duplicate_count reports that separately.
    ''' </summary>
    Private Shared Function add_news_product(ByRef this_news_product As news_product) As Integer
        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_news_product.active
            .Parameters.Add("@news_id", MySqlDbType.Int16).Value = this_news_product.news_id
            .Parameters.Add("@product_id", MySqlDbType.Int16).Value = this_news_product.product_id

            If IsDate(this_news_product.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_news_product.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If

            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_news_product.lock_user_id

            .CommandText = "INSERT INTO news_products (active, news_id, product_id, lock_timestamp, lock_user_id) values (@active, @news_id, @product_id, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()
        End With

        ' Must reuse cnSW before the close below, since MySQL keeps LAST_INSERT_ID per connection.
        Dim cmSWR As MySqlCommand = New MySqlCommand
        cmSWR.Connection = cnSW
        cmSWR.CommandText = "SELECT LAST_INSERT_ID()"
        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSWR
        Dim dsSWr As DataSet = New DataSet
        daSW.Fill(dsSWr)

        cnSW.Close()
        cnSW.Dispose()

        ' Returns 0 when the key query does not yield exactly one row, so 0 from save_news_product
        ' means no id was obtained.
        Dim new_id As Integer = 0
        If dsSWr.Tables(0).Rows.Count = 1 Then
            new_id = CInt(dsSWr.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If

        Return new_id
        End Using

    End Function

    ''' <summary>
    ''' Rewrites active, news_id, product_id and the lock fields of the row matching the object's
    ''' ID; a missing row is not reported.
    ''' </summary>
    Private Shared Sub update_news_product(ByRef this_news_product As news_product)
        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_news_product.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_news_product.active
            .Parameters.Add("@news_id", MySqlDbType.Int16).Value = this_news_product.news_id
            .Parameters.Add("@product_id", MySqlDbType.Int16).Value = this_news_product.product_id

            If IsDate(this_news_product.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_news_product.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If

            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_news_product.lock_user_id

            .CommandText = "UPDATE news_products SET active=@active, news_id=@news_id, product_id=@product_id, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            .ExecuteNonQuery()
        End With

        cnSW.Close()
        cnSW.Dispose()
        End Using

    End Sub


    ''' <summary>
    ''' tests all other records for any instances of duplicate news product records
    ''' </summary>
    Public Shared Function news_product_duplicate_count(news_id As Integer, product_id As Integer, existing_id As Integer) As DataTable

        ' Counts other news_products rows linking the same news item to the same product.
        ' existing_id excludes the record being edited: with matching rows 5 and 9 and existing_id
        ' 5 the count is 1. For an unsaved record with ID 0, every match is counted unless a row
        ' has id 0.
        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW
            .Parameters.Add("@news_id", MySqlDbType.Int16).Value = news_id
            .Parameters.Add("@product_id", MySqlDbType.Int16).Value = product_id
            .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id

            ' The count comes back as a one-row table with column duplicate_count, not as a
            ' number, so callers read it from Rows(0).
            .CommandText = "SELECT count(*) AS duplicate_count FROM news_products WHERE news_id=@news_id AND product_id=@product_id AND id<>@existing_id"
        End With

        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSW
        Dim dsSW As DataSet = New DataSet
        daSW.Fill(dsSW)

        cnSW.Close()
        cnSW.Dispose()

        Return dsSW.Tables(0)
        End Using

    End Function

    ''' <summary>
    '''  retrieves all active records 
    ''' </summary>
    ''' <returns>a datatable containing all active records ordered by collection, range, finish type and finish name</returns>
    Public Shared Function get_all_index_items_news_product_collection() As DataTable

        ' Lists news_products rows with active >= 0 across every news item, with the same joined
        ' names and ordering as the per-news queries.
        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW

            Dim sbSQL As New System.Text.StringBuilder
            sbSQL.Append("SELECT ")
            sbSQL.Append("news_products.*, ")
            sbSQL.Append("products.range_id AS range_id, ")
            sbSQL.Append("ranges.range_name AS range_name, ")
            sbSQL.Append("collections.collection_name AS collection_name, ")
            sbSQL.Append("collections.id AS collection_id, ")
            sbSQL.Append("products.finish_id AS finish_id, ")
            sbSQL.Append("finishes.finish_name AS finish_name,")
            sbSQL.Append("finish_types.id as finish_type_id,")
            sbSQL.Append("finish_types.include_in_name AS include_in_name, ")
            sbSQL.Append("finish_types.name as finish_type_name ")
            sbSQL.Append("FROM news_products ")
            sbSQL.Append("LEFT JOIN products ON news_products.product_id=products.id ")
            sbSQL.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sbSQL.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sbSQL.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sbSQL.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' Only news_products.active is tested, so rows whose products, ranges or finishes are
            ' inactive or non-public still appear.
            sbSQL.Append("WHERE news_products.active >=0 ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")

            .CommandText = sbSQL.ToString

        End With

        Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
        daSW.SelectCommand = cmSW
        Dim dsSW As DataSet = New DataSet
        daSW.Fill(dsSW)

        cnSW.Close()
        cnSW.Dispose()


        Return dsSW.Tables(0)
        End Using

    End Function

    ''' <summary>
    '''   deletes a specific record 
    ''' </summary>
    ''' <param name="news_product_id">the id of the target record</param>
    Public Shared Sub delete_news_product(news_product_id As Integer)

        Using cnSW As MySqlConnection = OpenDbConnection()
        Dim cmSW As MySqlCommand = New MySqlCommand
        cmSW.Connection = cnSW

        With cmSW

            ' Deletes by primary key only. As in delete_news_fader_image, the command runs through
            ' Fill and the empty DataSet is thrown away.
            .Parameters.Add("@id", MySqlDbType.Int16).Value = news_product_id
            .CommandText = "DELETE FROM news_products WHERE id=@id"

            Dim daSW As MySqlDataAdapter = New MySqlDataAdapter()
            daSW.SelectCommand = cmSW
            Dim dsSW As DataSet = New DataSet
            daSW.Fill(dsSW)

        End With

        cnSW.Close()
        cnSW.Dispose()
        End Using

    End Sub


#End Region

End Class
