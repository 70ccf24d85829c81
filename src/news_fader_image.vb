' Represents one image attached to a news story, with its position, display order and an edit lock
' made of a timestamp and a user id. Records are loaded by id through databutler into
' populate_object, written back with Save and removed with delete. get_temp_record_id hands an
' editor a placeholder row, reusing an expired unused one when databutler returns one.
' request_edit_record_lock grants, renews or refuses the lock by comparing the stored lock's age
' with the application's auto_logout_interval. refresh_audit_dataset snapshots the current values
' into a one-row DataSet when audit mode is requested.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web

Public Class news_fader_image
#Region " Standard Header "

    Protected _ID As Integer
    Protected _active As Integer
    Protected _news_id As Integer
    Protected _original_filename As String
    Protected _image_position As Integer
    Protected _display_order As Integer
    Protected _audit_dataset As DataSet

    Protected _readable_news_fader_image_active As String

    ''' <summary>
    ''' This is the fixed list heading. The list_title setter always writes this same text back,
    ''' whatever value is assigned.
    ''' </summary>
    Private _list_title As String = "News Images"
    ''' <summary>
    ''' The lock time is kept as text. It is empty when the stored value is DBNull; otherwise it is
    ''' the database value as a string, or the yyyy-MM-dd HH:mm:ss text written by the lock methods.
    ''' </summary>
    Private _lock_timestamp As String
    ''' <summary>
    ''' The id of the user holding the edit lock. request_edit_record_lock treats 0 as no lock held.
    ''' </summary>
    Private _lock_user_id As Integer
#End Region

#Region " Public Properties "
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property
    Public Property active() As Integer
        Get
            Return _active
        End Get
        Set(ByVal Value As Integer)
            _active = Value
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

    Public Property original_filename As String
        Get
            Return _original_filename
        End Get
        Set(ByVal Value As String)
            _original_filename = Value
        End Set
    End Property

    Public Property image_position As Integer
        Get
            Return _image_position
        End Get
        Set(ByVal Value As Integer)
            _image_position = Value
        End Set
    End Property
    Public Property display_order() As Integer
        Get
            Return _display_order
        End Get
        Set(ByVal Value As Integer)
            _display_order = Value
        End Set
    End Property
    Public Property readable_news_fader_image_active As String
        Get
            Return _readable_news_fader_image_active
        End Get
        Set(ByVal Value As String)
            _readable_news_fader_image_active = Value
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
            Return "admin_news_fader_image_form.ascx"
        End Get
    End Property
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(ByVal Value As String)
            _list_title = "News Images"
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
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " Single record new "
    ''' <summary>
    ''' Loads the record with the given id. If the lookup does not return exactly one row, the
    ''' properties keep their defaults, so ID stays 0. With audit_mode, the audit snapshot is built
    ''' after loading, so it reflects the loaded values.
    ''' </summary>
    Public Sub New(ByVal news_image_id As Integer, Optional audit_mode As Boolean = False)
        Dim my_dt As DataTable
        my_dt = databutler.get_news_fader_image_by_id(news_image_id)
        populate_object(my_dt)
        If audit_mode Then refresh_audit_dataset()
    End Sub
#End Region

#Region " audit dataset "
    ''' <summary>
    ''' Rebuilds audit_dataset from scratch on each call as a one-row table of the current property
    ''' values, replacing any earlier snapshot.
    ''' </summary>
    Public Sub refresh_audit_dataset()

        audit_dataset = New DataSet("News Images")
        Dim my_table As New DataTable("news_images")
        my_table.Columns.Add("id", GetType(Integer))
        my_table.Columns.Add("active", GetType(Integer))
        my_table.Columns.Add("news_id", GetType(Integer))
        my_table.Columns.Add("original_filename", GetType(String))
        my_table.Columns.Add("image_position", GetType(Integer))
        my_table.Columns.Add("display_order", GetType(Integer))

        my_table.Columns.Add("lock_timestamp", GetType(DateTime))
        my_table.Columns.Add("lock_user_id", GetType(Integer))
        Dim my_data_row As DataRow
        my_data_row = my_table.NewRow
        ' The column was added as id. The lookup by ID still finds it because DataTable column
        ' names fall back to a case-insensitive match.
        my_data_row.Item("ID") = Me.ID
        my_data_row.Item("active") = Me.active
        my_data_row.Item("news_id") = Me.news_id
        my_data_row.Item("original_filename") = Me.original_filename
        my_data_row.Item("image_position") = Me.image_position
        my_data_row.Item("display_order") = Me.display_order
        ' lock_timestamp is a DateTime column. Text that IsDate rejects, including the empty
        ' string used for no lock, is therefore stored as DBNull instead.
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
    ''' Fills the properties only when the table holds exactly one row. Zero or several rows leave
    ''' the object untouched, which the lock methods rely on when they test ID. Only lock_timestamp
    ''' is checked for DBNull; the other columns are assigned directly.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim my_data_row As DataRow
            my_data_row = dt_single_record.Rows(0)
            ID = my_data_row("ID")
            active = my_data_row("active")
            news_id = my_data_row("news_id")
            original_filename = my_data_row("original_filename")

            image_position = my_data_row("image_position")
            display_order = my_data_row("display_order")
            If IsDBNull(my_data_row("lock_timestamp")) Then
                lock_timestamp = String.Empty
            Else
                lock_timestamp = my_data_row("lock_timestamp")
            End If
            lock_user_id = my_data_row("lock_user_id")
        End If
    End Sub
    ''' <summary>
    ''' Returns whatever integer databutler.save_news_fader_image gives back. get_temp_record_id
    ''' uses that value as the new record id.
    ''' </summary>
    Function Save() As Integer
        Return databutler.save_news_fader_image(Me)
    End Function
    Sub delete()
        databutler.delete_news_fader_image(Me.ID)
    End Sub
#Region "lock timestamp and edit management"
    ''' <summary>
    ''' Returns an id the editor can work on before real content exists. If databutler supplies one
    ''' expired unused record, it is re-locked to edit_user_id with the current time and saved.
    ''' Otherwise a blank placeholder with active -1 and zeroed fields is saved, and the id returned
    ''' by the save call is used.
    ''' </summary>
    Public Function get_temp_record_id(ByVal edit_user_id As Integer) As Integer
        Dim new_temp_record_id As Integer = 0
        Dim temp_record_table As DataTable
        temp_record_table = databutler.get_expired_unused_news_fader_image_record
        'we have a record
        populate_object(temp_record_table)
        If Me.ID <> 0 Then
            'we have a record, update the lock values
            lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            lock_user_id = edit_user_id
            Save()
            new_temp_record_id = Me.ID

        Else
            With Me
                .active = -1
                .news_id = 0
                .original_filename = String.Empty
                .image_position = 0
                .display_order = 0
                .lock_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
                .lock_user_id = edit_user_id
                new_temp_record_id = databutler.save_news_fader_image(Me)
            End With
        End If
        Return new_temp_record_id
    End Function
    ''' <summary>
    ''' Returns three strings: the request status, then a lock timestamp and a lock user id. A free
    ''' record (lock_user_id 0) is locked to edit_user_id and returns an empty timestamp and 0. In
    ''' every other found case, the returned pair is the row's lock after the decision: the caller's
    ''' own lock on success, or the current holder's when refused. For example, with
    ''' auto_logout_interval 20 the limit is 1200 seconds, so a foreign lock 1500 seconds old is
    ''' taken over, but one exactly 1200 seconds old is still refused.
    ''' </summary>
    Public Function request_edit_record_lock(ByVal edit_user_id As Integer, ByVal target_record_id As Integer, ByVal my_lock_timestamp As String) As String()
        Dim result_lock_user_id As Integer = 0
        Dim result_lock_timestamp As String = String.Empty
        Dim request_status As Integer = 0
        Dim target_record As DataTable = databutler.get_news_fader_image_by_id(target_record_id)
        ' id > 0 means we got a row back
        populate_object(target_record)
        'we have a record
        If Me.ID <> 0 Then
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
                    ' Requires lock_timestamp to be parseable date text whenever lock_user_id is
                    ' non-zero, because CType to Date throws on text that is not a date, such as
                    ' the empty string.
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
            ' Reached when populate_object left ID at 0. The returned timestamp is empty and the
            ' user id is 0.
            request_status = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            result_lock_timestamp = ""
            result_lock_user_id = 0
        End If
        Return {request_status.ToString, result_lock_timestamp, result_lock_user_id.ToString}
    End Function
#End Region

End Class
