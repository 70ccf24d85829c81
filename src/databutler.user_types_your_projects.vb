Imports System.Web
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.DateTime
Imports MySql.Data.MySqlClient
Imports System.Text

Imports System.Web.Script.Serialization

Partial Public Class databutler

#Region "Users"

    ''' <summary>
    ''' Clears the record locks on user_base rows held by one user by resetting lock_user_id to 0
    ''' and lock_timestamp to NULL. If a timestamp is given, only locks taken before that moment are
    ''' cleared and newer ones stay in place.
    ''' </summary>
    Public Shared Sub user_base_unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim this_DbDataAdapter As MySqlDataAdapter
        Dim this_DataSet As DataSet

        With this_DbCommand
            .Connection = this_DbConnection

            .Parameters.Add("@target_user_id", MySqlDbType.Int16).Value = target_user_id

            ' Nothing passed means no cut-off, so every lock the user holds is released. A value
            ' passed here limits the release to locks older than it.
            If Not IsNothing(target_lock_timestamp) Then
                ' CDate parses the caller's string, and the result is re-sent in MySQL's
                ' "yyyy-MM-dd HH:mm:ss" form so the comparison does not depend on the caller's
                ' date format. A string that CDate cannot parse throws before any SQL runs.
                .Parameters.Add("@target_lock_timestamp", MySqlDbType.Timestamp).Value = CDate(target_lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                .CommandText = "UPDATE user_base SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id AND lock_timestamp < @target_lock_timestamp"
            Else
                ' The only filter is lock_user_id, so rows locked by anyone else are never
                ' touched.
                .CommandText = "UPDATE user_base SET lock_user_id=0, lock_timestamp=NULL WHERE lock_user_id=@target_user_id"
            End If

        End With

        this_DataSet = New DataSet
        this_DbDataAdapter = New MySqlDataAdapter
        this_DbDataAdapter.SelectCommand = this_DbCommand
        ' Fill runs the UPDATE through the adapter. The statement returns no result set, so the
        ' DataSet is never read afterwards.
        this_DbDataAdapter.Fill(this_DataSet)

        this_DbConnection.Close()
        this_DbConnection.Dispose()
        End Using

    End Sub


#End Region

#Region "User Type Data"
    ''' <summary>
    ''' Returns every user_types row as a DataTable, sorted or filtered by whatever clause the
    ''' caller supplies. The table stays usable after the connection closes because a filled
    ''' DataTable holds its own copy of the rows.
    ''' </summary>
    Public Shared Function get_all_index_items_user_type_collection_dt(ByVal order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable
        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim this_DataSet As New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter

        With this_DbCommand
            .Connection = this_DbConnection
            ' order_string is pasted as-is after the table name, so it must be a complete clause
            ' such as "ORDER BY type_name ASC", or an empty string for server order.
            .CommandText = "SELECT * FROM user_types " & order_string
        End With

        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using
    End Function


    ''' <summary>
    ''' Looks up one user type by its id. A missing id gives an empty table rather than Nothing, so
    ''' callers must check Rows.Count before reading row 0.
    ''' </summary>
    Public Shared Function get_user_type(ByVal user_type_id As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim this_DataSet As New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter

        Dim get_single As DataTable

        With this_DbCommand
            .Connection = this_DbConnection

            .Parameters.Add("@id", MySqlDbType.Int16).Value = user_type_id

            .CommandText = "select * from user_types where id = @id"
        End With

        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)
        get_single = this_DataSet.Tables(0)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return get_single
        End Using

    End Function


    ''' <summary>
    ''' Finds user types whose type_name equals the given text. The result can hold zero rows, or
    ''' more than one if names are repeated in the table.
    ''' </summary>
    Public Shared Function get_user_type_by_name(ByVal type_name As String) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim this_DataSet As New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        Dim dt_single_record As DataTable

        With this_DbCommand
            .Connection = this_DbConnection

            .Parameters.Add("@type_name", MySqlDbType.VarChar, 50).Value = type_name

            .CommandText = "SELECT * FROM user_types WHERE type_name=@type_name"
        End With

        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)
        dt_single_record = this_DataSet.Tables(0)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return dt_single_record
        End Using

    End Function


    ''' <summary>
    ''' An ID of 0 marks a user type that has not been stored yet, so it is inserted. Any other ID
    ''' updates the existing row with that id.
    ''' </summary>
    Public Shared Sub save_user_type(ByRef this_user_type As user_type)

        If this_user_type.ID = 0 Then
            add_user_type(this_user_type)
        Else
            update_user_type(this_user_type)
        End If

    End Sub

    ''' <summary>
    ''' Inserts a new user_types row holding only type_name and lets the database assign the id. The
    ''' new id is not read back, so the passed object keeps ID 0 after this call.
    ''' </summary>
    Private Shared Sub add_user_type(ByRef this_user_type As user_type)


        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection
            ' The parameter is declared with a size of 16, matching the size used by
            ' update_user_type.
            .Parameters.Add("@type_name", MySqlDbType.VarChar, 16).Value = this_user_type.type_name

            .CommandText = "INSERT INTO user_types (type_name) values (@type_name)"
        End With
        this_DbCommand.ExecuteNonQuery()
        this_DbConnection.Close()
        this_DbConnection.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Overwrites type_name on the row whose id matches the object's ID. An ID that matches no row
    ''' changes nothing and raises no error.
    ''' </summary>
    Private Shared Sub update_user_type(ByRef this_user_type As user_type)

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_user_type.ID
            .Parameters.Add("@type_name", MySqlDbType.VarChar, 16).Value = this_user_type.type_name

            .CommandText = "UPDATE user_types SET type_name=@type_name WHERE id=@id"
        End With
        this_DbCommand.ExecuteNonQuery()

        this_DbConnection.Close()
        this_DbConnection.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Deletes the user_types row with this id. A missing id simply affects no rows.
    ''' </summary>
    Public Shared Sub delete_user_type(ByVal user_type_id As Integer)


        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection

            .Parameters.Add("@id", MySqlDbType.Int16).Value = user_type_id

            .CommandText = "DELETE FROM user_types WHERE id=@id"
        End With
        this_DbCommand.ExecuteNonQuery()
        this_DbConnection.Close()
        this_DbConnection.Dispose()
        End Using

    End Sub


#End Region

    ''' <summary>
    ''' Returns all user types sorted by type_name in ascending order. The sort is fixed here,
    ''' unlike the caller-supplied clause in get_all_index_items_user_type_collection_dt.
    ''' </summary>
    Public Shared Function get_all_index_items_user_type_collection() As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim this_DataSet As New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter

        Dim this_DataTable_all_collections As DataTable

        With this_DbCommand
            .Connection = this_DbConnection
            .CommandText = "select * from user_types order by type_name asc"
        End With

        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)
        this_DataTable_all_collections = this_DataSet.Tables(0)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataTable_all_collections
        End Using

    End Function

    ''' <summary>
    ''' Loads a single project plus three retailer columns, aliased as retailer_name,
    ''' retailer_trading_name and retailer_location, so they do not clash with columns from
    ''' your_projects.*. A missing id yields an empty table.
    ''' </summary>
    Public Shared Function get_your_project_by_id(your_project_id As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim this_DataSet As New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        Dim dt_single_record As DataTable

        With this_DbCommand
            .Connection = this_DbConnection

            .Parameters.Add("@id", MySqlDbType.Int16).Value = your_project_id

            ' The LEFT JOIN keeps the project even when retailer_id matches no retailer. In that
            ' case the three retailer_* columns come back as DBNull, so readers must allow for
            ' that.
            .CommandText = "SELECT your_projects.*, retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location FROM your_projects LEFT JOIN retailers on retailers.id = your_projects.retailer_id WHERE your_projects.id = @id"

        End With

        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)
        dt_single_record = this_DataSet.Tables(0)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return dt_single_record
        End Using

    End Function

    ''' <summary>
    ''' Routes a project to an insert when ID is 0 and to an update otherwise, and returns the row's
    ''' id either way. For an insert the id comes from add_your_project, which can be 0 if the id
    ''' lookup returned no row. For an update it is the object's existing ID.
    ''' </summary>
    Public Shared Function save_your_project(ByRef this_your_project As your_project) As Integer
        Dim last_inserted_id As Integer

        If this_your_project.ID = 0 Then
            last_inserted_id = add_your_project(this_your_project)
        Else
            update_your_project(this_your_project)
            last_inserted_id = this_your_project.ID
        End If

        Return last_inserted_id
    End Function

    ''' <summary>
    ''' Inserts one your_projects row from the object's fields, then asks MySQL for the id it
    ''' assigned. The two statements must run in this order on the same open connection.
    ''' </summary>
    Private Shared Function add_your_project(ByRef this_your_project As your_project) As Integer


        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim this_dataset As DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        Dim lngLastInsertedID As Integer

        With this_DbCommand

            .Connection = this_DbConnection

            'integer fields
            .Parameters.Add("@redundant_record", MySqlDbType.Int16).Value = this_your_project.redundant_record
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_your_project.active
            .Parameters.Add("@project_type", MySqlDbType.Int16).Value = this_your_project.project_type
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_your_project.retailer_id
            'store string fields
            .Parameters.Add("@brief", MySqlDbType.Text).Value = this_your_project.brief
            'store date fields
            If IsDate(this_your_project.project_date) Then
                ' IsDate decides whether project_date is stored. A parseable value is sent as
                ' "yyyy-MM-dd", which drops any time part. Anything else, including an empty
                ' string, is stored as NULL rather than raising an error.
                .Parameters.Add("@project_date", MySqlDbType.Date).Value = CDate(this_your_project.project_date).ToString("yyyy-MM-dd")
            Else
                .Parameters.Add("@project_date", MySqlDbType.Date).Value = System.DBNull.Value
            End If

            If IsDate(this_your_project.lock_timestamp) Then
                ' A lock_timestamp that passes IsDate is handed to the parameter unchanged, and
                ' MySqlClient converts it into the DATETIME column. A value that fails IsDate
                ' becomes NULL, meaning no lock.
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_your_project.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = System.DBNull.Value
            End If


            ' lock_user_id is stored as given. Together with lock_timestamp it marks who holds the
            ' record, which is the same pairing that user_base_unlock_all_session_records clears
            ' on user_base.
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_your_project.lock_user_id

            .CommandText = "INSERT INTO your_projects (redundant_record, active, project_type, retailer_id, brief, project_date, lock_timestamp, lock_user_id) values (@redundant_record, @active, @project_type, @retailer_id, @brief, @project_date, @lock_timestamp, @lock_user_id)"

        End With
        ' The INSERT must complete before LAST_INSERT_ID is read. Otherwise the query would report
        ' the id from an earlier insert on this connection, or 0.
        this_DbCommand.ExecuteNonQuery()

        'get the autoincrement ID of the newly inserted project
        this_DbCommand = New MySqlCommand
        this_DbCommand.Connection = this_DbConnection
        ' MySQL tracks LAST_INSERT_ID per connection, so this query reuses the connection that ran
        ' the INSERT. On a fresh connection it would not see this insert's id.
        this_DbCommand.CommandText = "SELECT LAST_INSERT_ID()"
        this_dataset = New DataSet

        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_dataset)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        ' The id defaults to 0 so that a result without exactly one row reports 0 instead of
        ' throwing. Callers of save_your_project can test for that value.
        lngLastInsertedID = 0

        If this_dataset.Tables(0).Rows.Count = 1 Then
            ' No alias is given in the query, so the column is literally named "LAST_INSERT_ID()".
            ' The returned value is converted to Integer with CInt.
            lngLastInsertedID = CInt(this_dataset.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If

        Return lngLastInsertedID
        End Using

    End Function
    ''' <summary>
    ''' Rewrites every editable column of an existing project, including both lock fields, from the
    ''' object. Fields left unset on the object therefore replace whatever was stored. An ID
    ''' matching no row changes nothing.
    ''' </summary>
    Private Shared Sub update_your_project(ByRef this_your_project As your_project)

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand

            .Connection = this_DbConnection

            'integer fields
            .Parameters.Add("@redundant_record", MySqlDbType.Int16).Value = this_your_project.redundant_record
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_your_project.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_your_project.active
            .Parameters.Add("@project_type", MySqlDbType.Int16).Value = this_your_project.project_type
            .Parameters.Add("@retailer_id", MySqlDbType.Int16).Value = this_your_project.retailer_id
            'store string fields
            .Parameters.Add("@brief", MySqlDbType.Text).Value = this_your_project.brief
            'store date fields
            If IsDate(this_your_project.project_date) Then
                .Parameters.Add("@project_date", MySqlDbType.Date).Value = CDate(this_your_project.project_date).ToString("yyyy-MM-dd")
            Else
                .Parameters.Add("@project_date", MySqlDbType.Date).Value = System.DBNull.Value
            End If

            If IsDate(this_your_project.lock_timestamp) Then
                ' On update, a valid lock_timestamp is reformatted to "yyyy-MM-dd HH:mm:ss",
                ' keeping the time to the second. A value that fails IsDate clears the lock to
                ' NULL.
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = CDate(this_your_project.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = System.DBNull.Value
            End If

            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_your_project.lock_user_id

            .CommandText = "UPDATE your_projects SET redundant_record=@redundant_record, active=@active, project_type=@project_type, retailer_id=@retailer_id, brief=@brief, project_date=@project_date, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"
        End With

        this_DbCommand.ExecuteNonQuery()
        this_DbConnection.Close()
        this_DbConnection.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Returns every project whose active value is 0 or higher, each with its retailer columns, in
    ''' no specified order.
    ''' </summary>
    Public Shared Function get_all_index_items_your_project_collection() As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim this_DataSet As New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        Dim this_DataTable_all_collections As DataTable

        With this_DbCommand
            .Connection = this_DbConnection
            ' The filter active >= 0 keeps 0 and positive values. Negative values are excluded,
            ' and so are rows where active is NULL, because comparing NULL yields no match.
            .CommandText = "SELECT your_projects.*, retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location FROM your_projects LEFT JOIN retailers on retailers.id = your_projects.retailer_id WHERE your_projects.active >=0"
        End With

        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)
        this_DataTable_all_collections = this_DataSet.Tables(0)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataTable_all_collections
        End Using

    End Function

    ''' <summary>
    ''' Lists projects of one project_type with active = 1, newest project_date first.
    ''' redundant_record_status narrows the list by the redundant_record flag.
    ''' </summary>
    Public Shared Function get_all_active_your_projects_by_date_DESC(redundant_record_status As Integer, project_type As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim sSQL As New StringBuilder
        Dim this_DataSet As DataSet

        With this_DbCommand
            .Connection = this_DbConnection

            .Parameters.Add("@project_type", MySqlDbType.Int16).Value = project_type

            sSQL.Append("SELECT your_projects.*, retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location FROM your_projects LEFT JOIN retailers on retailers.id = your_projects.retailer_id WHERE ")

            'redundant_record_status = "0=Active,1=Inctive"
            Select Case redundant_record_status
                ' Only 0 and 1 add a filter. Any other value, for example 2 or -1, appends
                ' nothing, so both redundant and non-redundant projects are returned.
                Case 0 'show only redundant_record=0
                    sSQL.Append("your_projects.redundant_record = 0 AND ")
                Case 1 'Only show redundant_record=1
                    sSQL.Append("your_projects.redundant_record = 1 AND ")
            End Select

            ' Each optional fragment above ends in " AND ", so this tail must always follow to
            ' keep the WHERE clause complete. Projects with a NULL project_date sort last in MySQL
            ' descending order.
            sSQL.Append("your_projects.active=1 AND your_projects.project_type=@project_type ORDER BY your_projects.project_date DESC")
            .CommandText = sSQL.ToString
        End With

        this_DataSet = New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns active projects of one type that belong to the given retailer, leaving out the
    ''' project with exclude_your_project_id, newest first. redundant_record_status behaves as in
    ''' the other list queries, where values other than 0 or 1 apply no redundancy filter.
    ''' </summary>
    Public Shared Function get_other_active_your_projects_by_retailer_id(target_retailer_id As Integer, exclude_your_project_id As Integer, redundant_record_status As Integer, target_project_type As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim sSQL As New StringBuilder
        Dim this_DataSet As DataSet

        With this_DbCommand
            .Connection = this_DbConnection

            .Parameters.Add("@target_retailer_id", MySqlDbType.Int16).Value = target_retailer_id
            .Parameters.Add("@exclude_your_project_id", MySqlDbType.Int16).Value = exclude_your_project_id
            .Parameters.Add("@target_project_type", MySqlDbType.Int16).Value = target_project_type

            sSQL.Append("SELECT your_projects.*, retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location FROM your_projects LEFT JOIN retailers on retailers.id = your_projects.retailer_id WHERE ")

            'redundant_record_status = "0=Active,1=Inctive"
            Select Case redundant_record_status
                Case 0 'show only redundant_record=0
                    sSQL.Append("your_projects.redundant_record = 0 AND ")
                Case 1 'Only show redundant_record=1
                    sSQL.Append("your_projects.redundant_record = 1 AND ")
            End Select

            ' The id <> test removes only the one excluded project. Passing 0 excludes nothing, as
            ' long as no row has id 0.
            sSQL.Append("your_projects.project_type=@target_project_type AND your_projects.active = 1 AND your_projects.retailer_id=@target_retailer_id AND your_projects.id <> @exclude_your_project_id ORDER BY your_projects.project_date DESC")
            .CommandText = sSQL.ToString
        End With

        this_DataSet = New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Finds other active projects of a given type that share at least one product with the project
    ''' target_yk_id. A shared product counts only if it is public, its range is active and public
    ''' inside an active public collection, and its finish is active and public inside an active
    ''' public finish type.
    ''' </summary>
    Public Shared Function get_active_public_your_projects_related_by_products(target_yk_id As Integer, redundant_record_status As Integer, project_type As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim sSQL As New StringBuilder
        Dim this_DataSet As DataSet

        With this_DbCommand
            .Connection = this_DbConnection

            .Parameters.Add("@target_yk_id", MySqlDbType.Int16).Value = target_yk_id
            .Parameters.Add("@target_project_type", MySqlDbType.Int16).Value = project_type

            ' The query selects both your_projects.* and your_project_products.*, so each result
            ' row also carries link-table columns from one of the matching product rows.
            sSQL.Append("SELECT your_projects.*, your_project_products.*, retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location ")
            sSQL.Append("FROM your_project_products ")
            ' The query starts from the link table, so a project appears once per qualifying
            ' shared product until the GROUP BY at the end collapses those rows.
            sSQL.Append("JOIN your_projects ON your_project_products.your_project_id=your_projects.id ")
            sSQL.Append("LEFT JOIN retailers ON retailers.id = your_projects.retailer_id ")
            sSQL.Append("WHERE ")
            ' The vbTab characters only add whitespace to the SQL text and have no effect on the
            ' query.
            sSQL.Append(vbTab & "( ")

            'redundant_record_status = "0=Active,1=Inctive"
            Select Case redundant_record_status
                Case 0 'show only redundant_record=0
                    sSQL.Append("your_projects.redundant_record = 0 AND ")
                Case 1 'Only show redundant_record=1
                    sSQL.Append("your_projects.redundant_record = 1 AND ")
            End Select

            ' This comparison leaves the target project out of its own results. The same parameter
            ' is reused below to collect the target project's products.
            sSQL.Append(vbTab & vbTab & "your_projects.active=1 AND your_projects.project_type=@target_project_type AND your_project_products.your_project_id <> @target_yk_id ")
            sSQL.Append(vbTab & ")  ")
            sSQL.Append(vbTab & "AND ")
            sSQL.Append(vbTab & "( ")
            ' The subquery gathers every product_id linked to the target project. A row is kept
            ' when its product is one of these, which is how "related" is defined here.
            sSQL.Append(vbTab & vbTab & "your_project_products.product_id IN ")
            sSQL.Append(vbTab & vbTab & vbTab & "( ")
            sSQL.Append(vbTab & "SELECT your_project_products.product_id ")
            sSQL.Append(vbTab & "FROM your_project_products ")
            sSQL.Append(vbTab & vbTab & "WHERE your_project_products.your_project_id = @target_yk_id ")
            sSQL.Append(vbTab & ") ")
            sSQL.Append(vbTab & ") ")
            sSQL.Append(vbTab & "AND ")
            sSQL.Append(vbTab & "( ")
            ' The range chain requires the product to be public, its range active and public, and
            ' that range's collection active and public. A product with a NULL range_id fails this
            ' IN test and is dropped.
            sSQL.Append(vbTab & "your_project_products.product_id IN ")
            sSQL.Append(vbTab & vbTab & "( ")
            sSQL.Append(vbTab & vbTab & "SELECT products.id FROM products WHERE products.public_item=1 AND products.range_id IN  ")
            sSQL.Append(vbTab & vbTab & vbTab & "( ")
            sSQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "SELECT ranges.id FROM ranges WHERE ranges.active=1 AND ranges.public_item=1 AND ranges.collection_id IN ") 'add public flag clause to range (wider clause - all public ranges from active collections)
            sSQL.Append(vbTab & "( ")
            sSQL.Append(vbTab & vbTab & "SELECT collections.id FROM collections WHERE collections.active=1 AND collections.public_item=1 ")
            sSQL.Append(vbTab & ") ")
            sSQL.Append(vbTab & ") ")
            sSQL.Append(vbTab & ") ")
            sSQL.Append(vbTab & ") ")
            sSQL.Append(vbTab & "AND ")
            sSQL.Append(vbTab & "( ")
            ' The finish chain is tested on the same product row as the range chain, so a product
            ' must pass both. A product with a NULL finish_id is dropped.
            sSQL.Append(vbTab & "your_project_products.product_id IN ")
            sSQL.Append(vbTab & "( ")
            sSQL.Append(vbTab & "SELECT products.id FROM products WHERE products.public_item=1 AND products.finish_id IN  ")
            sSQL.Append(vbTab & "( ")
            sSQL.Append(vbTab & "SELECT finishes.id FROM finishes WHERE finishes.active=1 AND finishes.public_item=1 AND finishes.finish_type_id IN ") 'add public flag clause to finish type (wider clause - all public finishes from active finish types)
            sSQL.Append(vbTab & "( ")
            sSQL.Append(vbTab & "SELECT finish_types.id FROM finish_types WHERE finish_types.active=1 AND finish_types.public_item=1 ")
            sSQL.Append(vbTab & ") ")
            sSQL.Append(vbTab & ") ")
            sSQL.Append(vbTab & ") ")
            sSQL.Append(vbTab & ") ")
            ' Grouping by project id returns one row per related project however many products it
            ' shares. Rows are not ordered.
            sSQL.Append("GROUP BY your_projects.id ")
            .CommandText = sSQL.ToString
        End With

        this_DataSet = New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function


    ''' <summary>
    ''' Returns active projects of one type that are not referenced by any of the three slot columns
    ''' of project_of_the_season, oldest project_date first.
    ''' </summary>
    Public Shared Function get_all_active_your_projects_not_entered_by_date_ASC(project_type As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection
            .Parameters.Add("@target_project_type", MySqlDbType.Int16).Value = project_type
        End With

        Dim this_DataSet As DataSet

        Dim sSQL As New StringBuilder
        sSQL.Append("SELECT your_projects.*, retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location FROM your_projects LEFT JOIN retailers on retailers.id = your_projects.retailer_id WHERE your_projects.active = 1 ")
        ' The three SELECTs merge all three slot columns into one list, so an id placed in any
        ' slot of any row excludes that project. UNION ALL keeps duplicates, which does not change
        ' the outcome of NOT IN.
        sSQL.Append("AND your_projects.project_type=@target_project_type AND your_projects.id NOT IN (")
        sSQL.Append("SELECT project_of_the_season.your_project_id_1 FROM project_of_the_season ")
        sSQL.Append("UNION ALL ")
        sSQL.Append("SELECT project_of_the_season.your_project_id_2 FROM project_of_the_season ")
        sSQL.Append("UNION ALL ")
        sSQL.Append("SELECT project_of_the_season.your_project_id_3 FROM project_of_the_season ")
        sSQL.Append(") ")
        sSQL.Append("ORDER BY your_projects.project_date ASC")


        this_DbCommand.CommandText = sSQL.ToString
        this_DataSet = New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Loads active projects whose ids appear in a comma-separated list, ordered by project_date
    ''' ascending. Ids that do not exist, or belong to inactive projects, are silently absent from
    ''' the result.
    ''' </summary>
    Public Shared Function get_your_projects_by_id_csv(id_csv As String) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection

        End With

        Dim this_DataSet As DataSet

        ' Each element is converted with CInt. An empty string or a non-numeric entry therefore
        ' throws before any query is sent.
        Dim id_values() As String = id_csv.Split(","c)
        Dim id_conditions As New List(Of String)
        For id_index As Integer = 0 To id_values.Length - 1
            ' Each id gets its own numbered parameter. For "4,9" the loop adds @id_0 = 4 and @id_1
            ' = 9 with conditions "your_projects.id = @id_0" and "your_projects.id = @id_1".
            this_DbCommand.Parameters.Add("@id_" & id_index, MySqlDbType.Int32).Value = CInt(id_values(id_index))
            id_conditions.Add("your_projects.id = @id_" & id_index)
        Next

        Dim sSQL As New StringBuilder
        sSQL.Append("SELECT your_projects.*, retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location FROM your_projects LEFT JOIN retailers on retailers.id = your_projects.retailer_id WHERE your_projects.active = 1 ")
        ' The conditions are joined with OR inside parentheses so that they stay bound to the
        ' preceding active = 1 test. For the "4,9" example this gives "AND (your_projects.id =
        ' @id_0 OR your_projects.id = @id_1)".
        sSQL.Append("AND (" & String.Join(" OR ", id_conditions) & ")")
        sSQL.Append("ORDER BY your_projects.project_date ASC")


        this_DbCommand.CommandText = sSQL.ToString
        this_DataSet = New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Works like get_all_active_your_projects_by_date_DESC but adds a product_id_csv column
    ''' listing each project's linked product ids, newest project first.
    ''' </summary>
    Public Shared Function get_all_active_your_projects_by_date_DESC_dt(redundant_record_status As Integer, project_type As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim sSQL As New StringBuilder
        Dim this_DataSet As DataSet

        With this_DbCommand
            .Connection = this_DbConnection

            .Parameters.Add("@project_type", MySqlDbType.Int16).Value = project_type

            sSQL.Append("SELECT ")
            sSQL.Append("your_projects.*,")
            ' GROUP_CONCAT turns a project's product rows into one string; a project linked to
            ' products 3 and 7 yields "3,7" or "7,3", because no order is given. MySQL truncates
            ' the string at the session's group_concat_max_len.
            sSQL.Append("GROUP_CONCAT(your_project_products.product_id SEPARATOR ',') AS product_id_csv, ")
            sSQL.Append("retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location ")
            sSQL.Append("FROM your_projects ")
            sSQL.Append("LEFT JOIN retailers on retailers.id = your_projects.retailer_id ")
            ' This is a LEFT JOIN, so projects with no linked products still appear, with
            ' product_id_csv returned as NULL.
            sSQL.Append("LEFT JOIN your_project_products on your_project_products.your_project_id = your_projects.id ")
            sSQL.Append("WHERE ")

            'redundant_record_status = "0=Active,1=Inctive"
            Select Case redundant_record_status
                Case 0 'show only redundant_record=0
                    sSQL.Append("your_projects.redundant_record = 0 AND ")
                Case 1 'Only show redundant_record=1
                    sSQL.Append("your_projects.redundant_record = 1 AND ")
            End Select

            ' GROUP BY your_projects.id collapses the product join back to one row per project,
            ' which GROUP_CONCAT needs.
            sSQL.Append("your_projects.active=1 AND project_type=@project_type group by your_projects.id ORDER BY your_projects.project_date DESC")
            .CommandText = sSQL.ToString
        End With

        this_DataSet = New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns projects linked to any product in the given range, one row per project. There is no
    ''' active or project_type filter, so inactive projects of every type are included.
    ''' </summary>
    Public Shared Function get_your_projects_by_associated_products_in_range(range_id As Integer, redundant_record_status As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim sSQL As New StringBuilder
        Dim this_DataSet As DataSet

        With this_DbCommand
            .Connection = this_DbConnection
            .Parameters.Add("@target_range_id", MySqlDbType.Int16).Value = range_id
            sSQL.Append("SELECT your_projects.*,retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location ")
            sSQL.Append("FROM your_projects ")
            sSQL.Append("LEFT JOIN retailers on retailers.id = your_projects.retailer_id ")
            sSQL.Append("WHERE ")

            'redundant_record_status = "0=Active,1=Inctive"
            Select Case redundant_record_status
                Case 0 'show only redundant_record=0
                    sSQL.Append("your_projects.redundant_record = 0 AND ")
                Case 1 'Only show redundant_record=1
                    sSQL.Append("your_projects.redundant_record = 1 AND ")
            End Select

            ' The subqueries resolve range to product ids to project ids. A range with no
            ' products, or products with no project links, yields an empty table.
            sSQL.Append("your_projects.id IN ")
            sSQL.Append("(SELECT your_project_products.your_project_id FROM your_project_products WHERE your_project_products.product_id IN ")
            sSQL.Append("(SELECT products.id FROM products WHERE products.range_id=@target_range_id)")
            sSQL.Append(")")
            sSQL.Append("GROUP BY your_projects.id")
            .CommandText = sSQL.ToString
        End With

        this_DataSet = New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns projects linked to any product in a comma-separated id list. Like the range variant,
    ''' it does not filter on active or project_type.
    ''' </summary>
    Public Shared Function get_your_projects_by_associated_products_id_csv(product_id_csv As String, redundant_record_status As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        Dim sSQL As New StringBuilder
        Dim this_DataSet As DataSet

        ' Parameters are added to the command before its connection is set. This works because
        ' parameters belong to the command itself. An empty or non-numeric entry makes CInt throw
        ' here.
        Dim product_id_values() As String = product_id_csv.Split(","c)
        Dim product_id_conditions As New List(Of String)
        For product_id_index As Integer = 0 To product_id_values.Length - 1
            this_DbCommand.Parameters.Add("@product_id_" & product_id_index, MySqlDbType.Int32).Value = CInt(product_id_values(product_id_index))
            product_id_conditions.Add("your_project_products.product_id = @product_id_" & product_id_index)
        Next

        Dim condition_product_list As New StringBuilder
        ' For "12,15" this produces "your_project_products.product_id = @product_id_0 OR
        ' your_project_products.product_id = @product_id_1". The string is placed alone in the
        ' subquery's WHERE.
        condition_product_list.Append(String.Join(" OR ", product_id_conditions))

        With this_DbCommand
            .Connection = this_DbConnection
            sSQL.Append("SELECT your_projects.*,retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location ")
            sSQL.Append("FROM your_projects ")
            sSQL.Append("LEFT JOIN retailers on retailers.id = your_projects.retailer_id ")
            sSQL.Append(" WHERE ")

            'redundant_record_status = "0=Active,1=Inctive"
            Select Case redundant_record_status
                Case 0 'show only redundant_record=0
                    sSQL.Append("your_projects.redundant_record = 0 AND ")
                Case 1 'Only show redundant_record=1
                    sSQL.Append("your_projects.redundant_record = 1 AND ")
            End Select
            ' The OR list sits inside the IN subquery, which scopes it to the link table. GROUP BY
            ' then leaves one row per project even when several listed products match it.
            sSQL.Append("your_projects.id IN ")
            sSQL.Append("(SELECT your_project_products.your_project_id FROM your_project_products WHERE ")
            sSQL.Append(condition_product_list.ToString)
            sSQL.Append(")")
            sSQL.Append("GROUP BY your_projects.id")
            .CommandText = sSQL.ToString
        End With

        this_DataSet = New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns every non-redundant project for one retailer, whatever its active value or
    ''' project_type.
    ''' </summary>
    Public Shared Function get_all_non_redundant_your_projects_by_retailer_id(target_retailer_id As Integer) As DataTable

        Using this_DbConnection As MySqlConnection = OpenDbConnection()
        Dim this_DbCommand As New MySqlCommand
        With this_DbCommand
            .Connection = this_DbConnection
            .Parameters.Add("@target_retailer_id", MySqlDbType.Int16).Value = target_retailer_id
        End With

        Dim this_DataSet As DataSet

        Dim sSQL As New StringBuilder
        sSQL.Append("SELECT your_projects.*, retailers.name AS retailer_name, retailers.trading_name AS retailer_trading_name, retailers.location AS retailer_location FROM your_projects LEFT JOIN retailers on retailers.id = your_projects.retailer_id WHERE ")
        ' No ORDER BY is applied, so row order is left to the server. Callers needing date order
        ' must sort the returned table themselves.
        sSQL.Append("your_projects.redundant_record=0 AND your_projects.retailer_id=@target_retailer_id")

        this_DbCommand.CommandText = sSQL.ToString
        this_DataSet = New DataSet
        Dim this_MySqlDataAdapter As New MySqlDataAdapter
        this_MySqlDataAdapter.SelectCommand = this_DbCommand
        this_MySqlDataAdapter.Fill(this_DataSet)

        this_DbConnection.Close()
        this_DbConnection.Dispose()

        Return this_DataSet.Tables(0)
        End Using

    End Function


End Class
