' Reads and writes rows of the your_project_products table through shared databutler functions. It
' also defines the document, document_category and document_category_collection objects, which
' load and save through other databutler functions. Each databutler function opens its own
' connection with OpenDbConnection, builds a MySQL command, executes it or fills a DataSet, and
' closes the connection before returning. Rows with active = -1 are treated as marked for
' deletion: the listing queries keep only active >= 0, while the expired-record query picks one -1
' row whose lock is over an hour old so it can be reused. The document class copies a single
' DataTable row into its properties, reuses or creates placeholder records, and uses lock_user_id
' with lock_timestamp so that one user at a time holds the edit lock on a record.
Imports System.Text.RegularExpressions

Partial Public Class databutler
    ''' <summary>
    ''' Inserts one row built from the object's fields and returns the id MySQL generated for it, or
    ''' 0 when the follow-up id query returns no row.
    ''' </summary>
    Private Shared Function add_your_project_product(ByRef this_your_project_product As your_project_product) As Integer

        ' The connection is opened before the Try, and the Finally block closes and disposes it on
        ' every path, including when the insert or the id query throws.
        Dim o_db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Try

        Dim o_db_command As New MySql.Data.MySqlClient.MySqlCommand()
        o_db_command.Connection = o_db_connection

        With o_db_command
            .Parameters.Add("@active", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_product.active

            .Parameters.Add("@your_project_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_product.your_project_id
            .Parameters.Add("@product_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_product.product_id
            ' lock_timestamp is held as text, so an empty or unparseable value is written as NULL
            ' instead of being forced into the DateTime parameter; an empty string gives NULL.
            If IsDate(this_your_project_product.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = this_your_project_product.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_product.lock_user_id

            .CommandText = "INSERT INTO your_project_products (active, your_project_id, product_id, lock_timestamp, lock_user_id) values (@active, @your_project_id, @product_id, @lock_timestamp, @lock_user_id)"

            .ExecuteNonQuery()
        End With

        o_db_command = Nothing


        ' MySQL keeps LAST_INSERT_ID() per connection, so this query must run on the same
        ' o_db_connection as the INSERT; on another connection it would not report the id just
        ' created.
        Dim o_new_record_db_command As New MySql.Data.MySqlClient.MySqlCommand()
        o_new_record_db_command.Connection = o_db_connection

        With o_new_record_db_command
            .CommandText = "SELECT LAST_INSERT_ID()"
        End With

        Dim new_record_dataset As New DataSet
        Dim new_record_dataadapter As New MySql.Data.MySqlClient.MySqlDataAdapter()
        new_record_dataadapter.SelectCommand = o_new_record_db_command
        new_record_dataadapter.Fill(new_record_dataset)

        '--- get id from last insert
        Dim new_record_id As Integer = 0
        If new_record_dataset.Tables(0).Rows.Count = 1 Then
            ' The query gives no alias, so the result column is named after the expression text
            ' itself.
            new_record_id = CInt(new_record_dataset.Tables(0).Rows(0).Item("LAST_INSERT_ID()"))
        End If

        Return new_record_id
        Finally
            o_db_connection.Close()
            o_db_connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose id equals the object's ID; if no row has that id
    ''' the UPDATE affects nothing and no error is raised.
    ''' </summary>
    Private Shared Sub update_your_project_product(ByRef this_your_project_product As your_project_product)

        Using o_db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()

        Dim o_db_command As New MySql.Data.MySqlClient.MySqlCommand()
        o_db_command.Connection = o_db_connection

        With o_db_command
            .Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_product.ID

            .Parameters.Add("@active", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_product.active

            .Parameters.Add("@your_project_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_product.your_project_id
            .Parameters.Add("@product_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_product.product_id
            ' Same NULL rule as on insert, so a record whose lock was cleared to an empty string
            ' is stored with a NULL timestamp.
            If IsDate(this_your_project_product.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = this_your_project_product.lock_timestamp
            Else
                .Parameters.Add("@lock_timestamp", MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = this_your_project_product.lock_user_id

            .CommandText = "UPDATE your_project_products SET active=@active, your_project_id=@your_project_id, product_id=@product_id, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id WHERE id=@id"

            .ExecuteNonQuery()
        End With

        o_db_command = Nothing

        o_db_connection.Close()
        o_db_connection.Dispose()
        End Using
    End Sub


    ''' <summary>
    ''' Counts other rows with the same project and product pair, leaving out the row being edited.
    ''' For example, with your_project_id 3, product_id 7 and existing_id 12, only rows other than
    ''' 12 that pair 3 with 7 are counted. count(*) always yields exactly one row, so callers read
    ''' duplicate_count from row 0; for an unsaved record, pass an id that no row uses.
    ''' </summary>
    Public Shared Function your_project_product_duplicate_count(your_project_id As Integer, product_id As Integer, existing_id As Integer) As DataTable
        Using db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()

        Dim db_command As New MySql.Data.MySqlClient.MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@your_project_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = your_project_id
            .Parameters.Add("@product_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = product_id
            .Parameters.Add("@existing_id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = existing_id
            .CommandText = "SELECT count(*) AS duplicate_count FROM your_project_products WHERE your_project_id=@your_project_id AND product_id=@product_id AND id<>@existing_id"
        End With
        Dim dataset As New DataSet
        Dim dataadapter As New MySql.Data.MySqlClient.MySqlDataAdapter()
        dataadapter.SelectCommand = db_command
        dataadapter.Fill(dataset)

        db_connection.Close()
        db_connection.Dispose()

        Return dataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Lists every row not marked for deletion, with its product's range, collection and finish
    ''' details joined in, sorted by collection, range, finish type and finish names.
    ''' </summary>
    Public Shared Function get_all_index_items_your_project_product_collection() As DataTable
        Using db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()

        Dim db_command As New MySql.Data.MySqlClient.MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            Dim sql_string As New Text.StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("your_project_products.*, ")
            sql_string.Append("products.range_id AS range_id, ")
            sql_string.Append("ranges.range_name AS range_name, ")
            sql_string.Append("collections.collection_name AS collection_name, ")
            sql_string.Append("collections.id AS collection_id, ")
            sql_string.Append("products.finish_id AS finish_id, ")
            sql_string.Append("finishes.finish_name AS finish_name,")
            sql_string.Append("finish_types.id as finish_type_id,")
            sql_string.Append("finish_types.include_in_name AS include_in_name, ")
            sql_string.Append("finish_types.name as finish_type_name ")
            sql_string.Append("FROM your_project_products ")
            sql_string.Append("LEFT JOIN products ON your_project_products.product_id=products.id ")
            sql_string.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            ' The product row holds only range_id, so the collection is found through a subquery
            ' on ranges; a product with no range or collection gets NULL collection columns
            ' instead of losing its row, since every join is LEFT.
            sql_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sql_string.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sql_string.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' active >= 0 leaves out rows set to -1, which
            ' get_expired_unused_your_project_product_record treats as marked for deletion.
            sql_string.Append("WHERE your_project_products.active >=0 ORDER BY collection_name ASC, range_name ASC, finish_type_name ASC, finish_name ASC")
            .CommandText = sql_string.ToString
        End With

        Dim dataset As New DataSet
        Dim dataadapter As New MySql.Data.MySqlClient.MySqlDataAdapter()
        dataadapter.SelectCommand = db_command
        dataadapter.Fill(dataset)

        db_connection.Close()
        db_connection.Dispose()

        Return dataset.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Removes the row with the given id; no error is raised if none exists.
    ''' </summary>
    Public Shared Sub delete_your_project_product(your_project_product_id As Integer)
        Using db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()

        Dim db_command As New MySql.Data.MySqlClient.MySqlCommand()
        db_command.Connection = db_connection

        With db_command
            .Parameters.Add("@id", MySql.Data.MySqlClient.MySqlDbType.Int16).Value = your_project_product_id
            .CommandText = "DELETE FROM your_project_products WHERE id=@id"
        End With

        ' The DELETE is run through DataAdapter.Fill, which executes the command; it returns no
        ' result set, so the DataSet stays empty and is discarded.
        Dim dataset As New DataSet
        Dim dataadapter As New MySql.Data.MySqlClient.MySqlDataAdapter()
        dataadapter.SelectCommand = db_command
        dataadapter.Fill(dataset)

        db_connection.Close()
        db_connection.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Same joined select as the unfiltered listing, but with optional equality filters and a
    ''' caller-supplied ordering clause. Each row of dt_list_filters must supply filter_column,
    ''' instructor_id and filter_value.
    ''' </summary>
    Public Shared Function get_all_index_items_your_project_product_collection_dt(order_string As String, Optional dt_list_filters As DataTable = Nothing) As DataTable
        Dim db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Try

        Dim db_command As New MySql.Data.MySqlClient.MySqlCommand
        With db_command
            .Connection = db_connection

            Dim sql_string As New Text.StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("your_project_products.*, ")
            sql_string.Append("products.range_id AS range_id, ")
            sql_string.Append("ranges.range_name AS range_name, ")
            sql_string.Append("collections.collection_name AS collection_name, ")
            sql_string.Append("collections.id AS collection_id, ")
            sql_string.Append("products.finish_id AS finish_id, ")
            sql_string.Append("finishes.finish_name AS finish_name,")
            sql_string.Append("finish_types.id as finish_type_id,")
            sql_string.Append("finish_types.include_in_name AS include_in_name, ")
            sql_string.Append("finish_types.name as finish_type_name ")
            sql_string.Append("FROM your_project_products ")
            sql_string.Append("LEFT JOIN products ON your_project_products.product_id=products.id ")
            sql_string.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sql_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sql_string.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sql_string.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")
            ' No ORDER BY is added here; ordering comes only from order_string.
            sql_string.Append("WHERE your_project_products.active >=0")

            ' An absent or empty filter table adds nothing, leaving only the active >= 0
            ' condition.
            If Not (IsNothing(dt_list_filters)) AndAlso dt_list_filters.Rows.Count <> 0 Then
                sql_string.Append(" AND")
                Dim filtered_column_row_counter As Integer = 0
                For Each s_filter_row As DataRow In dt_list_filters.Rows
                    filtered_column_row_counter += 1
                    ' Column names and instructor_id are spliced into the SQL text, so both must
                    ' pass these character patterns or the call throws before any query runs; only
                    ' filter_value travels as a parameter.
                    If Not Regex.IsMatch(s_filter_row.Item("filter_column").ToString, "^[A-Za-z0-9_.`]+$") OrElse Not Regex.IsMatch(s_filter_row.Item("instructor_id").ToString, "^[A-Za-z0-9_]+$") Then
                        Throw New ArgumentException("Invalid list filter.")
                    End If
                    ' Numeric text is bound as an Int16 after CInt, which rounds half to even:
                    ' "3.5" becomes 4 and "2.5" becomes 2. Any other text is bound as VarChar.
                    ' instructor_id should differ between rows so each parameter name is distinct.
                    If IsNumeric(s_filter_row.Item("filter_value").ToString) Then
                        .Parameters.Add("@filter_value_" & s_filter_row.Item("instructor_id").ToString, MySql.Data.MySqlClient.MySqlDbType.Int16).Value = CInt(s_filter_row.Item("filter_value").ToString)
                    Else
                        .Parameters.Add("@filter_value_" & s_filter_row.Item("instructor_id").ToString, MySql.Data.MySqlClient.MySqlDbType.VarChar).Value = s_filter_row.Item("filter_value").ToString
                    End If
                    ' The first condition follows the AND added before the loop, and each later
                    ' one gets its own AND. Two rows with columns ranges.id and collection_name
                    ' and ids a and b yield "AND ranges.id = @filter_value_a AND collection_name =
                    ' @filter_value_b".
                    If filtered_column_row_counter > 1 Then
                        sql_string.Append(" AND")
                    End If
                    sql_string.Append(" " & s_filter_row.Item("filter_column").ToString & " = " & "@filter_value_" & s_filter_row.Item("instructor_id").ToString)
                Next
            End If

            ' Nothing skips the check and appends only a space. Otherwise the text may hold only
            ' letters, digits, underscores, dots, commas, backticks and whitespace. It is appended
            ' as is, so the caller writes the whole "ORDER BY ..." clause.
            If order_string IsNot Nothing AndAlso Not Regex.IsMatch(order_string, "^[A-Za-z0-9_.,`\s]*$") Then
                Throw New ArgumentException("Invalid order string.")
            End If
            sql_string.Append(" " & order_string)
            .CommandText = sql_string.ToString

        End With

        Dim dataset As New DataSet
        Dim dataadapter As New MySql.Data.MySqlClient.MySqlDataAdapter()
        dataadapter.SelectCommand = db_command
        dataadapter.Fill(dataset)

        ' The table is taken before the Finally block closes the connection; a filled DataTable
        ' does not need the connection to stay open.
        Return dataset.Tables(0)
        Finally
            db_connection.Close()
            db_connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns at most one joined row that is marked for deletion (active -1) and whose lock
    ''' timestamp is more than an hour old, or an empty table when none qualifies.
    ''' </summary>
    Public Shared Function get_expired_unused_your_project_product_record() As DataTable

        Using db_connection As MySql.Data.MySqlClient.MySqlConnection = OpenDbConnection()
        Dim db_command As New MySql.Data.MySqlClient.MySqlCommand
        With db_command
            .Connection = db_connection
            ' The cutoff is the current time minus one hour; formatting to whole seconds and
            ' parsing back drops any fractional seconds before the value is bound.
            .Parameters.Add("@target_timestamp", MySql.Data.MySqlClient.MySqlDbType.Timestamp).Value = CDate(DateAdd(DateInterval.Hour, -1, Now).ToString("yyyy-MM-dd HH:mm:ss"))
            Dim sql_string As New Text.StringBuilder
            sql_string.Append("SELECT ")
            sql_string.Append("your_project_products.*, ")
            sql_string.Append("products.range_id AS range_id, ")
            sql_string.Append("ranges.range_name AS range_name, ")
            sql_string.Append("collections.collection_name AS collection_name, ")
            sql_string.Append("collections.id AS collection_id, ")
            sql_string.Append("products.finish_id AS finish_id, ")
            sql_string.Append("finishes.finish_name AS finish_name,")
            sql_string.Append("finish_types.id as finish_type_id,")
            sql_string.Append("finish_types.include_in_name AS include_in_name, ")
            sql_string.Append("finish_types.name as finish_type_name ")
            sql_string.Append("FROM your_project_products ")
            sql_string.Append("LEFT JOIN products ON your_project_products.product_id=products.id ")
            sql_string.Append("LEFT JOIN ranges ON range_id=ranges.id ")
            sql_string.Append("LEFT JOIN collections ON collections.id = (select ranges.collection_id from ranges where ranges.id=products.range_id) ")
            sql_string.Append("LEFT JOIN finishes ON finish_id=finishes.id ")
            sql_string.Append("LEFT JOIN finish_types ON finish_type_id=finish_types.id ")

            '--- Find records that have an active value of -1 - i.e. marked for deletion
            sql_string.Append("WHERE your_project_products.active =-1 AND your_project_products.lock_timestamp < @target_timestamp LIMIT 1")
            .CommandText = sql_string.ToString
        End With
        Dim dataset As New DataSet
        Dim dataadapter As New MySql.Data.MySqlClient.MySqlDataAdapter()
        dataadapter.SelectCommand = db_command
        dataadapter.Fill(dataset)
        db_connection.Close()
        db_connection.Dispose()
        Return dataset.Tables(0)
        End Using
    End Function


End Class

''' <summary>
''' Holds one document row as properties, and adds an audit snapshot, lock handling, and save,
''' import and delete calls that go through databutler.
''' </summary>
Public Class document
    Protected _ID As Integer
    Protected _active As Integer
    Protected _title As String
    Protected _product_family_id As Integer
    Protected _collection_id As Integer
    Protected _range_id As Integer
    Protected _pdf_original_filename As String
    ''' <summary>
    ''' Kept as Decimal while the pdf_file_size property exposes it as String, so every get and set
    ''' converts between the two.
    ''' </summary>
    Protected _pdf_file_size As Decimal
    Protected _pdf_file_date As String
    Protected _display_order As Integer

    Protected _image_library As Integer
    Protected _sydavia As Integer
    Protected _kitchen_makers As Integer
    Protected _oblavik As Integer
    Protected _order_online As Integer
    Protected _sydavia_premium As Integer
    Protected _document_type As Integer
    Protected _document_category As Integer

    Protected _audit_dataset As DataSet
    Protected _product_family_name As String
    Protected _document_type_name As String
    Protected _document_category_name As String
    Protected _readable_document_active As String

    ''' <summary>
    ''' Starts as "Document", and the list_title setter keeps it at that value.
    ''' </summary>
    Private _list_title As String = "Document"
    Private _lock_timestamp As String
    Private _lock_user_id As Integer

    Public Property ID As Integer
        Get
            Return _ID
        End Get

        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Public Property active As Integer
        Get
            Return _active
        End Get
        Set(ByVal value As Integer)
            _active = value
        End Set
    End Property

    Public Property title As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property

    Public Property product_family_id As Integer
        Get
            Return _product_family_id
        End Get
        Set(ByVal value As Integer)
            _product_family_id = value
        End Set
    End Property

    Public Property collection_id As Integer
        Get
            Return _collection_id
        End Get
        Set(ByVal value As Integer)
            _collection_id = value
        End Set
    End Property

    Public Property range_id As Integer
        Get
            Return _range_id
        End Get
        Set(ByVal value As Integer)
            _range_id = value
        End Set
    End Property

    Public Property pdf_original_filename As String
        Get
            Return _pdf_original_filename
        End Get
        Set(ByVal value As String)
            _pdf_original_filename = value
        End Set
    End Property

    ''' <summary>
    ''' Setting non-numeric text fails when it is converted into the Decimal field
    ''' (InvalidCastException); reading returns the Decimal rendered as text.
    ''' </summary>
    Public Property pdf_file_size As String
        Get
            Return _pdf_file_size
        End Get
        Set(ByVal value As String)
            _pdf_file_size = value
        End Set
    End Property

    Public Property pdf_file_date As String
        Get
            Return _pdf_file_date
        End Get
        Set(ByVal value As String)
            _pdf_file_date = value
        End Set
    End Property

    Public Property display_order() As Integer
        Get
            Return _display_order
        End Get
        Set(ByVal value As Integer)
            _display_order = value
        End Set
    End Property

    Public Property image_library() As Integer
        Get
            Return _image_library
        End Get
        Set(ByVal value As Integer)
            _image_library = value
        End Set
    End Property

    Public Property sydavia() As Integer
        Get
            Return _sydavia
        End Get
        Set(ByVal value As Integer)
            _sydavia = value
        End Set
    End Property

    Public Property kitchen_makers() As Integer
        Get
            Return _kitchen_makers
        End Get
        Set(ByVal value As Integer)
            _kitchen_makers = value
        End Set
    End Property

    Public Property oblavik() As Integer
        Get
            Return _oblavik
        End Get
        Set(ByVal value As Integer)
            _oblavik = value
        End Set
    End Property

    Public Property order_online() As Integer
        Get
            Return _order_online
        End Get
        Set(ByVal value As Integer)
            _order_online = value
        End Set
    End Property

    Public Property document_type() As Integer
        Get
            Return _document_type
        End Get
        Set(ByVal value As Integer)
            _document_type = value
        End Set
    End Property

    Public Property document_category() As Integer
        Get
            Return _document_category
        End Get
        Set(ByVal value As Integer)
            _document_category = value
        End Set
    End Property

    Public Property sydavia_premium() As Integer
        Get
            Return _sydavia_premium
        End Get
        Set(ByVal value As Integer)
            _sydavia_premium = value
        End Set
    End Property

    Public Property readable_document_active() As String
        Get
            Return _readable_document_active
        End Get
        Set(ByVal value As String)
            _readable_document_active = value
        End Set
    End Property

    Public Property audit_dataset As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(value As DataSet)
            _audit_dataset = value
        End Set
    End Property
    Public Property product_family_name As String
        Get
            Return _product_family_name
        End Get
        Set(value As String)
            _product_family_name = value
        End Set
    End Property

    Public Property document_type_name As String
        Get
            Return _document_type_name
        End Get
        Set(value As String)
            _document_type_name = value
        End Set
    End Property

    Public Property document_category_name As String
        Get
            Return _document_category_name
        End Get
        Set(value As String)
            _document_category_name = value
        End Set
    End Property
    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Public ReadOnly Property edit_control As String
        Get
            Return ""
        End Get
    End Property

    Public Property list_title As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            ' The incoming value is ignored, so list_title always reads "Document".
            _list_title = "Document"
        End Set
    End Property

    Public Property lock_timestamp As String
        Get
            Return _lock_timestamp
        End Get
        Set(value As String)
            _lock_timestamp = value
        End Set
    End Property

    Public Property lock_user_id As Integer
        Get
            Return _lock_user_id
        End Get
        Set(value As Integer)
            _lock_user_id = value
        End Set
    End Property

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Loads the document with the given id; if the lookup does not return exactly one row, every
    ''' property keeps its default and ID stays 0. With audit_mode set, a snapshot of the loaded
    ''' values is also taken.
    ''' </summary>
    Public Sub New(document_id As Integer, Optional audit_mode As Boolean = False)
        Dim dt_document As DataTable = databutler.get_document_by_id(document_id)
        populate_object(dt_document)
        If audit_mode Then
            refresh_audit_dataset()
        End If
    End Sub

    ''' <summary>
    ''' Replaces audit_dataset with a new DataSet holding one table named "document" and a single
    ''' row of the current property values, so later changes can be compared against it.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        audit_dataset = New DataSet("document")
        Dim dt_audit As New DataTable("document")
        dt_audit.Columns.Add("id", GetType(Integer))
        dt_audit.Columns.Add("active", GetType(Integer))
        dt_audit.Columns.Add("title", GetType(String))
        dt_audit.Columns.Add("product_family_id", GetType(Integer))
        dt_audit.Columns.Add("collection_id", GetType(Integer))
        dt_audit.Columns.Add("range_id", GetType(Integer))
        dt_audit.Columns.Add("pdf_original_filename", GetType(String))
        dt_audit.Columns.Add("pdf_file_size", GetType(Decimal))
        dt_audit.Columns.Add("pdf_file_date", GetType(Date))
        dt_audit.Columns.Add("display_order", GetType(Integer))
        dt_audit.Columns.Add("image_library", GetType(Integer))
        dt_audit.Columns.Add("sydavia", GetType(Integer))
        dt_audit.Columns.Add("kitchen_makers", GetType(Integer))
        dt_audit.Columns.Add("oblavik", GetType(Integer))
        dt_audit.Columns.Add("order_online", GetType(Integer))
        dt_audit.Columns.Add("document_type", GetType(Integer))
        dt_audit.Columns.Add("document_category", GetType(Integer))
        dt_audit.Columns.Add("sydavia_premium", GetType(Integer))

        dt_audit.Columns.Add("lock_timestamp", GetType(Date))
        dt_audit.Columns.Add("lock_user_id", GetType(Integer))

        Dim dr As DataRow = dt_audit.NewRow
        ' The column was added as "id"; DataRow lookup by name ignores case when only one column
        ' matches, so "ID" finds it.
        dr.Item("ID") = ID
        dr.Item("active") = active
        dr.Item("title") = title
        dr.Item("product_family_id") = product_family_id
        dr.Item("collection_id") = collection_id
        dr.Item("range_id") = range_id
        dr.Item("pdf_original_filename") = pdf_original_filename
        dr.Item("pdf_file_size") = pdf_file_size
        ' Date columns accept only real dates, so an empty or unparseable pdf_file_date or
        ' lock_timestamp is stored as DBNull.
        If IsDate(pdf_file_date) Then
            dr.Item("pdf_file_date") = pdf_file_date
        Else
            dr.Item("pdf_file_date") = DBNull.Value
        End If
        dr.Item("display_order") = display_order
        dr.Item("image_library") = image_library
        dr.Item("sydavia") = sydavia
        dr.Item("kitchen_makers") = kitchen_makers
        dr.Item("oblavik") = oblavik
        dr.Item("order_online") = order_online
        dr.Item("document_type") = document_type
        dr.Item("document_category") = document_category
        dr.Item("sydavia_premium") = sydavia_premium

        dr.Item("lock_user_id") = lock_user_id
        If IsDate(lock_timestamp) Then
            dr.Item("lock_timestamp") = lock_timestamp
        Else
            dr.Item("lock_timestamp") = DBNull.Value
        End If
        dt_audit.Rows.Add(dr)
        audit_dataset.Tables.Add(dt_audit)
    End Sub

    ''' <summary>
    ''' Copies the single row of the table into the properties; a table with zero or several rows
    ''' leaves the object unchanged.
    ''' </summary>
    Public Sub populate_object(dt_single_record As DataTable)

        If dt_single_record.Rows.Count = 1 Then

            Dim dr As DataRow = dt_single_record.Rows(0)

            ' CInt and CStr throw on DBNull, so every column read without an IsDBNull check must
            ' be non-null in the row.
            ID = CInt(dr.Item("ID"))
            active = CInt(dr.Item("active"))
            title = CStr(dr.Item("title"))
            product_family_id = CInt(dr.Item("product_family_id"))
            collection_id = CInt(dr.Item("collection_id"))
            range_id = CInt(dr.Item("range_id"))
            pdf_original_filename = CStr(dr.Item("pdf_original_filename"))
            pdf_file_size = CStr(dr.Item("pdf_file_size"))
            ' NULL dates become empty strings, which the save functions' IsDate checks turn back
            ' into NULL.
            If IsDBNull(dr.Item("pdf_file_date")) Then
                pdf_file_date = String.Empty
            Else
                pdf_file_date = dr.Item("pdf_file_date")
            End If
            display_order = CInt(dr.Item("display_order"))
            image_library = CInt(dr.Item("image_library"))
            sydavia = CInt(dr.Item("sydavia"))
            kitchen_makers = CInt(dr.Item("kitchen_makers"))
            oblavik = CInt(dr.Item("oblavik"))
            order_online = CInt(dr.Item("order_online"))
            document_type = CInt(dr.Item("document_type"))
            document_category = CInt(dr.Item("document_category"))
            sydavia_premium = CInt(dr.Item("sydavia_premium"))
            lock_user_id = CInt(dr.Item("lock_user_id"))
            If IsDBNull(dr.Item("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                lock_timestamp = dr.Item("lock_timestamp")
            End If

            ' The name columns appear only when the query joined them in; if a column is missing
            ' or NULL, the property keeps its previous value.
            If dt_single_record.Columns.Contains("product_family_name") Then
                If Not IsDBNull(dr.Item("product_family_name")) Then
                    product_family_name = dr.Item("product_family_name")
                End If
            End If

            If dt_single_record.Columns.Contains("document_type_name") Then
                If Not IsDBNull(dr.Item("document_type_name")) Then
                    document_type_name = dr.Item("document_type_name")
                End If
            End If

            If dt_single_record.Columns.Contains("document_category_name") Then
                If Not IsDBNull(dr.Item("document_category_name")) Then
                    document_category_name = dr.Item("document_category_name")
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Passes this object to databutler.save_document and returns that function's integer result.
    ''' </summary>
    Public Function Save() As Integer
        Return databutler.save_document(Me)
    End Function

    Public Function import_document() As Integer
        Return databutler.import_document(Me)
    End Function

    Public Sub Delete()
        databutler.delete_document(Me.ID)
    End Sub

    ''' <summary>
    ''' Returns the id of a record the user can fill in. It first reuses an expired row marked for
    ''' deletion by stamping it with a fresh lock; if there is none, it saves a new blank inactive
    ''' record locked to the user.
    ''' </summary>
    Public Function get_temp_record_id(edit_user_id As Integer) As Integer
        Dim temp_record_id As Integer = 0

        '---get code of first suitable expired record. If no expired record, create new code and save an instance
        Dim dt_temp_record As DataTable = databutler.get_expired_unused_document_record()

        ' An empty table leaves the object untouched, so this branch relies on ID still being 0
        ' when no expired record exists, as it is on a freshly constructed object.
        populate_object(dt_temp_record)
        If Me.ID <> 0 Then
            '--- get id from first available temp record
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            ' Save's return value is not used here; the reused row keeps the ID already loaded
            ' into the object.
            Save()
            temp_record_id = Me.ID
        Else
            '--- no expired record. Create new dummy data object and save to database
            active = cSNC_ACTIVE_STATES.inactive
            title = ""
            product_family_id = 0
            collection_id = 0
            range_id = 0
            pdf_original_filename = ""
            pdf_file_size = 0
            pdf_file_date = ""
            display_order = 0
            image_library = 0
            sydavia = 0
            kitchen_makers = 0
            oblavik = 0
            order_online = 0
            document_type = 0
            document_category = 0
            sydavia_premium = 0

            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id

            ' Unlike the reuse branch, the new record's id comes from save_document's return
            ' value, since the object's ID was never loaded.
            temp_record_id = databutler.save_document(Me)
        End If

        Return temp_record_id

    End Function

    ''' <summary>
    ''' Tries to give edit_user_id the lock on target_record_id, stamping it with my_lock_timestamp.
    ''' The lock is granted when the record is unlocked, already held by the same user, or held by
    ''' someone idle longer than the auto-logout interval. The returned array holds the status, a
    ''' lock timestamp and a lock user id, each as a string.
    ''' </summary>
    Public Function request_edit_record_lock(edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()
        Dim current_lock_user_id As Integer = 0
        Dim current_lock_timestamp As String = String.Empty
        Dim return_status As Integer = 0 '--- 0=error, 1=ok 2=pre-empted

        Dim dt_target_record As DataTable = databutler.get_document_by_id(target_record_id)

        populate_object(dt_target_record)

        If Me.ID <> 0 Then
            ' A lock_user_id of 0 means nobody holds the lock.
            If Me.lock_user_id = 0 Then
                '--- no lock owner, get lock, update lock values
                lock_timestamp = my_lock_timestamp
                lock_user_id = edit_user_id
                Save()
                return_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                current_lock_timestamp = ""
                current_lock_user_id = 0
            Else
                If lock_user_id <> edit_user_id Then
                    '--- different lock owner than us
                    Dim logout_after_seconds As Integer = CInt(System.Web.HttpContext.Current.Application("auto_logout_interval")) * 60
                    ' With a 1200-second limit and a lock stamped 25 minutes ago, the difference
                    ' is 1500 seconds, so the lock is taken over. CDate expects lock_timestamp to
                    ' parse as a date whenever a lock owner is set, and an empty string throws
                    ' here.
                    If (CInt(DateDiff(DateInterval.Second, CDate(lock_timestamp), Now)) > logout_after_seconds) Then

                        '--------------------------------------------------------------------------------------------------------
                        ' Since you will be logged out of the site automatically once the system idles for (logout_after_seconds)
                        ' assume lock has expired and pre-empt lock owner, grab lock for current user
                        '--------------------------------------------------------------------------------------------------------
                        lock_timestamp = my_lock_timestamp
                        lock_user_id = edit_user_id
                        Save()
                        return_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        current_lock_timestamp = ""
                        current_lock_user_id = 0
                    Else
                        return_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    '--- same edit_user_id id as ours, update lock timestamp and let current user have lock
                    '--- most likely case: user has open same document in two tabs and is trying to edit in both tabs
                    lock_timestamp = my_lock_timestamp
                    lock_user_id = edit_user_id
                    Save()
                    return_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    current_lock_timestamp = ""
                    current_lock_user_id = 0
                End If
                ' Whichever inner branch ran, the returned timestamp and user id are the values
                ' now on the object: the caller's own after taking the lock, or the holder's when
                ' the status is locked.
                current_lock_timestamp = Me.lock_timestamp
                current_lock_user_id = Me.lock_user_id
            End If

        Else
            '--- no respective record. return status 0
            return_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            current_lock_timestamp = ""
            current_lock_user_id = 0
        End If

        ' The order is status, lock timestamp, then lock user id, with the numbers turned into
        ' strings.
        Return {return_status.ToString, current_lock_timestamp, current_lock_user_id.ToString}
    End Function


    ''' <summary>
    ''' Clears the locks held by target_user_id on document records, optionally only those with
    ''' target_lock_timestamp, by passing both to databutler.document_unlock_all_session_records.
    ''' </summary>
    Public Sub unlock_all_session_records(target_user_id As Integer, Optional target_lock_timestamp As String = Nothing)
        '--- remove lock from ALL records for target_user_id and optionally target_lock_timestamp on this table - used when user is logging out
        databutler.document_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub

End Class

''' <summary>
''' A document category with an id and a name, loaded from a single row returned by databutler.
''' </summary>
Public Class document_category


    Private _ID As Integer
    Private _name As String


    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property

    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fills ID and name only when the lookup returns exactly one row; otherwise ID stays 0 and
    ''' name stays Nothing.
    ''' </summary>
    Public Sub New(document_category_id As Integer)

        Dim dt_document_category As DataTable = databutler.get_document_category(document_category_id)

        If dt_document_category.Rows.Count = 1 Then
            Dim dr As DataRow = dt_document_category.Rows(0)
            Me.ID = CInt(dr.Item("ID"))
            ' CStr throws on a NULL name, so the row must carry a non-null name.
            Me.name = CStr(dr.Item("name"))
        End If

    End Sub

End Class

''' <summary>
''' A typed list of document_category objects built on CollectionBase, whose inner List stores items
''' as Object.
''' </summary>
Public Class document_category_collection
    Inherits CollectionBase
    Public Sub Add(NewObj As document_category)
        List.Add(NewObj)
    End Sub
    ''' <summary>
    ''' List.Item returns an Object, which is converted to document_category on assignment; an index
    ''' outside the list throws.
    ''' </summary>
    Default Public ReadOnly Property document_category(Index As Integer) As document_category
        Get
            Dim obj As document_category = List.Item(Index)
            Return obj
        End Get
    End Property
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Appends one document_category for each row returned by databutler. The list is not cleared
    ''' first, so a second call adds the same rows again.
    ''' </summary>
    Public Sub get_all_index_items()
        Dim dt_document_category As New DataTable
        dt_document_category = databutler.get_all_index_items_document_category_collection()
        For Each dr As DataRow In dt_document_category.Rows
            Dim this_document_category As New document_category
            this_document_category.ID = CInt(dr.Item("ID"))
            this_document_category.name = CStr(dr.Item("name"))
            Add(this_document_category)
        Next
    End Sub

End Class
