' A typed list of sample_door_request objects built on CollectionBase. populate_object fills it by
' copying each DataTable row into a new object. get_all_index_items_dt returns the index table
' with a text label for the active flag added.
Imports System.Data

Public Class sample_door_request_collection
	Inherits CollectionBase

	Public Sub Add(ByVal NewObj As sample_door_request)
		List.Add(NewObj)
	End Sub

	''' <summary>
	''' Default indexer; it casts the stored item back to sample_door_request.
	''' </summary>
	Default ReadOnly Property sample_door_request(ByVal Index As Integer) As sample_door_request
		Get
			Return CType(List(Index), sample_door_request)
		End Get
	End Property

	Public Sub New()
		' default constructor
	End Sub

	''' <summary>
	''' Appends one object per row, keeping the items already in the list, and adds nothing for an
	''' empty table. Date handling matches the single-object populate_object.
	''' </summary>
	Public Sub populate_object(dt_all_records As DataTable)

		Dim dr_current_row As DataRow
		Dim single_obj As sample_door_request

		For Each dr_current_row In dt_all_records.Rows

			single_obj = New sample_door_request

			With single_obj
				.ID = dr_current_row("ID")
				.active = dr_current_row("active")
				.company_name = dr_current_row("company_name")
				.account_number = dr_current_row("account_number")
				.contact_name = dr_current_row("contact_name")
				.email = dr_current_row("email")
				.telephone = dr_current_row("telephone")
				.samples = dr_current_row("samples")
				If IsDBNull(dr_current_row("request_date")) = True Then
					.request_date = String.Empty
				Else
					.request_date = dr_current_row("request_date")
				End If
				If IsDBNull(dr_current_row("lock_timestamp")) = True Then
					.lock_timestamp = String.Empty
				Else
					.lock_timestamp = dr_current_row("lock_timestamp")
				End If
				.lock_user_id = dr_current_row("lock_user_id")

			End With

			Me.Add(single_obj)


		Next

	End Sub

	Public Sub get_all_index_items()
		Dim dt_all_records As New DataTable

		dt_all_records = databutler.get_all_index_items_sample_door_request_collection
		Me.populate_object(dt_all_records)
	End Sub

	Public Function get_all_index_items_dt(order_string As String, dt_list_filters As DataTable, target_class As Object) As DataTable

		Dim dt_all_records As DataTable

		dt_all_records = databutler.get_all_index_items_sample_door_request_collection_dt(order_string, dt_list_filters)

		dt_all_records.Columns.Add(New DataColumn("readable_sample_door_request_active", GetType(String)))
		Dim dr As DataRow
		For Each dr In dt_all_records.Rows
			' Only the value 1 reads as "Active"; 0 and any other number read as "Inactive".
			If dr("active") = 1 Then
				dr("readable_sample_door_request_active") = "Active"
			Else
				dr("readable_sample_door_request_active") = "Inactive"
			End If
		Next


		Dim my_class_tools As New class_tools
		' These three names go to class_tools.set_columns_order, and its result replaces the table
		' that is returned.
		Dim column_names() As String = {"ID", "active", "readable_sample_door_request_active"}
		dt_all_records = my_class_tools.set_columns_order(dt_all_records, column_names)

		Return dt_all_records
	End Function

End Class
