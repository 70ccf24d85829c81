' Holds one library image record that has been marked redundant, copying one database row field by
' field into its properties. An instance is filled in one of two ways: by the constructor that
' takes an image ID, which fetches a table through databutler and hands it to populate_object, or
' by a caller passing its own single-row table to populate_object. Save, Delete and the
' processed-status update all send work back through databutler keyed by ID, so the record must be
' loaded before those calls. The Serializable attribute lets whole instances go through .NET
' serialization.
Option Explicit On
<Serializable()> Public Class redundant_library_image

#Region "Props"

    '-----------------------------------------------------------------------------------------------------------------------------------
    'Props
    '-----------------------------------------------------------------------------------------------------------------------------------

    Private _ID As Integer
    ''' <summary>
    ''' Primary key used by Delete and the processed-status update; it stays 0 on an instance whose
    ''' load found no single matching row.
    ''' </summary>
    Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Private _redundant_status As Integer
    ''' <summary>
    ''' Status code that get_redundant_status_name can turn into text: 1, 2 and 3 have names, and
    ''' any other value reads as Unknown.
    ''' </summary>
    Property redundant_status() As Integer
        Get
            Return _redundant_status
        End Get
        Set(ByVal value As Integer)
            _redundant_status = value
        End Set
    End Property

    Private _redundant_image_file_processed As Integer
    ''' <summary>
    ''' Integer read from the redundant_image_file_processed column; the database copy is changed by
    ''' update_redunant_image_file_processed_status, which leaves this property untouched.
    ''' </summary>
    Property redundant_image_file_processed() As Integer
        Get
            Return _redundant_image_file_processed
        End Get
        Set(ByVal value As Integer)
            _redundant_image_file_processed = value
        End Set
    End Property

    Private _redundant_timestamp As String
    ''' <summary>
    ''' Kept as text; a null database value is loaded as an empty string rather than Nothing.
    ''' </summary>
    Property redundant_timestamp() As String
        Get
            Return _redundant_timestamp
        End Get
        Set(ByVal value As String)
            _redundant_timestamp = value
        End Set
    End Property

    Private _original_filename As String
    Property original_filename() As String
        Get
            Return _original_filename
        End Get
        Set(ByVal value As String)
            _original_filename = value
        End Set
    End Property

    Private _original_file_date As String
    Property original_file_date() As String
        Get
            Return _original_file_date
        End Get
        Set(ByVal value As String)
            _original_file_date = value
        End Set
    End Property

    Private _resolution As String
    Property resolution() As String
        Get
            Return _resolution
        End Get
        Set(ByVal value As String)
            _resolution = value
        End Set
    End Property

    Private _photographer As String
    Property photographer() As String
        Get
            Return _photographer
        End Get
        Set(ByVal value As String)
            _photographer = value
        End Set
    End Property

    Private _shoot_date As String
    Property shoot_date() As String
        Get
            Return _shoot_date
        End Get
        Set(ByVal value As String)
            _shoot_date = value
        End Set
    End Property

    Private _retouched As Integer
    Property retouched() As Integer
        Get
            Return _retouched
        End Get
        Set(ByVal value As Integer)
            _retouched = value
        End Set
    End Property

    Private _description As String
    Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Private _sydavia_premium As Integer
    Property sydavia_premium() As Integer
        Get
            Return _sydavia_premium
        End Get
        Set(ByVal value As Integer)
            _sydavia_premium = value
        End Set
    End Property

    Private _real_kitchen As Integer
    Property real_kitchen() As Integer
        Get
            Return _real_kitchen
        End Get
        Set(ByVal value As Integer)
            _real_kitchen = value
        End Set
    End Property

    Private _seasonal_content As Integer
    Property seasonal_content() As Integer
        Get
            Return _seasonal_content
        End Get
        Set(ByVal value As Integer)
            _seasonal_content = value
        End Set
    End Property

    Private _publish As Integer
    Property publish() As Integer
        Get
            Return _publish
        End Get
        Set(ByVal value As Integer)
            _publish = value
        End Set
    End Property

    Private _discontinued_date As String
    Property discontinued_date() As String
        Get
            Return _discontinued_date
        End Get
        Set(ByVal value As String)
            _discontinued_date = value
        End Set
    End Property

    Private _availability_date As String
    Property availability_date() As String
        Get
            Return _availability_date
        End Get
        Set(ByVal value As String)
            _availability_date = value
        End Set
    End Property

    Private _successor_image_id As Nullable(Of Integer)
    ''' <summary>
    ''' Nullable so that an image with no successor holds no value at all, which stays distinct from
    ''' every stored integer, 0 included.
    ''' </summary>
    Property successor_image_id() As Nullable(Of Integer)
        Get
            Return _successor_image_id
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _successor_image_id = value
        End Set
    End Property

    Private _redundant_notes As String
    Property redundant_notes() As String
        Get
            Return _redundant_notes
        End Get
        Set(ByVal value As String)
            _redundant_notes = value
        End Set
    End Property

' supporting property for stored image file url
    Protected _image_filename As String
    ''' <summary>
    ''' Not read from its own column: populate_object derives it from the row's id followed by .jpg.
    ''' </summary>
    Property image_filename() As String
        Get
            Return _image_filename
        End Get
        Set(ByVal value As String)
            _image_filename = value
        End Set
    End Property
#End Region

#Region "Methods"

    '-----------------------------------------------------------------------------------------------------------------------------------
    'Public Sub New()
    '-----------------------------------------------------------------------------------------------------------------------------------
    Public Sub New()

    End Sub

    '-----------------------------------------------------------------------------------------------------------------------------------
    'Public Sub New(ByVal image_id As Integer)
    '-----------------------------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal image_id As Integer)

        ' If the lookup yields no row or several rows, populate_object assigns nothing and the
        ' instance keeps its defaults, so callers can test ID for 0.
        Dim dt As DataTable = databutler.get_redundant_library_image_by_id(image_id)
        populate_object(dt)

    End Sub

    '-----------------------------------------------------------------------------------------------------------------------------------
    'Public Sub populate_object(ByVal dt_single_record As DataTable)
    '-----------------------------------------------------------------------------------------------------------------------------------
    Public Sub populate_object(ByVal dt_single_record As DataTable)
        ' Exactly one row is required; an empty or multi-row table leaves every property as it
        ' was, without raising.
        If dt_single_record.Rows.Count = 1 Then

            Dim row As DataRow
            row = dt_single_record.Rows(0)

            ' Columns read with a bare CInt or CStr must be non-null, because converting DBNull
            ' this way raises InvalidCastException; only the timestamp, successor and notes
            ' columns are checked first.
            ID = CInt(row("ID"))
            redundant_status = CInt(row("redundant_status"))
            redundant_image_file_processed = CInt(row("redundant_image_file_processed"))
            ' A null timestamp is stored as an empty string, so this String property is never
            ' Nothing after a successful load.
            If IsDBNull(row("redundant_timestamp")) Then
                redundant_timestamp = String.Empty
            Else
                redundant_timestamp = CStr(row("redundant_timestamp"))
            End If
            original_filename = CStr(row("original_filename"))
            original_file_date = CStr(row("original_file_date"))
            resolution = CStr(row("resolution"))
            photographer = CStr(row("photographer"))
            shoot_date = CStr(row("shoot_date"))
            retouched = CInt(row("retouched"))
            description = CStr(row("description"))
            sydavia_premium = CInt(row("sydavia_premium"))
            real_kitchen = CInt(row("real_kitchen"))
            seasonal_content = CInt(row("seasonal_content"))
            publish = CInt(row("publish"))
            discontinued_date = CStr(row("discontinued_date"))
            availability_date = CStr(row("availability_date"))
            ' The & operator turns the id into text before adding the extension, so an id of 42
            ' gives 42.jpg. DataRow lookup by column name falls back to ignoring case, so id and
            ' ID reach the same column.
            image_filename = CStr(row("id") & ".jpg")

            If IsDBNull(row("successor_image_id")) Then
                ' Assigning Nothing leaves the Nullable empty, so HasValue is False for images
                ' without a successor.
                successor_image_id = Nothing
            Else
                ' CType unboxes the stored integer into a Nullable that holds a value.
                successor_image_id = CType(row("successor_image_id"), Nullable(Of Integer))
            End If

            If IsDBNull(row("redundant_notes")) Then
                redundant_notes = String.Empty
            Else
                redundant_notes = CStr(row("redundant_notes"))
            End If

        End If
    End Sub

    '-----------------------------------------------------------------------------------------------------------------------------------
    'Public Function Save()
    '-----------------------------------------------------------------------------------------------------------------------------------
    Public Function Save() As Integer
        ' Passes the whole instance to databutler and returns the integer it reports; the meaning
        ' of that number is decided there.
        Return databutler.save_redundant_library_image(Me)
    End Function

    '-----------------------------------------------------------------------------------------------------------------------------------
    'Public Sub Delete()
    '-----------------------------------------------------------------------------------------------------------------------------------
    Public Sub Delete()
        ' Only ID is sent, so no other field affects the delete, and the instance stays populated
        ' afterwards.
        databutler.delete_redundant_library_image(ID)
    End Sub

    '-----------------------------------------------------------------------------------------------------------------------------------
    'Public Sub update_redunant_image_file_processed_status(ByVal new_status As Integer)
    '-----------------------------------------------------------------------------------------------------------------------------------
    Public Sub update_redunant_image_file_processed_status(ByVal new_status As Integer)
        ' Writes the new status for this ID straight to the database; the
        ' redundant_image_file_processed property on this instance is not changed.
        databutler.update_redunant_image_file_processed_status(ID, new_status)
    End Sub

    '-----------------------------------------------------------------------------------------------------------------------------------
    'Public Function get_redundant_status_name(ByVal target_redundant_status As Integer) As String
    '-----------------------------------------------------------------------------------------------------------------------------------
    Public Function get_redundant_status_name(ByVal target_redundant_status As Integer) As String

        ' The name comes from the argument, not from this instance's redundant_status, so callers
        ' pass the code they want translated: 2 returns Discontinued, while 0 or 4 return Unknown.
        Dim p_return As String = "Unknown"

        Select Case target_redundant_status
            Case 1
                p_return = "Deleted"
            Case 2
                p_return = "Discontinued"
            Case 3
                p_return = "Replaced"
        End Select

        Return p_return

    End Function

#End Region

End Class
