' Represents one finish record, a named item with a type, optional colour channel values and an
' edit lock, loaded from and saved through databutler. populate_object copies a single-row
' DataTable into the properties, and the id constructor, get_temp_record_id and
' request_edit_record_lock all call it before acting on the loaded values. Save sends the whole
' object to databutler.save_redundant_finish and returns its integer result. Editing relies on the
' lock_user_id and lock_timestamp pair, which request_edit_record_lock grants or refuses and
' unlock_all_session_records clears in bulk; refresh_audit_dataset copies the current values into
' a one-row DataSet.
Imports Microsoft.VisualBasic
Imports System.Data


Public Class redundant_finish
	Implements IDisposable

	Protected _redundant_status As Integer
	Public Property redundant_status() As Integer
		Get
			Return _redundant_status
		End Get
		Set(ByVal Value As Integer)
			_redundant_status = Value
		End Set
	End Property

	Protected _redundant_timestamp As String
	Public Property redundant_timestamp() As String
		Get
			Return _redundant_timestamp
		End Get
		Set(ByVal Value As String)
			_redundant_timestamp = Value
		End Set
	End Property

	Protected _ID As Integer
	Public Property ID() As Integer
		Get
			Return _ID
		End Get
		Set(ByVal Value As Integer)
			_ID = Value
		End Set
	End Property

	Protected _active As Integer
	Public Property active() As Integer
		Get
			Return _active
		End Get
		Set(ByVal Value As Integer)
			_active = Value
		End Set
	End Property

	Protected _public_item As Integer
	Public Property public_item() As Integer
		Get
			Return _public_item
		End Get
		Set(ByVal Value As Integer)
			_public_item = Value
		End Set
	End Property

	Protected _live As Integer
	Public Property live() As Integer
		Get
			Return _live
		End Get
		Set(ByVal Value As Integer)
			_live = Value
		End Set
	End Property

	Protected _finish_name As String
	Public Property finish_name() As String
		Get
			Return _finish_name
		End Get
		Set(ByVal Value As String)
			_finish_name = Value
		End Set
	End Property

    Protected _finish_code As String
    Public Property finish_code() As String
        Get
            Return _finish_code
        End Get
        Set(ByVal Value As String)
            _finish_code = Value
        End Set
    End Property

	Protected _finish_type_id As Integer
	Public Property finish_type_id() As Integer
		Get
			Return _finish_type_id
		End Get
		Set(ByVal Value As Integer)
			_finish_type_id = Value
		End Set
	End Property

	Protected _SEO_phrase As String
	Public Property SEO_phrase() As String
		Get
			Return _SEO_phrase
		End Get
		Set(ByVal Value As String)
			_SEO_phrase = Value
		End Set
	End Property

	Protected _image_filename As String
	Public Property image_filename() As String
		Get
			Return _image_filename
		End Get
		Set(ByVal Value As String)
			_image_filename = Value
		End Set
	End Property

	''' <summary>
	''' The seven channel values are nullable, so a missing database value stays Nothing rather than
	''' becoming 0; populate_object and refresh_audit_dataset both keep that distinction.
	''' </summary>
	Protected _r_value As Nullable(Of Integer)
	Public Property r_value() As Nullable(Of Integer)
		Get
			Return _r_value
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_r_value = Value
		End Set
	End Property

	Protected _g_value As Nullable(Of Integer)
	Public Property g_value() As Nullable(Of Integer)
		Get
			Return _g_value
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_g_value = Value
		End Set
	End Property

	Protected _b_value As Nullable(Of Integer)
	Public Property b_value() As Nullable(Of Integer)
		Get
			Return _b_value
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_b_value = Value
		End Set
	End Property

	Protected _c_value As Nullable(Of Integer)
	Public Property c_value() As Nullable(Of Integer)
		Get
			Return _c_value
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_c_value = Value
		End Set
	End Property

	Protected _m_value As Nullable(Of Integer)
	Public Property m_value() As Nullable(Of Integer)
		Get
			Return _m_value
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_m_value = Value
		End Set
	End Property

	Protected _y_value As Nullable(Of Integer)
	Public Property y_value() As Nullable(Of Integer)
		Get
			Return _y_value
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_y_value = Value
		End Set
	End Property

	Protected _k_value As Nullable(Of Integer)
	Public Property k_value() As Nullable(Of Integer)
		Get
			Return _k_value
		End Get
		Set(ByVal Value As Nullable(Of Integer))
			_k_value = Value
		End Set
	End Property

	Protected _display_on_tab As Integer
	Public Property display_on_tab() As Integer
		Get
			Return _display_on_tab
		End Get
		Set(ByVal Value As Integer)
			_display_on_tab = Value
		End Set
	End Property

	Protected _finish_type_name As String
	Public Property finish_type_name() As String
		Get
			Return _finish_type_name
		End Get
		Set(ByVal Value As String)
			_finish_type_name = Value
		End Set
	End Property

	Protected _full_name_and_type As String
	Public Property full_name_and_type() As String
		Get
			Return _full_name_and_type
		End Get
		Set(ByVal Value As String)
			_full_name_and_type = Value
		End Set
	End Property

	Protected _readable_finish_active As String
	Public Property readable_finish_active() As String
		Get
			Return _readable_finish_active
		End Get
		Set(ByVal Value As String)
			_readable_finish_active = Value
		End Set
	End Property

	Protected _audit_dataset As DataSet
	Public Property audit_dataset() As DataSet
		Get
			Return _audit_dataset
		End Get
		Set(ByVal Value As DataSet)
			_audit_dataset = Value
		End Set
	End Property

	''' <summary>
	''' Names the admin form control used to edit this record type.
	''' </summary>
	Public ReadOnly Property edit_control() As String
		Get
			Return "admin_finish_form.ascx"
		End Get
	End Property

	Private _list_title As String = "Finish"
	Public Property list_title() As String
		Get
			Return _list_title
		End Get
		Set(ByVal Value As String)
			_list_title = "Finish"
		End Set
	End Property

	''' <summary>
	''' The lock timestamp is text, in yyyy-MM-dd HH:mm:ss form when set by this class and empty
	''' when the database value is null; request_edit_record_lock treats a lock_user_id of 0 as
	''' unlocked.
	''' </summary>
	Private _lock_timestamp As String
	Public Property lock_timestamp() As String
		Get
			Return _lock_timestamp
		End Get
		Set(ByVal Value As String)
			_lock_timestamp = Value
		End Set
	End Property

    Private _lock_user_id As Integer
	Public Property lock_user_id() As Integer
		Get
			Return _lock_user_id
		End Get
		Set(ByVal Value As Integer)
			_lock_user_id = Value
		End Set
	End Property


	Public Sub New()

	End Sub

	''' <summary>
	''' Loads the record with the given id; when no single row matches, the properties keep their
	''' defaults, with ID at 0. With audit_mode set, the loaded state is also copied into
	''' audit_dataset.
	''' </summary>
	Public Sub New(ByVal finish_id As Integer, Optional audit_mode As Boolean = False)
		Dim dt As DataTable = databutler.get_redundant_finish_by_id(finish_id)
		Me.populate_object(dt)

		If audit_mode = True Then
			Me.refresh_audit_dataset()
		End If
	End Sub

	''' <summary>
	''' Replaces audit_dataset with a new DataSet holding one table with one row that mirrors the
	''' current property values, so later property changes do not show in it unless this is called
	''' again.
	''' </summary>
	Public Sub refresh_audit_dataset()
		audit_dataset = New DataSet("RedundantFinish")

		Dim dt As New DataTable("redundant_finishes")

		dt.Columns.Add("redundant_status", GetType(Integer))
		dt.Columns.Add("redundant_timestamp", GetType(DateTime))
		dt.Columns.Add("id", GetType(Integer))
		dt.Columns.Add("active", GetType(Integer))
		dt.Columns.Add("public_item", GetType(Integer))
		dt.Columns.Add("live", GetType(Integer))
		dt.Columns.Add("finish_name", GetType(String))
        dt.Columns.Add("finish_code", GetType(String))
		dt.Columns.Add("finish_type_id", GetType(Integer))
		dt.Columns.Add("SEO_phrase", GetType(String))
		dt.Columns.Add("image_filename", GetType(String))
		dt.Columns.Add("r_value", GetType(Int16))
		dt.Columns.Add("g_value", GetType(Int16))
		dt.Columns.Add("b_value", GetType(Int16))
		dt.Columns.Add("c_value", GetType(Int16))
		dt.Columns.Add("m_value", GetType(Int16))
		dt.Columns.Add("y_value", GetType(Int16))
		dt.Columns.Add("k_value", GetType(Int16))
		dt.Columns.Add("display_on_tab", GetType(Integer))
		dt.Columns.Add("lock_timestamp", GetType(DateTime))
		dt.Columns.Add("lock_user_id", GetType(Integer))

		Dim dr As DataRow
		dr = dt.NewRow

		dr("redundant_status") = redundant_status
		' Timestamps are held as text; IsDate lets a parsable string go into the DateTime column
		' and turns an empty string into DBNull.
		If IsDate(redundant_timestamp) Then
			dr("redundant_timestamp") = redundant_timestamp
		Else
			dr("redundant_timestamp") = DBNull.Value
		End If
		dr("ID") = ID
		dr("active") = active
		dr("public_item") = public_item
		dr("live") = live
		dr("finish_name") = finish_name
		dr("finish_code") = finish_code
		dr("finish_type_id") = finish_type_id
		dr("SEO_phrase") = SEO_phrase
		dr("image_filename") = image_filename
		' A Nullable with no value is not numeric, so an unset channel is written as DBNull
		' instead of 0, while a set value such as 200 goes into the Int16 column.
		If IsNumeric(r_value) Then
			dr("r_value") = r_value
		Else
			dr("r_value") = DBNull.Value
		End If
		If IsNumeric(g_value) Then
			dr("g_value") = g_value
		Else
			dr("g_value") = DBNull.Value
		End If
		If IsNumeric(b_value) Then
			dr("b_value") = b_value
		Else
			dr("b_value") = DBNull.Value
		End If
		If IsNumeric(c_value) Then
			dr("c_value") = c_value
		Else
			dr("c_value") = DBNull.Value
		End If
		If IsNumeric(m_value) Then
			dr("m_value") = m_value
		Else
			dr("m_value") = DBNull.Value
		End If
		If IsNumeric(y_value) Then
			dr("y_value") = y_value
		Else
			dr("y_value") = DBNull.Value
		End If
		If IsNumeric(k_value) Then
			dr("k_value") = k_value
		Else
			dr("k_value") = DBNull.Value
		End If
		dr("display_on_tab") = display_on_tab
        dr("lock_user_id") = lock_user_id
		If IsDate(lock_timestamp) Then
			dr("lock_timestamp") = lock_timestamp
		Else
			dr("lock_timestamp") = DBNull.Value
		End If

		dt.Rows.Add(dr)

		audit_dataset.Tables.Add(dt)
	End Sub


	''' <summary>
	''' Acts only when the table has exactly one row; an empty or multi-row table leaves every
	''' property as it was, which a caller starting from a fresh object sees as ID 0.
	''' </summary>
	Public Sub populate_object(ByVal dt_single_record As DataTable)
		If dt_single_record.Rows.Count = 1 Then
			Dim dr_row As DataRow = dt_single_record.Rows(0)

			redundant_status = dr_row.Item("redundant_status")
			If IsDBNull(dr_row.Item("redundant_timestamp")) Then
				redundant_timestamp = String.Empty
			Else
				redundant_timestamp = dr_row.Item("redundant_timestamp")
			End If
			ID = dr_row.Item("ID")
			active = dr_row.Item("active")
			public_item = dr_row.Item("public_item")
			live = dr_row.Item("live")
			finish_name = dr_row.Item("finish_name")
            finish_type_id = dr_row.Item("finish_type_id")
            finish_code = dr_row.Item("finish_code")
			SEO_phrase = dr_row.Item("SEO_phrase")
			image_filename = dr_row.Item("image_filename")
			' IsNumeric is False for DBNull, so a null channel becomes Nothing, while a numeric
			' field such as 128 is converted into the nullable integer.
			If IsNumeric(dr_row.Item("r_value")) Then
				r_value = dr_row.Item("r_value")
			Else
				r_value = Nothing
			End If
			If IsNumeric(dr_row.Item("g_value")) Then
				g_value = dr_row.Item("g_value")
			Else
				g_value = Nothing
			End If
			If IsNumeric(dr_row.Item("b_value")) Then
				b_value = dr_row.Item("b_value")
			Else
				b_value = Nothing
			End If
			If IsNumeric(dr_row.Item("c_value")) Then
				c_value = dr_row.Item("c_value")
			Else
				c_value = Nothing
			End If
			If IsNumeric(dr_row.Item("m_value")) Then
				m_value = dr_row.Item("m_value")
			Else
				m_value = Nothing
			End If
			If IsNumeric(dr_row.Item("y_value")) Then
				y_value = dr_row.Item("y_value")
			Else
				y_value = Nothing
			End If
			If IsNumeric(dr_row.Item("k_value")) Then
				k_value = dr_row.Item("k_value")
			Else
				k_value = Nothing
			End If
			display_on_tab = dr_row.Item("display_on_tab")
			If IsDBNull(dr_row.Item("lock_timestamp")) Then
				lock_timestamp = String.Empty
			Else
				lock_timestamp = dr_row.Item("lock_timestamp")
			End If
			lock_user_id = dr_row.Item("lock_user_id")

            ' finish_type_name is filled only when include_in_name is 1 and the type name is
            ' present; in every other case, including a null include_in_name, it stays empty.
            finish_type_name = String.Empty

            If Not IsDBNull(dr_row.Item("include_in_name")) Then
                If dr_row.Item("include_in_name") = 1 Then
                    If Not IsDBNull(dr_row.Item("finish_type_name")) Then
                        finish_type_name = dr_row.Item("finish_type_name")
                    End If
                End If
            End If
            full_name_and_type = String.Empty
            ' Not every query returns full_name_and_type; reading a missing column throws, the
            ' empty catch absorbs it, and the property stays empty.
            Try
                If Not IsDBNull(dr_row.Item("full_name_and_type")) Then
                    full_name_and_type = dr_row.Item("full_name_and_type")
                End If
            Catch ex As Exception

            End Try
        End If
	End Sub


	''' <summary>
	''' Returns whatever databutler.save_redundant_finish gives back; get_temp_record_id uses that
	''' value as the new record's id.
	''' </summary>
	Public Function Save() As Integer
        Return databutler.save_redundant_finish(Me)
	End Function

	''' <summary>
	''' Reuses an expired, unused record when databutler offers exactly one, locking it to
	''' edit_user_id and saving it. Otherwise it resets the properties to blank defaults, locks them
	''' to the user and saves them as a new row. Returns the record id, which for a new row is
	''' whatever save_redundant_finish returns.
	''' </summary>
	Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
		Dim return_record_id As Integer = Nothing

		Dim dt As DataTable = databutler.get_expired_unused_redundant_finish_record()

		Me.populate_object(dt)

		' ID is non-zero only when populate_object found the single expired row, given that the
		' object started fresh.
		If Me.ID <> 0 Then
			Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
			Me.lock_user_id = edit_user_id
			Me.Save()
			return_record_id = Me.ID
		Else
			' The blank record is inactive and not public, with live at 0 and every channel
			' Nothing, so until it is edited it holds only the lock.
			Me.active = cSNC_ACTIVE_STATES.inactive
			Me.public_item = cSNC_PUBLIC_STATES.not_public_item
			Me.live = 0
			Me.redundant_timestamp = ""
			Me.redundant_status = 0
			Me.finish_name = ""
            Me.finish_code = ""
            Me.finish_type_id = 0
			Me.SEO_phrase = ""
			Me.image_filename = ""
			Me.r_value = Nothing
			Me.b_value = Nothing
			Me.g_value = Nothing
			Me.c_value = Nothing
			Me.m_value = Nothing
			Me.y_value = Nothing
			Me.k_value = Nothing
			Me.display_on_tab = 0
			Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
			Me.lock_user_id = edit_user_id
			return_record_id = databutler.save_redundant_finish(Me)
		End If

		Return return_record_id
	End Function


	''' <summary>
	''' Returns a three-element string array: the lock result, the lock timestamp now held and the
	''' lock holder's id. The record is locked for the caller when it is unlocked, already held by
	''' the caller, or held by someone else for longer than the auto logout interval; otherwise the
	''' result is locked and nothing is saved.
	''' </summary>
	Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
		Dim saved_record_lock_user_id As Integer = Nothing
		Dim saved_record_lock_timestamp As String = String.Empty
		Dim lock_result As Integer = Nothing

		Dim dt As DataTable = databutler.get_redundant_finish_by_id(target_record_id)
		Me.populate_object(dt)

		If Me.ID <> 0 Then
			If Me.lock_user_id = 0 Then
				Me.lock_timestamp = my_lock_timestamp
				Me.lock_user_id = edit_user_id
				Me.Save()
				lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
				saved_record_lock_timestamp = ""
				saved_record_lock_user_id = 0
			Else
				If Me.lock_user_id <> edit_user_id Then
					' auto_logout_interval is read from application state in minutes. A value of
					' 20 gives 1200 seconds, so a lock taken 25 minutes ago (1500 seconds) is
					' taken over, while one taken 10 minutes ago is refused.
					Dim max_lock_time_in_seconds As Integer = (CInt(System.Web.HttpContext.Current.Application("auto_logout_interval")) * 60)
					If CInt(DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now)) > max_lock_time_in_seconds Then
						Me.lock_timestamp = my_lock_timestamp
						Me.lock_user_id = edit_user_id
						Me.Save()
						lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
						saved_record_lock_timestamp = ""
						saved_record_lock_user_id = 0
					Else
						lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
					End If
				Else
					Me.lock_timestamp = my_lock_timestamp
					Me.lock_user_id = edit_user_id
					Me.Save()
					lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
					saved_record_lock_timestamp = ""
					saved_record_lock_user_id = 0
				End If
				' After any of the three inner branches, the array reports the lock now on the
				' object: the other user's when refused, the caller's own after a grant or
				' take-over. The not-found path and the path for an unlocked record return an
				' empty timestamp and 0.
				saved_record_lock_timestamp = Me.lock_timestamp
				saved_record_lock_user_id = Me.lock_user_id
			End If
		Else
			lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
			saved_record_lock_timestamp = ""
			saved_record_lock_user_id = 0
		End If

		Dim return_array(2) As String
		return_array(0) = lock_result.ToString()
		return_array(1) = saved_record_lock_timestamp
		return_array(2) = saved_record_lock_user_id.ToString()

		Return return_array
	End Function

	''' <summary>
	''' Passes the user id and optional lock timestamp straight to databutler, which does the bulk
	''' unlock; when no timestamp is given, Nothing is passed through.
	''' </summary>
	Public Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
		databutler.redundant_finish_unlock_all_session_records(target_user_id, target_lock_timestamp)
	End Sub

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' Only sets disposedValue; no resources are released here.
		If Not Me.disposedValue Then
			If disposing Then
			End If
		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub
#End Region

End Class
