' Manages the rotating fader images of one news item, which is identified by item_id. Image files
' live under ~/images/news/{item_id}/ in the fullsize and thumbnail folders, named {record
' ID}.jpg. Removed images are parked in unused/fullsize and unused/thumbnail as {ID}_{original
' name}. Page_Load rebuilds three views on every request: the upload folders under
' ~/uploads/news/, the repeater of current images and, when the item's folder exists, the list of
' parked images. The click handlers import a whole upload folder, bring back a parked image, swap
' display_order with a neighbour, or park an image and close the gap, and most of them end by
' rebuilding those views. On unload, the news record's lock is released when the postback source's
' ID matches a pattern.
Imports System.IO
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class admin_news_fader_image_form
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Set to True by the apply and add handlers when Page.IsValid is False, which sends them to
    ''' the error-popup branch without touching files or records.
    ''' </summary>
    Public Property form_error As Boolean
    Public _item_id As Integer
    Public _locked_timestamp As String
    Public _save_mode As Integer
    Public current_postback_control_id As String

    ''' <summary>
    ''' Every path under ~/images/news/ and every collection query is keyed by this value, so it
    ''' must be assigned before Load runs; left at 0, the control works on the folder
    ''' ~/images/news/0.
    ''' </summary>
    Public Property item_id As Integer
        Get
            Return _item_id
        End Get
        Set(value As Integer)
            _item_id = value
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

#Region "Load curren Versions/Items"
    ''' <summary>
    ''' Runs on every request, postbacks included, so lists and repeater are rebuilt from disk and
    ''' database before any click handler fires; the handlers then rebuild again after changing
    ''' state.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        save_mode = 1

        Call populate_new_image_folders_list()
        Call populate_existing_images()
        Call set_add_panel_visibility()
    End Sub
    ''' <summary>
    ''' The add panel is hidden unless the item's own image folder exists, and the parked-image list
    ''' is filled only when the panel is shown.
    ''' </summary>
    Sub set_add_panel_visibility()
        pnl_add_images.Visible = False
        Dim di_news_images As New System.IO.DirectoryInfo(Server.MapPath("~/images/news/" & item_id))
        If di_news_images.Exists Then
            pnl_add_images.Visible = True
            Call populate_unassigned_image_list()
        End If

    End Sub

#End Region

#Region "Populate controls"
    Sub populate_unassigned_image_list()
        lst_images.Items.Clear()

        Dim li_first As New ListItem
        li_first.Value = "0"
        li_first.Text = "Please choose …"

        ' The list was just cleared, so this check always passes; ListItem equality compares both
        ' Text and Value, and later duplicates are skipped the same way.
        If lst_images.Items.IndexOf(li_first) = -1 Then
            lst_images.Items.Insert(0, li_first)
        End If


        ' Parked images come from btn_delete_image_Click, which names each one {ID}_{original
        ' name}.
        Dim di_to_use_images As New System.IO.DirectoryInfo(Server.MapPath("~/images/news/" & item_id & "/unused/fullsize"))

        If di_to_use_images.Exists Then

            Dim fi_file As System.IO.FileInfo

            For Each fi_file In di_to_use_images.GetFiles
                ' Mid starts one past the first underscore, so 17_beach.jpg is shown as beach.jpg
                ' while the full name stays the value; a name with no underscore gives InStr 0 and
                ' is shown whole.
                Dim file_shown_name As String = Mid(fi_file.Name.ToString(), InStr(fi_file.Name.ToString(), "_") + 1, fi_file.Name.ToString().Length)
                Dim list_item_new As New ListItem
                list_item_new.Value = fi_file.Name.ToString()
                list_item_new.Text = file_shown_name
                If lst_images.Items.IndexOf(list_item_new) = -1 Then
                    lst_images.Items.Add(list_item_new)
                End If
            Next

        End If
    End Sub
    ''' <summary>
    ''' Binds the item's images, in the collection's order, to the repeater;
    ''' rpt_images_ItemDataBound fills each row.
    ''' </summary>
    Sub populate_existing_images()

        Dim news_fader_images As New news_fader_image_collection
        Call news_fader_images.get_news_fader_images_by_news_id(item_id)
        rpt_images.DataSource = news_fader_images
        rpt_images.DataBind()
    End Sub
    Private Sub rpt_images_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_images.ItemDataBound
        ' An empty source produces no item rows, so only the footer's empty-message label is
        ' revealed; otherwise each item and alternating row gets its name, position and record ID.
        If CType(rpt_images.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then
            If (e.Item.ItemType = ListItemType.Footer) Then
                CType(e.Item.FindControl("lbl_images_empty"), Label).Visible = True
            End If
        Else
            If (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.AlternatingItem) Then

                Dim data_source As news_fader_image = CType(e.Item.DataItem, news_fader_image)

                CType(e.Item.FindControl("lbl_image_name"), Label).Text = data_source.original_filename
                ' image_position is shown as a percentage, e.g. 2 becomes 2%.
                CType(e.Item.FindControl("lbl_image_position"), Label).Text = String.Format("{0}%", data_source.image_position)

                ' The up, down and delete handlers read this ID back from CommandArgument to load
                ' the record.
                CType(e.Item.FindControl("btn_image_up"), Button).CommandArgument = data_source.ID
                CType(e.Item.FindControl("btn_image_down"), Button).CommandArgument = data_source.ID
                CType(e.Item.FindControl("btn_delete_image"), Button).CommandArgument = data_source.ID

            End If
        End If
    End Sub
    ''' <summary>
    ''' Offers each subdirectory of ~/uploads/news/ as an importable batch, listed after a
    ''' placeholder whose value is 0.
    ''' </summary>
    Sub populate_new_image_folders_list()


        lst_news_new_image_folder.ClearSelection()
        lst_news_new_image_folder.Items.Clear()

        Dim di_unused_news_image_folder As New DirectoryInfo(Server.MapPath("~/uploads/news/"))

        Dim list_item_new As New ListItem
        list_item_new.Value = 0
        list_item_new.Text = "Please choose …"
        If lst_news_new_image_folder.Items.IndexOf(list_item_new) = -1 Then
            lst_news_new_image_folder.Items.Add(list_item_new)
        End If

        For Each dr_directory As DirectoryInfo In di_unused_news_image_folder.GetDirectories()

            Dim list_item_dir As New ListItem
            list_item_dir.Value = dr_directory.Name
            list_item_dir.Text = dr_directory.Name
            If lst_news_new_image_folder.Items.IndexOf(list_item_dir) = -1 Then
                lst_news_new_image_folder.Items.Add(list_item_dir)
            End If
        Next

    End Sub
#End Region


    ''' <summary>
    ''' Replaces the whole image set of the news item with the contents of the chosen upload folder.
    ''' </summary>
    Private Sub btn_apply_news_image_folder_Click(sender As Object, e As EventArgs) Handles btn_apply_news_image_folder.Click

        form_error = False
        If Page.IsValid = False Then
            form_error = True
        End If

        If form_error = False Then


            ' Every existing record is deleted first, without auditing, and both target folders
            ' are emptied or created, so the import starts from nothing; parked files in unused
            ' are left alone.
            Dim news_fader_image_delete As New news_fader_image_collection
            Call news_fader_image_delete.get_news_fader_images_by_news_id(item_id)

            For Each nf_Image As news_fader_image In news_fader_image_delete
                nf_Image.delete()
            Next

            Dim file_prefix As String = "_"
            Dim full_size_image_width As Integer = 1250
            Dim full_size_image_height As Integer = 350

            Dim news_fullsize_directory_string As String = Server.MapPath("~/images/news/" & item_id & "/fullsize/")
            Dim news_thumbnail_directory_string As String = Server.MapPath("~/images/news/" & item_id & "/thumbnail/")
            Dim to_be_cleared_up_directory_string As String = Server.MapPath("~/uploads/news/" & lst_news_new_image_folder.SelectedValue & "/")

            Dim dir_to_be_cleared_up As New System.IO.DirectoryInfo(to_be_cleared_up_directory_string)
            Dim dir_fullsize_directory As New System.IO.DirectoryInfo(news_fullsize_directory_string)
            If dir_fullsize_directory.Exists = True Then
                For Each tmp_fi_file As System.IO.FileInfo In dir_fullsize_directory.GetFiles
                    tmp_fi_file.Delete()
                Next
            Else
                dir_fullsize_directory.Create()
            End If

            Dim dir_thumbnail_directory As New System.IO.DirectoryInfo(news_thumbnail_directory_string)
            If dir_thumbnail_directory.Exists = True Then
                For Each tmp_fi_file As System.IO.FileInfo In dir_thumbnail_directory.GetFiles
                    tmp_fi_file.Delete()
                Next
            Else
                dir_thumbnail_directory.Create()
            End If
            Dim cls_image_tools As New class_tools

            ' Called with mode 1, width 1250 and prefix "_"; the loop below strips
            ' file_prefix.Length characters (one) from each name, so _beach.jpg is stored as
            ' beach.jpg.
            Call cls_image_tools.ResizeImagesInFolder(1, to_be_cleared_up_directory_string, news_fullsize_directory_string, full_size_image_width, "_")

            Dim file_iterator As Integer = 0

            ' GetFiles returns an array, so renaming files inside the loop does not disturb the
            ' enumeration; display_order follows that array's order as 1, 2, 3 …
            For Each fi_file As System.IO.FileInfo In dir_fullsize_directory.GetFiles
                file_iterator = file_iterator + 1
                Dim file_shown_name As String = fi_file.Name.ToString().Trim().Substring(file_prefix.Length)


                Dim return_new_id As Integer = 0

                Dim news_fader_image As New news_fader_image(0, True)

                Dim events_controller As New events_controller
                ' Auditing starts with Nothing because the row does not exist yet; after Save the
                ' new ID is set and the refreshed audit dataset goes to action_audit.
                events_controller.prepare_audit(Nothing, e)

                news_fader_image.active = 1
                news_fader_image.news_id = item_id
                news_fader_image.original_filename = file_shown_name
                news_fader_image.display_order = file_iterator
                ' Every imported image gets position 2, whatever lst_image_positions holds.
                news_fader_image.image_position = 2
                return_new_id = news_fader_image.Save
                Dim new_full_file_name As String = news_fullsize_directory_string & fi_file.Name.ToString().Trim()
                ' The target is fullsize/{new ID}.jpg, the name the delete handler later expects;
                ' the extension is always .jpg, whatever the uploaded file had.
                Dim new_thumb_file_name As String = news_fullsize_directory_string & return_new_id & ".jpg"
                File.Move(new_full_file_name, new_thumb_file_name)

                news_fader_image.ID = return_new_id
                Call news_fader_image.refresh_audit_dataset()

                events_controller.action_audit(news_fader_image.audit_dataset, e)
                events_controller.clear_audit(Nothing, e)
            Next
            ' Runs only after all renames, so the thumbnail folder is built from files already
            ' named {ID}.jpg, here with mode 2, 350 and an empty prefix.
            Call cls_image_tools.ResizeImagesInFolder(2, news_fullsize_directory_string, news_thumbnail_directory_string, full_size_image_height, "")

            ' The upload folder is removed recursively so it drops out of the batch list; a
            ' failure is shown in lbl_test with the folder path, and the completed import stands.
            Try
                If dir_to_be_cleared_up.Exists = True Then
                    dir_to_be_cleared_up.Delete(True)
                End If
            Catch ex As Exception
                lbl_test.Text = ex.Message.ToString() & "<br/>" & dir_to_be_cleared_up.ToString
            End Try

            Call populate_new_image_folders_list()
            Call populate_existing_images()
            Call set_add_panel_visibility()

        ElseIf form_error = True Then

            ' Invalid input only reveals the client-side div_error_popup element, through a
            ' startup script registered on pnl_edit.
            Dim sb_javascript As New StringBuilder
            sb_javascript.AppendLine(" document.getElementById(""" & "div_error_popup" & """).style.visibility = 'visible';")
            ScriptManager.RegisterStartupScript(Me.pnl_edit, Me.pnl_edit.GetType, "show_error", sb_javascript.ToString, True)

        End If

    End Sub

    ''' <summary>
    ''' Leaving the editor clears any pending audit, releases the news lock by blanking
    ''' lock_timestamp and zeroing lock_user_id, then passes the item ID as a string to
    ''' no_changes_saved_click.
    ''' </summary>
    Private Sub btn_edit_news_image_close_Click(sender As Object, e As EventArgs) Handles btn_edit_news_image_close.Click

        Dim i As String = item_id

        Dim events_controller As New events_controller
        events_controller.clear_audit(Nothing, e)

        Dim news_bio As New news(item_id, False)
        news_bio.lock_timestamp = ""
        news_bio.lock_user_id = 0
        news_bio.Save()

        Call events_controller.no_changes_saved_click(i, e)

    End Sub

    ''' <summary>
    ''' Moves an image one place earlier by swapping its display_order with its predecessor's.
    ''' </summary>
    Protected Sub btn_image_up_Click(sender As Object, e As EventArgs)

        Dim i As Integer = CType(sender, Button).CommandArgument

        Dim news_fader_image_bio As New news_fader_image(i, False)

        ' Position 1 has no predecessor, so nothing changes and the repeater is not rebound.
        If news_fader_image_bio.display_order <> 1 Then

            Dim news_fader_images As New news_fader_image_collection
            Call news_fader_images.get_news_fader_images_by_news_id(item_id)

            For Each nf_image As news_fader_image In news_fader_images
                ' The comparison uses the separately loaded bio object, whose order the loop never
                ' changes; with orders 1,2,3 and a click on 3, image 2 becomes 3 and the clicked
                ' one becomes 2.
                If nf_image.display_order = news_fader_image_bio.display_order - 1 Then
                    nf_image.display_order = nf_image.display_order + 1
                    nf_image.Save()
                End If

                If nf_image.ID = i Then
                    nf_image.display_order = nf_image.display_order - 1
                    nf_image.Save()
                End If
            Next

            Call populate_existing_images()

        End If

    End Sub
    ''' <summary>
    ''' Moves an image one place later by swapping its display_order with its successor's.
    ''' </summary>
    Protected Sub btn_image_down_Click(sender As Object, e As EventArgs)

        Dim i As Integer = CType(sender, Button).CommandArgument

        Dim news_fader_image_bio As New news_fader_image(i, False)

        Dim news_fader_images As New news_fader_image_collection
        Call news_fader_images.get_news_fader_images_by_news_id(item_id)

        ' The collection's last element is taken as the highest order, so at least one image must
        ' exist; index Count - 1 fails on an empty collection.
        Dim last_image As news_fader_image = CType(news_fader_images(news_fader_images.Count - 1), news_fader_image)

        If news_fader_image_bio.display_order < last_image.display_order Then

            For Each nf_image As news_fader_image In news_fader_images
                If nf_image.ID = i Then
                    nf_image.display_order = nf_image.display_order + 1
                    nf_image.Save()
                End If

                ' The ID check is needed because the clicked image already moved to order + 1 in
                ' this same iteration and would otherwise be moved straight back; with 1,2,3 and a
                ' click on 1, it becomes 2 and the former 2 becomes 1.
                If nf_image.ID <> i And nf_image.display_order = news_fader_image_bio.display_order + 1 Then
                    nf_image.display_order = nf_image.display_order - 1
                    nf_image.Save()
                End If
            Next

            Call populate_existing_images()

        End If

    End Sub
    ''' <summary>
    ''' Takes an image out of the fader by parking its files in unused and deleting its record.
    ''' </summary>
    Protected Sub btn_delete_image_Click(sender As Object, e As EventArgs)

        Dim btn As Button = CType(sender, Button)

        Dim news_fader_image As New news_fader_image(btn.CommandArgument, True)

        Dim events_controller As New events_controller
        ' The audit snapshot is taken before anything changes; action_audit later receives
        ' Nothing.
        events_controller.prepare_audit(news_fader_image.audit_dataset, e)

        Dim news_fader_images As New news_fader_image_collection
        Call news_fader_images.get_active_news_fader_images_by_news_id(item_id)

        Dim last_image As news_fader_image = CType(news_fader_images(news_fader_images.Count - 1), news_fader_image)

        ' Later active images move down to close the gap unless the deleted one is last: deleting
        ' order 2 of 1..4 turns 3 and 4 into 2 and 3.
        If news_fader_image.display_order < last_image.display_order Then

            For Each nf_image As news_fader_image In news_fader_images
                If nf_image.display_order > news_fader_image.display_order Then
                    nf_image.display_order = nf_image.display_order - 1
                    nf_image.Save()
                End If
            Next

        End If

        'Save and make changes to file system

        Dim unused_fullsize_target_folder_string As String = Server.MapPath("~/images/news/" & item_id & "/unused/fullsize/")

        Dim dir_unused_fullsize As New System.IO.DirectoryInfo(unused_fullsize_target_folder_string)
        ' Created on demand so the moves below have a target folder.
        If dir_unused_fullsize.Exists = False Then
            dir_unused_fullsize.Create()
        End If

        Dim unused_thumbnail_target_folder_string As String = Server.MapPath("~/images/news/" & item_id & "/unused/thumbnail/")

        Dim dir_unused_thumbnail As New System.IO.DirectoryInfo(unused_thumbnail_target_folder_string)
        If dir_unused_thumbnail.Exists = False Then
            dir_unused_thumbnail.Create()
        End If

        ' The ID prefix keeps names unique in unused, and the part after the first underscore is
        ' what the parked list shows and the add handler stores again.
        Dim new_file_name As String = news_fader_image.ID & "_" & news_fader_image.original_filename

        Dim new_fullsize_file_name_old As String = Server.MapPath("~/images/news/" & item_id & "/fullsize/" & news_fader_image.ID & ".jpg")
        Dim new_fullsize_file_name_new As String = Server.MapPath("~/images/news/" & item_id & "/unused/fullsize/" & new_file_name)
        ' File.Move throws if the source is missing or the target exists, which stops the handler
        ' before the record is deleted.
        File.Move(new_fullsize_file_name_old, new_fullsize_file_name_new)

        Dim new_thumbnail_file_name_old As String = Server.MapPath("~/images/news/" & item_id & "/thumbnail/" & news_fader_image.ID & ".jpg")
        Dim new_thumbnail_file_name_new As String = Server.MapPath("~/images/news/" & item_id & "/unused/thumbnail/" & new_file_name)
        File.Move(new_thumbnail_file_name_old, new_thumbnail_file_name_new)

        ' The record is deleted only after both files have moved; the rebuild then shows the image
        ' among the parked ones.
        news_fader_image.delete()
        events_controller.action_audit(Nothing, e)
        events_controller.clear_audit(Nothing, e)
        Call populate_new_image_folders_list()
        Call populate_existing_images()
        Call set_add_panel_visibility()
    End Sub

    ''' <summary>
    ''' Puts a parked image back into the fader, after the current last active image.
    ''' </summary>
    Private Sub btn_edit_news_image_add_Click(sender As Object, e As EventArgs) Handles btn_edit_news_image_add.Click

        form_error = False
        If Page.IsValid = False Then
            form_error = True
        End If

        Dim news_fader_image As New news_fader_image(0, True)

        Dim events_controller As New events_controller
        events_controller.prepare_audit(Nothing, e)

        If form_error = False Then

            Dim current_display_order As Integer = 1

            Dim news_fader_images As New news_fader_image_collection
            Call news_fader_images.get_active_news_fader_images_by_news_id(item_id)
            ' With no active images the new one starts at order 1; otherwise it gets the last
            ' order + 1, e.g. 4 when the last is 3.
            If news_fader_images.Count <> 0 Then
                Dim last_image As news_fader_image
                last_image = CType(news_fader_images(news_fader_images.Count - 1), news_fader_image)
                current_display_order = last_image.display_order + 1
            End If

            ' Same underscore stripping as the parked list: 17_beach.jpg is stored as beach.jpg.
            Dim file_shown_name As String = Mid(lst_images.SelectedValue.ToString().Trim(), InStr(lst_images.SelectedValue.ToString().Trim(), "_") + 1, lst_images.SelectedValue.ToString().Trim().Length)

            news_fader_image.active = 1
            news_fader_image.news_id = item_id
            news_fader_image.original_filename = file_shown_name
            news_fader_image.image_position = lst_image_positions.SelectedValue
            news_fader_image.display_order = current_display_order
            news_fader_image.lock_timestamp = ""
            news_fader_image.lock_user_id = 0
            ' Save returns the new record ID, which names both moved files, e.g. 42.jpg in
            ' fullsize and in thumbnail.
            Dim return_new_id As Integer = news_fader_image.Save()

            Dim full_file_name As String = String.Format("{0}.jpg", return_new_id)

            Dim unused_new_full_file_name As String = Server.MapPath("~/images/news/" & item_id & "/unused/fullsize/" & lst_images.SelectedValue.ToString().Trim())
            Dim new_full_file_name As String = Server.MapPath("~/images/news/" & item_id & "/fullsize/" & full_file_name)
            File.Move(unused_new_full_file_name, new_full_file_name)

            Dim unused_new_thumb_file_name As String = Server.MapPath("~/images/news/" & item_id & "/unused/thumbnail/" & lst_images.SelectedValue.ToString().Trim())
            Dim new_thumb_file_name As String = Server.MapPath("~/images/news/" & item_id & "/thumbnail/" & full_file_name)
            File.Move(unused_new_thumb_file_name, new_thumb_file_name)

            news_fader_image.ID = return_new_id
            Call news_fader_image.refresh_audit_dataset()

            events_controller.action_audit(news_fader_image.audit_dataset, e)
            events_controller.clear_audit(Nothing, e)
            Call populate_new_image_folders_list()
            Call populate_existing_images()
            Call set_add_panel_visibility()
            lst_image_positions.ClearSelection()
            ' Resets the position dropdown to its sixth entry for the next add.
            lst_image_positions.SelectedIndex = 5


        ElseIf form_error = True Then

            Dim sb_javascript As New StringBuilder
            sb_javascript.AppendLine(" document.getElementById(""" & "div_error_popup" & """).style.visibility = 'visible';")
            ScriptManager.RegisterStartupScript(Me.pnl_edit, Me.pnl_edit.GetType, "show_error", sb_javascript.ToString, True)

        End If


    End Sub

#Region "Lock Control"
    ''' <summary>
    ''' Releases the news lock when the postback source ID is one character long or splits on
    ''' underscores into exactly two parts with a numeric second part, e.g. b_3; btn_image_up splits
    ''' into three parts and keeps the lock.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload


        Dim singleButtonClick As Boolean = False

        ' The fallback value auto has four characters and no underscore, so a request whose source
        ' cannot be found never unlocks.
        Dim ctrlName As String = getPostBackControlID() 'Call the control ID

        If ctrlName.Length = 1 Then
            singleButtonClick = True
        Else
            Dim ctrlNameArray As String() = ctrlName.Split("_")
            If ctrlNameArray.Count = 2 Then
                If IsNumeric(ctrlNameArray(1)) = True Then
                    singleButtonClick = True
                End If
            End If

        End If


        If singleButtonClick = True Then
            Dim news_bio As New news(item_id, False)
            news_bio.lock_timestamp = ""
            news_bio.lock_user_id = 0
            news_bio.Save()
        End If
    End Sub
    ''' <summary>
    ''' getPostBackControlID - determines the control that requested the postback
    ''' </summary>
    ''' <returns>string - the id of the control that caused the postback</returns>
    Private Function getPostBackControlID() As String


        Try

            Dim myControl As Control = Nothing
            'handles Textbox and CheckBox controls

            Dim ctrlName As String = Page.Request.Params("__EVENTTARGET")

            ' Controls that post back through script name themselves in __EVENTTARGET; plain
            ' submit buttons leave it empty and appear only among the form keys.
            If (Not ctrlName Is Nothing) AndAlso (ctrlName <> String.Empty) Then
                myControl = Page.FindControl(ctrlName)
            Else

                'handles Button controls
                Dim ctrlStr As String = String.Empty

                Dim c As Control = Nothing

                For Each ctl As String In Page.Request.Form


                    ' Image buttons post their click coordinates as name.x and name.y, so the
                    ' two-character suffix is removed before the lookup.
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If

                    ' The first form key that resolves to a Button or ImageButton wins.
                    If (TypeOf c Is Button) OrElse (TypeOf c Is ImageButton) Then
                        myControl = c
                        Exit For
                    End If


                Next

            End If
            ' If nothing matched, myControl is Nothing and reading ID throws, which the Catch
            ' turns into auto.
            Return myControl.ID

        Catch ex As Exception
            getPostBackControlID = "auto"
        End Try

    End Function
#End Region

End Class
