''' <summary>
''' Keeps a typed list of fader image objects and fills it from databutler queries, each loader
''' passing its DataTable to populate_object, which builds one object per row.
''' get_all_index_items_dt takes a different route, returning a DataTable for list display with an
''' added readable active column instead of objects.
''' </summary>
Public Class your_project_fader_image_collection
    Inherits CollectionBase

#Region "properties"

    Public Sub Add(NewObj As your_project_fader_image)
        List.Add(NewObj)
    End Sub

    Public Default ReadOnly Property your_project_image(Index As Integer) As your_project_fader_image
        Get
            ' Index starts at 0; the cast holds because Add, which accepts only fader images, is
            ' the only member here that adds items.
            Return CType(List(Index), your_project_fader_image)
        End Get
    End Property

#End Region

#Region "constructors"
    Public Sub New()

    End Sub

#End Region

    ''' <summary>
    ''' Appends rather than replaces, so calling two loaders on one collection merges their rows.
    ''' The column mapping repeats your_project_fader_image.populate_object, including the empty
    ''' string for a null lock_timestamp, so a column change must be made in both.
    ''' </summary>
    Public Sub populate_object(dt_all_records As DataTable)
        For Each dr As DataRow In dt_all_records.Rows
            Dim loop_item = New your_project_fader_image
            With loop_item
                .ID = dr("ID")
                .active = dr("active")
                .your_project_id = dr("your_project_id")
                .original_filename = dr("original_filename")
                .image_position = dr("image_position")
                .display_order = dr("display_order")
                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If
                .lock_user_id = dr("lock_user_id")
            End With
            Me.Add(loop_item)
        Next
    End Sub

    Public Sub get_all_index_items()
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_your_project_fader_image_collection()
        populate_object(dt_all_records)
    End Sub

    Public Sub get_active_your_project_fader_images_by_your_project_id(target_your_project_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_your_project_fader_images_by_your_project_id(target_your_project_id)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_your_project_fader_images_by_your_project_id(target_your_project_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_your_project_fader_images_by_your_project_id(target_your_project_id)
        populate_object(dt_all_records)
    End Sub

    ''' <summary>
    ''' order_string and dt_list_filters go straight to databutler. Each row gets the text Active
    ''' when active is 1 and Inactive for any other value, such as 0, before
    ''' class_tools.set_columns_order reorders the columns with the five names given.
    ''' </summary>
    Public Function get_all_index_items_dt(order_string As String, dt_list_filters As DataTable, target_class As Object) As DataTable
        Dim return_dt As DataTable = databutler.get_all_index_items_your_project_fader_image_collection_dt(order_string, dt_list_filters)

        return_dt.Columns.Add(New DataColumn("readable_your_project_fader_image_active", GetType(String)))
        For Each row As DataRow In return_dt.Rows
            If row.Item("active") = 1 Then
                row.Item("readable_your_project_fader_image_active") = "Active"
            Else
                row.Item("readable_your_project_fader_image_active") = "Inactive"
            End If
        Next
        Dim col_set_data = New class_tools
        Dim order_array() As String = {"ID", "readable_your_project_fader_image_active", "active", "your_project_id", "original_filename"}
        return_dt = col_set_data.set_columns_order(return_dt, order_array)
        Return return_dt
    End Function
End Class
