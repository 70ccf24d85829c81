' Holds a list of redundant_coll objects built from DataTable rows that databutler returns. Each
' get_ loader asks databutler for one query's rows and passes them to populate_object, which maps
' every row onto a new redundant_coll and appends it through Add. get_all_index_items_dt works
' differently: it returns a DataTable with a text status column added, for list display. Items are
' only ever appended and the list is never cleared, so calling two loaders on one instance leaves
' both result sets in the list.
Imports Microsoft.VisualBasic
Imports System.Data


Public Class redundant_coll_collection
Inherits CollectionBase

	Public Sub Add(ByVal NewObj As redundant_coll)

		Me.List.Add(NewObj)

	End Sub

	''' <summary>
	''' Casts the stored entry back to redundant_coll; an index outside 0 to Count - 1 throws from
	''' the underlying list.
	''' </summary>
	Default Public ReadOnly Property redundant_coll(ByVal Index As Integer) As redundant_coll
		Get
			Dim objRet As redundant_coll = CType(Me.List(Index), redundant_coll)
			Return objRet
		End Get
	End Property

    ''' <summary>
    ''' Creates one redundant_coll per row, in row order, and appends it, so an empty table adds
    ''' nothing. Both timestamp fields turn a database null into an empty string, so callers can
    ''' test for blank.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each dr_row As DataRow In dt_all_records.Rows
            Dim new_redundant_coll As New redundant_coll

            With new_redundant_coll

                .ID = dr_row.Item("ID")
                .redundant_status = dr_row.Item("redundant_status")
                If IsDBNull(dr_row.Item("redundant_timestamp")) Then
                    .redundant_timestamp = String.Empty
                Else
                    .redundant_timestamp = dr_row.Item("redundant_timestamp")
                End If

                .active = dr_row.Item("active")
                .public_item = dr_row.Item("public_item")
                .collection_name = dr_row.Item("collection_name")
                .collection_full_name = dr_row.Item("collection_full_name")
                .description = dr_row.Item("description")

                .image_filename = dr_row.Item("image_filename")
                .display_order = dr_row.Item("display_order")
                .display_on_sydavia_site = dr_row.Item("display_on_sydavia_site")
                .display_on_oblavik_site = dr_row.Item("display_on_oblavik_site")
                .display_in_caption = dr_row.Item("display_in_caption")

                If IsDBNull(dr_row.Item("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr_row.Item("lock_timestamp")
                End If
                .lock_user_id = dr_row.Item("lock_user_id")

                ' product_family_name is optional: a query without that column, and a row where it
                ' is null, both give an empty string.
                If dt_all_records.Columns.Contains("product_family_name") Then
                    If Not IsDBNull(dr_row.Item("product_family_name")) Then
                        .product_family_name = dr_row.Item("product_family_name")
                    Else
                        .product_family_name = String.Empty
                    End If
                Else
                    .product_family_name = String.Empty
                End If

                ' Only an active value of 1 reads as Active; 0 or any other number gives Inactive.
                If dr_row.Item("active") = 1 Then
                    .readable_collection_active = "Active"
                Else
                    .readable_collection_active = "Inactive"
                End If

            End With

            Me.Add(new_redundant_coll)

        Next

    End Sub


	Public Sub get_all_index_items()
		'retrieves info from the data layer and uses it to populate the object
		Dim dt_all_records As New DataTable
		dt_all_records = databutler.get_all_index_items_redundant_coll_collection()

		populate_object(dt_all_records)

	End Sub

	Public Sub get_available_library_permission_redundant_collections_by_retailer(retailer_id As Integer)
		'retrieves info from the data layer and uses it to populate the object
		Dim dt_all_records As New DataTable
		dt_all_records = databutler.get_available_library_permission_redundant_collections_by_retailer(retailer_id)

		populate_object(dt_all_records)

	End Sub

	Public Sub get_active_redundant_coll_collections()
		'retrieves all info from the data layer and uses it to populate the object
		Dim dt_all_records As New DataTable
		dt_all_records = databutler.get_active_redundant_coll_collections()

		populate_object(dt_all_records)

	End Sub
    Public Sub get_active_redundant_coll_collections_for_website()
        'retrieves all info from the data layer and uses it to populate the object
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_active_redundant_coll_collections_for_website()

        populate_object(dt_all_records)

    End Sub
	''' <summary>
	''' Returns rows for the admin index list rather than filling the collection. The order string
	''' and filter table go straight to databutler, and a readable_collection_active column is added
	''' and filled by the same rule populate_object uses.
	''' </summary>
	Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
		Dim dt_all_records As DataTable = databutler.get_all_index_items_redundant_coll_collection_dt(order_string, dt_list_filters)
		dt_all_records.Columns.Add(New DataColumn("readable_collection_active", GetType(String)))

		For Each dr_row As DataRow In dt_all_records.Rows
			If dr_row.Item("active") = 1 Then
				dr_row.Item("readable_collection_active") = "Active"
			Else
				dr_row.Item("readable_collection_active") = "Inactive"
			End If
		Next

		' Passes the table and the names ID, readable_collection_active, active and
		' collection_name to set_columns_order, and returns whatever table it gives back.
		Dim my_tools As New class_tools()
		Dim columns_in_order(3) As String
		columns_in_order(0) = "ID"
		columns_in_order(1) = "readable_collection_active"
		columns_in_order(2) = "active"
		columns_in_order(3) = "collection_name"
		dt_all_records = my_tools.set_columns_order(dt_all_records, columns_in_order)

		Return dt_all_records
	End Function
	Public Sub get_active_redundant_coll_collections_linked_to_redundant_ranges()
		'retrieves all info from the data layer and uses it to populate the object
		Dim dt_all_records As New DataTable
		dt_all_records = databutler.get_active_redundant_coll_collections_linked_to_redundant_ranges()

		populate_object(dt_all_records)

	End Sub

End Class
