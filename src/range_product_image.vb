' Represents one product image tied to a range, read and written through databutler. It holds a
' file name, name, search_image value and display order. populate_object fills the fields from a
' single-row DataTable that also carries joined collection and range names; Save and delete send
' the object or its ID back. A range's search image owner can be loaded into the object, or
' databutler asked to reset it for a range. Editing uses lock_user_id and lock_timestamp:
' get_temp_record_id issues a locked blank or recycled record, and request_edit_record_lock
' grants, renews or refuses an edit lock.
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.HttpServerUtility
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class range_product_image

    ''' <summary>
    ''' Database key; 0 means nothing has been loaded, which the lock and temp-record methods test
    ''' for.
    ''' </summary>
    Protected _ID As Integer
    Protected _active As Integer
    Protected _range_id As Integer
    Protected _image_filename As String
    Protected _name As String
    ''' <summary>
    ''' Integer value saved with the record; get_temp_record_id starts it at 0 on a created record.
    ''' </summary>
    Protected _search_image As Integer
    Protected _display_order As Integer
    Protected _audit_dataset As DataSet

    ''' <summary>
    ''' Filled from joined columns in populate_object; neither is written to the audit snapshot.
    ''' </summary>
    Protected _collection_name As String
    Protected _range_name As String

    Protected _readable_range_image_active As String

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


    Public Property image_filename() As String
        Get

            Return _image_filename

        End Get

        Set(ByVal value As String)

            _image_filename = value

        End Set
    End Property

    Public Property name() As String
        Get

            Return _name

        End Get

        Set(ByVal value As String)

            _name = value

        End Set
    End Property

    Public Property search_image() As Integer
        Get

            Return _search_image

        End Get

        Set(ByVal value As Integer)

            _search_image = value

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

    ' COLLECTION = TABLE '
    Public Property collection_name() As String
        Get

            Return _collection_name

        End Get

        Set(ByVal value As String)

            _collection_name = value

        End Set
    End Property

    ' RANGE DESCRIPTION '
    Public Property range_name() As String
        Get

            Return _range_name

        End Get

        Set(ByVal value As String)

            _range_name = value

        End Set
    End Property

    Public Property readable_range_image_active() As String
        Get

            Return _readable_range_image_active

        End Get

        Set(ByVal value As String)

            _readable_range_image_active = value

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


    Public ReadOnly Property edit_control() As String
        Get

            Return "admin_range_product_image_form.ascx"

        End Get

    End Property

    Private _list_title As String
    Public Property list_title() As String
        Get
            Return _list_title
        End Get
        Set(value As String)
            _list_title = "Product Images"
        End Set
    End Property

    ' RECORD LOCKING
    Private _lock_timestamp As String
    ''' <summary>
    ''' Empty string when unlocked, otherwise a date string read by IsDate and by the DateTime
    ''' conversion in request_edit_record_lock.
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
    ''' 0 means no user holds the lock.
    ''' </summary>
    Public Property lock_user_id() As Integer
        Get
            Return _lock_user_id
        End Get
        Set(value As Integer)
            _lock_user_id = value
        End Set
    End Property

    Public Sub New()
        ' Constructs New instance of class
        _list_title = "Product Images"
    End Sub
    ''' <summary>
    ''' Loads the image at once; with audit_mode true the snapshot captures the stored state as just
    ''' read.
    ''' </summary>
    Public Sub New(range_product_image_id As Integer, Optional audit_mode As Boolean = False)
        ' Constructs New instance of class
        _list_title = "Product Images"
        Dim dt_single_record As DataTable = databutler.get_range_product_image_by_id(range_product_image_id)
        populate_object(dt_single_record)

        If audit_mode = True Then
            refresh_audit_dataset()
        End If

    End Sub

    ''' <summary>
    ''' Fills this object only when databutler returns exactly one row; otherwise fields keep their
    ''' previous values, so check ID afterwards.
    ''' </summary>
    Public Sub get_range_product_image_search_image_owner(range_id As Integer)

        Dim dt_range_product_image As DataTable = databutler.get_range_product_image_search_image_owner(range_id)
        Me.populate_object(dt_range_product_image)

    End Sub

    ''' <summary>
    ''' Passes the range id to databutler; this object's fields are not touched, so reload it if
    ''' they matter.
    ''' </summary>
    Public Sub reset_range_product_image_search_image_owner(range_id As Integer)

        databutler.reset_range_product_image_search_image_owner(range_id)

    End Sub


    ''' <summary>
    ''' Replaces audit_dataset with a one-row table of the image's own columns and lock fields.
    ''' </summary>
    Public Sub refresh_audit_dataset()
        ' CREATE AUDIT DATASET '
        audit_dataset = New DataSet("Range Door")

        Dim dt_range_product_images As New DataTable("range_product_images")
        dt_range_product_images.Columns.Add("id", GetType(Integer))
        dt_range_product_images.Columns.Add("active", GetType(Integer))
        dt_range_product_images.Columns.Add("range_id", GetType(Integer))
        dt_range_product_images.Columns.Add("image_filename", GetType(String))
        dt_range_product_images.Columns.Add("name", GetType(String))
        dt_range_product_images.Columns.Add("search_image", GetType(Integer))
        dt_range_product_images.Columns.Add("display_order", GetType(Integer))
        dt_range_product_images.Columns.Add("lock_timestamp", GetType(DateTime))
        dt_range_product_images.Columns.Add("lock_user_id", GetType(Integer))


        Dim myrow As DataRow
        myrow = dt_range_product_images.NewRow

        myrow("ID") = Me.ID
        myrow("active") = Me.active
        myrow("range_id") = Me.range_id
        myrow("image_filename") = Me.image_filename
        myrow("name") = Me.name
        myrow("search_image") = Me.search_image
        myrow("display_order") = Me.display_order
        myrow("lock_user_id") = Me.lock_user_id

        ' An empty lock_timestamp fails IsDate and is stored as DBNull, since the column is typed
        ' DateTime.
        If IsDate(Me.lock_timestamp) Then
            myrow("lock_timestamp") = Me.lock_timestamp
        Else
            myrow("lock_timestamp") = DBNull.Value
        End If

        dt_range_product_images.Rows.Add(myrow)

        audit_dataset.Tables.Add(dt_range_product_images)

    End Sub

    ''' <summary>
    ''' Copies the row only when the table has exactly one; otherwise earlier values stay, so a
    ''' fresh object keeps ID 0 as the not-found signal.
    ''' </summary>
    Public Sub populate_object(dt_single_record As DataTable)

        If dt_single_record.Rows.Count = 1 Then

            With dt_single_record.Rows(0)

                ' No null checks here, so these columns, including image_filename and name, must
                ' hold values.
                Me.ID = .Item("ID")
                Me.active = .Item("active")
                Me.range_id = .Item("range_id")
                Me.image_filename = .Item("image_filename")
                Me.name = .Item("name")
                Me.search_image = .Item("search_image")
                Me.display_order = .Item("display_order")

                ' RECORD LOCKING '
                If IsDBNull(.Item("lock_timestamp")) Then
                    Me.lock_timestamp = String.Empty
                Else
                    Me.lock_timestamp = .Item("lock_timestamp")
                End If

                Me.lock_user_id = .Item("lock_user_id")


                ' POPULATE OPC SPECIFIC OBJECT - DOUBLE DEPTH JOINS '
                If Not IsDBNull(.Item("collection_name")) Then
                    ' Names from the joins may be null; each null becomes an empty string.
                    Me.collection_name = .Item("collection_name")
                Else
                    Me.collection_name = String.Empty
                End If

                If Not IsDBNull(.Item("range_name")) Then
                    Me.range_name = .Item("range_name")
                Else
                    Me.range_name = String.Empty
                End If

            End With

        End If

    End Sub

    ''' <summary>
    ''' Returns databutler's integer result, which get_temp_record_id uses as the id of a created
    ''' record.
    ''' </summary>
    Public Function Save() As Integer

        Return databutler.save_range_product_image(Me)

    End Function

    Public Sub delete()

        databutler.delete_range_product_image(Me.ID)

    End Sub

    ''' <summary>
    ''' Returns a record id locked to edit_user_id. If databutler yields exactly one expired unused
    ''' record it is reused; otherwise a new inactive record is created.
    ''' </summary>
    Public Function get_temp_record_id(edit_user_id As Integer) As Integer

        ' INITIALISE '
        Dim return_record_id As Integer = 0

        ' POPULATE OBJECT '
        Dim dt_temp_record As DataTable = databutler.get_expired_unused_range_product_image_record
        Me.populate_object(dt_temp_record)

        ' TEST FOR POPULATE SUCCESS '
        If Not Me.ID = Nothing Then

            ' SET LOCKS '
            Me.lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            ' Locking before the save claims the recycled record for this user.
            Me.lock_user_id = edit_user_id

            ' UPDATE RECORD '
            Me.Save()

            ' PROVIDE NEW RECORD ID '
            return_record_id = Me.ID

        Else

            ' SET ACTIVE '
            Me.active = cSNC_ACTIVE_STATES.inactive

            ' A created record starts inactive with range 0, an empty name, search_image 0 and
            ' order 0.
            Me.range_id = 0
            Me.image_filename = 0
            Me.name = ""
            Me.search_image = 0
            Me.display_order = 0

            ' SET LOCKS '
            Me.lock_timestamp = Now().ToString("yyyy-MM-dd HH:mm:ss")
            ' The lock is set before the create, so the row is stored already held by this user.
            Me.lock_user_id = edit_user_id

            ' CREATE NEW RECORD '
            return_record_id = databutler.save_range_product_image(Me)

        End If

        ' RESULT '
        Return return_record_id

    End Function

    ''' <summary>
    ''' Returns the numeric result, timestamp and user id as strings. A free record or the caller's
    ''' own lock is granted at once; another user's lock is taken over only once it is older than
    ''' the auto-logout interval.
    ''' </summary>
    Public Function request_edit_record_lock(edit_user_id As Integer, target_record_id As Integer, my_lock_timestamp As String) As String()

        ' INITIALISE RETURN VALUES '
        Dim lock_result As Integer = 0
        Dim return_lock_timestamp As String = String.Empty
        Dim return_lock_user_id As Integer = 0

        ' VERIFY PARAMETERS '
        ' OBJECT POPULATION wil determine if the record is valid '
        Dim dt_target_record As DataTable = databutler.get_range_product_image_by_id(target_record_id)
        ' If target_record_id matches no single row, ID stays 0 and the result is not_found.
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
                    ' Example: an interval of 30 minutes gives 1800 seconds; a lock 40 minutes old
                    ' (2400 seconds) is taken over, while one 10 minutes old (600 seconds) returns
                    ' locked.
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
                    Me.lock_user_id = edit_user_id

                    ' UPDATE RECORD '
                    Me.Save()

                    lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.success
                    return_lock_timestamp = String.Empty
                    return_lock_user_id = 0

                End If

                ' POPULATE RETURN LOCK DETAILS '
                return_lock_timestamp = Me.lock_timestamp
                ' After a takeover or renewal these show the new holder; when the result is locked
                ' they show the other user's lock.
                return_lock_user_id = Me.lock_user_id

            End If


        Else

            ' NO RECORD '
            lock_result = cREQUEST_EDIT_RECORD_LOCK_RESULT.not_found
            ' A missing record returns an empty timestamp and user id 0.
            return_lock_timestamp = String.Empty
            return_lock_user_id = 0

        End If

        ' RESULT '
        Return {lock_result.ToString, return_lock_timestamp, return_lock_user_id.ToString}

    End Function

End Class
