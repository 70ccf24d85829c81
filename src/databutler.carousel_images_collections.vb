' Reads and writes the carousel_images and collections MySQL tables for the shared databutler
' class. Each method opens its own connection from OpenDbConnection, binds values as typed
' parameters and runs one statement (two for the inserts, which then read the new id back). It
' returns the rows as a DataTable, the new or existing id, or nothing. Listing queries keep only
' rows with active >= 0, so rows with active = -1 show up only in the expired-record lookups once
' their lock_timestamp is over an hour old. The filtered listing builders put caller-supplied
' column names and ORDER BY text into the SQL after passing them through sql_identifier_text.
Imports System.Web
Imports MySql.Data.MySqlClient

Partial Public Class databutler

#Region "carousel_image functions"
    ''' <summary>
    ''' Inserts one carousel image row and returns its new auto-increment id, or 0 if the id query
    ''' yields no single row. The Using block still disposes the connection if the insert throws
    ''' before the explicit Close and Dispose calls run.
    ''' </summary>
    Private Shared Function add_carousel_image(ByRef this_carousel_image As carousel_image) As Integer
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn

        sql_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_carousel_image.active
        sql_command.Parameters.Add("@page_id", MySqlDbType.Int16).Value = this_carousel_image.page_id
        sql_command.Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_carousel_image.image_filename
        sql_command.Parameters.Add("@caption", MySqlDbType.VarChar).Value = this_carousel_image.caption
        sql_command.Parameters.Add("@link", MySqlDbType.VarChar).Value = this_carousel_image.link
        sql_command.Parameters.Add("@image_position", MySqlDbType.Int16).Value = this_carousel_image.image_position
        sql_command.Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_carousel_image.display_order
        ' IsDate decides whether the lock time is bound as a date. Any value that does not parse,
        ' such as an empty string, is stored as SQL NULL instead of raising a conversion error.
        If IsDate(this_carousel_image.lock_timestamp) Then
            sql_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_carousel_image.lock_timestamp
        Else
            sql_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        sql_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_carousel_image.lock_user_id

        sql_command.CommandText = "INSERT INTO carousel_images (active, page_id, image_filename, caption, link, image_position, display_order, lock_timestamp, lock_user_id) values (@active, @page_id, @image_filename, @caption, @link, @image_position, @display_order, @lock_timestamp, @lock_user_id)"

        sql_command.ExecuteNonQuery()
        sql_command = Nothing

        ' MySQL keeps LAST_INSERT_ID per connection, so this query must run on the same open conn
        ' as the INSERT and before it is closed. On a fresh connection it would not return this
        ' row's id.
        Dim sql_command_2 = New MySqlCommand
        sql_command_2.Connection = conn
        sql_command_2.CommandText = "SELECT LAST_INSERT_ID()"

        Dim sql_data_2 As New MySqlDataAdapter
        sql_data_2.SelectCommand = sql_command_2

        Dim ds_2 As New DataSet
        sql_data_2.Fill(ds_2)

        conn.Close()
        conn.Dispose()

        Dim return_value = 0
        ' The unaliased expression comes back as a column literally named "LAST_INSERT_ID()",
        ' which is why the item is read by that name. The value is then converted into the Integer
        ' result.
        If ds_2.Tables(0).Rows.Count = 1 Then
            return_value = ds_2.Tables(0).Rows(0).Item("LAST_INSERT_ID()")
        End If

        Return return_value
        End Using
    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose id matches this_carousel_image.ID with the object's
    ''' current values, so the object must be fully populated first. If no row has that id, nothing
    ''' changes and no error is raised.
    ''' </summary>
    Private Shared Sub update_carousel_image(ByRef this_carousel_image As carousel_image)
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn

        sql_command.Parameters.Add("@id", MySqlDbType.Int16).Value = this_carousel_image.ID
        sql_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_carousel_image.active
        sql_command.Parameters.Add("@page_id", MySqlDbType.Int16).Value = this_carousel_image.page_id
        sql_command.Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_carousel_image.image_filename
        sql_command.Parameters.Add("@caption", MySqlDbType.VarChar).Value = this_carousel_image.caption
        sql_command.Parameters.Add("@link", MySqlDbType.VarChar).Value = this_carousel_image.link
        sql_command.Parameters.Add("@image_position", MySqlDbType.Int16).Value = this_carousel_image.image_position
        sql_command.Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_carousel_image.display_order
        ' Same lock rule as the insert: an unparseable lock_timestamp clears the column to NULL.
        If IsDate(this_carousel_image.lock_timestamp) Then
            sql_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_carousel_image.lock_timestamp
        Else
            sql_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        sql_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_carousel_image.lock_user_id

        sql_command.CommandText = "UPDATE carousel_images SET active=@active, page_id=@page_id, image_filename=@image_filename, caption=@caption, link=@link, image_position=@image_position, display_order=@display_order, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"

        sql_command.ExecuteNonQuery()
        sql_command = Nothing
        conn.Close()
        conn.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Returns all non-negative-active carousel images for one page, ordered by display_order. If
    ''' the page has none, the table is empty.
    ''' </summary>
    Public Shared Function get_carousel_images(target_page_id As Integer) As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn

        'SET OTHER FIELDS
        With sql_command
            .Parameters.Add("@target_page_id", MySqlDbType.Int16).Value = target_page_id

            Dim sb_sql As New Text.StringBuilder

            sb_sql.Append("SELECT ")
            sb_sql.Append("carousel_images.* ")

            sb_sql.Append("FROM carousel_images ")

            ' The active >= 0 test leaves out rows marked -1, which are only reached through
            ' get_expired_unused_carousel_image_record.
            sb_sql.Append("WHERE carousel_images.active >= 0 AND page_id=@target_page_id ORDER BY carousel_images.display_order ASC")

            .CommandText = sb_sql.ToString
        End With

        Dim sql_adapter As New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds As New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Deletes the carousel image row with the given id. An id that matches no row deletes nothing.
    ''' </summary>
    Public Shared Sub delete_carousel_image(carousel_image_id As Integer)
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn

        With sql_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = carousel_image_id

            .CommandText = "DELETE FROM carousel_images WHERE id=@id"
        End With

        Dim sql_adapter As New MySqlDataAdapter
        ' The DELETE runs through the adapter's Fill. It produces no result set, so ds is never
        ' read.
        sql_adapter.SelectCommand = sql_command

        Dim ds As New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()
        Return
        End Using
    End Sub

    ''' <summary>
    ''' Lists non-negative-active carousel images, narrowed by optional equality filters and
    ''' followed by a caller-supplied ordering clause. Each filter row must have instructor_id,
    ''' filter_value and filter_column columns.
    ''' </summary>
    Public Shared Function get_all_index_items_carousel_images_collection_dt(order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        With sql_command
            .Connection = conn

            'boiler plate
            Dim sb_sql As New Text.StringBuilder
            sb_sql.Append("SELECT ")
            sb_sql.Append("carousel_images.* ")
            sb_sql.Append("FROM carousel_images ")

            sb_sql.Append("WHERE carousel_images.active >= 0")

            ' If the filter table is Nothing or has no rows, the WHERE clause stays
            ' "carousel_images.active >= 0" and only order_string is appended.
            If IsNothing(dt_list_filters) = False AndAlso dt_list_filters.Rows.Count <> 0 Then
                sb_sql.Append(" AND")

                ' The first filter follows the " AND" appended above, and every later one adds its
                ' own. For example, two rows with columns page_id and caption and keys 3 and 4
                ' give "active >= 0 AND page_id = @filter_value_3 AND caption = @filter_value_4".
                Dim counter = 0
                For Each dr As DataRow In dt_list_filters.Rows
                    counter += 1
                    ' The instructor_id value becomes the parameter-name suffix, so each filter
                    ' row needs a distinct key to get a distinct parameter. Characters outside the
                    ' allowed set reduce the key to "".
                    Dim filter_key As String = sql_identifier_text(dr.Item("instructor_id").ToString)
                    ' A value such as "12" is bound as an Int16 parameter holding 12. Anything
                    ' IsNumeric rejects, such as "abc", is bound as VarChar text.
                    If IsNumeric(dr.Item("filter_value").ToString) Then
                        .Parameters.Add("@filter_value_" & filter_key, MySqlDbType.Int16).Value = CInt(dr.Item("filter_value").ToString)
                    Else
                        .Parameters.Add("@filter_value_" & filter_key, MySqlDbType.VarChar).Value = dr.Item("filter_value").ToString
                    End If

                    If counter > 1 Then
                        sb_sql.Append(" AND")
                    End If
                    ' Only the column name goes into the SQL text, and only after
                    ' sql_identifier_text checks it. The compared value always travels as a
                    ' parameter.
                    sb_sql.Append(" " & sql_identifier_text(dr.Item("filter_column").ToString) & " = @filter_value_" & filter_key)
                Next
            End If
            ' order_string is appended after the WHERE clause as written, so it must be a whole
            ' clause like "ORDER BY display_order ASC". An empty string leaves the result
            ' unordered.
            sb_sql.Append(" " & sql_identifier_text(order_string))

            .CommandText = sb_sql.ToString
        End With

        Dim sql_adapter As New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds As New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Finds at most one carousel image row marked active = -1 whose lock is more than an hour old.
    ''' The table is empty when none qualifies.
    ''' </summary>
    Public Shared Function get_expired_unused_carousel_image_record() As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn

        With sql_command
            'boiler plate
            sql_command.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))

            Dim sb_sql As New Text.StringBuilder
            sb_sql.Append("SELECT ")
            sb_sql.Append("carousel_images.* ")
            sb_sql.Append("FROM carousel_images ")

            ' Rows with a NULL lock_timestamp never satisfy the < comparison, so they are never
            ' returned. LIMIT 1 hands back one row per call.
            sb_sql.Append("WHERE carousel_images.active =-1 AND carousel_images.lock_timestamp < @target_timestamp LIMIT 1")

            .CommandText = sb_sql.ToString
        End With

        Dim sql_adapter As New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds As New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

#End Region

#Region "coll_collection functions"

    ''' <summary>
    ''' Returns the collections rows whose id equals coll_id, or an empty table when none matches.
    ''' </summary>
    Public Shared Function get_coll_by_id(coll_id As Integer) As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn

        With sql_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = coll_id
            .CommandText = "SELECT collections.* FROM collections WHERE collections.id = @id ORDER BY collections.collection_name ASC"
        End With

        Dim sql_adapter = New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds = New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Saves a collection: an ID of 0 means insert and returns the new id from add_coll. Any other
    ''' ID updates that row and returns the same ID. this_coll.ID is not assigned here, so callers
    ''' that need the new id must take it from the return value.
    ''' </summary>
    Public Shared Function save_coll(ByRef this_coll As coll) As Integer
        Dim return_value = 0
        If this_coll.ID = 0 Then
            return_value = add_coll(this_coll)
        Else
            update_coll(this_coll)
            return_value = this_coll.ID
        End If
        Return return_value
    End Function

    ''' <summary>
    ''' Inserts one collections row and returns its auto-increment id, or 0 if the id query does not
    ''' return exactly one row.
    ''' </summary>
    Private Shared Function add_coll(ByRef this_coll As coll) As Integer
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand

        With sql_command
            .Connection = conn
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_coll.active
            .Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_coll.public_item
            .Parameters.Add("@collection_name", MySqlDbType.VarChar).Value = this_coll.collection_name
            .Parameters.Add("@collection_full_name", MySqlDbType.VarChar).Value = this_coll.collection_full_name
            ' description and image_filename are bound as Text rather than VarChar, unlike the
            ' name fields.
            .Parameters.Add("@description", MySqlDbType.Text).Value = this_coll.description
            .Parameters.Add("@image_filename", MySqlDbType.Text).Value = this_coll.image_filename
            .Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_coll.display_order
            .Parameters.Add("@display_on_sydavia_site", MySqlDbType.Int16).Value = this_coll.display_on_sydavia_site
            .Parameters.Add("@display_on_oblavik_site", MySqlDbType.Int16).Value = this_coll.display_on_oblavik_site
            .Parameters.Add("@display_in_caption", MySqlDbType.Int16).Value = this_coll.display_in_caption
            ' The lock time is bound only if IsDate accepts it; otherwise the column is written as
            ' NULL.
            If IsDate(this_coll.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_coll.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_coll.lock_user_id
            .CommandText = "INSERT INTO collections (active, public_item, collection_name, collection_full_name, description, image_filename, display_order, display_on_sydavia_site, display_on_oblavik_site, display_in_caption, lock_timestamp, lock_user_id) values (@active, @public_item, @collection_name, @collection_full_name, @description, @image_filename, @display_order, @display_on_sydavia_site, @display_on_oblavik_site, @display_in_caption, @lock_timestamp, @lock_user_id)"

            .ExecuteNonQuery()
        End With

        ' LAST_INSERT_ID is scoped to this connection, so it must be read here on conn, right
        ' after the INSERT and before the connection closes.
        Dim sql_command_2 = New MySqlCommand
        sql_command_2.Connection = conn
        sql_command_2.CommandText = "SELECT LAST_INSERT_ID()"

        Dim sql_data_2 As New MySqlDataAdapter
        sql_data_2.SelectCommand = sql_command_2

        Dim ds_2 As New DataSet
        sql_data_2.Fill(ds_2)

        conn.Close()
        conn.Dispose()

        Dim return_value = 0
        If ds_2.Tables(0).Rows.Count = 1 Then
            return_value = ds_2.Tables(0).Rows(0).Item("LAST_INSERT_ID()")
        End If

        Return return_value
        End Using
    End Function

    ''' <summary>
    ''' Rewrites every column of the collections row whose id equals this_coll.ID, including the
    ''' lock fields. An unmatched id changes no rows.
    ''' </summary>
    Private Shared Sub update_coll(ByRef this_coll As coll)
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        With sql_command
            .Connection = conn
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_coll.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_coll.active
            .Parameters.Add("@public_item", MySqlDbType.Int16).Value = this_coll.public_item
            .Parameters.Add("@collection_name", MySqlDbType.VarChar).Value = this_coll.collection_name
            .Parameters.Add("@collection_full_name", MySqlDbType.VarChar).Value = this_coll.collection_full_name
            .Parameters.Add("@description", MySqlDbType.Text).Value = this_coll.description
            .Parameters.Add("@image_filename", MySqlDbType.Text).Value = this_coll.image_filename
            .Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_coll.display_order
            .Parameters.Add("@display_on_sydavia_site", MySqlDbType.Int16).Value = this_coll.display_on_sydavia_site
            .Parameters.Add("@display_on_oblavik_site", MySqlDbType.Int16).Value = this_coll.display_on_oblavik_site
            .Parameters.Add("@display_in_caption", MySqlDbType.Int16).Value = this_coll.display_in_caption
            If IsDate(this_coll.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_coll.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_coll.lock_user_id
            .CommandText = "UPDATE collections SET active=@active, public_item=@public_item, collection_name=@collection_name, collection_full_name=@collection_full_name, description=@description, image_filename=@image_filename, display_order=@display_order, display_on_sydavia_site=@display_on_sydavia_site, display_on_oblavik_site=@display_on_oblavik_site, display_in_caption=@display_in_caption, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"

            .ExecuteNonQuery()
        End With

        conn.Close()
        conn.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Returns a one-row table whose duplicate_count column counts other collections with the same
    ''' name. For example, when saving id 7 named "X" while id 3 is also named "X", the count is 1.
    ''' The row with existing_id is excluded, so a record never counts itself.
    ''' </summary>
    Public Shared Function collection_name_duplicate_count(collection_name As String, existing_id As Integer) As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand

        With sql_command
            .Connection = conn
            .Parameters.Add("@collection_name", MySqlDbType.VarChar).Value = collection_name
            .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id
            .CommandText = "SELECT count(*) AS duplicate_count FROM collections WHERE collection_name=@collection_name AND id<>@existing_id"
        End With

        Dim sql_adapter = New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds = New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Lists every collection with active &gt;= 0 by collection_name, leaving out the -1 rows.
    ''' </summary>
    Public Shared Function get_all_index_items_coll_collection() As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn

        'SET OTHER FIELDS
        sql_command.CommandText = "SELECT * FROM collections WHERE active >=0 ORDER BY collection_name ASC"

        Dim sql_adapter As New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds As New DataSet
        sql_adapter.Fill(ds)

        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns the collections linked to one product family through product_family_collections,
    ''' ordered by name, with no filter on active.
    ''' </summary>
    Public Shared Function get_collections_by_product_family_id(target_product_family_id As Integer) As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn

        With sql_command
            .Parameters.Add("@target_product_family_id", MySqlDbType.Int16).Value = target_product_family_id
            Dim sb_sql As New Text.StringBuilder
            sb_sql.Append("SELECT collections.* FROM collections WHERE collections.id in ")
            sb_sql.Append("(")
            sb_sql.Append("SELECT product_family_collections.collection_id FROM product_family_collections WHERE product_family_collections.product_family_id=@target_product_family_id")
            sb_sql.Append(")")
            ' No space separates ")" from "ORDER BY". MySQL still parses the closing parenthesis
            ' as the end of the subquery.
            sb_sql.Append("ORDER BY collections.collection_name ASC")
            .CommandText = sb_sql.ToString
        End With

        Dim sql_adapter As New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds As New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns non-negative-active collections that have no library_permissions row for the
    ''' retailer, that is, the ones that can still be granted. Under standard SQL, if the subquery
    ''' yields a NULL collection_id, NOT IN matches nothing and the table comes back empty.
    ''' </summary>
    Public Shared Function get_available_library_permission_collections_by_retailer(retailer_id As Integer) As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn

        With sql_command
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = retailer_id
            Dim sb_sql As New Text.StringBuilder
            sb_sql.Append("SELECT collections.* FROM collections WHERE ")
            sb_sql.Append("collections.active >=0 AND ")
            sb_sql.Append("(collections.id NOT IN (SELECT library_permissions.collection_id FROM library_permissions WHERE library_permissions.retailer_id = @retailer_id)) ORDER BY collections.collection_name ASC")
            .CommandText = sb_sql.ToString
        End With

        Dim sql_adapter As New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds As New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Deletes the collections row with the given id. This statement touches no other table, so
    ''' link rows such as product_family_collections are left as they are.
    ''' </summary>
    Public Shared Sub delete_collection(collection_id As Integer)
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn
        With sql_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = collection_id
            .CommandText = "DELETE FROM collections WHERE collections.id=@id"
        End With

        Dim sql_adapter As New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command
        Dim ds As New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()
        Return
        End Using
    End Sub

    ''' <summary>
    ''' Keeps only rows with active exactly 1, which is narrower than the active &gt;= 0 listings.
    ''' </summary>
    Public Shared Function get_active_coll_collections() As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn

        'SET OTHER FIELDS
        sql_command.CommandText = "SELECT * FROM collections WHERE active=1 ORDER BY collection_name ASC"

        Dim sql_adapter As New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds As New DataSet
        sql_adapter.Fill(ds)

        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Keeps rows that are active, public and flagged for the sydavia site. They are ordered by
    ''' display_order, and rows with equal display_order are ordered by collection_full_name.
    ''' </summary>
    Public Shared Function get_active_public_coll_collections_for_website() As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn
        sql_command.CommandText = "SELECT * FROM collections WHERE collections.active=1 AND collections.public_item=1 AND display_on_sydavia_site=1 ORDER BY display_order ASC, collection_full_name ASC"

        Dim sql_adapter As New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds As New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Lists non-negative-active collections together with their product family id and name, adding
    ''' optional equality filters and a caller-supplied ordering clause. It builds the filters the
    ''' same way as get_all_index_items_carousel_images_collection_dt.
    ''' </summary>
    Public Shared Function get_all_index_items_coll_collection_dt(order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        With sql_command
            .Connection = conn

            'boiler plate
            Dim sb_sql As New Text.StringBuilder
            ' The plain joins drop any collection that has no product family link. A collection
            ' linked to two families appears once per family.
            sb_sql.Append("SELECT collections.*, product_family_collections.product_family_id as product_family_id, product_families.name as product_family_name FROM collections ")
            sb_sql.Append("join product_family_collections on product_family_collections.collection_id = collections.id ")
            sb_sql.Append("join product_families on product_families.id = product_family_collections.product_family_id ")

            sb_sql.Append("WHERE collections.active >=0")

            ' With no filter rows, the query keeps only the active clause and then appends
            ' order_string.
            If IsNothing(dt_list_filters) = False AndAlso dt_list_filters.Rows.Count <> 0 Then
                sb_sql.Append(" AND")

                Dim counter = 0
                For Each dr As DataRow In dt_list_filters.Rows
                    counter += 1
                    ' The filter key from instructor_id names the parameter, so each row needs a
                    ' distinct key.
                    Dim filter_key As String = sql_identifier_text(dr.Item("instructor_id").ToString)
                    If IsNumeric(dr.Item("filter_value").ToString) Then
                        .Parameters.Add("@filter_value_" & filter_key, MySqlDbType.Int16).Value = CInt(dr.Item("filter_value").ToString)
                    Else
                        .Parameters.Add("@filter_value_" & filter_key, MySqlDbType.VarChar).Value = dr.Item("filter_value").ToString
                    End If

                    If counter > 1 Then
                        sb_sql.Append(" AND")
                    End If
                    ' The dot is in the allowed character set, so a filter column may be
                    ' table-qualified, as in "product_families.id".
                    sb_sql.Append(" " & sql_identifier_text(dr.Item("filter_column").ToString) & " = @filter_value_" & filter_key)
                Next
            End If
            sb_sql.Append(" " & sql_identifier_text(order_string))

            .CommandText = sb_sql.ToString
        End With

        Dim sql_adapter As New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds As New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns at most one collection marked active = -1 whose lock_timestamp is earlier than one
    ''' hour ago, or an empty table.
    ''' </summary>
    Public Shared Function get_expired_unused_coll_record() As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn

        With sql_command
            'boiler plate
            sql_command.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))

            .CommandText = "SELECT collections.* FROM collections WHERE collections.active =-1 AND collections.lock_timestamp < @target_timestamp LIMIT 1"
        End With

        Dim sql_adapter As New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds As New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Clears the lock (lock_user_id to 0, lock_timestamp to NULL) on collections held by
    ''' target_user_id. If target_lock_timestamp is given, only locks taken before that time are
    ''' cleared; otherwise all of that user's locks are cleared.
    ''' </summary>
    Public Shared Sub collection_unlock_all_session_records(target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        With sql_command
            .Connection = conn
            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id
            If Not IsNothing(target_lock_timestamp) Then
                ' CDate parses the string first, so a value that is not a date raises
                ' InvalidCastException before any SQL runs.
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE collections SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE collections SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If
        End With

        Dim sql_adapter = New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds = New DataSet
        sql_adapter.Fill(ds)
        conn.Close()
        conn.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Returns each collection that appears at least once in redundant_ranges, whatever its active
    ''' value, in no set order.
    ''' </summary>
    Public Shared Function get_active_coll_collections_linked_to_redundant_ranges() As DataTable
        Using conn As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = conn

        'SET OTHER FIELDS
        With sql_command
            Dim sb_sql As New Text.StringBuilder
            sb_sql.Append("SELECT collections.* FROM collections WHERE collections.id IN")
            sb_sql.Append("(")
            ' GROUP BY reduces the subquery to distinct collection ids, so each collection is
            ' returned once.
            sb_sql.Append("SELECT redundant_ranges.collection_id FROM redundant_ranges GROUP BY redundant_ranges.collection_id")
            sb_sql.Append(")")
            .CommandText = sb_sql.ToString
        End With

        Dim sql_adapter As New MySqlDataAdapter
        sql_adapter.SelectCommand = sql_command

        Dim ds As New DataSet
        sql_adapter.Fill(ds)

        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using
    End Function

    'column names, parameter suffixes and ORDER BY clauses are written into SQL text, so only identifier characters pass
    Private Shared Function sql_identifier_text(value As String) As String
        ' A Nothing input becomes an empty string, so the SQL built from it gets an empty fragment
        ' instead of raising an error.
        If value Is Nothing Then
            Return ""
        End If
        ' Only letters, digits, underscore, dot, comma, backtick and space are allowed. "ORDER BY
        ' collection_name ASC, id DESC" passes unchanged, but a value holding a quote, semicolon,
        ' "=" or parenthesis returns "". An empty input matches the pattern and is returned as is.
        If Text.RegularExpressions.Regex.IsMatch(value, "^[A-Za-z0-9_.,` ]*$") Then
            Return value
        End If
        Return ""
    End Function
#End Region
End Class
