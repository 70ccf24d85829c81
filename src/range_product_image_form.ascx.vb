#Region " Imports "

Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region

Public Class admin_range_product_image_form
    Inherits System.Web.UI.UserControl

    Private _form_error as boolean
    Public _item_id As Integer
    Private _range_id As String
    Public _locked_timestamp As String
    Public _save_mode As Integer
    Public current_postback_control_id As String

    Public Property form_error As Boolean
        Get
            Return _form_error
        End Get
        Set(value As Boolean)
            _form_error = value
        End Set
    End Property


    Public Property item_id As Integer
        Get
            Return _item_id
        End Get
        Set(value As Integer)
            _item_id = value
        End Set
    End Property


    Public Property range_id As String
        Get
            Return _range_id
        End Get
        Set(value As String)
            _range_id = value
        End Set
    End Property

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

#Region " Page Events "

    Private Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        Me.save_mode = 1

        ' note - range_id is passed from parent page

        Me.tb_range_door_name.Text = String.Empty
        Me.cb_edit_range_door_search_image.Checked = false

        populate_image_list()

        ' Populate hidden value holding lock timestamp
        If Not IsDate(Me.hf_native_lock_timestamp.Value) Then
            ' A hidden field keeps its posted value, so the lock timestamp from the first load
            ' survives postbacks and is only filled when it does not yet hold a date.
            Me.hf_native_lock_timestamp.Value = Me.locked_timestamp
        End If

        populate_existing_doors()

    End Sub

    Public Sub populate_image_list()
        ' most of the actions taken here will look familiar
        ' and for a very good reason to, copied from the parent class!
        ' Populate library image list control

        ' make sure data is purged before each repopulation
        Dim ctrl_data As Integer
        Me.lst_images.Items.Clear()

        Dim img_collection As New library_image_collection

        ' This bit of code pulls in only those images that we don't already have
        ctrl_data = Me.item_id
        img_collection.get_library_images_by_range(ctrl_data)

        ' add those already selected so they can be excluded! 
        Dim range_collection As New range_product_image_collection
        range_collection.get_range_product_images_by_range_id(ctrl_data)

        Dim li_dummy As New System.Web.UI.WebControls.ListItem
        ' The placeholder value "0" is the one that the add handler treats as no image chosen.
        li_dummy.Value = "0"
        li_dummy.Text = "Please choose …"
        If Me.lst_images.Items.IndexOf(li_dummy) = -1 Then
            Me.lst_images.Items.Insert(0, li_dummy)
        End If

        For Each img As library_image In img_collection

            Dim include_file As Boolean = False
            For Each obj As range_product_image In range_collection
                ' image_filename on a range image holds the library image ID as text, set from
                ' lst_images.SelectedValue when an image is added. CDbl throws if the stored value
                ' is not numeric.
                If img.ID = CDbl(obj.image_filename) Then
                    include_file = True
                    Exit For
                End If
            Next

            If Not include_file Then
                ' Insert the image into the dropdown list control
                Dim li_test As New System.Web.UI.WebControls.ListItem
                li_test.Value = CStr(img.ID)
                li_test.Text = img.image_filename
                If Me.lst_images.Items.IndexOf(li_test) = -1 Then
                    Me.lst_images.Items.Add(li_test)
                End If
            End If

        Next

        ' Select the dummy item at index 0
        Me.lst_images.Items(0).Selected = True

    End Sub

    Public Sub populate_existing_doors()

        Dim range_collection As New range_product_image_collection
        range_collection.get_range_product_images_by_range_id(Me.item_id)

        ' Check to see if we have any entries without a display order (which only occurs with legacy databases)
        Dim requires_display_order_update As Boolean = False
        For Each obj As range_product_image In range_collection
            If obj.display_order = 0 Then requires_display_order_update = True : Exit For
        Next

        ' Any zero order causes every item to be renumbered 1..n in collection order and saved.
        ' For example, orders 0, 0, 3 become 1, 2, 3.
        If requires_display_order_update Then
            Dim i As Integer = 1
            ' Iterate through each item (range_product_image) in collection and set display order and save
            For Each obj As range_product_image In range_collection
                obj.display_order = i
                obj.Save()
                i += 1
            Next
        End If

        ' Bind to repeater
        Me.rpt_range_doors.DataSource = range_collection
        Me.rpt_range_doors.DataBind()

    End Sub

    Private Sub rpt_range_doors_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_range_doors.ItemDataBound

        ' First, let's make sure we have some rows to work with …
        If CType(Me.rpt_range_doors.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then

            ' Empty items are still classified as items inside a repeater
            ' so we need to check the control specific datatype
            If e.Item.ItemType = ListItemType.Footer Then ' ...only add text to the footer

                Dim lbl_output_empty As Label
                ' Show that the collection has no records
                lbl_output_empty = CType(e.Item.FindControl("lbl_doors_empty"), Label)
                lbl_output_empty.Visible = True

            End If

        Else ' ie.Count > 0

            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then ' Add the items ...

                Dim door As range_product_image = CType(e.Item.DataItem, range_product_image)

                Dim lbl_door_name As Label
                lbl_door_name = CType(e.Item.FindControl("lbl_door_name"), Label)
                lbl_door_name.Text = door.name

                Dim lbl_door_image_name As Label
                lbl_door_image_name = CType(e.Item.FindControl("lbl_door_image_name"), Label)
                ' The stored value is shown with ".jpg" appended; it is not changed in storage.
                lbl_door_image_name.Text = door.image_filename & ".jpg"

                Dim lbl_door_image_search As Label
                lbl_door_image_search = CType(e.Item.FindControl("lbl_door_image_search"), Label)
                if door.search_image = 1 Then
                    lbl_door_image_search.Visible = true
                Else
                    lbl_door_image_search.Visible = false
                End If

                Dim btn_image_up As Button
                btn_image_up = CType(e.Item.FindControl("btn_image_up"), Button)
                btn_image_up.CommandArgument = CStr(door.ID)

                Dim btn_image_down As Button
                btn_image_down = CType(e.Item.FindControl("btn_image_down"), Button)
                btn_image_down.CommandArgument = CStr(door.ID)

                Dim btn_delete_door As Button
                btn_delete_door = CType(e.Item.FindControl("btn_delete_door"), Button)
                btn_delete_door.CommandArgument = CStr(door.ID)

            End If

        End If


    End Sub

    Protected Sub btn_image_up_Click(sender As Object, e As EventArgs)

        Dim id As integer = CType(sender, Button).CommandArgument
        Dim door As new range_product_image(id, false)

        ' First of all, check whether the door is already at the top, but sanity checking revealed 1 counts as top too
        If door.display_order <> 1 Then

            ' if not then ...

            ' Create range_product_image_collection object and get all related records
            Dim collection As New range_product_image_collection
            collection.get_range_product_images_by_range_id(Me.item_id)

            ' Iterate through each item (range_product_image) in collection
            For Each obj As range_product_image In collection
                ' door keeps the order read before the loop, so both tests compare against the
                ' original value. This swap test must come before the ID test; in the other order
                ' the moved item would reach door.display_order - 1, match here and be raised
                ' back. For example, moving order 3 up: the old 2 becomes 3 and the item becomes
                ' 2.
                If obj.display_order = (door.display_order -1) Then ' found the item we want to swap positions with
                    obj.display_order += 1
                    obj.Save()
                End If
                If obj.ID = id Then ' found the item we want to move up one space
                    obj.display_order -= 1
                    obj.Save()
                End If
            Next

            ' Repopulate existing doors
            populate_existing_doors()

        End If

    End Sub

    Protected Sub btn_image_down_Click(sender As Object, e As EventArgs)

        Dim id As integer = CType(sender, Button).CommandArgument
        Dim door As New range_product_image(id, false)

        ' First of all, check whether the door is already at the bottom
        ' Easiest done by comparing with the display_order of the last image

        ' Create range_product_image_collection object and get all related records
        Dim collection As New range_product_image_collection
        collection.get_range_product_images_by_range_id(Me.item_id)

        Dim range_next As range_product_image = collection.Cast(Of Object).ElementAtOrDefault(collection.Count - 1)

        ' This assumes the last item in the collection carries the highest display order.
        If door.display_order < range_next.display_order Then

            ' if not then ...

            ' Iterate through each item (range_product_image) in collection
            For Each obj As range_product_image In collection
                If obj.ID = id Then ' found the item we want to move down one space
                    obj.display_order += 1
                    obj.Save()
                End If
                ' The ID check is needed because the moved item has already been raised to
                ' door.display_order + 1 earlier in this same pass, so without it the item would
                ' match here and be lowered straight back. For example, moving order 2 down: the
                ' item goes 2 to 3 and the old 3 goes to 2.
                If obj.ID <> id And obj.display_order = (door.display_order + 1) Then ' found the item we want to swap positions with
                    obj.display_order -= 1
                    obj.Save()
                End If
            Next

            ' Repopulate existing doors
            populate_existing_doors()

        End If

    End Sub

    Protected Sub btn_delete_door_Click(sender As Object, e As EventArgs)

        Dim btn As Button = CType(sender, Button)
        Dim rpi As New range_product_image(CType(btn.CommandArgument, Integer), True)

        Dim ctrl_events As New events_controller
        ' The audit is prepared from the record before deletion so that its old state is captured.
        ctrl_events.prepare_audit(rpi.audit_dataset, e)

        ' Now we've logged the audit event, let's work out the order of the images
        Dim range_product_image_col As New range_product_image_collection
        range_product_image_col.get_range_product_images_by_range_id(Me.item_id)

        ' check whether the door is already at the bottom
        ' Easiest done by comparing with the display_order of the last image
        Dim range_next As range_product_image = range_product_image_col.Cast(Of Object).ElementAtOrDefault(range_product_image_col.Count - 1)

        ' Later items shift down by one to close the gap left by the deleted item. For example,
        ' deleting order 2 of 1..4 turns 3 and 4 into 2 and 3. Nothing shifts when the deleted
        ' item is last.
        If rpi.display_order < range_next.display_order Then
            For Each obj As range_product_image in range_product_image_col
                If obj.display_order > rpi.display_order Then
                    obj.display_order -= 1
                    obj.Save()
                End If
            Next

        End If

        ' delete range image
        rpi.delete()

        ' complete audit trail
        ctrl_events.action_audit(Nothing, e)

        ' clear the current audit dataset
        ctrl_events.clear_audit(Nothing, e)

        ' Repopulate image list
        populate_image_list()

        ' Repopulate existing doors
        populate_existing_doors()

    End Sub

    Private Sub btn_edit_range_door_close_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_edit_range_door_close.Click

        Dim ID As String = CStr(Me.item_id)
        Dim ctrl_events As New events_controller

        ' clear the current audit dataset
        ctrl_events.clear_audit(Nothing, e)

        ' release lock
        Dim rng As New range(item_id, False)
        ' Blanking the timestamp and setting the user to 0 releases the range's edit lock.
        rng.lock_timestamp = ""
        rng.lock_user_id = 0
        rng.Save()

        ' Add an event item for the close action - no audit item
        ctrl_events.no_changes_saved_click(ID, e)
    End Sub

    Private Sub btn_edit_range_door_add_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_edit_range_door_add.Click
        ' Clear any error state
        form_error = false
        Dim ctrl_data As Integer

        ' Check form
        ctrl_data = item_id
        If Not Page.IsValid Then form_error = true
        Dim rpi As New range_product_image(0, True)

        ' add a dummy event for the initial state of the item to track against
        Dim ctrl_events As New events_controller
        ctrl_events.prepare_audit(Nothing, e)

        If Not form_error Then
            If cb_edit_range_door_search_image.Checked Then
                ' need to clear any other search images
                Dim rpi_images As New range_product_image
                ' Other search images for the range are cleared first, which keeps at most one
                ' image marked as the search image.
                rpi_images.reset_range_product_image_search_image_owner(ctrl_data)
            End If
            ' get max display order and add 1 (or set to 1 if no record)
            Dim display_order As Integer = 1
            Dim collection As New range_product_image_collection
            collection.get_range_product_images_by_range_id(Me.item_id)
            If collection.Count <> 0 Then
                ' The new item goes after the last one. If the last item has order 4, the new one
                ' gets 5.
                Dim collRCP As range_product_image = collection.Cast(Of Object).ElementAtOrDefault(collection.Count - 1)
                display_order = collRCP.display_order + 1
            End If

            ' load in the data to our object
            With rpi
                .active = 1
                .range_id = ctrl_data
                .image_filename = Me.lst_images.SelectedValue
                .name = Me.tb_range_door_name.Text.Trim
                ' Convert.ToInt32 turns True into 1 and False into 0, matching the search_image =
                ' 1 test used when binding the rows.
                .search_image = Convert.ToInt32(Me.cb_edit_range_door_search_image.Checked)
                .display_order = display_order
                .lock_timestamp = ""
                .lock_user_id = 0
                .Save()
                ' The audit dataset is refreshed after Save so the audit trail records the stored
                ' values.
                .refresh_audit_dataset()
            End With

            'Add an event item for the action, pushing the new value onto the audit trail
            ctrl_events.action_audit(rpi.audit_dataset, e)
            ' clear the current audit dataset
            ctrl_events.clear_audit(Nothing, e)

            ' Call web app to generate web-optimized facelift images for the newly-selected library image(s)
            If Me.lst_images.SelectedValue <> "0" Then
                Dim p As New general_tools
                ' The request only goes out when a real image is selected, never for the
                ' placeholder "0". The URL has the form "<generate_web_image_uri>?iid=42", using
                ' the selected library image ID.
                p.make_web_request(String.Format("{0}?iid={1}", Application("generate_web_image_uri"), CInt(Me.lst_images.SelectedValue.ToString.Trim)))
            End If

            ' Repopulate existing items and product image list
            Me.populate_image_list()
            Me.populate_existing_doors()

            ' Reset controls
            Me.tb_range_door_name.Text = String.Empty
            Me.cb_edit_range_door_search_image.Checked = false

        ElseIf form_error Then

            Dim str As New Text.StringBuilder
            str.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ' The script is registered against the panel so that it also runs on partial postbacks
            ' from the UpdatePanel.
            ScriptManager.RegisterStartupScript(Me.pnl_range_door_edit, Me.pnl_range_door_edit.GetType(), "show_error", str.ToString, True)

        End If
    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload

        ' any unsaved lock that is live, release but only if it is not a postback from upload
        Dim release_lock As Boolean = False

        ' The lock is released only when the control ID is one character long, or has exactly two
        ' underscore-separated parts with a numeric second part, such as "x_3". IDs like
        ' "btn_image_up" split into more parts, and "auto" splits into one, so those requests keep
        ' the lock.
        Dim postBackControlID As String = getPostBackControlID()

        ' if postback is not from upload or edit button, release lock
        If postBackControlID.Length = 1 Then release_lock = True

        If Not release_lock Then

            Dim strArray() As String = postBackControlID.Split("_"c)
            If strArray.Count = 2 Then
                If IsNumeric(strArray(1)) Then
                    release_lock = True
                End If
            End If

        End If

        If release_lock Then
            ' if unsaved release any lock added to this item
            Dim rng As New range(item_id, False)
            rng.lock_timestamp = ""
            rng.lock_user_id = 0
            rng.Save()
        End If

    End Sub

    Private Function getPostBackControlID() As String

        Try
            Dim ctl As Control = Nothing

            ' Requested Control for PostBack
            Dim ctlName As String
            ctlName = Me.Page.Request.Params("__EVENTTARGET")
            If (Not ctlName Is Nothing) AndAlso ctlName <> String.Empty Then
                ctl = Me.Page.FindControl(ctlName)
            Else
                ' try to locate the associated control
                Dim ctlStrLocate As String = [String].Empty
                Dim ctlTemp As Control = Nothing
                ' Plain Buttons leave __EVENTTARGET empty and post only their own name as a form
                ' key, so each form key is tried as a control name.
                For Each ctlStr As String In Me.Page.Request.Form
                    ' handle ImageButton they having an additional "quasi-property"
                    If ctlStr.EndsWith(".x") OrElse ctlStr.EndsWith(".y") Then
                        ' An ImageButton posts "name.x" and "name.y" coordinates, so the
                        ' two-character suffix is dropped before the lookup.
                        ctlStrLocate = ctlStr.Substring(0, ctlStr.Length - 2)
                        ctlTemp = Me.Page.FindControl(ctlStrLocate)
                    Else
                        ctlTemp = Me.Page.FindControl(ctlStr)
                    End If
                    If TypeOf ctlTemp Is Button OrElse TypeOf ctlTemp Is ImageButton Then
                        ctl = ctlTemp
                        Exit For
                    End If
                Next
            End If
            ' This is the short ID, not the UniqueID. When no control is found, ctl is Nothing and
            ' this line throws, which falls through to "auto". That happens on a first load with
            ' no posted form.
            Return ctl.ID
        Catch ex As Exception
            ' Any failure returns "auto", which Page_Unload treats as a reason to keep the lock.
            Return "auto"
        End Try

    End Function


#End Region

End Class
