' Holds image library metadata: one image in library_image and a list of images in
' library_image_collection, with every database call handed to databutler. A single image is
' either created empty or built from an ID. In the ID case, the row returned by
' databutler.get_library_image_by_id is copied into the properties by populate_object, and Save
' and Delete pass the object or its ID back to databutler. Each collection loader fetches a
' DataTable from databutler and passes it to the collection's populate_object, which turns every
' row into a new library_image and appends it. Both classes build image_filename from the row ID
' instead of reading it from a column.
Imports Newtonsoft
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
''' <summary>
''' Marked serializable, and every field is an Integer or String, so instances can pass through .NET
''' serialization as they are.
''' </summary>
<Serializable()>
Public Class library_image


#Region " PROPERTIES "


    Private _ID As Integer
    Public Property ID() As Integer
        Get
            ID = _ID
        End Get
        Set(ByVal val As Integer)
            _ID = val
        End Set
    End Property

    Private _original_filename As String
    Public Property original_filename() As String
        Get
            original_filename = _original_filename
        End Get
        Set(ByVal val As String)
            _original_filename = val
        End Set
    End Property


    Private _original_file_date As String
    Public Property original_file_date() As String
        Get
            original_file_date = _original_file_date
        End Get
        Set(ByVal val As String)
            _original_file_date = val
        End Set
    End Property


    Private _resolution As String
    Public Property resolution() As String
        Get
            resolution = _resolution
        End Get
        Set(ByVal val As String)
            _resolution = val
        End Set
    End Property

    Private _photographer As String
    Public Property photographer() As String
        Get
            photographer = _photographer
        End Get
        Set(ByVal val As String)
            _photographer = val
        End Set
    End Property

    Private _shoot_date As String
    Public Property shoot_date() As String
        Get
            shoot_date = _shoot_date
        End Get
        Set(ByVal val As String)
            _shoot_date = val
        End Set
    End Property

    Private _retouched As Integer
    Public Property retouched() As Integer
        Get
            retouched = _retouched
        End Get
        Set(ByVal val As Integer)
            _retouched = val
        End Set
    End Property

    Private _description As String
    Public Property description() As String
        Get
            description = _description
        End Get
        Set(ByVal val As String)
            _description = val
        End Set
    End Property


    Private _sydavia_premium As Integer
    Public Property sydavia_premium() As Integer
        Get
            sydavia_premium = _sydavia_premium
        End Get
        Set(ByVal val As Integer)
            _sydavia_premium = val
        End Set
    End Property

    Private _real_kitchen As Integer
    Public Property real_kitchen() As Integer
        Get
            real_kitchen = _real_kitchen
        End Get
        Set(ByVal val As Integer)
            _real_kitchen = val
        End Set
    End Property

    Private _seasonal_content As Integer
    Public Property seasonal_content() As Integer
        Get
            seasonal_content = _seasonal_content
        End Get
        Set(ByVal val As Integer)
            _seasonal_content = val
        End Set
    End Property

    Private _publish As Integer
    Public Property publish() As Integer
        Get
            publish = _publish
        End Get
        Set(ByVal val As Integer)
            _publish = val
        End Set
    End Property

    Private _discontinued_date As String
    Public Property discontinued_date() As String
        Get
            discontinued_date = _discontinued_date
        End Get
        Set(ByVal val As String)
            _discontinued_date = val
        End Set
    End Property


    Private _availability_date As String
    Public Property availability_date() As String
        Get
            availability_date = _availability_date
        End Get
        Set(ByVal val As String)
            _availability_date = val
        End Set
    End Property


    ''' <summary>
    ''' Protected and not read from any column; populate_object always sets it from the record ID.
    ''' </summary>
    Protected _image_filename As String
    Public Property image_filename() As String
        Get
            image_filename = _image_filename
        End Get
        Set(ByVal val As String)
            _image_filename = val
        End Set
    End Property

#End Region


#Region " CONSTRUCTORS "

    Sub New()

    End Sub

    ''' <summary>
    ''' If databutler returns no row or more than one, populate_object copies nothing, so every
    ''' property keeps its default and ID stays 0.
    ''' </summary>
    Sub New(ByVal image_id As Integer)

        'Create a library image object and populate with only the image of the selected ID
        Dim dt_single_record As DataTable

        'bind data to our single record so we can work with it
        dt_single_record = databutler.get_library_image_by_id(image_id)

        'Populate current object with data table
        populate_object(dt_single_record)

    End Sub

#End Region

#Region " CLASS DB ACTIONS (CRUD) "
    ''' <summary>
    ''' Populates the class properties with the first row of the table 
    ''' </summary>
    ''' <param name="dt_single_record">The datatable containing a single record</param>
    ''' <remarks></remarks>
    Public Sub populate_object(ByVal dt_single_record As DataTable)

        'Get the first row of datatable data
        If (dt_single_record.Rows.Count = 1) Then
            ' Every column is converted with CType directly, so the row must hold a non-null value
            ' in each one; a DBNull in any of them raises InvalidCastException rather than giving
            ' an empty string.
            Dim dr_single_record As DataRow = dt_single_record.Rows(0)

            'Copy data from database into current instance
            ID = CType(dr_single_record("ID"), Integer)
            original_filename = CType(dr_single_record("original_filename"), String)
            original_file_date = CType(dr_single_record("original_file_date"), String)
            resolution = CType(dr_single_record("resolution"), String)
            photographer = CType(dr_single_record("photographer"), String)
            shoot_date = CType(dr_single_record("shoot_date"), String)
            retouched = CType(dr_single_record("retouched"), Integer)
            description = CType(dr_single_record("description"), String)
            sydavia_premium = CType(dr_single_record("sydavia_premium"), Integer)
            real_kitchen = CType(dr_single_record("real_kitchen"), Integer)
            seasonal_content = CType(dr_single_record("seasonal_content"), Integer)
            publish = CType(dr_single_record("publish"), Integer)
            discontinued_date = CType(dr_single_record("discontinued_date"), String)
            availability_date = CType(dr_single_record("availability_date"), String)
            ' The lowercase "id" resolves to the ID column because DataTable column lookup falls
            ' back to a case-insensitive match. The & turns the value into text first, so ID 42
            ' gives "42.jpg".
            image_filename = CType(dr_single_record("id") & ".jpg", String)

        End If

    End Sub

    ''' <summary>
    ''' Saves the current photo to the DB
    ''' </summary>
    ''' <returns>The record ID of the record</returns>
    ''' <remarks></remarks>
    Public Function Save() As Integer
        ' The returned ID is whatever databutler.save_library_image reports for this object, so
        ' callers read it from here rather than from ID.
        Return databutler.save_library_image(Me)
    End Function

    ''' <summary>
    ''' Deletes the current record 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Delete()
        ' Only the ID is passed, so the delete acts on whatever ID the object holds; an object
        ' that was never loaded carries 0.
        databutler.delete_library_image(Me.ID)
    End Sub


#End Region

End Class

''' <summary>
''' CollectionBase is serializable and so are the library_image items, so a whole list can be
''' serialized with its contents.
''' </summary>
<Serializable()>
Public Class library_image_collection
    Inherits System.Collections.CollectionBase


#Region "Collection Methods"

    Public Sub Add(ByVal NewObj As library_image)
        List.Add(NewObj)
    End Sub
    ''' <summary>
    ''' Casts the item back from CollectionBase's untyped inner list. An index outside 0 to Count -
    ''' 1 raises ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property IL_image(ByVal Index As Integer) As library_image
        Get
            Return CType(List(Index), library_image)
        End Get
    End Property

#End Region

#Region "Constructor"

    Sub New()

    End Sub

#End Region

#Region "Class Methods"

    ''' <summary>
    ''' Appends without clearing the list, so running two loaders on one collection keeps both
    ''' result sets. Each row must have the same columns and non-null values that
    ''' library_image.populate_object needs. A table with no rows adds nothing.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)

        Dim dr_single_record As DataRow

        'Loop through every row in the image data being passed into this module
        For Each dr_single_record In dt_all_records.Rows

            Dim image_for_collection As New library_image

            With image_for_collection ' Populates the current instance of the image with data from database record
                .ID = CType(dr_single_record("ID"), Integer)
                .original_filename = CType(dr_single_record("original_filename"), String)
                .original_file_date = CType(dr_single_record("original_file_date"), String)
                .resolution = CType(dr_single_record("resolution"), String)
                .photographer = CType(dr_single_record("photographer"), String)
                .shoot_date = CType(dr_single_record("shoot_date"), String)
                .retouched = CType(dr_single_record("retouched"), Integer)
                .description = CType(dr_single_record("description"), String)
                .sydavia_premium = CType(dr_single_record("sydavia_premium"), Integer)
                .real_kitchen = CType(dr_single_record("real_kitchen"), Integer)
                .seasonal_content = CType(dr_single_record("seasonal_content"), Integer)
                .publish = CType(dr_single_record("publish"), Integer)
                .discontinued_date = CType(dr_single_record("discontinued_date"), String)
                .availability_date = CType(dr_single_record("availability_date"), String)
                ' Same derivation as the single-record load, so ID 7 becomes "7.jpg".
                .image_filename = CType(dr_single_record("id") & ".jpg", String)
            End With

            'Add the new instance of the object to the collection
            Add(image_for_collection)

        Next
    End Sub

    ''' <summary>
    ''' Whatever rows databutler's index query returns are added after any items the collection
    ''' already holds.
    ''' </summary>
    Public Sub get_all_index_items()

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_library_image_collection()
        populate_object(dt_all_records)

    End Sub

    Public Sub get_library_images_by_range(ByVal range_id As Integer)
        Dim dt_all_records As New DataTable

        ' For range 0 the table stays a fresh DataTable with no columns or rows, and databutler is
        ' never called. Both populate_object calls therefore add nothing, and the collection keeps
        ' only what it already had.
        If range_id = 0 Then 'No range ID passed so populate with data with no records
            populate_object(dt_all_records) 'get empty table back
        Else
            dt_all_records = databutler.get_library_images_by_range(range_id) 'Get all records assigned to that range
        End If
        ' For a nonzero range this is the only call that loads the fetched rows.
        populate_object(dt_all_records)
    End Sub

    Public Sub get_library_images_by_range_csv(ByVal range_id_csv As String)

        Dim dt_all_records As New DataTable

        ' Because of Trim, a whitespace-only string such as "  " also skips the database.
        ' range_id_csv must not be Nothing, or Trim throws NullReferenceException.
        If range_id_csv.Trim.Length = 0 Then 'No range ID's passed so populate with data with no records
            populate_object(dt_all_records) 'get empty table back
        Else
            dt_all_records = databutler.get_library_images_by_range_csv(range_id_csv) 'Get all records assigned to that range
        End If
        populate_object(dt_all_records)

    End Sub

    ''' <summary>
    ''' Unlike the range CSV loader, this passes the CSV straight to databutler without checking it
    ''' for blanks.
    ''' </summary>
    Public Sub get_product_images_by_image_id_csv(ByVal image_id_csv As String)

        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_library_images_by_image_id_csv(image_id_csv) 'Get all records where imageid is found in csv list
        populate_object(dt_all_records)

    End Sub

    Public Sub get_library_image_matches_with_pending_image(ByVal pending_image_file_name As String, ByVal pending_image_file_resolution As String)

        Dim dt_all_records As New DataTable
        ' The matching rules live inside databutler; this method only appends whatever rows come
        ' back.
        dt_all_records = databutler.get_library_image_matches_with_pending_image(pending_image_file_name, pending_image_file_resolution) 'Get all records found to have a match based on filename and date

        populate_object(dt_all_records)

    End Sub

#End Region


End Class
