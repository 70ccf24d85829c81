' Holds a list of redundant library images built from database query results. Each loader gets a
' table from databutler and passes it to populate_object, which turns every row into a new
' redundant_library_image and appends it. No loader clears the list, so calling several loaders,
' or one loader twice, piles up entries, including duplicates.
Option Explicit On
Public Class redundant_library_image_collection
    Inherits CollectionBase
#Region "private methods"
    ''' <summary>
    ''' Items are stored untyped in the CollectionBase inner list; the default indexer casts them
    ''' back.
    ''' </summary>
    Public Sub Add(ByVal NewObj As redundant_library_image)
        MyBase.List.Add(NewObj)
    End Sub

    Default Public ReadOnly Property redundant_library_image(ByVal Index As Integer) As redundant_library_image
        Get
            ' Index must lie between 0 and Count minus 1, or the underlying list raises.
            Return CType(List(Index), redundant_library_image)
        End Get
    End Property

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Repeats the single-object mapping field by field, including the id plus .jpg file name, so
    ''' any column change must be made here and in redundant_library_image.populate_object alike.
    ''' Unlike that method, it accepts any number of rows, and an empty table adds nothing.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each row As DataRow In dt_all_records.Rows
            Dim my_redundant_library_image As redundant_library_image = New redundant_library_image()
            With my_redundant_library_image

                .ID = CInt(row("ID"))
                .redundant_status = CInt(row("redundant_status"))
                .redundant_image_file_processed = CInt(row("redundant_image_file_processed"))
                If IsDBNull(row("redundant_timestamp")) Then
                    .redundant_timestamp = String.Empty
                Else
                    .redundant_timestamp = CStr(row("redundant_timestamp"))
                End If
                .original_filename = CStr(row("original_filename"))
                .original_file_date = CStr(row("original_file_date"))
                .resolution = CStr(row("resolution"))
                .photographer = CStr(row("photographer"))
                .shoot_date = CStr(row("shoot_date"))
                .retouched = CInt(row("retouched"))
                .description = CStr(row("description"))
                .sydavia_premium = CInt(row("sydavia_premium"))
                .real_kitchen = CInt(row("real_kitchen"))
                .seasonal_content = CInt(row("seasonal_content"))
                .publish = CInt(row("publish"))
                .discontinued_date = CStr(row("discontinued_date"))
                .availability_date = CStr(row("availability_date"))
                .image_filename = CStr(row("id") & ".jpg")

                If IsDBNull(row("successor_image_id")) Then
                    .successor_image_id = Nothing
                Else
                    .successor_image_id = CType(row("successor_image_id"), Nullable(Of Integer))
                End If

                If IsDBNull(row("redundant_notes")) Then
                    .redundant_notes = String.Empty
                Else
                    .redundant_notes = CStr(row("redundant_notes"))
                End If

            End With
            Add(my_redundant_library_image)
        Next
    End Sub

#End Region

#Region "public methods"
    Public Sub get_all_index_items()
        Dim dt As DataTable = New DataTable
        dt = databutler.get_all_index_items_redundant_library_image_collection()
        populate_object(dt)
    End Sub
    Public Sub get_redundant_library_images_by_range(ByVal range_id As Integer)
        Dim dt As DataTable = New DataTable
        ' A range of 0 makes no query: the table stays empty, so both populate_object calls add
        ' nothing and the collection is left as it was.
        If range_id = 0 Then
            populate_object(dt)
        Else
            dt = databutler.get_redundant_library_images_by_range(range_id)
        End If
        populate_object(dt)
    End Sub

    Public Sub get_redundant_library_images_by_range_csv(ByVal range_id_csv As String)
        Dim dt As DataTable = New DataTable
        ' Trim needs a non-null argument; blank or whitespace-only input skips the query in the
        ' same way as range 0.
        If range_id_csv.Trim.Length = 0 Then
            populate_object(dt)
        Else
            dt = databutler.get_redundant_library_images_by_range_csv(range_id_csv)
        End If
        populate_object(dt)
    End Sub


    ''' <summary>
    ''' Loads redundant library images whose IDs are listed in the comma-separated string, which is
    ''' passed to databutler unchanged.
    ''' </summary>
    Public Sub get_redundant_product_images_by_image_id_csv(ByVal image_id_csv As String)
        Dim dt As DataTable = New DataTable
        dt = databutler.get_redundant_library_images_by_image_id_csv(image_id_csv)
        populate_object(dt)
    End Sub

    ''' <summary>
    ''' The databutler query decides which records count as unprocessed; the result is appended like
    ''' any other load.
    ''' </summary>
    Public Sub get_all_unprocessed_redundant_library_images()
        Dim dt As DataTable = New DataTable
        dt = databutler.get_all_unprocessed_redundant_library_images()
        populate_object(dt)
    End Sub

#End Region

End Class
