Imports System.Web.HttpContext
''' <summary>
''' Typed list of retailer_display objects filled from query results.
''' </summary>
Public Class retailer_display_collection
    Inherits System.Collections.CollectionBase

#Region "Methods"
    ''' <summary>
    ''' Stores the item in the List kept by CollectionBase, so items keep the order in which they
    ''' are added; populate_object adds one item per row, in the source table's row order.
    ''' </summary>
    Public Sub Add(ByVal NewObj As retailer_display)
        List.Add(NewObj)
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Default property, so callers can write collection(i); an index outside 0 to Count - 1 makes
    ''' the underlying list throw ArgumentOutOfRangeException.
    ''' </summary>
    Public Default ReadOnly Property retailer_display(ByVal Index As Integer) As retailer_display
        Get
            Dim MyObj As retailer_display
            ' The cast throws InvalidCastException if anything other than a retailer_display was
            ' put into the list through CollectionBase's IList interface.
            MyObj = CType(List.Item(Index), retailer_display)
            Return MyObj
        End Get
    End Property

    ''' <summary>
    ''' Appends to the existing items and never clears them, so calling two getters on one instance
    ''' combines both results.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        ' Each row becomes one new object. ID, active, sydavia_display_id, retailer_id and
        ' product_id are copied without the IsDBNull defaults used below, and the DataRow indexer
        ' throws ArgumentException if the table lacks any column read here.
        For Each dr As DataRow In dt_all_records.Rows
            Dim newobj As New retailer_display
            With newobj
                .ID = dr("ID")
                .active = dr("active")
                .sydavia_display_id = dr("sydavia_display_id")
                .retailer_id = dr("retailer_id")
                .product_id = dr("product_id")

                ' Same null handling as retailer_display.populate_object, so rows loaded singly or
                ' in bulk end up with the same defaults.
                If IsDBNull(dr("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr("lock_timestamp")
                End If


                ' lock_user_id is copied without a null check, unlike lock_timestamp above.
                .lock_user_id = dr("lock_user_id")

                ' Nullable ids fall back to 0 and nullable names to an empty string. For example,
                ' a row with a null range_id and a null range_name gives range_id 0 and range_name
                ' "", which reads the same as a stored 0 and a stored empty name.
                If Not IsDBNull(dr("range_id")) Then
                    .range_id = dr("range_id")
                Else
                    .range_id = 0
                End If
                If Not IsDBNull(dr("range_name")) Then
                    .range_name = dr("range_name")
                Else
                    .range_name = String.Empty
                End If
                If Not IsDBNull(dr("collection_id")) Then
                    .collection_id = dr("collection_id")
                Else
                    .collection_id = 0
                End If
                If Not IsDBNull(dr("collection_name")) Then
                    .collection_name = dr("collection_name")
                Else
                    .collection_name = String.Empty
                End If
                If Not IsDBNull(dr("finish_id")) Then
                    .finish_id = dr("finish_id")
                Else
                    .finish_id = 0
                End If
                If Not IsDBNull(dr("finish_name")) Then
                    .finish_name = dr("finish_name")
                Else
                    .finish_name = String.Empty
                End If
                If Not IsDBNull(dr("finish_type_id")) Then
                    .finish_type_id = dr("finish_type_id")
                Else
                    .finish_type_id = 0
                End If
                ' Starts empty and is filled only when include_in_name is exactly 1 and
                ' finish_type_name is not null. get_all_index_items_dt blanks the name only when
                ' include_in_name is null or 0, so a value of 2 leaves the name empty here but
                ' keeps it in that table.
                .finish_type_name = String.Empty
                If Not IsDBNull(dr("include_in_name")) Then
                    If dr("include_in_name") = 1 Then
                        If Not IsDBNull(dr("finish_type_name")) Then
                            .finish_type_name = dr("finish_type_name")
                        End If
                    End If
                End If

                ' Only active = 1 reads "Active". Both 0 and the -1 placeholder read "Inactive".
                If dr("active") = 1 Then
                    .readable_retailer_display_active = "Active"
                Else
                    .readable_retailer_display_active = "Inactive"
                End If

            End With
            ' Goes through Add, so rows are appended after whatever the collection already holds.
            Me.Add(newobj)
        Next
    End Sub

    Public Sub get_all_index_items()
        Dim all_objects As New DataTable
        ' The empty DataTable created above is replaced by the table that databutler returns. The
        ' other getters below follow the same fetch-then-populate_object pattern.
        all_objects = databutler.get_all_index_items_retailer_display_collection()

        populate_object(all_objects)
    End Sub

    Public Sub get_active_retailer_displays_by_retailer_id_product_family_id(ByVal target_retailer_id As Integer, ByVal target_product_family_id As Integer)
        Dim all_active_retailer_display_selections As New DataTable
        all_active_retailer_display_selections = databutler.get_active_retailer_displays_by_retailer_id_product_family_id(target_retailer_id, target_product_family_id)

        populate_object(all_active_retailer_display_selections)
    End Sub

    ''' <summary>
    ''' range_id_csv is passed to databutler unchanged; this method does not parse or check the
    ''' list.
    ''' </summary>
    Public Sub get_active_retailer_displays_by_retailer_id_range_id_csv(ByVal target_retailer_id As Integer, ByVal range_id_csv As String)
        Dim all_active_retailer_display_selections As New DataTable
        all_active_retailer_display_selections = databutler.get_active_retailer_displays_by_retailer_id_range_id_csv(target_retailer_id, range_id_csv)

        populate_object(all_active_retailer_display_selections)
    End Sub

    Public Sub get_retailer_displays_by_retailer_id(ByVal target_retailer_id As Integer)
        Dim all_retailer_displays As New DataTable
        all_retailer_displays = databutler.get_retailer_displays_by_retailer_id(target_retailer_id)

        populate_object(all_retailer_displays)
    End Sub

    Public Sub get_retailer_displays_by_range_id_csv(ByVal range_id_csv As String)
        Dim all_retailer_displays As New DataTable
        all_retailer_displays = databutler.get_retailer_displays_by_range_id_csv(range_id_csv)

        populate_object(all_retailer_displays)
    End Sub

    Public Sub get_retailer_displays_by_product_id_csv(ByVal product_id_csv As String)
        Dim all_retailer_displays As New DataTable
        all_retailer_displays = databutler.get_retailer_displays_by_product_id_csv(product_id_csv)

        populate_object(all_retailer_displays)
    End Sub


    ''' <summary>
    ''' Returns a table for the admin list rather than objects, and adds the readable status column
    ''' that the query does not supply.
    ''' </summary>
    Public Function get_all_index_items_dt(order_string As String, dt_list_filters As DataTable, target_class As Object) As DataTable
        ' order_string and dt_list_filters go straight to databutler, which sets the sort order
        ' and the filtering of the rows.
        Dim dt_list_info As DataTable
        dt_list_info = databutler.get_all_index_items_retailer_display_collection_dt(order_string, dt_list_filters)

        ' The column is added after the query has run, so it starts as DBNull in every row until
        ' the loop fills it. Adding it throws DuplicateNameException if the query result already
        ' has a column with this name.
        dt_list_info.Columns.Add(New DataColumn("readable_retailer_display_active", GetType(String)))


        For Each dr As DataRow In dt_list_info.Rows
            If dr("active") = 1 Then
                dr("readable_retailer_display_active") = "Active"
            Else
                dr("readable_retailer_display_active") = "Inactive"
            End If

            ' The finish type name is blanked when include_in_name is null or 0. Any other value
            ' keeps it.
            If Not IsDBNull(dr("include_in_name")) Then
                ' When include_in_name is 0 and finish_type_name is already null, the name stays
                ' null. For example, include_in_name 0 with the name "Matte" gives "", while
                ' include_in_name 0 with a null name leaves it null.
                If dr("include_in_name") = 0 Then
                    If Not IsDBNull(dr("finish_type_name")) Then
                        dr("finish_type_name") = ""
                    End If
                End If
            Else
                ' A null include_in_name sets the name to "" even when it was null, so such rows
                ' never keep a DBNull finish_type_name.
                dr("finish_type_name") = ""
            End If

        Next

        Dim template_class As New class_tools
        ' These columns are passed to set_columns_order as the wanted column order.
        Dim dt_order As String() = {"ID", "readable_retailer_display_active", "active", "retailer_id", "product_id"}
        ' dt_list_info is replaced by the table that set_columns_order returns, and that table is
        ' what the caller receives.
        dt_list_info = template_class.set_columns_order(dt_list_info, dt_order)

        Return dt_list_info
    End Function

#End Region

End Class
