' Manages the fader images of one project, identified by item_id, keeping database records and the
' folders under images/your_projects/<item_id> in step. Each load rebuilds the upload-folder
' dropdown, binds the project's image records to a repeater and shows the add panel only when the
' project's image folder exists. Applying an upload folder replaces every record and file: images
' are resized into fullsize, saved as records, renamed to <id>.jpg, and then thumbnails are made
' from them. Removing an image moves its two files into unused folders as <id>_<original name>,
' and the add button can bring them back under a new id. Up and down buttons swap display_order
' with a neighbour, and unloading the control clears the project's edit lock for some requests.
Imports System.IO
Imports System.Data
Imports System.Text
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Imaging

Public Class admin_your_project_fader_image_form
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Reset to False at the start of each form click handler; when it ends True, the handler
    ''' registers a script that shows the error popup instead of changing anything.
    ''' </summary>
    Private _form_error As Boolean
    ''' <summary>
    ''' Every folder path and record query in this control is built from this value. Page_Load
    ''' already reads it, so it has to be assigned before the Load event.
    ''' </summary>
    Public _item_id As Integer
    Public _locked_timestamp As String
    Public _save_mode As Integer
    Public current_postback_control_id As String

    Public Property form_error() As Boolean
        Get
            Return _form_error
        End Get
        Set(ByVal Value As Boolean)
            _form_error = Value
        End Set
    End Property

    Public Property item_id() As Integer
        Get
            Return _item_id
        End Get
        Set(ByVal Value As Integer)
            _item_id = Value
        End Set
    End Property

    Public Property locked_timestamp() As String
        Get
            Return _locked_timestamp
        End Get
        Set(ByVal Value As String)
            _locked_timestamp = Value
        End Set
    End Property

    Public Property save_mode() As Integer
        Get
            Return _save_mode
        End Get
        Set(ByVal Value As Integer)
            _save_mode = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs on every request, including postbacks, so click handlers run after the lists and
    ''' repeater have been rebuilt. Handlers that change data rebuild them again at their end.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        save_mode = 1
        populate_new_image_folders_list()
        populate_existing_images()
        set_add_panel_visibility()
    End Sub

    ''' <summary>
    ''' The add panel is hidden unless images/your_projects/&lt;item_id&gt; exists, for example
    ''' after an applied upload folder has created its fullsize and thumbnail subfolders. Only then
    ''' is the unused-image list filled.
    ''' </summary>
    Public Sub set_add_panel_visibility()
        pnl_add_images.Visible = False
        Dim dir As New DirectoryInfo(Server.MapPath("~/images/your_projects/" & item_id))
        If dir.Exists Then
            pnl_add_images.Visible = True
            populate_unassigned_image_list()
        End If
    End Sub

    ''' <summary>
    ''' Lists the files in unused/fullsize, which btn_delete_image_Click fills with names of the
    ''' form &lt;id&gt;_&lt;original name&gt;. Each value keeps the full file name so the add
    ''' handler can find both the fullsize and thumbnail copies; the text shows only the part after
    ''' the first underscore.
    ''' </summary>
    Public Sub populate_unassigned_image_list()
        lst_images.Items.Clear()

        Dim item_select As New ListItem
        item_select.Value = "0"
        item_select.Text = "Please choose …"
        ' ListItem equality compares value and text, so this check skips only exact duplicates.
        ' Because the list was just cleared, the placeholder always goes in at index 0.
        If Not lst_images.Items.IndexOf(item_select) >= 0 Then
            lst_images.Items.Insert(0, item_select)
        End If

        Dim current_image_directory_info As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(Server.MapPath("~/images/your_projects/" & item_id & "/unused/fullsize"))
        If current_image_directory_info.Exists Then
            Dim item_image As FileInfo
            For Each item_image In current_image_directory_info.GetFiles
                ' For "12_kitchen.jpg", InStr gives 3, and Mid from position 4 yields
                ' "kitchen.jpg". A name without an underscore gives InStr 0, so Mid starts at 1
                ' and returns the whole name. The oversized length argument just takes the rest of
                ' the string.
                Dim item_text As String = Mid(item_image.Name.ToString, InStr(item_image.Name.ToString, "_") + 1, item_image.Name.ToString.Length)
                Dim item As New ListItem
                item.Value = item_image.Name.ToString
                item.Text = item_text
                If Not lst_images.Items.IndexOf(item) >= 0 Then
                    lst_images.Items.Add(item)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Uses the query that is not limited to active images. rpt_images_ItemDataBound then fills
    ''' each row from a your_project_fader_image.
    ''' </summary>
    Public Sub populate_existing_images()
        'get the images
        Dim my_images As New your_project_fader_image_collection()
        my_images.get_your_project_fader_images_by_your_project_id(item_id)

        rpt_images.DataSource = my_images
        rpt_images.DataBind()
    End Sub

    Private Sub rpt_images_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_images.ItemDataBound
        ' Counts the whole data source on each row event. With no images, only the footer row is
        ' acted on, and its empty-list label is shown; otherwise item rows are filled.
        If CType(rpt_images.DataSource, IEnumerable).Cast(Of Object)().Count = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                Dim lbl_images_empty As Label = CType(e.Item.FindControl("lbl_images_empty"), Label)
                lbl_images_empty.Visible = True
            End If
        Else
            ' Header, footer and separator rows fall through untouched.
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                Dim my_your_project_fader_image As your_project_fader_image = CType(e.Item.DataItem, your_project_fader_image)

                Dim lbl_image_name As Label = CType(e.Item.FindControl("lbl_image_name"), Label)
                lbl_image_name.Text = my_your_project_fader_image.original_filename

                Dim lbl_image_position As Label = CType(e.Item.FindControl("lbl_image_position"), Label)
                ' Shown as a percentage, so a stored 2 appears as "2%". The apply handler stores 2
                ' for every image it creates.
                lbl_image_position.Text = String.Format("{0}%", my_your_project_fader_image.image_position)

                Dim btn_image_up As Button = CType(e.Item.FindControl("btn_image_up"), Button)
                ' Each row's buttons carry the record ID as CommandArgument. The up, down and
                ' delete handlers read it back from the sending button.
                btn_image_up.CommandArgument = my_your_project_fader_image.ID

                Dim btn_image_down As Button = CType(e.Item.FindControl("btn_image_down"), Button)
                btn_image_down.CommandArgument = my_your_project_fader_image.ID

                Dim btn_delete_image As Button = CType(e.Item.FindControl("btn_delete_image"), Button)
                btn_delete_image.CommandArgument = my_your_project_fader_image.ID
            End If
        End If
    End Sub

    ''' <summary>
    ''' ClearSelection runs before Clear so that no selected index survives the rebuild.
    ''' </summary>
    Public Sub populate_new_image_folders_list()
        lst_your_kitchen_new_image_folder.ClearSelection()
        lst_your_kitchen_new_image_folder.Items.Clear()

        Dim dir As DirectoryInfo = New DirectoryInfo(Server.MapPath("~/uploads/your_projects/"))

        Dim item_select As New ListItem
        ' The integer 0 is converted to the string "0", the same placeholder value used in the
        ' unused-image list.
        item_select.Value = 0
        item_select.Text = "Please choose …"
        If Not lst_your_kitchen_new_image_folder.Items.IndexOf(item_select) >= 0 Then
            lst_your_kitchen_new_image_folder.Items.Add(item_select)
        End If

        ' Each subfolder name of uploads/your_projects is both value and text. The handler later
        ' joins the chosen name into a path, and DirectoryInfo.GetDirectories throws if the
        ' uploads folder is missing.
        For Each d As DirectoryInfo In dir.GetDirectories
            Dim item As New ListItem
            item.Value = d.Name
            item.Text = d.Name
            If Not lst_your_kitchen_new_image_folder.Items.IndexOf(item) >= 0 Then
                lst_your_kitchen_new_image_folder.Items.Add(item)
            End If
        Next
    End Sub

    Private Function is_path_inside_folder(ByVal base_folder As String, ByVal target_path As String) As Boolean
        Dim base_full As String = Path.GetFullPath(base_folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim target_full As String = Path.GetFullPath(target_path).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Return target_full.StartsWith(base_full, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Replaces the project's whole image set, and the order of steps matters. Records are deleted
    ''' and the fullsize and thumbnail folders emptied first. The upload is then resized into
    ''' fullsize, and each result gets a record and is renamed to &lt;id&gt;.jpg. Thumbnails are
    ''' built only after that, and the upload folder is removed last.
    ''' </summary>
    Private Sub btn_apply_your_kitchen_image_folder_Click(sender As Object, e As EventArgs) Handles btn_apply_your_kitchen_image_folder.Click
        form_error = False

        If Not Page.IsValid Then
            form_error = True
        End If

        If Not form_error Then
            Dim upload_root_folder As String = Server.MapPath("~/uploads/your_projects/")
            ' The chosen folder name becomes part of a path, so the resolved path has to stay
            ' inside the upload root.
            If Not is_path_inside_folder(upload_root_folder, Server.MapPath("~/uploads/your_projects/" & lst_your_kitchen_new_image_folder.SelectedValue & "/")) Then
                form_error = True
            End If
        End If

        If Not form_error Then
            Dim my_your_project_fader_images As New your_project_fader_image_collection()
            my_your_project_fader_images.get_your_project_fader_images_by_your_project_id(item_id)
            ' Deletes every record of the project, active or not. Files already moved to the
            ' unused folders are left alone.
            For Each my_your_project_fader_image As your_project_fader_image In my_your_project_fader_images
                my_your_project_fader_image.delete()
            Next

            Dim delimiter As String = "_"
            ' These sizes are passed to ResizeImagesInFolder for the fullsize pass and the
            ' thumbnail pass.
            Dim full_image_size As Integer = 1250
            Dim thumbnail_image_size As Integer = 350
            Dim fullsize_image_folder As String = Server.MapPath("~/images/your_projects/" & item_id.ToString & "/fullsize/")
            Dim thumbnail_image_folder As String = Server.MapPath("~/images/your_projects/" & item_id.ToString & "/thumbnail/")
            Dim current_upload_folder = Server.MapPath("~/uploads/your_projects/" & lst_your_kitchen_new_image_folder.SelectedValue & "/")
            Dim current_upload_folder_info As DirectoryInfo = New DirectoryInfo(current_upload_folder)
            Dim your_project_image_fullsize_directory_info As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(fullsize_image_folder)
            ' Emptying or creating fullsize guarantees the later loop sees only files produced by
            ' this resize.
            If your_project_image_fullsize_directory_info.Exists Then
                Dim your_project_image_fullsize_info As FileInfo
                For Each your_project_image_fullsize_info In your_project_image_fullsize_directory_info.GetFiles
                    your_project_image_fullsize_info.Delete()
                Next
            Else
                your_project_image_fullsize_directory_info.Create()
            End If

            Dim item_image_thumbnail_directory_info As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(thumbnail_image_folder)
            If item_image_thumbnail_directory_info.Exists Then
                Dim item_image_thumbnail_info As FileInfo
                For Each item_image_thumbnail_info In item_image_thumbnail_directory_info.GetFiles
                    item_image_thumbnail_info.Delete()
                Next
            Else
                item_image_thumbnail_directory_info.Create()
            End If

            Dim tools As New class_tools
            ' The loop below strips delimiter.Length characters from the front of each output
            ' name, for example "_kitchen.jpg" becomes "kitchen.jpg".
            tools.ResizeImagesInFolder(1, current_upload_folder, fullsize_image_folder, full_image_size, "_")

            ' display_order runs 1, 2, 3 … in whatever order GetFiles returns the files.
            Dim order_new As Integer = 0
            ' GetFiles returns an array snapshot, so renaming files inside the loop does not
            ' disturb the iteration.
            For Each original_image_info As FileInfo In your_project_image_fullsize_directory_info.GetFiles
                order_new = order_new + 1

                Dim new_id As Integer = 0

                Dim my_your_project_fader_image As New your_project_fader_image(0, True)
                'prepare audit
                Dim audit As New events_controller
                audit.prepare_audit(Nothing, e)

                my_your_project_fader_image.active = 1
                my_your_project_fader_image.your_project_id = item_id
                my_your_project_fader_image.original_filename = original_image_info.Name.ToString.Trim.Substring(delimiter.Length) 'truncate delimiter from beginning
                my_your_project_fader_image.display_order = order_new
                my_your_project_fader_image.image_position = 2
                ' Save returns the new record id. That id names the renamed file and is set on the
                ' object before auditing.
                new_id = my_your_project_fader_image.Save()

                Dim file__original_fullsize_path As String = fullsize_image_folder & original_image_info.Name.ToString.Trim
                Dim file__renamed_fullsize_path As String = fullsize_image_folder & new_id & ".jpg"
                ' File.Move throws if the destination already exists. The folder was emptied
                ' above, so earlier <id>.jpg files cannot block it.
                File.Move(file__original_fullsize_path, file__renamed_fullsize_path)

                my_your_project_fader_image.ID = new_id
                my_your_project_fader_image.refresh_audit_dataset()
                audit.action_audit(my_your_project_fader_image.audit_dataset, e)
                audit.clear_audit(Nothing, e)
            Next

            ' This runs after the renames so the thumbnail pass reads the <id>.jpg files.
            ' btn_delete_image_Click later moves thumbnail\<id>.jpg for each record.
            tools.ResizeImagesInFolder(2, fullsize_image_folder, thumbnail_image_folder, thumbnail_image_size, "")

            If current_upload_folder_info.Exists Then
                ' Recursive delete; the folder then drops out of the dropdown when it is rebuilt
                ' below.
                current_upload_folder_info.Delete(True)
            End If

            populate_new_image_folders_list()
            populate_existing_images()
            set_add_panel_visibility()
        ElseIf form_error Then
            Dim function_body As New StringBuilder
            function_body.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ' Registering through ScriptManager on pnl_edit makes the popup script run after
            ' partial postbacks as well as full ones.
            ScriptManager.RegisterStartupScript(pnl_edit, pnl_edit.GetType(), "show_error", function_body.ToString(), True)
        End If
    End Sub

    ''' <summary>
    ''' Restores an unused image. It checks that the selected file lies inside unused/fullsize,
    ''' appends a record after the last active image, and moves both the fullsize and thumbnail
    ''' copies to &lt;id&gt;.jpg.
    ''' </summary>
    Private Sub btn_edit_your_kitchen_image_add_Click(sender As Object, e As EventArgs) Handles btn_edit_your_kitchen_image_add.Click
        form_error = False

        If Not Page.IsValid Then
            form_error = True
        End If

        If Not form_error Then
            Dim unused_fullsize_folder As String = Server.MapPath("~/images/your_projects/" & item_id & "/unused/fullsize/")
            If Not is_path_inside_folder(unused_fullsize_folder, Server.MapPath("~/images/your_projects/" & item_id & "/unused/fullsize/" & lst_images.SelectedValue.ToString.Trim)) Then
                form_error = True
            End If
        End If

        ' The record and audit are prepared before the error check, but they are only used on the
        ' success path.
        Dim my_your_project_fader_image As New your_project_fader_image(0, True)
        'prepare audit
        Dim audit As New events_controller
        audit.prepare_audit(Nothing, e)

        If Not form_error Then
            Dim order_new As Integer = 1
            Dim my_your_project_fader_images As New your_project_fader_image_collection
            my_your_project_fader_images.get_active_your_project_fader_images_by_your_project_id(item_id)
            If my_your_project_fader_images.Count <> 0 Then
                ' Takes the last element of the active collection and adds one. For example,
                ' active orders 1, 2 and 3 give 4; with no active images the new image gets 1.
                order_new = my_your_project_fader_images(my_your_project_fader_images.Count - 1).display_order + 1
            End If

            ' The same split as the list text: "12_kitchen.jpg" becomes "kitchen.jpg", dropping
            ' the id the image had before it was removed.
            Dim thumbnail_filename As String = Mid(lst_images.SelectedValue.ToString.Trim, InStr(lst_images.SelectedValue.ToString.Trim, "_") + 1, lst_images.SelectedValue.ToString.Trim.Length)

            my_your_project_fader_image.active = 1
            my_your_project_fader_image.your_project_id = item_id
            my_your_project_fader_image.original_filename = thumbnail_filename
            my_your_project_fader_image.image_position = lst_image_positions.SelectedValue
            my_your_project_fader_image.display_order = order_new
            ' A restored record starts unlocked.
            my_your_project_fader_image.lock_timestamp = ""
            my_your_project_fader_image.lock_user_id = 0
            Dim new_id As Integer = my_your_project_fader_image.Save()

            ' Uses the same <id>.jpg naming as the apply handler, which the delete handler relies
            ' on.
            Dim fullsize_filename As String = String.Format("{0}.jpg", new_id)
            Dim fullsize_original_path As String = Server.MapPath("~/images/your_projects/" & item_id & "/unused/fullsize/" & lst_images.SelectedValue.ToString.Trim)
            Dim fullsize_destination_path As String = Server.MapPath("~/images/your_projects/" & item_id & "/fullsize/" & fullsize_filename)
            File.Move(fullsize_original_path, fullsize_destination_path)

            Dim thumbnail_original_path As String = Server.MapPath("~/images/your_projects/" & item_id & "/unused/thumbnail/" & lst_images.SelectedValue.ToString.Trim)
            Dim thumbnail_destination_path As String = Server.MapPath("~/images/your_projects/" & item_id & "/thumbnail/" & fullsize_filename)
            ' The delete handler wrote both copies under one name, so the selected value also
            ' locates the thumbnail.
            File.Move(thumbnail_original_path, thumbnail_destination_path)

            my_your_project_fader_image.ID = new_id
            my_your_project_fader_image.refresh_audit_dataset()
            audit.action_audit(my_your_project_fader_image.audit_dataset, e)
            audit.clear_audit(Nothing, e)

            populate_new_image_folders_list()
            populate_existing_images()
            set_add_panel_visibility()
            lst_image_positions.ClearSelection()
            Me.lst_image_positions.SelectedIndex = 5
            ' Leaves before the error block; form_error is False on this path anyway.
            Exit Sub
        End If

        If form_error Then
            Dim function_body As New StringBuilder
            function_body.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ScriptManager.RegisterStartupScript(pnl_edit, pnl_edit.GetType(), "show_error", function_body.ToString(), True)
        End If
    End Sub

    ''' <summary>
    ''' Takes an image out of the fader without losing its files. It closes the gap in
    ''' display_order, moves both files into the unused folders, and deletes the record.
    ''' </summary>
    Protected Sub btn_delete_image_Click(sender As Object, e As EventArgs)
        Dim btn_delete_image As Button = CType(sender, Button)
        ' CommandArgument is a string and is converted implicitly to Integer here.
        Dim my_image_id As Integer = btn_delete_image.CommandArgument

        Dim my_your_project_fader_image As New your_project_fader_image(my_image_id, True)

        'prepare audit
        Dim audit As New events_controller
        ' The audit is prepared with the record's dataset before any change; action_audit later
        ' runs with Nothing.
        audit.prepare_audit(my_your_project_fader_image.audit_dataset, e)

        Dim my_your_project_fader_images As New your_project_fader_image_collection()
        my_your_project_fader_images.get_active_your_project_fader_images_by_your_project_id(item_id)

        ' Orders are compacted only when the removed image is not the last one. For active orders
        ' 1, 2, 3 and 4, removing 2 turns 3 into 2 and 4 into 3.
        Dim last_your_project_fader_image As your_project_fader_image = my_your_project_fader_images(my_your_project_fader_images.Count - 1)
        If my_your_project_fader_image.display_order < last_your_project_fader_image.display_order Then
            'order has to be changed
            For Each item_your_project_fader_image As your_project_fader_image In my_your_project_fader_images
                If item_your_project_fader_image.display_order > my_your_project_fader_image.display_order Then
                    item_your_project_fader_image.display_order = item_your_project_fader_image.display_order - 1
                    item_your_project_fader_image.Save()
                End If
            Next
        End If

        Dim item_image_fullsize_unused_directory As String = Server.MapPath("~/images/your_projects/" & item_id & "/unused/fullsize/")
        Dim item_image_fullsize_unused_dir_info As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(item_image_fullsize_unused_directory)
        If Not item_image_fullsize_unused_dir_info.Exists Then
            item_image_fullsize_unused_dir_info.Create()
        End If

        Dim item_image_thumbnail_unused_directory As String = Server.MapPath("~/images/your_projects/" & item_id & "/unused/thumbnail/")
        Dim item_image_thumbnail_unused_dir_info As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(item_image_thumbnail_unused_directory)
        If Not item_image_thumbnail_unused_dir_info.Exists Then
            item_image_thumbnail_unused_dir_info.Create()
        End If

        ' For ID 12 and "kitchen.jpg", this gives "12_kitchen.jpg", which the unused list shows as
        ' "kitchen.jpg". The ID prefix keeps names from different images distinct.
        Dim this_image_save_name As String = my_your_project_fader_image.ID & "_" & my_your_project_fader_image.original_filename

        Dim this_image_source_fullsize_path As String = Server.MapPath("~/images/your_projects/" & item_id & "/fullsize/" & my_your_project_fader_image.ID & ".jpg")
        Dim this_image_destination_fullsize_path As String = Server.MapPath("~/images/your_projects/" & item_id & "/unused/fullsize/" & this_image_save_name)
        ' Both moves happen before the record is deleted, because the paths need the record's ID
        ' and original_filename. File.Move throws if the destination exists.
        File.Move(this_image_source_fullsize_path, this_image_destination_fullsize_path)

        Dim this_image_source_thumbnail_path As String = Server.MapPath("~/images/your_projects/" & item_id & "/thumbnail/" & my_your_project_fader_image.ID & ".jpg")
        Dim this_image_destination_thumbnail_path As String = Server.MapPath("~/images/your_projects/" & item_id & "/unused/thumbnail/" & this_image_save_name)
        File.Move(this_image_source_thumbnail_path, this_image_destination_thumbnail_path)

        my_your_project_fader_image.delete()

        audit.action_audit(Nothing, e)
        audit.clear_audit(Nothing, e)

        populate_new_image_folders_list()
        populate_existing_images()
        set_add_panel_visibility()
    End Sub

    ''' <summary>
    ''' Clears the project's lock fields and records through the audit controller that the form
    ''' closed without saving.
    ''' </summary>
    Private Sub btn_edit_your_kitchen_image_close_Click(sender As Object, e As EventArgs) Handles btn_edit_your_kitchen_image_close.Click
        'update form lock records
        Dim my_item_id As String = item_id
        'prepare audit
        Dim audit As New events_controller
        audit.clear_audit(Nothing, e)
        Dim my_your_project As New your_project(item_id, False)
        my_your_project.lock_timestamp = ""
        my_your_project.lock_user_id = 0
        my_your_project.Save()
        audit.no_changes_saved_click(my_item_id, e)
    End Sub

    ''' <summary>
    ''' Swaps this image with the one directly above it: the image at order n-1 gets +1 and this one
    ''' gets −1. For example, moving order 3 up turns the image at 2 into 3 and this one into 2.
    ''' Order 1 is left alone.
    ''' </summary>
    Protected Sub btn_image_up_Click(sender As Object, e As EventArgs)
        Dim btn_delete_image As Button = CType(sender, Button)
        Dim my_image_id As Integer = btn_delete_image.CommandArgument

        ' Loaded separately from the collection, so its display_order keeps the old value while
        ' collection items are saved inside the loop.
        Dim my_your_project_fader_image As New your_project_fader_image(my_image_id, False)
        If my_your_project_fader_image.display_order <> 1 Then
            'order has to be changed
            Dim my_your_project_fader_images As New your_project_fader_image_collection
            my_your_project_fader_images.get_your_project_fader_images_by_your_project_id(item_id)
            For Each item_your_project_fader_image As your_project_fader_image In my_your_project_fader_images
                If item_your_project_fader_image.display_order = (my_your_project_fader_image.display_order - 1) Then
                    item_your_project_fader_image.display_order = item_your_project_fader_image.display_order + 1
                    item_your_project_fader_image.Save()
                End If
                If item_your_project_fader_image.ID = my_image_id Then
                    item_your_project_fader_image.display_order = item_your_project_fader_image.display_order - 1
                    item_your_project_fader_image.Save()
                End If
            Next

            populate_existing_images()
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the up handler: this image gets +1 and the one at order n+1 gets −1, unless this
    ''' image already holds the highest order in the collection.
    ''' </summary>
    Protected Sub btn_image_down_Click(sender As Object, e As EventArgs)
        Dim btn_delete_image As Button = CType(sender, Button)
        Dim my_image_id As Integer = btn_delete_image.CommandArgument

        Dim my_your_project_fader_image As New your_project_fader_image(my_image_id, False)

        Dim my_your_project_fader_images As New your_project_fader_image_collection
        my_your_project_fader_images.get_your_project_fader_images_by_your_project_id(item_id)

        Dim last_your_project_fader_image As your_project_fader_image = my_your_project_fader_images(my_your_project_fader_images.Count - 1)
        If my_your_project_fader_image.display_order < last_your_project_fader_image.display_order Then
            'order has to be changed
            For Each item_your_project_fader_image As your_project_fader_image In my_your_project_fader_images
                If item_your_project_fader_image.ID = my_image_id Then
                    item_your_project_fader_image.display_order = item_your_project_fader_image.display_order + 1
                    item_your_project_fader_image.Save()
                End If
                ' The ID exclusion matters because this image has just been raised to n+1 in the
                ' same pass. Without it, the image would match this test and be moved straight
                ' back.
                If Not item_your_project_fader_image.ID = my_image_id And item_your_project_fader_image.display_order = (my_your_project_fader_image.display_order + 1) Then
                    item_your_project_fader_image.display_order = item_your_project_fader_image.display_order - 1
                    item_your_project_fader_image.Save()
                End If
            Next

            populate_existing_images()
        End If
    End Sub

    ''on page unload...
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        'unload the form and release lock on record
        Dim run_lock_release As Boolean = False

        'get the id of the initiating event..
        Dim cntrlName As String = getPostBackControlID()

        ' The lock is released when the returned control ID is one character long. It is also
        ' released when the ID splits on underscores into exactly two parts whose second part is
        ' numeric, such as "x_42". "btn_image_up" splits into three parts and the fallback "auto"
        ' has no underscore, so neither releases the lock.
        If cntrlName.Length = 1 Then
            'this page unload does not involve a postback, run lock release
            run_lock_release = True
        End If

        If Not run_lock_release Then
            'this page unload involves a postback...
            'don't unlock if postback came from open project button…
            'open button postbacks are of the format gv_jobs_index_xxxxxxxx_lnk_open
            'this extracts the ID from the string
            Dim id As String() = cntrlName.Split(New Char() {"_"c})
            If id.Count = 2 Then
                If IsNumeric(id(1)) Then
                    'proceed
                    run_lock_release = True
                End If
            End If
        End If

        'do lock release event
        If run_lock_release Then
            ' Clears the same project lock fields as the close button.
            Dim my_item As New your_project(item_id, False)
            my_item.lock_timestamp = ""
            my_item.lock_user_id = 0
            my_item.Save()
        End If
    End Sub

    ''' <summary>
    ''' Finds the control behind a postback. __EVENTTARGET, filled by script-driven postbacks, is
    ''' tried first. Otherwise the form keys are scanned, because submit buttons post only their own
    ''' name and image buttons post name.x and name.y. It returns the short ID, not the unique ID.
    ''' If anything throws, including when no control was found and rtnValue is Nothing, it returns
    ''' "auto".
    ''' </summary>
    Private Function getPostBackControlID() As String
        'this function returns the id of the control that caused a page postback
        Try
            Dim rtnValue As Control = Nothing
            Dim ctrlName As String = Page.Request.Params("__EVENTTARGET")
            If ctrlName IsNot Nothing AndAlso ctrlName <> String.Empty Then
                rtnValue = Page.FindControl(ctrlName)
            Else
                ' if __EVENTTARGET is null, the control is a button type and we need to
                ' iterate over the form collection to find it
                Dim ctrlStr As String = [String].Empty
                Dim c As Control = Nothing
                For Each ctl As String In Page.Request.Form
                    ' handle ImageButton controls ...
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If
                    ' Only Button and ImageButton keys count, so other posted fields such as text
                    ' boxes are skipped until a button is found.
                    If TypeOf c Is Button OrElse TypeOf c Is ImageButton Then
                        rtnValue = c
                        Exit For
                    End If
                Next
            End If
            Return rtnValue.ID
        Catch ex As Exception
            Return "auto"
        End Try
    End Function

End Class
