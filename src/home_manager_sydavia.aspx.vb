' Code-behind for a page that manages the ordered image list of a carousel, using the value 1 for
' the page both when reading carousel rows and when saving new ones. On first load it fills a
' drop-down of library images and binds a repeater of the current carousel rows. The add, move-up,
' move-down and delete handlers change rows and their display_order values, then re-run
' populate_existing_images, and populate_image_list where the "(in use)" tags may change, so the
' screen reflects the saved state.
Imports System.Web.UI.WebControls

Public Class home_manager_sydavia
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set only in btn_add_Click from Page.IsValid, and it decides whether the record is saved or
    ''' the error popup script is registered.
    ''' </summary>
    Dim form_error As Boolean

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            Dim controller As New events_controller()
            controller.set_nav_selection("home_manager_sydavia", e)

            ' Get images list
            populate_image_list()

            populate_existing_images()

        End If

    End Sub

    Public Sub populate_image_list()

        ' The list is rebuilt from scratch on every call, so the IndexOf checks below only guard
        ' against duplicates within this pass.
        lst_images.Items.Clear()

        ' Images list
        Dim images As New library_image_collection()
        images.get_all_index_items()
        ' carousel images already in use
        Dim current_image_order As New carousel_image_collection()
        current_image_order.get_carousel_images(1)

        ' Default item
        Dim li As New ListItem()
        li.Value = "0"
        li.Text = "Please choose …"

        ' ListItem equality compares both Value and Text, so an item counts as a duplicate only
        ' when both match.
        If lst_images.Items.IndexOf(li) = -1 Then
            lst_images.Items.Insert(0, li)
        End If

        For Each image As library_image In images

            Dim image_filename As String = String.Empty
            image_filename = image.image_filename

            If image.publish = 0 Then
                image_filename &= " (unpublished)"
            End If

            ' tag images that have already been inserted on another home page
            For Each carousel_image As carousel_image In current_image_order
                ' A carousel row's image_filename holds the library image ID (btn_add_Click stores
                ' lst_images.SelectedValue there), which is why it is compared with image.ID.
                If image.ID = carousel_image.image_filename Then
                    image_filename &= " (in use)"
                    Exit For
                End If
            Next

            Dim li_image As New ListItem()
            li_image.Value = image.ID
            li_image.Text = image_filename

            If lst_images.Items.IndexOf(li_image) = -1 Then
                lst_images.Items.Add(li_image)
            End If

        Next

        ' Set initial selected item
        lst_images.Items(0).Selected = True

    End Sub

    Public Sub populate_existing_images()

        Dim current_image_order As New carousel_image_collection()
        current_image_order.get_carousel_images(1)

        ' set image display order – all items in the collection will have one of 0, 1, or better, so this will only run once
        Dim missing_image_order As Boolean = False
        ' A single row with order 0 is enough to trigger renumbering of the whole list.
        For Each current_image As carousel_image In current_image_order
            If current_image.display_order = 0 Then
                missing_image_order = True
                Exit For
            End If
        Next
        If missing_image_order Then
            Dim item_order As Integer = 1
            ' Renumbers in collection order and saves each row, e.g. orders 0,0,5 become 1,2,3, so
            ' later calls find no 0 and skip this block.
            For Each current_image As carousel_image In current_image_order
                current_image.display_order = item_order
                current_image.Save()
                item_order += 1
            Next
        End If

        rpt_current_images.DataSource = current_image_order
        rpt_current_images.DataBind()

    End Sub

    Private Sub rpt_current_images_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_current_images.ItemDataBound

        ' With an empty data source only the footer is handled, showing the empty label; otherwise
        ' only data rows are filled.
        If CType(rpt_current_images.DataSource, IEnumerable).Cast(Of Object)().Count() = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                ' Display "empty list" label
                CType(e.Item.FindControl("lbl_images_empty"), Label).Visible = True
            End If

        ElseIf e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim row As carousel_image = e.Item.DataItem
            CType(e.Item.FindControl("lbl_image_name"), Label).Text = row.image_filename & ".jpg"
            CType(e.Item.FindControl("lbl_image_position"), Label).Text = String.Format("{0}%", row.image_position)
            CType(e.Item.FindControl("lbl_image_caption"), Label).Text = row.caption
            CType(e.Item.FindControl("lbl_image_link"), Label).Text = row.link
            ' Each row's buttons carry the row ID, which the click handlers read back from
            ' CommandArgument.
            CType(e.Item.FindControl("btn_image_up"), Button).CommandArgument = row.ID
            CType(e.Item.FindControl("btn_image_down"), Button).CommandArgument = row.ID
            CType(e.Item.FindControl("btn_delete_image"), Button).CommandArgument = row.ID
        End If

    End Sub

    ' Add image
    Private Sub btn_add_Click(sender As Object, e As EventArgs) Handles btn_add.Click

        ' Run all validators
        form_error = False
        If Not Page.IsValid Then
            form_error = True
        End If

        Dim new_image As New carousel_image(0, True)

        Dim controller As New events_controller()

        ' Audit steps run in order: prepare (no prior dataset for a new row), action with the
        ' saved row's dataset, then clear.
        controller.prepare_audit(Nothing, e)

        If Not form_error Then
            ' What is the display order of the record before which insert the current item?
            Dim display_order As Integer = 1
            Dim current_image_order As New carousel_image_collection()
            current_image_order.get_carousel_images(1)
            If current_image_order.Count <> 0 Then
                ' Takes the last row's order plus one, so it relies on the collection's last item
                ' holding the highest order; e.g. last order 4 gives 5, an empty list gives 1.
                display_order = CType(current_image_order(current_image_order.Count - 1), carousel_image).display_order + 1
            End If

            ' Update carousel images table
            new_image.active = 1
            new_image.page_id = 1
            new_image.image_filename = lst_images.SelectedValue
            new_image.caption = tb_caption.Text.Trim
            new_image.link = tb_link.Text.Trim
            new_image.image_position = CType(lst_image_positions.SelectedValue, Integer)
            new_image.display_order = display_order
            new_image.lock_timestamp = ""
            new_image.lock_user_id = 0
            ' Save returns the new record's ID, which is stored before the audit dataset is
            ' refreshed.
            new_image.ID = new_image.Save
            new_image.refresh_audit_dataset()

            controller.action_audit(new_image.audit_dataset, e)
            controller.clear_audit(Nothing, e)

            ' Generate web image for every change
            If lst_images.SelectedValue <> "0" Then
                Dim tools As New general_tools()
                tools.make_web_request(String.Format("{0}?iid={1}", Application("generate_web_image_uri"), CType(lst_images.SelectedValue.ToString.Trim, Integer)))
            End If

            ' Clear record data entry fields
            tb_caption.Text = String.Empty
            tb_link.Text = String.Empty
            lst_image_positions.ClearSelection()
            lst_image_positions.SelectedIndex = 5

            ' reload search results
            populate_existing_images()
            ' Rebuilt after the insert so the chosen image now shows the "(in use)" tag.
            populate_image_list()

        ElseIf form_error Then

            ' Everything has been validated and a form error exists - show error popup box
            Dim script_text As New System.Text.StringBuilder

            script_text.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")

            ' Registered through ScriptManager, so the popup script also runs after a partial
            ' postback.
            System.Web.UI.ScriptManager.RegisterStartupScript(Page, Page.GetType(), "show_error", script_text.ToString, True)

        End If

    End Sub

    ' Up image
    Protected Sub btn_image_up_Click(sender As Object, e As System.EventArgs)

        Dim selected_image_id As Integer = CType(CType(sender, Button).CommandArgument, Integer)
        Dim image As New carousel_image(selected_image_id, False)

        ' Swaps the row with its predecessor; a row already at order 1 is left alone. Example:
        ' selected order 3, the row at 2 becomes 3 and the selected row becomes 2.
        If image.display_order <> 1 Then
            Dim current_image_order As New carousel_image_collection()
            current_image_order.get_carousel_images(1)
            For Each current_image As carousel_image In current_image_order
                ' Check if item is before selected item
                If current_image.display_order = image.display_order - 1 Then
                    current_image.display_order = current_image.display_order + 1
                    current_image.Save()
                End If
                If current_image.ID = selected_image_id Then
                    current_image.display_order = current_image.display_order - 1
                    current_image.Save()
                End If
            Next

            ' reload search results
            populate_existing_images()

        End If

    End Sub

    ' Down image
    Protected Sub btn_image_down_Click(sender As Object, e As System.EventArgs)
        Dim selected_image_id As Integer = CType(CType(sender, Button).CommandArgument, Integer)
        Dim image As New carousel_image(selected_image_id, False)
        Dim current_image_order As New carousel_image_collection()
        current_image_order.get_carousel_images(1)
        ' The last row's order marks the bottom of the list; the selected row moves only when its
        ' order is below it.
        Dim last_image As carousel_image = current_image_order(current_image_order.Count - 1)

        ' Check if image is not at bottom of list
        If image.display_order < last_image.display_order Then
            For Each current_image As carousel_image In current_image_order
                If current_image.ID = selected_image_id Then
                    current_image.display_order = current_image.display_order + 1
                    current_image.Save()
                End If
                ' Check if item is after selected item
                If current_image.ID <> selected_image_id And current_image.display_order = image.display_order + 1 Then
                    current_image.display_order = current_image.display_order - 1
                    current_image.Save()
                End If
            Next

            ' reload search results
            populate_existing_images()

        End If

    End Sub

    ' Delete image
    Protected Sub btn_delete_image_Click(sender As Object, e As EventArgs)

        Dim btn_image_delete As Button = CType(sender, Button)

        ' CommandArgument is the row ID set in rpt_current_images_ItemDataBound.
        Dim selected_image As New carousel_image(btn_image_delete.CommandArgument, True)

        Dim controller As New events_controller()

        ' The existing row's dataset is captured before deletion, and action_audit is later called
        ' with Nothing because the row no longer exists.
        controller.prepare_audit(selected_image.audit_dataset, e)

        Dim current_image_order As New carousel_image_collection()
        current_image_order.get_carousel_images(1)
        Dim last_image As carousel_image = current_image_order(current_image_order.Count - 1)

        ' Check if image is not at bottom of list
        If selected_image.display_order < last_image.display_order Then
            ' Reorder list
            For Each current_image As carousel_image In current_image_order
                ' Check if item is after selected item
                If current_image.display_order > selected_image.display_order Then
                    current_image.display_order = current_image.display_order - 1
                    current_image.Save()
                End If
            Next
        End If

        selected_image.delete()

        controller.action_audit(Nothing, e)
        controller.clear_audit(Nothing, e)

        ' reload search results
        populate_existing_images()

        ' Refresh available image list
        populate_image_list()

    End Sub

End Class
