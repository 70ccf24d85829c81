''' <summary>
''' product_image holds one link row that ties an image_id to a product, collection, range, finish
''' type and finish, and its constructor loads that row through databutler.get_product_image_link.
''' Save, Delete and drop_all_links_by_image_id pass straight through to databutler.
''' product_image_collection builds typed lists of these objects: each loader asks databutler for a
''' DataTable, copies the same seven columns of every row into a new product_image and appends it.
''' No loader clears the list first, so calling two loaders on one instance combines both result
''' sets.
''' </summary>
Public Class product_image

    Private _ID As Integer
    Private _product_id As Integer
    Private _collection_id As Integer
    Private _range_id As Integer
    Private _finish_type_id As Integer
    Private _finish_id As Integer
    Private _image_id As Integer

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property
    Public Property product_id() As Integer
        Get
            Return _product_id
        End Get
        Set(ByVal Value As Integer)
            _product_id = Value
        End Set
    End Property
    Public Property collection_id() As Integer
        Get
            Return _collection_id
        End Get
        Set(ByVal Value As Integer)
            _collection_id = Value
        End Set
    End Property
    Public Property range_id() As Integer
        Get
            Return _range_id
        End Get
        Set(ByVal Value As Integer)
            _range_id = Value
        End Set
    End Property
    Public Property finish_type_id() As Integer
        Get
            Return _finish_type_id
        End Get
        Set(ByVal Value As Integer)
            _finish_type_id = Value
        End Set
    End Property


    Public Property finish_id() As Integer
        Get
            Return _finish_id
        End Get
        Set(ByVal Value As Integer)
            _finish_id = Value
        End Set
    End Property

    Public Property image_id() As Integer
        Get
            Return _image_id
        End Get
        Set(ByVal Value As Integer)
            _image_id = Value
        End Set
    End Property


    Public Sub New()
        ' nothing initialized
    End Sub

    ''' <summary>
    ''' Fields are filled only when exactly one row comes back. For zero or several rows every field
    ''' stays at its Integer default of 0, so an ID of 0 afterwards means no single row matched
    ''' item_id.
    ''' </summary>
    Public Sub New(ByVal item_id As Integer)
        Dim dt_link As DataTable = databutler.get_product_image_link(item_id)

        If dt_link.Rows.Count = 1 Then
            Dim dr As DataRow = dt_link.Rows(0)

            'database values
            Me.ID = dr("ID")
            Me.product_id = dr("product_id")
            Me.image_id = dr("image_id")
            Me.collection_id = dr("collection_id")
            Me.range_id = dr("range_id")
            Me.finish_type_id = dr("finish_type_id")
            Me.finish_id = dr("finish_id")

        End If

    End Sub

    ''' <summary>
    ''' The image_id parameter shadows the image_id property, so the argument is what gets sent, not
    ''' this object's own image_id.
    ''' </summary>
    Public Sub drop_all_links_by_image_id(ByVal image_id As Integer)
        databutler.drop_all_links_by_image_id(image_id)
    End Sub

    Public Sub Save()
        databutler.save_product_image_link(Me)
    End Sub

    ''' <summary>
    ''' Only Me.ID is used, so an object made with the empty constructor and never loaded sends 0.
    ''' </summary>
    Public Sub Delete()
        databutler.delete_product_image_link(Me.ID)
    End Sub
End Class
''' <summary>
''' CollectionBase supplies the underlying List. Add accepts only product_image, and the default
''' indexer casts back with CType, so callers can write coll(i).image_id directly.
''' </summary>
Public Class product_image_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As product_image)
        'Use code in calling function to pass in the variables
        'note that the key does not need to be passed in
        List.Add(NewObj)
    End Sub

    Default Public ReadOnly Property product_image_link(ByVal Index As Integer) As product_image
        Get
            Return CType(List(Index), product_image)
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The same seven-column copy appears here, in the three loaders below and in the single-row
    ''' constructor. A new link column must be added in all five places, or objects from some paths
    ''' will silently keep 0.
    ''' </summary>
    Public Sub get_all_index_items()
        Dim product_image_link_dt As New DataTable
        product_image_link_dt = databutler.get_all_index_items_product_images
        ' Each dr(...) value is implicitly converted to Integer on assignment. A DBNull in any of
        ' the seven columns therefore throws InvalidCastException partway through the loop, after
        ' earlier rows have already been added.
        For Each dr As DataRow In product_image_link_dt.Rows
            Dim my_object As New product_image
            With my_object

                'database values
                .ID = dr("ID")
                .product_id = dr("product_id")
                .image_id = dr("image_id")
                .collection_id = dr("collection_id")
                .range_id = dr("range_id")
                .finish_type_id = dr("finish_type_id")
                .finish_id = dr("finish_id")

            End With

            Me.Add(my_object) 'compile the collection

        Next
    End Sub

    Public Sub get_all_links_by_image_id(ByVal image_id As Integer)
        Dim product_image_link_dt As New DataTable
        product_image_link_dt = databutler.get_all_links_by_image_id(image_id)
        For Each dr As DataRow In product_image_link_dt.Rows
            Dim my_object As New product_image
            With my_object

                'database values
                .ID = dr("ID")
                .product_id = dr("product_id")
                .image_id = dr("image_id")
                .collection_id = dr("collection_id")
                .range_id = dr("range_id")
                .finish_type_id = dr("finish_type_id")
                .finish_id = dr("finish_id")

            End With

            Me.Add(my_object) 'compile the collection

        Next
    End Sub

    Public Sub get_all_links_by_product_id(ByVal product_id As Integer)
        Dim product_image_link_dt As New DataTable
        product_image_link_dt = databutler.get_all_links_by_product_id(product_id)
        For Each dr As DataRow In product_image_link_dt.Rows
            Dim my_object As New product_image
            With my_object

                'database values
                .ID = dr("ID")
                .product_id = dr("product_id")
                .image_id = dr("image_id")
                .collection_id = dr("collection_id")
                .range_id = dr("range_id")
                .finish_type_id = dr("finish_type_id")
                .finish_id = dr("finish_id")

            End With

            Me.Add(my_object) 'compile the collection

        Next
    End Sub

    ''' <summary>
    ''' product_id_csv has no declared type, so it is Object and is handed to databutler unchecked.
    ''' </summary>
    Public Sub get_all_image_links_affected_by_discontinued_product_csv(ByVal product_id_csv)
        Dim product_image_link_dt As New DataTable
        product_image_link_dt = databutler.get_all_image_links_affected_by_discontinued_product_csv(product_id_csv)
        For Each dr As DataRow In product_image_link_dt.Rows
            Dim my_object As New product_image
            With my_object

                'database values
                .ID = dr("ID")
                .product_id = dr("product_id")
                .image_id = dr("image_id")
                .collection_id = dr("collection_id")
                .range_id = dr("range_id")
                .finish_type_id = dr("finish_type_id")
                .finish_id = dr("finish_id")

            End With

            Me.Add(my_object) 'compile the collection

        Next
    End Sub
    ''' <summary>
    ''' Unlike the loaders, this returns the DataTable as is and leaves the collection's items
    ''' untouched.
    ''' </summary>
    Public Function get_unique_image_ids_in_use_by_website_dt() As DataTable
        Dim product_image_link_dt As New DataTable
        product_image_link_dt = databutler.get_unique_image_ids_in_use_by_website_dt
        Return product_image_link_dt
    End Function

    ''' <summary>
    ''' The change is made only in the database. product_image objects already held in this or any
    ''' other collection keep their old collection_id until they are reloaded.
    ''' </summary>
    Public Sub update_product_image_collection_id_by_collection_id_range_id _
    (ByVal original_collection_id As Integer, ByVal new_collection_id As Integer, ByVal target_range_id As Integer)
        databutler.update_product_image_collection_id_by_collection_id_range_id(original_collection_id, new_collection_id, target_range_id)
    End Sub
End Class
