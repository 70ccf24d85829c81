Imports System.Data.SqlClient

''' <summary>
''' A typed list of library_permission objects, filled from the data layer's query results.
''' </summary>
Public Class library_permission_collection
    Inherits CollectionBase

#Region "Constructors"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Appends one object per row and never clears the list, so calling two getters on the same
    ''' instance combines their results.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each dr_all_records As DataRow In dt_all_records.Rows
            Dim library_permission As New library_permission
            With library_permission
                .ID = dr_all_records("ID")
                .active = dr_all_records("active")

                .retailer_id = dr_all_records("retailer_id")
                .collection_id = dr_all_records("collection_id")
                If IsDBNull(dr_all_records("lock_timestamp")) Then
                    .lock_timestamp = String.Empty
                Else
                    .lock_timestamp = dr_all_records("lock_timestamp")
                End If
                .lock_user_id = dr_all_records("lock_user_id")
                If Not IsDBNull(dr_all_records("collection_name")) Then
                    .collection_name = dr_all_records("collection_name")
                Else
                    .collection_name = String.Empty
                End If
            End With
            Me.Add(library_permission)
        Next
    End Sub

#End Region

#Region "Instance Methods"
    Public Sub Add(ByVal NewObj As library_permission)
        Me.List.Add(NewObj)
    End Sub

    ''' <summary>
    ''' The cast assumes every item was added through Add, so only library_permission objects are in
    ''' the list.
    ''' </summary>
    Default Public ReadOnly Property library_permission(ByVal Index As Integer) As library_permission
        Get
            Return CType(Me.List(Index), library_permission)
        End Get
    End Property

    Public Sub get_library_permissions_by_retailer_id(ByVal retailer_id As Integer, Optional ByVal data_active_state As Integer = 0, Optional ByVal data_public_state As Integer = 0)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_library_permissions_by_retailer_id(retailer_id, data_active_state, data_public_state)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_library_permission_by_retailer_and_collection(ByVal target_retailer_id As Integer, ByVal target_collection_id As Integer)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_library_permission_by_retailer_and_collection(target_retailer_id, target_collection_id)
        populate_object(dt_all_records)
    End Sub

    Public Sub get_library_permissions_by_collection_id_csv(ByVal collection_id_csv As String, Optional ByVal data_active_state As Integer = 0, Optional ByVal data_public_state As Integer = 0)
        Dim dt_all_records As New DataTable
        dt_all_records = databutler.get_library_permissions_by_collection_id_csv(collection_id_csv, data_active_state, data_public_state)
        populate_object(dt_all_records)
    End Sub

    Public Function get_unique_product_families_by_library_permissions_retailer_id_dt(ByVal retailer_id As Integer, Optional data_active_state As Integer = 0, Optional data_public_state As Integer = 0) As DataTable
        Dim dt_all_records As New DataTable
        Return databutler.get_unique_product_families_by_library_permissions_retailer_id_dt(retailer_id, data_active_state, data_public_state)
    End Function

    ''' <summary>
    ''' Replaces all of a retailer's permissions with the defaults for the websites it uses. A
    ''' website value of 1 or 2 includes that site's collections, and any other value leaves them
    ''' out.
    ''' </summary>
    Public Sub create_default_library_permissions(ByVal target_retailer_id As Integer, ByVal sydavia_website As Integer, ByVal km_website As Integer, ByVal oblavik_website As Integer)

        Dim these_collection_ids As New List(Of Integer)

        'Delete any current library permissions
        Dim current_library_permissions_coll As New library_permission_collection
        ' Deleting first means a collection whose website is no longer selected loses its
        ' permission.
        current_library_permissions_coll.get_library_permissions_by_retailer_id(target_retailer_id)
        For Each lp As library_permission In current_library_permissions_coll
            lp.delete()
        Next

        'Now that you know this coll will not overlap with the about to be created ones no need to dispose and create a second object, 
        'that will only create bugs if you don't fully intialize it. Now we need to assemble the retailer_ids we need

        If sydavia_website = 1 Or sydavia_website = 2 Then
            'Active or hidden
            'put them in a datatable and return a dt of collection_ids
            Dim these_sydavia_pfcs As New product_family_coll_collection
            these_sydavia_pfcs.get_product_family_colls_by_product_family_id(20)
            For Each bpfc As product_family_coll In these_sydavia_pfcs
                these_collection_ids.Add(bpfc.collection_id)
            Next
        End If

        If km_website = 1 Or km_website = 2 Then
            'Active or hidden
            'put them in a datatable and return a dt of collection_ids
            Dim these_km_pfcs As New product_family_coll_collection
            ' km_website reads product family 22 and oblavik_website reads 21, so the family ids do
            ' not follow the parameter order.
            these_km_pfcs.get_product_family_colls_by_product_family_id(22)
            For Each kmpfc As product_family_coll In these_km_pfcs
                these_collection_ids.Add(kmpfc.collection_id)
            Next
        End If

        If oblavik_website = 1 Or oblavik_website = 2 Then
            'Active or hidden
            'put them in a datatable and return a dt of collection_ids
            Dim these_oblavik_pfcs As New product_family_coll_collection
            these_oblavik_pfcs.get_product_family_colls_by_product_family_id(21)
            For Each tbfcpfc As product_family_coll In these_oblavik_pfcs
                these_collection_ids.Add(tbfcpfc.collection_id)
            Next
        End If

        'Now we should have a list with only one of each applicable ID in it
        For Each cid As Integer In New HashSet(Of Integer)(these_collection_ids)
            ' Every new default permission is created active and unlocked.
            Dim new_lp As New library_permission
            With new_lp
                .active = 1
                .retailer_id = target_retailer_id
                .collection_id = cid
                .lock_timestamp = ""
                .lock_user_id = 0
                .Save()
            End With
        Next
    End Sub

    ''' <summary>
    ''' Adds any missing default permissions without deleting anything. A website that is turned off
    ''' keeps its existing permissions.
    ''' </summary>
    Public Sub update_default_library_permissions(ByVal target_retailer_id As Integer, ByVal sydavia_website As Integer, ByVal km_website As Integer, ByVal oblavik_website As Integer)

        'NO NEED TO DELETE ANY CURRENT LIBRARY PERMISSIONS THIS IS THE UPDATE SCRIPT

        'Now that you know this coll will not overlap with the about to be created ones no need to dispose and create a second object, 
        'that will only create bugs if you don't fully intialize it. Now we need to assemble the retailer_ids we need

        Dim these_collection_ids As New List(Of Integer)
        If sydavia_website = 1 Or sydavia_website = 2 Then
            'Active or hidden
            'put them in a datatable and return a dt of collection_ids
            Dim these_sydavia_pfcs As New product_family_coll_collection
            these_sydavia_pfcs.get_product_family_colls_by_product_family_id(20)
            For Each bpfc As product_family_coll In these_sydavia_pfcs
                these_collection_ids.Add(bpfc.collection_id)
            Next
        End If

        If km_website = 1 Or km_website = 2 Then
            'Active or hidden
            'put them in a datatable and return a dt of collection_ids
            Dim these_km_pfcs As New product_family_coll_collection
            these_km_pfcs.get_product_family_colls_by_product_family_id(22)
            For Each kmpfc As product_family_coll In these_km_pfcs
                these_collection_ids.Add(kmpfc.collection_id)
            Next
        End If

        If oblavik_website = 1 Or oblavik_website = 2 Then
            'Active or hidden
            'put them in a datatable and return a dt of collection_ids
            Dim these_oblavik_pfcs As New product_family_coll_collection
            these_oblavik_pfcs.get_product_family_colls_by_product_family_id(21)
            For Each tbfcpfc As product_family_coll In these_oblavik_pfcs
                these_collection_ids.Add(tbfcpfc.collection_id)
            Next
        End If

        'Now we should have a list with only one of each applicable ID in it

        For Each cid As Integer In these_collection_ids
            Dim existing_lp_coll As New library_permission_collection
            existing_lp_coll.get_library_permission_by_retailer_and_collection(target_retailer_id, cid)
            ' Any row the lookup returns, active or not, stops an insert, so an existing inactive
            ' permission is not reactivated here.
            If existing_lp_coll.Count = 0 Then
                Dim new_lp As New library_permission
                With new_lp
                    .active = 1
                    .retailer_id = target_retailer_id
                    .collection_id = cid
                    .lock_timestamp = ""
                    .lock_user_id = 0
                    .Save()
                End With
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds a display column for active. The value 1 shows as Active, and every other value,
    ''' including the -1 placeholder, shows as Inactive.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim dt_return As DataTable = databutler.get_all_index_items_library_permissions_collection_dt(order_string, dt_list_filters)
        Dim readable_library_permission_active_column As DataColumn = New DataColumn("readable_library_permission_active", GetType(String))
        dt_return.Columns.Add(readable_library_permission_active_column)

        For Each dr As DataRow In dt_return.Rows
            If dr("active") = 1 Then
                dr("readable_library_permission_active") = "Active"
            Else
                dr("readable_library_permission_active") = "Inactive"
            End If
        Next

        Dim ct As New class_tools
        Dim ordered_columns() As String = {"ID", "active", "readable_library_permission_active", "retailer_id", "collection_id", "collection_name"}

        ' The index list shows columns in this order.
        dt_return = ct.set_columns_order(dt_return, ordered_columns)

        Return dt_return

    End Function
#End Region

End Class
