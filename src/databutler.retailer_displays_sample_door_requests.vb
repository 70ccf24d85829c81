' Reads and writes rows of the retailer_displays and sample_door_requests MySQL tables for the
' shared databutler class, each method opening its own connection through OpenDbConnection and
' closing it before it returns. Display queries join each display to its product, range,
' collection, finish and finish type, and return a disconnected DataTable. The save methods send a
' record with ID 0 to a private insert that reads LAST_INSERT_ID on the same connection, and any
' other ID to a private update that rewrites every column. Rows with active below zero are left
' out of the index lists, while the expiry lookup picks one row with active -1 whose lock is over
' an hour old.
Imports System.Web
Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Math

Partial Public Class databutler


#Region "retailer_display functions"



    ''' <summary>
    ''' Returns every display for one retailer with the range, collection, finish and finish-type
    ''' names joined in. The result is the first table of a DataSet, so it has zero rows when the
    ''' retailer has none.
    ''' </summary>
    Public Shared Function get_retailer_displays_by_retailer_id(target_retailer_id As Integer) As DataTable

        Dim dbcon As MySqlConnection = OpenDbConnection()

        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            .Parameters.Add("@target_retailer_id", MySqlDbType.Int16).Value = target_retailer_id
            Dim sb_sql As New Text.StringBuilder
            sb_sql.Append("SELECT ")
            sb_sql.Append("retailer_displays.*, ")
            sb_sql.Append("products.range_id AS range_id, ")
            sb_sql.Append("ranges.range_name AS range_name, ")
            sb_sql.Append("collections.collection_name AS collection_name, ")
            sb_sql.Append("collections.id AS collection_id, ")
            sb_sql.Append("products.finish_id AS finish_id, ")
            sb_sql.Append("finishes.finish_name AS finish_name,")
            sb_sql.Append("finish_types.id as finish_type_id,")
            sb_sql.Append("finish_types.include_in_name AS include_in_name, ")
            sb_sql.Append("finish_types.name as finish_type_name ")
            sb_sql.Append("FROM retailer_displays ")
            ' LEFT JOINs keep a display even when its product, or any link further down the chain,
            ' is missing. In that case the joined columns come back as DBNull and the row is not
            ' dropped.
            sb_sql.Append("LEFT JOIN products ON retailer_displays.product_id=products.id ")
            sb_sql.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            ' The collection is found through a subquery on ranges keyed by the product's
            ' range_id, so a product without a range gives a null collection_name and
            ' collection_id.
            sb_sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb_sql.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sb_sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' MySQL sorts nulls first in ascending order, so displays without a range name come at
            ' the top of the list.
            sb_sql.Append("WHERE retailer_displays.retailer_id = @target_retailer_id ORDER BY range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sb_sql.ToString
        End With

        Dim list_ds As New DataSet
        Dim list_da As New MySqlDataAdapter
        ' The Finally closes the connection whether or not Fill throws. The table returned
        ' afterwards is disconnected and still holds its rows after Close.
        Try
        list_da.SelectCommand = cmd
        list_da.Fill(list_ds)

        Finally
        dbcon.Close()
        dbcon.Dispose()
        End Try
        Return list_ds.Tables(0)

    End Function


    ''' <summary>
    ''' This is the single entry point for storing a display, and ID 0 means the display has not
    ''' been stored yet. With ID 0 the display is inserted and the new database id is returned, for
    ''' example 57. With ID 57 the existing row is updated and 57 is returned unchanged.
    ''' </summary>
    Public Shared Function save_retailer_display(ByRef this_retailer_display As retailer_display) As Int32
        If this_retailer_display.ID = 0 Then
            Return add_retailer_display(this_retailer_display)
        Else
            update_retailer_display(this_retailer_display)
            Return this_retailer_display.ID
        End If
    End Function

    Private Shared Function add_retailer_display(ByRef this_retailer_display As retailer_display) As Int32
        Dim dbcon As MySqlConnection = OpenDbConnection()
        Dim ds_last_insert_id As New DataSet
        Try
        Dim cmd As New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_retailer_display.active
            .Parameters.Add("@sydavia_display_id", MySqlDbType.Int64).Value = this_retailer_display.sydavia_display_id
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_retailer_display.retailer_id
            .Parameters.Add("@product_id", MySqlDbType.Int16).Value = this_retailer_display.product_id
            ' A lock_timestamp that IsDate does not recognise as a date is written as NULL
            ' instead.
            If IsDate(this_retailer_display.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_retailer_display.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_retailer_display.lock_user_id

            .CommandText = "INSERT INTO retailer_displays (active, sydavia_display_id, retailer_id, product_id, lock_timestamp, lock_user_id) values (@active, @sydavia_display_id, @retailer_id, @product_id, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()
        End With

        cmd = Nothing

        ' MySQL tracks LAST_INSERT_ID per connection. It must therefore run on this same dbcon
        ' right after the INSERT and before the Finally closes it, because a fresh connection
        ' would not report the new id.
        Dim cmd2 As New MySqlCommand
        cmd2.Connection = dbcon
        cmd2.CommandText = "SELECT LAST_INSERT_ID()"

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd2
        da.Fill(ds_last_insert_id)

        Finally
        dbcon.Close()
        dbcon.Dispose()
        End Try

        ' The value stays 0 when the id query returns no row, which is the same value
        ' save_retailer_display treats as not yet stored.
        Dim return_value As Int32 = 0
        If ds_last_insert_id.Tables(0).Rows.Count = 1 Then
            return_value = ds_last_insert_id.Tables(0).Rows(0).Item("LAST_INSERT_ID()")
        End If

        Return return_value
    End Function

    ''' <summary>
    ''' Overwrites every stored column of the row whose id matches ID with the object's current
    ''' values, including the lock fields.
    ''' </summary>
    Private Shared Sub update_retailer_display(ByRef this_retailer_display As retailer_display)
        Using dbcon As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_retailer_display.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_retailer_display.active
            .Parameters.Add("@sydavia_display_id", MySqlDbType.Int64).Value = this_retailer_display.sydavia_display_id
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_retailer_display.retailer_id
            .Parameters.Add("@product_id", MySqlDbType.Int16).Value = this_retailer_display.product_id
            If IsDate(this_retailer_display.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_retailer_display.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_retailer_display.lock_user_id

            .CommandText = "UPDATE retailer_displays SET active=@active, sydavia_display_id=@sydavia_display_id, retailer_id=@retailer_id, product_id=@product_id, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            .ExecuteNonQuery()
        End With

        cmd = Nothing
        dbcon.Close()
        dbcon.Dispose()
        End Using
    End Sub


    ''' <summary>
    ''' Counts other displays that already pair the same retailer and product, leaving out the row
    ''' whose id is existing_id. Pass the record's own ID when editing and 0 when adding. Example:
    ''' for retailer 5, product 9 and existing_id 12, where rows 12 and 20 both hold that pair,
    ''' duplicate_count is 1. The result is a one-row table with the column duplicate_count.
    ''' </summary>
    Public Shared Function retailer_display_product_retailer_duplicate_count(retailer_id As Int32, product_id As Int32, existing_id As Int32) As DataTable

        Using dbcon As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = retailer_id
            .Parameters.Add("@product_id", MySqlDbType.Int16).Value = product_id
            .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id
            .CommandText = "SELECT count(*) AS duplicate_count FROM retailer_displays WHERE retailer_id=@retailer_id AND product_id=@product_id AND id<>@existing_id"
        End With

        Dim list_ds As New DataSet
        Dim list_da As New MySqlDataAdapter
        list_da.SelectCommand = cmd
        list_da.Fill(list_ds)

        dbcon.Close()
        dbcon.Dispose()
        Return list_ds.Tables(0)
        End Using

    End Function


    ''' <summary>
    ''' Uses the same joined columns as the per-retailer query, but covers every display with active
    ''' zero or above. Rows are ordered by collection first, then by range, finish type and finish.
    ''' </summary>
    Public Shared Function get_all_index_items_retailer_display_collection() As DataTable

        Using dbcon As MySqlConnection = OpenDbConnection()

        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            Dim sb_sql As New Text.StringBuilder
            sb_sql.Append("SELECT ")
            sb_sql.Append("retailer_displays.*, ")
            sb_sql.Append("products.range_id AS range_id, ")
            sb_sql.Append("ranges.range_name AS range_name, ")
            sb_sql.Append("collections.collection_name AS collection_name, ")
            sb_sql.Append("collections.id AS collection_id, ")
            sb_sql.Append("products.finish_id AS finish_id, ")
            sb_sql.Append("finishes.finish_name AS finish_name,")
            sb_sql.Append("finish_types.id as finish_type_id,")
            sb_sql.Append("finish_types.include_in_name AS include_in_name, ")
            sb_sql.Append("finish_types.name as finish_type_name ")
            sb_sql.Append("FROM retailer_displays ")
            sb_sql.Append("LEFT JOIN products ON retailer_displays.product_id=products.id ")
            sb_sql.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sb_sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb_sql.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sb_sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' The active filter is the only condition here, so displays of every retailer are
            ' included.
            sb_sql.Append("WHERE retailer_displays.active >=0 ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sb_sql.ToString
        End With

        Dim list_ds As New DataSet
        Dim list_da As New MySqlDataAdapter
        list_da.SelectCommand = cmd
        list_da.Fill(list_ds)

        dbcon.Close()
        dbcon.Dispose()
        Return list_ds.Tables(0)
        End Using

    End Function


    ''' <summary>
    ''' Removes the row outright instead of changing its active value. Lists that filter on active
    ''' &gt;= 0 would not make that distinction.
    ''' </summary>
    Public Shared Sub delete_retailer_display(ByVal retailer_display_id As Int32)
        Using dbcon As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = retailer_display_id
            .CommandText = "DELETE FROM retailer_displays WHERE id=@id"
        End With

        Dim list_ds As New DataSet
        Dim list_da As New MySqlDataAdapter
        list_da.SelectCommand = cmd
        list_da.Fill(list_ds)

        dbcon.Close()
        dbcon.Dispose()
        End Using
    End Sub


    ''' <summary>
    ''' Returns displays whose product belongs to any range in a comma-separated id list. Each id is
    ''' bound as its own parameter.
    ''' </summary>
    Public Shared Function get_retailer_displays_by_range_id_csv(range_id_csv As String) As DataTable

        Using dbcon As MySqlConnection = OpenDbConnection()

        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            Dim sb_where As New Text.StringBuilder
            ' Example: "3, 7,12" splits into three trimmed parts and builds "
            ' (range_id=@range_id_0 OR range_id=@range_id_1 OR range_id=@range_id_2) " with the
            ' values "3", "7" and "12".
            If range_id_csv.Trim.Length <> 0 Then
                Dim id_parts As String() = range_id_csv.Split(","c)
                sb_where.Append(" (")
                For part_index As Integer = 0 To id_parts.Length - 1
                    If part_index > 0 Then
                        sb_where.Append(" OR ")
                    End If
                    sb_where.Append("range_id=@range_id_" & part_index)
                    ' The ids are bound as strings, which MySQL converts when comparing them with
                    ' the numeric range id. Trimming removes the spaces around the commas.
                    .Parameters.Add("@range_id_" & part_index, MySqlDbType.VarChar).Value = id_parts(part_index).Trim
                Next
                sb_where.Append(") ")
            End If

            Dim sb_sql As New Text.StringBuilder()
            sb_sql.Append("SELECT ")
            sb_sql.Append("retailer_displays.*,")
            sb_sql.Append("products.range_id AS range_id, ")
            sb_sql.Append("ranges.range_name AS range_name, ")
            sb_sql.Append("collections.collection_name AS collection_name, ")
            sb_sql.Append("collections.id AS collection_id, ")
            sb_sql.Append("products.finish_id AS finish_id, ")
            sb_sql.Append("finishes.finish_name AS finish_name,")
            sb_sql.Append("finish_types.id as finish_type_id,")
            sb_sql.Append("finish_types.include_in_name AS include_in_name, ")
            sb_sql.Append("finish_types.name as finish_type_name ")
            sb_sql.Append("FROM retailer_displays ")
            sb_sql.Append("LEFT JOIN products ON retailer_displays.product_id=products.id ")
            sb_sql.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sb_sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb_sql.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sb_sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sb_sql.Append("WHERE ")
            ' The condition text starts and ends with a space, so it sits between WHERE and ORDER
            ' BY without joining onto either keyword.
            sb_sql.Append(sb_where.ToString)
            sb_sql.Append("ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")

            .CommandText = sb_sql.ToString
        End With

        Dim list_ds As New DataSet
        Dim list_da As New MySqlDataAdapter
        list_da.SelectCommand = cmd
        list_da.Fill(list_ds)

        dbcon.Close()
        dbcon.Dispose()
        Return list_ds.Tables(0)
        End Using

    End Function


    ''' <summary>
    ''' Works like the range version but matches on the display's own product_id. The column is
    ''' qualified with the table name so it is not confused with columns from the joined tables.
    ''' </summary>
    Public Shared Function get_retailer_displays_by_product_id_csv(product_id_csv As String) As DataTable

        Using dbcon As MySqlConnection = OpenDbConnection()

        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            Dim sb_where As New Text.StringBuilder
            If product_id_csv.Trim.Length <> 0 Then
                Dim id_parts As String() = product_id_csv.Split(","c)
                sb_where.Append(" (")
                For part_index As Integer = 0 To id_parts.Length - 1
                    If part_index > 0 Then
                        sb_where.Append(" OR ")
                    End If
                    ' Example: "4,9" gives " (retailer_displays.product_id=@product_id_0 OR
                    ' retailer_displays.product_id=@product_id_1) ".
                    sb_where.Append("retailer_displays.product_id=@product_id_" & part_index)
                    .Parameters.Add("@product_id_" & part_index, MySqlDbType.VarChar).Value = id_parts(part_index).Trim
                Next
                sb_where.Append(") ")
            End If

            Dim sb_sql As New Text.StringBuilder()
            sb_sql.Append("SELECT ")
            sb_sql.Append("retailer_displays.*,")
            sb_sql.Append("products.range_id AS range_id, ")
            sb_sql.Append("ranges.range_name AS range_name, ")
            sb_sql.Append("collections.collection_name AS collection_name, ")
            sb_sql.Append("collections.id AS collection_id, ")
            sb_sql.Append("products.finish_id AS finish_id, ")
            sb_sql.Append("finishes.finish_name AS finish_name,")
            sb_sql.Append("finish_types.id as finish_type_id,")
            sb_sql.Append("finish_types.include_in_name AS include_in_name, ")
            sb_sql.Append("finish_types.name as finish_type_name ")
            sb_sql.Append("FROM retailer_displays ")
            sb_sql.Append("LEFT JOIN products ON retailer_displays.product_id=products.id ")
            sb_sql.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sb_sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb_sql.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sb_sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            sb_sql.Append("WHERE ")
            sb_sql.Append(sb_where.ToString)
            sb_sql.Append("ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")

            .CommandText = sb_sql.ToString
        End With

        Dim list_ds As New DataSet
        Dim list_da As New MySqlDataAdapter
        list_da.SelectCommand = cmd
        list_da.Fill(list_ds)

        dbcon.Close()
        dbcon.Dispose()
        Return list_ds.Tables(0)
        End Using

    End Function


    ''' <summary>
    ''' Builds the index list of displays with active zero or above. Optional equality filters
    ''' narrow the list, and a caller-supplied ordering clause is added at the end.
    ''' </summary>
    Public Shared Function get_all_index_items_retailer_display_collection_dt(order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable

        Using dbcon As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = dbcon

        Dim sb_sql As New Text.StringBuilder
        sb_sql.Append("SELECT ")
        sb_sql.Append("retailer_displays.*, ")
        sb_sql.Append("products.range_id AS range_id, ")
        sb_sql.Append("ranges.range_name AS range_name, ")
        sb_sql.Append("collections.collection_name AS collection_name, ")
        sb_sql.Append("collections.id AS collection_id, ")
        sb_sql.Append("products.finish_id AS finish_id, ")
        sb_sql.Append("finishes.finish_name AS finish_name,")
        sb_sql.Append("finish_types.id as finish_type_id,")
        sb_sql.Append("finish_types.include_in_name AS include_in_name, ")
        sb_sql.Append("finish_types.name as finish_type_name ")
        sb_sql.Append("FROM retailer_displays ")
        sb_sql.Append("LEFT JOIN products ON retailer_displays.product_id=products.id ")
        sb_sql.Append("LEFT JOIN ranges ON range_id=ranges.id ")
        sb_sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
        sb_sql.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
        sb_sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
        sb_sql.Append("WHERE retailer_displays.active >=0")
        ' Each filter row supplies filter_column, filter_value and instructor_id, and the
        ' instructor_id names the parameter. Each row therefore needs a distinct instructor_id so
        ' its value binds separately.
        If Not IsNothing(dt_list_filters) Then
            If dt_list_filters.Rows.Count <> 0 Then
                sb_sql.Append(" AND")
                Dim i As Int32 = 0
                For Each filter_row As DataRow In dt_list_filters.Rows
                    i = i + 1
                    ' Numeric values are bound as integers and all other values as text. For
                    ' example, "12" becomes Int16 12, while "oak" stays VarChar "oak".
                    If IsNumeric(filter_row("filter_value").ToString) Then
                        cmd.Parameters.Add("@filter_value_" & filter_row("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(filter_row("filter_value").ToString)
                    Else
                        cmd.Parameters.Add("@filter_value_" & filter_row("instructor_id").ToString, MySqlDbType.VarChar).Value = filter_row("filter_value").ToString
                    End If
                    ' The first AND is added before the loop, and each later filter adds its own.
                    ' This gives "WHERE retailer_displays.active >=0 AND col1 = @filter_value_a
                    ' AND col2 = @filter_value_b".
                    If i > 1 Then
                        sb_sql.Append(" AND")
                    End If
                    ' Column names go straight into the SQL text, so only letters, digits,
                    ' underscores and dots are accepted. Anything else, such as a space or quote,
                    ' throws before the query runs. The dot allows table-qualified names like
                    ' ranges.range_name.
                    If Not Regex.IsMatch(filter_row("filter_column").ToString, "^[A-Za-z0-9_.]+$") Then
                        Throw New ArgumentException("Invalid filter column.")
                    End If
                    sb_sql.Append(" " & filter_row("filter_column").ToString & " = @filter_value_" & filter_row("instructor_id").ToString)
                Next
            End If
        End If
        ' order_string is appended as given and must include the ORDER BY keywords itself, since
        ' none is added here. It may contain only letters, digits, underscores, dots, commas,
        ' backticks and whitespace. "ORDER BY range_name ASC, finish_name DESC" passes, while a
        ' semicolon, quote or bracket throws. An empty string passes and leaves the rows in no set
        ' order.
        If Not Regex.IsMatch(order_string, "^[A-Za-z0-9_.,`\s]*$") Then
            Throw New ArgumentException("Invalid sort order.")
        End If
        sb_sql.Append(" " & order_string)
        cmd.CommandText = sb_sql.ToString

        Dim list_ds As New DataSet
        Dim list_da As New MySqlDataAdapter
        list_da.SelectCommand = cmd
        list_da.Fill(list_ds)

        dbcon.Close()
        dbcon.Dispose()
        Return list_ds.Tables(0)
        End Using

    End Function


    ''' <summary>
    ''' Returns at most one display with active -1 whose lock_timestamp is more than an hour old,
    ''' with the usual joined names. An empty table means no display qualifies.
    ''' </summary>
    Public Shared Function get_expired_unused_retailer_display_record() As DataTable

        Using dbcon As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            ' The cut-off is one hour before now. Formatting it to a string and converting it back
            ' drops the fractions of a second, so at 14:30:15.7 the cut-off is 13:30:15.
            Dim target_timestamp As DateTime = DateAdd(DateInterval.Hour, -1, Now()).ToString("yyyy-MM-dd HH:mm:ss")
            cmd.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = target_timestamp

            Dim sb_sql As New Text.StringBuilder
            sb_sql.Append("SELECT ")
            sb_sql.Append("retailer_displays.*, ")
            sb_sql.Append("products.range_id AS range_id, ")
            sb_sql.Append("ranges.range_name AS range_name, ")
            sb_sql.Append("collections.collection_name AS collection_name, ")
            sb_sql.Append("collections.id AS collection_id, ")
            sb_sql.Append("products.finish_id AS finish_id, ")
            sb_sql.Append("finishes.finish_name AS finish_name,")
            sb_sql.Append("finish_types.id as finish_type_id,")
            sb_sql.Append("finish_types.include_in_name AS include_in_name, ")
            sb_sql.Append("finish_types.name as finish_type_name ")
            sb_sql.Append("FROM retailer_displays ")
            sb_sql.Append("LEFT JOIN products ON retailer_displays.product_id=products.id ")
            sb_sql.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sb_sql.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sb_sql.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sb_sql.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' A null lock_timestamp never satisfies the comparison, so unlocked rows are not
            ' returned. Because LIMIT 1 has no ORDER BY, MySQL chooses which matching row comes
            ' back.
            sb_sql.Append("WHERE retailer_displays.active =-1 AND retailer_displays.lock_timestamp < @target_timestamp LIMIT 1")
            .CommandText = sb_sql.ToString
        End With

        Dim list_ds As New DataSet
        Dim list_da As New MySqlDataAdapter
        list_da.SelectCommand = cmd
        list_da.Fill(list_ds)

        dbcon.Close()
        dbcon.Dispose()
        Return list_ds.Tables(0)
        End Using

    End Function


    ''' <summary>
    ''' Moves one display to another retailer by changing only its retailer_id. Every other column,
    ''' including the lock fields, keeps its stored value.
    ''' </summary>
    Public Shared Sub update_retailer_display_retailer_id(current_id As Int32, new_retailer_id As Int32)

        Dim dbcon As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand()

        Try
        cmd.Connection = dbcon
        cmd.Parameters.Add("@id", MySqlDbType.Int16).Value = current_id
        cmd.Parameters.Add("@new_retailer_id", MySqlDbType.Int16).Value = new_retailer_id
        cmd.CommandText = "UPDATE retailer_displays SET retailer_id=@new_retailer_id WHERE id=@id"
        cmd.ExecuteNonQuery()

        Finally
        dbcon.Close()
        dbcon.Dispose()
        End Try

    End Sub

#End Region


#Region "sample_door_request functions"


    ''' <summary>
    ''' Returns the request with the given id as a table holding its row, or a table with no rows if
    ''' nothing matches.
    ''' </summary>
    Public Shared Function get_sample_door_request_by_id(item_id As Int32) As DataTable

        Using dbcon As MySqlConnection = OpenDbConnection()

        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = item_id
            .CommandText = "SELECT sample_door_requests.* FROM sample_door_requests WHERE sample_door_requests.id = @id"
        End With

        Dim list_ds As New DataSet
        Dim list_da As New MySqlDataAdapter
        list_da.SelectCommand = cmd
        list_da.Fill(list_ds)

        dbcon.Close()
        dbcon.Dispose()
        Return list_ds.Tables(0)
        End Using

    End Function


    ''' <summary>
    ''' Follows the same ID 0 rule as save_retailer_display. An ID of 0 inserts the request and
    ''' returns the new id, and any other ID updates it and returns that same ID.
    ''' </summary>
    Public Shared Function save_sample_door_request(ByRef this_sample_door_request As sample_door_request) As Int32

        If this_sample_door_request.ID = 0 Then
            Return add_sample_door_request(this_sample_door_request)
        Else
            update_sample_door_request(this_sample_door_request)
            Return this_sample_door_request.ID
        End If

    End Function

    Private Shared Function add_sample_door_request(ByRef this_sample_door_request As sample_door_request) As Int32

        Using dbcon As MySqlConnection = OpenDbConnection()

        Dim cmd As New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_sample_door_request.active
            .Parameters.Add("@company_name", MySqlDbType.VarChar).Value = this_sample_door_request.company_name
            .Parameters.Add("@account_number", MySqlDbType.VarChar).Value = this_sample_door_request.account_number
            .Parameters.Add("@contact_name", MySqlDbType.VarChar).Value = this_sample_door_request.contact_name
            .Parameters.Add("@email", MySqlDbType.VarChar).Value = this_sample_door_request.email
            .Parameters.Add("@telephone", MySqlDbType.VarChar).Value = this_sample_door_request.telephone
            .Parameters.Add("@samples", MySqlDbType.Text).Value = this_sample_door_request.samples
            ' request_date is passed as a "yyyy-MM-dd HH:mm:ss" string, which drops fractions of a
            ' second, and a value that IsDate rejects is stored as NULL. The lock_timestamp below
            ' is passed in as given.
            If IsDate(this_sample_door_request.request_date) Then
                .Parameters.Add("@request_date", MySqlDbType.Timestamp).Value = CDate(this_sample_door_request.request_date).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@request_date", MySqlDbType.Timestamp).Value = DBNull.Value
            End If
            If IsDate(this_sample_door_request.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_sample_door_request.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_sample_door_request.lock_user_id

            .CommandText = "INSERT INTO sample_door_requests (active, company_name, account_number, contact_name, email, telephone, samples, request_date, lock_timestamp, lock_user_id) values (@active, @company_name, @account_number, @contact_name, @email, @telephone, @samples, @request_date, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()
        End With

        ' The id query must follow the INSERT on this still-open connection. Close and Dispose run
        ' before the DataSet is read, which is fine because the DataSet keeps its rows after the
        ' connection ends.
        cmd = Nothing
        Dim cmd2 As New MySqlCommand
        cmd2.Connection = dbcon
        cmd2.CommandText = "SELECT LAST_INSERT_ID()"

        Dim ds_last_insert_id As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd2
        da.Fill(ds_last_insert_id)

        dbcon.Close()
        dbcon.Dispose()

        Dim return_value As Int32 = 0
        If ds_last_insert_id.Tables(0).Rows.Count = 1 Then
            return_value = ds_last_insert_id.Tables(0).Rows(0).Item("LAST_INSERT_ID()")
        End If

        Return return_value
        End Using

    End Function

    ''' <summary>
    ''' Rewrites all ten columns of the matching request, with the same date handling as the insert.
    ''' </summary>
    Private Shared Sub update_sample_door_request(ByRef this_sample_door_request As sample_door_request)

        Using dbcon As MySqlConnection = OpenDbConnection()
        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_sample_door_request.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_sample_door_request.active
            .Parameters.Add("@company_name", MySqlDbType.VarChar).Value = this_sample_door_request.company_name
            .Parameters.Add("@account_number", MySqlDbType.VarChar).Value = this_sample_door_request.account_number
            .Parameters.Add("@contact_name", MySqlDbType.VarChar).Value = this_sample_door_request.contact_name
            .Parameters.Add("@email", MySqlDbType.VarChar).Value = this_sample_door_request.email
            .Parameters.Add("@telephone", MySqlDbType.VarChar).Value = this_sample_door_request.telephone
            .Parameters.Add("@samples", MySqlDbType.Text).Value = this_sample_door_request.samples
            If IsDate(this_sample_door_request.request_date) Then
                .Parameters.Add("@request_date", MySqlDbType.Timestamp).Value = CDate(this_sample_door_request.request_date).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@request_date", MySqlDbType.Timestamp).Value = DBNull.Value
            End If
            If IsDate(this_sample_door_request.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_sample_door_request.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_sample_door_request.lock_user_id

            .CommandText = "UPDATE sample_door_requests SET active=@active, company_name=@company_name, account_number=@account_number, contact_name=@contact_name, email=@email, telephone=@telephone, samples=@samples, request_date=@request_date, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            .ExecuteNonQuery()
        End With

        cmd = Nothing
        dbcon.Close()
        dbcon.Dispose()
        End Using

    End Sub


    ''' <summary>
    ''' Lists requests with active zero or above, newest request_date first. MySQL puts null dates
    ''' last in descending order.
    ''' </summary>
    Public Shared Function get_all_index_items_sample_door_request_collection() As DataTable

        Using dbcon As MySqlConnection = OpenDbConnection()

        Dim cmd As MySqlCommand = New MySqlCommand
        cmd.Connection = dbcon

        With cmd
            .CommandText = "SELECT sample_door_requests.* FROM sample_door_requests WHERE sample_door_requests.active >=0 ORDER BY sample_door_requests.request_date DESC"
        End With

        Dim list_ds As New DataSet
        Dim list_da As New MySqlDataAdapter
        list_da.SelectCommand = cmd
        list_da.Fill(list_ds)

        dbcon.Close()
        dbcon.Dispose()
        Return list_ds.Tables(0)
        End Using

    End Function




#End Region


End Class
