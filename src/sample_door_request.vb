' Holds one sample door request record as properties and moves it between a single-row DataTable
' and databutler. populate_object fills the object, and Save writes it back. The id constructor
' loads a record and can also snapshot it into audit_dataset. get_temp_record_id and
' request_edit_record_lock lock a record by writing lock_user_id and lock_timestamp, then saving.
' Both call populate_object before they decide anything, because every decision reads the loaded
' fields.
Imports System.Data
Imports System.Web.HttpContext

Public Class sample_door_request

#Region " Properties "
	Protected _ID As Integer
	Protected _active As Integer
	Protected _company_name As String
	Protected _account_number As String
	Protected _contact_name As String
	Protected _email As String
	Protected _telephone As String
	Protected _samples As String
	Protected _request_date As String

	''' <summary>
	''' Stays Nothing until refresh_audit_dataset runs, for example through the constructor with
	''' audit_mode True.
	''' </summary>
	Protected _audit_dataset As DataSet
	Protected _readable_sample_door_request_active As String

	Property ID() As Integer
		Get
			Return _ID
		End Get
		Set(ByVal Value As Integer)
			_ID = Value
		End Set
	End Property

	Property active() As Integer
		Get
			Return _active
		End Get
		Set(ByVal Value As Integer)
			_active = Value
		End Set
	End Property

	Property company_name() As String
		Get
			Return _company_name
		End Get
		Set(ByVal Value As String)
			_company_name = Value
		End Set
	End Property

	Property account_number() As String
		Get
			Return _account_number
		End Get
		Set(ByVal Value As String)
			_account_number = Value
		End Set
	End Property

	Property contact_name() As String
		Get
			Return _contact_name
		End Get
		Set(ByVal Value As String)
			_contact_name = Value
		End Set
	End Property

	Property email() As String
		Get
			Return _email
		End Get
		Set(ByVal Value As String)
			_email = Value
		End Set
	End Property

	Property telephone() As String
		Get
			Return _telephone
		End Get
		Set(ByVal Value As String)
			_telephone = Value
		End Set
	End Property

	Property samples() As String
		Get
			Return _samples
		End Get
		Set(ByVal Value As String)
			_samples = Value
		End Set
	End Property

	Property request_date() As String
		Get
			Return _request_date
		End Get
		Set(ByVal Value As String)
			_request_date = Value
		End Set
	End Property

	Property readable_sample_door_request_active() As String
		Get
			Return _readable_sample_door_request_active
		End Get
		Set(ByVal Value As String)
			_readable_sample_door_request_active = Value
		End Set
	End Property

	Property audit_dataset() As DataSet
		Get
			Return _audit_dataset
		End Get
		Set(ByVal value As DataSet)
			_audit_dataset = value
		End Set
	End Property

	ReadOnly Property edit_control() As String
		Get
			Return "admin_sample_door_request_form.ascx"
		End Get
	End Property

	Private _list_title As String = "Sample Door Request"
	Property list_title() As String
		Get
			Return _list_title
		End Get
		Set(ByVal Value As String)
			_list_title = "Sample Door Request"
		End Set
	End Property

	Private _lock_timestamp As String

	Property lock_timestamp() As String
		Get
			Return _lock_timestamp
		End Get
		Set(ByVal Value As String)
			_lock_timestamp = Value
		End Set
	End Property

	Private _lock_user_id As Integer

	Property lock_user_id() As Integer
		Get
			Return _lock_user_id
		End Get
		Set(ByVal Value As Integer)
			_lock_user_id = Value
		End Set
	End Property

#End Region

	Public Sub New()
		' default constructor
	End Sub

	''' <summary>
	''' If the returned table does not hold exactly one row, populate_object leaves the properties
	''' at their defaults, so ID stays 0.
	''' </summary>
	Public Sub New(sample_door_request_id As Integer, Optional ByVal audit_mode As Boolean = False)

		Dim dt_single_record As DataTable = databutler.get_sample_door_request_by_id(sample_door_request_id)
		populate_object(dt_single_record)
		If audit_mode = True Then
			refresh_audit_dataset()
		End If

	End Sub

	''' <summary>
	''' Builds a new DataSet on each call and replaces any earlier snapshot. Its one table holds one
	''' row copied from the current property values. The dates are strings on the object but typed
	''' DateTime columns here.
	''' </summary>
	Public Sub refresh_audit_dataset()

		audit_dataset = New DataSet("SampleDoorRequest")
		Dim dtSessionRecord As DataTable
		dtSessionRecord = New DataTable("sample_door_requests")
		dtSessionRecord.Columns.Add("id", GetType(Integer))
		dtSessionRecord.Columns.Add("active", GetType(Integer))
		dtSessionRecord.Columns.Add("company_name", GetType(String))
		dtSessionRecord.Columns.Add("account_number", GetType(String))
		dtSessionRecord.Columns.Add("contact_name", GetType(String))
		dtSessionRecord.Columns.Add("email", GetType(String))
		dtSessionRecord.Columns.Add("telephone", GetType(String))
		dtSessionRecord.Columns.Add("samples", GetType(String))
		dtSessionRecord.Columns.Add("request_date", GetType(DateTime))
		dtSessionRecord.Columns.Add("lock_timestamp", GetType(DateTime))
		dtSessionRecord.Columns.Add("lock_user_id", GetType(Integer))

		Dim drSessionRow As DataRow
		drSessionRow = dtSessionRecord.NewRow
		' DataTable column lookup ignores case when names are unique, so "ID" finds the "id"
		' column added above.
		drSessionRow("ID") = ID
		drSessionRow("active") = active
		drSessionRow("company_name") = company_name
		drSessionRow("account_number") = account_number
		drSessionRow("contact_name") = contact_name
		drSessionRow("email") = email
		drSessionRow("telephone") = telephone
		drSessionRow("samples") = samples
		' IsDate guards the DateTime column: an empty or unparsable string such as "" is stored as
		' DBNull instead of failing conversion.
		If IsDate(request_date) = True Then
			drSessionRow("request_date") = request_date
		Else
			drSessionRow("request_date") = DBNull.Value
		End If
		drSessionRow("lock_user_id") = lock_user_id
		If IsDate(lock_timestamp) = True Then
			drSessionRow("lock_timestamp") = lock_timestamp
		Else
			drSessionRow("lock_timestamp") = DBNull.Value
		End If

		dtSessionRecord.Rows.Add(drSessionRow)
		audit_dataset.Tables.Add(dtSessionRecord)

	End Sub

	''' <summary>
	''' Acts only on exactly one row; zero or several rows leave every property as it was, and
	''' callers check ID to tell what happened.
	''' </summary>
	Public Sub populate_object(dt_single_record As DataTable)

		If dt_single_record.Rows.Count = 1 Then
			Dim dr_single_record As DataRow
			dr_single_record = dt_single_record.Rows(0)
			ID = dr_single_record("ID")
			active = dr_single_record("active")
			company_name = dr_single_record("company_name")
			account_number = dr_single_record("account_number")
			contact_name = dr_single_record("contact_name")
			email = dr_single_record("email")
			telephone = dr_single_record("telephone")
			samples = dr_single_record("samples")
			' A null date becomes String.Empty, which refresh_audit_dataset turns back into DBNull
			' through its IsDate check.
			If IsDBNull(dr_single_record("request_date")) = True Then
				request_date = String.Empty
			Else
				request_date = dr_single_record("request_date")
			End If
			If IsDBNull(dr_single_record("lock_timestamp")) = True Then
				lock_timestamp = String.Empty
			Else
				lock_timestamp = dr_single_record("lock_timestamp")
			End If
			' lock_user_id has no DBNull check, so the column must hold a number.
			lock_user_id = dr_single_record("lock_user_id")

		End If

	End Sub

	Public Function Save() As Integer

		Save = databutler.save_sample_door_request(Me)

	End Function

	''' <summary>
	''' Reuses the single record databutler returns here if there is one; otherwise it builds a
	''' blank inactive record. Either way the record is locked to edit_user_id with the current
	''' time, and its id is returned.
	''' </summary>
	Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer

		get_temp_record_id = Nothing

		' first of all we need to tidy up any temp records from old sessions that have ended with locked records open
		Dim dt_lock_timestamp_usable_records As DataTable = databutler.get_expired_unused_sample_door_request_record()
		Me.populate_object(dt_lock_timestamp_usable_records)
		' An Integer compared with Nothing is compared with 0, so ID 0 means populate_object
		' loaded no row.
		If Me.ID <> Nothing Then
			' Sortable 24-hour text that IsDate accepts, so an audit snapshot stores it as a
			' DateTime.
			Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
			Me.lock_user_id = edit_user_id
			Me.Save()
			get_temp_record_id = Me.ID
		Else
			' if no usable record was found we will create a brand new one for the current session
			' need to populate the object with the default values
			Me.active = cSNC_ACTIVE_STATES.inactive

			Me.company_name = String.Empty

			Me.account_number = String.Empty

			Me.contact_name = String.Empty

			Me.email = String.Empty

			Me.telephone = String.Empty

			Me.samples = String.Empty

			Me.request_date = String.Empty

			' finally lock it to the current user, store the current datetime, store the new ID
			Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
			Me.lock_user_id = edit_user_id

			' For a new record the id comes from the save call's return value rather than from
			' Me.ID.
			get_temp_record_id = databutler.save_sample_door_request(Me)
		End If

	End Function

	''' <summary>
	''' Returns three strings: the outcome number, a lock timestamp and a lock user id. The lock is
	''' granted when the record is unlocked, already held by the same user, or held by another user
	''' for longer than auto_logout_interval minutes.
	''' </summary>
	Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()

		Dim return_lock_timestamp = String.Empty
		Dim return_lock_user_id As Integer = Nothing
		Dim my_lock_outcome As Integer = Nothing

		Me.populate_object(databutler.get_sample_door_request_by_id(target_record_id))

		If Me.ID <> Nothing Then
			Dim my_timeout_length As Integer = 0
			' A lock_user_id of 0 means nobody holds the lock.
			If Me.lock_user_id = Nothing Then
				Me.lock_timestamp = my_lock_timestamp
				Me.lock_user_id = edit_user_id
				Me.Save()
				my_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
				return_lock_timestamp = String.Empty
				return_lock_user_id = Nothing
			Else
				If Me.lock_user_id <> edit_user_id Then
					' The application value is in minutes and is turned into seconds: 20 gives
					' 1200, so another user's lock older than 1200 seconds is taken over.
					my_timeout_length = CInt(Current.Application("auto_logout_interval")) * 60
					' CType to Date expects a parsable lock_timestamp whenever lock_user_id is
					' nonzero.
					If CInt(DateDiff(DateInterval.Second, CType(Me.lock_timestamp, Date), Now)) > my_timeout_length Then
						Me.lock_timestamp = my_lock_timestamp
						Me.lock_user_id = edit_user_id
						Me.Save()
						my_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
						return_lock_timestamp = String.Empty
						return_lock_user_id = Nothing
					Else
						my_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
					End If
				Else
					Me.lock_timestamp = my_lock_timestamp
					Me.lock_user_id = edit_user_id
					Me.Save()
					my_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
					return_lock_timestamp = String.Empty
					return_lock_user_id = Nothing
				End If

				' On success these are the caller's own values. When the outcome is locked, they
				' report the user and time of the lock already in place.
				return_lock_timestamp = Me.lock_timestamp
				return_lock_user_id = Me.lock_user_id

			End If
		Else
			my_lock_outcome = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
			return_lock_timestamp = String.Empty
			return_lock_user_id = Nothing

		End If

		' return_lock_user_id.ToString gives "0" when no lock holder is reported.
		Return {my_lock_outcome.ToString, return_lock_timestamp, return_lock_user_id.ToString}

	End Function

	Public Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
		databutler.sample_door_request_unlock_all_session_records(target_user_id, target_lock_timestamp)
	End Sub

End Class
