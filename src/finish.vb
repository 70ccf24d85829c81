' Represents one finish record: it loads the record from a single-row DataTable returned by
' databutler, saves and deletes it through databutler, and takes part in a per-record edit-locking
' scheme. The constructor that takes an id fetches the row and passes it to populate_object; with
' audit_mode set, it also copies the loaded values into audit_dataset. get_temp_record_id and
' request_edit_record_lock also call populate_object on Me, then check ID to decide whether a row
' was found, so they expect an object whose ID starts at zero. The lock state lives in
' lock_user_id and lock_timestamp, and Save persists it.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Security.Cryptography
Imports System
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls

Public Class finish
    Protected _ID As Integer
    Protected _active As Integer
    Protected _public_item As Integer
    Protected _finish_name As String
    Protected _finish_code As String
    Protected _finish_type_id As Integer
    Protected _SEO_phrase As String
    Protected _image_filename As String
    ''' <summary>
    ''' Colour components are nullable so that a missing database value stays distinct from zero;
    ''' populate_object stores Nothing when the column holds no number.
    ''' </summary>
    Protected _r_value As Integer?
    Protected _g_value As Integer?
    Protected _b_value As Integer?
    ''' <summary>
    ''' Print-colour components, nullable for the same reason as the RGB set.
    ''' </summary>
    Protected _c_value As Integer?
    Protected _m_value As Integer?
    Protected _y_value As Integer?
    Protected _k_value As Integer?
    Protected _display_on_tab As Integer
    Protected _display_order As Integer
    ''' <summary>
    ''' Filled only by refresh_audit_dataset, which builds a one-row copy of the current property
    ''' values.
    ''' </summary>
    Protected _audit_dataset As DataSet


    ''' <summary>
    ''' Type name exactly as read from the row, whether or not it is meant to appear in the display
    ''' name.
    ''' </summary>
    Protected _raw_finish_type_name As String
    ''' <summary>
    ''' Holds the type name only when the row's include_in_name is 1; otherwise it is empty.
    ''' </summary>
    Protected _finish_type_name As String
    Protected _full_name_and_type As String

    ''' <summary>
    ''' CSS colour text such as rgb(200,10,0), built only when all three RGB values are present.
    ''' </summary>
    Protected _rgb_style As String
    Protected _readable_finish_active As String
#Region "Properties"
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    Public Property active() As Integer
        Get
            Return _active
        End Get
        Set(ByVal value As Integer)
            _active = value
        End Set
    End Property
    Public Property public_item() As Integer
        Get
            Return _public_item
        End Get
        Set(ByVal value As Integer)
            _public_item = value
        End Set
    End Property
    Public Property finish_name() As String
        Get
            Return _finish_name
        End Get
        Set(ByVal value As String)
            _finish_name = value
        End Set
    End Property
    Public Property finish_code() As String
        Get
            Return _finish_code
        End Get
        Set(ByVal value As String)
            _finish_code = value
        End Set
    End Property
    Public Property finish_type_id() As Integer
        Get
            Return _finish_type_id
        End Get
        Set(ByVal value As Integer)
            _finish_type_id = value
        End Set
    End Property
    Public Property SEO_phrase() As String
        Get
            Return _SEO_phrase
        End Get
        Set(ByVal value As String)
            _SEO_phrase = value
        End Set
    End Property
    Public Property image_filename() As String
        Get
            Return _image_filename
        End Get
        Set(ByVal value As String)
            _image_filename = value
        End Set
    End Property
    Public Property r_value() As Integer?
        Get
            Return _r_value
        End Get
        Set(ByVal value As Integer?)
            _r_value = value
        End Set
    End Property
    Public Property g_value() As Integer?
        Get
            Return _g_value
        End Get
        Set(ByVal value As Integer?)
            _g_value = value
        End Set
    End Property
    Public Property b_value() As Integer?
        Get
            Return _b_value
        End Get
        Set(ByVal value As Integer?)
            _b_value = value
        End Set
    End Property
    Public Property c_value() As Integer?
        Get
            Return _c_value
        End Get
        Set(ByVal value As Integer?)
            _c_value = value
        End Set
    End Property
    Public Property m_value() As Integer?
        Get
            Return _m_value
        End Get
        Set(ByVal value As Integer?)
            _m_value = value
        End Set
    End Property
    Public Property y_value() As Integer?
        Get
            Return _y_value
        End Get
        Set(ByVal value As Integer?)
            _y_value = value
        End Set
    End Property
    Public Property k_value() As Integer?
        Get
            Return _k_value
        End Get
        Set(ByVal value As Integer?)
            _k_value = value
        End Set
    End Property
    Public Property display_on_tab() As Integer
        Get
            Return _display_on_tab
        End Get
        Set(ByVal value As Integer)
            _display_on_tab = value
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
    Public Property raw_finish_type_name() As String
        Get
            Return _raw_finish_type_name
        End Get
        Set(ByVal value As String)
            _raw_finish_type_name = value
        End Set
    End Property
    Public Property finish_type_name() As String
        Get
            Return _finish_type_name
        End Get
        Set(ByVal value As String)
            _finish_type_name = value
        End Set
    End Property
    Public Property full_name_and_type() As String
        Get
            Return _full_name_and_type
        End Get
        Set(ByVal value As String)
            _full_name_and_type = value
        End Set
    End Property
    Public Property rgb_style() As String
        Get
            Return _rgb_style
        End Get
        Set(ByVal value As String)
            _rgb_style = value
        End Set
    End Property
    Public Property readable_finish_active() As String
        Get
            Return _readable_finish_active
        End Get
        Set(ByVal value As String)
            _readable_finish_active = value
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
#End Region
    '=========================================================================
    '   Record Specific Locking Implementation Items
    '=========================================================================
    Public ReadOnly Property edit_control() As String
        Get
            ' Name of the user control that edits this record type.
            Return "admin_finish_form.ascx"
        End Get
    End Property
    ''' <summary>
    ''' Caption used when listing this record type.
    ''' </summary>
    Private _list_title As String = "Finish"
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal value As String)
            _list_title = "Finish"
        End Set
    End Property
    ''' <summary>
    ''' Lock time held as text. It is empty when the row has no lock, and it must parse as a date
    ''' whenever lock_user_id is non-zero, because request_edit_record_lock converts it with CDate.
    ''' </summary>
    Private _lock_timestamp As String
    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(ByVal value As String)
            _lock_timestamp = value
        End Set
    End Property
    ''' <summary>
    ''' Id of the user holding the edit lock; zero means the record is unlocked.
    ''' </summary>
    Private _lock_user_id As Integer
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(ByVal value As Integer)
            _lock_user_id = value
        End Set
    End Property
    ''' <summary>
    ''' Leaves every field at its default, so ID is zero until populate_object or the caller sets
    ''' it.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Loads the finish with the given id; if the lookup does not return exactly one row, the
    ''' object keeps its defaults and ID stays zero.
    ''' </summary>
    Public Sub New(ByVal finish_id As Integer, Optional ByVal audit_mode As Boolean = False)
        Dim dt_single_record As DataTable = databutler.get_finish_by_id(finish_id)
        Call populate_object(dt_single_record)
        If audit_mode Then
            Call refresh_audit_dataset()
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds audit_dataset from scratch as a DataSet named Finish. It holds one table, finishes,
    ''' with one row copying the current property values, so each call replaces the earlier
    ''' snapshot.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        audit_dataset = New DataSet("Finish")

        Dim dt_audit As DataTable
        Dim dr As DataRow

        dt_audit = New DataTable("finishes")
        dt_audit.Columns.Add("id", GetType(System.Int32))
        dt_audit.Columns.Add("active", GetType(System.Int32))
        dt_audit.Columns.Add("public_item", GetType(System.Int32))
        dt_audit.Columns.Add("finish_name", GetType(System.String))
        dt_audit.Columns.Add("finish_code", GetType(System.String))
        dt_audit.Columns.Add("finish_type_id", GetType(System.Int32))
        dt_audit.Columns.Add("SEO_phrase", GetType(System.String))
        dt_audit.Columns.Add("image_filename", GetType(System.String))
        ' The colour columns are typed Int16 while the properties are Integer?, so values are
        ' converted on assignment.
        dt_audit.Columns.Add("r_value", GetType(System.Int16))
        dt_audit.Columns.Add("g_value", GetType(System.Int16))
        dt_audit.Columns.Add("b_value", GetType(System.Int16))
        dt_audit.Columns.Add("c_value", GetType(System.Int16))
        dt_audit.Columns.Add("m_value", GetType(System.Int16))
        dt_audit.Columns.Add("y_value", GetType(System.Int16))
        dt_audit.Columns.Add("k_value", GetType(System.Int16))
        dt_audit.Columns.Add("display_on_tab", GetType(System.Int32))
        dt_audit.Columns.Add("display_order", GetType(System.Int32))
        ' The lock time is stored here as a real DateTime, although the property holds text.
        dt_audit.Columns.Add("lock_timestamp", GetType(System.DateTime))
        dt_audit.Columns.Add("lock_user_id", GetType(System.Int32))
        dr = dt_audit.NewRow
        dr("ID") = Me.ID
        dr("active") = Me.active
        dr("public_item") = Me.public_item
        dr("finish_name") = Me.finish_name
        dr("finish_code") = Me.finish_code
        dr("finish_type_id") = Me.finish_type_id
        dr("SEO_phrase") = Me.SEO_phrase
        dr("image_filename") = Me.image_filename
        ' IsNumeric is False for an empty Integer?, so an unset component is written as DBNull
        ' rather than zero.
        If IsNumeric(Me.r_value) Then
            dr("r_value") = Me.r_value
        Else
            dr("r_value") = DBNull.Value
        End If
        If IsNumeric(Me.g_value) Then
            dr("g_value") = Me.g_value
        Else
            dr("g_value") = DBNull.Value
        End If
        If IsNumeric(Me.b_value) Then
            dr("b_value") = Me.b_value
        Else
            dr("b_value") = DBNull.Value
        End If
        If IsNumeric(Me.c_value) Then
            dr("c_value") = Me.c_value
        Else
            dr("c_value") = DBNull.Value
        End If
        If IsNumeric(Me.m_value) Then
            dr("m_value") = Me.m_value
        Else
            dr("m_value") = DBNull.Value
        End If
        If IsNumeric(Me.y_value) Then
            dr("y_value") = Me.y_value
        Else
            dr("y_value") = DBNull.Value
        End If
        If IsNumeric(Me.k_value) Then
            dr("k_value") = Me.k_value
        Else
            dr("k_value") = DBNull.Value
        End If
        dr("display_on_tab") = Me.display_on_tab
        dr("display_order") = Me.display_order
        dr("lock_user_id") = Me.lock_user_id
        ' Only text that parses as a date is written; an empty lock_timestamp becomes DBNull,
        ' which the DateTime column can accept.
        If IsDate(Me.lock_timestamp) Then
            dr("lock_timestamp") = Me.lock_timestamp
        Else
            dr("lock_timestamp") = DBNull.Value
        End If
        dt_audit.Rows.Add(dr)
        audit_dataset.Tables.Add(dt_audit)
    End Sub
    ''' <summary>
    ''' Copies the first row into the properties only when the table holds exactly one row; with
    ''' zero or several rows nothing changes, and callers detect that through ID. The base columns
    ''' are read without checks, so the table must include every one of them; only the type-name
    ''' columns are optional.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim dr As DataRow
            dr = dt_single_record.Rows(0)
            Me.ID = dr("ID")
            Me.active = dr("active")
            Me.public_item = dr("public_item")
            Me.finish_name = dr("finish_name")
            Me.finish_code = dr("finish_code")
            Me.finish_type_id = dr("finish_type_id")
            Me.SEO_phrase = dr("SEO_phrase")
            Me.image_filename = dr("image_filename")
            ' DBNull fails IsNumeric, so a null component becomes Nothing instead of causing a
            ' cast error.
            If IsNumeric(dr("r_value")) Then
                Me.r_value = dr("r_value")
            Else
                Me.r_value = Nothing
            End If
            If IsNumeric(dr("g_value")) Then
                Me.g_value = dr("g_value")
            Else
                Me.g_value = Nothing
            End If
            If IsNumeric(dr("b_value")) Then
                Me.b_value = dr("b_value")
            Else
                Me.b_value = Nothing
            End If
            If IsNumeric(dr("c_value")) Then
                Me.c_value = dr("c_value")
            Else
                Me.c_value = Nothing
            End If
            If IsNumeric(dr("m_value")) Then
                Me.m_value = dr("m_value")
            Else
                Me.m_value = Nothing
            End If
            If IsNumeric(dr("y_value")) Then
                Me.y_value = dr("y_value")
            Else
                Me.y_value = Nothing
            End If
            If IsNumeric(dr("k_value")) Then
                Me.k_value = dr("k_value")
            Else
                Me.k_value = Nothing
            End If
            Me.display_on_tab = dr("display_on_tab")
            Me.display_order = dr("display_order")
            ' A null lock time becomes an empty string, the unlocked form that
            ' refresh_audit_dataset and the lock methods expect.
            If IsDBNull(dr("lock_timestamp")) Then
                Me.lock_timestamp = String.Empty
            Else
                Me.lock_timestamp = dr("lock_timestamp")
            End If
            Me.lock_user_id = dr("lock_user_id")
            ' Example: r 200, g 10, b 0 gives rgb(200,10,0). If any component is missing,
            ' rgb_style is left untouched and keeps its earlier value.
            If IsNumeric(Me.r_value) And IsNumeric(Me.g_value) And IsNumeric(Me.b_value) Then
                Me.rgb_style = String.Format("rgb({0},{1},{2})", Me.r_value, Me.g_value, Me.b_value)
            End If
            '=========================================================================
            '   Handle values that may or may not be present in a given recordset
            '	based upon the presence of data columns
            '=========================================================================
            Me.raw_finish_type_name = String.Empty
            ' Some queries supply finish_type_name and others do not; checking the column first
            ' avoids the ArgumentException that a missing column would raise on lookup.
            If dt_single_record.Columns.Contains("finish_type_name") AndAlso Not IsDBNull(dr("finish_type_name")) Then
                Me.raw_finish_type_name = dr("finish_type_name")
            End If
            Me.finish_type_name = String.Empty
            If dt_single_record.Columns.Contains("include_in_name") AndAlso Not IsDBNull(dr("include_in_name")) Then
                ' An include_in_name of 1 copies the type name into the display form; any other
                ' value, or a null type name, leaves the display form empty.
                If dr("include_in_name") = 1 AndAlso dt_single_record.Columns.Contains("finish_type_name") AndAlso Not IsDBNull(dr("finish_type_name")) Then
                    Me.finish_type_name = dr("finish_type_name")
                End If
            End If
            Me.full_name_and_type = ""
            If dt_single_record.Columns.Contains("full_name_and_type") AndAlso Not IsDBNull(dr("full_name_and_type")) Then
                Me.full_name_and_type = dr("full_name_and_type")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Persists the object through databutler and returns whatever id save_finish reports.
    ''' </summary>
    Public Function Save() As Integer
        Return databutler.save_finish(Me)
    End Function
    Public Sub delete()
        ' Deletes by ID only; the object's other fields are left as they are.
        Call databutler.delete_finish(Me.ID)
    End Sub

    ''' <summary>
    ''' Provides a record id for a new edit. It first tries to reuse an expired, unused row from
    ''' databutler and relocks it to edit_user_id. Only when no such row comes back does it fill Me
    ''' with blank, inactive, non-public defaults and save it as a new row. Either way, the returned
    ''' record is locked to the caller with the current time.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
        Dim target_id As Integer = 0
        Dim dt_single_record As DataTable = databutler.get_expired_unused_finish_record()
        Call populate_object(dt_single_record)
        ' populate_object leaves ID unchanged when no single row came back, so on an object whose
        ' ID starts at zero this test separates the reuse path from the create path.
        If Me.ID <> 0 Then
            'Expired unused record found
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            ' The reused row keeps its id, so Me.ID is returned and the Save result is not used.
            Call Me.Save()
            target_id = Me.ID
        Else
            'No expired unused records available so create one
            Me.active = cSNC_ACTIVE_STATES.inactive
            Me.public_item = cSNC_PUBLIC_STATES.not_public_item
            Me.finish_name = ""
            Me.finish_code = ""
            Me.finish_type_id = 0
            Me.SEO_phrase = ""
            Me.image_filename = ""
            Me.r_value = Nothing
            Me.g_value = Nothing
            Me.b_value = Nothing
            Me.c_value = Nothing
            Me.m_value = Nothing
            Me.y_value = Nothing
            Me.k_value = Nothing
            Me.display_on_tab = 0
            Me.display_order = 0
            ' Uses the same sortable yyyy-MM-dd HH:mm:ss text as the reuse path, which IsDate and
            ' CDate can read back.
            Me.lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Me.lock_user_id = edit_user_id
            ' The new record's id comes from save_finish's return value.
            target_id = databutler.save_finish(Me)
        End If
        Return target_id
    End Function
    ''' <summary>
    ''' Tries to lock target_record_id for edit_user_id and returns three strings: the numeric
    ''' result code, then the lock timestamp and lock user id now on the record. The lock is granted
    ''' when the record is unlocked, already held by the same user, or held by another user for
    ''' longer than the auto-logout interval. Otherwise the result is locked, and the holder's lock
    ''' details are returned.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        Dim current_lock_user_id As Integer = 0
        Dim current_lock_timestamp As String = String.Empty
        Dim lock_result As Integer = 0
        Dim dt_single_record As DataTable = databutler.get_finish_by_id(target_record_id)
        Call populate_object(dt_single_record)
        ' ID stays zero when the lookup did not return exactly one row, which leads to the
        ' not_found result.
        If Me.ID <> 0 Then
            'Target Record Found
            If Me.lock_user_id = 0 Then
                'Record not currently locked so add
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id
                Call Me.Save()
                lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                ' An unlocked record returns empty lock details, because this branch skips the
                ' assignments after the inner If.
                current_lock_timestamp = ""
                current_lock_user_id = 0
            Else
                'Record currently locked by someone - check if same user or expired
                If Me.lock_user_id <> edit_user_id Then
                    'Locked by another user - but is the record stale?
                    Dim auto_logout_interval_seconds As Integer = CInt(HttpContext.Current.Application.Item("auto_logout_interval")) * 60
                    ' The application item is in minutes. For example, 20 gives 1200 seconds, so a
                    ' lock taken 25 minutes ago (1500 seconds) is treated as abandoned and taken
                    ' over, while one 10 minutes old stays in place. CDate needs lock_timestamp to
                    ' hold a parseable date here.
                    If CInt(DateDiff(DateInterval.Second, CDate(Me.lock_timestamp), Now())) > auto_logout_interval_seconds Then
                        'Old lock has expired so update it to current user - otherwise leave record locked and raise alert
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id
                        Call Me.Save()
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        current_lock_timestamp = ""
                        current_lock_user_id = 0
                    Else
                        ' Nothing is saved, so the other user's lock stays intact.
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked
                    End If
                Else
                    'Same user, our record - so quietly allow the edit with no alerts
                    Me.lock_timestamp = my_lock_timestamp
                    Me.lock_user_id = edit_user_id
                    Call Me.Save()
                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    current_lock_timestamp = ""
                    current_lock_user_id = 0
                End If
                'Set current lock values after any changes - whether for this user or another
                current_lock_timestamp = Me.lock_timestamp
                current_lock_user_id = Me.lock_user_id
            End If
        Else
            'Target record not found
            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            current_lock_timestamp = ""
            current_lock_user_id = 0
        End If
        ' Integers are sent as text so that all three values fit in one String array.
        Return {lock_result.ToString, current_lock_timestamp, current_lock_user_id.ToString}
    End Function
    ''' <summary>
    ''' Passes target_user_id, and target_lock_timestamp when given, to databutler to clear the
    ''' finish locks held for that session.
    ''' </summary>
    Public Sub unlock_all_session_records(ByVal target_user_id As Integer, Optional ByVal target_lock_timestamp As String = Nothing)
        Call databutler.finish_unlock_all_session_records(target_user_id, target_lock_timestamp)
    End Sub

End Class
