Imports MySql.Data.MySqlClient
Imports System.Text

Partial Public Class databutler

    'KM - Guarantee Registration
    Public Shared Function get_all_index_items_km_guarantee_registration_collection_dt(order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable
        ' Builds a SELECT on km_guarantee_registrations, adds one equality test for each row of
        ' dt_list_filters, then appends order_string and returns the first table the adapter
        ' fills. Each filter row must supply filter_column, filter_value and instructor_id. The
        ' instructor_id value only names the parameter, so two filter rows with the same
        ' instructor_id would try to add the same parameter name.
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        ' this_command_with_connection is the same object as this_command, so parameters and text
        ' set through either name end up on the command the adapter runs.
        Dim this_command_with_connection = this_command
        this_command_with_connection.Connection = this_connection

        Dim this_stringbuilder As New StringBuilder
        ' active >= 0 keeps rows whose state is zero or positive and leaves out negative ones,
        ' such as the -1 that get_expired_unused_km_guarantee_registration_record looks for.
        this_stringbuilder.Append("SELECT km_guarantee_registrations.* FROM km_guarantee_registrations WHERE km_guarantee_registrations.active >=0")

        ' With no filter table, or with an empty one, the WHERE clause holds only the active test.
        If Not IsNothing(dt_list_filters) Then
            If dt_list_filters.Rows.Count <> 0 Then
                ' The first " AND" joins the active test to the first filter, and loop_count adds
                ' another " AND" before each later filter. Two filters give "active >=0 AND col1 =
                ' @filter_value_a AND col2 = @filter_value_b".
                this_stringbuilder.Append(" AND")
                Dim loop_count As Integer = 0
                For Each this_row As DataRow In dt_list_filters.Rows
                    loop_count = loop_count + 1
                    ' Values that IsNumeric accepts are converted to Integer and bound as Int16,
                    ' so "42" compares as a number. Anything else, such as "open", is bound as
                    ' VarChar text.
                    If IsNumeric(this_row("filter_value").ToString) = True Then
                        this_command_with_connection.Parameters.Add("@filter_value_" & this_row("instructor_id").ToString, MySqlDbType.Int16).Value = CType(this_row("filter_value").ToString, Integer)
                    Else
                        this_command_with_connection.Parameters.Add("@filter_value_" & this_row("instructor_id").ToString, MySqlDbType.VarChar).Value = this_row("filter_value").ToString
                    End If
                    If loop_count > 1 Then
                        this_stringbuilder.Append(" AND")
                    End If

                    ' filter_column goes into the SQL as written, while the value always goes
                    ' through the parameter named after instructor_id. For example, column
                    ' "status" with instructor_id 7 gives " status = @filter_value_7".
                    this_stringbuilder.Append(" " & this_row("filter_column").ToString & " = @filter_value_" & this_row("instructor_id").ToString)
                Next
            End If
        End If

        ' order_string is appended verbatim after a space, so the caller supplies the whole clause
        ' including ORDER BY. An empty string just leaves a trailing space.
        this_stringbuilder.Append(" " & order_string)
        this_command_with_connection.CommandText = this_stringbuilder.ToString

        ' Fill adds a table to the new DataSet, and Tables(0) returns it even when no rows match.
        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        ' The DataTable keeps its rows after the connection closes, so returning it after the
        ' explicit Close and Dispose still hands the caller the data.
        Return this_dataset.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns at most one registration that has active=-1 and a lock_timestamp more than an hour
    ''' old. There is no ORDER BY, so when several rows qualify the database decides which one comes
    ''' back.
    ''' </summary>
    Public Shared Function get_expired_unused_km_guarantee_registration_record() As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        this_command.Connection = this_connection

        ' The cutoff is the current local time minus one hour, formatted to whole seconds and
        ' parsed back with CDate, which drops fractions. At 14:30:15.789 the cutoff becomes
        ' 13:30:15, so a lock taken at 13:30:14 qualifies and one taken at 13:30:15 does not. Rows
        ' with a NULL lock_timestamp never pass the less-than test.
        this_command.Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss")) '(active=-1 & lock_timestamp < @target_timestamp)
        this_command.CommandText = "SELECT km_guarantee_registrations.* FROM km_guarantee_registrations WHERE km_guarantee_registrations.active =-1 AND km_guarantee_registrations.lock_timestamp < @target_timestamp LIMIT 1"
        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Releases registration locks held by target_user_id by setting lock_user_id to 0 and
    ''' lock_timestamp to NULL. When target_lock_timestamp is given, only locks older than that time
    ''' are released; without it, every lock the user holds is released.
    ''' </summary>
    Public Shared Sub km_guarantee_registration_unlock_all_session_records(target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        Dim this_command_with_connection = this_command
        this_command_with_connection.Connection = this_connection

        this_command_with_connection.Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id

        If Not IsNothing(target_lock_timestamp) Then
            ' The string must be something CType can turn into a Date, or the conversion throws
            ' before any SQL runs. It is then reformatted to whole seconds, so a value with
            ' fractional seconds is compared at second precision.
            this_command_with_connection.Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CType(target_lock_timestamp, Date).ToString("yyyy-MM-dd HH:mm:ss")
            this_command_with_connection.CommandText = "UPDATE km_guarantee_registrations SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
        Else
            this_command_with_connection.CommandText = "UPDATE km_guarantee_registrations SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
        End If

        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        ' The UPDATE runs through the adapter's Fill. It returns no result set, so the DataSet
        ' stays empty and is not used.
        this_adapter.SelectCommand = this_command
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        End Using

    End Sub

    'LIBRARY IMAGE
    Public Shared Function save_library_image(ByRef this_library_image As library_image) As Integer
        ' An ID of 0 marks an unsaved image, which is inserted and its new key returned. Any other
        ' ID updates that row and returns the ID unchanged. The new key is not written back to the
        ' object, so callers must use the return value.
        If this_library_image.ID = 0 Then
            Return add_library_image(this_library_image)
        Else
            update_library_image(this_library_image)
            Return this_library_image.ID
        End If
    End Function
    ''' <summary>
    ''' Inserts one library_images row from the object's fields, then reads the key MySQL generated
    ''' for it. Returns 0 if that read does not yield exactly one row.
    ''' </summary>
    Private Shared Function add_library_image(ByRef this_library_image As library_image) As Integer
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        this_command.Connection = this_connection
        this_command.Parameters.Add("@original_filename", MySqlDbType.VarChar).Value = this_library_image.original_filename
        this_command.Parameters.Add("@resolution", MySqlDbType.VarChar).Value = this_library_image.resolution
        this_command.Parameters.Add("@photographer", MySqlDbType.VarChar).Value = this_library_image.photographer
        this_command.Parameters.Add("@retouched", MySqlDbType.Int16).Value = this_library_image.retouched
        this_command.Parameters.Add("@description", MySqlDbType.Text).Value = this_library_image.description
        this_command.Parameters.Add("@sydavia_premium", MySqlDbType.Int16).Value = this_library_image.sydavia_premium
        this_command.Parameters.Add("@real_kitchen", MySqlDbType.Int16).Value = this_library_image.real_kitchen
        this_command.Parameters.Add("@seasonal_content", MySqlDbType.Int16).Value = this_library_image.seasonal_content
        this_command.Parameters.Add("@publish", MySqlDbType.Int16).Value = this_library_image.publish
        ' IsDate is checked separately for each date field. A missing or unparsable value is
        ' stored as a NULL column instead of the object's value.
        If IsDate(this_library_image.original_file_date) Then
            this_command.Parameters.Add("@original_file_date", MySqlDbType.Date).Value = this_library_image.original_file_date
        Else
            this_command.Parameters.Add("@original_file_date", MySqlDbType.Date).Value = DBNull.Value
        End If
        If IsDate(this_library_image.shoot_date) Then
            this_command.Parameters.Add("@shoot_date", MySqlDbType.Date).Value = this_library_image.shoot_date
        Else
            this_command.Parameters.Add("@shoot_date", MySqlDbType.Date).Value = DBNull.Value
        End If
        If IsDate(this_library_image.discontinued_date) Then
            this_command.Parameters.Add("@discontinued_date", MySqlDbType.Date).Value = this_library_image.discontinued_date
        Else
            this_command.Parameters.Add("@discontinued_date", MySqlDbType.Date).Value = DBNull.Value
        End If
        If IsDate(this_library_image.availability_date) Then
            this_command.Parameters.Add("@availability_date", MySqlDbType.Date).Value = this_library_image.availability_date
        Else
            this_command.Parameters.Add("@availability_date", MySqlDbType.Date).Value = DBNull.Value
        End If
        this_command.CommandText = "INSERT INTO library_images (original_filename, resolution, photographer, retouched, description, sydavia_premium, real_kitchen, seasonal_content, publish, original_file_date, shoot_date, discontinued_date, availability_date) values (@original_filename, @resolution, @photographer, @retouched, @description, @sydavia_premium, @real_kitchen, @seasonal_content, @publish, @original_file_date, @shoot_date, @discontinued_date, @availability_date)"

        ' ExecuteNonQuery needs an open connection, so this relies on OpenDbConnection returning
        ' one that is already open.
        this_command.ExecuteNonQuery()
        this_command = Nothing
        ' MySQL tracks LAST_INSERT_ID per connection, so this query must run on the same
        ' connection as the INSERT and before that connection is closed. On another connection it
        ' would not report this row's key.
        Dim this_command_last_insert_rowid As New MySqlCommand
        this_command_last_insert_rowid.Connection = this_connection
        this_command_last_insert_rowid.CommandText = "SELECT LAST_INSERT_ID()"
        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command_last_insert_rowid
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()

        Dim this_newly_added_id As Integer = 0

        ' With exactly one row, the key is read from the column named by the expression
        ' "LAST_INSERT_ID()". Otherwise the method returns 0, which save_library_image passes
        ' straight back to its caller.
        If this_dataset.Tables(0).Rows.Count = 1 Then
            this_newly_added_id = this_dataset.Tables(0).Rows(0)("LAST_INSERT_ID()")
        End If

        Return this_newly_added_id
        End Using
    End Function

    ''' <summary>
    ''' Rewrites the library_images row whose id matches the object's ID, using the same NULL rule
    ''' for dates as the insert. If no row has that ID, nothing changes and the call still
    ''' completes.
    ''' </summary>
    Private Shared Sub update_library_image(ByRef this_library_image As library_image)
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand

        this_command.Connection = this_connection
        this_command.Parameters.Add("@id", MySqlDbType.Int16).Value = this_library_image.ID
        this_command.Parameters.Add("@original_filename", MySqlDbType.VarChar).Value = this_library_image.original_filename
        this_command.Parameters.Add("@resolution", MySqlDbType.VarChar).Value = this_library_image.resolution
        this_command.Parameters.Add("@photographer", MySqlDbType.VarChar).Value = this_library_image.photographer
        this_command.Parameters.Add("@retouched", MySqlDbType.Int16).Value = this_library_image.retouched
        this_command.Parameters.Add("@description", MySqlDbType.Text).Value = this_library_image.description
        this_command.Parameters.Add("@sydavia_premium", MySqlDbType.Int16).Value = this_library_image.sydavia_premium
        this_command.Parameters.Add("@real_kitchen", MySqlDbType.Int16).Value = this_library_image.real_kitchen
        this_command.Parameters.Add("@seasonal_content", MySqlDbType.Int16).Value = this_library_image.seasonal_content
        this_command.Parameters.Add("@publish", MySqlDbType.Int16).Value = this_library_image.publish
        If IsDate(this_library_image.original_file_date) Then
            this_command.Parameters.Add("@original_file_date", MySqlDbType.Date).Value = this_library_image.original_file_date
        Else
            this_command.Parameters.Add("@original_file_date", MySqlDbType.Date).Value = DBNull.Value
        End If
        If IsDate(this_library_image.shoot_date) Then
            this_command.Parameters.Add("@shoot_date", MySqlDbType.Date).Value = this_library_image.shoot_date
        Else
            this_command.Parameters.Add("@shoot_date", MySqlDbType.Date).Value = DBNull.Value
        End If
        If IsDate(this_library_image.discontinued_date) Then
            this_command.Parameters.Add("@discontinued_date", MySqlDbType.Date).Value = this_library_image.discontinued_date
        Else
            this_command.Parameters.Add("@discontinued_date", MySqlDbType.Date).Value = DBNull.Value
        End If
        If IsDate(this_library_image.availability_date) Then
            this_command.Parameters.Add("@availability_date", MySqlDbType.Date).Value = this_library_image.availability_date
        Else
            this_command.Parameters.Add("@availability_date", MySqlDbType.Date).Value = DBNull.Value
        End If
        ' All thirteen columns are overwritten. Text fields left empty on the object replace the
        ' stored values, and dates that fail IsDate clear the stored dates to NULL.
        this_command.CommandText = "UPDATE library_images SET original_filename=@original_filename, resolution=@resolution, photographer=@photographer, retouched=@retouched, description=@description, sydavia_premium=@sydavia_premium, real_kitchen=@real_kitchen, seasonal_content=@seasonal_content, publish=@publish, original_file_date=@original_file_date, shoot_date=@shoot_date, discontinued_date=@discontinued_date, availability_date=@availability_date WHERE id=@id"
        this_command.ExecuteNonQuery()
        this_command = Nothing

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Deletes the library_images row whose id equals product_image_id, using the same statement
    ''' that delete_library_image runs.
    ''' </summary>
    Public Shared Sub delete_product_image(product_image_id As Integer)
        Using this_connection As MySqlConnection = OpenDbConnection()

        Dim this_command As New MySqlCommand() With {.Connection = this_connection}
        this_command.Parameters.Add("@id", MySqlDbType.Int16).Value = product_image_id
        this_command.CommandText = "DELETE FROM library_images WHERE id=@id"
        this_command.ExecuteNonQuery()

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Returns the library_images row with the given id, or an empty table when none exists.
    ''' </summary>
    Public Shared Function get_library_image_by_id(image_id As Integer) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        this_command.Connection = this_connection
        Dim this_command_with_connection = this_command
        this_command_with_connection.Parameters.Add("@id", MySqlDbType.Int16).Value = image_id
        this_command_with_connection.CommandText = "SELECT library_images.* FROM library_images WHERE library_images.id = @id"

        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns every library_images row in ascending id order, with no active or publish filter.
    ''' </summary>
    Public Shared Function get_all_index_items_library_image_collection() As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        this_command.Connection = this_connection
        this_command.CommandText = "SELECT * FROM library_images ORDER BY id ASC"

        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Finds images through two nested IN lookups: products in the range, then their product_images
    ''' links, then the library_images those links name. Because IN only tests membership, an image
    ''' linked to several products in the range still appears once.
    ''' </summary>
    Public Shared Function get_library_images_by_range(range_id As Integer) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        this_command.Connection = this_connection
        Dim this_command_with_connection = this_command
        this_command_with_connection.Parameters.Add("@range_id", MySqlDbType.Int16).Value = range_id

        Dim this_stringbuilder As New StringBuilder
        this_stringbuilder.Append("SELECT * FROM library_images WHERE library_images.id IN (SELECT product_images.image_id FROM product_images WHERE product_images.product_id IN (select products.id FROM products WHERE products.range_id=@range_id)) ORDER BY library_images.id ASC")

        this_command_with_connection.CommandText = this_stringbuilder.ToString

        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        End Using
    End Function

    Public Shared Function get_library_images_by_range_csv(range_id_csv As String) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        With this_command
            Dim condition_block As String = String.Empty
            ' Split on an empty string still returns one empty element, so an empty csv yields a
            ' single condition that compares range_id with an empty value.
            Dim range_id_values As String() = Split(range_id_csv, ",")
            Dim range_conditions As New List(Of String)
            For range_index As Integer = 0 To range_id_values.Length - 1
                .Parameters.Add("@range_id_" & range_index, MySqlDbType.VarChar).Value = Trim(range_id_values(range_index))
                range_conditions.Add("products.range_id=@range_id_" & range_index)
            Next
            ' This OR list is the only condition in the innermost subquery's WHERE, so it needs no
            ' parentheses of its own.
            condition_block = " " & String.Join(" OR ", range_conditions)
            .Connection = this_connection
            Dim this_stringbuilder As New StringBuilder
            this_stringbuilder.Append("SELECT * FROM library_images WHERE library_images.id IN (SELECT product_images.image_id FROM product_images WHERE product_images.product_id IN (select products.id FROM products WHERE " & condition_block & ")) ORDER BY library_images.id ASC")

            .CommandText = this_stringbuilder.ToString
        End With

        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        End Using
    End Function

    Public Shared Function get_library_images_by_image_id_csv(image_id_csv As String) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        With this_command
            Dim condition_block As String = String.Empty
            Dim image_id_values As String() = Split(image_id_csv, ",")
            Dim image_id_conditions As New List(Of String)
            For image_index As Integer = 0 To image_id_values.Length - 1
                .Parameters.Add("@image_id_" & image_index, MySqlDbType.VarChar).Value = Trim(image_id_values(image_index))
                image_id_conditions.Add("id=@image_id_" & image_index)
            Next
            ' The parentheses keep the OR list together as one group, so any AND condition added
            ' to this WHERE clause would apply to the whole list.
            condition_block = "(" & String.Join(" OR ", image_id_conditions) & ")"
            .Connection = this_connection
            .CommandText = "SELECT * FROM library_images WHERE " & condition_block & " ORDER BY id ASC"
        End With

        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Removes the library_images row with the given id; an id that does not exist deletes nothing.
    ''' </summary>
    Public Shared Sub delete_library_image(library_image_id As Integer)
        Using this_connection As MySqlConnection = OpenDbConnection()

        Dim this_command As New MySqlCommand() With {.Connection = this_connection}
        this_command.Parameters.Add("@id", MySqlDbType.Int16).Value = library_image_id
        this_command.CommandText = "DELETE FROM library_images WHERE id=@id"
        this_command.ExecuteNonQuery()

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Finds library images whose resolution equals the pending image's resolution and whose
    ''' original_filename, without its last extension, equals pending_image_file_name. Results are
    ''' sorted by filename.
    ''' </summary>
    Public Shared Function get_library_image_matches_with_pending_image(pending_image_file_name As String, pending_image_file_resolution As String) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        this_command.Connection = this_connection
        Dim this_command_with_connection = this_command
        this_command_with_connection.Parameters.Add("@pending_image_file_name", MySqlDbType.VarChar).Value = pending_image_file_name
        this_command_with_connection.Parameters.Add("@pending_image_file_resolution", MySqlDbType.VarChar).Value = pending_image_file_resolution

        Dim this_stringbuilder As New StringBuilder
        this_stringbuilder.Append("SELECT * FROM library_images WHERE ")
        this_stringbuilder.Append("library_images.resolution=@pending_image_file_resolution ")
        this_stringbuilder.Append("AND ")
        ' The dot count is LENGTH minus the LENGTH with all dots removed, and SUBSTRING_INDEX
        ' keeps everything before that many dots, which is everything before the last one.
        ' "kitchen.main.jpg" has 2 dots and yields "kitchen.main". A name with no dot gives a
        ' count of 0, for which SUBSTRING_INDEX returns an empty string, so such rows match only
        ' an empty pending name.
        this_stringbuilder.Append("SUBSTRING_INDEX(library_images.original_filename, "".""," & " LENGTH(`original_filename`)" & " - LENGTH(REPLACE(`original_filename`, '.', ''))" & ") = @pending_image_file_name ")

        this_stringbuilder.Append("ORDER BY library_images.original_filename ASC")

        this_command_with_connection.CommandText = this_stringbuilder.ToString

        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        End Using
    End Function


    'LIBRARY PERMISSION
    Public Shared Function get_library_permission_by_id(library_permission_id As Integer) As DataTable
        ' Returns the library_permissions row with the given id plus its collection's name. The
        ' LEFT JOIN keeps the permission when no collection matches, and collection_name is then
        ' NULL.
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        this_command.Connection = this_connection
        Dim this_command_with_connection = this_command
        this_command_with_connection.Parameters.Add("@id", MySqlDbType.Int16).Value = library_permission_id

        Dim this_stringbuilder As New StringBuilder
        this_stringbuilder.Append("SELECT ")
        this_stringbuilder.Append("library_permissions.*, ")
        this_stringbuilder.Append("collections.collection_name AS collection_name ")
        this_stringbuilder.Append("FROM library_permissions ")
        this_stringbuilder.Append("LEFT JOIN collections ON collections.id = library_permissions.collection_id ")
        this_stringbuilder.Append("WHERE library_permissions.id = @id ORDER BY collection_name ASC")

        this_command_with_connection.CommandText = this_stringbuilder.ToString

        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Follows the same save pattern as save_library_image: ID 0 inserts and returns the generated
    ''' key, and any other ID updates and returns that ID.
    ''' </summary>
    Public Shared Function save_library_permission(ByRef this_library_permission As library_permission) As Integer
        If this_library_permission.ID = 0 Then
            Return add_library_permission(this_library_permission)
        Else
            update_library_permission(this_library_permission)
            Return this_library_permission.ID
        End If
    End Function
    Private Shared Function add_library_permission(ByRef this_library_permission As library_permission) As Integer
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        this_command.Connection = this_connection
        this_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_library_permission.active
        this_command.Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_library_permission.retailer_id
        this_command.Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_library_permission.collection_id
        ' lock_timestamp is stored as a DATETIME when IsDate accepts it and as NULL otherwise, so
        ' an unlocked permission can be saved with an empty timestamp.
        If IsDate(this_library_permission.lock_timestamp) Then
            this_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_library_permission.lock_timestamp
        Else
            this_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        this_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_library_permission.lock_user_id
        this_command.CommandText = "INSERT INTO library_permissions (active, retailer_id, collection_id, lock_timestamp, lock_user_id) values (@active, @retailer_id, @collection_id, @lock_timestamp, @lock_user_id)"

        this_command.ExecuteNonQuery()
        this_command = Nothing
        Dim this_command_last_insert_rowid As New MySqlCommand
        this_command_last_insert_rowid.Connection = this_connection
        ' As in add_library_image, the key query shares the INSERT's connection, and any result
        ' other than exactly one row makes the method return 0.
        this_command_last_insert_rowid.CommandText = "SELECT LAST_INSERT_ID()"
        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command_last_insert_rowid
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()

        Dim this_newly_added_id As Integer = 0

        If this_dataset.Tables(0).Rows.Count = 1 Then
            this_newly_added_id = this_dataset.Tables(0).Rows(0)("LAST_INSERT_ID()")
        End If

        Return this_newly_added_id
        End Using
    End Function

    ''' <summary>
    ''' Overwrites all five stored fields of the permission whose id matches ID, including both lock
    ''' fields. Releasing a lock therefore means saving with an empty lock_timestamp and the
    ''' lock_user_id that should remain.
    ''' </summary>
    Private Shared Sub update_library_permission(ByRef this_library_permission As library_permission)
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        this_command.Connection = this_connection
        this_command.Parameters.Add("@id", MySqlDbType.Int16).Value = this_library_permission.ID
        this_command.Parameters.Add("@active", MySqlDbType.Int16).Value = this_library_permission.active
        this_command.Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_library_permission.retailer_id
        this_command.Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_library_permission.collection_id
        If IsDate(this_library_permission.lock_timestamp) Then
            this_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_library_permission.lock_timestamp
        Else
            this_command.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        this_command.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_library_permission.lock_user_id
        this_command.CommandText = "UPDATE library_permissions SET active=@active, retailer_id=@retailer_id, collection_id=@collection_id, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
        this_command.ExecuteNonQuery()
        this_command = Nothing

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        End Using
    End Sub

    'NOTE the datastate values relate to the ACTIVE and PUBLIC state fields.
    Public Shared Function get_library_permissions_by_retailer_id(retailer_id As Integer, Optional data_active_state As Integer = 0, Optional data_public_state As Integer = 0) As DataTable
        ' Returns a retailer's permissions with their collection names, filtered by the two state
        ' flags. 0 and 0 keeps rows where both the permission and its collection have active zero
        ' or more. 1 and 0 keeps only active=1 on both, and 1 and 1 also requires
        ' collections.public_item=1.
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        this_command.Connection = this_connection
        Dim this_command_with_connection = this_command
        this_command_with_connection.Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = retailer_id

        Dim this_stringbuilder As New StringBuilder
        ' Only these three flag combinations build a query. Any other pair, such as 0 and 1,
        ' leaves the builder empty, and the command then runs with empty text.
        If data_active_state = 0 And data_public_state = 0 Then
            this_stringbuilder.Append("SELECT ")
            this_stringbuilder.Append("library_permissions.*, ")
            this_stringbuilder.Append("collections.collection_name AS collection_name ")
            this_stringbuilder.Append("FROM library_permissions ")
            this_stringbuilder.Append("LEFT JOIN collections ON collections.id = library_permissions.collection_id ")
            ' The join is a LEFT JOIN, but the test on collections.active is not true when no
            ' collection row matches. Permissions without a collection therefore drop out in every
            ' branch.
            this_stringbuilder.Append("WHERE library_permissions.active >= 0 AND library_permissions.retailer_id=@retailer_id AND collections.active >=0 ORDER BY collection_name ASC")
        ElseIf data_active_state = 1 And data_public_state = 0 Then
            this_stringbuilder.Append("SELECT ")
            this_stringbuilder.Append("library_permissions.*, ")
            this_stringbuilder.Append("collections.collection_name AS collection_name ")
            this_stringbuilder.Append("FROM library_permissions ")
            this_stringbuilder.Append("LEFT JOIN collections ON collections.id = library_permissions.collection_id ")
            this_stringbuilder.Append("WHERE library_permissions.active=1 AND library_permissions.retailer_id=@retailer_id AND collections.active=1 ORDER BY collection_name ASC")
        ElseIf data_active_state = 1 And data_public_state = 1 Then
            this_stringbuilder.Append("SELECT ")
            this_stringbuilder.Append("library_permissions.*, ")
            this_stringbuilder.Append("collections.collection_name AS collection_name ")
            this_stringbuilder.Append("FROM library_permissions ")
            this_stringbuilder.Append("LEFT JOIN collections ON collections.id = library_permissions.collection_id ")
            this_stringbuilder.Append("WHERE library_permissions.active=1 AND library_permissions.retailer_id=@retailer_id AND collections.active=1 AND collections.public_item=1 ORDER BY collection_name ASC")
        End If


        this_command_with_connection.CommandText = this_stringbuilder.ToString

        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Looks up a retailer's permission for one collection, using the same zero-or-more active rule
    ''' as the default branch of get_library_permissions_by_retailer_id. An empty table means no
    ''' such permission exists, and several rows come back if several permissions share the pair.
    ''' </summary>
    Public Shared Function get_library_permission_by_retailer_and_collection(target_retailer_id As Integer, target_collection_id As Integer) As DataTable
        Using this_connection As MySqlConnection = OpenDbConnection()
        Dim this_command As New MySqlCommand
        this_command.Connection = this_connection
        Dim this_command_with_connection = this_command
        this_command_with_connection.Parameters.Add("@target_retailer_id", MySqlDbType.Int16).Value = target_retailer_id
        this_command_with_connection.Parameters.Add("@target_collection_id", MySqlDbType.Int16).Value = target_collection_id

        Dim this_stringbuilder As New StringBuilder
        this_stringbuilder.Append("SELECT ")
        this_stringbuilder.Append("library_permissions.*, ")
        this_stringbuilder.Append("collections.collection_name AS collection_name ")
        this_stringbuilder.Append("FROM library_permissions ")
        this_stringbuilder.Append("LEFT JOIN collections ON collections.id = library_permissions.collection_id ")
        this_stringbuilder.Append("WHERE library_permissions.active >= 0 AND library_permissions.retailer_id=@target_retailer_id AND library_permissions.collection_id=@target_collection_id AND collections.active >=0 ORDER BY collection_name ASC")

        this_command_with_connection.CommandText = this_stringbuilder.ToString

        Dim this_dataset As New DataSet
        Dim this_adapter As New MySqlDataAdapter
        this_adapter.SelectCommand = this_command
        this_adapter.Fill(this_dataset)

        'close and dispose the connection
        this_connection.Close()
        this_connection.Dispose()
        Return this_dataset.Tables(0)
        End Using
    End Function

End Class
