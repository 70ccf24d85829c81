' Holds one retailer record as a serializable set of properties that is loaded from a single-row
' DataTable and written back through databutler calls. Each lookup (the ID constructor and the
' by-sydavia-id, by-name and by-account-number subs) fetches a table and passes it to
' populate_object. populate_object copies the columns into the fields and turns nulls in the
' optional columns into empty strings, Nothing or zero. refresh_audit_dataset takes a one-row
' snapshot of whatever values the object holds at the moment it runs, so it must come after
' loading. get_temp_record_id and request_edit_record_lock handle edit locking by writing a user
' ID and timestamp onto a record and saving it, and unlock_all_session_records releases such locks
' in bulk.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext

''' <summary>
''' Marked serializable so an instance, including its audit DataSet, can be serialized as a whole;
''' any field added later must itself be serializable or serialization of the whole object fails.
''' </summary>
<Serializable()> _
Public Class retailer

    ''' <summary>
    ''' update_details_status is typed Integer, so these members are stored and compared by their
    ''' numbers; 0 belongs to no member and is the value get_temp_record_id writes into a fresh
    ''' record.
    ''' </summary>
    Public Enum update_details_statuses
        awaiting_ret_response = 1
        ret_response_no_update = 2
        ret_suggested_updates_awaiting_acceptance = 3
        ret_suggested_updates_accepted = 4
        ret_suggested_updates_declined = 5
    End Enum

    ''' <summary>
    ''' last_update_type holds one of these as a plain Integer; a fresh record from
    ''' get_temp_record_id gets 0, which matches neither member.
    ''' </summary>
    Public Enum last_update_types
        Admin = 1
        Retailer = 2
    End Enum

    ''' <summary>
    ''' Numbering starts at 2, so an Integer of 0 or 1 cast to this type has no named member.
    ''' </summary>
    Public Enum shop_types
        prospective = 2
    End Enum
    'PROPERTIES
    Protected _ID As Integer
    ''' <summary>
    ''' An ID of 0 is how the locking methods tell that nothing was loaded, because populate_object
    ''' leaves every field untouched unless exactly one row comes back.
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    ''' <summary>
    ''' Int64 rather than Integer, and read from its column by implicit conversion with no null
    ''' check; get_retailer_by_sydavia_id looks records up by this value.
    ''' </summary>
    Protected _sydavia_id As Int64
    Public Property sydavia_id() As Int64
        Get
            Return _sydavia_id
        End Get
        Set(ByVal value As Int64)
            _sydavia_id = value
        End Set
    End Property
    ''' <summary>
    ''' Plain Integer state; get_temp_record_id writes cSNC_ACTIVE_STATES.inactive here for a fresh
    ''' record.
    ''' </summary>
    Protected _active As Integer
    Public Property active() As Integer
        Get
            Return _active
        End Get
        Set(ByVal value As Integer)
            _active = value
        End Set
    End Property
    Protected _name As String
    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
    ''' <summary>
    ''' A null column loads as an empty string, and populate_object then uses that empty string to
    ''' pick name over trading_name for screen_name.
    ''' </summary>
    Protected _trading_name As String
    Public Property trading_name() As String
        Get
            Return _trading_name
        End Get
        Set(ByVal value As String)
            _trading_name = value
        End Set
    End Property
    ''' <summary>
    ''' Has no column of its own: populate_object derives it, refresh_audit_dataset does not copy
    ''' it, and get_temp_record_id does not reset it.
    ''' </summary>
    Protected _screen_name As String
    Public Property screen_name() As String
        Get
            Return _screen_name
        End Get
        Set(ByVal value As String)
            _screen_name = value
        End Set
    End Property
    Protected _account_number As Integer
    Public Property account_number() As Integer
        Get
            Return _account_number
        End Get
        Set(ByVal value As Integer)
            _account_number = value
        End Set
    End Property
    Protected _image_filename As String
    Public Property image_filename() As String
        Get
            Return _image_filename
        End Get
        Set(ByVal value As String)
            _image_filename = value
        End Set
    End Property
    Protected _address_1 As String
    Public Property address_1() As String
        Get
            Return _address_1
        End Get
        Set(ByVal value As String)
            _address_1 = value
        End Set
    End Property
    Protected _address_2 As String
    Public Property address_2() As String
        Get
            Return _address_2
        End Get
        Set(ByVal value As String)
            _address_2 = value
        End Set
    End Property
    Protected _address_3 As String
    Public Property address_3() As String
        Get
            Return _address_3
        End Get
        Set(ByVal value As String)
            _address_3 = value
        End Set
    End Property
    Protected _address_4 As String
    Public Property address_4() As String
        Get
            Return _address_4
        End Get
        Set(ByVal value As String)
            _address_4 = value
        End Set
    End Property
    Protected _postcode As String
    Public Property postcode() As String
        Get
            Return _postcode
        End Get
        Set(ByVal value As String)
            _postcode = value
        End Set
    End Property
    'ADDED 30/1/2022.
    Protected _location As String
    ''' <summary>
    ''' Loaded with no null check, unlike the address fields, so a null location column makes
    ''' populate_object throw.
    ''' </summary>
    Public Property location() As String
        Get
            Return _location
        End Get
        Set(ByVal value As String)
            _location = value
        End Set
    End Property
    'ADDED 30/1/2022.
    Protected _location_city As String
    Public Property location_city() As String
        Get
            Return _location_city
        End Get
        Set(ByVal value As String)
            _location_city = value
        End Set
    End Property
    Protected _country As String
    Public Property country() As String
        Get
            Return _country
        End Get
        Set(ByVal value As String)
            _country = value
        End Set
    End Property
    Protected _email As String
    Public Property email() As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            _email = value
        End Set
    End Property
    Protected _web_address As String
    Public Property web_address() As String
        Get
            Return _web_address
        End Get
        Set(ByVal value As String)
            _web_address = value
        End Set
    End Property
    Protected _telephone As String
    Public Property telephone() As String
        Get
            Return _telephone
        End Get
        Set(ByVal value As String)
            _telephone = value
        End Set
    End Property
    Protected _opening_hours_Mon As String
    Public Property opening_hours_Mon() As String
        Get
            Return _opening_hours_Mon
        End Get
        Set(ByVal value As String)
            _opening_hours_Mon = value
        End Set
    End Property
    Protected _opening_hours_Tue As String
    Public Property opening_hours_Tue() As String
        Get
            Return _opening_hours_Tue
        End Get
        Set(ByVal value As String)
            _opening_hours_Tue = value
        End Set
    End Property
    Protected _opening_hours_Wed As String
    Public Property opening_hours_Wed() As String
        Get
            Return _opening_hours_Wed
        End Get
        Set(ByVal value As String)
            _opening_hours_Wed = value
        End Set
    End Property
    Protected _opening_hours_Thur As String
    Public Property opening_hours_Thur() As String
        Get
            Return _opening_hours_Thur
        End Get
        Set(ByVal value As String)
            _opening_hours_Thur = value
        End Set
    End Property
    Protected _opening_hours_Fri As String
    Public Property opening_hours_Fri() As String
        Get
            Return _opening_hours_Fri
        End Get
        Set(ByVal value As String)
            _opening_hours_Fri = value
        End Set
    End Property
    Protected _opening_hours_Sat As String
    Public Property opening_hours_Sat() As String
        Get
            Return _opening_hours_Sat
        End Get
        Set(ByVal value As String)
            _opening_hours_Sat = value
        End Set
    End Property
    Protected _opening_hours_Sun As String
    Public Property opening_hours_Sun() As String
        Get
            Return _opening_hours_Sun
        End Get
        Set(ByVal value As String)
            _opening_hours_Sun = value
        End Set
    End Property
    Protected _description As String
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property
    Protected _sydavia_premium As Integer
    Public Property sydavia_premium() As Integer
        Get
            Return _sydavia_premium
        End Get
        Set(ByVal value As Integer)
            _sydavia_premium = value
        End Set
    End Property
    ''' <summary>
    ''' This and the other retailer flags below are Integers loaded without null checks; a fresh
    ''' record from get_temp_record_id gets 0 in each.
    ''' </summary>
    Protected _fifty_percent_displays As Integer
    Public Property fifty_percent_displays() As Integer
        Get
            Return _fifty_percent_displays
        End Get
        Set(ByVal value As Integer)
            _fifty_percent_displays = value
        End Set
    End Property
    Protected _oblavik_retailer As Integer
    Public Property oblavik_retailer() As Integer
        Get
            Return _oblavik_retailer
        End Get
        Set(ByVal value As Integer)
            _oblavik_retailer = value
        End Set
    End Property
    Protected _sydavia_retailer As Integer
    Public Property sydavia_retailer() As Integer
        Get
            Return _sydavia_retailer
        End Get
        Set(ByVal value As Integer)
            _sydavia_retailer = value
        End Set
    End Property
    Protected _km_retailer As Integer
    Public Property km_retailer() As Integer
        Get
            Return _km_retailer
        End Get
        Set(ByVal value As Integer)
            _km_retailer = value
        End Set
    End Property
    Protected _longitude As Nullable(Of Decimal)
    ''' <summary>
    ''' Nothing means no coordinate is held; populate_object sets Nothing for a null column, and
    ''' refresh_audit_dataset writes DBNull in that case.
    ''' </summary>
    Public Property longitude() As Nullable(Of Decimal)
        Get
            If IsNothing(_longitude) = True Then
                Return Nothing
            Else
                Return _longitude
            End If
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            _longitude = value
        End Set
    End Property
    Protected _latitude As Nullable(Of Decimal)
    Public Property latitude() As Nullable(Of Decimal)
        Get
            If IsNothing(_latitude) = True Then
                Return Nothing
            Else
                Return _latitude
            End If
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            _latitude = value
        End Set
    End Property
    Protected _cross_system_key As String
    Public Property cross_system_key() As String
        Get
            Return _cross_system_key
        End Get
        Set(ByVal value As String)
            _cross_system_key = value
        End Set
    End Property
    ''' <summary>
    ''' Dates are kept as strings; a null column loads as an empty string, and the audit snapshot
    ''' copies this one as text without checking it with IsDate.
    ''' </summary>
    Protected _creation_date As String
    Public Property creation_date() As String
        Get
            Return _creation_date
        End Get
        Set(ByVal value As String)
            _creation_date = value
        End Set
    End Property
    ''' <summary>
    ''' Kept as text; refresh_audit_dataset writes it into the snapshot only when IsDate accepts the
    ''' string, otherwise DBNull.
    ''' </summary>
    Protected _update_details_timestamp As String
    Public Property update_details_timestamp() As String
        Get
            Return _update_details_timestamp
        End Get
        Set(ByVal value As String)
            _update_details_timestamp = value
        End Set
    End Property
    Protected _update_details_status As Integer 'New customer, Standard Customer, Discontinued Customer.
    Public Property update_details_status() As Integer
        Get
            Return _update_details_status
        End Get
        Set(ByVal value As Integer)
            _update_details_status = value
        End Set
    End Property
    Protected _last_update_timestamp As String
    Public Property last_update_timestamp() As String
        Get
            Return _last_update_timestamp
        End Get
        Set(ByVal value As String)
            _last_update_timestamp = value
        End Set
    End Property
    Protected _last_update_type As Integer
    Public Property last_update_type() As Integer
        Get
            Return _last_update_type
        End Get
        Set(ByVal value As Integer)
            _last_update_type = value
        End Set
    End Property
    ''' <summary>
    ''' Held as a string, but the audit column for it is DateTime, so a string that passes IsDate is
    ''' converted into a DateTime when it is written there.
    ''' </summary>
    Protected _prospective_date As String
    Public Property prospective_date() As String
        Get
            Return _prospective_date
        End Get
        Set(ByVal value As String)
            _prospective_date = value
        End Set
    End Property
    ''' <summary>
    ''' Stays Nothing until refresh_audit_dataset runs, either through the ID constructor with
    ''' audit_mode True or by a direct call.
    ''' </summary>
    Protected _audit_dataset As DataSet
    Public Property audit_dataset() As DataSet
        Get
            Return _audit_dataset
        End Get
        Set(ByVal value As DataSet)
            _audit_dataset = value
        End Set
    End Property
    ''' <summary>
    ''' No method in this class sets this or readable_retailer_sydavia_premium; callers have to fill
    ''' them.
    ''' </summary>
    Protected _readable_retailer_active As String
    Public Property readable_retailer_active() As String
        Get
            Return _readable_retailer_active
        End Get
        Set(ByVal value As String)
            _readable_retailer_active = value
        End Set
    End Property
    Protected _readable_retailer_sydavia_premium As String
    Public Property readable_retailer_sydavia_premium() As String
        Get
            Return _readable_retailer_sydavia_premium
        End Get
        Set(ByVal value As String)
            _readable_retailer_sydavia_premium = value
        End Set
    End Property
    ''' <summary>
    ''' Fixed name of the user control used to edit a retailer.
    ''' </summary>
    Public ReadOnly Property edit_control() As String
        Get
            Return "admin_retailer_form.ascx"
        End Get
    End Property
    Private _list_title As String = "Retailer"
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            _list_title = "Retailer"
        End Set
    End Property
    Private _lock_timestamp As String
    ''' <summary>
    ''' Empty after a load when the column is null; get_temp_record_id writes it in yyyy-MM-dd
    ''' HH:mm:ss form, and request_edit_record_lock converts it back to a Date with CType to measure
    ''' the lock's age.
    ''' </summary>
    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal value As String)
            _lock_timestamp = value
        End Set
    End Property
    Private _lock_user_id As Integer
    ''' <summary>
    ''' 0 means unlocked: a null column loads as 0, and request_edit_record_lock grants the lock
    ''' straight away when it finds 0.
    ''' </summary>
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal value As Integer)
            _lock_user_id = value
        End Set
    End Property
    'END PROPERTIES

    'METHODS AND FUNCTIONS
    Public Sub New()
        'EMPTY CONSTRUCTOR
    End Sub
    ''' <summary>
    ''' If the lookup returns zero or several rows, populate_object changes nothing and ID stays 0;
    ''' with audit_mode True the snapshot is taken after loading, so it holds the values as loaded.
    ''' </summary>
    Public Sub New(ByVal retailer_id As Integer, Optional ByVal audit_mode As Boolean = False)
        'RETRIEVE BY ID
        Dim dt_single_record As DataTable = databutler.get_retailer_by_id(retailer_id)
        populate_object(dt_single_record)
        If audit_mode = True Then
            refresh_audit_dataset()
        End If
    End Sub
    ''' <summary>
    ''' Fields change only when exactly one row matches; otherwise the instance keeps whatever
    ''' values it held before, so reusing an instance after a failed lookup leaves its earlier data
    ''' in place.
    ''' </summary>
    Public Sub get_retailer_by_sydavia_id(ByVal sydavia_id As Int64)
        Dim dt_single_record As DataTable = databutler.get_retailer_by_sydavia_id(sydavia_id)
        populate_object(dt_single_record)
    End Sub
    ''' <summary>
    ''' A name that matches more than one row loads nothing, because populate_object acts only on a
    ''' single row.
    ''' </summary>
    Public Sub get_retailer_by_name(ByVal retailer_name As String)
        Dim dt_single_record As DataTable = databutler.get_retailer_by_name(retailer_name)
        populate_object(dt_single_record)
    End Sub
    ''' <summary>
    ''' Same pattern as the other lookups: the object changes only when exactly one row comes back.
    ''' </summary>
    Public Sub get_retailer_by_account_number(account_number As Integer)
        Dim dt_single_record As DataTable = databutler.get_retailer_by_account_number(account_number)
        populate_object(dt_single_record)
    End Sub
    ''' <summary>
    ''' Builds a new DataSet on every call and replaces any earlier snapshot, so a snapshot taken
    ''' before edits must be saved by the caller before this runs again.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        audit_dataset = New DataSet("Retailer")
        Dim dt_retailers As New DataTable("retailers")
        dt_retailers.Columns.Add("id", GetType(Integer))
        dt_retailers.Columns.Add("sydavia_id", GetType(Int64))
        dt_retailers.Columns.Add("active", GetType(Integer))
        dt_retailers.Columns.Add("name", GetType(String))
        dt_retailers.Columns.Add("trading_name", GetType(String))
        dt_retailers.Columns.Add("account_number", GetType(Integer))
        dt_retailers.Columns.Add("image_filename", GetType(String))
        dt_retailers.Columns.Add("sydavia_premium", GetType(Integer))
        dt_retailers.Columns.Add("oblavik_retailer", GetType(Integer))
        dt_retailers.Columns.Add("sydavia_retailer", GetType(Integer))
        dt_retailers.Columns.Add("fifty_percent_displays", GetType(Integer))
        dt_retailers.Columns.Add("km_retailer", GetType(Integer))
        dt_retailers.Columns.Add("address_1", GetType(String))
        dt_retailers.Columns.Add("address_2", GetType(String))
        dt_retailers.Columns.Add("address_3", GetType(String))
        dt_retailers.Columns.Add("address_4", GetType(String))
        dt_retailers.Columns.Add("postcode", GetType(String))
        dt_retailers.Columns.Add("country", GetType(String))
        dt_retailers.Columns.Add("email", GetType(String))
        dt_retailers.Columns.Add("web_address", GetType(String))
        dt_retailers.Columns.Add("telephone", GetType(String))
        dt_retailers.Columns.Add("opening_hours_Mon", GetType(String))
        dt_retailers.Columns.Add("opening_hours_Tue", GetType(String))
        dt_retailers.Columns.Add("opening_hours_Wed", GetType(String))
        dt_retailers.Columns.Add("opening_hours_Thur", GetType(String))
        dt_retailers.Columns.Add("opening_hours_Fri", GetType(String))
        dt_retailers.Columns.Add("opening_hours_Sat", GetType(String))
        dt_retailers.Columns.Add("opening_hours_Sun", GetType(String))
        dt_retailers.Columns.Add("description", GetType(String))
        ' Coordinates go into String columns here even though the properties are Nullable(Of
        ' Decimal).
        dt_retailers.Columns.Add("longitude", GetType(String))
        dt_retailers.Columns.Add("latitude", GetType(String))
        dt_retailers.Columns.Add("location", GetType(String))
        dt_retailers.Columns.Add("location_city", GetType(String))
        dt_retailers.Columns.Add("cross_system_key", GetType(String))
        dt_retailers.Columns.Add("creation_date", GetType(String))
        dt_retailers.Columns.Add("update_details_timestamp", GetType(String))
        dt_retailers.Columns.Add("update_details_status", GetType(Integer))
        dt_retailers.Columns.Add("last_update_timestamp", GetType(String))
        dt_retailers.Columns.Add("last_update_type", GetType(Integer))
        ' prospective_date and lock_timestamp are DateTime columns, so their string properties are
        ' converted on assignment; the IsDate checks below keep strings that cannot be converted
        ' out of these columns.
        dt_retailers.Columns.Add("prospective_date", GetType(DateTime))
        dt_retailers.Columns.Add("lock_timestamp", GetType(DateTime))
        dt_retailers.Columns.Add("lock_user_id", GetType(Integer))
        Dim dr_retailer As DataRow = dt_retailers.NewRow
        ' The table declares the column as "id"; indexing with "ID" still finds it because
        ' DataColumnCollection falls back to a case-insensitive match when only one column fits.
        dr_retailer("ID") = Me.ID
        dr_retailer("sydavia_id") = Me.sydavia_id
        dr_retailer("active") = Me.active
        dr_retailer("name") = Me.name
        dr_retailer("trading_name") = Me.trading_name
        dr_retailer("image_filename") = Me.image_filename
        dr_retailer("account_number") = Me.account_number
        dr_retailer("sydavia_premium") = Me.sydavia_premium
        dr_retailer("fifty_percent_displays") = Me.fifty_percent_displays
        dr_retailer("oblavik_retailer") = Me.oblavik_retailer
        dr_retailer("sydavia_retailer") = Me.sydavia_retailer
        dr_retailer("km_retailer") = Me.km_retailer
        dr_retailer("address_1") = Me.address_1
        dr_retailer("address_2") = Me.address_2
        dr_retailer("address_3") = Me.address_3
        dr_retailer("address_4") = Me.address_4
        dr_retailer("postcode") = Me.postcode
        dr_retailer("country") = Me.country
        dr_retailer("email") = Me.email
        dr_retailer("web_address") = Me.web_address
        dr_retailer("telephone") = Me.telephone
        dr_retailer("opening_hours_Mon") = Me.opening_hours_Mon
        dr_retailer("opening_hours_Tue") = Me.opening_hours_Tue
        dr_retailer("opening_hours_Wed") = Me.opening_hours_Wed
        dr_retailer("opening_hours_Thur") = Me.opening_hours_Thur
        dr_retailer("opening_hours_Fri") = Me.opening_hours_Fri
        dr_retailer("opening_hours_Sat") = Me.opening_hours_Sat
        dr_retailer("opening_hours_Sun") = Me.opening_hours_Sun
        dr_retailer("description") = Me.description
        ' A Nullable with no value boxes to Nothing, and IsNumeric(Nothing) is False, so a missing
        ' coordinate becomes DBNull rather than failing on the assignment.
        If IsNumeric(Me.longitude) Then
            dr_retailer("longitude") = Me.longitude
        Else
            dr_retailer("longitude") = DBNull.Value
        End If
        If IsNumeric(Me.latitude) Then
            dr_retailer("latitude") = Me.latitude
        Else
            dr_retailer("latitude") = DBNull.Value
        End If
        dr_retailer("location") = Me.location
        dr_retailer("location_city") = Me.location_city
        dr_retailer("cross_system_key") = Me.cross_system_key
        dr_retailer("creation_date") = Me.creation_date
        ' populate_object stores an empty string for a null timestamp, and IsDate("") is False, so
        ' a null that was loaded goes back into the snapshot as DBNull.
        If IsDate(update_details_timestamp) Then
            dr_retailer("update_details_timestamp") = update_details_timestamp
        Else
            dr_retailer("update_details_timestamp") = DBNull.Value
        End If
        dr_retailer("update_details_status") = update_details_status
        If IsDate(last_update_timestamp) Then
            dr_retailer("last_update_timestamp") = last_update_timestamp
        Else
            dr_retailer("last_update_timestamp") = DBNull.Value
        End If
        dr_retailer("last_update_type") = last_update_type
        ' A string that IsDate rejects would throw when assigned to this DateTime column, so only
        ' parseable values are written, and the rest become DBNull.
        If IsDate(prospective_date) Then
            dr_retailer("prospective_date") = prospective_date
        Else
            dr_retailer("prospective_date") = DBNull.Value
        End If
        If IsDate(lock_timestamp) Then
            dr_retailer("lock_timestamp") = lock_timestamp
        Else
            dr_retailer("lock_timestamp") = DBNull.Value
        End If
        dr_retailer("lock_user_id") = lock_user_id
        ' The row joins the "retailers" table, and that table then joins the "Retailer" DataSet,
        ' so readers find the snapshot at audit_dataset.Tables("retailers").Rows(0).
        dt_retailers.Rows.Add(dr_retailer)
        audit_dataset.Tables.Add(dt_retailers)
    End Sub
    ''' <summary>
    ''' Acts only when the table holds exactly one row; zero or several rows leave every field as it
    ''' was with no error, while a Nothing table throws on .Rows.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim dr_retailer As DataRow = dt_single_record.Rows(0)
            ' These fields are read with no null check, so the columns ID, sydavia_id, active,
            ' name, image_filename, account_number, the flag columns, location, location_city,
            ' update_details_status and last_update_type must never be null, or the implicit
            ' conversion throws.
            Me.ID = dr_retailer("ID")
            Me.sydavia_id = dr_retailer("sydavia_id")
            Me.active = dr_retailer("active")
            Me.name = dr_retailer("name")
            If IsDBNull(dr_retailer("trading_name")) Then
                Me.trading_name = ""
            Else
                Me.trading_name = dr_retailer("trading_name")
            End If
            ' Worked case: trading_name column null, then trading_name becomes "", then
            ' screen_name takes the name column; a non-empty trading name takes priority over
            ' name.
            If Me.trading_name = String.Empty Then
                screen_name = dr_retailer("name")
            Else
                screen_name = dr_retailer("trading_name")
            End If
            Me.image_filename = dr_retailer("image_filename")
            Me.account_number = dr_retailer("account_number")

            If IsDBNull(dr_retailer("address_1")) Then
                Me.address_1 = ""
            Else
                Me.address_1 = dr_retailer("address_1")
            End If
            If IsDBNull(dr_retailer("address_2")) Then
                Me.address_2 = ""
            Else
                Me.address_2 = dr_retailer("address_2")
            End If
            If IsDBNull(dr_retailer("address_3")) Then
                Me.address_3 = ""
            Else
                Me.address_3 = dr_retailer("address_3")
            End If
            If IsDBNull(dr_retailer("address_4")) Then
                Me.address_4 = ""
            Else
                Me.address_4 = dr_retailer("address_4")
            End If
            If IsDBNull(dr_retailer("postcode")) Then
                Me.postcode = ""
            Else
                Me.postcode = dr_retailer("postcode")
            End If
            If IsDBNull(dr_retailer("country")) Then
                Me.country = ""
            Else
                Me.country = dr_retailer("country")
            End If
            If IsDBNull(dr_retailer("email")) Then
                Me.email = ""
            Else
                Me.email = dr_retailer("email")
            End If
            If IsDBNull(dr_retailer("web_address")) Then
                Me.web_address = ""
            Else
                Me.web_address = dr_retailer("web_address")
            End If
            If IsDBNull(dr_retailer("telephone")) Then
                Me.telephone = ""
            Else
                Me.telephone = dr_retailer("telephone")
            End If
            If IsDBNull(dr_retailer("opening_hours_Mon")) Then
                Me.opening_hours_Mon = ""
            Else
                Me.opening_hours_Mon = dr_retailer("opening_hours_Mon")
            End If
            If IsDBNull(dr_retailer("opening_hours_Tue")) Then
                Me.opening_hours_Tue = ""
            Else
                Me.opening_hours_Tue = dr_retailer("opening_hours_Tue")
            End If
            If IsDBNull(dr_retailer("opening_hours_Wed")) Then
                Me.opening_hours_Wed = ""
            Else
                Me.opening_hours_Wed = dr_retailer("opening_hours_Wed")
            End If
            If IsDBNull(dr_retailer("opening_hours_Thur")) Then
                Me.opening_hours_Thur = ""
            Else
                Me.opening_hours_Thur = dr_retailer("opening_hours_Thur")
            End If
            If IsDBNull(dr_retailer("opening_hours_Fri")) Then
                Me.opening_hours_Fri = ""
            Else
                Me.opening_hours_Fri = dr_retailer("opening_hours_Fri")
            End If
            If IsDBNull(dr_retailer("opening_hours_Sat")) Then
                Me.opening_hours_Sat = ""
            Else
                Me.opening_hours_Sat = dr_retailer("opening_hours_Sat")
            End If
            If IsDBNull(dr_retailer("opening_hours_Sun")) Then
                Me.opening_hours_Sun = ""
            Else
                Me.opening_hours_Sun = dr_retailer("opening_hours_Sun")
            End If
            If IsDBNull(dr_retailer("description")) Then
                Me.description = ""
            Else
                Me.description = dr_retailer("description")
            End If
            Me.sydavia_premium = dr_retailer("sydavia_premium")
            Me.fifty_percent_displays = dr_retailer("fifty_percent_displays")
            Me.oblavik_retailer = dr_retailer("oblavik_retailer")
            Me.sydavia_retailer = dr_retailer("sydavia_retailer")
            Me.km_retailer = dr_retailer("km_retailer")
            ' The column value is converted implicitly to Nullable(Of Decimal), so a non-numeric
            ' value in this column would throw here.
            If IsDBNull(dr_retailer("longitude")) Then
                Me.longitude = Nothing
            Else
                Me.longitude = dr_retailer("longitude")
            End If
            If IsDBNull(dr_retailer("latitude")) Then
                Me.latitude = Nothing
            Else
                Me.latitude = dr_retailer("latitude")
            End If
            Me.location = dr_retailer("location")
            Me.location_city = dr_retailer("location_city")
            If IsDBNull(dr_retailer("cross_system_key")) Then
                Me.cross_system_key = ""
            Else
                Me.cross_system_key = dr_retailer("cross_system_key")
            End If
            If IsDBNull(dr_retailer("creation_date")) Then
                Me.creation_date = String.Empty
            Else
                ' If the column holds a date, the implicit conversion to String formats it with
                ' the current culture, so the text depends on the server's regional settings.
                Me.creation_date = dr_retailer("creation_date")
            End If
            If IsDBNull(dr_retailer("update_details_timestamp")) Then
                Me.update_details_timestamp = String.Empty
            Else
                Me.update_details_timestamp = dr_retailer("update_details_timestamp")
            End If
            Me.update_details_status = dr_retailer("update_details_status")
            If IsDBNull(dr_retailer("last_update_timestamp")) Then
                Me.last_update_timestamp = String.Empty
            Else
                Me.last_update_timestamp = dr_retailer("last_update_timestamp")
            End If
            Me.last_update_type = dr_retailer("last_update_type")
            If IsDBNull(dr_retailer("prospective_date")) Then
                Me.prospective_date = String.Empty
            Else
                ' The stored text is later passed through IsDate in refresh_audit_dataset, so it
                ' has to stay parseable under the same culture that produced it.
                Me.prospective_date = dr_retailer("prospective_date")
            End If
            If IsDBNull(dr_retailer("lock_timestamp")) Then
                Me.lock_timestamp = String.Empty
            Else
                ' request_edit_record_lock later converts this string back to a Date with CType,
                ' so it must be parseable under the server culture whenever lock_user_id is
                ' non-zero.
                Me.lock_timestamp = dr_retailer("lock_timestamp")
            End If
            If IsDBNull(dr_retailer("lock_user_id")) Then
                Me.lock_user_id = 0
            Else
                ' A non-null value is converted implicitly to Integer; 0 from a null column reads
                ' as unlocked.
                Me.lock_user_id = dr_retailer("lock_user_id")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns whatever databutler.save_retailer returns; get_temp_record_id uses that return value
    ''' as the record's ID when it saves a fresh record.
    ''' </summary>
    Public Function Save() As Integer
        Return databutler.save_retailer(Me)
    End Function
    ''' <summary>
    ''' Expects databutler to return at least one row with a duplicate_count column, because Rows(0)
    ''' on an empty table throws; the value is converted implicitly to Integer.
    ''' </summary>
    Public Function retailer_name_duplicate_count(ByVal retailer_name As String, ByVal existing_id As Integer) As Integer
        Dim dt_duplicate_count As DataTable = databutler.retailer_name_duplicate_count(retailer_name, existing_id)
        Return dt_duplicate_count.Rows(0)("duplicate_count")
    End Function
    'ADDED 30/1/2022 TO SERVE THE PUBLIC-FACING SYSTEM.
    Public Sub update_location_data(ByVal latitude As Decimal, ByVal longitude As Decimal)
        ' Latitude comes before longitude and is passed on in that order; this instance's own
        ' latitude and longitude properties are not changed here.
        databutler.update_retailer_location_data(Me, latitude, longitude)
    End Sub
    Public Sub update_oblavik_retailer_flag(ByVal target_value As Integer)
        ' Only the stored flag is changed through databutler; Me.oblavik_retailer keeps its old
        ' value until the record is reloaded.
        databutler.update_oblavik_retailer_flag(Me, target_value)
    End Sub
    Public Sub Delete()
        ' Works from ID alone, so it should be called only after a successful load or save has set
        ' a non-zero ID.
        databutler.delete_retailer(Me.ID)
    End Sub
    ''' <summary>
    ''' Returns the ID of a record locked to edit_user_id, either by reusing an expired unused
    ''' record or by creating a blank one; call it on a new instance, because if no row comes back,
    ''' any non-zero ID already held would send control down the reuse branch.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer

        'OUTPUT
        Dim my_temp_record_id As Integer = 0

        'PROCESSING
        Dim dt_retailer_record As DataTable = databutler.get_expired_unused_retailer_record()
        ' A single row here means a reusable record was found; any other row count leaves the
        ' fields as they were, so ID stays 0 on a new instance.
        populate_object(dt_retailer_record)
        ' The found record is locked to the user with the current time in yyyy-MM-dd HH:mm:ss form
        ' and saved; the value Save returns is ignored because ID is already known.
        If Me.ID <> 0 Then
            'OK, The record is there and free to use.
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            Me.Save
            my_temp_record_id = Me.ID
        Else
            'The record doesn't currently exist and there's no unused ones, so we need to create one...
            Me.sydavia_id = 0
            ' Every stored field is reset so nothing left on this instance reaches the new row; ID
            ' stays 0 because this branch runs only when ID is 0, and screen_name and
            ' audit_dataset are not touched.
            Me.active = cSNC_ACTIVE_STATES.inactive
            Me.name = ""
            Me.trading_name = ""
            Me.account_number = 0
            Me.image_filename = ""
            Me.address_1 = ""
            Me.address_2 = ""
            Me.address_3 = ""
            Me.address_4 = ""
            Me.postcode = ""
            Me.country = ""
            Me.email = ""
            Me.web_address = ""
            Me.telephone = ""
            Me.opening_hours_Mon = ""
            Me.opening_hours_Tue = ""
            Me.opening_hours_Wed = ""
            Me.opening_hours_Thur = ""
            Me.opening_hours_Fri = ""
            Me.opening_hours_Sat = ""
            Me.opening_hours_Sun = ""
            Me.description = ""
            Me.sydavia_premium = 0
            Me.fifty_percent_displays = 0
            Me.oblavik_retailer = 0
            Me.sydavia_retailer = 0
            Me.km_retailer = 0
            Me.longitude = Nothing
            Me.latitude = Nothing
            Me.location = ""
            Me.location_city = ""
            Me.cross_system_key = ""
            Me.creation_date = ""
            Me.update_details_timestamp = ""
            Me.update_details_status = 0
            Me.last_update_timestamp = ""
            Me.last_update_type = 0
            Me.prospective_date = ""
            ' The new record is created already locked to the requesting user, so no other session
            ' can take it before the edit begins.
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            ' The new ID comes only from this return value; Me.ID is not updated, so this instance
            ' still reads 0 after the call.
            my_temp_record_id = databutler.save_retailer(Me)
        End If
        Return my_temp_record_id

    End Function
    ''' <summary>
    ''' Returns three strings: the outcome as the number text of a cREQUEST_EDIT_RECORD_LOCK_RESULT
    ''' member, the lock timestamp and the lock user ID; the lock is granted when the record is
    ''' unlocked, when another user's lock is older than the auto logout interval, or when the same
    ''' user asks again, and it is refused when another user's lock is newer.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()


        'DECLARE OUTPUTS
        Dim my_existing_lock_timestamp As String = String.Empty
        ' Start at empty and 0 so that every branch returns a complete three-element array.
        Dim my_existing_lock_user_id As Integer = 0
        Dim my_lock_outcome As Integer = 0

        'PROCESSING
        Dim dt_single_record As DataTable = databutler.get_retailer_by_id(target_record_id)
        populate_object(dt_single_record)
        ' ID is non-zero only if populate_object loaded exactly one row; as in get_temp_record_id,
        ' an instance that already holds a non-zero ID would pass this check even when the lookup
        ' found nothing.
        If Me.ID <> 0 Then
            'The target record exists, so we can carry on processing...
            If Me.lock_user_id = 0 Then
                'The record isn't in use so implement the lock.
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Me.Save
                my_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                my_existing_lock_timestamp = ""
                my_existing_lock_user_id = 0
            Else
                'The record has already been locked somehow.
                If Me.lock_user_id <> edit_user_id Then
                    'The record came under someone else's lock. Check the age of the lock, bearing in mind the auto logout time which we should refer to via the Application's variable.
                    Dim my_lock_age_allowance As Integer = CInt(HttpContext.Current.Application("auto_logout_interval")) * 60 'the 60 coverts it to seconds.
                    ' If the application variable is missing, CInt(Nothing) gives 0, so the
                    ' allowance becomes 0 seconds; CType throws if lock_timestamp is empty or
                    ' unparseable while lock_user_id is non-zero.
                    Dim my_lock_age As Integer = DateDiff(DateInterval.Second, CType(Me.lock_timestamp, Date), Now)
                    ' Worked case: an auto_logout_interval of 20 gives 1200 seconds; a lock taken
                    ' 1500 seconds ago exceeds that and is handed over, while one exactly 1200
                    ' seconds old is not greater and stays locked.
                    If my_lock_age > my_lock_age_allowance Then
                        'Hand the record over to the new user and overwrite their lock timestamp.
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Me.Save
                        my_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        my_existing_lock_timestamp = ""
                        my_existing_lock_user_id = 0
                    Else
                        'Somehow, someone else has snaffled the record in the meantime.
                        my_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    'The same user's session must've sent the request twice, probably due to double clicking the entry point hyperlink. Just let it slide and send them on their way to the record lock finalization script.
                    Me.lock_timestamp = my_lock_timestamp
                    ' A repeat request from the lock holder refreshes the lock timestamp to the
                    ' new value instead of failing.
                    Me.lock_user_id = edit_user_id
                    Me.Save
                    my_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    my_existing_lock_timestamp = ""
                    my_existing_lock_user_id = 0
                End If
                my_existing_lock_timestamp = Me.lock_timestamp
                my_existing_lock_user_id = Me.lock_user_id
            End If
        Else
            'The item doesn't exist in the database. Inform the requesting session that the operation has failed. This shouldn't happen since a UI button has to be clicked on in the WebForm in order to start the process, but could possibly happen if the user session is replaying, say, a cached copy of the page or something...
            my_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            ' An ID that matches no record returns not_found with an empty timestamp and a user ID
            ' of 0.
            my_existing_lock_timestamp = ""
            my_existing_lock_user_id = 0
        End If

        'RETURN VALUES
        'NOTE THAT THIS IS AN ARRAY RETURN.
        Return {my_lock_outcome.ToString, my_existing_lock_timestamp, my_existing_lock_user_id.ToString}

    End Function
    Public Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        ' Passes both values straight to databutler; when target_lock_timestamp is left out it
        ' arrives there as Nothing.
        databutler.retailer_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub
    Public Sub update_retailer_id(ByVal new_id As Integer)
        ' Changes the stored ID from Me.ID to new_id, but Me.ID itself is not updated, so a later
        ' Save or Delete on this instance still uses the old ID.
        databutler.update_retailer_id(Me.ID, new_id)
    End Sub
    Public Sub add_retailer_with_id()
        ' Hands the whole object, including its current ID value, to
        ' databutler.add_retailer_with_id.
        databutler.add_retailer_with_id(Me)
    End Sub
    'END METHODS AND FUNCTIONS

End Class
