' Data-access routines for four record kinds (sample door requests, temporary retailers,
' email-retailer tracking rows and retailer-search tracking rows), each opening its own connection
' from OpenDbConnection, binding values as command parameters and handing rows back as a
' DataTable. Tracked records share a locking scheme made of active, lock_user_id and
' lock_timestamp columns: the expiry queries pick one row with active = -1 whose lock is more than
' an hour old, and the unlock routines reset lock_user_id to 0 and lock_timestamp to NULL for one
' user. The save routines choose insert or update by whether ID is 0. The filtered index queries
' accept a DataTable of filter rows and a trailing order clause, checking both against character
' patterns before splicing them into the SQL.
Imports Sydavia.modCurrencies
Imports System.Data
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions
Imports System.Text

Partial Public Class databutler

#Region "sample_door_request functions"

    Public Shared Function get_all_index_items_sample_door_request_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand

        With cmd
            .Connection = cn
            Dim sql As New System.Text.StringBuilder
            ' The active >=0 condition keeps out negative states such as -1, which the expiry
            ' query below treats as locked and unused.
            sql.Append("SELECT sample_door_requests.* FROM sample_door_requests WHERE sample_door_requests.active >=0")
            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count <> 0 Then
                    ' This leading AND joins the first filter to the base condition; the check
                    ' further down adds AND only from the second filter on, so exactly one AND
                    ' sits between each pair of conditions.
                    sql.Append(" AND")
                    Dim filter_index As Integer = 0
                    For Each dr_filter As DataRow In dt_list_filters.Rows
                        filter_index += 1
                        ' Column names and parameter suffixes go into the SQL text itself, so they
                        ' are limited to letters, digits, underscores, dots and (for columns)
                        ' backticks; anything else throws before the command runs.
                        If Not Regex.IsMatch(dr_filter("filter_column").ToString, "^[A-Za-z0-9_.`]+$") OrElse Not Regex.IsMatch(dr_filter("instructor_id").ToString, "^[A-Za-z0-9_]+$") Then
                            Throw New ArgumentException("Invalid filter definition")
                        End If
                        ' A value that IsNumeric accepts is bound as an integer, and CInt rounds
                        ' fractions to the nearest even whole number, so "2.5" is stored as 2 and
                        ' "3.5" as 4; every other value is bound as text.
                        If IsNumeric(dr_filter("filter_value").ToString) Then
                            .Parameters.Add("@filter_value_" & dr_filter("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(dr_filter("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & dr_filter("instructor_id").ToString, MySqlDbType.VarChar).Value = dr_filter("filter_value").ToString
                        End If
                        If filter_index > 1 Then sql.Append(" AND")

                        sql.Append(" " & dr_filter("filter_column").ToString & " = @filter_value_" & dr_filter("instructor_id").ToString)
                    Next
                End If
            End If
            ' The order clause is appended verbatim, so it may hold only letters, digits,
            ' underscores, dots, commas, backticks and whitespace; "ORDER BY name DESC" passes,
            ' while quotes, parentheses or semicolons throw. Nothing and the empty string both
            ' pass and add only a space.
            If Not IsNothing(order_string) AndAlso Not Regex.IsMatch(order_string, "^[A-Za-z0-9_.,`\s]*$") Then
                Throw New ArgumentException("Invalid order string")
            End If
            sql.Append(" " & order_string)

            .CommandText = sql.ToString

        End With

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        ' Fill runs the SELECT; ds.Tables(0) is its single result table and still exists when no
        ' rows match.
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Returns at most one row whose active flag is -1 and whose lock is more than an hour old.
    ''' There is no ORDER BY, so when several rows qualify, which one comes back is not fixed.
    ''' </summary>
    Public Shared Function get_expired_unused_sample_door_request_record() As DataTable

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = cn
        With cmd
            ' The cutoff is now minus one hour; the round trip through a formatted string drops
            ' fractions of a second. Example: at 14:30:10 the cutoff is 13:30:10, so a row locked
            ' at 13:15 qualifies and one locked at 13:45 does not.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            .CommandText = "SELECT sample_door_requests.* FROM sample_door_requests WHERE sample_door_requests.active =-1 AND sample_door_requests.lock_timestamp < @target_timestamp LIMIT 1"
        End With

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Releases every lock held by target_user_id by setting lock_user_id to 0 and lock_timestamp
    ''' to NULL. When target_lock_timestamp is given, only locks taken strictly before that moment
    ''' are released. Example: with 12:00, a lock from 11:59 is cleared and one from 12:00 stays.
    ''' </summary>
    Public Shared Sub sample_door_request_unlock_all_session_records(ByVal target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand

        With cmd
            .Connection = cn
            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id

            If Not IsNothing(target_lock_timestamp) Then
                ' The string must be a date that CDate can parse, otherwise an
                ' InvalidCastException is raised before any update runs.
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")

                .CommandText = "UPDATE sample_door_requests SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE sample_door_requests SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If
        End With

        ' The UPDATE runs through the adapter's Fill; it yields no rows and nothing is returned to
        ' the caller.
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        End Using

    End Sub
#End Region

#Region "temp_retailer functions"
    ''' <summary>
    ''' Returns at most one row for retailer_id, or an empty table when no temporary record exists
    ''' for it.
    ''' </summary>
    Public Shared Function get_temp_retailer_by_id(ByVal retailer_id As Integer) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand

        cmd.Connection = cn
        With cmd
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = retailer_id
            .CommandText = "SELECT temp_retailers.* FROM temp_retailers WHERE temp_retailers.retailer_id = @retailer_id LIMIT 1"
        End With

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Looks a temporary retailer up by its token. Rows saved with a blank token hold NULL, which
    ''' an equality test never matches, so those rows cannot be found this way.
    ''' </summary>
    Public Shared Function get_temp_retailer_by_update_token(ByVal update_token As String) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand

        cmd.Connection = cn
        With cmd
            .Parameters.Add("@update_token", MySqlDbType.VarChar).Value = update_token
            .CommandText = "SELECT temp_retailers.* FROM temp_retailers WHERE temp_retailers.update_token = @update_token LIMIT 1"
        End With

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Inserts a temporary retailer keyed by the caller's retailer_id; no key is generated for it
    ''' here. update_token must not be Nothing, since Trim is called on it.
    ''' </summary>
    Public Shared Sub add_temp_retailer(ByRef this_temp_retailer As temp_retailer)

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn

            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_temp_retailer.retailer_id

            ' A token that is empty or only whitespace is stored as NULL rather than as a string.
            If this_temp_retailer.update_token.Trim.Length <> 0 Then
                .Parameters.Add("@update_token", MySqlDbType.VarChar).Value = this_temp_retailer.update_token
            Else
                .Parameters.Add("@update_token", MySqlDbType.VarChar).Value = DBNull.Value
            End If

            .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_temp_retailer.name
            .Parameters.Add("@trading_name", MySqlDbType.VarChar).Value = this_temp_retailer.trading_name
            .Parameters.Add("@address_1", MySqlDbType.VarChar).Value = this_temp_retailer.address_1
            .Parameters.Add("@address_2", MySqlDbType.VarChar).Value = this_temp_retailer.address_2
            .Parameters.Add("@address_3", MySqlDbType.VarChar).Value = this_temp_retailer.address_3
            .Parameters.Add("@address_4", MySqlDbType.VarChar).Value = this_temp_retailer.address_4
            .Parameters.Add("@postcode", MySqlDbType.VarChar).Value = this_temp_retailer.postcode
            .Parameters.Add("@country", MySqlDbType.VarChar).Value = this_temp_retailer.country
            .Parameters.Add("@email", MySqlDbType.VarChar).Value = this_temp_retailer.email
            .Parameters.Add("@telephone", MySqlDbType.VarChar).Value = this_temp_retailer.telephone
            .Parameters.Add("@opening_hours_Mon", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Mon
            .Parameters.Add("@opening_hours_Tue", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Tue
            .Parameters.Add("@opening_hours_Wed", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Wed
            .Parameters.Add("@opening_hours_Thur", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Thur
            .Parameters.Add("@opening_hours_Fri", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Fri
            .Parameters.Add("@opening_hours_Sat", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Sat
            .Parameters.Add("@opening_hours_Sun", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Sun
            ' The description is bound as Text, unlike the other string fields, which are bound as
            ' VarChar.
            .Parameters.Add("@description", MySqlDbType.Text).Value = this_temp_retailer.description

            .CommandText = "INSERT INTO temp_retailers (retailer_id, update_token, name, trading_name, address_1, address_2, address_3, address_4, postcode, country, email, telephone, opening_hours_Mon, opening_hours_Tue, opening_hours_Wed, opening_hours_Thur, opening_hours_Fri, opening_hours_Sat, opening_hours_Sun, description) values (@retailer_id, @update_token, @name, @trading_name, @address_1, @address_2, @address_3, @address_4, @postcode, @country, @email, @telephone, @opening_hours_Mon, @opening_hours_Tue, @opening_hours_Wed, @opening_hours_Thur, @opening_hours_Fri, @opening_hours_Sat, @opening_hours_Sun, @description)"
            .ExecuteNonQuery()
        End With

        ' LAST_INSERT_ID reports the last generated key for a given connection, so this query uses
        ' the same connection as the insert above.
        Dim cmd1 As New MySqlCommand
        With cmd1
            .Connection = cn
            .CommandText = "SELECT LAST_INSERT_ID()"
        End With
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd1
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        End Using

    End Sub
    ''' <summary>
    ''' Overwrites every column of the row matching retailer_id. The key is also set to its own
    ''' value, so the row keeps its key; the token follows the same blank-becomes-NULL rule as on
    ''' insert.
    ''' </summary>
    Public Shared Sub update_temp_retailer(ByRef this_temp_retailer As temp_retailer)

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = cn

        With cmd
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_temp_retailer.retailer_id
            If this_temp_retailer.update_token.Trim.Length <> 0 Then
                .Parameters.Add("@update_token", MySqlDbType.VarChar).Value = this_temp_retailer.update_token
            Else
                .Parameters.Add("@update_token", MySqlDbType.VarChar).Value = DBNull.Value
            End If
            .Parameters.Add("@name", MySqlDbType.VarChar).Value = this_temp_retailer.name
            .Parameters.Add("@trading_name", MySqlDbType.VarChar).Value = this_temp_retailer.trading_name
            .Parameters.Add("@address_1", MySqlDbType.VarChar).Value = this_temp_retailer.address_1
            .Parameters.Add("@address_2", MySqlDbType.VarChar).Value = this_temp_retailer.address_2
            .Parameters.Add("@address_3", MySqlDbType.VarChar).Value = this_temp_retailer.address_3
            .Parameters.Add("@address_4", MySqlDbType.VarChar).Value = this_temp_retailer.address_4
            .Parameters.Add("@postcode", MySqlDbType.VarChar).Value = this_temp_retailer.postcode
            .Parameters.Add("@country", MySqlDbType.VarChar).Value = this_temp_retailer.country
            .Parameters.Add("@email", MySqlDbType.VarChar).Value = this_temp_retailer.email
            .Parameters.Add("@telephone", MySqlDbType.VarChar).Value = this_temp_retailer.telephone
            .Parameters.Add("@opening_hours_Mon", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Mon
            .Parameters.Add("@opening_hours_Tue", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Tue
            .Parameters.Add("@opening_hours_Wed", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Wed
            .Parameters.Add("@opening_hours_Thur", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Thur
            .Parameters.Add("@opening_hours_Fri", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Fri
            .Parameters.Add("@opening_hours_Sat", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Sat
            .Parameters.Add("@opening_hours_Sun", MySqlDbType.VarChar).Value = this_temp_retailer.opening_hours_Sun
            .Parameters.Add("@description", MySqlDbType.Text).Value = this_temp_retailer.description

            .CommandText = "UPDATE temp_retailers SET retailer_id=@retailer_id, update_token=@update_token, name=@name, trading_name=@trading_name, address_1=@address_1, address_2=@address_2, address_3=@address_3, address_4=@address_4, postcode=@postcode, country=@country, email=@email, telephone=@telephone, opening_hours_Mon=@opening_hours_Mon, opening_hours_Tue=@opening_hours_Tue, opening_hours_Wed=@opening_hours_Wed, opening_hours_Thur=@opening_hours_Thur, opening_hours_Fri=@opening_hours_Fri, opening_hours_Sat=@opening_hours_Sat, opening_hours_Sun=@opening_hours_Sun, description=@description WHERE retailer_id=@retailer_id"
            .ExecuteNonQuery()
        End With
        cn.Close()
        cn.Dispose()
        End Using

    End Sub
    ''' <summary>
    ''' retailer_id is untyped and is converted when bound to the Int16 parameter; every row with
    ''' that retailer_id is deleted, and a missing row is not an error.
    ''' </summary>
    Public Shared Sub delete_temp_retailer(ByVal retailer_id)

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand

        cmd.Connection = cn
        With cmd
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = retailer_id
            .CommandText = "DELETE FROM temp_retailers WHERE temp_retailers.retailer_id=@retailer_id"
        End With

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        End Using

    End Sub

#End Region

#Region "track_email_retailer functions"
    ''' <summary>
    ''' Filters only by id, with no LIMIT and no active check, so any matching row is returned
    ''' whatever its state.
    ''' </summary>
    Public Shared Function get_track_email_retailer_by_id(ByVal track_email_retailer_id As Integer) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand

        cmd.Connection = cn
        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = track_email_retailer_id
            .CommandText = "SELECT track_email_retailer.* FROM track_email_retailer WHERE track_email_retailer.id = @id"
        End With

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Chooses insert or update by ID: 0 means a new row, and the key generated by the insert is
    ''' returned; otherwise the row is updated and its existing ID is returned. The ID on the passed
    ''' object is not changed here, so callers take a new key from the return value.
    ''' </summary>
    Public Shared Function save_track_email_retailer(ByRef this_track_email_retailer As track_email_retailer) As Integer
        Dim return_int As Integer
        If this_track_email_retailer.ID = 0 Then
            return_int = add_track_email_retailer(this_track_email_retailer)
        Else
            update_track_email_retailer(this_track_email_retailer)
            return_int = this_track_email_retailer.ID
        End If

        Return return_int

    End Function

    ''' <summary>
    ''' Inserts one tracking row and returns its generated key, or 0 when the key query yields no
    ''' row.
    ''' </summary>
    Private Shared Function add_track_email_retailer(ByRef this_track_email_retailer As track_email_retailer) As Integer

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        With cmd
            .Connection = cn
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_track_email_retailer.active
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_track_email_retailer.retailer_id
            ' A tracked_timestamp that IsDate rejects, including an empty value, is stored as
            ' NULL; a valid one is normalised to "yyyy-MM-dd HH:mm:ss" text before binding.
            If IsDate(this_track_email_retailer.tracked_timestamp) Then
                .Parameters.Add("@tracked_timestamp", MySqlDbType.DateTime).Value = CDate(this_track_email_retailer.tracked_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@tracked_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            ' A lock_timestamp that passes IsDate is bound as given, without the reformatting
            ' applied to tracked_timestamp.
            If IsDate(this_track_email_retailer.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_track_email_retailer.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_track_email_retailer.lock_user_id

            .CommandText = "INSERT INTO track_email_retailer (active, retailer_id, tracked_timestamp, lock_timestamp, lock_user_id) VALUES (@active, @retailer_id, @tracked_timestamp, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()
        End With

        ' Runs on the same connection as the insert because LAST_INSERT_ID is tracked per
        ' connection.
        Dim cmd1 As New MySqlCommand
        With cmd1
            .Connection = cn
            .CommandText = "SELECT LAST_INSERT_ID()"
        End With
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd1
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

        Dim return_val As Integer = 0
        If ds.Tables(0).Rows.Count = 1 Then
            ' MySQL names the unaliased result column "LAST_INSERT_ID()", which is why that text
            ' is used as the column key. Example: if the insert got key 57, the single row holds
            ' 57 and 57 is returned.
            return_val = CInt(ds.Tables(0).Rows(0)("LAST_INSERT_ID()"))
        End If

        Return return_val
        End Using

    End Function

    ''' <summary>
    ''' Rewrites all five data columns of the row matching ID, using the same date rules as the
    ''' insert: timestamps IsDate rejects become NULL.
    ''' </summary>
    Private Shared Sub update_track_email_retailer(ByRef this_track_email_retailer As track_email_retailer)

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = cn

        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_track_email_retailer.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_track_email_retailer.active
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_track_email_retailer.retailer_id
            If IsDate(this_track_email_retailer.tracked_timestamp) Then
                .Parameters.Add("@tracked_timestamp", MySqlDbType.DateTime).Value = CDate(this_track_email_retailer.tracked_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@tracked_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            If IsDate(this_track_email_retailer.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_track_email_retailer.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_track_email_retailer.lock_user_id

            .CommandText = "UPDATE track_email_retailer SET active=@active, retailer_id=@retailer_id, tracked_timestamp=@tracked_timestamp, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
            .ExecuteNonQuery()
        End With
        cn.Close()
        cn.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Returns every row with a non-negative active flag, oldest tracked_timestamp first; rows
    ''' whose tracked_timestamp is NULL come first in MySQL's ascending order.
    ''' </summary>
    Public Shared Function get_all_index_items_track_email_retailer_collection() As DataTable

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = cn
        cmd.CommandText = "SELECT * FROM track_email_retailer WHERE active >=0 ORDER BY tracked_timestamp ASC"

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Narrower than the index list above: only rows with active exactly 1, in the same
    ''' oldest-first order.
    ''' </summary>
    Public Shared Function get_active_track_email_retailer_collections() As DataTable

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = cn
        cmd.CommandText = "SELECT * FROM track_email_retailer WHERE active=1 ORDER BY tracked_timestamp ASC"

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Uses the same filter and order-clause building as the sample door request version, with the
    ''' same AND joining and validation, but against track_email_retailer; the base condition names
    ''' active without a table prefix.
    ''' </summary>
    Public Shared Function get_all_index_items_track_email_retailer_collection_dt(ByVal order_string As String, Optional ByVal dt_list_filters As DataTable = Nothing) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand

        With cmd
            .Connection = cn
            Dim sql As New System.Text.StringBuilder
            sql.Append("SELECT track_email_retailer.* FROM track_email_retailer WHERE active >=0")
            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count <> 0 Then
                    sql.Append(" AND")
                    Dim filter_index As Integer = 0
                    For Each dr_filter As DataRow In dt_list_filters.Rows
                        filter_index += 1
                        If Not Regex.IsMatch(dr_filter("filter_column").ToString, "^[A-Za-z0-9_.`]+$") OrElse Not Regex.IsMatch(dr_filter("instructor_id").ToString, "^[A-Za-z0-9_]+$") Then
                            Throw New ArgumentException("Invalid filter definition")
                        End If
                        If IsNumeric(dr_filter("filter_value").ToString) Then
                            .Parameters.Add("@filter_value_" & dr_filter("instructor_id").ToString, MySqlDbType.Int16).Value = CInt(dr_filter("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & dr_filter("instructor_id").ToString, MySqlDbType.VarChar).Value = dr_filter("filter_value").ToString
                        End If
                        If filter_index > 1 Then sql.Append(" AND")

                        sql.Append(" " & dr_filter("filter_column").ToString & " = @filter_value_" & dr_filter("instructor_id").ToString)
                    Next
                End If
            End If
            If Not IsNothing(order_string) AndAlso Not Regex.IsMatch(order_string, "^[A-Za-z0-9_.,`\s]*$") Then
                Throw New ArgumentException("Invalid order string")
            End If
            sql.Append(" " & order_string)

            .CommandText = sql.ToString

        End With

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Same one-hour expiry rule as for sample door requests: returns at most one row with active =
    ''' -1 whose lock is older than now minus one hour.
    ''' </summary>
    Public Shared Function get_expired_unused_track_email_retailer_record() As DataTable

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = cn
        With cmd
            ' The cutoff is computed when the call is made, so repeated calls move the window
            ' forward with the clock.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            .CommandText = "SELECT track_email_retailer.* FROM track_email_retailer WHERE track_email_retailer.active =-1 AND track_email_retailer.lock_timestamp < @target_timestamp LIMIT 1"
        End With

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Clears lock_user_id and lock_timestamp on tracking rows locked by target_user_id; a given
    ''' timestamp limits this to locks taken strictly before it, and an unparseable timestamp throws
    ''' before the update runs.
    ''' </summary>
    Public Shared Sub track_email_retailer_unlock_all_session_records(ByVal target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand

        With cmd
            .Connection = cn
            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id

            If Not IsNothing(target_lock_timestamp) Then
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")

                .CommandText = "UPDATE track_email_retailer SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                .CommandText = "UPDATE track_email_retailer SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If
        End With

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()
        End Using

    End Sub

#End Region

#Region "track_retailer_search functions"
    ''' <summary>
    ''' Returns all rows with this id, with no active check, as an untyped DataTable.
    ''' </summary>
    Public Shared Function get_track_retailer_search_by_id(ByVal track_retailer_search_id As Integer) As DataTable

        Using cn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand

        cmd.Connection = cn
        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = track_retailer_search_id
            .CommandText = "SELECT track_retailer_search.* FROM track_retailer_search WHERE track_retailer_search.id = @id"
        End With

        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        Dim ds As New DataSet
        da.Fill(ds)
        cn.Close()
        cn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Follows the same ID-based dispatch as save_track_email_retailer: ID 0 inserts and returns
    ''' the key the add routine reports, while any other ID updates and returns that ID unchanged.
    ''' </summary>
    Public Shared Function save_track_retailer_search(ByRef this_track_retailer_search As track_retailer_search) As Integer
        Dim return_int As Integer
        If this_track_retailer_search.ID = 0 Then
            return_int = add_track_retailer_search(this_track_retailer_search)
        Else
            update_track_retailer_search(this_track_retailer_search)
            return_int = this_track_retailer_search.ID
        End If

        Return return_int

    End Function

#End Region

End Class
