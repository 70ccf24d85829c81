' Lets an admin build the list of named units for one range, identified by item_id, where each
' unit points at an image file from the images/range_units folder. Every load rebuilds the image
' dropdown, marking files already used by a unit, and rebinds the repeater of existing units. The
' up, down and delete handlers rewrite display_order on the affected units and then rebind, while
' add appends a new unit after the last one. The range's lock, a timestamp plus a user id, is
' cleared by the close button and, at unload, when the postback control ID has a simple shape.
Imports System.IO
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class admin_range_unit_form
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Set by the add handler; true when page validation fails, which blocks the save and shows the
    ''' error popup instead.
    ''' </summary>
    Private _form_error As Boolean
    ''' <summary>
    ''' The range whose units are listed. It is used as the range id in every unit query, on each
    ''' new unit, and when the range lock is released.
    ''' </summary>
    Public _item_id As Integer
    ''' <summary>
    ''' Copied into hf_native_lock_timestamp on load whenever that hidden field does not already
    ''' hold a date.
    ''' </summary>
    Public _locked_timestamp As String

    Public _save_mode As Integer

    Private _range_id As String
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

    ''' <summary>
    ''' Runs on every request, postbacks included, before any button handler, so both the image list
    ''' and the repeater are rebuilt each time; handlers that change units rebind again afterwards.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        '' classic way!
        save_mode = 1
        tb_unit_name.Text = String.Empty

        populate_image_list()


        ' The hidden field keeps its value across postbacks, so an empty or unparseable value is
        ' replaced, while a field that already holds a date keeps it.
        If Not IsDate(hf_native_lock_timestamp.Value) Then
            hf_native_lock_timestamp.Value = locked_timestamp
        End If

        populate_existing_images()

    End Sub


    ''' <summary>
    ''' Lists every file directly inside images/range_units, each with its file name as value, after
    ''' a placeholder whose value is "0". A missing folder leaves only the placeholder.
    ''' </summary>
    Public Sub populate_image_list()

        lst_images.Items.Clear()

        Dim range_unit_list As New range_unit_collection
        range_unit_list.get_range_units_by_range_id(item_id)

        Dim the_range_unit_image_folder As String = Server.MapPath("~/images/range_units")

        Dim list As New List(Of String)
        Dim files As FileInfo()
        Dim file As FileInfo
        Dim di As DirectoryInfo = New DirectoryInfo(the_range_unit_image_folder)

        If di.Exists Then
            files = di.GetFiles()
            For Each file In files
                list.Add(file.Name.ToString())

            Next
        End If

        Dim choose_item As New ListItem
        choose_item.Value = "0"
        choose_item.Text = "Please choose …"

        ' The items were cleared just above, so this lookup always returns -1 and the placeholder
        ' always lands at index 0.
        If lst_images.Items.IndexOf(choose_item) = -1 Then
            lst_images.Items.Insert(0, choose_item)
        End If

        For Each file_name As String In list
            Dim item_text As String = file_name

            ' Each file is checked against every unit of the range, so the cost grows as files
            ' times units.
            For Each range_unit As range_unit In range_unit_list

                If file_name = range_unit.image_filename Then
                    ' The suffix goes into the Text only, so a picture in use still posts its own
                    ' file name, shown for example as "a.jpg (in use)".
                    item_text = file_name & " (in use)"
                    Exit For 'and get back to the next file_name_list value
                End If

            Next

            Dim list_item As New ListItem()
            list_item.Value = file_name
            list_item.Text = item_text

            'check it is not already added
            If lst_images.Items.IndexOf(list_item) = -1 Then
                ' Add item to our listbox.
                lst_images.Items.Add(list_item)
            End If

        Next

        ' Select first item.
        lst_images.Items(0).Selected = True

    End Sub


    ''' <summary>
    ''' Loads the range's units and, if any has display_order 0, renumbers every unit from 1 in
    ''' collection order and saves each before binding the repeater.
    ''' </summary>
    Public Sub populate_existing_images()


        Dim range_unit_list As New range_unit_collection
        range_unit_list.get_range_units_by_range_id(item_id)

        Dim display_order_missing As Boolean = False

        For Each range_unit As range_unit In range_unit_list

            If range_unit.display_order = 0 Then
                display_order_missing = True
                Exit For
            End If

        Next

        ' Example: orders 0, 2, 3 become 1, 2, 3; units that already had a number are renumbered
        ' too.
        If display_order_missing Then
            ' do some display order fun
            Dim display_order_int As Integer = 1
            For Each range_unit As range_unit In range_unit_list
                range_unit.display_order = display_order_int
                range_unit.Save()
                display_order_int += 1
            Next

        End If



        rpt_images.DataSource = range_unit_list
        rpt_images.DataBind()

    End Sub

    Private Sub rpt_images_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_images.ItemDataBound


        ' The data source is enumerated again for each repeater item; when it is empty only the
        ' footer matters, and it reveals the empty-list label.
        If CType(rpt_images.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then

            If e.Item.ItemType = ListItemType.Footer Then

                Dim lbl_images_empty As Label = e.Item.FindControl("lbl_images_empty")
                lbl_images_empty.Visible = True
            End If

        Else
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

                Dim ru As range_unit = e.Item.DataItem

                Dim lbl_unit_name As Label = e.Item.FindControl("lbl_unit_name")
                lbl_unit_name.Text = ru.name

                Dim lbl_image_name As Label = e.Item.FindControl("lbl_image_name")
                lbl_image_name.Text = ru.image_filename

                Dim btn_image_up As Button = e.Item.FindControl("btn_image_up")
                ' The unit ID rides on each row button as CommandArgument, which is how the up,
                ' down and delete handlers know which unit was clicked.
                btn_image_up.CommandArgument = ru.ID

                Dim btn_image_down As Button = e.Item.FindControl("btn_image_down")
                btn_image_down.CommandArgument = ru.ID

                Dim btn_delete_image As Button = e.Item.FindControl("btn_delete_image")
                btn_delete_image.CommandArgument = ru.ID

            End If

        End If

    End Sub


    ''' <summary>
    ''' Swaps the clicked unit with the unit one position above it. Example: clicked unit at 3 moves
    ''' to 2 and the unit at 2 moves to 3. A unit already at 1 is left alone and nothing is rebound.
    ''' </summary>
    Protected Sub btn_image_up_Click(sender As Object, e As EventArgs)

        Dim btn As Button = sender
        Dim range_unit_ID As Integer = btn.CommandArgument


        Dim range_unit As New range_unit(range_unit_ID, False)

        If range_unit.display_order <> 1 Then

            Dim range_unit_list As New range_unit_collection
            range_unit_list.get_range_units_by_range_id(item_id)

            For Each range_unit_iterator As range_unit In range_unit_list
                ' The comparison uses the separately loaded copy, whose order does not change
                ' during the loop, so the neighbour test always uses the original position.
                If range_unit_iterator.display_order = range_unit.display_order - 1 Then
                    range_unit_iterator.display_order = range_unit_iterator.display_order + 1
                    range_unit_iterator.Save()

                End If

                If range_unit_iterator.ID = range_unit_ID Then
                    range_unit_iterator.display_order = range_unit_iterator.display_order - 1
                    range_unit_iterator.Save()

                End If

            Next

            populate_existing_images()

        End If


    End Sub

    ''' <summary>
    ''' Mirror of the up handler: the clicked unit moves one place down and the unit below takes its
    ''' old place, unless the clicked unit's order is not less than that of the collection's last
    ''' element.
    ''' </summary>
    Protected Sub btn_image_down_Click(sender As Object, e As EventArgs)

        Dim btn As Button = sender
        Dim range_unit_ID As Integer = btn.CommandArgument

        Dim range_unit As New range_unit(range_unit_ID, False)

        Dim range_unit_list As New range_unit_collection
        range_unit_list.get_range_units_by_range_id(item_id)
        ' The last element of the collection is taken as the bottom of the order.
        Dim range_unit_last As range_unit = range_unit_list(range_unit_list.Count - 1)

        If range_unit.display_order < range_unit_last.display_order Then
            For Each range_unit_iterator As range_unit In range_unit_list
                If range_unit_iterator.ID = range_unit_ID Then
                    range_unit_iterator.display_order = range_unit_iterator.display_order + 1
                    range_unit_iterator.Save()
                End If
                ' The ID check stops the clicked unit, just incremented to its neighbour's number,
                ' from also matching the neighbour test in the same pass. Example: clicked at 2 of
                ' 3 becomes 3, the unit at 3 becomes 2.
                If range_unit_iterator.ID <> range_unit_ID And range_unit_iterator.display_order = range_unit.display_order + 1 Then
                    range_unit_iterator.display_order = range_unit_iterator.display_order - 1
                    range_unit_iterator.Save()

                End If

            Next

            populate_existing_images()

        End If


    End Sub

    ''' <summary>
    ''' Deletes a unit, closing the gap in display_order, and wraps the change in an audit: prepare
    ''' with the unit's dataset before any change, then action and clear after the delete. Both
    ''' lists are rebound so the "(in use)" marks update.
    ''' </summary>
    Protected Sub btn_delete_image_Click(sender As Object, e As EventArgs)

        Dim btn As Button = sender
        Dim m_range_unit As New range_unit(btn.CommandArgument, True)


        Dim con As New events_controller


        con.prepare_audit(m_range_unit.audit_dataset, e)


        Dim range_unit_list As New range_unit_collection
        range_unit_list.get_range_units_by_range_id(item_id)
        Dim range_unit_last As range_unit = range_unit_list(range_unit_list.Count - 1)

        ' Example: deleting 2 of 1..4 moves 3 to 2 and 4 to 3; deleting the last unit shifts
        ' nothing.
        If m_range_unit.display_order < range_unit_last.display_order Then
            For Each range_unit_iterator As range_unit In range_unit_list
                If range_unit_iterator.display_order > m_range_unit.display_order Then
                    range_unit_iterator.display_order = range_unit_iterator.display_order - 1
                    range_unit_iterator.Save()
                End If
            Next
        End If

        m_range_unit.delete()
        con.action_audit(Nothing, e)

        con.clear_audit(Nothing, e)

        populate_existing_images()
        populate_image_list()

    End Sub

    ''' <summary>
    ''' Adds a unit named from the text box with the chosen image, placed after the current last
    ''' unit. The audit is prepared with no dataset, and after the save the new record's dataset is
    ''' refreshed and handed to action_audit.
    ''' </summary>
    Private Sub btn_edit_range_unit_add_Click(sender As Object, e As EventArgs) Handles btn_edit_range_unit_add.Click
        form_error = False

        'any thing that's not good, stop below.

        If Me.Page.IsValid = False Then
            form_error = True
        End If

        Dim the_range_unit As New range_unit(0, True)
        Dim con As New events_controller

        con.prepare_audit(Nothing, e)

        If form_error = False Then

            Dim display_order_int As Integer = 1

            Dim range_unit_list As New range_unit_collection
            range_unit_list.get_range_units_by_range_id(item_id)

            'number them as we go up
            If range_unit_list.Count = 0 Then
                'first image, OK 1
            Else
                ' Example: if the last unit has order 5 the new one gets 6; an empty range starts
                ' at 1.
                Dim range_unit_this As range_unit = range_unit_list(range_unit_list.Count - 1)
                display_order_int = range_unit_this.display_order + 1
            End If

            the_range_unit.active = 1
            the_range_unit.range_id = item_id
            the_range_unit.name = tb_unit_name.Text.Trim
            the_range_unit.image_filename = lst_images.SelectedValue
            the_range_unit.display_order = display_order_int
            the_range_unit.lock_timestamp = ""
            the_range_unit.lock_user_id = 0


            ' Save returns the new record's ID, which the refresh of the audit dataset then works
            ' from.
            the_range_unit.ID = the_range_unit.Save()

            the_range_unit.refresh_audit_dataset()
            con.action_audit(the_range_unit.audit_dataset, e)

            con.clear_audit(Nothing, e)

            tb_unit_name.Text = String.Empty

            populate_existing_images()
            populate_image_list()

        Else

            'don't save.

            If form_error = True Then

                Dim javascript As New StringBuilder

                javascript.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")

                ' Registering against the panel lets the popup script run after the response,
                ' including a partial update; the "show_error" key keeps it to one copy per
                ' response.
                ScriptManager.RegisterStartupScript(pnl_range_unit_edit, pnl_range_unit_edit.GetType(), "show_error", javascript.ToString(), True)

            End If

        End If


    End Sub


    ''' <summary>
    ''' Clears the audit, releases the range lock by blanking its timestamp and user id and saving,
    ''' then reports via no_changes_saved_click.
    ''' </summary>
    Private Sub btn_edit_range_unit_close_Click(sender As Object, e As EventArgs) Handles btn_edit_range_unit_close.Click


        ' The Integer item_id is converted implicitly to its text form for the message.
        Dim messageText As String = item_id


        'log events
        Dim con As New events_controller

        'basic, do not audit, just log actions - we logged save etc, maybe some filters / sorting too, that's it

        con.clear_audit(Nothing, e)

        Dim m_range As New range(item_id, False)

        'unlock the range
        m_range.lock_timestamp = ""
        m_range.lock_user_id = 0

        m_range.Save()

        'give feedback
        con.no_changes_saved_click(messageText, e)

        'you just want to unlock the page for other users and for the same user

    End Sub

    ''' <summary>
    ''' Runs at the end of every request and decides from the postback control's ID whether to
    ''' release the range lock.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload

        'here's where we unwind the mess.

        Dim mark_as_unlocked As Boolean = False

        Dim clicked_control_id As String
        clicked_control_id = getPostBackControlID()


        ' most of the time, well some of the time, the ID is simple, so we don't even need the New control object it seems
        ' too much hassle! only do that when necessary. 

        If clicked_control_id.Length = 1 Then 'simple id, the code just retrieves the ID however matching complex ids would be slow.
            'simple id, no code needed
            mark_as_unlocked = True

        Else

            Dim trail_id() As String
            trail_id = clicked_control_id.Split("_")
            If trail_id.Count = 2 AndAlso (IsNumeric(trail_id(1))) Then
                'complex dynamically added id, in a simple way, all about the trailing number — no code needed.
                mark_as_unlocked = True
            End If
            'complex dynamically added id, but number is not last component
        End If


        If mark_as_unlocked Then
            'unlock the record for other users or the same user with another session
            Dim m_range As New range(item_id, False)
            m_range.lock_timestamp = ""
            m_range.lock_user_id = 0
            m_range.Save()

        End If

    End Sub


    ''' <summary>
    ''' Finds the control that caused the postback: the __EVENTTARGET form field when present,
    ''' otherwise the first form key that resolves to a Button or ImageButton. Any exception yields
    ''' "auto".
    ''' </summary>
    Private Function getPostBackControlID() As String

        Dim ctrl_id As String

        Try


            Dim control As Control = Nothing

            ' first we will check the "__EVENTTARGET" because if post back made by the controls
            ' which used "_doPostBack" function also available in Request.Form collection.
            Dim ctrlname As String = Page.Request.Params("__EVENTTARGET")
            If ctrlname IsNot Nothing AndAlso ctrlname <> String.Empty Then
                control = Page.FindControl(ctrlname)
                ' if __EVENTTARGET is null, the control is a button type and we need to
                ' iterate over the form collection to find it
            Else
                Dim ctrlStr As [String] = String.Empty
                Dim c As Control = Nothing
                For Each ctl As [String] In Page.Request.Form
                    ' handle ImageButton they having an additional "quasi-property" in their Id which identifies
                    ' mouse x and y coordinates
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ' Example: the key "btn_go.x" becomes "btn_go" before the lookup.
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If
                    If TypeOf c Is Button OrElse TypeOf c Is ImageButton Then
                        control = c
                        Exit For
                    End If
                Next
            End If

            ' When no control matched, control is Nothing and this throws, which the Catch turns
            ' into "auto".
            ctrl_id = control.ID

        Catch ex As Exception
            ctrl_id = "auto"
        End Try

        Return ctrl_id

    End Function

End Class
