' Static MySQL data-access helpers for documents, document categories and types, training dates,
' training reservations and teaser responses. Each method opens its own connection through
' OpenDbConnection and binds inputs as command parameters. Read methods fill a DataSet through a
' MySqlDataAdapter and return its first table, so callers get disconnected rows after the
' connection is closed. The save_* entry points pick insert or update from whether the object's ID
' is zero, and the insert path reads LAST_INSERT_ID() back on the same connection before closing
' it. The documents table is filtered on its active column in several ways: equal to 1 for public
' lists, at least 0 for index lists, and equal to -1 together with lock_timestamp for the
' expired-record lookup.
Imports MySql.Data.MySqlClient.MySqlConnection
Imports MySql.Data.MySqlClient.MySqlCommand
Imports MySql.Data.MySqlClient.MySqlDataReader
Imports MySql.Data.MySqlClient.MySqlParameter
Partial Public Class databutler

    'Documents--------------------------------------------------------------------------------------------------------

    Public Shared Function get_active_unique_document_categories_by_pf_and_document_type(ByVal target_product_family_id As Integer, ByVal target_document_type As Integer) As DataTable
        'get product family document categories
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        With dbcmd
            ' Both filters are bound as parameters, so the ids never become part of the SQL text;
            ' the same pattern is used by every parameterised query below.
            .Parameters.Add("@target_product_family_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = target_product_family_id
            .Parameters.Add("@target_document_type", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = target_document_type
            Dim sql As New System.Text.StringBuilder
            sql.Append("SELECT product_families.name as product_family_name, document_types.name as document_type_name, document_categories.name as document_category_name, documents.*  ")
            sql.Append("FROM documents ")
            sql.Append("LEFT JOIN product_families ON product_families.id=documents.product_family_id ")
            sql.Append("LEFT JOIN document_types ON document_types.id=documents.document_type ")
            sql.Append("LEFT JOIN document_categories ON document_categories.id=documents.document_category ")
            sql.Append("WHERE ")
            sql.Append("documents.active=1 AND documents.product_family_id=@target_product_family_id AND documents.document_type=@target_document_type ")
            ' Grouping on the category collapses the result to one row per category; for example,
            ' active documents in categories 4, 4 and 7 give two rows. The documents.* columns on
            ' each row come from one document of its group, chosen by the server.
            sql.Append("GROUP BY documents.document_category ")
            ' Sorting uses the joined category name; a document whose category id has no matching
            ' row gets a NULL name from the LEFT JOIN, and MySQL puts NULLs first in ascending
            ' order.
            sql.Append("ORDER BY document_category_name ASC")
            .CommandText = sql.ToString
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = dbcmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        ' Fill creates the table even when no row matches, so Tables(0) exists and an empty result
        ' comes back as a table with columns but no rows.
        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns every active document in display_order; the LEFT JOIN keeps documents whose product
    ''' family row is missing, with product_family_name set to NULL.
    ''' </summary>
    Public Shared Function get_all_active_documents_by_display_order() As DataTable
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        With dbcmd
            Dim sql As New System.Text.StringBuilder
            sql.Append("SELECT documents.*, product_families.name as product_family_name FROM documents LEFT JOIN product_families ON product_families.id=documents.product_family_id WHERE ")
            sql.Append("documents.active=1 ORDER BY documents.display_order ASC")
            .CommandText = sql.ToString
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = dbcmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    Public Shared Function get_all_active_documents_by_product_family_csv(ByVal product_family_id_csv As String, target_sydavia_premium As Integer)
        Dim dt_result As New DataTable
        ' A blank or whitespace-only list returns an empty DataTable with no columns and opens no
        ' connection. Trim is called directly, so the argument must not be Nothing.
        If (product_family_id_csv.Trim().Length = 0) Then Return dt_result
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        With dbcmd
            Dim sql_where As New System.Text.StringBuilder
            ' Each comma-separated id gets its own numbered parameter; for example "3, 5" builds
            ' "documents.product_family_id = @product_family_id_0 OR documents.product_family_id =
            ' @product_family_id_1" with the trimmed values "3" and "5".
            Dim product_family_ids() As String = Split(product_family_id_csv, ",")
            For i As Integer = 0 To product_family_ids.Length - 1
                If i > 0 Then sql_where.Append(" OR ")
                sql_where.Append("documents.product_family_id = @product_family_id_" & i)
                .Parameters.Add("@product_family_id_" & i, MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = product_family_ids(i).Trim()
            Next
            Dim sql As New System.Text.StringBuilder
            sql.Append("SELECT documents.*, product_families.name as product_family_name FROM documents LEFT JOIN product_families ON product_families.id=documents.product_family_id ")
            ' The parentheses keep the OR chain together, so the following "AND
            ' documents.active=1" applies to every id and not only to the last one.
            sql.Append("WHERE (" & sql_where.ToString & ") ")
            sql.Append("AND documents.active=1 ")

            ' if premium toggle is off...doo the thing
            Select Case target_sydavia_premium
                ' Only 0 adds the premium exclusion; any other value leaves premium and
                ' non-premium documents both in the result.
                Case 0
                    sql.Append("AND documents.sydavia_premium=0 ")
            End Select
            sql.Append("ORDER BY documents.display_order ASC")
            .CommandText = sql.ToString
        End With

        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = dbcmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Resolves a range to its collections, the collections to their product families, and returns
    ''' the documents of those families. No active filter or ordering is applied. The return type is
    ''' not declared, so callers receive it as Object.
    ''' </summary>
    Public Shared Function get_documents_by_range_id(ByVal target_range_id As Integer)
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        With dbcmd
            .Parameters.Add("@target_range_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = target_range_id
            Dim sql As New System.Text.StringBuilder
            sql.Append("SELECT documents.* FROM documents WHERE documents.product_family_id IN ")
            sql.Append("(")
            ' The inner GROUP BY clauses only remove repeated ids; IN already matches each
            ' document once whatever the number of duplicates in the list.
            sql.Append("SELECT product_family_collections.product_family_id FROM product_family_collections WHERE product_family_collections.collection_id IN")
            sql.Append("(SELECT ranges.collection_id FROM ranges WHERE ranges.id=@target_range_id GROUP BY ranges.collection_id)	")
            sql.Append("GROUP BY product_family_collections.product_family_id ")
            sql.Append(")")
            .CommandText = sql.ToString
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = dbcmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns active documents of one type that are linked to the range through range_literature,
    ''' whose literature_id column is matched against documents.id, ordered by display_order.
    ''' </summary>
    Public Shared Function get_active_documents_by_document_type_and_related_range_id(ByVal target_document_type_id As Integer, ByVal related_range_id As Integer)
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        With dbcmd
            .Parameters.Add("@target_document_type_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = target_document_type_id
            .Parameters.Add("@related_range_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = related_range_id
            Dim sql As New System.Text.StringBuilder
            sql.Append("SELECT documents.* FROM documents WHERE documents.active=1 AND documents.document_type=@target_document_type_id AND ")
            sql.Append("documents.id IN (SELECT range_literature.literature_id FROM range_literature WHERE range_literature.range_id=@related_range_id) ")
            sql.Append("ORDER BY documents.display_order ASC")
            .CommandText = sql.ToString
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = dbcmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    Public Shared Function get_active_documents_by_site_name(ByVal target_site_name As String)
        ' The site name is used as a column name, which cannot be a parameter, so it must consist
        ' only of letters, digits and underscores. Nothing, an empty string or any other character
        ' returns an empty DataTable without a query.
        If Not System.Text.RegularExpressions.Regex.IsMatch(If(target_site_name, ""), "^[A-Za-z0-9_]+$") Then Return New DataTable
        Dim dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        With dbcmd
            Dim sql As New System.Text.StringBuilder
            ' Selects active rows whose named site column equals 1, ordered by display_order.
            sql.Append("SELECT documents.* FROM documents WHERE documents.active=1 AND documents." & target_site_name & "=1 ORDER BY documents.display_order ASC")
            .CommandText = sql.ToString
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = dbcmd
        ' This method does not use a Using block, so the Finally closes and disposes the
        ' connection even when Fill throws.
        Try
            dap.Fill(ds)
        Finally
            dbc.Close()
            dbc.Dispose()
        End Try
        Return ds.Tables(0)
    End Function


    ''' <summary>
    ''' Removes the row outright rather than changing its active value. An id with no matching row
    ''' deletes nothing, and the affected-row count is not returned.
    ''' </summary>
    Public Shared Sub delete_document(ByVal document_id As Integer)
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim document_dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        document_dbcmd.Connection = dbc
        document_dbcmd.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = document_id
        document_dbcmd.CommandText = "DELETE FROM documents WHERE id=@id"
        document_dbcmd.ExecuteNonQuery()
        dbc.Close()
        dbc.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' order_string is appended to the SQL as written, so it is checked against a pattern first.
    ''' The optional filters table needs filter_column and filter_value columns, and each row adds
    ''' one equality test joined with AND.
    ''' </summary>
    Public Shared Function get_all_index_items_document_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()

        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        With dbcmd
            .Connection = dbc

            ' An identifier is a word made of letters, digits and underscores, optionally followed
            ' by one dot and a second word, such as display_order or documents.display_order.
            Dim identifier_pattern As String = "[A-Za-z0-9_]+(\.[A-Za-z0-9_]+)?"
            ' Accepted clauses are an empty string, an ORDER BY list of identifiers each with
            ' optional ASC or DESC, an optional LIMIT n or LIMIT n, m, or both. For example,
            ' "ORDER BY documents.display_order DESC, id LIMIT 10, 20" matches, while anything
            ' with a semicolon or a function call does not.
            Dim order_pattern As String = "^\s*(ORDER\s+BY\s+" & identifier_pattern & "(\s+(ASC|DESC))?(\s*,\s*" & identifier_pattern & "(\s+(ASC|DESC))?)*)?(\s*LIMIT\s+\d+(\s*,\s*\d+)?)?\s*$"
            ' IgnoreCase lets "order by" and "limit" match in any case. The connection is closed
            ' before the exception so that the rejection leaves nothing open.
            If Not System.Text.RegularExpressions.Regex.IsMatch(If(order_string, ""), order_pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                dbc.Close()
                dbc.Dispose()
                Throw New ArgumentException("Invalid order clause.", "order_string")
            End If
            Dim sql As New System.Text.StringBuilder
            ' active >= 0 leaves out rows with a negative active value, such as the -1 rows that
            ' get_expired_unused_document_record looks for.
            sql.Append("SELECT documents.* FROM documents WHERE documents.active >=0")
            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count <> 0 Then
                    sql.Append(" AND")
                    Dim i As Integer = 0
                    For Each dr As DataRow In dt_list_filters.Rows
                        i = i + 1
                        Dim filter_column As String = dr("filter_column").ToString
                        ' Filter column names are also concatenated into the SQL, so each one must
                        ' match the identifier pattern on its own, or the whole call is rejected.
                        If Not System.Text.RegularExpressions.Regex.IsMatch(filter_column, "^" & identifier_pattern & "$") Then
                            dbc.Close()
                            dbc.Dispose()
                            Throw New ArgumentException("Invalid filter column.", "dt_list_filters")
                        End If
                        ' Numeric-looking values are bound as Int16 after CInt, which rounds
                        ' halves to even; for example "2.5" is bound as 2. Any other text is bound
                        ' as VarChar.
                        If IsNumeric(dr("filter_value").ToString) = True Then
                            .Parameters.Add("@filter_value_" & i, MySql.Data.MySqlClient.MySqlDbType.Int16).Value = CInt(dr("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & i, MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = dr("filter_value").ToString
                        End If
                        ' i is 1 for the first row, so no AND goes before the first test; the
                        ' leading AND after the active condition was already appended above. For
                        ' two filters the SQL reads "... WHERE documents.active >=0 AND
                        ' product_family_id = @filter_value_1 AND document_type = @filter_value_2"
                        ' followed by the order clause.
                        If i > 1 Then
                            sql.Append(" AND")
                        End If
                        sql.Append(" " & filter_column & " = @filter_value_" & i)
                    Next
                End If
            End If
            ' An empty order string only adds a trailing space, so the rows come back in whatever
            ' order the server returns them.
            sql.Append(" " & order_string)
            .CommandText = sql.ToString
        End With

        Dim ds As New DataSet
        Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter()
        da.SelectCommand = dbcmd
        da.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using

    End Function

    Public Shared Function get_expired_unused_document_record() As DataTable
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        With dbcmd
            ' The cutoff is one hour before the local clock. Formatting it to text and parsing it
            ' back drops fractional seconds; for example, 14:30:05.7 becomes a cutoff of 13:30:05.
            .Parameters.Add("@target_timestamp", MySql.Data.MySqlClient.MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            ' Finds a record with active = -1 whose lock is older than the cutoff. LIMIT 1 returns
            ' at most one row, and without ORDER BY the server decides which one when several
            ' qualify.
            .CommandText = "SELECT documents.* FROM documents WHERE documents.active =-1 AND documents.lock_timestamp < @target_timestamp LIMIT 1"
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = dbcmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Releases the locks held by one user by setting lock_user_id to 0 and lock_timestamp to NULL.
    ''' When a timestamp is given, only locks taken strictly before it are released.
    ''' </summary>
    Public Shared Sub document_unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        With dbcmd
            .Parameters.Add("@target_user_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = target_user_id
            If Not IsNothing(target_lock_timestamp) Then
                ' The optional timestamp string must be parseable by CDate under the current
                ' culture, otherwise the conversion throws before any SQL runs.
                .Parameters.Add("@target_lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE documents SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE documents SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        ' Fill is used to run the UPDATE. No result set comes back, and nothing is read from ds
        ' afterwards.
        dap.SelectCommand = dbcmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the category only if it is active, so an inactive or unknown id gives an empty
    ''' table.
    ''' </summary>
    Public Shared Function get_document_category(ByVal document_category_id As Integer) As DataTable
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        cmd.Connection = dbc
        With cmd
            .Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = document_category_id
            .CommandText = "SELECT * FROM document_categories WHERE document_categories.active=1 AND document_categories.id = @id"
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = cmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    Public Shared Function get_all_index_items_document_category_collection() As DataTable
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()

        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        ' Lists only active categories, ordered alphabetically by name.
        dbcmd.CommandText = "SELECT * FROM document_categories WHERE document_categories.active=1 ORDER BY document_categories.name ASC"

        Dim ds As New DataSet
        Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter()
        da.SelectCommand = dbcmd
        da.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns the document type only if it is active, so an inactive or unknown id gives an empty
    ''' table.
    ''' </summary>
    Public Shared Function get_document_type(ByVal document_type_id As Integer) As DataTable
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        cmd.Connection = dbc
        With cmd
            .Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = document_type_id
            .CommandText = "SELECT * FROM document_types WHERE document_types.active=1 AND document_types.id = @id"
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = cmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    Public Shared Function get_all_index_items_document_type_collection() As DataTable
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()

        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        ' Lists only active document types, ordered alphabetically by name.
        dbcmd.CommandText = "SELECT * FROM document_types WHERE document_types.active=1 ORDER BY document_types.name ASC"

        Dim ds As New DataSet
        Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter()
        da.SelectCommand = dbcmd
        da.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Lists the active document types of the documents linked to a range through range_literature,
    ''' one row per type, ordered by name. Unlike
    ''' get_active_documents_by_document_type_and_related_range_id, the linked documents are not
    ''' filtered on active.
    ''' </summary>
    Public Shared Function get_unique_document_types_by_related_range_id(ByVal related_range_id As Integer) As DataTable
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        With dbcmd
            .Parameters.Add("@related_range_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = related_range_id
            Dim sql As New System.Text.StringBuilder
            sql.Append("SELECT document_types.* FROM document_types WHERE document_types.active=1 AND document_types.id IN ")
            sql.Append("(")
            sql.Append("SELECT documents.document_type FROM documents WHERE documents.id IN")
            sql.Append("(")
            sql.Append("SELECT range_literature.literature_id FROM range_literature WHERE range_literature.range_id=@related_range_id")
            sql.Append(")")
            sql.Append(")")
            sql.Append("GROUP BY document_types.id ")
            sql.Append("ORDER BY document_types.name asc")
            .CommandText = sql.ToString
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = dbcmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    'KM TRAINING DATES------------------------------------------------------------------------------------------------------

    Public Shared Function get_km_training_date(ByVal km_training_date_id As Integer) As DataTable
        ' Looks up a training date by id with no active filter, so any existing row is returned.
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        cmd.Connection = dbc
        With cmd
            .Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = km_training_date_id
            .CommandText = "SELECT * FROM km_training_dates where km_training_dates.id = @id"
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = cmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    Public Shared Function get_all_index_items_km_training_date_collection() As DataTable
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        With dbcmd
            Dim sql As New System.Text.StringBuilder
            ' Returns every training date, earliest training_day_date first.
            sql.Append("SELECT * FROM km_training_dates ORDER BY km_training_dates.training_day_date ASC")
            .CommandText = sql.ToString
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = dbcmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    'KM TRAINING RESERVATION------------------------------------------------------------------------------------------------

    Public Shared Function get_km_training_reservation_by_id(ByVal item_id As Integer) As DataTable
        ' Looks up a reservation by id regardless of its active value.
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        With dbcmd
            .Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = item_id
            .CommandText = "SELECT km_training_reservations.* FROM km_training_reservations WHERE km_training_reservations.id = @id"
        End With
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = dbcmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    Public Shared Function save_km_training_reservation(ByRef this_km_training_reservation As km_training_reservation) As Integer
        ' For an Integer ID, "= Nothing" means the ID equals 0. ID 0 inserts and returns the new
        ' id, and any other ID updates that row and returns the same ID. The insert path does not
        ' write the new id back into the object, so callers must use the return value.
        If this_km_training_reservation.ID = Nothing Then
            Return add_km_training_reservation(this_km_training_reservation)
        Else
            update_km_training_reservation(this_km_training_reservation)
            Return this_km_training_reservation.ID
        End If
    End Function

    ''' <summary>
    ''' Inserts the reservation and returns its new id, or 0 if the id could not be read back.
    ''' </summary>
    Private Shared Function add_km_training_reservation(ByRef this_km_training_reservation As km_training_reservation) As Integer

        Using db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()

        'insert record
        Dim db_command_insert As New MySql.Data.MySqlClient.MySqlCommand
        db_command_insert.Connection = db_connection
        db_command_insert.Parameters.Add("@active", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_km_training_reservation.active
        ' An attend_date that IsDate rejects, including an empty one, is stored as NULL; a valid
        ' one is sent as text in the form yyyy-MM-dd.
        If IsDate(this_km_training_reservation.attend_date) Then
            db_command_insert.Parameters.Add("@attend_date", MySql.Data.MySqlClient.MySqlDbType.Date).Value = CDate(this_km_training_reservation.attend_date).ToString("yyyy-MM-dd")
        Else
            db_command_insert.Parameters.Add("@attend_date", MySql.Data.MySqlClient.MySqlDbType.Date).Value = DBNull.Value
        End If
        db_command_insert.Parameters.Add("@retailer_name", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_km_training_reservation.retailer_name
        db_command_insert.Parameters.Add("@attendee_name_1", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_km_training_reservation.attendee_name_1
        db_command_insert.Parameters.Add("@attendee_name_2", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_km_training_reservation.attendee_name_2
        db_command_insert.Parameters.Add("@attendee_name_3", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_km_training_reservation.attendee_name_3
        db_command_insert.Parameters.Add("@contact_email", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_km_training_reservation.contact_email
        db_command_insert.Parameters.Add("@contact_telephone", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_km_training_reservation.contact_telephone
        ' Valid submission timestamps are sent as yyyy-MM-dd HH:mm:ss text, and invalid ones as
        ' NULL.
        If IsDate(this_km_training_reservation.submission_timestamp) Then
            db_command_insert.Parameters.Add("@submission_timestamp", MySql.Data.MySqlClient.MySqlDbType.Timestamp).Value = CDate(this_km_training_reservation.submission_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            db_command_insert.Parameters.Add("@submission_timestamp", MySql.Data.MySqlClient.MySqlDbType.Timestamp).Value = DBNull.Value
        End If
        If IsDate(this_km_training_reservation.lock_timestamp) Then
            ' Unlike the other dates, a valid lock_timestamp is passed as its original value
            ' without reformatting, and the connector converts it to a DATETIME.
            db_command_insert.Parameters.Add("@lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = this_km_training_reservation.lock_timestamp
        Else
            db_command_insert.Parameters.Add("@lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = DBNull.Value
        End If
        db_command_insert.Parameters.Add("@lock_user_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_km_training_reservation.lock_user_id
        db_command_insert.CommandText = "INSERT INTO km_training_reservations (active, attend_date, retailer_name, attendee_name_1, attendee_name_2, attendee_name_3, contact_email, contact_telephone, submission_timestamp, lock_timestamp, lock_user_id) VALUES (@active, @attend_date, @retailer_name, @attendee_name_1, @attendee_name_2, @attendee_name_3, @contact_email, @contact_telephone, @submission_timestamp, @lock_timestamp, @lock_user_id)"
        db_command_insert.ExecuteNonQuery()
        db_command_insert = Nothing

        'get last insert ID
        Dim db_command_select As New MySql.Data.MySqlClient.MySqlCommand
        db_command_select.Connection = db_connection
        db_command_select.CommandText = "SELECT LAST_INSERT_ID()"
        Dim ds As New DataSet
        Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter
        da.SelectCommand = db_command_select
        da.Fill(ds)
        ' Closing here is allowed because ds already holds the result and no longer depends on the
        ' connection.
        db_connection.Close()
        db_connection.Dispose()
        '----------------------------------------------------------------------------------------------------------------------------

        Dim new_item_id As Integer = 0
        ' If no row is returned, new_item_id stays 0, which callers can tell apart from any
        ' auto-increment id.
        If ds.Tables(0).Rows.Count = 1 Then
            ' The result column is named after the expression text, so it is read by the literal
            ' name "LAST_INSERT_ID()".
            new_item_id = CInt(ds.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If
        Return new_item_id
        End Using

    End Function

    ''' <summary>
    ''' Overwrites every listed column of the row whose id matches the object, using the same NULL
    ''' rules as the insert; an id with no matching row changes nothing.
    ''' </summary>
    Private Shared Sub update_km_training_reservation(ByRef this_km_training_reservation As km_training_reservation)

        Using db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim db_command_update As New MySql.Data.MySqlClient.MySqlCommand
        db_command_update.Connection = db_connection
        ' The row is matched only on id, so all other values in the object replace what is stored,
        ' including lock_user_id and lock_timestamp.
        db_command_update.Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_km_training_reservation.ID
        db_command_update.Parameters.Add("@active", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_km_training_reservation.active
        If IsDate(this_km_training_reservation.attend_date) Then
            db_command_update.Parameters.Add("@attend_date", MySql.Data.MySqlClient.MySqlDbType.Date).Value = CDate(this_km_training_reservation.attend_date).ToString("yyyy-MM-dd")
        Else
            db_command_update.Parameters.Add("@attend_date", MySql.Data.MySqlClient.MySqlDbType.Date).Value = DBNull.Value
        End If
        db_command_update.Parameters.Add("@retailer_name", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_km_training_reservation.retailer_name
        db_command_update.Parameters.Add("@attendee_name_1", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_km_training_reservation.attendee_name_1
        db_command_update.Parameters.Add("@attendee_name_2", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_km_training_reservation.attendee_name_2
        db_command_update.Parameters.Add("@attendee_name_3", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_km_training_reservation.attendee_name_3
        db_command_update.Parameters.Add("@contact_email", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_km_training_reservation.contact_email
        db_command_update.Parameters.Add("@contact_telephone", MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = this_km_training_reservation.contact_telephone
        If IsDate(this_km_training_reservation.submission_timestamp) Then
            db_command_update.Parameters.Add("@submission_timestamp", MySql.Data.MySqlClient.MySqlDbType.Timestamp).Value = CDate(this_km_training_reservation.submission_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            db_command_update.Parameters.Add("@submission_timestamp", MySql.Data.MySqlClient.MySqlDbType.Timestamp).Value = DBNull.Value
        End If
        If IsDate(this_km_training_reservation.lock_timestamp) Then
            db_command_update.Parameters.Add("@lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = this_km_training_reservation.lock_timestamp
        Else
            db_command_update.Parameters.Add("@lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = DBNull.Value
        End If
        db_command_update.Parameters.Add("@lock_user_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_km_training_reservation.lock_user_id
        db_command_update.CommandText = "UPDATE km_training_reservations SET active=@active, attend_date=@attend_date, retailer_name=@retailer_name, attendee_name_1=@attendee_name_1, attendee_name_2=@attendee_name_2, attendee_name_3=@attendee_name_3, contact_email=@contact_email, contact_telephone=@contact_telephone, submission_timestamp=@submission_timestamp, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
        db_command_update.ExecuteNonQuery()
        db_command_update = Nothing
        db_connection.Close()
        db_connection.Dispose()
        End Using

    End Sub

    Public Shared Function get_all_index_items_km_training_reservation_collection() As DataTable
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim dbcmd As New MySql.Data.MySqlClient.MySqlCommand
        dbcmd.Connection = dbc
        ' Lists reservations whose active value is at least 0, latest attend_date first; rows with
        ' a NULL attend_date come last in MySQL's descending order.
        dbcmd.CommandText = "SELECT km_training_reservations.* FROM km_training_reservations WHERE km_training_reservations.active >=0 ORDER BY km_training_reservations.attend_date DESC"
        Dim ds As New DataSet
        Dim dap As New MySql.Data.MySqlClient.MySqlDataAdapter
        dap.SelectCommand = dbcmd
        dap.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    Public Shared Function get_teaser_response_by_id(ByVal item_id As Integer) As DataTable
        Using dbc As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        cmd.Connection = dbc
        With cmd
            .Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = item_id
            ' Looks up a teaser response by id with no active filter.
            .CommandText = "SELECT teaser_responses.* FROM teaser_responses WHERE teaser_responses.id = @id"
        End With
        Dim ds As New DataSet
        Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(ds)
        dbc.Close()
        dbc.Dispose()
        Return ds.Tables(0)
        End Using
    End Function

    Public Shared Function save_teaser_response(ByRef this_teaser_response As teaser_response) As Integer
        ' ID 0 goes to add_teaser_response and that method's return value is passed on; any other
        ' ID is updated and returned unchanged.
        If this_teaser_response.ID = Nothing Then
            Return add_teaser_response(this_teaser_response)
        Else
            update_teaser_response(this_teaser_response)
            Return this_teaser_response.ID
        End If
    End Function
End Class
