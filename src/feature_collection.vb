Option Explicit On
Imports Microsoft.VisualBasic

''' <summary>
''' Typed list of feature objects built on CollectionBase.
''' </summary>
Public Class feature_collection
    Inherits CollectionBase
    ''' <summary>
    ''' Stores the item in the untyped inner List; the indexer casts it back to feature, so only
    ''' feature objects should be added.
    ''' </summary>
    Public Sub Add(ByVal NewObj As feature)
        List.Add(NewObj)
    End Sub
    ''' <summary>
    ''' Index goes straight to the inner list, so a value outside 0 to Count-1 throws there rather
    ''' than returning Nothing.
    ''' </summary>
    Default Public ReadOnly Property feature(ByVal Index As Integer) As feature
        Get
            Return CType(List(Index), feature)
        End Get
    End Property


    Public Sub New()
        'no action required
    End Sub
    ''' <summary>
    ''' Appends without clearing, so repeated loads accumulate. readable_feature_active is set here:
    ''' 1 gives "Active" and anything else "Inactive".
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each i_dr As DataRow In dt_all_records.Rows
            Dim new_object As New feature
            With new_object
                ' Columns are assigned directly from the row; only lock_timestamp is checked for
                ' DBNull below.
                .ID = i_dr.Item("ID")
                .active = i_dr.Item("active")
                .name = i_dr.Item("name")
                .description = i_dr.Item("description")
                .display_on_sydavia_site = i_dr.Item("display_on_sydavia_site")
                .display_on_oblavik_site = i_dr.Item("display_on_oblavik_site")
                ' A null lock time becomes an empty string, so readers compare against "" instead
                ' of DBNull.
                If IsDBNull(i_dr.Item("lock_timestamp")) Then .lock_timestamp = "" Else .lock_timestamp = i_dr.Item("lock_timestamp")
                .lock_user_id = i_dr.Item("lock_user_id")
                ' Tests the raw column value, not .active: a row with active 1 reads "Active",
                ' while 0 or 2 reads "Inactive".
                If i_dr.Item("active") = 1 Then
                    .readable_feature_active = "Active"
                Else
                    .readable_feature_active = "Inactive"
                End If
            End With
            ' One item per row, so loading a 3-row table raises Count by 3 on top of what the
            ' collection already holds.
            Call Me.Add(new_object)
        Next
    End Sub
    ''' <summary>
    ''' Each loader fetches a DataTable from databutler and hands it to populate_object; calling two
    ''' loaders on one instance merges both result sets, including any rows that appear in both.
    ''' </summary>
    Public Sub get_all_index_items()
        Dim i_dt As New DataTable
        i_dt = databutler.get_all_index_items_feature_collection()
        Call Me.populate_object(i_dt)
    End Sub
    Public Sub get_active_features()
        Dim i_dt As New DataTable
        i_dt = databutler.get_active_features()
        Call Me.populate_object(i_dt)
    End Sub
    Public Sub get_active_features_sydavia_website()
        Dim i_dt As New DataTable
        i_dt = databutler.get_active_features_sydavia_website()
        Call Me.populate_object(i_dt)
    End Sub
    Public Sub get_active_features_oblavik_website()
        Dim i_dt As New DataTable
        i_dt = databutler.get_active_features_oblavik_website()
        Call Me.populate_object(i_dt)
    End Sub
    ''' <summary>
    ''' A range_id of 0 skips the query. Populating from an empty table adds nothing, so the
    ''' collection gains no items.
    ''' </summary>
    Public Sub get_available_features_including_current_feature(ByVal range_id As Integer, ByVal current_feature_id As Integer)
        ' Starts as an empty table, which is what the range 0 path ends up populating from.
        Dim i_dt As New DataTable
        If range_id = 0 Then
            'no range id selected
            Call populate_object(i_dt)
        Else
            ' current_feature_id reaches a query only on this branch.
            i_dt = databutler.get_available_features_including_current_feature(range_id, current_feature_id)
        End If
        Call populate_object(i_dt)
    End Sub
    Public Sub get_available_features_by_range(ByVal range_id As Integer)
        Dim i_dt As New DataTable
        ' Unlike the method above, range_id is not checked here, so a 0 is passed on to the query.
        i_dt = databutler.get_available_features_by_range(range_id)
        Call populate_object(i_dt)
    End Sub
End Class
