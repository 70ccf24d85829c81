' Reads and writes user_base rows in a MySQL database, with each method opening its own connection
' through OpenDbConnection, building a parameterised command and either filling a DataSet
' (returning its first table) or running a write. Lookups join user_types so each row also carries
' user_type_name. save_user is the entry point for writes and routes to add_user or update_user by
' the record's ID. The active column splits rows three ways: 0 and 1 are chosen by the
' active_filter lookups, most listing queries keep active >= 0, and only
' get_expired_unused_user_record looks for -1. No state is kept between calls, so the methods can
' be called in any order.
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Data
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.Web
Imports System.Drawing.Imaging
Imports Newtonsoft
Imports System.Web.Script.Serialization

Partial Public Class databutler

    ''' <summary>
    ''' Returns every user row with exactly this email, filtered by active_filter (0 = inactive
    ''' only, 1 = active only, 2 = any), sorted by first name; an email that matches nothing gives
    ''' an empty table, not an error.
    ''' </summary>
    Public Shared Function get_user_by_email(ByVal email As String, ByVal active_filter As Integer) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim comm_get_data As New MySqlCommand
        With comm_get_data
            .Connection = conn

            .Parameters.Add("@email", MySqlDbType.VarChar).Value = email

            ' Only 0, 1 and 2 set a query here; any other active_filter value leaves CommandText
            ' empty before the adapter runs it.
            Select Case active_filter
                Case 0
                    ' Inactive 
                    .CommandText = "SELECT user_base.*, user_types.type_name " &
                        "AS user_type_name FROM user_base LEFT JOIN user_types " &
                        "ON user_base.user_type=user_types.id WHERE user_base.email=@email " &
                        "AND user_base.active=0 " &
                        "ORDER BY user_base.first_name ASC"
                Case 1
                    ' Active Only 
                    .CommandText = "SELECT user_base.*, user_types.type_name " &
                        "AS user_type_name FROM user_base LEFT JOIN user_types " &
                        "ON user_base.user_type=user_types.id WHERE user_base.email=@email " &
                        "AND user_base.active=1 " &
                        "ORDER BY user_base.first_name ASC"

                Case 2
                    ' All
                    .CommandText = "SELECT user_base.*, user_types.type_name " &
                        "AS user_type_name FROM user_base LEFT JOIN user_types " &
                        "ON user_base.user_type=user_types.id WHERE user_base.email=@email " &
                        "ORDER BY user_base.first_name ASC"

            End Select

        End With

        ' The adapter opens nothing new: it runs the select on conn and puts the rows in the
        ' DataSet's first table, which is what the method returns.
        Dim ds As New DataSet
        Dim da_get_data As New MySqlDataAdapter()
        da_get_data.SelectCommand = comm_get_data
        da_get_data.Fill(ds)
        ' Closing here is harmless because the rows already sit in the detached DataSet; the Using
        ' block disposes the connection again at End Using.
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Same lookup as get_user_by_email but keyed on reset_token, so a token shared by several rows
    ''' returns all of them in first-name order.
    ''' </summary>
    Public Shared Function get_user_by_reset_token(ByVal reset_token As String, ByVal active_filter As Integer) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim comm_get_data As New MySqlCommand
        With comm_get_data
            .Connection = conn

            .Parameters.Add("@reset_token", MySqlDbType.VarChar).Value = reset_token

            ' Filter values follow the same 0/1/2 scheme as the email lookup; other values leave
            ' the command without text.
            Select Case active_filter
                Case 0
                    ' Inactive 
                    .CommandText = "SELECT user_base.*, user_types.type_name " &
                        "AS user_type_name FROM user_base LEFT JOIN user_types " &
                        "ON user_base.user_type=user_types.id WHERE user_base.reset_token=@reset_token " &
                        "AND user_base.active=0 " &
                        "ORDER BY user_base.first_name ASC"
                Case 1
                    ' Active Only 
                    .CommandText = "SELECT user_base.*, user_types.type_name " &
                        "AS user_type_name FROM user_base LEFT JOIN user_types " &
                        "ON user_base.user_type=user_types.id WHERE user_base.reset_token=@reset_token " &
                        "AND user_base.active=1 " &
                        "ORDER BY user_base.first_name ASC"

                Case 2
                    ' All
                    .CommandText = "SELECT user_base.*, user_types.type_name " &
                        "AS user_type_name FROM user_base LEFT JOIN user_types " &
                        "ON user_base.user_type=user_types.id WHERE user_base.reset_token=@reset_token " &
                        "ORDER BY user_base.first_name ASC"

            End Select

        End With

        Dim ds As New DataSet
        Dim da_get_data As New MySqlDataAdapter()
        da_get_data.SelectCommand = comm_get_data
        da_get_data.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Same lookup again, keyed on auto_login_key; the caller decides what to do when the table has
    ''' zero or several rows.
    ''' </summary>
    Public Shared Function get_user_by_auto_login_key(ByVal auto_login_key As String, ByVal active_filter As Integer) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim comm_get_data As New MySqlCommand
        With comm_get_data
            .Connection = conn

            .Parameters.Add("@auto_login_key", MySqlDbType.VarChar).Value = auto_login_key

            ' 0 selects active=0, 1 selects active=1 and 2 drops the active condition; nothing
            ' else is handled.
            Select Case active_filter
                Case 0
                    ' Inactive 
                    .CommandText = "SELECT user_base.*, user_types.type_name " &
                        "AS user_type_name FROM user_base LEFT JOIN user_types " &
                        "ON user_base.user_type=user_types.id WHERE user_base.auto_login_key=@auto_login_key " &
                        "AND user_base.active=0 " &
                        "ORDER BY user_base.first_name ASC"
                Case 1
                    ' Active Only 
                    .CommandText = "SELECT user_base.*, user_types.type_name " &
                        "AS user_type_name FROM user_base LEFT JOIN user_types " &
                        "ON user_base.user_type=user_types.id WHERE user_base.auto_login_key=@auto_login_key " &
                        "AND user_base.active=1 " &
                        "ORDER BY user_base.first_name ASC"

                Case 2
                    ' All
                    .CommandText = "SELECT user_base.*, user_types.type_name " &
                        "AS user_type_name FROM user_base LEFT JOIN user_types " &
                        "ON user_base.user_type=user_types.id WHERE user_base.auto_login_key=@auto_login_key " &
                        "ORDER BY user_base.first_name ASC"

            End Select

        End With

        Dim ds As New DataSet
        Dim da_get_data As New MySqlDataAdapter()
        da_get_data.SelectCommand = comm_get_data
        da_get_data.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' An ID of 0 marks a record not yet stored; any other ID is treated as an existing row to
    ''' overwrite.
    ''' </summary>
    Public Shared Function save_user(ByRef this_user As user_base) As Integer

        ' For a new record the returned value is the id MySQL assigned, and this_user.ID itself is
        ' not changed by add_user, so callers must use the return value.
        If this_user.ID = 0 Then

            'insert new record
            Return add_user(this_user)

        Else

            'update existing record
            update_user(this_user)
            ' update_user returns nothing, so the existing ID is echoed back to give both branches
            ' the same result shape.
            Return this_user.ID

        End If

    End Function

    ''' <summary>
    ''' Inserts a user with an explicit id taken from this_user.ID instead of letting the database
    ''' assign one, for example to recreate a row under a known id.
    ''' </summary>
    Public Shared Sub add_user_with_id(ByRef this_user As user_base)
        Using conn As MySqlConnection = OpenDbConnection()

        Dim comm_add_data As New MySqlCommand
        comm_add_data.Connection = conn

        comm_add_data.Parameters.Add("@id", MySqlDbType.Int16).Value = this_user.ID
        comm_add_data.Parameters.Add("@user_type", MySqlDbType.Int16).Value = this_user.user_type
        comm_add_data.Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_user.retailer_id
        comm_add_data.Parameters.Add("@active", MySqlDbType.Int16).Value = this_user.active
        comm_add_data.Parameters.Add("@first_name", MySqlDbType.VarChar).Value = this_user.first_name
        comm_add_data.Parameters.Add("@surname", MySqlDbType.VarChar).Value = this_user.surname
        comm_add_data.Parameters.Add("@email", MySqlDbType.VarChar).Value = this_user.email
        comm_add_data.Parameters.Add("@password", MySqlDbType.VarChar).Value = this_user.password
        comm_add_data.Parameters.Add("@salt", MySqlDbType.VarChar).Value = this_user.salt
        comm_add_data.Parameters.Add("@reset_token", MySqlDbType.VarChar).Value = this_user.reset_token
        ' IsDate accepts a Date or a string that parses as one; anything else, including Nothing,
        ' is stored as SQL NULL.
        If IsDate(this_user.reset_request_timestamp) Then
            comm_add_data.Parameters.Add("@reset_request_timestamp", MySqlDbType.Datetime).Value = this_user.reset_request_timestamp
        Else
            comm_add_data.Parameters.Add("@reset_request_timestamp", MySqlDbType.Datetime).Value = DBNull.Value
        End If

        If IsDate(this_user.lock_timestamp) Then
            comm_add_data.Parameters.Add("@lock_timestamp", MySqlDbType.Datetime).Value = this_user.lock_timestamp
        Else
            comm_add_data.Parameters.Add("@lock_timestamp", MySqlDbType.Datetime).Value = DBNull.Value
        End If

        comm_add_data.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_user.lock_user_id
        ' Only Nothing becomes NULL here; an empty string is stored as an empty string.
        If Not IsNothing(this_user.session_id) Then
            comm_add_data.Parameters.Add("@session_id", MySqlDbType.VarChar).Value = this_user.session_id
        Else
            comm_add_data.Parameters.Add("@session_id", MySqlDbType.VarChar).Value = DBNull.Value
        End If

        If IsDate(this_user.login_timestamp) Then
            comm_add_data.Parameters.Add("@login_timestamp", MySqlDbType.Datetime).Value = this_user.login_timestamp
        Else
            comm_add_data.Parameters.Add("@login_timestamp", MySqlDbType.Datetime).Value = DBNull.Value
        End If

        comm_add_data.Parameters.Add("@generic_user", MySqlDbType.Int16).Value = this_user.generic_user
        comm_add_data.Parameters.Add("@asm_number", MySqlDbType.Int16).Value = this_user.asm_number
        comm_add_data.Parameters.Add("@retailer_web_report", MySqlDbType.Int16).Value = this_user.retailer_web_report
        ' A key that is empty or only whitespace is stored as NULL, so "   " becomes NULL while
        ' add_user would store it as text.
        If this_user.auto_login_key.Trim.Length <> 0 Then
            comm_add_data.Parameters.Add("@auto_login_key", MySqlDbType.VarChar).Value = this_user.auto_login_key
        Else
            comm_add_data.Parameters.Add("@auto_login_key", MySqlDbType.VarChar).Value = DBNull.Value
        End If

        comm_add_data.CommandText = "INSERT INTO user_base (id, user_type, retailer_id, active, " &
            "first_name, surname, email, password, salt, reset_token, " &
            "reset_request_timestamp, auto_login_key, lock_timestamp, lock_user_id, session_id, login_timestamp, generic_user, asm_number, " &
            "retailer_web_report) values (@id, @user_type, @retailer_id, @active, " &
            "@first_name, @surname, @email, @password, @salt, @reset_token, " &
            "@reset_request_timestamp, @auto_login_key, @lock_timestamp, @lock_user_id, @session_id, @login_timestamp, @generic_user, @asm_number, " &
            "@retailer_web_report)"
        ' A duplicate id or other constraint failure surfaces as an exception from
        ' ExecuteNonQuery, and the Using block still disposes the connection.
        comm_add_data.ExecuteNonQuery()
        comm_add_data = Nothing
        conn.Close()
        conn.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Inserts a new user, letting the database pick the id, and returns that id or 0 if it could
    ''' not be read back.
    ''' </summary>
    Private Shared Function add_user(ByRef this_user As user_base) As Integer

        ' No Using block here; the Finally further down is what closes this connection.
        Dim conn As MySqlConnection = OpenDbConnection()

        Dim comm_add_data As New MySqlCommand

        With comm_add_data
            .Connection = conn
            .Parameters.Add("@user_type", MySqlDbType.Int16).Value = this_user.user_type
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_user.retailer_id
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_user.active
            .Parameters.Add("@first_name", MySqlDbType.VarChar).Value = this_user.first_name
            .Parameters.Add("@surname", MySqlDbType.VarChar).Value = this_user.surname
            .Parameters.Add("@email", MySqlDbType.VarChar).Value = this_user.email
            .Parameters.Add("@password", MySqlDbType.VarChar).Value = this_user.password
            .Parameters.Add("@salt", MySqlDbType.VarChar).Value = this_user.salt
            .Parameters.Add("@reset_token", MySqlDbType.VarChar).Value = this_user.reset_token
            ' Dates are passed as values here, while update_user passes them as formatted strings;
            ' both end in a DATETIME column.
            If IsDate(this_user.reset_request_timestamp) Then
                .Parameters.Add("@reset_request_timestamp", MySqlDbType.Datetime).Value = this_user.reset_request_timestamp
            Else
                .Parameters.Add("@reset_request_timestamp", MySqlDbType.Datetime).Value = DBNull.Value
            End If

            If IsDate(this_user.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.Datetime).Value = this_user.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.Datetime).Value = DBNull.Value
            End If

            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_user.lock_user_id
            If Not IsNothing(this_user.session_id) Then
                .Parameters.Add("@session_id", MySqlDbType.VarChar).Value = this_user.session_id
            Else
                .Parameters.Add("@session_id", MySqlDbType.VarChar).Value = DBNull.Value
            End If

            If IsDate(this_user.login_timestamp) Then
                .Parameters.Add("@login_timestamp", MySqlDbType.Datetime).Value = this_user.login_timestamp
            Else
                .Parameters.Add("@login_timestamp", MySqlDbType.Datetime).Value = DBNull.Value
            End If

            .Parameters.Add("@generic_user", MySqlDbType.Int16).Value = this_user.generic_user
            .Parameters.Add("@asm_number", MySqlDbType.Int16).Value = this_user.asm_number
            .Parameters.Add("@retailer_web_report", MySqlDbType.Int16).Value = this_user.retailer_web_report
            ' Unlike add_user_with_id, only Nothing becomes NULL, so an empty or blank key is
            ' saved as that text.
            If Not IsNothing(this_user.auto_login_key) Then
                .Parameters.Add("@auto_login_key", MySqlDbType.VarChar).Value = this_user.auto_login_key
            Else
                .Parameters.Add("@auto_login_key", MySqlDbType.VarChar).Value = DBNull.Value
            End If

        End With

        comm_add_data.CommandText = "INSERT INTO user_base (user_type, retailer_id, active, " &
            "first_name, surname, email, password, salt, reset_token, " &
            "reset_request_timestamp, lock_timestamp, lock_user_id, session_id, login_timestamp, generic_user, asm_number, " &
            "retailer_web_report, auto_login_key) values (@user_type, @retailer_id, @active, " &
            "@first_name, @surname, @email, @password, @salt, @reset_token, " &
            "@reset_request_timestamp, @lock_timestamp, @lock_user_id, @session_id, @login_timestamp, @generic_user, @asm_number, " &
            "@retailer_web_report, @auto_login_key)"
        ' The DataSet is declared outside the Try so its table can be read after the Finally has
        ' closed the connection.
        Dim ds As New DataSet
        Try
        comm_add_data.ExecuteNonQuery()
        comm_add_data = Nothing

        ' LAST_INSERT_ID() is tracked per connection in MySQL, so the query must run on the same
        ' conn that did the insert, before it is closed; a fresh connection would not see this
        ' insert's id.
        Dim comm_get_id As New MySqlCommand
        comm_get_id.Connection = conn
        comm_get_id.CommandText = "SELECT LAST_INSERT_ID()"

        Dim da_get_data As New MySqlDataAdapter()
        da_get_data.SelectCommand = comm_get_id
        da_get_data.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

        'get the id for the record that has just been inserted and return it
        Dim new_id As Integer = 0

        ' The single returned row holds the id under the column name "LAST_INSERT_ID()"; if no row
        ' comes back the method returns 0.
        If ds.Tables(0).Rows.Count = 1 Then
            new_id = CInt(ds.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If
        Return new_id

    End Function

    ''' <summary>
    ''' Overwrites every stored column of the row whose id matches this_user.ID; if no row has that
    ''' id the update affects nothing and no error is raised.
    ''' </summary>
    Private Shared Sub update_user(ByRef this_user As user_base)
        Dim conn As MySqlConnection = OpenDbConnection()

        Dim comm_add_data As New MySqlCommand
        comm_add_data.Connection = conn

        comm_add_data.Parameters.Add("@id", MySqlDbType.Int16).Value = this_user.ID
        comm_add_data.Parameters.Add("@user_type", MySqlDbType.Int16).Value = this_user.user_type
        comm_add_data.Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_user.retailer_id
        comm_add_data.Parameters.Add("@active", MySqlDbType.Int16).Value = this_user.active
        comm_add_data.Parameters.Add("@first_name", MySqlDbType.VarChar).Value = this_user.first_name
        comm_add_data.Parameters.Add("@surname", MySqlDbType.VarChar).Value = this_user.surname
        comm_add_data.Parameters.Add("@email", MySqlDbType.VarChar).Value = this_user.email
        comm_add_data.Parameters.Add("@password", MySqlDbType.VarChar).Value = this_user.password
        comm_add_data.Parameters.Add("@salt", MySqlDbType.VarChar).Value = this_user.salt
        comm_add_data.Parameters.Add("@reset_token", MySqlDbType.VarChar).Value = this_user.reset_token
        If IsDate(this_user.reset_request_timestamp) Then
            ' The date is turned into "yyyy-MM-dd HH:mm:ss" text, so a time of 9:05:03 PM is sent
            ' as 21:05:03 and any fraction of a second is dropped.
            comm_add_data.Parameters.Add("@reset_request_timestamp", MySqlDbType.DateTime).Value = CDate(this_user.reset_request_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            comm_add_data.Parameters.Add("@reset_request_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If
        If IsDate(this_user.lock_timestamp) Then
            comm_add_data.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = CDate(this_user.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            comm_add_data.Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        comm_add_data.Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_user.lock_user_id
        ' A blank or whitespace-only session_id is written as NULL, which clears the stored
        ' session.
        If this_user.session_id.Trim.Length <> 0 Then
            comm_add_data.Parameters.Add("@session_id", MySqlDbType.VarChar).Value = this_user.session_id
        Else
            comm_add_data.Parameters.Add("@session_id", MySqlDbType.VarChar).Value = DBNull.Value
        End If

        If IsDate(this_user.login_timestamp) Then
            comm_add_data.Parameters.Add("@login_timestamp", MySqlDbType.DateTime).Value = CDate(this_user.login_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            comm_add_data.Parameters.Add("@login_timestamp", MySqlDbType.DateTime).Value = DBNull.Value
        End If

        comm_add_data.Parameters.Add("@generic_user", MySqlDbType.Int16).Value = this_user.generic_user
        comm_add_data.Parameters.Add("@asm_number", MySqlDbType.Int16).Value = this_user.asm_number
        comm_add_data.Parameters.Add("@retailer_web_report", MySqlDbType.Int16).Value = this_user.retailer_web_report
        ' As in add_user, only Nothing becomes NULL; an empty string overwrites the stored key
        ' with empty text.
        If Not IsNothing(this_user.auto_login_key) Then
            comm_add_data.Parameters.Add("@auto_login_key", MySqlDbType.VarChar).Value = this_user.auto_login_key
        Else
            comm_add_data.Parameters.Add("@auto_login_key", MySqlDbType.VarChar).Value = DBNull.Value
        End If

        ' The id column appears only in the WHERE clause, so this statement can never change a
        ' user's id.
        comm_add_data.CommandText = "UPDATE user_base SET " &
            "user_type=@user_type, retailer_id=@retailer_id, active=@active, " &
            "first_name=@first_name, surname=@surname, email=@email, " &
            "password=@password, salt=@salt, reset_token=@reset_token, " &
            "reset_request_timestamp=@reset_request_timestamp, " &
            "lock_timestamp=@lock_timestamp, " &
            "lock_user_id=@lock_user_id, " &
            "session_id=@session_id, " &
            "login_timestamp=@login_timestamp, " &
            "generic_user=@generic_user, " &
            "asm_number=@asm_number, " &
            "retailer_web_report=@retailer_web_report, " &
            "auto_login_key=@auto_login_key " &
            "WHERE id=@id"
        ' The Try/Finally closes the connection even when the update throws, and the exception
        ' still reaches the caller.
        Try
            comm_add_data.ExecuteNonQuery()
            comm_add_data = Nothing
        Finally
            conn.Close()
            conn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns a one-row table whose duplicate_count column counts other users already using this
    ''' email, ignoring the row with existing_id so a user can re-save their own address.
    ''' </summary>
    Public Shared Function email_address_duplicate_count(ByVal email_address As String, ByVal existing_id As Integer) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim comm_get_data As New MySqlCommand
        comm_get_data.Connection = conn

        With comm_get_data
            .Parameters.Add("@email_address", MySqlDbType.VarChar).Value = email_address
            ' Example: if rows 7 and 12 both hold the address, existing_id 7 gives duplicate_count
            ' 1, and existing_id 0 gives 2 unless some row has id 0.
            .Parameters.Add("@existing_id", MySqlDbType.Int16).Value = existing_id
            .CommandText = "SELECT count(*) AS duplicate_count FROM user_base " &
                "WHERE email=@email_address AND id<>@existing_id"
        End With

        Dim ds As New DataSet
        Dim da_get_data As New MySqlDataAdapter()
        da_get_data.SelectCommand = comm_get_data
        da_get_data.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Lists the generic users (generic_user=1) for one retailer, leaving out rows with negative
    ''' active values; no ORDER BY is given, so row order is whatever MySQL returns.
    ''' </summary>
    Public Shared Function get_generic_users_by_retailer_id(ByVal target_retailer_id As Integer) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim comm_get_data As New MySqlCommand
        comm_get_data.Connection = conn
        With comm_get_data
            .Parameters.Add("@target_retailer_id", MySqlDbType.Int16).Value = target_retailer_id

            .CommandText = "SELECT user_base.*, user_types.type_name " &
                "AS user_type_name FROM user_base LEFT JOIN user_types " &
                "ON user_base.user_type=user_types.id WHERE user_base.active >=0 " &
                "AND user_base.retailer_id=@target_retailer_id " &
                "AND user_base.generic_user=1"
        End With

        Dim ds As New DataSet
        Dim da_get_data As New MySqlDataAdapter()
        da_get_data.SelectCommand = comm_get_data
        da_get_data.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Lists every user of one retailer with active &gt;= 0, sorted by first name, then surname,
    ''' then email so rows with equal names still come back in a fixed order.
    ''' </summary>
    Public Shared Function get_all_users_by_retailer_id(ByVal target_retailer_id As Integer) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim comm_get_data As New MySqlCommand
        comm_get_data.Connection = conn
        With comm_get_data
            .Parameters.Add("@target_retailer_id", MySqlDbType.Int16).Value = target_retailer_id

            .CommandText = "SELECT user_base.*, user_types.type_name " &
                "AS user_type_name FROM user_base LEFT JOIN user_types " &
                "ON user_base.user_type=user_types.id WHERE user_base.active >=0 " &
                "AND user_base.retailer_id=@target_retailer_id " &
                "ORDER by user_base.first_name ASC, user_base.surname ASC, user_base.email ASC"
        End With

        Dim ds As New DataSet
        Dim da_get_data As New MySqlDataAdapter()
        da_get_data.SelectCommand = comm_get_data
        da_get_data.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Lists users of type 1 or 4 that have an asm_number above 0; a target_product_family_id of 0,
    ''' the default, applies no product family filter.
    ''' </summary>
    Public Shared Function get_all_asm_users(Optional ByVal target_product_family_id As Integer = 0) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()

        Dim comm_get_data As New MySqlCommand
        With comm_get_data
            .Connection = conn
            Dim sb_sql As New StringBuilder()
            sb_sql.Append("SELECT user_base.*, user_types.type_name " &
                "AS user_type_name FROM user_base LEFT JOIN user_types " &
                "ON user_base.user_type=user_types.id " &
                "WHERE user_base.active >=0 " &
                "AND (user_base.user_type=4 OR user_base.user_type=1) " &
                "AND user_base.asm_number > 0 ")
            ' The parameter is added only when the subquery that uses it is appended, keeping the
            ' parameter list and the SQL text in step.
            If target_product_family_id <> 0 Then
                .Parameters.Add("@target_product_family_id", MySqlDbType.Int16).Value = target_product_family_id
                ' Keeps only users whose asm_number is mapped to the given product family in
                ' asm_mapping; a family with no mappings gives an empty table.
                sb_sql.Append("AND user_base.asm_number IN (SELECT asm_mapping.asm_number FROM asm_mapping " &
                    "WHERE asm_mapping.product_family_id=@target_product_family_id) ")
            End If
            sb_sql.Append("ORDER by user_base.first_name ASC, user_base.surname ASC, user_base.email ASC")
            .CommandText = sb_sql.ToString
        End With

        Dim ds As New DataSet
        Dim da_get_data As New MySqlDataAdapter()
        da_get_data.SelectCommand = comm_get_data
        da_get_data.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Deletes the user row with the given id; an id that matches no row deletes nothing and raises
    ''' no error.
    ''' </summary>
    Public Shared Sub delete_user_base_item(ByVal user_base_id As Integer)

        Dim conn As MySqlConnection = OpenDbConnection()

        Dim comm_search_data As New MySqlCommand
        With comm_search_data
            .Connection = conn

            .Parameters.Add("@id", MySqlDbType.Int16).Value = user_base_id

            .CommandText = "DELETE FROM user_base WHERE id=@id"

        End With

        ' The DELETE runs as the adapter's select command, so Fill executes it and the DataSet
        ' receives no rows.
        Dim ds As New DataSet
        Dim da_get_data As New MySqlDataAdapter()
        da_get_data.SelectCommand = comm_search_data
        ' The Finally closes the connection whether or not the delete throws.
        Try
            da_get_data.Fill(ds)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Builds a filtered, optionally ordered user list: each row of dt_list_filters adds one
    ''' "column = value" condition, all joined with AND, on top of active &gt;= 0.
    ''' </summary>
    Public Shared Function get_all_index_items_user_collection_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_user_type As Integer) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim comm_get_data As New MySqlCommand
        With comm_get_data
            .Connection = conn
            Dim sb_sql As New StringBuilder()
            sb_sql.Append("SELECT user_base.*, user_types.type_name " &
                "AS user_type_name FROM user_base LEFT JOIN user_types " &
                "ON user_base.user_type=user_types.id WHERE user_base.active >=0")
            ' A Nothing table or one with no rows adds no conditions, so every row with active >=
            ' 0 is returned.
            If Not IsNothing(dt_list_filters) Then
                If dt_list_filters.Rows.Count <> 0 Then
                    ' The first AND joins the filters to the active condition; later ones are
                    ' added inside the loop only from the second filter on.
                    sb_sql.Append(" AND")
                    Dim param_count As Integer = 0
                    For Each li As DataRow In dt_list_filters.Rows
                        ' Each filter gets its own numbered parameter, @filter_value_1,
                        ' @filter_value_2 and so on, matching the count used in the SQL text
                        ' below.
                        param_count = param_count + 1
                        ' Numeric-looking values are sent as integers, so "3.7" is rounded by CInt
                        ' to 4; all other values are sent as text.
                        If IsNumeric(li("filter_value").ToString) Then
                            .Parameters.Add("@filter_value_" & param_count.ToString, MySqlDbType.Int16).Value = CInt(li("filter_value").ToString)
                        Else
                            .Parameters.Add("@filter_value_" & param_count.ToString, MySqlDbType.VarChar).Value = li("filter_value").ToString
                        End If
                        If param_count > 1 Then
                            sb_sql.Append(" AND")
                        End If
                        ' Column names cannot be parameters, so the name is quoted: backticks are
                        ' doubled and each dot-separated part is wrapped, turning user_base.email
                        ' into `user_base`.`email` and a`b into `a``b`.
                        Dim safe_column As String = "`" & String.Join("`.`", li("filter_column").ToString.Replace("`", "``").Split("."c)) & "`"
                        sb_sql.Append(" " & safe_column & " = @filter_value_" & param_count.ToString)
                    Next
                End If
            End If
            ' order_string is used only if it is blank or a plain ORDER BY list of names, each
            ' with an optional ASC or DESC, such as "ORDER BY surname DESC, email"; anything else
            ' is ignored silently and the rows come back unsorted.
            If Not IsNothing(order_string) AndAlso Regex.IsMatch(order_string, "^\s*(ORDER\s+BY\s+[\w.`]+(\s+(ASC|DESC))?(\s*,\s*[\w.`]+(\s+(ASC|DESC))?)*)?\s*$", RegexOptions.IgnoreCase) Then
                sb_sql.Append(" " & order_string)
            End If
            .CommandText = sb_sql.ToString
        End With

        Dim ds As New DataSet
        Dim da_get_data As New MySqlDataAdapter()
        da_get_data.SelectCommand = comm_get_data
        da_get_data.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns at most one user row with active = -1 whose lock_timestamp is more than an hour old;
    ''' rows with a NULL lock_timestamp never match because comparing NULL is never true.
    ''' </summary>
    Public Shared Function get_expired_unused_user_record() As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim comm_get_data As New MySqlCommand
        comm_get_data.Connection = conn
        With comm_get_data
            ' The cutoff is one hour before now, formatted and parsed back to drop fractions of a
            ' second, so a run at 14:30:15.6 compares against 13:30:15.
            .Parameters.Add("@target_timestamp", MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))

            ' LIMIT 1 means each call hands back a single match, so callers wanting every such row
            ' must call repeatedly after dealing with each one.
            .CommandText = "SELECT user_base.*, user_types.type_name " &
                "AS user_type_name FROM user_base LEFT JOIN user_types " &
                "ON user_base.user_type=user_types.id WHERE user_base.active =-1 " &
                "AND user_base.lock_timestamp < @target_timestamp LIMIT 1"
        End With

        Dim ds As New DataSet
        Dim da_get_data As New MySqlDataAdapter()
        da_get_data.SelectCommand = comm_get_data
        da_get_data.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

End Class
