' Reads product catalogue lookups (ranges, finishes, product-image links) from MySQL into
' DataTables, builds OR-joined SQL filter fragments from comma-separated id lists, and loads and
' saves km_guarantee_registrations rows. Each query method opens its own connection through
' OpenDbConnection inside a Using block, fills a DataSet with a MySqlDataAdapter and returns its
' first table, so no connection or other state is shared between calls. Several list queries
' splice a fragment from a construct_multi_* helper into their WHERE clause; the helpers in this
' file pass every token through sql_safe_id before it reaches the SQL text. Saving goes through
' save_km_guarantee_registration, which inserts when ID is 0 and updates otherwise.
Imports MySql.Data.MySqlClient
Imports System.Web.HttpContext

Partial Public Class databutler

    ''' <summary>
    ''' Returns a one-column table of finish_id for products in range_id that have at least one
    ''' product_images row linking them to image_id. The IN subquery means a product is listed once
    ''' even if it is linked to the image several times, but two products with the same finish each
    ''' contribute a row. The table is empty when nothing matches.
    ''' </summary>
    Public Shared Function get_finishes_by_range_and_image_id(ByVal image_id As Integer, ByVal range_id As Integer) As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            .Parameters.Add("@image_id", MySqlDbType.Int16).Value = image_id
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id
            .CommandText = "SELECT finish_id FROM products WHERE id in(select product_id from product_images where image_id=@image_id) and range_id=@range_id"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        ' The connection is closed before the table is returned; if Fill throws, these lines are
        ' skipped and the Using block still disposes the connection on the way out.
        myConnection.Close()
        myConnection.Dispose()

        ' Fill creates a table for the SELECT result even when it has no rows, so Tables(0) exists
        ' and callers must check Rows.Count rather than expect Nothing.
        Return myData.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Groups active ranges by range_name, so ranges sharing a name collapse into one row. For
    ''' example, two active "Oak" ranges with ids 4 and 17 in collections 2 and 5 give one row with
    ''' complete_range_ids "4,17" and complete_collection_ids "2,5", in an order the query does not
    ''' fix. The plain id column comes from one of the grouped rows, and the query does not fix
    ''' which one. GROUP_CONCAT output is cut at the server's group_concat_max_len.
    ''' </summary>
    Public Shared Function get_unique_range_names_matching_range_ids_csv_matching_collection_ids_csv() As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            .CommandText = "SELECT id, range_name, GROUP_CONCAT(DISTINCT id) As complete_range_ids, GROUP_CONCAT(DISTINCT collection_id) As complete_collection_ids FROM ranges where ranges.active=1 group by range_name order by range_name asc"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Same grouping and columns as the method above, but with no active filter, so inactive ranges
    ''' are included. Rows whose collection_id is 9, 11 or 12 are removed before grouping, so they
    ''' add nothing to the concatenated id lists.
    ''' </summary>
    Public Shared Function get_unique_range_names_matching_range_ids_csv_matching_collection_ids_csv_excluding_supporting() As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            .CommandText = "SELECT id, range_name, GROUP_CONCAT(DISTINCT id) As complete_range_ids, GROUP_CONCAT(DISTINCT collection_id) As complete_collection_ids FROM ranges WHERE (collection_id <> 9 AND collection_id <> 11 AND collection_id <> 12) group by range_name order by range_name asc"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Adds the active filter and the collection fragment to the previous query. The fragment is
    ''' concatenated straight into the text after AND and before GROUP BY, so it must be a complete
    ''' boolean expression; an empty or malformed result makes the statement fail when Fill runs.
    ''' </summary>
    Public Shared Function get_unique_range_names_matching_range_ids_csv_matching_collection_ids_csv_excluding_supporting_by_collection_id_csv(ByVal collection_id_csv As String) As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            .CommandText = "SELECT id, range_name, GROUP_CONCAT(DISTINCT id) As complete_range_ids, GROUP_CONCAT(DISTINCT collection_id) As complete_collection_ids FROM ranges WHERE ranges.active=1 AND (collection_id <> 9 AND collection_id <> 11 AND collection_id <> 12) AND " & construct_multi_collection_id_sql_statement(collection_id_csv) & " group by range_name order by range_name asc"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Identical to the method above except that collection 13 is also excluded before grouping.
    ''' </summary>
    Public Shared Function get_unique_range_names_matching_range_ids_csv_matching_collection_ids_csv_excluding_supporting_by_collection_id_csv_non_discontinued(ByVal collection_id_csv As String) As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            .CommandText = "SELECT id, range_name, GROUP_CONCAT(DISTINCT id) As complete_range_ids, GROUP_CONCAT(DISTINCT collection_id) As complete_collection_ids FROM ranges WHERE ranges.active=1 AND (collection_id <> 9 AND collection_id <> 11 AND collection_id <> 12 AND collection_id <> 13) AND " & construct_multi_collection_id_sql_statement(collection_id_csv) & " group by range_name order by range_name asc"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Groups active finishes by finish_name; complete_finish_ids lists every active finish id
    ''' sharing that name, and id is taken from one of them.
    ''' </summary>
    Public Shared Function get_unique_finish_names_matching_finish_ids_csv_matching_range_ids_csv() As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            .CommandText = "SELECT id, finish_name, GROUP_CONCAT(DISTINCT id) As complete_finish_ids FROM finishes WHERE finishes.active=1 group by finish_name order by finish_name asc"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Unlike the method above, this applies no active filter and leaves out only the finish with
    ''' id 91 before grouping.
    ''' </summary>
    Public Shared Function get_unique_finish_names_matching_finish_ids_csv_matching_range_ids_csv_excluding_supporting() As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            .CommandText = "SELECT id, finish_name, GROUP_CONCAT(DISTINCT id) As complete_finish_ids FROM finishes WHERE id <> 91 group by finish_name order by finish_name asc"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' An aggregate with no GROUP BY always yields exactly one row, so the table has one row even
    ''' when no range matches; in that case range_ids is DBNull, not an empty string. Otherwise it
    ''' holds the ids comma-separated, for example "3,8,21".
    ''' </summary>
    Public Shared Function get_range_id_csv_by_collection(ByVal supporting_photography_collection_id As Integer) As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            .Parameters.Add("@supporting_photography_collection_id", MySqlDbType.Int16).Value = supporting_photography_collection_id
            .CommandText = "SELECT group_concat(id) As range_ids FROM ranges WHERE active=1 AND collection_id=@supporting_photography_collection_id"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Runs the same statement and parameter as get_range_id_csv_by_collection, so it returns the
    ''' same single-row table, with DBNull range_ids when nothing matches.
    ''' </summary>
    Public Shared Function get_range_id_csv_by_collection_non_discontinued(ByVal supporting_photography_collection_id As Integer) As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            .Parameters.Add("@supporting_photography_collection_id", MySqlDbType.Int16).Value = supporting_photography_collection_id
            .CommandText = "SELECT group_concat(id) As range_ids FROM ranges WHERE active=1 AND collection_id=@supporting_photography_collection_id"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Builds the filter from the collection fragment appended directly after "active=1 AND"; as
    ''' above, the result is always a single row whose range_ids is DBNull when no active range
    ''' matches.
    ''' </summary>
    Public Shared Function get_range_id_csv_by_collection_id_csv(ByVal supporting_photography_collection_id_csv As String) As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            .CommandText = "SELECT group_concat(id) As range_ids FROM ranges WHERE active=1 AND " & construct_multi_collection_id_sql_statement(supporting_photography_collection_id_csv)
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function
    Public Shared Function get_range_id_csv_by_collection_id_csv_non_discontinued(ByVal supporting_photography_collection_id_csv As String) As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            ' The added parentheses keep the whole collection fragment grouped under the AND with
            ' active=1, whatever operators the fragment itself contains.
            .CommandText = "SELECT group_concat(id) As range_ids FROM ranges WHERE active=1 AND (" & construct_multi_collection_id_sql_statement(supporting_photography_collection_id_csv) & ")"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Turns "range-finish" pairs into one OR-joined condition. For "3-7,5-2" the loop builds "
    ''' ((range_id=3 AND  finish_id=7) OR (range_id=5 AND  finish_id=2) OR ", the trailing "OR " is
    ''' cut and ")" appended. A pair with no hyphen, including the single empty item from an empty
    ''' input, has no values(1) and throws IndexOutOfRangeException. Any part after a second hyphen
    ''' is ignored.
    ''' </summary>
    Public Shared Function construct_multi_range_finish_pairs_sql_statement(ByVal range_finish_pairs As String) As String
        Dim pairs() = Split(range_finish_pairs, ",")
        Dim i As Integer = 0
        Dim sql_statement As String = " ("
        ' Split always returns at least one element, even for an empty string, so the loop runs at
        ' least once and the string always ends in "OR " afterwards.
        For i = 0 To UBound(pairs)
            Dim values() = Split(pairs(i), "-")
            ' Each side goes through sql_safe_id, so a non-numeric part such as "a-7" becomes
            ' range_id=0 rather than reaching the SQL text.
            sql_statement = sql_statement & "(range_id=" & sql_safe_id(values(0)) & " AND  finish_id=" & sql_safe_id(values(1)) & ") OR "
        Next
        ' Removes the three characters of the final "OR " so the group ends with an operand; the
        ' space left before the closing bracket is harmless in SQL.
        If Right(sql_statement, 3) = "OR " Then sql_statement = Left(sql_statement, Len(sql_statement) - 3)
        sql_statement = sql_statement & ")"
        Return sql_statement
    End Function
    ''' <summary>
    ''' Builds an OR list over product_id. For "12, x,40" the result is " (product_id = 12 OR
    ''' product_id = 0 OR product_id = 40 )", because " x" is trimmed and fails to parse. An empty
    ''' input gives " (product_id = 0 )".
    ''' </summary>
    Public Shared Function construct_multi_product_sql_statement(ByVal product_id_csv As String) As String
        Dim pairs() = Split(product_id_csv, ",")
        Dim i As Integer = 0
        Dim sql_statement As String = " ("
        For i = 0 To UBound(pairs)
            sql_statement = sql_statement & "product_id = " & sql_safe_id(pairs(i)) & " OR "
        Next
        If Right(sql_statement, 3) = "OR " Then sql_statement = Left(sql_statement, Len(sql_statement) - 3)
        sql_statement = sql_statement & ")"
        Return sql_statement
    End Function
    ''' <summary>
    ''' Same pattern over range_id; "4,9" gives " (range_id = 4 OR range_id = 9 )". The leading
    ''' space and outer brackets let callers append it directly after WHERE or AND.
    ''' </summary>
    Public Shared Function construct_multi_range_sql_statement(ByVal range_id_csv As String) As String
        Dim pairs() = Split(range_id_csv, ",")
        Dim i As Integer = 0
        Dim sql_statement As String = " ("
        For i = 0 To UBound(pairs)
            sql_statement = sql_statement & "range_id = " & sql_safe_id(pairs(i)) & " OR "
        Next
        If Right(sql_statement, 3) = "OR " Then sql_statement = Left(sql_statement, Len(sql_statement) - 3)
        sql_statement = sql_statement & ")"
        Return sql_statement
    End Function
    ''' <summary>
    ''' Same pattern over finish_id; a trailing comma, as in "6,", adds a "finish_id = 0" term for
    ''' the empty last item.
    ''' </summary>
    Public Shared Function construct_multi_finish_sql_statement(ByVal finish_id_csv As String) As String
        Dim pairs() = Split(finish_id_csv, ",")
        Dim i As Integer = 0
        Dim sql_statement As String = " ("
        For i = 0 To UBound(pairs)
            sql_statement = sql_statement & "finish_id = " & sql_safe_id(pairs(i)) & " OR "
        Next
        If Right(sql_statement, 3) = "OR " Then sql_statement = Left(sql_statement, Len(sql_statement) - 3)
        sql_statement = sql_statement & ")"
        Return sql_statement
    End Function
    ''' <summary>
    ''' Same pattern over a bare id column, so it only fits queries where the column is named id,
    ''' and it is ambiguous if the query joins more than one table that has an id column.
    ''' </summary>
    Public Shared Function construct_multi_id_sql_statement(ByVal id_csv As String) As String
        Dim pairs() = Split(id_csv, ",")
        Dim i As Integer = 0
        Dim sql_statement As String = " ("
        For i = 0 To UBound(pairs)
            sql_statement = sql_statement & "id = " & sql_safe_id(pairs(i)) & " OR "
        Next
        If Right(sql_statement, 3) = "OR " Then sql_statement = Left(sql_statement, Len(sql_statement) - 3)
        sql_statement = sql_statement & ")"
        Return sql_statement
    End Function
    ''' <summary>
    ''' Normalises one token to the text of a whole number, or "0" when it is not one. Integer style
    ''' accepts surrounding white space and a leading sign, so " 007 " gives "7", "+7" gives "7" and
    ''' "-5" gives "-5"; "3.5", "1e3", "" and anything outside the Long range all give "0".
    ''' Invariant culture keeps the output free of group separators whatever the server culture is.
    ''' </summary>
    Private Shared Function sql_safe_id(ByVal value As Object) As String
        Dim parsed As Long
        If Long.TryParse(Trim(CStr(value)), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, parsed) Then
            Return parsed.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return "0"
    End Function

    ''' <summary>
    ''' Lists finishes, other than id 91, that at least one product in the given ranges uses,
    ''' grouped by finish_name as in the methods above. An empty or non-numeric range list becomes
    ''' range_id = 0, and the result is then empty unless products carry that range id.
    ''' </summary>
    Public Shared Function get_unique_finish_names_matching_finish_ids_csv_matching_range_ids_csv_excluding_supporting_range_id_csv(ByVal range_id_csv As String) As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            .CommandText = "SELECT id, finish_name, GROUP_CONCAT(DISTINCT id) As complete_finish_ids FROM finishes WHERE id <> 91 AND id IN (SELECT finish_id FROM products WHERE " & construct_multi_range_sql_statement(range_id_csv) & ") group by finish_name order by finish_name asc"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Returns every column of the registration with the given id, or an empty table when no row
    ''' has that id.
    ''' </summary>
    Public Shared Function get_km_guarantee_registration_by_id(ByVal item_id As Integer) As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            'Criteria
            .Parameters.Add("@id", MySqlDbType.Int16).Value = item_id
            .CommandText = "SELECT km_guarantee_registrations.* FROM km_guarantee_registrations WHERE km_guarantee_registrations.id = @id"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' An ID of 0 marks a registration that has not been stored yet. The insert path does not write
    ''' the new id back into the object, so callers must keep the returned value; saving the same
    ''' object again would otherwise insert a second row.
    ''' </summary>
    Public Shared Function save_km_guarantee_registration(ByRef this_km_guarantee_registration As km_guarantee_registration) As Integer
        If this_km_guarantee_registration.ID = 0 Then
            Return add_km_guarantee_registration(this_km_guarantee_registration)
        Else
            update_km_guarantee_registration(this_km_guarantee_registration)
            Return this_km_guarantee_registration.ID
        End If
    End Function
    ''' <summary>
    ''' Inserts a new row and returns its generated id, or 0 if the id query returns no row.
    ''' </summary>
    Private Shared Function add_km_guarantee_registration(ByRef this_km_guarantee_registration As km_guarantee_registration) As Integer
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_km_guarantee_registration.active
            .Parameters.Add("@first_name", MySqlDbType.VarChar).Value = this_km_guarantee_registration.first_name
            .Parameters.Add("@last_name", MySqlDbType.VarChar).Value = this_km_guarantee_registration.last_name
            .Parameters.Add("@email", MySqlDbType.VarChar).Value = this_km_guarantee_registration.email
            .Parameters.Add("@phone_number", MySqlDbType.VarChar).Value = this_km_guarantee_registration.phone_number
            .Parameters.Add("@street_address", MySqlDbType.VarChar).Value = this_km_guarantee_registration.street_address
            .Parameters.Add("@address_line_2", MySqlDbType.VarChar).Value = this_km_guarantee_registration.address_line_2
            .Parameters.Add("@city", MySqlDbType.VarChar).Value = this_km_guarantee_registration.city
            .Parameters.Add("@county", MySqlDbType.VarChar).Value = this_km_guarantee_registration.county
            .Parameters.Add("@postcode", MySqlDbType.VarChar).Value = this_km_guarantee_registration.postcode
            .Parameters.Add("@retailer", MySqlDbType.VarChar).Value = this_km_guarantee_registration.retailer
            .Parameters.Add("@order_reference", MySqlDbType.VarChar).Value = this_km_guarantee_registration.order_reference
            ' feedback is sent as Text so long free-text entries are not forced into the VarChar
            ' parameter used for the other strings.
            .Parameters.Add("@feedback", MySqlDbType.Text).Value = this_km_guarantee_registration.feedback
            .Parameters.Add("@keep_me_up_to_date", MySqlDbType.Int16).Value = this_km_guarantee_registration.keep_me_up_to_date
            ' IsDate guards CDate: a value that cannot be read as a date is stored as NULL instead
            ' of throwing. Only the date part is kept, since it is written as "yyyy-MM-dd".
            If IsDate(this_km_guarantee_registration.date_of_purchase) Then
                .Parameters.Add("@date_of_purchase", MySqlDbType.Date).Value = CDate(this_km_guarantee_registration.date_of_purchase).ToString("yyyy-MM-dd")
            Else
                .Parameters.Add("@date_of_purchase", MySqlDbType.Date).Value = DBNull.Value
            End If
            If IsDate(this_km_guarantee_registration.registration_timestamp) Then
                ' Written with a 24-hour clock to whole seconds, so any fractional seconds are
                ' dropped.
                .Parameters.Add("@registration_timestamp", MySqlDbType.Timestamp).Value = CDate(this_km_guarantee_registration.registration_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@registration_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
            End If
            If IsDate(this_km_guarantee_registration.lock_timestamp) Then
                ' Unlike the two dates above, lock_timestamp is passed through unformatted and
                ' left to the connector to convert.
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_km_guarantee_registration.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_km_guarantee_registration.lock_user_id
            .CommandText = "INSERT INTO km_guarantee_registrations (active, first_name, last_name, email, phone_number, street_address, address_line_2, city, county, postcode, retailer, order_reference, feedback, keep_me_up_to_date, date_of_purchase, registration_timestamp, lock_timestamp, lock_user_id) VALUES (@active, @first_name, @last_name, @email, @phone_number, @street_address, @address_line_2, @city, @county, @postcode, @retailer, @order_reference, @feedback, @keep_me_up_to_date, @date_of_purchase, @registration_timestamp, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()
        End With
        ' LAST_INSERT_ID is tracked per connection, so this query must run on the same open
        ' connection as the INSERT; on another connection it would not return this row's id.
        Dim sqlCommand2 As MySqlCommand = New MySqlCommand
        sqlCommand2.Connection = myConnection
        sqlCommand2.CommandText = "SELECT LAST_INSERT_ID()"

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = sqlCommand2
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Dim intReturnValue As Integer = 0
        ' Without an alias the column is named after the expression text, hence the item name
        ' "LAST_INSERT_ID()". CInt throws OverflowException if the generated id exceeds
        ' Integer.MaxValue.
        If myData.Tables(0).Rows.Count = 1 Then intReturnValue = CInt(myData.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))

        Return intReturnValue
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every stored column of the row matching the object's ID with the object's current
    ''' values, including active and the lock fields. The affected row count is not checked, so an
    ''' ID with no matching row changes nothing and raises no error.
    ''' </summary>
    Private Shared Sub update_km_guarantee_registration(ByRef this_km_guarantee_registration As km_guarantee_registration)
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = myConnection
        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_km_guarantee_registration.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_km_guarantee_registration.active
            .Parameters.Add("@first_name", MySqlDbType.VarChar).Value = this_km_guarantee_registration.first_name
            .Parameters.Add("@last_name", MySqlDbType.VarChar).Value = this_km_guarantee_registration.last_name
            .Parameters.Add("@email", MySqlDbType.VarChar).Value = this_km_guarantee_registration.email
            .Parameters.Add("@phone_number", MySqlDbType.VarChar).Value = this_km_guarantee_registration.phone_number
            .Parameters.Add("@street_address", MySqlDbType.VarChar).Value = this_km_guarantee_registration.street_address
            .Parameters.Add("@address_line_2", MySqlDbType.VarChar).Value = this_km_guarantee_registration.address_line_2
            .Parameters.Add("@city", MySqlDbType.VarChar).Value = this_km_guarantee_registration.city
            .Parameters.Add("@county", MySqlDbType.VarChar).Value = this_km_guarantee_registration.county
            .Parameters.Add("@postcode", MySqlDbType.VarChar).Value = this_km_guarantee_registration.postcode
            .Parameters.Add("@retailer", MySqlDbType.VarChar).Value = this_km_guarantee_registration.retailer
            .Parameters.Add("@order_reference", MySqlDbType.VarChar).Value = this_km_guarantee_registration.order_reference
            .Parameters.Add("@feedback", MySqlDbType.Text).Value = this_km_guarantee_registration.feedback
            .Parameters.Add("@keep_me_up_to_date", MySqlDbType.Int16).Value = this_km_guarantee_registration.keep_me_up_to_date
            ' Uses the same NULL fallback and formatting rules as the insert, so a value that is
            ' not a date clears the stored date instead of keeping the old one.
            If IsDate(this_km_guarantee_registration.date_of_purchase) Then
                .Parameters.Add("@date_of_purchase", MySqlDbType.Date).Value = CDate(this_km_guarantee_registration.date_of_purchase).ToString("yyyy-MM-dd")
            Else
                .Parameters.Add("@date_of_purchase", MySqlDbType.Date).Value = DBNull.Value
            End If
            If IsDate(this_km_guarantee_registration.registration_timestamp) Then
                .Parameters.Add("@registration_timestamp", MySqlDbType.Timestamp).Value = CDate(this_km_guarantee_registration.registration_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@registration_timestamp", MySqlDbType.Timestamp).Value = DBNull.Value
            End If
            If IsDate(this_km_guarantee_registration.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_km_guarantee_registration.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_km_guarantee_registration.lock_user_id
            .CommandText = "UPDATE km_guarantee_registrations SET active=@active, first_name=@first_name, last_name=@last_name, email=@email, phone_number=@phone_number, street_address=@street_address, address_line_2=@address_line_2, city=@city, county=@county, postcode=@postcode, retailer=@retailer, order_reference=@order_reference, feedback=@feedback, keep_me_up_to_date=@keep_me_up_to_date, date_of_purchase=@date_of_purchase, registration_timestamp=@registration_timestamp, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            .ExecuteNonQuery()
        End With
        myConnection.Close()
        myConnection.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Returns all registrations whose active value is 0 or more, so negative or NULL active values
    ''' are left out. Sorting by date_of_purchase DESC puts the newest purchases first, and MySQL
    ''' places rows with a NULL purchase date last.
    ''' </summary>
    Public Shared Function get_all_index_items_km_guarantee_registration_collection() As DataTable
        Using myConnection As MySqlConnection = OpenDbConnection()
        Dim myCommand As MySqlCommand = New MySqlCommand
        myCommand.Connection = myConnection

        With myCommand
            'Criteria
            .CommandText = "SELECT km_guarantee_registrations.* FROM km_guarantee_registrations WHERE km_guarantee_registrations.active >=0 ORDER BY km_guarantee_registrations.date_of_purchase DESC"
        End With

        Dim myData As DataSet = New DataSet
        Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myData)

        myConnection.Close()
        myConnection.Dispose()

        Return myData.Tables(0)
        End Using
    End Function

End Class
