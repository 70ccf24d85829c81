' Holds one audit record: who changed which item and when, plus gzip-compressed XML snapshots of
' the data before and after the change. A record can be loaded by id through databutler, or built
' from two DataSets, which are compressed right away into the two byte arrays. Save passes the
' whole object to databutler.save_audit. DecompressData reverses CompressData, turning a stored
' array back into a DataSet with its schema.
Imports System.IO
Imports System.IO.Compression
Public Class audit
    Protected _ID As Integer
    Protected _user_id As Integer
    Protected _audit_timestamp As String
    Protected _item_name As String
    Protected _original_data_byte_array() As Byte
    Protected _new_data_byte_array() As Byte
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Public Property user_id As Integer
        Get
            Return _user_id
        End Get
        Set(value As Integer)
            _user_id = value
        End Set
    End Property
    Public Property audit_timestamp As String
        Get
            Return _audit_timestamp
        End Get
        Set(value As String)
            _audit_timestamp = value
        End Set
    End Property
    Public Property item_name As String
        Get
            Return _item_name
        End Get
        Set(value As String)
            _item_name = value
        End Set
    End Property
    Public Property original_data_byte_array As Byte()
        Get
            Return _original_data_byte_array
        End Get
        Set(value As Byte())
            _original_data_byte_array = value
        End Set
    End Property
    Public Property new_data_byte_array As Byte()
        Get
            Return _new_data_byte_array
        End Get
        Set(value As Byte())
            _new_data_byte_array = value
        End Set
    End Property
    ''' <summary>
    ''' Fields are filled only when the table holds exactly one row; with zero or several rows the
    ''' object keeps its earlier values, so ID stays 0 on a fresh instance.
    ''' </summary>
    Public Sub populate_object(ByVal dt_single_record as DataTable)
        If dt_single_record.Rows.Count = 1 Then
            Dim row as DataRow = dt_single_record.Rows(0)
            Me.ID = row("ID")
            Me.user_id = row("user_id")
            Me.audit_timestamp = row("audit_timestamp")
            Me.item_name = row("item_name")
            ' Either snapshot may be absent in storage, and a null column becomes Nothing rather
            ' than an empty array.
            If IsDBNull(row("original_data_byte_array")) Then
                Me.original_data_byte_array = Nothing
                Else
                Me.original_data_byte_array = row("original_data_byte_array")
            End If
            If IsDBNull(row("new_data_byte_array")) Then
                Me.new_data_byte_array = Nothing
                Else
                Me.new_data_byte_array = row("new_data_byte_array")
            End If
        End If
    End Sub
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Loads the record for audit_id; if none is found the fields keep their defaults.
    ''' </summary>
    Public Sub New(ByVal audit_id As Integer)
        Dim dt_single_record As DataTable
        dt_single_record = databutler.get_audit_by_id(audit_id)
        Me.populate_object(dt_single_record)
    End Sub
    ''' <summary>
    ''' Builds an unsaved audit entry; ID is left at 0 because no record exists yet.
    ''' </summary>
    Public Sub New(ByVal source_user_id As Integer, ByVal source_audit_timestamp As String, ByVal source_item_name As String,  ByVal source_ds_original_data as DataSet, ByVal source_ds_new_data As DataSet)
        Me.user_id = source_user_id
        Me.audit_timestamp = source_audit_timestamp
        Me.item_name = source_item_name
        ' A missing DataSet is stored as Nothing; a DataSet that fails to compress also ends up as
        ' Nothing, because CompressData returns Nothing on error.
        If Not IsNothing(source_ds_original_data) Then
            Me.original_data_byte_array = Me.CompressData(source_ds_original_data)
            Else
            Me.original_data_byte_array = Nothing
        End If
        If Not  IsNothing(source_ds_new_data) Then
            Me.new_data_byte_array = Me.CompressData(source_ds_new_data)
            Else
            Me.new_data_byte_array = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Returns whatever integer save_audit gives back for this object.
    ''' </summary>
    Public Function Save() As Integer
        Save = databutler.save_audit(Me)
    End Function

    Public Function CompressData(ByVal ds As DataSet) As Byte()
        Try
            Dim ms As New MemoryStream
            ' The gzip stream writes into the memory stream, so ms collects the compressed bytes.
            Dim zip As New System.IO.Compression.GZipStream(ms, CompressionMode.Compress)
            ' WriteSchema stores the column types with the data, which lets DecompressData rebuild
            ' the tables with their types through ReadSchema.
            ds.WriteXml(zip, XmlWriteMode.WriteSchema)
            ' Closing the gzip stream first flushes its final block and footer; reading ms before
            ' this would give truncated, unreadable data.
            zip.Close()
            ' ToArray still works after the memory stream has been closed by the gzip stream, so
            ' the bytes can be taken here.
            Dim data_ms_array As Byte() = ms.ToArray
            ms.Close()

            Return data_ms_array


        Catch ex As Exception
            ' Any failure during serialisation or compression gives Nothing instead of an
            ' exception.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Expects bytes produced by CompressData; Nothing, non-gzip bytes or XML that does not parse
    ''' all make it return Nothing.
    ''' </summary>
    Public Function DecompressData(ByVal data As Byte()) As DataSet
        Try
            Dim ms As New MemoryStream(data)
            Dim zip As New System.IO.Compression.GZipStream(ms, CompressionMode.Decompress)
            Dim ds As New DataSet
            ' ReadSchema rebuilds the tables from the schema written alongside the data, so the
            ' columns come back with their original types.
            ds.ReadXml(zip, XmlReadMode.ReadSchema)
            zip.Close()
            ms.Close()

            Return ds


        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
