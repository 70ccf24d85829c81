Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Text


Partial Public Class databutler
#Region "Scopes and Ranges table methods"

#Region "range_feature methods"
    ''' <summary>
    ''' Overwrites every stored column of the range_features row whose id equals the object's ID,
    ''' taking all values from the object, so a caller must load the full record before changing any
    ''' field. The method never inserts: an ID with no matching row changes nothing and raises no
    ''' error. The argument is passed ByRef, but nothing here assigns to it.
    ''' </summary>
    Private Shared Sub update_range_feature(ByRef this_range_feature As range_feature)

        ' The connection is opened before Try, so if OpenDbConnection throws, the Finally block is
        ' skipped and there is no connection to close.
        Dim db_connection As MySqlConnection = OpenDbConnection()
        Try

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        sql_command.Parameters.Add("@id", MySqlDbType.Int16).Value = this_range_feature.ID
        sql_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_range_feature.active
        sql_command.Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_range_feature.range_id
        sql_command.Parameters.Add("@feature_id", MySqlDbType.Int16).Value = this_range_feature.feature_id
        ' A lock_timestamp that IsDate rejects, such as an empty or unset value, is stored as
        ' NULL. Saving such an object therefore clears any lock that was held in the row.
        If IsDate(this_range_feature.lock_timestamp) Then
            sql_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_range_feature.lock_timestamp
        Else
            sql_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        sql_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_range_feature.lock_user_id

        sql_command.CommandText = "UPDATE range_features SET active=@active, range_id=@range_id, feature_id=@feature_id, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
        ' The command object is not disposed here. The Finally block below releases only the
        ' connection.
        sql_command.ExecuteNonQuery()
        sql_command = Nothing

        Finally
        ' Finally runs even when ExecuteNonQuery throws, so the connection is released either way
        ' and the exception still reaches the caller.
        db_connection.Close()
        db_connection.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns every range_features row for one range, whatever the state of its range or
    ''' collection, with readable range, collection and feature names joined on. The table comes
    ''' back empty when the range has no rows.
    ''' </summary>
    Public Shared Function get_range_features_by_range_id(ByVal range_id As Integer) As DataTable
        Dim db_connection As MySqlConnection = OpenDbConnection()
        Try

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        With sql_command
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("range_features.*, ")
            sql_string.Append("ranges.range_name AS range_name, ")
            sql_string.Append("collections.collection_name AS collection_name, ")
            sql_string.Append("features.name as feature_name, ")
            sql_string.Append("features.description AS feature_description ")
            sql_string.Append("FROM range_features ")
            sql_string.Append("LEFT JOIN ranges on range_features.range_id=ranges.id ")
            ' The collection is found through a correlated subquery on ranges rather than through
            ' the ranges row already joined. The result is the same: when the range row is
            ' missing, the subquery yields NULL and every collection column is NULL.
            sql_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_features.range_id) ")
            sql_string.Append("LEFT JOIN features ON range_features.feature_id=features.id ")
            ' active >= 0 hides rows with a negative active value, including the -1 rows that
            ' get_expired_unused_range_feature_record looks for. Rows with no matching feature
            ' have a NULL feature_name, and MySQL sorts NULLs first in ascending order.
            sql_string.Append("WHERE range_features.active >= 0 AND range_features.range_id=@range_id ORDER BY feature_name ASC")
            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = sql_command

        Dim data_set As New DataSet
        data_adapter.Fill(data_set)

        ' The Return sits inside Try, so Finally closes the connection before the caller receives
        ' the table. Tables(0) is the single result set that Fill creates.
        Return data_set.Tables(0)
        Finally
        db_connection.Close()
        db_connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same query as get_range_features_by_range_id, but it also requires the range and its
    ''' collection to be both active=1 and public_item=1. Because those tests are on LEFT JOINed
    ''' columns, a row whose range or collection is missing has NULLs there and is dropped, so the
    ''' joins behave as inner joins here.
    ''' </summary>
    Public Shared Function get_active_public_range_features_by_range_id(ByVal range_id As Integer) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        With sql_command
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("range_features.*, ")
            sql_string.Append("ranges.range_name AS range_name, ")
            sql_string.Append("collections.collection_name AS collection_name, ")
            sql_string.Append("features.name as feature_name, ")
            sql_string.Append("features.description AS feature_description ")
            sql_string.Append("FROM range_features ")
            sql_string.Append("LEFT JOIN ranges on range_features.range_id=ranges.id ")
            sql_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_features.range_id) ")
            sql_string.Append("LEFT JOIN features ON range_features.feature_id=features.id ")
            sql_string.Append("WHERE collections.active=1 AND collections.public_item=1 AND ranges.active=1 AND ranges.public_item=1 AND range_features.active >= 0 AND range_features.range_id=@range_id ORDER BY feature_name ASC")
            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = sql_command

        Dim data_set As New DataSet
        data_adapter.Fill(data_set)

        ' These explicit calls release the connection on the normal path. End Using disposes it
        ' again on exit and also covers the exception path, which these two lines never reach.
        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function
    Public Shared Function get_active_public_range_features_by_range_id_feature_id_csv(ByVal range_id As Integer, ByVal feature_id_csv As String) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        sql_command.Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id

        Dim sql_whereText As New StringBuilder
        Dim param_counter As Integer = 0
        For Each feature_id As String In feature_id_csv.Split(",")
            ' The builder is empty only before the first piece, so OR is placed between terms and
            ' never before the first one.
            If sql_whereText.ToString.Trim.Length <> 0 Then
                sql_whereText.Append(" OR ")
            End If
            param_counter += 1
            ' The counter gives every piece a distinct parameter name, so repeated ids in the CSV
            ' still bind without clashing.
            sql_command.Parameters.Add("@feature_id_" & param_counter, MySqlDbType.VarChar).Value = feature_id
            sql_whereText.Append("(range_features.range_id=@range_id AND range_features.feature_id=@feature_id_" & param_counter & ")")
        Next


        With sql_command
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("range_features.*, ")
            sql_string.Append("ranges.range_name AS range_name, ")
            sql_string.Append("collections.collection_name AS collection_name, ")
            sql_string.Append("features.name as feature_name, ")
            sql_string.Append("features.description AS feature_description ")
            sql_string.Append("FROM range_features ")
            sql_string.Append("LEFT JOIN ranges on range_features.range_id=ranges.id ")
            sql_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_features.range_id) ")
            sql_string.Append("LEFT JOIN features ON range_features.feature_id=features.id ")
            ' Wrapping the OR list in parentheses keeps it from binding loosely against the ANDed
            ' visibility tests. Unlike the range-only lookups, this query requires
            ' range_features.active to equal exactly 1, not just to be >= 0.
            sql_string.Append("WHERE range_features.active = 1 AND ranges.active=1 AND ranges.public_item=1 AND collections.active=1 AND collections.public_item=1 AND (" & sql_whereText.ToString & ") ORDER BY feature_name ASC")
            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = sql_command

        Dim data_set As New DataSet
        data_adapter.Fill(data_set)

        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Maps product ids to their ranges through a subquery on products, then collects the active
    ''' features of all those ranges. GROUP BY feature_name merges features that share a name into
    ''' one row. For example, if products 10 and 11 sit in ranges 4 and 5 and both ranges carry
    ''' feature "X", only one "X" row is returned. In a merged row, range_id, range_name and the
    ''' other non-grouped columns come from one of the grouped rows only. No active or public test
    ''' is made on ranges or collections here.
    ''' </summary>
    Public Shared Function get_active_unique_range_features_by_product_id_csv(ByVal product_id_csv As String) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection


        Dim sql_whereText As New StringBuilder
        Dim param_counter As Integer = 0
        ' Builds the same kind of numbered OR list as the feature lookup above: "10,11" becomes
        ' products.id=@product_id_1 OR products.id=@product_id_2.
        For Each product_id As String In product_id_csv.Split(",")
            If sql_whereText.ToString.Trim.Length <> 0 Then
                sql_whereText.Append(" OR ")
            End If
            param_counter += 1
            sql_command.Parameters.Add("@product_id_" & param_counter, MySqlDbType.VarChar).Value = product_id
            sql_whereText.Append("products.id=@product_id_" & param_counter)
        Next


        With sql_command
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("range_features.*, ")
            sql_string.Append("ranges.range_name AS range_name, ")
            sql_string.Append("collections.collection_name AS collection_name, ")
            sql_string.Append("features.name as feature_name, ")
            sql_string.Append("features.description AS feature_description ")
            sql_string.Append("FROM range_features ")
            sql_string.Append("LEFT JOIN ranges on range_features.range_id=ranges.id ")
            sql_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_features.range_id) ")
            sql_string.Append("LEFT JOIN features ON range_features.feature_id=features.id ")
            sql_string.Append("WHERE range_features.active = 1 AND range_features.range_id IN (SELECT products.range_id FROM products WHERE (" & sql_whereText.ToString & ")) GROUP BY feature_name ORDER BY feature_name ASC")
            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = sql_command

        Dim data_set As New DataSet
        data_adapter.Fill(data_set)

        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Permanently removes one range_features row by id. An id that matches no row removes nothing.
    ''' </summary>
    Public Shared Sub delete_range_feature(ByVal range_feature_id As Integer)

        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        With sql_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = range_feature_id
            .CommandText = "DELETE FROM range_features WHERE id=@id"
        End With

        Dim sql_data_adapter As New MySqlDataAdapter
        Dim sql_data_set As New DataSet

        sql_data_adapter.SelectCommand = sql_command
        ' Fill is used only to execute the DELETE. The statement returns no result set, so the
        ' DataSet stays empty and nothing is passed back to the caller.
        sql_data_adapter.Fill(sql_data_set)

        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Builds the admin index list of range_features rows with active &gt;= 0. Each row of the
    ''' optional dt_list_filters table adds one equality test. Every filter row must have
    ''' filter_column, filter_value and instructor_id columns. instructor_id names the parameter, so
    ''' it must differ from row to row. filter_column must name a real column such as
    ''' range_features.range_id, because MySQL does not accept select aliases like feature_name in
    ''' WHERE.
    ''' </summary>
    Public Shared Function get_all_index_items_range_features_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        Dim sql_text As New StringBuilder
        sql_text.Append("SELECT ")
        sql_text.Append("range_features.*, ")
        sql_text.Append("ranges.range_name AS range_name, ")
        sql_text.Append("collections.collection_name AS collection_name, ")
        sql_text.Append("features.name as feature_name, ")
        sql_text.Append("features.description AS feature_description ")
        sql_text.Append("FROM range_features ")
        sql_text.Append("LEFT JOIN ranges on range_features.range_id=ranges.id ")
        sql_text.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_features.range_id) ")
        sql_text.Append("LEFT JOIN features ON range_features.feature_id=features.id ")
        sql_text.Append("WHERE range_features.active >= 0")


        If Not IsNothing(dt_list_filters) Then
            ' Rows.Count is used as a Boolean here: any nonzero count is True, so an empty filter
            ' table adds no text.
            If dt_list_filters.Rows.Count Then
                ' The first AND joins the filters to the active test, and row_counter adds AND
                ' between later rows. Two filters give "active >= 0 AND a = @filter_value_1 AND b
                ' = @filter_value_2".
                sql_text.Append(" AND")
                Dim row_counter As Integer = 0
                For Each filter_row As DataRow In dt_list_filters.Rows
                    row_counter += 1
                    ' Numeric text is bound as Int16 and anything else as VarChar. CInt rounds
                    ' fractional text, so a filter value of "1.5" is sent as 2.
                    If IsNumeric(filter_row("filter_value").ToString) Then
                        sql_command.Parameters.Add("@filter_value_" & filter_row("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(filter_row("filter_value").ToString)
                    Else
                        sql_command.Parameters.Add("@filter_value_" & filter_row("instructor_id").ToString, MySqlDbType.VarChar).Value = filter_row("filter_value").ToString
                    End If
                    If row_counter > 1 Then
                        sql_text.Append(" AND")
                    End If
                    sql_text.Append(" " & filter_row("filter_column").ToString & " = @filter_value_" & filter_row("instructor_id").ToString)
                Next
            End If
        End If

        ' order_string is appended exactly as given, so the caller supplies the whole clause,
        ' keywords included, such as "ORDER BY feature_name ASC". An empty string leaves the
        ' result order to the server. Select aliases such as feature_name are allowed in ORDER BY.
        sql_text.Append(" " & order_string)
        sql_command.CommandText = sql_text.ToString

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = sql_command

        Dim data_set As New DataSet
        data_adapter.Fill(data_set)

        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns at most one range_features row whose active is -1 and whose lock_timestamp is more
    ''' than an hour old. Rows with a NULL lock_timestamp never match, because comparing NULL never
    ''' gives true. For example, with the clock at 14:30 the cutoff is 13:30, so a row locked at
    ''' 13:00 qualifies and one locked at 13:45 does not.
    ''' </summary>
    Public Shared Function get_expired_unused_range_feature_record() As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        ' Formatting Now and parsing it back with CDate drops the fraction of a second. The cutoff
        ' uses the web server's local clock, not the database server's.
        sql_command.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
        With sql_command
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("range_features.*, ")
            sql_string.Append("ranges.range_name AS range_name, ")
            sql_string.Append("collections.collection_name AS collection_name, ")
            sql_string.Append("features.name as feature_name, ")
            sql_string.Append("features.description AS feature_description ")
            sql_string.Append("FROM range_features ")
            sql_string.Append("LEFT JOIN ranges on range_features.range_id=ranges.id ")
            sql_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_features.range_id) ")
            sql_string.Append("LEFT JOIN features ON range_features.feature_id=features.id ")
            ' LIMIT 1 with no ORDER BY means the choice among several matching rows is not fixed.
            ' Repeated calls can keep returning the same row until that row stops matching.
            sql_string.Append("WHERE range_features.active =-1 AND range_features.lock_timestamp < @target_timestamp LIMIT 1")
            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = sql_command

        Dim data_set As New DataSet
        data_adapter.Fill(data_set)

        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function
#End Region
#Region "range_literature methods"
    ''' <summary>
    ''' Fetches one range_literature row by id together with its document's title, file name, size
    ''' and date as lit_pdf_* columns. These columns are NULL when no document matches. No active
    ''' filter is applied, so -1 rows are returned too.
    ''' </summary>
    Public Shared Function get_range_literature_item_by_id(ByVal range_literature_item_id As Integer) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        With sql_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = range_literature_item_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("range_literature.*, ")
            sql_string.Append("documents.title AS lit_pdf_title, ")
            sql_string.Append("documents.pdf_original_filename AS lit_pdf_original_filename, ")
            sql_string.Append("documents.pdf_file_size AS lit_pdf_file_size, ")
            sql_string.Append("documents.pdf_file_date AS lit_pdf_file_date ")
            sql_string.Append("FROM range_literature ")
            sql_string.Append("LEFT JOIN documents on documents.id=range_literature.literature_id ")
            sql_string.Append("WHERE range_literature.id = @id ORDER BY range_literature.display_order ASC")
            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = sql_command

        Dim data_set As New DataSet
        data_adapter.Fill(data_set)

        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Routes the save by ID: 0 means a new row, which is inserted, and the new id is returned. Any
    ''' other ID updates that row and returns the same ID. The caller must keep the returned value,
    ''' because neither path writes it back into the object.
    ''' </summary>
    Public Shared Function save_range_literature_item(ByRef this_range_literature_item As range_literature) As Integer
        If this_range_literature_item.ID = 0 Then
            Return add_range_literature_item(this_range_literature_item)
        Else
            update_range_literature_item(this_range_literature_item)
            Return this_range_literature_item.ID
        End If
    End Function
    ''' <summary>
    ''' Inserts a new range_literature row and returns its id, or 0 if the id could not be read.
    ''' </summary>
    Private Shared Function add_range_literature_item(ByRef this_range_literature_item As range_literature) As Integer

        Dim db_connection As MySqlConnection = OpenDbConnection()
        Try

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        sql_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_range_literature_item.active
        sql_command.Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_range_literature_item.range_id
        sql_command.Parameters.Add("@literature_id", MySqlDbType.Int16).Value = this_range_literature_item.literature_id
        sql_command.Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_range_literature_item.display_order
        If IsDate(this_range_literature_item.lock_timestamp) Then
            ' As in the update methods, a value that IsDate rejects is stored as NULL, so a new
            ' row starts with no lock.
            sql_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_range_literature_item.lock_timestamp
        Else
            sql_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        sql_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_range_literature_item.lock_user_id

        sql_command.CommandText = "INSERT INTO range_literature (active, range_id, literature_id, display_order, lock_timestamp, lock_user_id) VALUES (@active, @range_id, @literature_id, @display_order, @lock_timestamp, @lock_user_id)"
        sql_command.ExecuteNonQuery()
        sql_command = Nothing

        'get the last inserted ID
        Dim last_insert_id_command As New MySqlCommand
        last_insert_id_command.Connection = db_connection
        ' LAST_INSERT_ID is tracked per connection in MySQL. It therefore reports this INSERT even
        ' when other sessions insert at the same time, but only because it runs on the same
        ' still-open connection before Finally closes it.
        last_insert_id_command.CommandText = "SELECT LAST_INSERT_ID()"
        Dim last_data_adapter As New MySqlDataAdapter
        last_data_adapter.SelectCommand = last_insert_id_command
        Dim last_data_set As New DataSet
        last_data_adapter.Fill(last_data_set)

        Dim return_id As Integer = 0
        If last_data_set.Tables(0).Rows.Count = 1 Then
            ' The result column has no alias, so its name is the expression text itself,
            ' LAST_INSERT_ID().
            return_id = CInt(last_data_set.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If
        Return return_id
        Finally
        db_connection.Close()
        db_connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites all stored columns of the range_literature row matching ID, including
    ''' display_order and the lock fields. The caller must therefore load the whole record before
    ''' changing any field.
    ''' </summary>
    Private Shared Sub update_range_literature_item(ByRef this_range_literature_item As range_literature)

        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        sql_command.Parameters.Add("@id", MySqlDbType.Int16).Value = this_range_literature_item.ID
        sql_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_range_literature_item.active
        sql_command.Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_range_literature_item.range_id
        sql_command.Parameters.Add("@literature_id", MySqlDbType.Int16).Value = this_range_literature_item.literature_id
        sql_command.Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_range_literature_item.display_order
        If IsDate(this_range_literature_item.lock_timestamp) Then
            sql_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_range_literature_item.lock_timestamp
        Else
            sql_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        sql_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_range_literature_item.lock_user_id

        sql_command.CommandText = "UPDATE range_literature SET active=@active, range_id=@range_id, literature_id=@literature_id, display_order=@display_order, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
        sql_command.ExecuteNonQuery()
        sql_command = Nothing

        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Lists a range's literature rows with active &gt;= 0, so rows with a negative active value
    ''' are hidden, and joins each row's document details. Rows are ordered by display_order; the
    ''' order of rows with equal display_order values is not defined.
    ''' </summary>
    Public Shared Function get_range_literature_items_by_range_id(ByVal range_id As Integer) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        With sql_command
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("range_literature.*, ")
            sql_string.Append("documents.title AS lit_pdf_title, ")
            sql_string.Append("documents.pdf_original_filename AS lit_pdf_original_filename, ")
            sql_string.Append("documents.pdf_file_size AS lit_pdf_file_size, ")
            sql_string.Append("documents.pdf_file_date AS lit_pdf_file_date ")
            sql_string.Append("FROM range_literature ")
            sql_string.Append("LEFT JOIN documents on documents.id=range_literature.literature_id ")
            sql_string.Append("WHERE range_literature.active >= 0 AND range_literature.range_id=@range_id ORDER BY range_literature.display_order ASC")
            .CommandText = sql_string.ToString
        End With


        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = sql_command

        Dim data_set As New DataSet
        data_adapter.Fill(data_set)

        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Permanently removes one range_literature row by id. The DELETE runs through Fill, which
    ''' returns no rows.
    ''' </summary>
    Public Shared Sub delete_range_literature_item(ByVal range_literature_item_id As Integer)

        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        With sql_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = range_literature_item_id
            .CommandText = "DELETE FROM range_literature WHERE id=@id"
        End With

        Dim sql_data_adapter As New MySqlDataAdapter
        Dim sql_data_set As New DataSet

        sql_data_adapter.SelectCommand = sql_command
        sql_data_adapter.Fill(sql_data_set)

        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Removes every range_literature row that points at the given document, across all ranges and
    ''' whatever its active value, -1 rows included.
    ''' </summary>
    Public Shared Sub delete_range_literature_items_by_literature_id(ByVal target_literature_id As Integer)

        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        With sql_command
            .Parameters.Add("@literature_id", MySqlDbType.Int16).Value = target_literature_id
            .CommandText = "DELETE FROM range_literature WHERE literature_id=@literature_id"
        End With

        Dim sql_data_adapter As New MySqlDataAdapter
        Dim sql_data_set As New DataSet

        sql_data_adapter.SelectCommand = sql_command
        sql_data_adapter.Fill(sql_data_set)

        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' The literature counterpart of the range_features index list, with the same dt_list_filters
    ''' rules. filter_column must name real columns of range_literature or documents, not lit_pdf_*
    ''' aliases, and order_string must be a full clause such as "ORDER BY
    ''' range_literature.display_order ASC".
    ''' </summary>
    Public Shared Function get_all_index_items_range_literature_items_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        Dim sql_text As New StringBuilder
        sql_text.Append("SELECT ")
        sql_text.Append("range_literature.*, ")
        sql_text.Append("documents.title AS lit_pdf_title, ")
        sql_text.Append("documents.pdf_original_filename AS lit_pdf_original_filename, ")
        sql_text.Append("documents.pdf_file_size AS lit_pdf_file_size, ")
        sql_text.Append("documents.pdf_file_date AS lit_pdf_file_date ")
        sql_text.Append("FROM range_literature ")
        sql_text.Append("LEFT JOIN documents on documents.id=range_literature.literature_id ")
        sql_text.Append("WHERE range_literature.active >= 0")

        If Not IsNothing(dt_list_filters) Then
            ' A nonzero row count counts as True; an empty filter table leaves only the active
            ' test.
            If dt_list_filters.Rows.Count Then
                sql_text.Append(" AND")
                Dim row_counter As Integer = 0
                For Each filter_row As DataRow In dt_list_filters.Rows
                    row_counter += 1
                    ' Numeric values are bound as Int16 (rounded by CInt) and all others as
                    ' VarChar, keyed by each row's instructor_id.
                    If IsNumeric(filter_row("filter_value").ToString) Then
                        sql_command.Parameters.Add("@filter_value_" & filter_row("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(filter_row("filter_value").ToString)
                    Else
                        sql_command.Parameters.Add("@filter_value_" & filter_row("instructor_id").ToString, MySqlDbType.VarChar).Value = filter_row("filter_value").ToString
                    End If
                    If row_counter > 1 Then
                        sql_text.Append(" AND")
                    End If
                    sql_text.Append(" " & filter_row("filter_column").ToString & " = @filter_value_" & filter_row("instructor_id").ToString)
                Next
            End If
        End If

        sql_text.Append(" " & order_string)
        sql_command.CommandText = sql_text.ToString

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = sql_command

        Dim data_set As New DataSet
        data_adapter.Fill(data_set)

        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Same rule as get_expired_unused_range_feature_record, applied to range_literature: one row
    ''' with active = -1 whose lock is more than an hour old, with no fixed choice when several rows
    ''' match.
    ''' </summary>
    Public Shared Function get_expired_unused_range_literature_item_record() As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        ' The cutoff is one hour before the web server's local time, with the sub-second part
        ' dropped.
        sql_command.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
        With sql_command
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("range_literature.*, ")
            sql_string.Append("documents.title AS lit_pdf_title, ")
            sql_string.Append("documents.pdf_original_filename AS lit_pdf_original_filename, ")
            sql_string.Append("documents.pdf_file_size AS lit_pdf_file_size, ")
            sql_string.Append("documents.pdf_file_date AS lit_pdf_file_date ")
            sql_string.Append("FROM range_literature ")
            sql_string.Append("LEFT JOIN documents on documents.id=range_literature.literature_id ")
            sql_string.Append("WHERE range_literature.active =-1 AND range_literature.lock_timestamp < @target_timestamp LIMIT 1")
            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = sql_command

        Dim data_set As New DataSet
        data_adapter.Fill(data_set)

        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function
#End Region

#Region "range_product_images"
    ''' <summary>
    ''' Fetches one range_product_images row by id, with its range and collection names joined in
    ''' the same way as for range_features. No active or public test is made, so the row is returned
    ''' in any state, and the table is empty for an unknown id.
    ''' </summary>
    Public Shared Function get_range_product_image_by_id(ByVal range_product_image_id As Integer) As DataTable
        Using db_connection As MySqlConnection = OpenDbConnection()

        Dim sql_command As New MySqlCommand
        sql_command.Connection = db_connection

        With sql_command
            .Parameters.Add("@id", MySqlDbType.Int16).Value = range_product_image_id
            Dim sql_string As New StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("range_product_images.*, ")
            sql_string.Append("ranges.range_name AS range_name, ")
            sql_string.Append("collections.collection_name AS collection_name ")
            sql_string.Append(" FROM range_product_images ")
            sql_string.Append("LEFT JOIN ranges on range_product_images.range_id=ranges.id ")
            ' If the image's range row is missing, the subquery gives NULL, so both range_name and
            ' collection_name come back NULL.
            sql_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=range_product_images.range_id) ")
            sql_string.Append("WHERE range_product_images.id=@id ORDER BY collection_name ASC, range_name ASC, range_product_images.name ASC ")
            .CommandText = sql_string.ToString
        End With

        Dim data_adapter As New MySqlDataAdapter
        data_adapter.SelectCommand = sql_command

        Dim data_set As New DataSet
        data_adapter.Fill(data_set)

        db_connection.Close()
        db_connection.Dispose()
        Return data_set.Tables(0)
        End Using
    End Function

#End Region

#End Region

End Class
