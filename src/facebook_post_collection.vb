' Keeps an in-memory list of facebook_post objects built from DataTables returned by databutler,
' and produces the admin index table used to list posts. populate_object appends one object per
' row without clearing, so loading twice into the same collection doubles the entries.
Option Explicit On
Imports Microsoft.VisualBasic

Public Class facebook_post_collection
    Inherits CollectionBase
    Public Sub Add(ByVal NewObj As facebook_post)
        List.Add(NewObj)
    End Sub
    ''' <summary>
    ''' Casts back to facebook_post; Add accepts only that type, so the cast holds for items added
    ''' through it.
    ''' </summary>
    Default Public ReadOnly Property facebook_post(ByVal Index As Integer) As facebook_post
        Get
            Return CType(List(Index), facebook_post)
        End Get
    End Property
    Public Sub New()
        'no action required
    End Sub
    ''' <summary>
    ''' Unlike the single-object version, every row is mapped and no row count is checked; an empty
    ''' table adds nothing.
    ''' </summary>
    Public Sub populate_object(ByVal dt_all_records As DataTable)
        For Each i_dr As DataRow In dt_all_records.Rows
            Dim new_object As New facebook_post
            With new_object
                .ID = i_dr.Item("ID")
                .active = i_dr.Item("active")
                .item_type = i_dr.Item("item_type")
                .item_id = i_dr.Item("item_id")
                .name = i_dr.Item("name")
                .description = i_dr.Item("description")
                .caption = i_dr.Item("caption")
                .link = i_dr.Item("link")
                .image_filename = i_dr.Item("image_filename")
                If IsDBNull(i_dr.Item("post_date")) Then .post_date = "" Else .post_date = i_dr.Item("post_date")
                If IsDBNull(i_dr.Item("lock_timestamp")) Then .lock_timestamp = "" Else .lock_timestamp = i_dr.Item("lock_timestamp")
                .lock_user_id = i_dr.Item("lock_user_id")
            End With
            Call Me.Add(new_object)
        Next
    End Sub
    Public Overridable Sub get_facebook_posts_by_item_id(ByVal item_type As Integer, ByVal item_id As Integer)
        Dim i_dt As New DataTable
        i_dt = databutler.get_facebook_posts_by_item_id(item_type, item_id)
        Call Me.populate_object(i_dt)
    End Sub
    ''' <summary>
    ''' target_class is read late-bound; if it has no item_type member or reading it throws,
    ''' item_type stays 0 and is passed on as 0.
    ''' </summary>
    Public Function get_all_index_items_dt(ByVal order_string As String, ByVal dt_list_filters As DataTable, ByVal target_class As Object) As DataTable
        Dim item_type As Integer = 0
        Try
            item_type = target_class.item_type
        Catch ex As Exception

        End Try
        Dim i_dt As DataTable = databutler.get_all_index_items_facebook_post_collection_dt(order_string, dt_list_filters, item_type)
        ' The readable column is added after the query, so it is filled here row by row rather
        ' than by the data layer.
        Call i_dt.Columns.Add(New DataColumn("readable_facebook_post_active", GetType(String)))
        For Each i_dr As DataRow In i_dt.Rows
            ' Only an active value of 1 shows as Active; every other value, including 0, reads
            ' Inactive.
            If i_dr.Item("active") = 1 Then
                i_dr.Item("readable_facebook_post_active") = "Active"
            Else
                i_dr.Item("readable_facebook_post_active") = "Inactive"
            End If
        Next
        'column re-ordering
        Dim class_tools As New class_tools
        Dim ordered_list() As String = {"ID", "active", "readable_facebook_post_active"}
        i_dt = class_tools.set_columns_order(i_dt, ordered_list)
        Return i_dt
    End Function
End Class
