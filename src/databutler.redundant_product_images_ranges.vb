' Gives the partial databutler class its data access for the redundant_product_images and
' redundant_ranges tables in a MySQL database. Each method opens its own connection through
' openDbConnection, builds a parameterised MySqlCommand, then either executes it or fills a
' DataSet through a MySqlDataAdapter and returns that set's first table, closing and disposing the
' connection before it returns. The two save routines share one pattern: a single command is
' loaded with every parameter, first runs a count of rows with the given id, and is then reused
' with new SQL text for an INSERT or an UPDATE, so the same parameters bind to both statements.
' Several readers take a comma-separated list of product ids, turn it into numbered parameters
' joined by OR, and keep the ranges whose id appears among those products' range_id values. Most
' range readers LEFT JOIN redundant_collections to add a collection_name column.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Environment
Imports Newtonsoft.Json

Partial Public Class databutler

    ''' <summary>
    ''' Inserts or updates one redundant_product_images row, depending on whether a row with the
    ''' object's ID already exists. For example, ID 0 with no matching row is inserted without an id
    ''' column so the database assigns one; ID 57 with no row is inserted with id 57 written
    ''' explicitly; ID 57 with an existing row is updated in place.
    ''' </summary>
    Public Shared Sub save_redundant_product_image(ByVal this_redundant_product_image As redundant_product_image)
        Dim cn As MySqlConnection = openDbConnection()
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            ' All parameters are added to this one command before the count query runs, because
            ' the INSERT and UPDATE texts set later reuse these same names and values.
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_redundant_product_image.ID
            .Parameters.Add("@redundant_status", MySqlDbType.Int16).Value = CInt(this_redundant_product_image.redundant_status)
            ' A timestamp that IsDate accepts is sent as a "yyyy-MM-dd HH:mm:ss" string. Any other
            ' value, such as an empty string, stores NULL, so saving an object without a valid
            ' timestamp clears the column.
            If IsDate(this_redundant_product_image.redundant_timestamp) Then
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = CDate(this_redundant_product_image.redundant_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@image_id", MySqlDbType.Int16).Value = CInt(this_redundant_product_image.image_id)
            .Parameters.Add("@product_id", MySqlDbType.Int16).Value = CInt(this_redundant_product_image.product_id)
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = CInt(this_redundant_product_image.collection_id)
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = CInt(this_redundant_product_image.range_id)
            .Parameters.Add("@finish_type_id", MySqlDbType.Int16).Value = CInt(this_redundant_product_image.finish_type_id)
            .Parameters.Add("@finish_id", MySqlDbType.Int16).Value = CInt(this_redundant_product_image.finish_id)
            ' is this a new entry?
            .CommandText = "SELECT count(*) AS duplicate_count FROM redundant_product_images WHERE id=@id"
        End With
        ' The first use of the command is the count query, so the adapter fills the DataSet with a
        ' single row holding duplicate_count.
        da.SelectCommand = cmd
        da.Fill(ds)
        ' count(*) always returns exactly one row, even when nothing matches, so Rows(0) is always
        ' present here. Zero means the id is new.
        If ds.Tables(0).Rows(0)("duplicate_count") = 0 Then
            With cmd
                ' ID 0 marks an object that has never been saved. Leaving id out of the column
                ' list hands id selection to the database, while a nonzero new ID is written
                ' exactly as given.
                If this_redundant_product_image.ID = 0 Then
                    .CommandText = "INSERT INTO redundant_product_images (redundant_status, redundant_timestamp, image_id, product_id, collection_id, range_id, finish_type_id, finish_id) values (@redundant_status, @redundant_timestamp, @image_id, @product_id, @collection_id, @range_id, @finish_type_id, @finish_id)"
                Else
                    .CommandText = "INSERT INTO redundant_product_images (id, redundant_status, redundant_timestamp, image_id, product_id, collection_id, range_id, finish_type_id, finish_id) values (@id, @redundant_status, @redundant_timestamp, @image_id, @product_id, @collection_id, @range_id, @finish_type_id, @finish_id)"
                End If
                ' The connection is already open from openDbConnection, so the command runs
                ' directly without the adapter.
                .ExecuteNonQuery()
            End With
        Else
            With cmd
                ' The WHERE clause uses the same @id that the count matched, so exactly the row
                ' that was counted is rewritten with every column taken from the object.
                .CommandText = "UPDATE redundant_product_images SET redundant_status=@redundant_status, redundant_timestamp=@redundant_timestamp, image_id=@image_id, product_id=@product_id, collection_id=@collection_id, range_id=@range_id, finish_type_id=@finish_type_id, finish_id=@finish_id WHERE id=@id"
                .ExecuteNonQuery()
            End With
        End If
        cn.Close()
        cn.Dispose()

    End Sub

    ''' <summary>
    ''' Deletes one row by id. An id with no matching row affects nothing and raises no error.
    ''' </summary>
    Public Shared Sub delete_redundant_product_image(ByVal item_id As Integer)

        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = cn
        cmd.Parameters.Add("@id", MySqlDbType.Int16).Value = CInt(item_id)
        cmd.CommandText = "DELETE FROM redundant_product_images WHERE id=@id"
        cmd.ExecuteNonQuery()
        cn.Close()
        cn.Dispose()

    End Sub

    ''' <summary>
    ''' Removes every row whose image_id matches, which may be zero, one or many rows, in a single
    ''' statement.
    ''' </summary>
    Public Shared Sub drop_all_redundant_product_images_by_image_id(ByVal image_id As Integer)

        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = cn
        cmd.Parameters.Add("@image_id", MySqlDbType.Int16).Value = CInt(image_id)
        cmd.CommandText = "DELETE FROM redundant_product_images WHERE image_id=@image_id"
        cmd.ExecuteNonQuery()
        cn.Close()
        cn.Dispose()

    End Sub

    ''' <summary>
    ''' Returns every row linked to the given image; an unmatched image_id gives an empty table with
    ''' the table's columns rather than Nothing.
    ''' </summary>
    Public Shared Function get_all_redundant_product_images_by_image_id(ByVal image_id As Integer) As DataTable
        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .Parameters.Add("@image_id", MySqlDbType.Int16).Value = CInt(image_id)
            .CommandText = "SELECT * FROM redundant_product_images WHERE image_id=@image_id"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        ' Only the first table is returned, and the DataTable stays usable after the connection is
        ' closed because Fill has already copied the rows into memory.
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns a one-row table whose children_csv column holds the distinct ids of the collection's
    ''' ranges joined by commas. For example, ranges 4 and 9 give "4,9". When the collection has no
    ''' ranges, GROUP_CONCAT yields NULL, so the single row holds DBNull.
    ''' </summary>
    Public Shared Function get_collection_redundant_ranges_csv_by_collection_dt(ByVal collection_id As Integer) As DataTable
        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = collection_id
            Dim strCommandText As New System.Text.StringBuilder
            ' Without an ORDER BY inside GROUP_CONCAT, the order of ids in the list is not fixed
            ' by the query, so callers should not rely on it.
            strCommandText.Append("select group_concat(DISTINCT redundant_ranges.id separator ',') as children_csv from redundant_ranges where redundant_ranges.collection_id=@collection_id")
            .CommandText = strCommandText.ToString
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Looks up a range by id together with its collection's name. The LEFT JOIN keeps the range
    ''' even when no collection row matches, and collection_name is then DBNull.
    ''' </summary>
    Public Shared Function get_redundant_range_by_id(ByVal range_id As Integer) As DataTable
        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .Parameters.Add("@id", MySqlDbType.Int16).Value = range_id
            .CommandText = "SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id WHERE redundant_ranges.id = @id ORDER BY redundant_ranges.range_name ASC"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Inserts or updates a redundant_ranges row keyed by the object's ID and returns that ID. The
    ''' value returned is the ID the object held on entry, not one read back from the database, so
    ''' the caller must already know the id being saved.
    ''' </summary>
    Public Shared Function save_redundant_range(ByRef this_redundant_range As redundant_range) As Integer

        Dim cn As MySqlConnection = openDbConnection()
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_redundant_range.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = CInt(this_redundant_range.active)
            .Parameters.Add("@public_item", MySqlDbType.Int16).Value = CInt(this_redundant_range.public_item)
            .Parameters.Add("@live", MySqlDbType.Int16).Value = CInt(this_redundant_range.live)
            .Parameters.Add("@redundant_status", MySqlDbType.Int16).Value = CInt(this_redundant_range.redundant_status)
            ' As with product images, a lock or status timestamp that IsDate rejects is stored as
            ' NULL, so an empty value clears an existing lock time.
            If IsDate(this_redundant_range.redundant_timestamp) Then
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = CDate(this_redundant_range.redundant_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@redundant_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@range_name", MySqlDbType.VarChar).Value = this_redundant_range.range_name
            .Parameters.Add("@range_code", MySqlDbType.VarChar).Value = this_redundant_range.range_code
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_redundant_range.collection_id
            .Parameters.Add("@range_description", MySqlDbType.VarChar).Value = this_redundant_range.range_description
            .Parameters.Add("@SEO_phrase", MySqlDbType.VarChar).Value = this_redundant_range.SEO_phrase
            .Parameters.Add("@page_title", MySqlDbType.VarChar).Value = this_redundant_range.page_title
            .Parameters.Add("@page_description", MySqlDbType.Text).Value = this_redundant_range.page_description
            ' These three flags are bound as they stand on the object, without CInt, unlike the
            ' other integer fields.
            .Parameters.Add("@bespoke_painted", MySqlDbType.Int16).Value = this_redundant_range.bespoke_painted
            .Parameters.Add("@tailored_fit", MySqlDbType.Int16).Value = this_redundant_range.tailored_fit
            .Parameters.Add("@simply_sydavia", MySqlDbType.Int16).Value = this_redundant_range.simply_sydavia
            If IsDate(this_redundant_range.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = CDate(this_redundant_range.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = CInt(this_redundant_range.lock_user_id)
            ' is this a new entry?
            .CommandText = "SELECT count(*) AS duplicate_count FROM redundant_ranges WHERE id=@id"
        End With
        da.SelectCommand = cmd
        ' The Try/Finally closes and disposes the connection whether the count, insert or update
        ' succeeds or throws. Any exception still propagates to the caller after cleanup.
        Try
        da.Fill(ds)
        ' A zero count means no row has this id yet. The INSERT always writes the id column from
        ' @id, even when ID is 0.
        If ds.Tables(0).Rows(0)("duplicate_count") = 0 Then
            With cmd
                .CommandText = "INSERT INTO redundant_ranges (id, active, public_item, live, redundant_status, redundant_timestamp, range_name, range_code, collection_id, range_description, SEO_phrase, page_title, page_description, lock_timestamp, lock_user_id, bespoke_painted, tailored_fit, simply_sydavia) values (@id, @active, @public_item, @live, @redundant_status, @redundant_timestamp, @range_name, @range_code, @collection_id, @range_description, @SEO_phrase, @page_title, @page_description, @lock_timestamp, @lock_user_id, @bespoke_painted, @tailored_fit, @simply_sydavia)"
                .ExecuteNonQuery()
            End With
        Else
            With cmd
                ' Every column is overwritten from the object, so a field left empty or at its
                ' default on the object replaces whatever was stored before. Setting id to @id
                ' where id already equals @id leaves the key unchanged.
                .CommandText = "UPDATE redundant_ranges SET id=@id, active=@active, public_item=@public_item, live=@live, redundant_status=@redundant_status, redundant_timestamp=@redundant_timestamp, range_name=@range_name, range_code=@range_code, collection_id=@collection_id, range_description=@range_description, SEO_phrase=@SEO_phrase, page_title=@page_title, page_description=@page_description, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id, bespoke_painted=@bespoke_painted, tailored_fit=@tailored_fit, simply_sydavia=@simply_sydavia WHERE id=@id"
                .ExecuteNonQuery()
            End With
        End If
        Finally
        cn.Close()
        cn.Dispose()
        End Try

        ' Because the parameter is ByRef but never reassigned, the caller's object and this return
        ' value hold the same ID.
        Return this_redundant_range.ID

    End Function

    ''' <summary>
    ''' Returns a one-row table whose duplicate_count is the number of other ranges that already use
    ''' this name, skipping the row whose id is existing_id. For example, if "Oak" belongs to id 12,
    ''' checking with existing_id 12 gives 0, while checking with existing_id 0 for a new range
    ''' gives 1. How names are matched, including letter case, follows the column's collation.
    ''' </summary>
    Public Shared Function redundant_range_name_duplicate_count(ByVal range_name As String, ByVal existing_id As Integer) As DataTable

        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .Parameters.Add("@range_name", MySqlDbType.VarChar).Value = range_name
            .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = CInt(existing_id)
            .CommandText = "SELECT count(*) AS duplicate_count FROM redundant_ranges WHERE range_name=@range_name AND id<>@existing_id"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' The condition active &gt;= 0 keeps rows with active 0 or 1 and drops any negative active
    ''' value. Rows are sorted by range name within the one collection.
    ''' </summary>
    Public Shared Function get_redundant_ranges_by_collection_id(ByVal collection_id As Integer) As DataTable
        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = CInt(collection_id)
            .CommandText = "SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id WHERE redundant_ranges.active>= 0 AND redundant_ranges.collection_id=@collection_id ORDER BY redundant_ranges.range_name ASC"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists non-negative-active ranges across all collections, sorted by collection name and then
    ''' by range name. Ranges without a matching collection get a NULL collection_name, which MySQL
    ''' places first in ascending order.
    ''' </summary>
    Public Shared Function get_all_index_items_redundant_range_collection() As DataTable
        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .CommandText = "SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id WHERE redundant_ranges.active>= 0 ORDER BY collection_name ASC, redundant_ranges.range_name ASC"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns one row totalling the tailored_fit and bespoke_painted flags over the active ranges
    ''' used by the listed products. Each range is counted once, because it is matched through IN
    ''' rather than joined per product. For example, products 3 and 7 both in range 5, where
    ''' tailored_fit is 1, give a tailored_fit_count of 1. With no matching range, SUM yields NULL
    ''' in both columns.
    ''' </summary>
    Public Shared Function get_active_redundant_range_sums_by_product_id_csv_dt(ByVal product_id_csv As String) As DataTable

        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        Dim ds As DataSet
        With cmd
            .Connection = cn
            Dim productIDDetail As New System.Text.StringBuilder
            Dim productIndex As Integer = 0
            ' Each comma-separated piece becomes its own numbered parameter, and an empty piece
            ' still adds a parameter. For example, "3,7" builds "products.id=@product_id_0 OR
            ' products.id=@product_id_1" with the values "3" and "7". The length check puts OR
            ' only between terms, never before the first one.
            For Each strProductID As String In product_id_csv.Split(",")
                If productIDDetail.ToString.Trim.Length <> 0 Then
                    productIDDetail.Append(" OR ")
                End If
                .Parameters.Add("@product_id_" & productIndex, MySqlDbType.VarChar).Value = strProductID
                productIDDetail.Append("products.id=@product_id_" & productIndex)
                productIndex += 1
            Next
            Dim strCommandText As New System.Text.StringBuilder
            strCommandText.Append("SELECT sum(redundant_ranges.tailored_fit) AS tailored_fit_count, sum(redundant_ranges.bespoke_painted) AS bespoke_painted_count FROM redundant_ranges ")
            ' The OR chain is wrapped in parentheses so that all of its terms sit inside the
            ' subquery's WHERE clause.
            strCommandText.Append("WHERE redundant_ranges.active=1 AND redundant_ranges.id IN (SELECT products.range_id FROM products WHERE (" & productIDDetail.ToString & "))")
            .CommandText = strCommandText.ToString
        End With
        ds = New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the full rows of the active ranges used by any listed product. It builds the same
    ''' numbered OR parameters as the sum query, and GROUP BY id yields one row per range.
    ''' </summary>
    Public Shared Function get_active_current_redundant_ranges_by_product_id_csv_dt(ByVal product_id_csv As String) As DataTable

        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        Dim ds As DataSet
        With cmd
            .Connection = cn
            Dim productIDDetail As New System.Text.StringBuilder
            Dim productIndex As Integer = 0
            For Each strProductID As String In product_id_csv.Split(",")
                If productIDDetail.ToString.Trim.Length <> 0 Then
                    productIDDetail.Append(" OR ")
                End If
                .Parameters.Add("@product_id_" & productIndex, MySqlDbType.VarChar).Value = strProductID
                productIDDetail.Append("products.id=@product_id_" & productIndex)
                productIndex += 1
            Next
            Dim strCommandText As New System.Text.StringBuilder
            strCommandText.Append("SELECT redundant_ranges.* FROM redundant_ranges WHERE redundant_ranges.active=1 AND redundant_ranges.id IN ")
            strCommandText.Append("(SELECT products.range_id from products where " & productIDDetail.ToString & ") ")
            strCommandText.Append("GROUP BY redundant_ranges.id")
            .CommandText = strCommandText.ToString
        End With
        ds = New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Builds the same product filter, but GROUP BY SEO_phrase returns one row per distinct
    ''' SEO_phrase among the matching active ranges. The query does not say which range's other
    ''' columns represent a phrase when several ranges share it.
    ''' </summary>
    Public Shared Function get_distinct_redundant_ranges_by_product_id_csv_dt(ByVal product_id_csv As String) As DataTable

        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        Dim ds As DataSet
        With cmd
            .Connection = cn
            Dim productIDDetail As New System.Text.StringBuilder
            Dim productIndex As Integer = 0
            For Each strProductID As String In product_id_csv.Split(",")
                If productIDDetail.ToString.Trim.Length <> 0 Then
                    productIDDetail.Append(" OR ")
                End If
                .Parameters.Add("@product_id_" & productIndex, MySqlDbType.VarChar).Value = strProductID
                productIDDetail.Append("products.id=@product_id_" & productIndex)
                productIndex += 1
            Next
            Dim strCommandText As New System.Text.StringBuilder
            strCommandText.Append("SELECT redundant_ranges.* FROM redundant_ranges WHERE redundant_ranges.active=1 AND redundant_ranges.id IN ")
            strCommandText.Append("(SELECT products.range_id from products where " & productIDDetail.ToString & ") ")
            strCommandText.Append("GROUP BY redundant_ranges.SEO_phrase")
            .CommandText = strCommandText.ToString
        End With
        ds = New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Matches the _dt variant above but also LEFT JOINs the collection, so each row carries
    ''' collection_name. Rows come back one per range id.
    ''' </summary>
    Public Shared Function get_active_current_redundant_ranges_by_product_id_csv(ByVal product_id_csv As String) As DataTable

        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        Dim ds As DataSet
        With cmd
            .Connection = cn
            Dim productIDDetail As New System.Text.StringBuilder
            Dim productIndex As Integer = 0
            For Each strProductID As String In product_id_csv.Split(",")
                If productIDDetail.ToString.Trim.Length <> 0 Then
                    productIDDetail.Append(" OR ")
                End If
                .Parameters.Add("@product_id_" & productIndex, MySqlDbType.VarChar).Value = strProductID
                productIDDetail.Append("products.id=@product_id_" & productIndex)
                productIndex += 1
            Next
            Dim strCommandText As New System.Text.StringBuilder
            strCommandText.Append("SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id ")
            strCommandText.Append("WHERE redundant_ranges.active=1 AND redundant_ranges.id IN ")
            strCommandText.Append("(SELECT products.range_id from products where " & productIDDetail.ToString & ") ")
            strCommandText.Append("GROUP BY redundant_ranges.id")
            .CommandText = strCommandText.ToString
        End With
        ds = New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' range_code has no declared type, so any value the caller passes is bound as a VarChar. Every
    ''' active range carrying that code is returned, sorted by collection name and then by range
    ''' name.
    ''' </summary>
    Public Shared Function get_current_active_redundant_ranges_by_range_code(ByVal range_code) As DataTable
        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .Parameters.Add("@range_code", MySqlDbType.VarChar).Value = range_code
            .CommandText = "SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id WHERE redundant_ranges.active=1 AND range_code=@range_code ORDER BY collection_name ASC, redundant_ranges.range_name ASC"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Keeps only the active ranges that at least one product with sample_door = 1 points to
    ''' through range_id, sorted by range name.
    ''' </summary>
    Public Shared Function get_current_active_redundant_ranges_with_sample_door_products() As DataTable
        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .CommandText = "SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id where redundant_ranges.active=1 and redundant_ranges.id in (select products.range_id from products where products.sample_door = 1) ORDER BY redundant_ranges.range_name ASC"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Deletes the range with the given id. The DELETE is run through the adapter's Fill, and the
    ''' DataSet it fills is not read afterwards.
    ''' </summary>
    Public Shared Sub delete_redundant_range(ByVal redundant_range_id As Integer)

        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .Parameters.Add("@id", MySqlDbType.Int16).Value = CInt(redundant_range_id)
            .CommandText = "DELETE FROM redundant_ranges WHERE id=@id"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

    End Sub

    ''' <summary>
    ''' Like get_redundant_ranges_by_collection_id, but only active = 1 rows are returned, so ranges
    ''' with active 0 are left out.
    ''' </summary>
    Public Shared Function get_active_current_redundant_ranges_by_collection_id(ByVal collection_id As Integer) As DataTable
        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = CInt(collection_id)
            .CommandText = "SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id WHERE redundant_ranges.active=1 AND redundant_ranges.collection_id=@collection_id ORDER BY redundant_ranges.range_name ASC"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Lists every active range across all collections, sorted by collection name and then by range
    ''' name.
    ''' </summary>
    Public Shared Function get_active_current_redundant_ranges() As DataTable
        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .CommandText = "SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id WHERE redundant_ranges.active=1 ORDER BY collection_name ASC, redundant_ranges.range_name ASC"
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns all active ranges except exclude_r2_id, unless that same id is also include_r1_id.
    ''' For example, include 4 and exclude 9 leave out range 9, while include 9 and exclude 9 return
    ''' every active range.
    ''' </summary>
    Public Shared Function get_active_current_redundant_ranges_available_for_association(ByVal include_r1_id As Integer, ByVal exclude_r2_id As Integer) As DataTable
        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .Parameters.Add("@include_r1_id", MySqlDbType.Int16).Value = CInt(include_r1_id)
            .Parameters.Add("@exclude_r2_id", MySqlDbType.Int16).Value = CInt(exclude_r2_id)
            Dim strCommandText As New System.Text.StringBuilder
            strCommandText.Append("SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id WHERE redundant_ranges.active=1")
            strCommandText.Append(" AND (redundant_ranges.id <> @exclude_r2_id OR redundant_ranges.id = @include_r1_id) ORDER BY collection_name ASC, redundant_ranges.range_name ASC")
            .CommandText = strCommandText.ToString
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the active ranges whose id appears neither as range_1_id nor as range_2_id in any
    ''' associated_ranges row, meaning ranges not yet on either side of an association.
    ''' </summary>
    Public Shared Function get_active_current_redundant_ranges_available_for_association_no_filter() As DataTable
        Dim cn As MySqlConnection = openDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            Dim strCommandText As New System.Text.StringBuilder
            strCommandText.Append("SELECT redundant_ranges.*, redundant_collections.collection_name AS collection_name FROM redundant_ranges LEFT JOIN redundant_collections ON redundant_ranges.collection_id=redundant_collections.id WHERE redundant_ranges.active=1")
            strCommandText.Append(" AND (redundant_ranges.id NOT IN (SELECT associated_ranges.range_1_id FROM associated_ranges) AND redundant_ranges.id NOT IN (SELECT associated_ranges.range_2_id FROM associated_ranges))  ORDER BY collection_name ASC, redundant_ranges.range_name ASC")
            .CommandText = strCommandText.ToString
        End With
        Dim ds As New DataSet()
        Dim da As New MySqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        Return ds.Tables(0)
    End Function

End Class
