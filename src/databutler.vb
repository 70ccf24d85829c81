' Reads and writes two groups of MySQL rows, company event registrations and documents, through
' shared functions. Each function opens its own connection, runs one parameterised command, and
' closes the connection before returning. Reads fill a DataSet through a MySqlDataAdapter and
' return its first table, so callers get disconnected rows that stay usable after the connection
' is gone. Writes go through save_company_event_registration and save_document, which choose
' insert or update by whether the object's ID is zero. The insert paths then ask the same
' connection for LAST_INSERT_ID to learn the key the database assigned, except import_document,
' which writes a caller-supplied id.
Imports Microsoft.VisualBasic
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Text
Imports System.Security.Cryptography
Imports System.configuration.ConfigurationManager


Partial Public Class databutler

#Region "company_event"


    ''' <summary>
    ''' Returns the company_events rows whose id equals company_event_id, with every column; when
    ''' nothing matches, the table has no rows rather than being Nothing.
    ''' </summary>
    Public Shared Function get_company_event_by_id(company_event_id As Integer) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        ' NOTE: [*] Shouldn't be used, instead YOU should pick
        '           fields for performance and clarity

        With cmd
            ' The id is bound as a named parameter rather than concatenated into the SQL text, so
            ' its value is sent as data and never becomes part of the statement itself.
            .Parameters.Add("@id", MySqlDbType.Int16).Value = company_event_id
            .CommandText = "SELECT * FROM company_events where company_events.id = @id"
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        ' Fill runs the SELECT and creates table 0 even when no row matches, which is why
        ' Tables(0) can be read below without a check.
        da.Fill(ds)

        ' The connection is closed by hand before the Using block disposes it again. The DataSet
        ' is already filled by then, and a DataTable holds its rows without a connection, so the
        ' returned table stays readable.
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns every company event with no filter, earliest registration_opening_date first.
    ''' </summary>
    Public Shared Function get_all_index_items_company_event_collection() As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        Dim sql As New StringBuilder
        ' The StringBuilder only splits the statement over two appends; the trailing space after
        ' the table name keeps ORDER BY from running into it.
        sql.Append("SELECT * FROM company_events ")
        sql.Append("ORDER BY company_events.registration_opening_date")

        With cmd
            .CommandText = sql.ToString()
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(ds)

        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Looks up one registration by id; as with the other lookups here, an unknown id yields an
    ''' empty table rather than an error.
    ''' </summary>
    Public Shared Function get_company_event_registration_by_id(item_id As Integer) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = item_id
            .CommandText = "SELECT company_event_registrations.* FROM company_event_registrations WHERE company_event_registrations.id = @id"
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(ds)

        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Routes a registration to insert or update, with an ID of 0 marking an unsaved object. For
    ''' example, ID 0 goes to add_company_event_registration and returns the key the database
    ''' assigned, while ID 17 runs the UPDATE and returns 17. The object's own ID is not changed
    ''' here, so a caller that saves the same object again must first copy the returned value into
    ''' it, or the next save inserts another row.
    ''' </summary>
    Public Shared Function save_company_event_registration(ByRef this_company_event_registration As company_event_registration) As Integer

        Dim new_id As Integer = 0

        If this_company_event_registration.ID = 0 Then
            new_id = add_company_event_registration(this_company_event_registration)
        Else
            update_company_event_registration(this_company_event_registration)
            new_id = this_company_event_registration.ID
        End If

        Return new_id

    End Function
    ''' <summary>
    ''' Inserts a registration and returns its new key, or 0 when the follow-up query does not yield
    ''' exactly one row.
    ''' </summary>
    Private Shared Function add_company_event_registration(ByRef this_company_event_registration As company_event_registration) As Integer

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn
        With cmd
            .Parameters.Add("@event_id", MySqlDbType.Int16).Value = this_company_event_registration.event_id
            .Parameters.Add("@company_name", MySqlDbType.String).Value = this_company_event_registration.company_name
            .Parameters.Add("@account_number", MySqlDbType.String).Value = this_company_event_registration.account_number
            .Parameters.Add("@primary_contact_name", MySqlDbType.String).Value = this_company_event_registration.primary_contact_name
            .Parameters.Add("@email_address", MySqlDbType.String).Value = this_company_event_registration.email_address
            .Parameters.Add("@opt_in", MySqlDbType.Bit).Value = this_company_event_registration.opt_in
            ' A timestamp that IsDate accepts is sent as a "yyyy-MM-dd HH:mm:ss" string; anything
            ' else, including an empty value, stores NULL instead of raising a conversion error.
            If IsDate(this_company_event_registration.registration_timestamp) Then
                .Parameters.Add("@registration_timestamp", MySqlDbType.DateTime).Value = CDate(this_company_event_registration.registration_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else : .Parameters.Add("@registration_timestamp", MySqlDbType.DateTime).Value = System.DBNull.Value
            End If
            ' The column list and the VALUES list must stay in the same order, and each @name is
            ' matched to the Parameters collection by name, so adding a column means adding a
            ' parameter, a column name and a placeholder together.
            .CommandText = "INSERT INTO company_event_registrations (event_id, company_name, account_number, primary_contact_name, email_address, opt_in, registration_timestamp) " &
                                    "VALUES (@event_id, @company_name, @account_number, @primary_contact_name, @email_address, @opt_in, @registration_timestamp)"
            ' ExecuteNonQuery needs an open connection, and no Open call appears here, so the
            ' connection from OpenDbConnection has to arrive already open.
            .ExecuteNonQuery()
        End With
        cmd = Nothing

        ' MySQL tracks LAST_INSERT_ID per connection, so this query must run on the same conn
        ' after the INSERT and before it is closed; on another connection it would not report this
        ' row's key.
        Dim cmdNew As New MySqlCommand
        cmdNew.Connection = conn
        cmdNew.CommandText = "SELECT LAST_INSERT_ID()"

        Dim ds_new As New DataSet
        Dim da_new As New MySqlDataAdapter
        da_new.SelectCommand = cmdNew
        da_new.Fill(ds_new)

        conn.Close()
        conn.Dispose()

        Dim new_id As Integer = 0
        ' The result column is named by the expression text "LAST_INSERT_ID()", and CInt narrows
        ' the server's unsigned integer to Integer; any row count other than one leaves new_id at
        ' 0.
        If ds_new.Tables(0).Rows.Count = 1 Then new_id = CInt(ds_new.Tables(0).Rows(0)("LAST_INSERT_ID()"))

        Return new_id
        End Using

    End Function
    ''' <summary>
    ''' Overwrites every column of the row whose id matches the object's ID with the object's
    ''' current values. An ID with no matching row changes nothing and raises no error, since
    ''' ExecuteNonQuery's affected-row count is not examined.
    ''' </summary>
    Private Shared Sub update_company_event_registration(ByRef this_company_event_registration As company_event_registration)

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn
        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_company_event_registration.ID
            .Parameters.Add("@event_id", MySqlDbType.Int16).Value = this_company_event_registration.event_id
            .Parameters.Add("@company_name", MySqlDbType.VarChar).Value = this_company_event_registration.company_name
            .Parameters.Add("@account_number", MySqlDbType.VarChar).Value = this_company_event_registration.account_number
            .Parameters.Add("@primary_contact_name", MySqlDbType.VarChar).Value = this_company_event_registration.primary_contact_name
            .Parameters.Add("@email_address", MySqlDbType.VarChar).Value = this_company_event_registration.email_address
            .Parameters.Add("@opt_in", MySqlDbType.Bit).Value = this_company_event_registration.opt_in
            ' Follows the same date rule as the insert: a parsable timestamp is written as
            ' formatted text and any other value as NULL, so an empty timestamp on the object
            ' clears the stored one.
            If IsDate(this_company_event_registration.registration_timestamp) Then
                .Parameters.Add("@registration_timestamp", MySqlDbType.Timestamp).Value = CDate(this_company_event_registration.registration_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
            Else : .Parameters.Add("@registration_timestamp", MySqlDbType.Timestamp).Value = System.DBNull.Value
            End If
            .CommandText = "UPDATE company_event_registrations " &
                                    "SET event_id=@event_id, company_name=@company_name, account_number=@account_number, " &
                                    "primary_contact_name=@primary_contact_name, email_address=@email_address, opt_in=@opt_in, registration_timestamp=@registration_timestamp " &
                                    "WHERE id=@id"

            .ExecuteNonQuery()
        End With
        cmd = Nothing

        conn.Close()
        conn.Dispose()
        End Using

    End Sub
    ''' <summary>
    ''' Lists all registrations grouped by event_id ascending and, within each event, newest
    ''' registration_timestamp first; in MySQL's descending sort, rows with a NULL timestamp come
    ''' after the dated ones.
    ''' </summary>
    Public Shared Function get_all_index_items_company_event_registration_collection() As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn
        cmd.CommandText = "SELECT company_event_registrations.* FROM company_event_registrations " &
                            "ORDER BY company_event_registrations.event_id ASC, company_event_registrations.registration_timestamp DESC "
        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(ds)
        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
#End Region
#Region "document"

    ''' <summary>
    ''' Returns one document row plus product_family_name from product_families. The LEFT JOIN keeps
    ''' the document even when its product_family_id has no matching family, leaving that name NULL.
    ''' </summary>
    Public Shared Function get_document_by_id(document_id As Integer) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        ' NOTE: [*] Shouldn't be used, instead YOU should pick
        '           fields for performance and clarity

        With cmd
            .Parameters.Add("@id", MySqlDbType.Int16).Value = document_id
            .CommandText = "SELECT documents.*, product_families.name as product_family_name FROM documents LEFT JOIN product_families ON product_families.id=documents.product_family_id WHERE documents.id = @id"
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(ds)

        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function
    ''' <summary>
    ''' Uses the same ID-zero rule as save_company_event_registration. An ID of 0 inserts through
    ''' add_document and returns the assigned key; any other ID updates that row and returns the ID
    ''' unchanged, without writing the new key back into the object.
    ''' </summary>
    Public Shared Function save_document(ByRef this_document As document) As Integer

        Dim new_id As Integer = 0

        If this_document.ID = 0 Then
            new_id = add_document(this_document)
        Else
            update_document(this_document)
            new_id = this_document.ID
        End If

        Return new_id

    End Function
    ''' <summary>
    ''' Inserts a document whose id column is taken from the object instead of being assigned by the
    ''' database, so the stored row keeps the key it was given; otherwise it binds the same columns
    ''' as add_document.
    ''' </summary>
    Public Shared Function import_document(ByRef this_document As document) As Integer

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn
        With cmd

            ' An ID of 0 is bound here like any other value; only save_document treats 0 as a
            ' request for a new key.
            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_document.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_document.active
            .Parameters.Add("@title", MySqlDbType.String).Value = this_document.title
            .Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = this_document.product_family_id
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_document.collection_id
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_document.range_id
            .Parameters.Add("@pdf_original_filename", MySqlDbType.String).Value = this_document.pdf_original_filename
            .Parameters.Add("@pdf_file_size", MySqlDbType.Int32).Value = this_document.pdf_file_size
            ' pdf_file_date is sent as a "yyyy-MM-dd" string when IsDate accepts it, so any time
            ' of day is dropped; otherwise the column gets NULL.
            If IsDate(this_document.pdf_file_date) Then
                .Parameters.Add("@pdf_file_date", MySqlDbType.Date).Value = CDate(this_document.pdf_file_date).ToString("yyyy-MM-dd")
            Else : .Parameters.Add("@pdf_file_date", MySqlDbType.Date).Value = System.DBNull.Value
            End If
            .Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_document.display_order
            .Parameters.Add("@image_library", MySqlDbType.Int16).Value = this_document.image_library
            .Parameters.Add("@sydavia", MySqlDbType.Int16).Value = this_document.sydavia
            .Parameters.Add("@kitchen_makers", MySqlDbType.Int16).Value = this_document.kitchen_makers
            .Parameters.Add("@oblavik", MySqlDbType.Int16).Value = this_document.oblavik
            .Parameters.Add("@order_online", MySqlDbType.Int16).Value = this_document.order_online
            .Parameters.Add("@document_type", MySqlDbType.Int16).Value = this_document.document_type
            .Parameters.Add("@document_category", MySqlDbType.Int16).Value = this_document.document_category
            .Parameters.Add("@sydavia_premium", MySqlDbType.Int16).Value = this_document.sydavia_premium
            ' Unlike pdf_file_date, the lock timestamp is passed as a Date value rather than
            ' formatted text, so its time of day is kept.
            If IsDate(this_document.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = CDate(this_document.lock_timestamp)
            Else : .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = System.DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_document.lock_user_id
            ' The id column comes first in both the column list and the value list here, bound
            ' from @id; add_document leaves it out of both.
            .CommandText = "INSERT INTO documents " &
                "(id, active, title, product_family_id, collection_id, range_id, pdf_original_filename, pdf_file_size, pdf_file_date, display_order, image_library, sydavia, kitchen_makers, oblavik, order_online, document_type, document_category, sydavia_premium, lock_timestamp, lock_user_id) " &
                "values " &
                "(@id, @active, @title, @product_family_id, @collection_id, @range_id, @pdf_original_filename, @pdf_file_size, @pdf_file_date, @display_order, @image_library, @sydavia, @kitchen_makers, @oblavik, @order_online, @document_type, @document_category, @sydavia_premium, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()
        End With
        cmd = Nothing

        Dim cmdNew As New MySqlCommand
        cmdNew.Connection = conn
        cmdNew.CommandText = "SELECT LAST_INSERT_ID()"

        Dim ds_new As New DataSet
        Dim da_new As New MySqlDataAdapter
        da_new.SelectCommand = cmdNew
        da_new.Fill(ds_new)

        conn.Close()
        conn.Dispose()

        Dim new_id As Integer = 0
        If ds_new.Tables(0).Rows.Count = 1 Then new_id = CInt(ds_new.Tables(0).Rows(0)("LAST_INSERT_ID()"))

        ' Returns the ID the caller supplied, which is the value written into the id column above.
        Return this_document.ID
        End Using

    End Function

    ''' <summary>
    ''' Inserts a new document without an id column, so MySQL assigns the key, then reads that key
    ''' back with LAST_INSERT_ID on the same connection. It returns 0 when that read does not
    ''' produce exactly one row.
    ''' </summary>
    Private Shared Function add_document(ByRef this_document As document) As Integer

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn
        With cmd
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_document.active
            .Parameters.Add("@title", MySqlDbType.String).Value = this_document.title
            .Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = this_document.product_family_id
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_document.collection_id
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_document.range_id
            .Parameters.Add("@pdf_original_filename", MySqlDbType.String).Value = this_document.pdf_original_filename
            .Parameters.Add("@pdf_file_size", MySqlDbType.Int32).Value = this_document.pdf_file_size
            ' Same date handling as the import path: the date alone is formatted for a parsable
            ' value, and NULL is stored for anything IsDate rejects.
            If IsDate(this_document.pdf_file_date) Then
                .Parameters.Add("@pdf_file_date", MySqlDbType.Date).Value = CDate(this_document.pdf_file_date).ToString("yyyy-MM-dd")
            Else : .Parameters.Add("@pdf_file_date", MySqlDbType.Date).Value = System.DBNull.Value
            End If
            .Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_document.display_order
            .Parameters.Add("@image_library", MySqlDbType.Int16).Value = this_document.image_library
            .Parameters.Add("@sydavia", MySqlDbType.Int16).Value = this_document.sydavia
            .Parameters.Add("@kitchen_makers", MySqlDbType.Int16).Value = this_document.kitchen_makers
            .Parameters.Add("@oblavik", MySqlDbType.Int16).Value = this_document.oblavik
            .Parameters.Add("@order_online", MySqlDbType.Int16).Value = this_document.order_online
            .Parameters.Add("@document_type", MySqlDbType.Int16).Value = this_document.document_type
            .Parameters.Add("@document_category", MySqlDbType.Int16).Value = this_document.document_category
            .Parameters.Add("@sydavia_premium", MySqlDbType.Int16).Value = this_document.sydavia_premium
            If IsDate(this_document.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = CDate(this_document.lock_timestamp)
            Else : .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = System.DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_document.lock_user_id
            .CommandText = "INSERT INTO documents " &
                "(active, title, product_family_id, collection_id, range_id, pdf_original_filename, pdf_file_size, pdf_file_date, display_order, image_library, sydavia, kitchen_makers, oblavik, order_online, document_type, document_category, sydavia_premium, lock_timestamp, lock_user_id) " &
                "values " &
                "(@active, @title, @product_family_id, @collection_id, @range_id, @pdf_original_filename, @pdf_file_size, @pdf_file_date, @display_order, @image_library, @sydavia, @kitchen_makers, @oblavik, @order_online, @document_type, @document_category, @sydavia_premium, @lock_timestamp, @lock_user_id)"
            .ExecuteNonQuery()
        End With
        cmd = Nothing

        ' This second command reuses conn on purpose, because the key just generated is visible
        ' only to the session that ran the INSERT.
        Dim cmdNew As New MySqlCommand
        cmdNew.Connection = conn
        cmdNew.CommandText = "SELECT LAST_INSERT_ID()"

        Dim ds_new As New DataSet
        Dim da_new As New MySqlDataAdapter
        da_new.SelectCommand = cmdNew
        da_new.Fill(ds_new)

        conn.Close()
        conn.Dispose()

        Dim new_id As Integer = 0
        If ds_new.Tables(0).Rows.Count = 1 Then new_id = CInt(ds_new.Tables(0).Rows(0)("LAST_INSERT_ID()"))

        Return new_id
        End Using

    End Function

    ''' <summary>
    ''' Rewrites every document column except id for the row matching the object's ID. All fields
    ''' are written, not just changed ones, so the object must carry the row's full current values
    ''' before it is saved.
    ''' </summary>
    Private Shared Sub update_document(ByRef this_document As document)

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn
        With cmd

            .Parameters.Add("@id", MySqlDbType.Int16).Value = this_document.ID
            .Parameters.Add("@active", MySqlDbType.Int16).Value = this_document.active
            .Parameters.Add("@title", MySqlDbType.VarChar).Value = this_document.title
            .Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = this_document.product_family_id
            .Parameters.Add("@collection_id", MySqlDbType.Int16).Value = this_document.collection_id
            .Parameters.Add("@range_id", MySqlDbType.Int16).Value = this_document.range_id
            .Parameters.Add("@pdf_original_filename", MySqlDbType.VarChar).Value = this_document.pdf_original_filename
            .Parameters.Add("@pdf_file_size", MySqlDbType.Decimal).Value = this_document.pdf_file_size
            If IsDate(this_document.pdf_file_date) Then
                .Parameters.Add("@pdf_file_date", MySqlDbType.Date).Value = CDate(this_document.pdf_file_date).ToString("yyyy-MM-dd")
            Else : .Parameters.Add("@pdf_file_date", MySqlDbType.Date).Value = System.DBNull.Value
            End If
            .Parameters.Add("@display_order", MySqlDbType.Int16).Value = this_document.display_order
            .Parameters.Add("@image_library", MySqlDbType.Int16).Value = this_document.image_library
            .Parameters.Add("@sydavia", MySqlDbType.Int16).Value = this_document.sydavia
            .Parameters.Add("@kitchen_makers", MySqlDbType.Int16).Value = this_document.kitchen_makers
            .Parameters.Add("@oblavik", MySqlDbType.Int16).Value = this_document.oblavik
            .Parameters.Add("@order_online", MySqlDbType.Int16).Value = this_document.order_online
            .Parameters.Add("@document_type", MySqlDbType.Int16).Value = this_document.document_type
            .Parameters.Add("@document_category", MySqlDbType.Int16).Value = this_document.document_category
            .Parameters.Add("@sydavia_premium", MySqlDbType.Int16).Value = this_document.sydavia_premium

            ' The lock timestamp is only checked with IsDate and then passed as the object holds
            ' it, leaving conversion to the provider; a value IsDate rejects is stored as NULL,
            ' clearing the lock time.
            If IsDate(this_document.lock_timestamp) Then
                .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = this_document.lock_timestamp
            Else : .Parameters.Add("@lock_timestamp", MySqlDbType.DateTime).Value = System.DBNull.Value
            End If
            .Parameters.Add("@lock_user_id", MySqlDbType.Int16).Value = this_document.lock_user_id

            .CommandText = "UPDATE documents " &
                "SET active=@active, title=@title, product_family_id=@product_family_id, collection_id=@collection_id, range_id=@range_id, pdf_original_filename=@pdf_original_filename, pdf_file_size=@pdf_file_size, pdf_file_date=@pdf_file_date, display_order=@display_order, image_library=@image_library, sydavia=@sydavia, kitchen_makers=@kitchen_makers, oblavik=@oblavik, order_online=@order_online, document_type=@document_type, document_category=@document_category, sydavia_premium=@sydavia_premium, lock_timestamp=@lock_timestamp, lock_user_id=@lock_user_id " &
                "WHERE id=@id"

            .ExecuteNonQuery()
        End With
        cmd = Nothing

        conn.Close()
        conn.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Lists documents whose active value is 0 or more, so rows with active 0 are returned
    ''' alongside those with 1 and only negative values are left out; results are sorted by
    ''' display_order ascending.
    ''' </summary>
    Public Shared Function get_all_index_items_document_collection() As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        cmd.CommandText = "SELECT documents.*, product_families.name as product_family_name " &
            "FROM documents " &
            "LEFT JOIN product_families ON product_families.id=documents.product_family_id " &
            "WHERE documents.active >=0 " &
            "ORDER BY documents.display_order ASC"

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(ds)

        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns only documents with active=1, ordered by display_order ascending; no date column
    ''' takes part in the ordering.
    ''' </summary>
    Public Shared Function get_all_active_document_by_date_DESC() As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        Dim sql As New StringBuilder
        sql.Append("SELECT documents.*, product_families.name as product_family_name FROM documents LEFT JOIN product_families ON product_families.id=documents.product_family_id WHERE ")
        sql.Append("documents.active=1 ORDER BY documents.display_order ASC")

        With cmd
            .CommandText = sql.ToString()
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(ds)

        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Returns documents with active=1 ordered by title descending, so a title starting with Z
    ''' comes before one starting with A.
    ''' </summary>
    Public Shared Function get_all_active_document_by_title_ASC() As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        Dim sql As New StringBuilder
        sql.Append("SELECT documents.*, product_families.name as product_family_name FROM documents LEFT JOIN product_families ON product_families.id=documents.product_family_id WHERE ")
        sql.Append("documents.active=1 ORDER BY documents.title DESC")

        With cmd
            .CommandText = sql.ToString()
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(ds)

        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Filters active documents to one product family and one document_type, sorted alphabetically
    ''' by title. Both ids must match exactly, so passing 0 matches only rows stored with 0, not all
    ''' rows.
    ''' </summary>
    Public Shared Function get_active_order_online_documents_by_product_family_and_type(target_product_family_id As Integer, target_document_type As Integer) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        Dim sql As New StringBuilder
        sql.Append("SELECT documents.*, product_families.name as product_family_name FROM documents ")
        sql.Append("LEFT JOIN product_families ON product_families.id=documents.product_family_id WHERE ")
        ' The placeholder names differ from the argument names; what matters is that each @name in
        ' the SQL has a Parameters entry spelled the same, which the With block below adds.
        sql.Append("documents.active=1 AND documents.product_family_id=@product_family_id AND documents.document_type=@target_document_type ORDER BY documents.title ASC")

        With cmd
            .Parameters.Add("@product_family_id", MySqlDbType.Int16).Value = target_product_family_id
            .Parameters.Add("@target_document_type", MySqlDbType.Int16).Value = target_document_type
            .CommandText = sql.ToString()
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(ds)

        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

    ''' <summary>
    ''' Narrows active documents by product family, type and category together, and adds the
    ''' readable name of each through LEFT JOINs. A document whose type or category id has no lookup
    ''' row is still returned, with a NULL name. Results follow display_order ascending.
    ''' </summary>
    Public Shared Function get_active_documents_by_pf_type_category(target_product_family_id As Integer, target_document_type As Integer, target_document_category As Integer) As DataTable

        Using conn As MySqlConnection = OpenDbConnection()
        Dim cmd As New MySqlCommand
        cmd.Connection = conn

        Dim sql As New StringBuilder
        sql.Append("SELECT product_families.name as product_family_name, document_types.name as document_type_name, document_categories.name as document_category_name, documents.* ")
        sql.Append("FROM documents ")
        sql.Append("LEFT JOIN product_families ON product_families.id=documents.product_family_id ")
        sql.Append("LEFT JOIN document_types ON document_types.id=documents.document_type ")
        sql.Append("LEFT JOIN document_categories ON document_categories.id=documents.document_category ")
        sql.Append("WHERE ")
        ' All three conditions are joined with AND, so a document must match the family, the type
        ' and the category at once to appear.
        sql.Append("documents.active=1 AND documents.product_family_id=@target_product_family_id AND documents.document_type=@target_document_type AND documents.document_category=@target_document_category ")
        sql.Append("ORDER BY documents.display_order ASC")

        With cmd
            .Parameters.Add("@target_product_family_id", MySqlDbType.Int16).Value = target_product_family_id
            .Parameters.Add("@target_document_type", MySqlDbType.Int16).Value = target_document_type
            .Parameters.Add("@target_document_category", MySqlDbType.Int16).Value = target_document_category
            .CommandText = sql.ToString()
        End With

        Dim ds As New DataSet
        Dim da As New MySqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(ds)

        conn.Close()
        conn.Dispose()

        Return ds.Tables(0)
        End Using

    End Function

#End Region

End Class
