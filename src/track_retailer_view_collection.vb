''' <summary>
''' Holds a typed list of track_retailer_view objects built from database rows, and also returns raw
''' DataTables for list screens and reports. The two loader subs fetch a table from databutler and
''' pass it to populate_object. That method turns each row into an object and appends it without
''' clearing, so loading twice on one instance doubles the entries. The _dt functions build no
''' objects. One adds a readable active column before reordering columns, and the others return
''' databutler's table as given.
''' </summary>
Public Class track_retailer_view_collection
    Inherits CollectionBase

    Public Sub Add(ByVal NewObj As track_retailer_view)

        List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' Casts the stored item back to track_retailer_view. An index outside 0 to Count-1 throws from
    ''' the underlying list.
    ''' </summary>
    Default Public ReadOnly Property track_retailer_view(ByVal Index As Integer) As track_retailer_view
        Get

            Dim ret_val As track_retailer_view

            ret_val = CType(List.Item(Index), track_retailer_view)

            Return ret_val

        End Get

    End Property

    Sub New()
        'constructor
    End Sub

    Sub populate_object(dt_all_records As DataTable)

        'loop through datatable
        For Each dr As DataRow In dt_all_records.Rows

            'create cutom object for each datatable row
            Dim obj As New Sydavia.track_retailer_view
            With obj
                .ID = dr("ID")
                .active = dr("active")
                .retailer_id = dr("retailer_id")
                .results_position = dr("results_position")
                .referring_page = dr("referring_page")
                ' Null timestamps become an empty string, so callers see "" rather than DBNull for
                ' a row that was never tracked or locked.
                If IsDBNull(dr("tracked_timestamp")) Then
                    .tracked_timestamp = String.Empty
                Else
                    .tracked_timestamp = dr("tracked_timestamp")
                End If
                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If
                .lock_user_id = dr("lock_user_id")
                ' Only an active value of 1 reads as Active; 0, 2 or any other value reads as
                ' Inactive.
                If dr("active") = 1 Then
                    .readable_track_retailer_view_active = "Active"
                Else
                    .readable_track_retailer_view_active = "Inactive"
                End If
            End With
            Me.Add(obj)

        Next

    End Sub

    Sub get_all_index_items()
        'get all records and populate control
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_all_index_items_track_retailer_view_collection
        Me.populate_object(dt_all_records)
    End Sub

    Sub get_active_track_retailer_view_collections()
        'get all records and populate control
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_track_retailer_view_collections
        Me.populate_object(dt_all_records)
    End Sub

    Function get_all_index_items_dt(order_string As String, dt_list_filters As DataTable, target_class As Object) As DataTable

        'get all records 
        Dim dt_all_records As DataTable = databutler.get_all_index_items_track_retailer_view_collection_dt(order_string, dt_list_filters)

        'add extra columns
        With dt_all_records.Columns
            ' The column is added before the loop fills it, because a row cannot take a value for
            ' a column that does not yet exist.
            .Add(New Data.DataColumn("readable_track_retailer_view_active", GetType(String)))
        End With

        'set extra column values
        For Each dr As DataRow In dt_all_records.Rows
            If dr("active") = 1 Then
                dr("readable_track_retailer_view_active") = "Active"
            Else
                dr("readable_track_retailer_view_active") = "Inactive"
            End If
        Next

        'set column display order and show/hide
        Dim cls As New class_tools
        dt_all_records = cls.set_columns_order(dt_all_records, New String() {"ID", "readable_track_retailer_view_active", "active", "title"})

        Return dt_all_records

    End Function

    Function get_active_track_retailer_views_by_retailer_id_dt(retailer_id As Integer, search_start_date As Date, search_end_date As Date) As DataTable
        Dim dt_all_records As New DataTable
        ' Returns databutler's table unchanged. The empty DataTable created above is replaced, not
        ' filled.
        dt_all_records = databutler.get_active_track_retailer_views_by_retailer_id_dt(retailer_id, search_start_date, search_end_date)
        Return dt_all_records
    End Function

    Function get_ranked_retailer_views_via_mapping_dt(search_start_date As Date, search_end_date As Date, search_asm As Integer, search_product_family_id As Integer, include_sydavia_retailers As Boolean, include_oblavik_retailers As Boolean, include_km_retailers As Boolean) As DataTable
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_ranked_retailer_views_via_mapping_dt(search_start_date, search_end_date, search_asm, search_product_family_id, include_sydavia_retailers, include_oblavik_retailers, include_km_retailers)
        Return dt_all_records
    End Function

End Class
