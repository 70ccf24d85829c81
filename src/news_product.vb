' Represents the link between a news story and a product, carrying the product's range, collection
' and finish details for display alongside the link. It follows the same pattern as the news image
' record: load by id through databutler into populate_object, Save and delete by ID, an audit
' snapshot on request, and an edit lock handed out by get_temp_record_id and checked by
' request_edit_record_lock against the application's auto_logout_interval.
' news_product_duplicate_count returns the count databutler reports for a news id, a product id
' and an existing id. update_retailer_display_retailer_id forwards this record's ID with a new
' retailer id.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web

Public Class news_product
#Region " Standard Header "

    Protected _ID As Integer
    Protected _active As Integer
    Protected _news_id As Integer
    Protected _product_id As Integer
    Protected _audit_dataset As DataSet
    ''' <summary>
    ''' The collection, range and finish fields are filled by populate_object from extra columns of
    ''' the single-record lookup, with 0 or an empty string standing in for DBNull. The audit
    ''' snapshot does not include them.
    ''' </summary>
    Protected _collection_id As Integer
    Protected _collection_name As String
    Protected _range_id As Integer
    Protected _range_name As String
    Protected _finish_id As Integer
    Protected _finish_name As String
    Protected _finish_type_id As Integer
    Protected _finish_type_name As String

    Protected _readable_news_product_active As String

    ''' <summary>
    ''' This is the fixed heading. The list_title setter always restores this text, whatever value
    ''' is assigned.
    ''' </summary>
    Private _list_title As String = "Products"
    ''' <summary>
    ''' Empty text means no stored lock time, and lock_user_id 0 means nobody holds the lock.
    ''' </summary>
    Private _lock_timestamp As String
    Private _lock_user_id As Integer
#End Region
#Region " Public Properties "
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property

    Public Property active As Integer
        Get
            Return _active
        End Get
        Set(value As Integer)
            _active = value
        End Set
    End Property

    Public Property news_id() As Integer
        Get
            Return _news_id
        End Get
        Set(ByVal Value As Integer)
            _news_id = Value
        End Set
    End Property

    Public Property product_id As Integer
        Get
            Return _product_id
        End Get
        Set(value As Integer)
            _product_id = value
        End Set
    End Property
    Public Property collection_id As Integer
        Get
            Return _collection_id
        End Get
        Set(value As Integer)
            _collection_id = value
        End Set
    End Property

    Public Property collection_name As String
        Get
            Return _collection_name
        End Get
        Set(value As String)
            _collection_name = value
        End Set
    End Property
    Public Property range_id As Integer
        Get
            Return _range_id
        End Get
        Set(value As Integer)
            _range_id = value
        End Set
    End Property
    Public Property range_name As String
        Get
            Return _range_name
        End Get
        Set(value As String)
            _range_name = value
        End Set
    End Property

    Public Property finish_id As Integer
        Get
            Return _finish_id
        End Get
        Set(value As Integer)
            _finish_id = value
        End Set
    End Property

    Public Property finish_name As String
        Get
            Return _finish_name
        End Get
        Set(value As String)
            _finish_name = value
        End Set
    End Property
    Public Property finish_type_id As Integer
        Get
            Return _finish_type_id
        End Get
        Set(value As Integer)
            _finish_type_id = value
        End Set
    End Property

    Public Property finish_type_name As String
        Get
            Return _finish_type_name
        End Get
        Set(value As String)
            _finish_type_name = value
        End Set
    End Property

    Public Property readable_news_product_active() As String
        Get
            Return _readable_news_product_active
        End Get
        Set(ByVal Value As String)
            _readable_news_product_active = Value
        End Set
    End Property
    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal Value As DataSet)
            _audit_dataset = Value
        End Set
    End Property
    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_news_product_form.ascx"
        End Get
    End Property

    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal Value As String)
            _list_title = "Products"
        End Set
    End Property

    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal Value As String)
            _lock_timestamp = Value
        End Set
    End Property
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal Value As Integer)
            _lock_user_id = Value
        End Set
    End Property
#End Region
#Region " New Entry "
    ' New Entry
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " Single record new "
    'Single record
    Public Sub New(ByVal news_product_id As Integer, Optional audit_mode As Boolean = False)
        ' Loads by id. A lookup that returns anything other than one row leaves the defaults in
        ' place, so ID stays 0.
        Dim my_dt As DataTable
        my_dt = databutler.get_news_product_by_id(news_product_id)
        populate_object(my_dt)
        If audit_mode Then refresh_audit_dataset()
    End Sub
#End Region


#Region " audit dataset "
    ''' <summary>
    ''' Rebuilds audit_dataset on every call. It holds one row with id, active, news_id, product_id
    ''' and the lock pair, replacing any earlier snapshot.
    ''' </summary>
    Public Sub refresh_audit_dataset()

        audit_dataset = New DataSet("news Product")

        Dim my_table As New DataTable("news_products")

        my_table.Columns.Add("id", GetType(Integer))

        my_table.Columns.Add("active", GetType(Integer))
        my_table.Columns.Add("news_id", GetType(Integer))
        my_table.Columns.Add("product_id", GetType(Integer))


        my_table.Columns.Add("lock_timestamp", GetType(DateTime))
        my_table.Columns.Add("lock_user_id", GetType(Integer))
        Dim my_data_row As DataRow
        my_data_row = my_table.NewRow
        ' The value is written as ID into the column added as id; the DataRow lookup falls back to
        ' a case-insensitive name match.
        my_data_row.Item("ID") = Me.ID


        my_data_row.Item("active") = Me.active
        my_data_row.Item("news_id") = Me.news_id
        my_data_row.Item("product_id") = Me.product_id

        ' Non-date text, including the empty no-lock value, becomes DBNull because the column type
        ' is DateTime.
        If IsDate(Me.lock_timestamp) Then
            my_data_row.Item("lock_timestamp") = Me.lock_timestamp
        Else
            my_data_row.Item("lock_timestamp") = DBNull.Value
        End If
        my_data_row.Item("lock_user_id") = Me.lock_user_id

        my_table.Rows.Add(my_data_row)
        audit_dataset.Tables.Add(my_table)
    End Sub
#End Region
    ''' <summary>
    ''' Copies the single row only when exactly one is present. The core columns are assigned
    ''' directly. The range, collection and finish columns are each checked for DBNull, giving 0 for
    ''' ids and an empty string for names.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim my_data_row As DataRow
            my_data_row = dt_single_record.Rows(0)
            ID = my_data_row("ID")
            active = my_data_row("active")
            news_id = my_data_row("news_id")

            product_id = my_data_row("product_id")
            If IsDBNull(my_data_row("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                lock_timestamp = my_data_row("lock_timestamp")
            End If
            lock_user_id = my_data_row("lock_user_id")

            If Not IsDBNull(my_data_row("range_id")) Then
                range_id = my_data_row("range_id")
            Else
                range_id = 0
            End If
            If Not IsDBNull(my_data_row("range_name")) Then
                range_name = my_data_row("range_name")
            Else
                range_name = String.Empty
            End If

            If Not IsDBNull(my_data_row("collection_id")) Then
                collection_id = my_data_row("collection_id")
            Else
                collection_id = 0
            End If
            If Not IsDBNull(my_data_row("collection_name")) Then
                collection_name = my_data_row("collection_name")
            Else
                collection_name = String.Empty
            End If

            If Not IsDBNull(my_data_row("finish_id")) Then
                finish_id = my_data_row("finish_id")
            Else
                finish_id = 0
            End If
            If Not IsDBNull(my_data_row("finish_name")) Then
                finish_name = my_data_row("finish_name")
            Else
                finish_name = String.Empty
            End If


            If Not IsDBNull(my_data_row("finish_type_id")) Then
                finish_type_id = my_data_row("finish_type_id")
            Else
                finish_type_id = 0
            End If
            ' this is a 'real virtual table' and has include_in_name too
            finish_type_name = String.Empty
            ' finish_type_name is kept only when include_in_name is non-null and equals 1 and the
            ' name itself is non-null. For example, include_in_name 0 leaves it empty even when a
            ' name is present.
            If Not IsDBNull(my_data_row("include_in_name")) AndAlso my_data_row("include_in_name") = 1 AndAlso Not IsDBNull(my_data_row("finish_type_name")) Then
                finish_type_name = my_data_row("finish_type_name")
            End If


        End If
    End Sub
    Function Save() As Integer
        Return databutler.save_news_product(Me)
    End Function
    Sub delete()
        databutler.delete_news_product(Me.ID)
    End Sub
    ''' <summary>
    ''' Returns duplicate_count from the first row databutler returns for these three ids. This
    ''' expects at least one row, because Rows(0) on an empty table throws IndexOutOfRangeException.
    ''' </summary>
    Public Function news_product_duplicate_count(ByVal news_id As Integer, ByVal product_id As Integer,
                                      ByVal existing_id As Integer) As Integer
        Dim my_dt As DataTable
        my_dt = databutler.news_product_duplicate_count(news_id, product_id, existing_id)
        Return my_dt.Rows(0).Item("duplicate_count")
    End Function


#Region "lock timestamp and edit management"
    ''' <summary>
    ''' Gives the editor a record id. An expired unused record from databutler is re-locked to
    ''' edit_user_id and saved. Otherwise an inactive placeholder with zero news and product ids is
    ''' saved, and the integer the save call returns becomes the id.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
        Dim new_temp_record_id As Integer = 0
        Dim temp_record_table As DataTable
        temp_record_table = databutler.get_expired_unused_news_product_record
        'we have a record
        populate_object(temp_record_table)
        If Me.ID <> 0 Then
            'we have a record, update the lock values
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            Save()
            new_temp_record_id = Me.ID

        Else
            Me.active = cSNC_ACTIVE_STATES.inactive
            Me.news_id = 0
            Me.product_id = 0
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            new_temp_record_id = databutler.save_news_product(Me)
        End If
        Return new_temp_record_id
    End Function
    ''' <summary>
    ''' Returns status, lock timestamp and lock user id as strings. A free lock is taken and returns
    ''' an empty timestamp and 0. A held lock is renewed for its owner, or taken over once it is
    ''' older than the logout interval. In those cases, and on refusal, the returned pair is the
    ''' row's lock after the decision.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        Dim result_lock_user_id As Integer = 0
        Dim result_lock_timestamp As String = String.Empty
        Dim request_status As Integer = 0
        Dim target_record As DataTable = databutler.get_news_product_by_id(target_record_id)
        ' id > 0 means we got a row back
        populate_object(target_record)
        'we have a record
        If target_record.Rows.Count = 1 AndAlso Me.ID <> 0 Then
            'is anyone editing ?
            If Me.lock_user_id = 0 Then
                'no-one editing, return a message and lock it
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Save()
                request_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                result_lock_timestamp = ""
                result_lock_user_id = 0
            Else
                ' if we are, continue, if not, check the time
                If Me.lock_user_id <> edit_user_id Then


                    'there is a User ID on the row, is it inside the auto-logout interval
                    'x 60 as the Logout interval is in minutes, and DateDiff returns seconds
                    Dim logout_interval_in_seconds As Integer = HttpContext.Current.Application("auto_logout_interval") * 60
                    ' For example, auto_logout_interval 15 gives 900 seconds, so a lock stamped
                    ' 901 seconds ago is taken over but one 900 seconds old is not, since the test
                    ' is strictly greater. CType throws if the stored timestamp is not date text.
                    Dim time_since_lock_datetime As Integer = DateDiff(DateInterval.Second, CType(Me.lock_timestamp, Date), Now)
                    If time_since_lock_datetime > logout_interval_in_seconds Then

                        'we are editing, so return a message and lock it
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Save()
                        request_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        result_lock_timestamp = ""
                        result_lock_user_id = 0
                    Else
                        'there IS someone and we are NOT the one, so say sorry
                        request_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    'we are editing, so return a message and lock it
                    ' just update the time stamp, our user Id is still on the row
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    Save()
                    request_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    result_lock_timestamp = ""
                    result_lock_user_id = 0
                End If
                'set the result to the timestamp and user id of the row
                result_lock_timestamp = Me.lock_timestamp
                result_lock_user_id = Me.lock_user_id
            End If
        Else
            ' Returns status not_found with an empty timestamp and user id 0.
            request_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            result_lock_timestamp = ""
            result_lock_user_id = 0
        End If
        Return {request_status.ToString, result_lock_timestamp, result_lock_user_id.ToString}
    End Function
#End Region


    ''' <summary>
    ''' Passes this record's ID and the new retailer id to databutler; what gets updated is decided
    ''' there.
    ''' </summary>
    Public Sub update_retailer_display_retailer_id(ByVal new_retailer_id As Integer)
        databutler.update_retailer_display_retailer_id(Me.ID, new_retailer_id)
    End Sub

End Class
