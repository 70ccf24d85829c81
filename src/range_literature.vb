' Represents one link between a range and a literature item, with the linked PDF details carried
' along for display, plus a collection that loads many such links and builds an index table.
' populate_object reads a single-row DataTable into the fields, while Save and delete pass the
' object or its ID back to databutler. Editing is coordinated through lock_user_id and
' lock_timestamp. get_temp_record_id hands out a blank or recycled record already locked to a
' user, and request_edit_record_lock decides whether a user may take the lock on an existing
' record. refresh_audit_dataset snapshots the stored fields into a DataSet.
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.HttpServerUtility
Imports System.ComponentModel

Public Class range_literature

    ''' <summary>
    ''' Database key; 0 means no record has been loaded, which the lock and temp-record methods test
    ''' for.
    ''' </summary>
    Protected _ID As Integer
    ''' <summary>
    ''' Stored active state; the collection's index table shows 1 as Active and any other value as
    ''' Inactive.
    ''' </summary>
    Protected _active As Integer
    Protected _range_id As Integer
    Protected _literature_id As Integer
    Protected _display_order As Integer
    Protected _audit_dataset As DataSet

    Protected _lit_pdf_title As String
    Protected _lit_pdf_original_filename As String
    Protected _lit_pdf_file_size As Decimal
    ''' <summary>
    ''' Kept as text; an empty string stands for a null date in the source row.
    ''' </summary>
    Protected _lit_pdf_file_date As String

    Protected _readable_range_literature_active As String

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


    Public Property range_id() As Integer
        Get

            Return _range_id

        End Get

        Set(ByVal value As Integer)

            _range_id = value

        End Set
    End Property


    Public Property literature_id() As Integer
        Get

            Return _literature_id

        End Get

        Set(ByVal value As Integer)

            _literature_id = value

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

    Public Property lit_pdf_file_date() As String
        Get

            Return _lit_pdf_file_date

        End Get

        Set(ByVal value As String)

            _lit_pdf_file_date = value

        End Set
    End Property


    Public Property lit_pdf_file_size() As Decimal
        Get

            Return _lit_pdf_file_size

        End Get

        Set(ByVal value As Decimal)

            _lit_pdf_file_size = value

        End Set
    End Property

    Public Property lit_pdf_original_filename() As String
        Get

            Return _lit_pdf_original_filename

        End Get

        Set(ByVal value As String)

            _lit_pdf_original_filename = value

        End Set
    End Property

    Public Property lit_pdf_title() As String
        Get

            Return _lit_pdf_title

        End Get

        Set(ByVal value As String)

            _lit_pdf_title = value

        End Set
    End Property

    Public Property readable_range_literature_active() As String
        Get

            Return _readable_range_literature_active

        End Get

        Set(ByVal value As String)

            _readable_range_literature_active = value

        End Set
    End Property

    Public Property audit_dataset() As DataSet
        Get

            Return _audit_dataset

        End Get

        Set(ByVal value As DataSet)

            _audit_dataset = value

        End Set
    End Property


    ''' <summary>
    ''' Name of the user control file used to edit this record type, the same for every instance.
    ''' </summary>
    Public ReadOnly Property edit_control() As String
        Get

            Return "admin_range_literature_form.ascx"

        End Get

    End Property

    Private _list_title As String
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            _list_title = "Range literature"
        End Set
    End Property

    ' RECORD LOCKING
    Private _lock_timestamp As String
    ''' <summary>
    ''' Held as text so an unlocked record can carry String.Empty; get_temp_record_id writes it as
    ''' yyyy-MM-dd HH:mm:ss, which IsDate and the DateTime conversion in request_edit_record_lock
    ''' both accept.
    ''' </summary>
    Public Property lock_timestamp() As String
        Get
            Return _lock_timestamp
        End Get
        Set(value As String)
            _lock_timestamp = value
        End Set
    End Property

    Private _lock_user_id As Integer
    ''' <summary>
    ''' 0 means no user holds the lock; any other value is the holder's user id.
    ''' </summary>
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(value As Integer)
            _lock_user_id = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves ID at 0 until populate_object runs, which is how the lock and temp-record methods
    ''' tell whether a record was found.
    ''' </summary>
    Public Sub New()
        ' Constructs New instance of class
        _list_title = "Literature"
    End Sub
    ''' <summary>
    ''' Loads the record at once; with audit_mode true the snapshot is taken from what was just
    ''' read, so it reflects the stored state before any edit.
    ''' </summary>
    Public Sub New(range_literature_id As Integer, Optional audit_mode As Boolean = False)
        ' Constructs New instance of class
        _list_title = "Literature"
        Dim dt_single_record As DataTable = databutler.get_range_literature_item_by_id(range_literature_id)
        populate_object(dt_single_record)

        If audit_mode = True Then
            refresh_audit_dataset()
        End If

    End Sub


    ''' <summary>
    ''' Replaces audit_dataset with a new DataSet holding one table and one row; only the record's
    ''' own columns and lock fields are copied, not the joined PDF details.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        ' CREATE AUDIT DATASET '
        audit_dataset = New DataSet("Range Literature")

        Dim dt_range_literature As New DataTable("range_literature")
        dt_range_literature.Columns.Add("id", GetType(Integer))
        dt_range_literature.Columns.Add("active", GetType(Integer))
        dt_range_literature.Columns.Add("range_id", GetType(Integer))
        dt_range_literature.Columns.Add("literature_id", GetType(Integer))
        dt_range_literature.Columns.Add("display_order", GetType(Integer))
        ' Typed DateTime, so the string lock_timestamp can only go in when it parses as a date;
        ' see the IsDate test below.
        dt_range_literature.Columns.Add("lock_timestamp", GetType(DateTime))
        dt_range_literature.Columns.Add("lock_user_id", GetType(Integer))

        Dim myrow As DataRow
        myrow = dt_range_literature.NewRow

        ' DataRow column lookup ignores case when the name is unique, so "ID" reaches the "id"
        ' column.
        myrow("ID") = Me.ID
        myrow("active") = Me.active
        myrow("range_id") = Me.range_id
        myrow("literature_id") = Me.literature_id
        myrow("display_order") = Me.display_order
        myrow("lock_user_id") = Me.lock_user_id

        ' An unlocked record has an empty lock_timestamp, which IsDate rejects; DBNull is stored
        ' instead of attempting the conversion.
        If IsDate(Me.lock_timestamp) Then
            myrow("lock_timestamp") = Me.lock_timestamp
        Else
            myrow("lock_timestamp") = DBNull.Value
        End If

        dt_range_literature.Rows.Add(myrow)

        audit_dataset.Tables.Add(dt_range_literature)

    End Sub

    ''' <summary>
    ''' Copies the row only when the table has exactly one; with zero or several rows nothing
    ''' changes and earlier values stay, so a fresh object keeps ID 0 as the not-found signal.
    ''' </summary>
    Public Sub populate_object(dt_single_record As DataTable)

        If dt_single_record.Rows.Count = 1 Then

            With dt_single_record.Rows(0)

                ' These columns are assigned without a null check, so the row must hold values for
                ' them.
                Me.ID = .Item("ID")
                Me.active = .Item("active")
                Me.range_id = .Item("range_id")
                Me.literature_id = .Item("literature_id")
                Me.display_order = .Item("display_order")

                ' RECORD LOCKING '
                If IsDBNull(.Item("lock_timestamp")) Then
                    ' A null lock time becomes an empty string, the same value that marks an
                    ' unlocked record.
                    Me.lock_timestamp = String.Empty
                Else
                    Me.lock_timestamp = .Item("lock_timestamp")
                End If

                Me.lock_user_id = .Item("lock_user_id")


                ' The PDF columns may be null; each null becomes an empty string or 0, so the
                ' object never holds DBNull.
                If Not IsDBNull(.Item("lit_pdf_file_date")) Then
                    Me.lit_pdf_file_date = .Item("lit_pdf_file_date")
                Else
                    Me.lit_pdf_file_date = String.Empty
                End If

                If Not IsDBNull(.Item("lit_pdf_file_size")) Then
                    Me.lit_pdf_file_size = .Item("lit_pdf_file_size")
                Else
                    Me.lit_pdf_file_size = 0
                End If

                If Not IsDBNull(.Item("lit_pdf_original_filename")) Then
                    Me.lit_pdf_original_filename = .Item("lit_pdf_original_filename")
                Else
                    Me.lit_pdf_original_filename = String.Empty
                End If

                If Not IsDBNull(.Item("lit_pdf_title")) Then
                    Me.lit_pdf_title = .Item("lit_pdf_title")
                Else
                    Me.lit_pdf_title = String.Empty
                End If

            End With

        End If

    End Sub

    ''' <summary>
    ''' Returns databutler's integer result; get_temp_record_id uses it as the id of a newly created
    ''' record.
    ''' </summary>
    Public Function Save() As Integer

        Return databutler.save_range_literature_item(Me)

    End Function

    ''' <summary>
    ''' Deletes by the current ID, so the object must have been loaded first.
    ''' </summary>
    Public Sub delete()

        databutler.delete_range_literature_item(Me.ID)

    End Sub

    ''' <summary>
    ''' Passes the literature id straight to databutler; this object's fields play no part.
    ''' </summary>
    Public Sub delete_range_literature_items_by_literature_id(target_literature_id As Integer)

        databutler.delete_range_literature_items_by_literature_id(target_literature_id)

    End Sub

    ''' <summary>
    ''' Returns a record id already locked to edit_user_id. If databutler returns exactly one
    ''' expired unused record, that record is reused; otherwise a blank inactive record is created.
    ''' </summary>
    Public Function get_temp_record_id(edit_user_id As Integer) As Integer

        ' INITIALISE '
        Dim return_record_id As Integer = 0

        ' POPULATE OBJECT '
        Dim dt_temp_record As DataTable = databutler.get_expired_unused_range_literature_item_record
        Me.populate_object(dt_temp_record)

        ' TEST FOR POPULATE SUCCESS '
        If Not Me.ID = Nothing Then

            ' SET LOCKS '
            Me.lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            ' Setting the lock before saving claims the recycled record, so it is stored with this
            ' user as holder and its ID is returned.
            Me.lock_user_id = edit_user_id

            ' UPDATE RECORD '
            Me.Save()

            ' PROVIDE NEW RECORD ID '
            return_record_id = Me.ID

        Else

            ' SET ACTIVE '
            Me.active = cSNC_ACTIVE_STATES.inactive
            ' The new record starts with no range, literature item or order, and inactive, so it
            ' holds no real link yet.
            Me.range_id = 0
            Me.literature_id = 0
            Me.display_order = 0

            ' SET LOCKS '
            Me.lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            ' The lock is set before the create, so the new row is stored already held by this
            ' user.
            Me.lock_user_id = edit_user_id

            ' CREATE NEW RECORD '
            return_record_id = databutler.save_range_literature_item(Me)

        End If

        ' RESULT '
        Return return_record_id

    End Function

    ''' <summary>
    ''' Checks whether edit_user_id may edit target_record_id and, if so, writes the caller's
    ''' timestamp as the lock. The return value is three strings: the numeric lock result, then a
    ''' timestamp and a user id. A free record, or one already held by the same user, is locked at
    ''' once. A record held by someone else is taken over only when its lock is older than the
    ''' auto-logout interval.
    ''' </summary>
    Public Function request_edit_record_lock(edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()

        ' INITIALISE RETURN VALUES '
        Dim lock_result As Integer = 0
        Dim return_lock_timestamp As String = String.Empty
        Dim return_lock_user_id As Integer = 0

        ' VERIFY PARAMETERS '
        ' OBJECT POPULATION wil determine if the record is valid '
        Dim dt_target_record As DataTable = databutler.get_range_literature_item_by_id(target_record_id)
        ' Loads the target into this object; if the id matches no single row, ID stays 0 and the
        ' result is not_found.
        Me.populate_object(dt_target_record)


        ' TEST FOR POPULATE SUCCESS '
        If Not Me.ID = Nothing Then

            ' IS THE RECORD LOCKED '

            If Me.lock_user_id = 0 Then

                ' NO LOCK '

                ' SET LOCK '
                Me.lock_timestamp = my_lock_timestamp
                Me.lock_user_id = edit_user_id

                ' UPDATE RECORD '
                Me.Save()

                ' On a free record the returned timestamp and user id stay empty and 0.
                lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                return_lock_timestamp = String.Empty
                return_lock_user_id = 0

            Else

                ' LOCK '

                ' ARE WE EXAMINING OUR OWN LOCK '
                If Not Me.lock_user_id = edit_user_id Then

                    ' PROGRAMMER LOCK OF O/S '

                    ' ARE THE CONDITIONS MET TO FORCE UPDATE '
                    ' SESSION TIMEOUT OF LOCKED USER GREATER THAN APPLICATION AUTO LOGOUT '
                    ' force update permitted if previous lock older than logout time'
                    Dim auto_logout_seconds As Integer = CInt(Current.Application("auto_logout_interval")) * 60
                    ' The Application value is in minutes. Example: an interval of 20 gives 1200
                    ' seconds; a lock set 25 minutes ago differs by 1500 seconds, more than 1200,
                    ' so the lock is taken over. At 15 minutes (900 seconds) the result is locked.
                    If CInt(DateDiff(DateInterval.Second, CType(Me.lock_timestamp, DateTime), Now())) > auto_logout_seconds Then

                        ' CONDITIONS MET '

                        ' SET NEW LOCK '
                        Me.lock_timestamp = my_lock_timestamp
                        Me.lock_user_id = edit_user_id

                        ' UPDATE RECORD '
                        Me.Save()

                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                        return_lock_timestamp = String.Empty
                        return_lock_user_id = 0


                    Else

                        ' CONDITIONS NOT MET '
                        ' ABORT '
                        lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.locked

                    End If

                Else

                    ' SELF LOCK  OF CURRENT USER '
                    ' SHOULD NOT BE HERE '
                    ' UPDATE LOCK '
                    Me.lock_timestamp = my_lock_timestamp
                    ' The same user asking again renews the lock with the new timestamp.
                    Me.lock_user_id = edit_user_id

                    ' UPDATE RECORD '
                    Me.Save()

                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    return_lock_timestamp = String.Empty
                    return_lock_user_id = 0

                End If

                ' POPULATE RETURN LOCK DETAILS '
                return_lock_timestamp = Me.lock_timestamp
                ' In every held-lock branch, the returned details come from the object. After a
                ' takeover or renewal they show the new holder; when the result is locked they
                ' show the other user's lock.
                return_lock_user_id = Me.lock_user_id

            End If


        Else

            ' NO RECORD '
            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            return_lock_timestamp = String.Empty
            return_lock_user_id = 0

        End If

        ' RESULT '
        Return {lock_result.ToString, return_lock_timestamp, return_lock_user_id.ToString}

    End Function


End Class

''' <summary>
''' Typed list of range_literature items over CollectionBase's untyped List.
''' </summary>
Public Class range_literature_collection

    Inherits CollectionBase

    Public Sub Add(NewObj As range_literature)

        List.Add(NewObj)

    End Sub

    ''' <summary>
    ''' Default indexer, so items read as collection(i); Add accepts only range_literature, so the
    ''' cast holds for items added through it.
    ''' </summary>
    Default Public ReadOnly Property range_literature(Index As Integer) As range_literature
        Get
            range_literature = CType(List.Item(Index), range_literature)
        End Get

    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds one range_literature per row with the same null rules as the single-record
    ''' populate_object. Existing items are kept, so each call adds to what the collection already
    ''' holds.
    ''' </summary>
    Public Sub populate_object(dt_all_records As DataTable)

        For Each myrow As DataRow In dt_all_records.Rows

            Dim my_object As New range_literature

            With my_object
                .ID = myrow("ID")
                .active = myrow("active")
                .range_id = myrow("range_id")
                .literature_id = myrow("literature_id")
                .display_order = myrow("display_order")

                If IsDBNull(myrow("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = myrow("lock_timestamp")
                End If

                .lock_user_id = myrow("lock_user_id")

                If Not IsDBNull(myrow("lit_pdf_file_date")) Then
                    .lit_pdf_file_date = myrow("lit_pdf_file_date")
                Else
                    .lit_pdf_file_date = String.Empty
                End If

                If Not IsDBNull(myrow("lit_pdf_file_size")) Then
                    .lit_pdf_file_size = myrow("lit_pdf_file_size")
                Else
                    .lit_pdf_file_size = 0
                End If

                If Not IsDBNull(myrow("lit_pdf_original_filename")) Then
                    .lit_pdf_original_filename = myrow("lit_pdf_original_filename")
                Else
                    .lit_pdf_original_filename = String.Empty
                End If

                If Not IsDBNull(myrow("lit_pdf_title")) Then
                    .lit_pdf_title = myrow("lit_pdf_title")
                Else
                    .lit_pdf_title = String.Empty
                End If

            End With

            Me.Add(my_object)

        Next

    End Sub

    Public Sub get_range_literature_items_by_range_id(range_id As Integer)

        Dim dt_range_literature_items As New DataTable

        dt_range_literature_items = databutler.get_range_literature_items_by_range_id(range_id)

        Me.populate_object(dt_range_literature_items)

    End Sub


    ''' <summary>
    ''' databutler applies the ordering and filters; a readable active column is then added and the
    ''' leading columns rearranged.
    ''' </summary>
    Public Function get_all_index_items_dt(order_string As String, dt_list_filters As DataTable, target_class As Object) As DataTable

        Dim dt_range_literature_items As DataTable = databutler.get_all_index_items_range_literature_items_collection_dt(order_string, dt_list_filters)

        ' COLUMNS '
        dt_range_literature_items.Columns.Add(New DataColumn("readable_range_literature_active", GetType(String)))

        ' POPULATE COLUMNS '
        For Each myrow As DataRow In dt_range_literature_items.Rows
            ' Example: active 1 shows Active; 0 or any other value shows Inactive.
            If myrow("active") = 1 Then
                myrow("readable_range_literature_active") = "Active"
            Else
                myrow("readable_range_literature_active") = "Inactive"
            End If
        Next
        ' ORDER FIELDS '
        Dim c_tools As New class_tools
        ' These names go to class_tools.set_columns_order, and its returned table replaces the
        ' working one.
        Dim column_order_array() As String = {"ID", "active", "readable_range_literature_active", "range_id", "literature_id"}
        dt_range_literature_items = c_tools.set_columns_order(dt_range_literature_items, column_order_array)

        Return dt_range_literature_items

    End Function


End Class
