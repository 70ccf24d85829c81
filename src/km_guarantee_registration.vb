Imports MySql.Data.MySqlClient ' add MySql Data reference through Nuget
Imports System.Web

''' <summary>
''' Back-office record for one guarantee registration. The edit-lock fields (lock_user_id,
''' lock_timestamp) are kept on the same row. Date fields are held as strings, and an empty string
''' stands for a database null.
''' </summary>
Public Class km_guarantee_registration

#Region " PROPERTIES "

    Protected _ID As Integer
    Protected _active As Integer
    Protected _first_name As String
    Protected _last_name As String
    Protected _email As String
    Protected _phone_number As String
    Protected _street_address As String
    Protected _address_line_2 As String
    Protected _city As String
    Protected _county As String
    Protected _postcode As String
    Protected _date_of_purchase As String
    Protected _retailer As String
    Protected _order_reference As String
    Protected _feedback As String
    Protected _keep_me_up_to_date As Integer
    Protected _registration_timestamp As String
    Protected _audit_dataset As DataSet


    Public Property ID() As Integer
        Get
            ID = _ID
        End Get
        Set(ByVal val As Integer)
            _ID = val
        End Set
    End Property

    Public Property active() As Integer
        Get
            active = _active
        End Get
        Set(ByVal val As Integer)
            _active = val
        End Set
    End Property

    Public Property first_name() As String
        Get
            first_name = _first_name
        End Get
        Set(ByVal val As String)
            _first_name = val
        End Set
    End Property

    Public Property last_name() As String
        Get
            last_name = _last_name
        End Get
        Set(ByVal val As String)
            _last_name = val
        End Set
    End Property

    Public Property email() As String
        Get
            email = _email
        End Get
        Set(ByVal val As String)
            _email = val
        End Set
    End Property

    Public Property phone_number() As String
        Get
            phone_number = _phone_number
        End Get
        Set(ByVal val As String)
            _phone_number = val
        End Set
    End Property

    Public Property street_address() As String
        Get
            street_address = _street_address
        End Get
        Set(ByVal val As String)
            _street_address = val
        End Set
    End Property

    Public Property address_line_2() As String
        Get
            address_line_2 = _address_line_2
        End Get
        Set(ByVal val As String)
            _address_line_2 = val
        End Set
    End Property

    Public Property city() As String
        Get
            city = _city
        End Get
        Set(ByVal val As String)
            _city = val
        End Set
    End Property

    Public Property county() As String
        Get
            county = _county
        End Get
        Set(ByVal val As String)
            _county = val
        End Set
    End Property

    Public Property postcode() As String
        Get
            postcode = _postcode
        End Get
        Set(ByVal val As String)
            _postcode = val
        End Set
    End Property

    Public Property date_of_purchase() As String
        Get
            date_of_purchase = _date_of_purchase
        End Get
        Set(ByVal val As String)
            _date_of_purchase = val
        End Set
    End Property

    Public Property retailer() As String
        Get
            retailer = _retailer
        End Get
        Set(ByVal val As String)
            _retailer = val
        End Set
    End Property

    Public Property order_reference() As String
        Get
            order_reference = _order_reference
        End Get
        Set(ByVal val As String)
            _order_reference = val
        End Set
    End Property

    Public Property feedback() As String
        Get
            feedback = _feedback
        End Get
        Set(ByVal val As String)
            _feedback = val
        End Set
    End Property

    Protected _readable_km_guarantee_registration_active As String
    Public Property readable_km_guarantee_registration_active() As String
        Get
            readable_km_guarantee_registration_active = _readable_km_guarantee_registration_active
        End Get
        Set(ByVal val As String)
            _readable_km_guarantee_registration_active = val
        End Set
    End Property

    Public Property keep_me_up_to_date() As Integer
        Get
            keep_me_up_to_date = _keep_me_up_to_date
        End Get
        Set(ByVal val As Integer)
            _keep_me_up_to_date = val
        End Set
    End Property

    Public Property registration_timestamp() As String
        Get
            registration_timestamp = _registration_timestamp
        End Get
        Set(ByVal val As String)
            _registration_timestamp = val
        End Set
    End Property

    Public Property audit_dataset() As DataSet
        Get
            audit_dataset = _audit_dataset
        End Get
        Set(ByVal val As DataSet)
            _audit_dataset = val
        End Set
    End Property

    Public ReadOnly Property edit_control() As String
        Get
            edit_control = "admin_km_guarantee_registration_form.ascx"
        End Get
    End Property

    Private _list_title As String = "KM Guarantee Registration"
    Public Property list_title() As String
        Get
            list_title = _list_title
        End Get
        Set(ByVal val As String)
            _list_title = "KM Guarantee Registrations"
        End Set
    End Property

    Private _lock_timestamp As String
    Public Property lock_timestamp() As String
        Get
            lock_timestamp = _lock_timestamp
        End Get
        Set(ByVal val As String)
            _lock_timestamp = val
        End Set
    End Property

    Private _lock_user_id As Integer
    Public Property lock_user_id() As Integer
        Get
            lock_user_id = _lock_user_id
        End Get
        Set(ByVal val As Integer)
            _lock_user_id = val
        End Set
    End Property


#End Region

#Region " CONSTRUCTORS "

    Sub New()

    End Sub

    ''' <summary>
    ''' Loads the record by ID. If the lookup does not return exactly one row, every property keeps
    ''' its default and ID stays 0.
    ''' </summary>
    Sub New(ByVal km_guarantee_registration_id As Integer, Optional ByVal audit_mode As Boolean = False)

        Dim dt_single_record As DataTable

        'Get registration data from DB by ID
        dt_single_record = databutler.get_km_guarantee_registration_by_id(km_guarantee_registration_id)

        'Populate current object with data table
        populate_object(dt_single_record)

        ' The snapshot is taken straight after loading, so it holds the values as read from the
        ' database, before any property is changed.
        If audit_mode Then
            refresh_audit_dataset()
        End If

    End Sub

#End Region

#Region " CLASS DB ACTIONS (CRUD) "

    ''' <summary>
    ''' Rebuilds the audit snapshot from the current property values as a DataSet with one table and
    ''' one row, replacing any earlier snapshot.
    ''' </summary>
    Public Sub refresh_audit_dataset()

        audit_dataset = New DataSet("KMGuaranteeRegistration")
        Dim mainTable As New DataTable("km_guarantee_registrations")

        mainTable.Columns.Add("ID", GetType(Integer))
        mainTable.Columns.Add("active", GetType(Integer))
        mainTable.Columns.Add("first_name", GetType(String))
        mainTable.Columns.Add("last_name", GetType(String))
        mainTable.Columns.Add("email", GetType(String))
        mainTable.Columns.Add("phone_number", GetType(String))
        mainTable.Columns.Add("street_address", GetType(String))
        mainTable.Columns.Add("address_line_2", GetType(String))
        mainTable.Columns.Add("city", GetType(String))
        mainTable.Columns.Add("county", GetType(String))
        mainTable.Columns.Add("postcode", GetType(String))
        ' The DateTime columns only accept strings that parse as dates. The IsDate checks below
        ' send anything else, the empty string included, to DBNull.
        mainTable.Columns.Add("date_of_purchase", GetType(DateTime))
        mainTable.Columns.Add("retailer", GetType(String))
        mainTable.Columns.Add("order_reference", GetType(String))
        mainTable.Columns.Add("feedback", GetType(String))
        mainTable.Columns.Add("keep_me_up_to_date", GetType(Integer))
        mainTable.Columns.Add("registration_timestamp", GetType(DateTime))
        mainTable.Columns.Add("lock_timestamp", GetType(DateTime))
        mainTable.Columns.Add("lock_user_id", GetType(Integer))

        'Add values for main / parent table 
        Dim mainRow As DataRow = mainTable.NewRow
        mainRow("ID") = ID
        mainRow("active") = active
        mainRow("first_name") = first_name
        mainRow("last_name") = last_name
        mainRow("email") = email
        mainRow("phone_number") = phone_number
        mainRow("street_address") = street_address
        mainRow("address_line_2") = address_line_2
        mainRow("city") = city
        mainRow("county") = county
        mainRow("postcode") = postcode

        If IsDate(date_of_purchase) Then
            mainRow("date_of_purchase") = date_of_purchase
        Else
            mainRow("date_of_purchase") = DBNull.Value
        End If

        mainRow("retailer") = retailer

        mainRow("order_reference") = order_reference
        mainRow("feedback") = feedback
        mainRow("keep_me_up_to_date") = keep_me_up_to_date

        If IsDate(registration_timestamp) Then
            mainRow("registration_timestamp") = registration_timestamp
        Else
            mainRow("registration_timestamp") = DBNull.Value
        End If
        mainRow("lock_user_id") = lock_user_id
        If IsDate(lock_timestamp) Then
            mainRow("lock_timestamp") = lock_timestamp
        Else
            mainRow("lock_timestamp") = DBNull.Value
        End If
        mainTable.Rows.Add(mainRow)
        audit_dataset.Tables.Add(mainTable)

    End Sub

    ''' <summary>
    ''' Does nothing unless the table has exactly one row, so on zero or several rows the instance
    ''' keeps whatever values it already had. Only the three date columns are checked for DBNull; a
    ''' null in any other column makes CType throw InvalidCastException.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)

        'Get the first row of datatable data
        If (dt_single_record.Rows.Count = 1) Then
            Dim dr_single_record As DataRow = dt_single_record.Rows(0)

            'Copy data from database into current instance
            ID = CType(dr_single_record("ID"), Integer)
            active = CType(dr_single_record("active"), Integer)
            first_name = CType(dr_single_record("first_name"), String)
            last_name = CType(dr_single_record("last_name"), String)
            email = CType(dr_single_record("email"), String)
            phone_number = CType(dr_single_record("phone_number"), String)
            street_address = CType(dr_single_record("street_address"), String)
            address_line_2 = CType(dr_single_record("address_line_2"), String)
            city = CType(dr_single_record("city"), String)
            county = CType(dr_single_record("county"), String)
            postcode = CType(dr_single_record("postcode"), String)

            'is date_of_purchase a valid date? if so store otherwise store empty string.
            'this is important as when jscript calendar control tries to split empty strings
            'the components e.g. `South West (Torbay)` it results in a jscript error
            If IsDBNull(dr_single_record("date_of_purchase")) Then
                date_of_purchase = String.Empty
            Else
                date_of_purchase = CType(dr_single_record("date_of_purchase"), String)
            End If

            retailer = CType(dr_single_record("retailer"), String)
            order_reference = CType(dr_single_record("order_reference"), String)
            feedback = CType(dr_single_record("feedback"), String)
            keep_me_up_to_date = CType(dr_single_record("keep_me_up_to_date"), Integer)

            'is registration_timestamp a valid date? if so store otherwise store empty string.
            'this is important as when jscript calendar control tries to split empty strings
            'the components e.g. `South West (Torbay)` it results in a jscript error
            If IsDBNull(dr_single_record("registration_timestamp")) Then
                registration_timestamp = String.Empty
            Else
                registration_timestamp = CType(dr_single_record("registration_timestamp"), String)
            End If
            If IsDBNull(dr_single_record("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                ' The date value is turned into a string in the current culture, and CDate in
                ' request_edit_record_lock parses it back with the same culture.
                lock_timestamp = CType(dr_single_record("lock_timestamp"), String)
            End If
            lock_user_id = CType(dr_single_record("lock_user_id"), Integer)

        End If

    End Sub

    Public Function Save() As Integer
        Return databutler.save_km_guarantee_registration(Me)
    End Function

    ''' <summary>
    ''' Gives the edit user a record ID to work on. An expired unused record is reclaimed if one
    ''' exists; otherwise a new placeholder row is saved. The ID = 0 test below only means nothing
    ''' was found if this instance's ID was still 0 on entry, because populate_object changes
    ''' nothing when no row comes back.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer

        Dim temp_record_id As Integer = 0
        Dim dt_single_record As DataTable

        'Get a single expired unused record by ID
        dt_single_record = databutler.get_expired_unused_km_guarantee_registration_record()
        'Populate current object with data table
        populate_object(dt_single_record)

        'If we came back with ID, we can update it
        If Not Me.ID = 0 Then 'We have got one available!

            'overwrite existing values
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id

            'update/reapply record in db with new values
            Me.Save()

            'reset temp_record_id
            temp_record_id = Me.ID
        Else 'We are gonna have to create a new temp record

            'Fill it with dummy values
            active = cSNC_ACTIVE_STATES.inactive
            ' active is set to -1 just above, and the index list shows every value other than 1 as
            ' "Inactive".
            first_name = String.Empty
            last_name = String.Empty
            email = String.Empty
            phone_number = String.Empty
            street_address = String.Empty
            address_line_2 = String.Empty
            city = String.Empty
            postcode = String.Empty
            date_of_purchase = String.Empty
            retailer = String.Empty
            order_reference = String.Empty
            feedback = String.Empty
            keep_me_up_to_date = 0
            registration_timestamp = String.Empty
            ' The new row is saved already locked to the editing user, so request_edit_record_lock
            ' refuses it to other users until the auto-logout interval has passed.
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            'save it
            temp_record_id = databutler.save_km_guarantee_registration(Me)

        End If

        Return temp_record_id
    End Function

    ''' <summary>
    ''' Checks if the current record is availble for lock to the specified user
    ''' </summary>
    ''' <param name="edit_user_id"> The user requesting the lock</param>
    ''' <param name="target_record_id"> The record ID to check we can lock</param>
    ''' <returns> The lock result (0 = record not found, 1 = locked, 2 = locked by another user), the existing lock timestamp and the existing lock user ID. </returns>
    ''' <remarks></remarks>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()

        ' Result code returned as element 0: 0 when the record is not found, 1 when the lock is
        ' granted or renewed, and 2 when another user holds a lock that has not yet expired.
        Dim lock_result As Integer = 0
        Dim existing_lock_timestamp As String = String.Empty
        Dim existing_lock_user_id As Integer = 0

        'Request current record is availbly to lock
        'This function ALWAYS returns 1 record. Either with correct data to lock, or with no data to lock (see documentation)
        Dim dt_single_record As DataTable

        'Get registration data from DB by ID
        dt_single_record = databutler.get_km_guarantee_registration_by_id(target_record_id)

        'Populate current object with data table
        populate_object(dt_single_record)

        'Does record actually exist in database?
        If Not Me.ID = 0 Then

            'Current record is available for edit (no user present and not already locked)
            If Me.lock_user_id = 0 Then

                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Save()
                'Yes so affirm lock
                lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                existing_lock_timestamp = ""
                existing_lock_user_id = 0

            Else

                'Has the record been locked by a different user ID?
                If Not Me.lock_user_id = edit_user_id Then
                    'Has the auto logout interval passed?
                    Dim auto_logout_in_seconds As Integer = CType(HttpContext.Current.Application("auto_logout_interval"), Integer) * 60
                    ' Needs HttpContext.Current, so this only works inside a web request. CDate
                    ' throws if lock_timestamp is empty, so any row with a nonzero lock_user_id
                    ' must also carry a lock timestamp.
                    Dim seconds_since_user_interaction As Integer = DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now)
                    ' The application value is in minutes. With 20, the limit is 1200 seconds: the
                    ' lock lapses at 1201 seconds, but at exactly 1200 it is still held.
                    If seconds_since_user_interaction > auto_logout_in_seconds Then
                        'Yes so affirm lock
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Save()
                        'Yes so affirm lock
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        existing_lock_timestamp = ""
                        existing_lock_user_id = 0
                    Else
                        'No so provide current locked user ID's details
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If

                Else 'Requesting the same lock to allow extension (probably postback or expire_old_lock event)

                    'Affirm lock and update time
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    ' Saving the caller's new timestamp restarts the expiry clock, so a user who
                    ' keeps posting back never loses the lock.
                    Save()
                    'Yes so affirm lock
                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    existing_lock_timestamp = ""
                    existing_lock_user_id = 0

                End If

                'Set return values of whatever is persently locked ansd by who
                existing_lock_timestamp = Me.lock_timestamp
                ' These two lines overwrite the values set in each branch. On success they hold
                ' the caller's own timestamp and ID; on refusal they hold the other user's.
                existing_lock_user_id = Me.lock_user_id

            End If

        Else
            'Item does not exist in database so cannot lock
            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            existing_lock_timestamp = ""
            existing_lock_user_id = 0
        End If

        ' Elements are the result code, the lock timestamp and the lock user ID, all as strings.
        ' The last two are "" and "0" only when the record was not found.
        Dim return_values(2) As String
        return_values(0) = lock_result.ToString
        return_values(1) = existing_lock_timestamp
        return_values(2) = existing_lock_user_id.ToString

        Return return_values

    End Function

    Public Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        databutler.km_guarantee_registration_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub

#End Region

End Class

''' <summary>
''' Typed list of registrations built on CollectionBase, where the indexer casts each stored item
''' back.
''' </summary>
Public Class km_guarantee_registration_collection
    Inherits System.Collections.CollectionBase
    Public Sub Add(ByVal NewObj As km_guarantee_registration)
        List.Add(NewObj)
    End Sub
    Default Public ReadOnly Property km_guarantee_registration(ByVal Index As Integer) As km_guarantee_registration
        Get
            Return CType(List(Index), km_guarantee_registration)
        End Get
    End Property

    Sub New()

    End Sub

#Region " CLASS METHODS "

    ''' <summary>
    ''' Appends one new object per row without clearing first, so loading twice keeps both sets. The
    ''' same DBNull rule applies as in the single-record populate_object.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)

        Dim dr_single_record As DataRow

        'Loop through every row in the registration data being passed into this module
        For Each dr_single_record In dt_all_records.Rows

            Dim km_guarantee_registration_for_collection As New km_guarantee_registration

            With km_guarantee_registration_for_collection ' Populates the current instance of the registration with data from database record
                .ID = CType(dr_single_record("ID"), Integer)
                .active = CType(dr_single_record("active"), Integer)
                .first_name = CType(dr_single_record("first_name"), String)
                .last_name = CType(dr_single_record("last_name"), String)
                .email = CType(dr_single_record("email"), String)
                .phone_number = CType(dr_single_record("phone_number"), String)
                .street_address = CType(dr_single_record("street_address"), String)
                .address_line_2 = CType(dr_single_record("address_line_2"), String)
                .city = CType(dr_single_record("city"), String)
                .county = CType(dr_single_record("county"), String)
                .postcode = CType(dr_single_record("postcode"), String)

                'is date_of_purchase a valid date? if so store otherwise store empty string.
                'this is important as when jscript calendar control tries to split empty strings
                'the components e.g. `South West (Torbay)` it results in a jscript error
                If IsDBNull(dr_single_record("date_of_purchase")) Then
                    .date_of_purchase = String.Empty
                Else
                    .date_of_purchase = CType(dr_single_record("date_of_purchase"), String)
                End If

                .retailer = CType(dr_single_record("retailer"), String)
                .order_reference = CType(dr_single_record("order_reference"), String)
                .feedback = CType(dr_single_record("feedback"), String)
                .keep_me_up_to_date = CType(dr_single_record("keep_me_up_to_date"), Integer)

                'is registration_timestamp a valid date? if so store otherwise store empty string.
                'this is important as when jscript calendar control tries to split empty strings
                'the components e.g. `South West (Torbay)` it results in a jscript error
                If IsDBNull(dr_single_record("registration_timestamp")) Then
                    .registration_timestamp = String.Empty
                Else
                    .registration_timestamp = CType(dr_single_record("registration_timestamp"), String)
                End If
                If IsDBNull(dr_single_record("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = CType(dr_single_record("lock_timestamp"), String)
                End If
                .lock_user_id = CType(dr_single_record("lock_user_id"), Integer)

            End With

            'Add the new instance of the object to the collection
            Add(km_guarantee_registration_for_collection)

        Next

    End Sub

    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_km_guarantee_registration_collection
        populate_object(dt_all_records)
    End Sub

    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable

        Dim dt_all_records As DataTable
        dt_all_records = databutler.get_all_index_items_km_guarantee_registration_collection_dt(order_string, dt_list_filters)


        ' The column is added before the loop fills it and before set_columns_order is given its
        ' name.
        dt_all_records.Columns.Add(New DataColumn("readable_km_guarantee_registration_active", GetType(String)))

        For Each dr_all_records As DataRow In dt_all_records.Rows

            ' Only 1 reads as "Active"; 0, the -1 placeholder value and any other number read as
            ' "Inactive".
            If dr_all_records("active") = 1 Then
                dr_all_records("readable_km_guarantee_registration_active") = "Active"
            Else
                dr_all_records("readable_km_guarantee_registration_active") = "Inactive"
            End If

        Next

        Dim temp_class_tools As New class_tools
        Dim column_list(2) As String
        column_list(0) = "ID"
        column_list(1) = "active"
        column_list(2) = "readable_km_guarantee_registration_active"


        dt_all_records = temp_class_tools.set_columns_order(dt_all_records, column_list)
        Return dt_all_records

    End Function

#End Region


End Class
