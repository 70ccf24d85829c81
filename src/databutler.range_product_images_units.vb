Imports System
Imports System.Text
Imports System.Data
Imports System.Data.Common
Imports MySql.Data.MySqlClient
Partial Public Class databutler

#Region "range_product_image db functions"
    ''' <summary>
    ''' Returns at most one row: the image in the given range whose search_image flag is 1, with its
    ''' range and collection names joined on. Every candidate row shares one range, so the
    ''' collection and range sort keys tie and the name decides. If several images carry the flag,
    ''' LIMIT 1 keeps the one whose name sorts first. An empty table means no image in the range is
    ''' flagged.
    ''' </summary>
    Public Shared Function get_range_product_image_search_image_owner(ByVal range_id As Integer) As DataTable

        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim sb As New StringBuilder
            sb.Append("SELECT ")
            sb.Append("range_product_images.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name ")
            sb.Append(" FROM range_product_images ")
            sb.Append("LEFT JOIN ranges on range_product_images.range_id=ranges.id ")
            ' The collection is reached through the image's range by a correlated subquery on
            ' ranges.collection_id. If the range row is missing, the subquery yields NULL and
            ' nothing matches. The image row is still kept, with collection_name and range_name
            ' returned as NULL.
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_product_images.range_id) ")
            sb.Append("WHERE range_product_images.range_id=@range_id AND range_product_images.search_image=1 ORDER BY collection_name ASC, range_name ASC, range_product_images.name ASC LIMIT 1")
            .CommandText = sb.ToString
        End With
        Dim dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcmd
        Dim ds = New DataSet
        dataadapter.Fill(ds)
        dbconn.Close()
        dbconn.Dispose()

        ' The DataTable keeps its rows in memory after Fill, so it is still usable by the caller
        ' once the connection has been closed and disposed.
        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Clears the search_image flag on every image of the range in one UPDATE. Afterwards,
    ''' get_range_product_image_search_image_owner returns an empty table for that range until a
    ''' save writes search_image=1 again.
    ''' </summary>
    Public Shared Sub reset_range_product_image_search_image_owner(ByVal range_id As Integer)

        Dim dbconn As MySqlConnection = OpenDbConnection()
        ' Try/Finally closes the connection even when ExecuteNonQuery throws.
        Try
            Dim dbcmd As New MySqlCommand
            dbcmd.Connection = dbconn
            With dbcmd
                .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
                .CommandText = "UPDATE range_product_images SET search_image=0 WHERE range_product_images.range_id=@range_id"
                .ExecuteNonQuery()
            End With
        Finally
            dbconn.Close()
            dbconn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches on ID. A value of 0 marks an object not yet stored, so it is inserted; any other
    ''' value is taken as an existing row id and updated. For example, an object with ID 0 that is
    ''' inserted as row 57 returns 57, while one with ID 12 is updated and returns 12. The insert
    ''' path does not write the new id back into the object, so callers must use the return value.
    ''' </summary>
    Public Shared Function save_range_product_image(ByRef this_range_product_image As range_product_image) As Integer

        'returns the id of saved record

        Dim function_return As Integer

        If this_range_product_image.ID = 0 Then

            'new record
            function_return = add_range_product_image(this_range_product_image)


        Else

            'update existing record
            update_range_product_image(this_range_product_image)
            function_return = this_range_product_image.ID


        End If

        Return function_return

    End Function
    Private Shared Function add_range_product_image(ByRef this_range_product_image As range_product_image) As Integer

        Dim function_return As Integer

        'new record
        Using dbconn As MySqlConnection = OpenDbConnection()

        Dim dbcmd_insert As New MySqlCommand
        dbcmd_insert.Connection = dbconn

        With dbcmd_insert

            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_range_product_image.active
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_range_product_image.range_id
            .Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_range_product_image.image_filename
            .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_range_product_image.name
            .Parameters.Add("@search_image", MySqlDbType.Int16).Value = this_range_product_image.search_image
            .Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_range_product_image.display_order
            ' IsDate accepts a Date or a string that parses as one. The value is then written out
            ' as yyyy-MM-dd HH:mm:ss text. Anything else, including an empty value, is stored as
            ' NULL, so the row has no lock time.
            If IsDate(this_range_product_image.lock_timestamp) = True Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = CDate(this_range_product_image.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_range_product_image.lock_user_id
            .CommandText = "INSERT INTO range_product_images (active, range_id, image_filename, name, search_image, display_order, lock_timestamp, lock_user_id) values (@active, @range_id, @image_filename, @name, @search_image, @display_order, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()

        End With

        'get the id back from the database to see what the record number is
        Dim dbcmd_qryID As New MySqlCommand
        ' LAST_INSERT_ID is tracked per connection. This query must therefore run on the same
        ' connection as the INSERT and before that connection is closed; another connection would
        ' report its own last id instead.
        dbcmd_qryID.Connection = dbconn
        dbcmd_qryID.CommandText = "SELECT LAST_INSERT_ID()"
        Dim dataadapter_qryID = New MySqlDataAdapter
        dataadapter_qryID.SelectCommand = dbcmd_qryID
        Dim ds_qryID = New DataSet
        dataadapter_qryID.Fill(ds_qryID)
        dbconn.Close()
        dbconn.Dispose()

        function_return = 0
        If ds_qryID.Tables(0).Rows.Count = 1 Then
            ' The adapter names the result column after the expression text, so the value is
            ' looked up under the key "LAST_INSERT_ID()". If the SELECT is given an alias, this
            ' key must change with it.
            function_return = CInt(ds_qryID.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If

        Return function_return
        End Using

    End Function
    ''' <summary>
    ''' Overwrites every listed column of the row matching ID with the object's current values.
    ''' Fields the caller did not set are written as whatever they hold, not left as stored. If no
    ''' row has that ID, the UPDATE changes nothing and no error is raised.
    ''' </summary>
    Private Shared Sub update_range_product_image(ByRef this_range_product_image As range_product_image)

        'existing record
        Using dbconn As MySqlConnection = OpenDbConnection()

        Dim dbcmd_update As New MySqlCommand
        dbcmd_update.Connection = dbconn

        With dbcmd_update
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_range_product_image.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_range_product_image.active
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_range_product_image.range_id
            .Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_range_product_image.image_filename
            .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_range_product_image.name
            .Parameters.Add("@search_image", MySqlDbType.Int16).Value = this_range_product_image.search_image
            .Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_range_product_image.display_order
            If IsDate(this_range_product_image.lock_timestamp) = True Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = CDate(this_range_product_image.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_range_product_image.lock_user_id
            .CommandText = "UPDATE range_product_images SET active=@active, range_id=@range_id, image_filename=@image_filename, name=@name, search_image=@search_image, display_order=@display_order, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            .ExecuteNonQuery()
        End With

        dbconn.Close()
        dbconn.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Returns all images of a range, ordered by display_order. The test active &gt;= 0 keeps rows
    ''' marked 0 and 1. It leaves out rows marked -1, which are the ones
    ''' get_expired_unused_range_product_image_record looks for.
    ''' </summary>
    Public Shared Function get_range_product_images_by_range_id(ByVal range_id As Integer) As DataTable

        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim sb As New StringBuilder
            sb.Append("SELECT ")
            sb.Append("range_product_images.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name ")
            sb.Append(" FROM range_product_images ")
            sb.Append("LEFT JOIN ranges on range_product_images.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_product_images.range_id) ")
            ' Sorting only on display_order means images with equal display_order values come back
            ' in no fixed order relative to each other.
            sb.Append("WHERE range_product_images.active >= 0 AND range_product_images.range_id=@range_id ORDER BY range_product_images.display_order ASC")
            .CommandText = sb.ToString
        End With
        Dim dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcmd
        Dim ds = New DataSet
        dataadapter.Fill(ds)
        dbconn.Close()
        dbconn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Same shape as the range query above, with extra conditions. An image is returned only when
    ''' it, its range and its collection are all active, and the range and collection are both
    ''' public.
    ''' </summary>
    Public Shared Function get_active_range_product_images_by_range_id(ByVal range_id As Integer) As DataTable

        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim sb As New StringBuilder
            sb.Append("SELECT ")
            sb.Append("range_product_images.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name ")
            sb.Append(" FROM range_product_images ")
            sb.Append("LEFT JOIN ranges on range_product_images.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_product_images.range_id) ")
            sb.Append("WHERE range_product_images.active=1 AND range_product_images.range_id=@range_id ")
            ' These conditions test columns of the LEFT JOINed tables. An image whose range or
            ' collection row is missing therefore drops out, because a NULL never equals 1.
            sb.Append("AND ranges.active=1 AND ranges.public_item=1 ")
            sb.Append("AND collections.active=1 AND collections.public_item=1 ")
            sb.Append("ORDER BY range_product_images.display_order ASC")
            .CommandText = sb.ToString
        End With
        Dim dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcmd
        Dim ds = New DataSet
        dataadapter.Fill(ds)
        dbconn.Close()
        dbconn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' The DELETE runs through DataAdapter.Fill, which executes the command. A DELETE returns no
    ''' result set, so the DataSet stays empty and nothing is returned. An id with no matching row
    ''' deletes nothing.
    ''' </summary>
    Public Shared Sub delete_range_product_image(ByVal range_product_image_id As Integer)

        'deletes the selected recordt
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn

        With dbcmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = range_product_image_id
            .CommandText = "DELETE FROM range_product_images WHERE id=@id"
        End With

        Dim dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcmd
        Dim ds = New DataSet
        dataadapter.Fill(ds)
        dbconn.Close()
        dbconn.Dispose()
        End Using

    End Sub

    Public Shared Function get_range_product_images_by_image_id_csv(ByVal image_id_csv As String) As DataTable

        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd

            Dim sb As New StringBuilder
            Dim sb_where As New StringBuilder
            Dim csv_counter As Integer = 0
            ' Split keeps empty entries. An empty input gives one entry, so the query matches file
            ' names equal to the empty string; a trailing comma adds the same empty-name test. A
            ' Nothing argument throws on Split.
            For Each csv_value As String In image_id_csv.Split(","c)
                If csv_counter > 0 Then
                    sb_where.Append(" OR ")
                End If
                sb_where.Append("range_product_images.image_filename=@image_filename_" + csv_counter.ToString)
                ' Outer spaces are trimmed first, then single and double quotes are stripped.
                ' Spaces inside the quotes stay, so ' x.jpg ' is bound as " x.jpg " with its inner
                ' spaces.
                .Parameters.Add("@image_filename_" + csv_counter.ToString, MySqlDbType.VarChar).Value = csv_value.Trim.Trim("'"c, """"c)
                csv_counter += 1
            Next
            sb.Append("SELECT ")
            sb.Append("range_product_images.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name ")
            sb.Append(" FROM range_product_images ")
            sb.Append("LEFT JOIN ranges on range_product_images.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_product_images.range_id) ")
            sb.Append("WHERE ")
            sb.Append(sb_where.ToString)
            sb.Append(" ORDER BY collection_name ASC, range_name ASC, range_product_images.name ASC")
            .CommandText = sb.ToString
        End With
        Dim dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcmd
        Dim ds = New DataSet
        dataadapter.Fill(ds)
        dbconn.Close()
        dbconn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Builds the image index list. It selects every row with active &gt;= 0, optionally narrows it
    ''' by filter rows, and then appends the caller's ordering clause. Each filter row must provide
    ''' filter_column, filter_value and instructor_id columns.
    ''' </summary>
    Public Shared Function get_all_index_items_range_product_images_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable

        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        With dbcmd

            .Connection = dbconn
            Dim sb_searchcriteria As New StringBuilder
            sb_searchcriteria.Append("SELECT ")
            sb_searchcriteria.Append("range_product_images.*, ")
            sb_searchcriteria.Append("ranges.range_name AS range_name, ")
            sb_searchcriteria.Append("collections.collection_name AS collection_name ")
            sb_searchcriteria.Append(" FROM range_product_images ")
            sb_searchcriteria.Append("LEFT JOIN ranges on range_product_images.range_id=ranges.id ")
            sb_searchcriteria.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_product_images.range_id) ")
            sb_searchcriteria.Append("WHERE range_product_images.active >= 0")

            'add list filters to the query
            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count <> 0 Then
                    ' This first AND joins the filters to the active test, and each later row adds
                    ' its own AND. Two rows give: active >= 0 AND col1 = @filter_value_<id1> AND
                    ' col2 = @filter_value_<id2>.
                    sb_searchcriteria.Append(" AND")
                    Dim filter_counter As Integer = 0
                    For Each row As DataRow In dt_list_filters.Rows
                        filter_counter += 1
                        ' A value that IsNumeric accepts is bound as a number through CInt;
                        ' anything else is bound as text. So "7" binds as the integer 7 and "abc"
                        ' binds as a string. CInt rounds fractions, with halves going to the even
                        ' number, so "2.5" becomes 2.
                        If IsNumeric(row("filter_value").ToString) Then
                            ' The parameter name is built from the row's instructor_id. Each
                            ' filter row therefore needs a distinct instructor_id value to get its
                            ' own parameter.
                            .Parameters.Add("@filter_value_" + row("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(row("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" + row("instructor_id").ToString, MySqlDbType.VarChar).Value = row("filter_value").ToString
                        End If
                        If filter_counter > 1 Then
                            sb_searchcriteria.Append(" AND")
                        End If
                        ' filter_column goes into the SQL text exactly as written. It must name a
                        ' column of the joined query, qualified with its table where the same name
                        ' exists in more than one table, such as range_product_images.active.
                        sb_searchcriteria.Append(" " + row("filter_column").ToString + " = @filter_value_" + row("instructor_id").ToString)
                    Next
                End If
            End If

            ' order_string is appended as given, so it should be a whole clause such as ORDER BY
            ' range_name ASC. An empty string only adds a trailing space and leaves the row order
            ' unspecified.
            sb_searchcriteria.Append(" " + order_string)    'order of output

            .CommandText = sb_searchcriteria.ToString
        End With

        Dim da_list = New MySqlDataAdapter
        da_list.SelectCommand = dbcmd
        Dim ds_list = New DataSet
        da_list.Fill(ds_list)
        dbconn.Close()
        dbconn.Dispose()

        Return ds_list.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Finds one image row with active = -1 whose lock_timestamp is more than an hour old. A row
    ''' with a NULL lock_timestamp never qualifies, because comparing NULL with &lt; is never true.
    ''' Each call returns at most one row, or an empty table when none qualifies.
    ''' </summary>
    Public Shared Function get_expired_unused_range_product_image_record() As DataTable

        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        With dbcmd

            dbcmd.Connection = dbconn
            ' The cut-off is one hour before the current local time: a call at 14:30:45 compares
            ' against 13:30:45. Formatting the time to text and parsing it back drops fractions of
            ' a second.
            dbcmd.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))

            Dim sb_searchcriteria As New StringBuilder
            sb_searchcriteria.Append("SELECT ")
            sb_searchcriteria.Append("range_product_images.*, ")
            sb_searchcriteria.Append("ranges.range_name AS range_name, ")
            sb_searchcriteria.Append("collections.collection_name AS collection_name ")
            sb_searchcriteria.Append(" FROM range_product_images ")
            sb_searchcriteria.Append("LEFT JOIN ranges on range_product_images.range_id=ranges.id ")
            sb_searchcriteria.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_product_images.range_id) ")
            ' LIMIT 1 comes without an ORDER BY, so when several rows qualify, which one is
            ' returned is not fixed.
            sb_searchcriteria.Append("WHERE range_product_images.active =-1 AND range_product_images.lock_timestamp < @target_timestamp LIMIT 1")
            .CommandText = sb_searchcriteria.ToString
        End With
        Dim dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcmd
        Dim ds = New DataSet
        dataadapter.Fill(ds)
        dbconn.Close()
        dbconn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

#End Region
#Region "range_unit db functions"

    ''' <summary>
    ''' Returns the unit row whose range_units.id equals range_image_id, with its range and
    ''' collection names joined through the same subquery pattern as the image queries. An unknown
    ''' id gives an empty table.
    ''' </summary>
    Public Shared Function get_range_unit_by_id(ByVal range_image_id As Integer) As DataTable

        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = range_image_id
            Dim sb As New StringBuilder
            sb.Append("SELECT ")
            sb.Append("range_units.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name ")
            sb.Append(" FROM range_units ")
            sb.Append("LEFT JOIN ranges on range_units.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_units.range_id) ")
            sb.Append("WHERE range_units.id=@id ORDER BY collection_name ASC, range_name ASC ")
            .CommandText = sb.ToString
        End With
        Dim dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcmd
        Dim ds = New DataSet
        dataadapter.Fill(ds)
        dbconn.Close()
        dbconn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Same dispatch as save_range_product_image. ID 0 inserts and returns the new id; any other ID
    ''' updates that row and returns the ID unchanged.
    ''' </summary>
    Public Shared Function save_range_unit(ByRef this_range_unit As range_unit) As Integer

        'returns the id of saved record

        Dim function_return As Integer

        If this_range_unit.ID = 0 Then

            'new record
            function_return = add_range_unit(this_range_unit)


        Else

            'update existing record
            update_range_unit(this_range_unit)
            function_return = this_range_unit.ID


        End If

        Return function_return

    End Function
    ''' <summary>
    ''' Inserts a unit row without a search_image column. Unlike the image insert, lock_timestamp is
    ''' handed to the parameter as it stands rather than first formatted to text, so the connector
    ''' does the conversion.
    ''' </summary>
    Private Shared Function add_range_unit(ByRef this_range_unit As range_unit) As Integer

        Dim function_return As Integer

        'new record
        Using dbconn As MySqlConnection = OpenDbConnection()

        Dim dbcmd_insert As New MySqlCommand
        dbcmd_insert.Connection = dbconn

        With dbcmd_insert

            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_range_unit.active
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_range_unit.range_id
            .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_range_unit.name
            .Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_range_unit.image_filename
            .Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_range_unit.display_order
            If IsDate(this_range_unit.lock_timestamp) = True Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_range_unit.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_range_unit.lock_user_id
            .CommandText = "INSERT INTO range_units (active, range_id, name, image_filename, display_order, lock_timestamp, lock_user_id) values (@active, @range_id, @name, @image_filename, @display_order, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()
        End With

        'get the id back from the database to see what the record number is
        Dim dbcmd_qryID As New MySqlCommand
        ' This query must share the INSERT's connection and run before it closes, so that
        ' LAST_INSERT_ID reports the id of the row just added.
        dbcmd_qryID.Connection = dbconn
        dbcmd_qryID.CommandText = "SELECT LAST_INSERT_ID()"
        Dim dataadapter_qryID = New MySqlDataAdapter
        dataadapter_qryID.SelectCommand = dbcmd_qryID
        Dim ds_qryID = New DataSet
        dataadapter_qryID.Fill(ds_qryID)
        dbconn.Close()
        dbconn.Dispose()

        function_return = 0
        ' The result defaults to 0 when the id query returns no row, matching the image insert.
        If ds_qryID.Tables(0).Rows.Count = 1 Then
            function_return = CInt(ds_qryID.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If

        Return function_return
        End Using

    End Function
    ''' <summary>
    ''' Overwrites every listed column of the unit row with the given ID. A missing ID updates
    ''' nothing, and lock_timestamp is passed as it stands, as in add_range_unit.
    ''' </summary>
    Private Shared Sub update_range_unit(ByRef this_range_unit As range_unit)

        'existing record
        Using dbconn As MySqlConnection = OpenDbConnection()

        Dim dbcmd_update As New MySqlCommand
        dbcmd_update.Connection = dbconn

        With dbcmd_update
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_range_unit.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_range_unit.active
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_range_unit.range_id
            .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_range_unit.name
            .Parameters.Add("@image_filename", MySqlDbType.VarChar).Value = this_range_unit.image_filename
            .Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_range_unit.display_order
            If IsDate(this_range_unit.lock_timestamp) = True Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_range_unit.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_range_unit.lock_user_id
            .CommandText = "UPDATE range_units SET active=@active, range_id=@range_id, name=@name, image_filename=@image_filename, display_order=@display_order, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            .ExecuteNonQuery()
        End With

        dbconn.Close()
        dbconn.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Returns all units of the range with active &gt;= 0, in display_order. Rows marked -1 are
    ''' excluded, as in the image list.
    ''' </summary>
    Public Shared Function get_range_units_by_range_id(ByVal range_id As Integer) As DataTable

        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim sb As New StringBuilder
            sb.Append("SELECT ")
            sb.Append("range_units.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name ")
            sb.Append(" FROM range_units ")
            sb.Append("LEFT JOIN ranges on range_units.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_units.range_id) ")
            sb.Append("WHERE range_units.active >= 0 AND range_units.range_id=@range_id ORDER BY range_units.display_order ASC")
            .CommandText = sb.ToString
        End With
        Dim dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcmd
        Dim ds = New DataSet
        dataadapter.Fill(ds)
        dbconn.Close()
        dbconn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Uses the same Fill-based delete as for images, matched on range_units.id. The parameter is
    ''' named range_image_id but holds a unit id.
    ''' </summary>
    Public Shared Sub delete_range_unit(ByVal range_image_id As Integer)

        'deletes the selected recordt
        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn

        With dbcmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = range_image_id
            .CommandText = "DELETE FROM range_units WHERE id=@id"
        End With

        Dim dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcmd
        Dim ds = New DataSet
        dataadapter.Fill(ds)
        dbconn.Close()
        dbconn.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Uses the same comma-list matching as the image version, tested against
    ''' range_units.image_filename with the same trimming of spaces and quotes. No ORDER BY is
    ''' added, so the row order is whatever the server returns.
    ''' </summary>
    Public Shared Function get_range_units_by_image_id_csv(ByVal image_id_csv As String) As DataTable

        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        dbcmd.Connection = dbconn
        With dbcmd

            Dim sb As New StringBuilder
            Dim sb_where As New StringBuilder
            Dim csv_counter As Integer = 0
            For Each csv_value As String In image_id_csv.Split(","c)
                If csv_counter > 0 Then
                    sb_where.Append(" OR ")
                End If
                ' Each entry gets its own numbered parameter, so three entries produce
                ' @image_filename_0 through @image_filename_2, joined by OR.
                sb_where.Append("range_units.image_filename=@image_filename_" + csv_counter.ToString)
                .Parameters.Add("@image_filename_" + csv_counter.ToString, MySqlDbType.VarChar).Value = csv_value.Trim.Trim("'"c, """"c)
                csv_counter += 1
            Next
            sb.Append("SELECT ")
            sb.Append("range_units.*, ")
            sb.Append("ranges.range_name AS range_name, ")
            sb.Append("collections.collection_name AS collection_name ")
            sb.Append("FROM range_units ")
            sb.Append("LEFT JOIN ranges on range_units.range_id=ranges.id ")
            sb.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_units.range_id) ")
            sb.Append("WHERE ")
            sb.Append(sb_where.ToString)
            .CommandText = sb.ToString
        End With
        Dim dataadapter = New MySqlDataAdapter
        dataadapter.SelectCommand = dbcmd
        Dim ds = New DataSet
        dataadapter.Fill(ds)
        dbconn.Close()
        dbconn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Uses the same filter and ordering scheme as the image index query, over range_units. The
    ''' filter rows need filter_column, filter_value and instructor_id columns, with distinct
    ''' instructor_id values.
    ''' </summary>
    Public Shared Function get_all_index_items_range_units_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable

        Using dbconn As MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySqlCommand
        With dbcmd

            .Connection = dbconn
            Dim sb_searchcriteria As New StringBuilder
            sb_searchcriteria.Append("SELECT ")
            sb_searchcriteria.Append("range_units.*, ")
            sb_searchcriteria.Append("ranges.range_name AS range_name, ")
            sb_searchcriteria.Append("collections.collection_name AS collection_name ")
            sb_searchcriteria.Append(" FROM range_units ")
            sb_searchcriteria.Append("LEFT JOIN ranges on range_units.range_id=ranges.id ")
            sb_searchcriteria.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_units.range_id) ")
            sb_searchcriteria.Append("WHERE range_units.active >= 0")

            'add list filters to the query
            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count <> 0 Then
                    sb_searchcriteria.Append(" AND")
                    Dim filter_counter As Integer = 0
                    For Each row As DataRow In dt_list_filters.Rows
                        filter_counter += 1
                        ' Numeric-looking values are bound through CInt and everything else as
                        ' text. A filter on a text column whose value happens to be digits is
                        ' therefore compared as a number.
                        If IsNumeric(row("filter_value").ToString) Then
                            .Parameters.Add("@filter_value_" + row("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(row("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" + row("instructor_id").ToString, MySqlDbType.VarChar).Value = row("filter_value").ToString
                        End If
                        If filter_counter > 1 Then
                            sb_searchcriteria.Append(" AND")
                        End If
                        ' The column name is placed into the SQL text unchanged, so it must be
                        ' valid against the range_units query with its joins.
                        sb_searchcriteria.Append(" " + row("filter_column").ToString + " = @filter_value_" + row("instructor_id").ToString)
                    Next
                End If
            End If

            ' The ordering clause is appended verbatim after the WHERE conditions and must be
            ' valid SQL for this query.
            sb_searchcriteria.Append(" " + order_string)    'order of output

            .CommandText = sb_searchcriteria.ToString
        End With

        Dim da_list = New MySqlDataAdapter
        da_list.SelectCommand = dbcmd
        Dim ds_list = New DataSet
        da_list.Fill(ds_list)
        dbconn.Close()
        dbconn.Dispose()

        Return ds_list.Tables(0)
        End Using

    End Function

#End Region

End Class
