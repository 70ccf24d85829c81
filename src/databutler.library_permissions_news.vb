Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Text

Partial Public Class databutler

#Region "library_permission"

    Public Shared Function get_library_permissions_by_collection_id_csv(overide_collection_id_csv As String, Optional data_active_state As Integer = 0, Optional data_public_state As Integer = 0) As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        thisCommand.Connection = thisDb
        With thisCommand
            Dim build_collection_id As New System.Text.StringBuilder
            build_collection_id.Append(" AND (")
            ' Splitting on commas means an empty string, or an empty entry as in "3,,7", still
            ' yields a parameter whose value is an empty string.
            Dim collection_ids() As String = overide_collection_id_csv.Split(","c)
            For i As Integer = 0 To collection_ids.Length - 1
                If i > 0 Then build_collection_id.Append(" OR")
                build_collection_id.Append(" library_permissions.collection_id=@collection_id_" & i)
                ' Each value is trimmed, so spaces after the commas do not reach the comparison.
                .Parameters.Add("@collection_id_" & i, MySqlDbType.VarChar).Value = collection_ids(i).Trim
            Next
            ' The closing parenthesis carries a trailing space so the ORDER BY appended after it
            ' stays a separate word.
            build_collection_id.Append(") ")

            Dim query As New System.Text.StringBuilder

            ' The flag pairs pick the filter. 0/0 keeps rows whose active is 0 or above on both
            ' tables, so rows at -1 are left out. 1/0 requires active=1 on both. 1/1 also requires
            ' collections.public_item=1. The join is a LEFT JOIN, but the WHERE tests on
            ' collections columns drop permissions with no matching collection, because a
            ' comparison with NULL is never true.
            If data_active_state = 0 And data_public_state = 0 Then
                'fetch regardless of active state or public_item state
                query.Append("SELECT ")
                query.Append("library_permissions.*, ")
                query.Append("collections.collection_name AS collection_name ")
                query.Append("FROM library_permissions ")
                query.Append("LEFT JOIN collections ON collections.id = library_permissions.collection_id ")
                query.Append("WHERE library_permissions.active >= 0 AND collections.active >=0 ")
                ' The id clause starts with AND, so it has to follow the WHERE conditions.
                query.Append(build_collection_id.ToString)
                query.Append("ORDER BY collection_name ASC")

            ElseIf data_active_state = 1 And data_public_state = 0 Then
                'fetch items that are active
                query.Append("SELECT ")
                query.Append("library_permissions.*, ")
                query.Append("collections.collection_name AS collection_name ")
                query.Append("FROM library_permissions ")
                query.Append("LEFT JOIN collections ON collections.id = library_permissions.collection_id ")
                query.Append("WHERE library_permissions.active=1 AND collections.active=1 ")
                query.Append(build_collection_id.ToString)
                query.Append("ORDER BY collection_name ASC")

            ElseIf data_active_state = 1 And data_public_state = 1 Then
                'fetch items that are active and public
                query.Append("SELECT ")
                query.Append("library_permissions.*, ")
                query.Append("collections.collection_name AS collection_name ")
                query.Append("FROM library_permissions ")
                query.Append("LEFT JOIN collections ON collections.id = library_permissions.collection_id ")
                query.Append("WHERE library_permissions.active=1 AND collections.active=1 AND collections.public_item=1 ")
                query.Append(build_collection_id.ToString)
                query.Append("ORDER BY collection_name ASC")

            End If

            .CommandText = query.ToString
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        ' Fill puts the result into the DataSet's first table, which is returned. When nothing
        ' matches, the table is empty but still has its columns.
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            ' The Finally block closes and disposes the connection whether the query succeeded or
            ' threw, so each call opens and releases its own connection.
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the distinct product family ids reached through the collections that a retailer
    ''' holds permissions on. Permissions join product_family_collections by collection_id, and the
    ''' IN subquery keeps only collections that meet the active and public flags. Because that test
    ''' is in the WHERE clause, it also drops permissions that have no family mapping.
    ''' </summary>
    Public Shared Function get_unique_product_families_by_library_permissions_retailer_id_dt(ByVal retailer_id As Integer, Optional data_active_state As Integer = 0, Optional data_public_state As Integer = 0) As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        thisCommand.Connection = thisDb
        With thisCommand
            ' The retailer parameter is bound up front, and the retailer clause appended after the
            ' flag branch refers to it.
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = retailer_id

            Dim query As New System.Text.StringBuilder

            query.Append("SELECT library_permissions.collection_id, product_family_collections.product_family_id AS product_family_id FROM library_permissions ")
            query.Append("LEFT JOIN product_family_collections ON product_family_collections.collection_id = library_permissions.collection_id ")

            ' The WHERE keyword comes from whichever branch runs. The retailer clause below then
            ' continues it with AND.
            If data_active_state = 0 And data_public_state = 0 Then
                'fetch regardless of active state or public_item state
                query.Append("WHERE library_permissions.active >=0 AND product_family_collections.collection_id IN (SELECT collections.id FROM collections WHERE collections.active >=0) ")
            ElseIf data_active_state = 1 And data_public_state = 0 Then
                'fetch items that are active
                query.Append("WHERE library_permissions.active=1 AND product_family_collections.collection_id IN (SELECT collections.id FROM collections WHERE collections.active=1) ")
            ElseIf data_active_state = 1 And data_public_state = 1 Then
                'fetch items that are active and public
                query.Append("WHERE library_permissions.active=1 AND product_family_collections.collection_id IN (SELECT collections.id FROM collections WHERE collections.active=1 AND collections.public_item=1) ")
            End If

            query.Append("AND library_permissions.retailer_id=@retailer_id ")
            ' Grouping by family collapses a family reachable through several collections into one
            ' row. For example, two permitted collections that both map to family 12 give a single
            ' row for 12.
            query.Append("GROUP BY product_family_id ")
            query.Append("ORDER BY product_family_id ASC")

            .CommandText = query.ToString
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one permission row by primary key. The DELETE runs through the adapter's Fill, which
    ''' executes the command. No result set comes back, so the DataSet stays empty and is discarded.
    ''' An id that matches nothing deletes nothing and raises no error.
    ''' </summary>
    Public Shared Sub delete_library_permission(ByVal library_permission_id As Integer)
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        thisCommand.Connection = thisDb
        With thisCommand
            .Parameters.Add("@id", MySqlDbType.Int16).Value = library_permission_id
            .CommandText = "DELETE FROM library_permissions WHERE id=@id"
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Removes every permission row tied to the given collection, whatever retailer it belongs to.
    ''' </summary>
    Public Shared Sub delete_permissions_by_collection_id(ByVal target_collection_id As Integer)
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        thisCommand.Connection = thisDb
        With thisCommand
            .Parameters.Add("@target_collection_id", MySqlDbType.Int16).Value = target_collection_id
            .CommandText = "DELETE FROM library_permissions WHERE collection_id=@target_collection_id"
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns permission rows with collection names, leaving out rows whose active is -1. The list
    ''' can be narrowed by equality filters taken from a DataTable, and it ends with a sort clause
    ''' supplied by the caller.
    ''' </summary>
    Public Shared Function get_all_index_items_library_permissions_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        With thisCommand
            .Connection = thisDb
            Dim query As New System.Text.StringBuilder
            query.Append("SELECT ")
            query.Append("library_permissions.*, ")
            query.Append("collections.collection_name AS collection_name ")
            query.Append("FROM library_permissions ")
            query.Append("LEFT JOIN collections ON collections.id = library_permissions.collection_id ")
            ' No trailing space here. The filter part and the order part each add their own
            ' leading space.
            query.Append("WHERE library_permissions.active >= 0")

            'add on any filters if they've been supplied
            If IsNothing(dt_list_filters) = False Then
                If dt_list_filters.Rows.Count <> 0 Then
                    ' This AND joins the first filter to the base condition, and every later row
                    ' adds its own AND. Two rows therefore give "... >= 0 AND col_a =
                    ' @filter_value_5 AND col_b = @filter_value_7".
                    query.Append(" AND")
                    Dim number_of_records As Integer = 0
                    For Each filter_row As DataRow In dt_list_filters.Rows
                        number_of_records = number_of_records + 1
                        ' IsNumeric decides how the value is bound. "12" goes in as an integer,
                        ' and "abc" goes in as text. CInt rounds fractions, so "3.6" is bound as
                        ' 4.
                        If IsNumeric(filter_row.Item("filter_value").ToString) Then
                            ' The placeholder name takes its suffix from the row's instructor_id
                            ' column. Each filter row therefore needs a distinct value there to
                            ' keep the parameter names unique.
                            thisCommand.Parameters.Add("@filter_value_" & filter_row.Item("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(filter_row.Item("filter_value").ToString)
                        Else
                            thisCommand.Parameters.Add("@filter_value_" & filter_row.Item("instructor_id").ToString, MySqlDbType.VarChar).Value = filter_row.Item("filter_value").ToString
                        End If
                        If number_of_records > 1 Then query.Append(" AND")

                        ' Only the value is parameterised; filter_column goes into the SQL text as
                        ' written. Both tables have an active column, so filtering on it needs the
                        ' table prefix, as in library_permissions.active, or MySQL rejects the
                        ' column as ambiguous.
                        query.Append(" " & filter_row.Item("filter_column").ToString & " = @filter_value_" & filter_row.Item("instructor_id").ToString)
                    Next
                End If
            End If

            ' order_string is added after a space exactly as given. Pass an empty string for no
            ' ordering, or a complete clause such as "ORDER BY collection_name ASC".
            query.Append(" " & order_string)
            .CommandText = query.ToString
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds at most one permission row whose active is -1 and whose lock_timestamp is more than an
    ''' hour old. It returns an empty table when there is none.
    ''' </summary>
    Public Shared Function get_expired_unused_library_permission_record() As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        thisCommand.Connection = thisDb
        With thisCommand
            ' The cutoff is now minus one hour, formatted to whole seconds and parsed back, which
            ' drops fractions of a second. A current time of 14:30:15.7 gives a cutoff of
            ' 13:30:15.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))

            Dim query As New System.Text.StringBuilder
            query.Append("SELECT ")
            query.Append("library_permissions.*, ")
            query.Append("collections.collection_name AS collection_name ")
            query.Append("FROM library_permissions ")
            query.Append("LEFT JOIN collections ON collections.id = library_permissions.collection_id ")
            ' Rows with a NULL lock_timestamp never match, since comparing NULL with the cutoff is
            ' not true. LIMIT 1 means repeated calls are needed to work through several such rows.
            query.Append("WHERE library_permissions.active =-1 AND library_permissions.lock_timestamp < @target_timestamp LIMIT 1")

            .CommandText = query.ToString
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function

#End Region

#Region "news"

    ''' <summary>
    ''' Returns the news row with the given id, or an empty table when no row has that id.
    ''' </summary>
    Public Shared Function get_news_by_id(ByVal news_id As Integer) As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        thisCommand.Connection = thisDb
        With thisCommand
            .Parameters.Add("@id", MySqlDbType.Int16).Value = news_id
            .CommandText = "SELECT news.* FROM news WHERE news.id = @id"
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' A news object whose ID is 0 is inserted and the new id is returned. Any other ID updates the
    ''' existing row.
    ''' </summary>
    Public Shared Function save_news(ByRef this_news As news) As Integer
        If this_news.ID = 0 Then
            'add
            Return add_news(this_news)
        Else
            'update
            update_news(this_news)
            ' The update path returns the id it was given. add_news only returns the new id and
            ' does not write it back into this_news.
            Return this_news.ID
        End If
    End Function
    ''' <summary>
    ''' Inserts a news row from the object's fields and returns the id MySQL assigned, or 0 if that
    ''' id could not be read.
    ''' </summary>
    Private Shared Function add_news(ByRef this_news As news) As Integer
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        thisCommand.Connection = thisDb
        With thisCommand
            .Parameters.Add("@redundant_record", MySqlDbType.Int16).Value = this_news.redundant_record
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_news.active
            .Parameters.Add("@display_on_sydavia_site", MySqlDbType.Int16).Value = this_news.display_on_sydavia_site
            .Parameters.Add("@display_on_oblavik_site", MySqlDbType.Int16).Value = this_news.display_on_oblavik_site
            .Parameters.Add("@headline", MySqlDbType.VarChar).Value = this_news.headline
            .Parameters.Add("@introduction", MySqlDbType.Text).Value = this_news.introduction
            .Parameters.Add("@story", MySqlDbType.Text).Value = this_news.story
            .Parameters.Add("@quote", MySqlDbType.Text).Value = this_news.quote
            .Parameters.Add("@quote_name", MySqlDbType.VarChar).Value = this_news.quote_name
            ' A publish date that IsDate rejects, including an empty value, is stored as NULL. A
            ' valid one is cut to its date part, so any time of day is dropped.
            If IsDate(this_news.publish_date) = True Then
                .Parameters.Add("@publish_date", MySqlDbType.Date).Value = CDate(this_news.publish_date).ToString("yyyy-MM-dd")
            Else
                .Parameters.Add("@publish_date", MySqlDbType.Date).Value = System.DBNull.Value
            End If
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_news.retailer_id
            If IsDate(this_news.lock_timestamp) = True Then
                ' The insert passes lock_timestamp as held, while the update path reformats it to
                ' whole seconds first.
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_news.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = System.DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_news.lock_user_id


            ' The column list and the values list pair up by position, so a column added to one
            ' must be added at the same place in the other.
            .CommandText = "INSERT INTO news (" &
                "redundant_record, " &
                "active, " &
                "display_on_sydavia_site, " &
                "display_on_oblavik_site, " &
                "headline, " &
                "introduction, " &
                "story, " &
                "quote, " &
                "quote_name, " &
                "publish_date, " &
                "retailer_id, " &
                "lock_timestamp, " &
                "lock_user_id" &
                ") " & "values (" &
                "@redundant_record, " &
                "@active, " &
                "@display_on_sydavia_site, " &
                "@display_on_oblavik_site, " &
                "@headline, " &
                "@introduction, " &
                "@story, " &
                "@quote, " &
                "@quote_name, " &
                "@publish_date, " &
                "@retailer_id, " &
                "@lock_timestamp, " &
                "@lock_user_id" &
                ")"

            ' The insert has to run before the id query, and on this same connection.
            .ExecuteNonQuery()
        End With

        ' LAST_INSERT_ID is tracked per connection in MySQL. It must therefore be read on thisDb
        ' before the Finally block closes it, because a fresh connection would not report this
        ' insert's id.
        Dim lastID As New MySqlCommand
        With lastID
            .Connection = thisDb
            .CommandText = "SELECT LAST_INSERT_ID()"
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = lastID
        thisAdapter.Fill(thisData)
        Dim lastInsertID As Integer = 0
        ' lastInsertID stays 0 unless the query returns exactly one row.
        If thisData.Tables(0).Rows.Count = 1 Then
            ' The result column has no alias, so it is looked up by the expression text itself.
            lastInsertID = thisData.Tables(0).Rows(0).Item("LAST_INSERT_ID()")
        End If
        Return lastInsertID
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every stored column of the news row matching this_news.ID. If no row has that id,
    ''' nothing changes and no error is raised.
    ''' </summary>
    Private Shared Sub update_news(ByRef this_news As news)
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        thisCommand.Connection = thisDb
        With thisCommand
            .Parameters.Add("@redundant_record", MySqlDbType.Int16).Value = this_news.redundant_record
            ' The id is used only in the WHERE clause and is never changed by the update.
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_news.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_news.active
            .Parameters.Add("@display_on_sydavia_site", MySqlDbType.Int16).Value = this_news.display_on_sydavia_site
            .Parameters.Add("@display_on_oblavik_site", MySqlDbType.Int16).Value = this_news.display_on_oblavik_site
            .Parameters.Add("@headline", MySqlDbType.VarChar).Value = this_news.headline
            .Parameters.Add("@introduction", MySqlDbType.Text).Value = this_news.introduction
            .Parameters.Add("@story", MySqlDbType.Text).Value = this_news.story
            .Parameters.Add("@quote", MySqlDbType.Text).Value = this_news.quote
            .Parameters.Add("@quote_name", MySqlDbType.VarChar).Value = this_news.quote_name
            If IsDate(this_news.publish_date) = True Then
                .Parameters.Add("@publish_date", MySqlDbType.Date).Value = CDate(this_news.publish_date).ToString("yyyy-MM-dd")
            Else
                .Parameters.Add("@publish_date", MySqlDbType.Date).Value = System.DBNull.Value
            End If
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_news.retailer_id
            If IsDate(this_news.lock_timestamp) = True Then
                ' The lock time is formatted to whole seconds before binding, so fractions of a
                ' second are not stored.
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = CDate(this_news.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = System.DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_news.lock_user_id

            ' Every column is assigned. Fields left at their defaults on the object overwrite the
            ' stored values, so callers should pass a fully loaded record.
            .CommandText = "UPDATE news SET " &
                "redundant_record=@redundant_record, " &
                "active=@active, " &
                "display_on_sydavia_site=@display_on_sydavia_site, " &
                "display_on_oblavik_site=@display_on_oblavik_site, " &
                "headline=@headline, " &
                "introduction=@introduction, " &
                "story=@story, " &
                "quote=@quote, " &
                "quote_name=@quote_name, " &
                "publish_date=@publish_date, " &
                "retailer_id=@retailer_id, " &
                "lock_timestamp=@lock_timestamp, " &
                "lock_user_id=@lock_user_id " &
                "WHERE id=@id"
            ' ExecuteNonQuery runs the update directly, with no result set to read.
            .ExecuteNonQuery()
        End With
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns all news except rows whose active is -1, newest publish date first. MySQL sorts NULL
    ''' lowest, so rows without a publish date come last in descending order.
    ''' </summary>
    Public Shared Function get_all_index_items_news_collection() As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        thisCommand.Connection = thisDb
        With thisCommand
            .CommandText = "SELECT news.* FROM news WHERE news.active >=0 ORDER BY news.publish_date DESC"
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active news flagged for display on the sydavia site, newest first, with an optional
    ''' filter on the redundant flag.
    ''' </summary>
    Public Shared Function get_all_active_news_by_date_DESC(ByVal redundant_record_status As Integer) As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        With thisCommand
            .Connection = thisDb

            Dim query As New System.Text.StringBuilder

            query.Append("SELECT news.* FROM news WHERE ")
            ' Status 0 keeps only non-redundant records and 1 keeps only redundant ones. Any other
            ' value adds no condition, so both kinds are returned. Each case ends with "AND " so
            ' the fixed conditions can follow.
            Select Case redundant_record_status
                Case 0
                    'fetch only non redundant records
                    query.Append("news.redundant_record = 0 AND ")
                Case 1
                    'fetch only redundant records
                    query.Append("news.redundant_record = 1 AND ")
            End Select
            query.Append("news.active=1 AND news.display_on_sydavia_site=1 ORDER BY news.publish_date DESC")
            .CommandText = query.ToString
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same selection as the all-retailers version, further limited to news belonging to one
    ''' retailer.
    ''' </summary>
    Public Shared Function get_active_news_by_retailer_id_date_DESC(ByVal target_retailer_id As Integer, ByVal redundant_record_status As Integer) As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        With thisCommand
            .Connection = thisDb
            .Parameters.Add("@target_retailer_id", MySqlDbType.Int16).Value = target_retailer_id
            Dim query As New System.Text.StringBuilder

            query.Append("SELECT news.* FROM news WHERE ")
            Select Case redundant_record_status
                Case 0
                    'fetch only non redundant records
                    query.Append("news.redundant_record = 0 AND ")
                Case 1
                    'fetch only redundant records
                    query.Append("news.redundant_record = 1 AND ")
            End Select
            query.Append("news.active=1 AND news.display_on_sydavia_site=1 AND news.retailer_id=@target_retailer_id ORDER BY news.publish_date DESC")
            .CommandText = query.ToString
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns news linked through news_products to any product in the given range. Here the only
    ''' filter is the redundant one, with no active or site flags, and the result has no ordering.
    ''' </summary>
    Public Shared Function get_news_by_associated_products_in_range(ByVal range_id As Integer, ByVal redundant_record_status As Integer) As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        With thisCommand
            .Connection = thisDb
            .Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = range_id

            Dim query As New System.Text.StringBuilder
            query.Append("SELECT news.* FROM news WHERE ")
            Select Case redundant_record_status
                Case 0
                    'fetch only non redundant records
                    query.Append("news.redundant_record = 0 AND ")
                Case 1
                    'fetch only redundant records
                    query.Append("news.redundant_record = 1 AND ")
            End Select
            ' The nested IN subqueries go from the range to its product ids, then from those
            ' products to the ids of news items that reference them.
            query.Append("news.id IN ")
            query.Append("(SELECT news_products.news_id FROM news_products WHERE news_products.product_id IN ")
            query.Append("(SELECT products.id FROM products WHERE products.range_id=@target_range_id)")
            query.Append(")")
            ' The IN test already returns each news row once, and grouping by news.id keeps the
            ' result at one row per item.
            query.Append("GROUP BY news.id")

            .CommandText = query.ToString
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    Public Shared Function get_news_by_associated_products_id_csv(ByVal product_id_csv As String, ByVal redundant_record_status As Integer) As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        With thisCommand
            .Connection = thisDb

            Dim query As New System.Text.StringBuilder

            Dim build_product_id As New System.Text.StringBuilder
            Dim product_ids() As String = product_id_csv.Split(","c)
            For i As Integer = 0 To product_ids.Length - 1
                If i > 0 Then build_product_id.Append(" OR ")
                build_product_id.Append("news_products.product_id = @product_id_" & i)
                ' The ids are bound as trimmed strings, and MySQL converts them when comparing
                ' with product_id. An empty entry gives an empty-string parameter.
                .Parameters.Add("@product_id_" & i, MySqlDbType.VarChar).Value = product_ids(i).Trim
            Next

            query.Append("SELECT news.* FROM news WHERE ")
            Select Case redundant_record_status
                Case 0
                    'fetch only non redundant records
                    query.Append("news.redundant_record = 0 AND ")
                Case 1
                    'fetch only redundant records
                    query.Append("news.redundant_record = 1 AND ")
            End Select
            query.Append("news.id IN ")
            query.Append("(SELECT news_products.news_id FROM news_products WHERE ")
            query.Append(build_product_id.ToString)
            query.Append(")")
            query.Append("GROUP BY news.id")

            .CommandText = query.ToString
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every non-redundant news row for one retailer, whatever its active or site flags, in
    ''' no set order.
    ''' </summary>
    Public Shared Function get_all_non_redundant_news_by_retailer_id(ByVal target_retailer_ID As Integer) As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        thisCommand.Connection = thisDb
        With thisCommand
            .Parameters.Add("@target_retailer_id", MySqlDbType.Int16).Value = target_retailer_ID
            Dim query As New System.Text.StringBuilder
            query.Append("SELECT news.* FROM news WHERE ")
            query.Append("news.redundant_record=0 AND ")
            query.Append("news.retailer_id=@target_retailer_id")
            .CommandText = query.ToString
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns news rows whose active is 0 or above, narrowed by optional equality filters and
    ''' ended by the caller's sort clause. The filters follow the same rules as the permission
    ''' index: an AND before each filter, integer or text binding chosen by IsNumeric, and
    ''' placeholder names keyed on instructor_id.
    ''' </summary>
    Public Shared Function get_all_index_items_news_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        With thisCommand
            .Connection = thisDb
            Dim query As New System.Text.StringBuilder
            query.Append("SELECT news.* FROM news WHERE news.active >=0")
            'add on any filters if they've been supplied
            If IsNothing(dt_list_filters) = False Then
                If dt_list_filters.Rows.Count <> 0 Then
                    query.Append(" AND")
                    Dim number_of_records As Integer = 0
                    For Each filter_row As DataRow In dt_list_filters.Rows
                        number_of_records = number_of_records + 1
                        If IsNumeric(filter_row.Item("filter_value").ToString) Then
                            thisCommand.Parameters.Add("@filter_value_" & filter_row.Item("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(filter_row.Item("filter_value").ToString)
                        Else
                            thisCommand.Parameters.Add("@filter_value_" & filter_row.Item("instructor_id").ToString, MySqlDbType.VarChar).Value = filter_row.Item("filter_value").ToString
                        End If
                        If number_of_records > 1 Then query.Append(" AND")

                        ' Only the news table is in this query, so unprefixed column names cannot
                        ' be ambiguous here.
                        query.Append(" " & filter_row.Item("filter_column").ToString & " = @filter_value_" & filter_row.Item("instructor_id").ToString)
                    Next
                End If
            End If


            ' As in the permission index, order_string is used verbatim and must be empty or a
            ' complete ORDER BY clause.
            query.Append(" " & order_string)
            .CommandText = query.ToString
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds at most one news row whose active is -1 and whose lock is more than an hour old, using
    ''' the same cutoff as the permission version. Rows with a NULL lock_timestamp never match.
    ''' </summary>
    Public Shared Function get_expired_unused_news_record() As DataTable
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        thisCommand.Connection = thisDb
        With thisCommand
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            .CommandText = "SELECT news.* FROM news WHERE news.active =-1 AND news.lock_timestamp < @target_timestamp LIMIT 1"
        End With
        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        thisAdapter.Fill(thisData)
        Return thisData.Tables(0)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Releases news edit locks held by one user by resetting lock_user_id to 0 and lock_timestamp
    ''' to NULL.
    ''' </summary>
    Public Shared Sub news_unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        Dim thisDb As MySqlConnection = OpenDbConnection()
        Try
        Dim thisCommand As New MySqlCommand
        With thisCommand
            .Connection = thisDb
            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id
            ' When a timestamp string is given, only locks taken before it are released. CDate
            ' throws on a string it cannot parse, before any update runs.
            If IsNothing(target_lock_timestamp) = False Then
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE news SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                ' When no timestamp is given, every lock held by the user is released, however
                ' recent it is.
                .CommandText = "UPDATE news SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If

        End With

        Dim thisData As New DataSet
        Dim thisAdapter As New MySqlDataAdapter
        thisAdapter.SelectCommand = thisCommand
        ' Fill executes the UPDATE. No rows come back, so the DataSet is discarded.
        thisAdapter.Fill(thisData)
        Finally
            thisDb.Close()
            thisDb.Dispose()
        End Try
    End Sub
#End Region

End Class
