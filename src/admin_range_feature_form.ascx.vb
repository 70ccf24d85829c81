' Lets an admin attach features to a range and remove them, and releases the range's edit lock.
' Page_Load fills a dropdown of features that can still be added and a repeater of features
' already attached. The add, delete and close handlers write through the range_feature and range
' classes and record audits with events_controller. After each add or delete, both lists are
' rebuilt so that they show the new state. Page_Unload clears the range lock when the control that
' caused the postback matches certain ID patterns.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class admin_range_feature_form
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Backing fields for the item_id, locked_timestamp and save_mode properties; item_id is the
    ''' range's ID throughout.
    ''' </summary>
    Public _item_id As Integer
    Public _locked_timestamp As String
    Public _save_mode As Integer

    Public Property form_error As Boolean

    Public Property item_id As Integer
        Get
            Return _item_id
        End Get
        Set(value As Integer)
            _item_id = value
        End Set
    End Property

    Public Property range_id As String

    Public Property locked_timestamp As String
        Get
            Return _locked_timestamp
        End Get
        Set(value As String)
            _locked_timestamp = value
        End Set
    End Property

    Public Property save_mode As Integer
        Get
            Return _save_mode
        End Get
        Set(value As Integer)
            _save_mode = value
        End Set
    End Property

    Public current_range_feature As range_feature
    Public current_postback_control_id As String



    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' This is reset to 1 on every request, so any value set before Load is overwritten.
        save_mode = 1

        populate_feature_list()

        ' The hidden field is written only when it does not already hold a date, so the lock
        ' timestamp from the first load survives later postbacks.
        If Not IsDate(hf_native_lock_timestamp.Value) Then
            hf_native_lock_timestamp.Value = locked_timestamp
        End If

        populate_existing_features()

    End Sub

    Public Sub populate_feature_list()

        ' The list is cleared first so that each call, including those after an add or delete,
        ' rebuilds it from scratch.
        lst_features.Items.Clear()
        Dim range_id As Integer = item_id
        Dim features As New feature_collection
        features.get_available_features_by_range(range_id)

        Dim item As New ListItem
        item.Value = "0"
        item.Text = "Please choose …"
        ' ListItem equality compares both Value and Text, so this check and the one in the loop
        ' skip an item only when both match an existing entry.
        If lst_features.Items.IndexOf(item) = -1 Then lst_features.Items.Insert(0, item)

        For Each feature As feature In features

            Dim current_feature As New ListItem
            current_feature.Value = feature.ID
            current_feature.Text = feature.name

            If lst_features.Items.IndexOf(current_feature) = -1 Then lst_features.Items.Add(current_feature)

        Next

        ' The placeholder at index 0 is selected after every rebuild.
        lst_features.Items(0).Selected = True

    End Sub

    Public Sub populate_existing_features()

        Dim range_features As New range_feature_collection
        range_features.get_range_features_by_range_id(item_id)

        rpt_range_features.DataSource = range_features
        rpt_range_features.DataBind()

    End Sub

    Private Sub rpt_range_features_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_range_features.ItemDataBound

        ' The data source is enumerated again for every repeater item. When it is empty, only the
        ' footer is acted on, which shows the empty-list label.
        If CType(rpt_range_features.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                Dim lbl_no_variant_categories As Label = CType(e.Item.FindControl("lbl_features_empty"), Label)
                lbl_no_variant_categories.Visible = True
            End If
            Return
        End If

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

            Dim r_feature As range_feature = CType(e.Item.DataItem, range_feature)

            Dim lbl_feature_name As Label = CType(e.Item.FindControl("lbl_feature_name"), Label)
            lbl_feature_name.Text = r_feature.feature_name

            Dim btn_delete_feature As Button = CType(e.Item.FindControl("btn_delete_feature"), Button)
            ' The delete handler reads this ID back to find which range_feature to remove.
            btn_delete_feature.CommandArgument = r_feature.ID

        End If

    End Sub

    Private Sub btn_edit_range_feature_close_Click(sender As Object, e As EventArgs) Handles btn_edit_range_feature_close.Click

        Dim id_string As String = item_id

        Dim events As New events_controller
        ' Any pending audit is cleared before the range is unlocked by blanking its lock timestamp
        ' and setting the lock user to 0.
        events.clear_audit(Nothing, e)

        Dim unlocked_range As New range(item_id, False)
        unlocked_range.lock_timestamp = ""
        unlocked_range.lock_user_id = 0
        unlocked_range.Save()

        events.no_changes_saved_click(id_string, e)

    End Sub

    Private Sub btn_edit_range_feature_add_Click(sender As Object, e As EventArgs) Handles btn_edit_range_feature_add.Click

        form_error = False

        If Not Page.IsValid Then
            form_error = True
        End If

        ' The range_feature is built before validation is checked, but it is only filled and saved
        ' when the page is valid.
        Dim new_feature As New range_feature(0, True)

        Dim events As New events_controller
        ' An add has no prior state, so the audit is prepared with Nothing and acted on with the
        ' new record's refreshed audit dataset.
        events.prepare_audit(Nothing, e)

        If Not form_error Then

            new_feature.active = 1
            new_feature.range_id = item_id
            new_feature.feature_id = CType(lst_features.SelectedValue, Integer)
            new_feature.lock_timestamp = ""
            new_feature.lock_user_id = 0
            ' Save returns the new record's ID, which is stored back on the object before its
            ' audit dataset is refreshed.
            new_feature.ID = new_feature.Save()
            new_feature.refresh_audit_dataset()

            events.action_audit(new_feature.audit_dataset, e)
            events.clear_audit(Nothing, e)

            populate_feature_list()
            populate_existing_features()

        Else

            If form_error Then

                Dim script As New System.Text.StringBuilder()
                script.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
                ' Registering the script against the panel lets the error popup appear after a
                ' partial-page postback as well as a full one.
                ScriptManager.RegisterStartupScript(pnl_range_feature_edit, pnl_range_feature_edit.GetType(), "show_error", script.ToString(), True)

            End If

        End If

    End Sub


    Protected Sub btn_delete_feature_Click(sender As Object, e As EventArgs)

        Dim current_delete_button As Button = CType(sender, Button)
        Dim current_feature_id As Integer = CType(current_delete_button.CommandArgument, Integer)

        Dim current_feature As New range_feature(current_feature_id, True)

        Dim events As New events_controller
        ' The audit is prepared with the feature's dataset before delete, so the record's state
        ' before deletion is captured.
        events.prepare_audit(current_feature.audit_dataset, e)
        current_feature.delete()
        events.action_audit(Nothing, e)
        events.clear_audit(Nothing, e)

        populate_feature_list()
        populate_existing_features()

    End Sub

    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload

        Dim should_update As Boolean = False
        Dim postback_control As String = getPostBackControlID()

        ' A one-character ID, or an ID with exactly two underscore-separated parts whose second
        ' part is numeric, triggers the unlock. For example, "x_12" unlocks, while
        ' "btn_delete_feature" (three parts) and "auto" (one part) do not.
        If postback_control.Length = 1 Then
            should_update = True
        Else
            Dim parts As String() = postback_control.Split("_"c)
            If parts.Count = 2 AndAlso IsNumeric(parts(1)) Then should_update = True
        End If

        If should_update Then
            Dim unlocked_range As New range(item_id, False)
            unlocked_range.lock_timestamp = ""
            unlocked_range.lock_user_id = 0
            unlocked_range.Save()
        End If

    End Sub

    Private Function getPostBackControlID() As String
        Try
            Dim control As Control = Nothing

            ' first we will check the "__EVENTTARGET" because if post back made by the controls
            ' which used "_doPostBack" function also available in Request.Form collection.
            Dim controlName As String = Page.Request.Params("__EVENTTARGET")
            If (controlName IsNot Nothing) AndAlso (controlName <> String.Empty) Then
                control = Page.FindControl(controlName)
            Else
                ' if __EVENTTARGET is null, the control is a button type and we need to
                ' iterate over the form collection to find it

                Dim ctrlStr As String = String.Empty
                Dim c As Control = Nothing
                For Each ctl As String In Page.Request.Form
                    ' handle ImageButton controls ...
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ' Image buttons post their click coordinates as name.x and name.y, so the
                        ' suffix is removed to get the control name.
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If
                    If TypeOf c Is Button OrElse TypeOf c Is ImageButton Then
                        control = c
                        Exit For
                    End If
                Next ctl
            End If
            ' If no control was found, reading ID from Nothing throws. The catch then returns
            ' "auto", which never matches the unlock patterns in Page_Unload.
            getPostBackControlID = control.ID
        Catch ex As Exception
            getPostBackControlID = "auto"
        End Try


    End Function

End Class
