' Represents one row that links a product to an image, together with its collection, range, finish
' type and finish ids. The ID constructor loads that row through databutler. Save, Delete and
' drop_all_redundant_product_images_by_image_id all pass their work to databutler, so this class
' itself holds no database code.
Imports MySql.Data.MySqlClient
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

Public Class redundant_product_image

    Protected _ID As Integer
    Protected _redundant_status As Integer
    ''' <summary>
    ''' Kept as a string; it is String.Empty when the loaded column is null.
    ''' </summary>
    Protected _redundant_timestamp As String
    Protected _product_id As Integer
    Protected _image_id As Integer
    Protected _collection_id As Integer
    Protected _range_id As Integer
    Protected _finish_type_id As Integer
    Protected _finish_id As Integer

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Public Property redundant_status() As Integer
        Get
            Return _redundant_status
        End Get
        Set(value As Integer)
            _redundant_status = value
        End Set
    End Property
    Public Property redundant_timestamp() As String
        Get
            Return _redundant_timestamp
        End Get
        Set(value As String)
            _redundant_timestamp = value
        End Set
    End Property
    Public Property product_id() As Integer
        Get
            Return _product_id
        End Get
        Set(value As Integer)
            _product_id = value
        End Set
    End Property
    Public Property image_id() As Integer
        Get
            Return _image_id
        End Get
        Set(value As Integer)
            _image_id = value
        End Set
    End Property
    Public Property collection_id() As Integer
        Get
            Return _collection_id
        End Get
        Set(value As Integer)
            _collection_id = value
        End Set
    End Property
    Public Property range_id() As Integer
        Get
            Return _range_id
        End Get
        Set(value As Integer)
            _range_id = value
        End Set
    End Property
    Public Property finish_type_id() As Integer
        Get
            Return _finish_type_id
        End Get
        Set(value As Integer)
            _finish_type_id = value
        End Set
    End Property
    Public Property finish_id() As Integer
        Get
            Return _finish_id
        End Get
        Set(value As Integer)
            _finish_id = value
        End Set
    End Property

    Public Sub New()
        'This is the class constructor
    End Sub
    ''' <summary>
    ''' Fields are filled only when databutler returns exactly one row. For zero or several rows,
    ''' the object keeps its defaults, ID 0 and a Nothing timestamp, so ID = 0 marks a record that
    ''' was not loaded.
    ''' </summary>
    Public Sub New(ByVal item_id As Integer)
        'Override the constructor to allow for an redundant_product_image to be created based on an ID
        Dim dt_single_record As DataTable = databutler.get_redundant_product_image(item_id)
        If dt_single_record.Rows.Count = 1 Then
            Dim dr_single_record As DataRow = dt_single_record.Rows(0)
            Me.ID = dr_single_record("ID")
            Me.redundant_status = dr_single_record("redundant_status")
            ' A null timestamp becomes String.Empty; the other columns are assigned directly, so
            ' they must not be null.
            If IsDBNull(dr_single_record("redundant_timestamp")) Then
                Me.redundant_timestamp = String.Empty
            Else
                Me.redundant_timestamp = dr_single_record("redundant_timestamp")
            End If
            Me.product_id = dr_single_record("product_id")
            Me.image_id = dr_single_record("image_id")
            Me.collection_id = dr_single_record("collection_id")
            Me.range_id = dr_single_record("range_id")
            Me.finish_type_id = dr_single_record("finish_type_id")
            Me.finish_id = dr_single_record("finish_id")
        End If
    End Sub

    ''' <summary>
    ''' Uses only the image_id argument and none of this object's fields, passing that argument
    ''' straight to databutler.
    ''' </summary>
    Public Sub drop_all_redundant_product_images_by_image_id(ByVal image_id As Integer)
        databutler.drop_all_redundant_product_images_by_image_id(image_id)
    End Sub

    ''' <summary>
    ''' databutler receives the whole object. Unlike the family coll Save, this method returns no
    ''' result, so an id for a newly saved row is not read back here.
    ''' </summary>
    Public Sub Save()
        'Don't bother saving log in status

        databutler.save_redundant_product_image(Me)

    End Sub
    ''' <summary>
    ''' Deletes by ID alone; on an object that was never loaded, ID is 0.
    ''' </summary>
    Public Sub Delete()
        databutler.delete_redundant_product_image(Me.ID)
    End Sub

End Class
