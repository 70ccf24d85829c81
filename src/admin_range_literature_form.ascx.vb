Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class admin_range_literature_form
    Inherits System.Web.UI.UserControl


    Public Property form_error As Boolean
    Public _item_id As Integer
    Public Property item_id() As Integer
        Get
            Return _item_id
        End Get
        Set(ByVal value As Integer)
            _item_id = value
        End Set
    End Property

    Private _range_id As String
    Public Property range_id() As String
        Get
            Return _range_id
        End Get
        Set(ByVal value As String)
            _range_id = value
        End Set
    End Property

    Public _locked_timestamp As String
    Public Property locked_timestamp() As String
        Get
            Return _locked_timestamp
        End Get
        Set(ByVal value As String)
            _locked_timestamp = value
        End Set
    End Property

    Public _save_mode As Integer
    Public Property save_mode() As Integer
        Get
            Return _save_mode
        End Get
        Set(ByVal value As Integer)
            _save_mode = value
        End Set
    End Property

    Public current_postback_control_id As String

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        save_mode = 1

        populate_literature_item_list()

        ' native timestamp captured in use to confirm correct version of data is being updated when user submits form:
        If IsDate(Me.hf_native_lock_timestamp.Value) = False Then
            Me.hf_native_lock_timestamp.Value = locked_timestamp
        End If

        populate_existing_literature_items()

    End Sub


    Public Sub populate_literature_item_list()
        Me.lst_literature_items.Items.Clear()
        Dim range_colln_id As Integer = Me.item_id

        'collections to support this function:
        Dim literature_resource_colln As New document_collection
        literature_resource_colln.get_documents_by_range_id(Me.item_id)

        Dim literature_item_colln As New range_literature_collection
        ' item_id is used as the range's ID for every lookup and save in this control.
        literature_item_colln.get_range_literature_items_by_range_id(Me.item_id)

        ' this module populates the list of items in the literature resources library,
        ' marking those already in use (per current range data).
        Dim li_placeholder As New ListItem
        li_placeholder.Value = "0"
        li_placeholder.Text = "Please choose …"
        ' ListItem equality compares both Value and Text, so the same ID and title is never added
        ' twice.
        If Me.lst_literature_items.Items.IndexOf(li_placeholder) = -1 Then
            Me.lst_literature_items.Items.Insert(0, li_placeholder)
        End If
        ' check if the resource is already in use
        For Each resrc As document In literature_resource_colln
            Dim item_name As String = String.Empty
            item_name = resrc.title
            For Each col_item As range_literature In literature_item_colln
                If resrc.ID = col_item.literature_id Then
                    ' The marker is appended once per document, even if it is linked more than
                    ' once.
                    item_name = item_name & " (in use)"
                    Exit For
                End If
            Next

            Dim li As New ListItem
            li.Value = CStr(resrc.ID)
            li.Text = item_name
            If Me.lst_literature_items.Items.IndexOf(li) = -1 Then
                Me.lst_literature_items.Items.Add(li)
            End If

        Next

        ' This removes any prior choices in dropdown:
        lst_literature_items.Items(0).Selected = True

    End Sub

    Public Sub populate_existing_literature_items()

        'bind literature items collection to repeater driving display of existing data to user:

        'collection of data, already hierachically organised:
        Dim range_literature_colln As New range_literature_collection
        range_literature_colln.get_range_literature_items_by_range_id(Me.item_id)

        ' may need to re-order the display in case of deletions:
        Dim need_to_resort As Boolean = False
        For Each lit_item As range_literature In range_literature_colln
            ' A zero order means the sequence needs renumbering. Gaps alone, such as 1,3,4, are
            ' left as they are.
            If lit_item.display_order = 0 Then
                need_to_resort = True
                Exit For
            End If
        Next

        If need_to_resort Then
            Dim i As Integer = 1
            ' This renumbers in collection order and saves each row. For example, 0,2,5 becomes
            ' 1,2,3.
            For Each lit_item As range_literature In range_literature_colln
                lit_item.display_order = i
                lit_item.Save()
                i = i + 1
            Next
        End If


        Me.rpt_literature_items.DataSource = range_literature_colln
        Me.rpt_literature_items.DataBind()

    End Sub

    Private Sub rpt_literature_items_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_literature_items.ItemDataBound
        ' The empty message lives in the footer and is shown only when the bound collection has no
        ' rows.
        If CType(Me.rpt_literature_items.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then
            ' no records
            If e.Item.ItemType = ListItemType.Footer Then
                Dim lbl As Label = e.Item.FindControl("lbl_literature_items_empty")
                lbl.Visible = True
            End If
        Else


            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                'populate regular items with their contacts
                Dim item As range_literature = e.Item.DataItem

                '---literature---
                Dim lbl_literature_item_title As Label = e.Item.FindControl("lbl_literature_item_title")
                lbl_literature_item_title.Text = item.lit_pdf_title

                Dim lbl_literature_item_pdf_filename As Label = e.Item.FindControl("lbl_literature_item_pdf_filename")
                lbl_literature_item_pdf_filename.Text = item.lit_pdf_original_filename

                Dim lbl_literature_item_file_date As Label = e.Item.FindControl("lbl_literature_item_file_date")
                If IsDate(item.lit_pdf_file_date) Then
                    ' The label text is not HTML-encoded, so the entity below renders as a dash
                    ' for a missing or invalid date.
                    lbl_literature_item_file_date.Text = CType(item.lit_pdf_file_date, Date).ToString("dd/MM/yyyy")
                Else
                    lbl_literature_item_file_date.Text = "&ndash;"
                End If

                Dim btn_literature_item_up As Button = e.Item.FindControl("btn_literature_item_up")
                ' These row buttons carry the range_literature ID. The click handlers read it back
                ' with CInt.
                btn_literature_item_up.CommandArgument = CStr(item.ID)

                Dim btn_literature_item_down As Button = e.Item.FindControl("btn_literature_item_down")
                btn_literature_item_down.CommandArgument = CStr(item.ID)

                Dim btn_delete_literature_item As Button = e.Item.FindControl("btn_delete_literature_item")
                btn_delete_literature_item.CommandArgument = CStr(item.ID)

            End If
        End If
    End Sub

    Protected Sub btn_literature_item_up_Click(sender As Object, e As EventArgs)
        Dim btn As Button = sender
        Dim item_id As Integer = CInt(btn.CommandArgument)
        'If order is 'one' then it's at the top; no need to redo this.
        Dim cur_item As New range_literature(item_id, False)
        ' An item already at order 1 is left where it is, and nothing is rebound.
        If cur_item.display_order <> 1 Then
            Dim range_literature_colln As New range_literature_collection
            range_literature_colln.get_range_literature_items_by_range_id(Me.item_id)
            For Each col_item As range_literature In range_literature_colln
                'for the position above item id, drop it one;
                If col_item.display_order = cur_item.display_order - 1 Then
                    col_item.display_order = col_item.display_order + 1
                    col_item.Save()
                End If
                'for the id itself, push it up one:
                If col_item.ID = item_id Then
                    col_item.display_order = col_item.display_order - 1
                    col_item.Save()
                End If
            Next
            'then fix the listing:
            populate_existing_literature_items()
        End If
    End Sub

    Protected Sub btn_literature_item_down_Click(sender As Object, e As EventArgs)
        Dim btn As Button = sender
        Dim item_id As Integer = CInt(btn.CommandArgument)
        'If order is the highest then we can't push down, so check for this:
        Dim cur_item As New range_literature(item_id, False)
        Dim range_literature_colln As New range_literature_collection
        range_literature_colln.get_range_literature_items_by_range_id(Me.item_id)
        ' This expects the collection to be sorted by display_order, so the last element holds the
        ' highest value. Count - 1 is valid only while the collection holds the clicked item.
        Dim highest_value_item As range_literature = DirectCast(range_literature_colln(range_literature_colln.Count - 1), range_literature)
        If cur_item.display_order < highest_value_item.display_order Then
            For Each col_item As range_literature In range_literature_colln
                'for the id itself, push it down one:
                If col_item.ID = item_id Then
                    col_item.display_order = col_item.display_order + 1
                    col_item.Save()
                End If
                'for the id below item id, bump it up one:
                If col_item.ID <> item_id And col_item.display_order = cur_item.display_order + 1 Then
                    col_item.display_order = col_item.display_order - 1
                    col_item.Save()
                End If
            Next
            'then fix the listing:
            populate_existing_literature_items()
        End If
    End Sub

    Protected Sub btn_delete_literature_item_Click(sender As Object, e As EventArgs)
        Dim btn As Button = sender

        Dim cur_item As New range_literature(CInt(btn.CommandArgument), True)

        Dim events As New events_controller
        ' The audit dataset is captured before the row is deleted, and it is actioned only after
        ' the delete.
        events.prepare_audit(cur_item.audit_dataset, e)

        'now we we just need to fix the ordering of the remaining items:
        Dim range_literature_colln As New range_literature_collection
        range_literature_colln.get_range_literature_items_by_range_id(Me.item_id)
        ' If the deleted item is the last one, no other order needs to change.
        Dim highest_value_item As range_literature = DirectCast(range_literature_colln(range_literature_colln.Count - 1), range_literature)
        If cur_item.display_order < highest_value_item.display_order Then
            For Each col_item As range_literature In range_literature_colln
                ' Later items close the gap. Deleting order 2 from 1..4 turns 3 and 4 into 2 and
                ' 3.
                If col_item.display_order > cur_item.display_order Then
                    col_item.display_order = col_item.display_order - 1
                    col_item.Save()
                End If
            Next
        End If

        cur_item.delete()

        events.action_audit(Nothing, e)
        events.clear_audit(Nothing, e)

        populate_existing_literature_items()
        populate_literature_item_list()

    End Sub


    Private Sub btn_edit_range_literature_add_Click(sender As Object, e As EventArgs) Handles btn_edit_range_literature_add.Click


        Me.form_error = False
        If Not (Page.IsValid) Then
            form_error = True
        End If

        ' establish new range_literature object:
        Dim new_range_literature As New range_literature(0, True)

        Dim events As New events_controller
        events.prepare_audit(Nothing, e)

        If Not form_error Then
            'then we just need to calculate the display order for the item:

            Dim max_order_index As Integer = 1
            Dim range_literature_colln As New range_literature_collection
            range_literature_colln.get_range_literature_items_by_range_id(Me.item_id)
            If range_literature_colln.Count <> 0 Then
                ' The new item goes after the current last one. With orders 1..3 it gets 4; an
                ' empty range gets 1.
                max_order_index = (DirectCast(range_literature_colln(range_literature_colln.Count - 1), range_literature)).display_order + 1
            End If

            With new_range_literature

                .active = 1
                .range_id = Me.item_id
                ' A value of "0" means the placeholder option was chosen.
                .literature_id = CInt(Me.lst_literature_items.SelectedValue)
                .display_order = max_order_index

                .lock_timestamp = ""
                .lock_user_id = 0

                ' Save returns the new record's ID, which is written back before the audit dataset
                ' is refreshed.
                .ID = .Save()

                new_range_literature.refresh_audit_dataset()

            End With

            events.action_audit(new_range_literature.audit_dataset, e)
            events.clear_audit(Nothing, e)

            'update the list of images:
            populate_existing_literature_items()
            populate_literature_item_list()
        Else
            If form_error Then
                Dim script As New Text.StringBuilder
                script.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
                ' The startup script is registered against a control inside the UpdatePanel, so it
                ' also runs on a partial postback.
                ScriptManager.RegisterStartupScript(Me.pnl_range_image_edit, Me.pnl_range_image_edit.GetType(), "show_error", script.ToString(), True)
            End If
        End If

    End Sub

    Private Sub btn_edit_range_literature_close_Click(sender As Object, e As EventArgs) Handles btn_edit_range_literature_close.Click

        Dim range_id As String = CStr(Me.item_id)

        Dim events As New events_controller
        events.clear_audit(Nothing, e)

        'get the native range object and unlock it:
        Dim cur_range As New range(Me.item_id, False)

        ' Clearing the timestamp and user releases the range's edit lock.
        cur_range.lock_timestamp = ""
        cur_range.lock_user_id = 0

        cur_range.Save()

        events.no_changes_saved_click(range_id, e)

    End Sub

    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        'if the unload is caused by a click that is NOT one of the standard 'X' viewport buttons (i.e. if the user
        ' clicked on 'restore') then we want to unlock the item as well:
        Dim unlock As Boolean = False

        Dim post_back_control_id As String = getPostBackControlID()

        ' A one-character control ID also counts as a click that should release the range's edit
        ' lock.
        If post_back_control_id.Length = 1 Then
            unlock = True
        End If

        If unlock = False Then
            'look for the string with an underscore followed by a numeric value:
            Dim a_vals() As String = post_back_control_id.Split("_"c)
            ' Only IDs with exactly one underscore and a numeric part after it, such as "name_3",
            ' trigger the unlock. "auto" has no underscore, so a failed lookup never unlocks the
            ' range.
            If a_vals.Count = 2 AndAlso IsNumeric(a_vals(1)) Then
                unlock = True
            End If
        End If

        If unlock = True Then

            Dim cur_range As New range(Me.item_id, False)
            cur_range.lock_timestamp = ""
            cur_range.lock_user_id = 0
            cur_range.Save()

        End If

    End Sub

    ''' <summary>
    ''' Gets the ID for the control which has cause a postback. Adapted
    ''' for this page to handle the repetatively numbered x and y co-ordinates
    ''' for the category image buttons.
    ''' I needed to add ctype(,Button) because I was getting double postbacks
    ''' due to the page recognising 'Form".EventTarget' value of "x" and then
    ''' binding the click a second time. Repeat the code for each control type
    ''' which you wish to specifically capture; use imagebutton as an example.
    ''' Not yet generic because we're not sure what is appropriate.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getPostBackControlID() As String

        Try

            ' Control Name when using an Image tag is ControlName.x or ControlName.y
            ' Where as the control Name when using as asp:image button is ControlName.
            ' There key difference is x and Y, if we can strip them off, we are fine.

            'is the control a button control or an image button?

            Dim ctrl As Control = Nothing

            Dim eventTarget As String = Me.Page.Request.Params("__EVENTTARGET")

            If eventTarget IsNot Nothing AndAlso eventTarget <> String.Empty Then
                ctrl = Me.Page.FindControl(eventTarget)
            Else

                Dim ctrlStr As String = String.Empty
                Dim c As Control = Nothing

                ' Buttons post their name as a form key rather than through __EVENTTARGET. Image
                ' buttons post "name.x" and "name.y", so the two-character suffix is stripped
                ' before the lookup. The first Button or ImageButton found wins.
                For Each ctl As String In Me.Page.Request.Form
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        c = Me.Page.FindControl(ctrlStr)
                    Else
                        c = Me.Page.FindControl(ctl)
                    End If

                    If TypeOf c Is Button OrElse TypeOf c Is ImageButton Then
                        ctrl = c
                        Exit For
                    End If
                Next

            End If

            ' If no Button or ImageButton is found, ctrl is Nothing, ctrl.ID throws, and the catch
            ' returns "auto".
            Return ctrl.ID

        Catch ex As Exception

            Return "auto"

        End Try

    End Function


End Class
