' Lets a user upload image files into four areas of the site and delete what is already there.
' Page_Load fills four repeaters from disk on the first request. Each populate method binds a
' plain list of strings: subfolder names for news and your projects, file names for range units
' and retailer images. Each ItemDataBound handler copies that string into a row label and into the
' row's delete button CommandArgument, and the delete handlers read it back to build the path they
' remove. btn_upload_Click validates the form and the files, saves them, and rebinds the lists.
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class image_manager
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' All work happens only on the first request; on postbacks the upload and delete handlers
    ''' rebind the lists themselves after they change the file system.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        If IsPostBack = False Then

            'select related nav item in top menu
            Dim ec As New events_controller()
            ec.set_nav_selection("image_manager", e)

            'clear feedback
            lbl_feedback.Text = String.Empty

            'populate data sources
            populate_existing_news_folders()
            populate_existing_your_projects_folders()
            populate_existing_range_units_files()
            populate_existing_retailer_image_files()

        End If

    End Sub

    ''' <summary>
    ''' Binds only the last segment of each direct subfolder, e.g. a folder ending in
    ''' news/summer_range binds as summer_range, and the delete handler rebuilds the full path from
    ''' that name. GetDirectories throws if /uploads/news/ does not exist, and the leading / maps
    ''' from the site root rather than the application root used by the ~/ image lists.
    ''' </summary>
    Sub populate_existing_news_folders()
        'get list of all existing 'news' sub folders in uploads folder
        Dim folders As New List(Of String)

        For Each s As String In Directory.GetDirectories(Server.MapPath("/uploads/news/"))
            Dim di As DirectoryInfo = New DirectoryInfo(s)
            folders.Add(di.Name)
        Next

        rpt_news_folders.DataSource = folders
        rpt_news_folders.DataBind()

    End Sub

    ''' <summary>
    ''' Same as the news list but for /uploads/your_projects/, again listing only direct child
    ''' folders and not anything nested below them.
    ''' </summary>
    Sub populate_existing_your_projects_folders()
        'get list of all existing 'your projects' sub folders in uploads folder
        Dim folders As New List(Of String)

        For Each s As String In Directory.GetDirectories(Server.MapPath("/uploads/your_projects/"))
            Dim di As DirectoryInfo = New DirectoryInfo(s)
            folders.Add(di.Name)
        Next

        rpt_your_projects_folders.DataSource = folders
        rpt_your_projects_folders.DataBind()

    End Sub

    ''' <summary>
    ''' Lists file names rather than folders; when ~/images/range_units is missing the repeater is
    ''' not bound at all, so no rows and no empty message are produced.
    ''' </summary>
    Sub populate_existing_range_units_files()

        'get list of all existing files in range units folder
        Dim d As New DirectoryInfo(Server.MapPath("~/images/range_units"))
        If d.Exists Then
            Dim aFiles As FileInfo() = d.GetFiles()
            Dim file As FileInfo
            Dim folders As New List(Of String)

            For Each file In aFiles
                folders.Add(file.Name.ToString())
            Next

            rpt_range_units_files.DataSource = folders
            rpt_range_units_files.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the range units list for ~/images/retailer_images, with the same skip when the
    ''' folder is absent.
    ''' </summary>
    Sub populate_existing_retailer_image_files()

        'get list of all existing files in retailer images folder
        Dim d As New DirectoryInfo(Server.MapPath("~/images/retailer_images"))
        If d.Exists Then
            Dim aFiles As FileInfo() = d.GetFiles()
            Dim file As FileInfo
            Dim folders As New List(Of String)

            For Each file In aFiles
                folders.Add(file.Name.ToString())
            Next

            rpt_retailer_image_files.DataSource = folders
            rpt_retailer_image_files.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Validates the type and item name, checks the extension of every non-blank posted file, then
    ''' saves into either a fixed image folder or a new named folder under /uploads, and finally
    ''' resets the form and rebinds the lists.
    ''' </summary>
    Protected Sub btn_upload_Click(sender As Object, e As EventArgs) Handles btn_upload.Click

        'validation
        Dim validation_err As Boolean = False

        'if upload isnt for range units or retailer images standard folder structure, check if user has entered a folder name
        If (lst_image_types.SelectedValue.ToString <> "range_units" And lst_image_types.SelectedValue.ToString <> "retailer_images") AndAlso tb_folder_name.Text.Trim.Length = 0 Then
            ' Only news and your projects uploads need an item name, because only they save into a
            ' per-item subfolder; range units and retailer images go straight into their fixed
            ' folder.
            validation_err = True

            'create custom validator
            Dim custom_validator As New CustomValidator()
            ' A validator added already marked invalid makes the page invalid and lets its message
            ' appear in a validation summary for form_group, without any control to validate.
            custom_validator.IsValid = False
            custom_validator.ErrorMessage = "Item name is empty. You must enter an item name for a News or Your Projects upload."
            custom_validator.ValidationGroup = "form_group"
            Page.Validators.Add(custom_validator)

            'set custom validation error
            custom_val_folder_name.IsValid = False

            'show validation error div
            Dim sb_javascript As New StringBuilder
            sb_javascript.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ' Registering through ScriptManager against pnl_form_feedback makes the popup script
            ' run after this postback, and the key show_error keeps it from being emitted twice in
            ' one request.
            ScriptManager.RegisterStartupScript(pnl_form_feedback, pnl_form_feedback.GetType, "show_error", sb_javascript.ToString, True)

        End If

        If validation_err = False Then

            'did user submit a valid collection of images?
            Dim collection As HttpFileCollection = Request.Files
            Dim bValid As Boolean = True
            ' Only inputs with a non-blank file name are counted, so a form with three file boxes
            ' of which one is filled gives 1.
            Dim iValidFileCounter As Integer = 0
            Dim sInvalidFileMessage As String = String.Empty

            ' The type decides the allowed extensions: .jpg and .jpeg for per-item uploads, plus
            ' .png for the fixed image folders; only the name's extension is tested, not the file
            ' content.
            If lst_image_types.SelectedValue.ToString <> "range_units" And lst_image_types.SelectedValue.ToString <> "retailer_images" Then
                For i As Integer = 0 To collection.Count - 1
                    Dim file As HttpPostedFile = collection(i)
                    If file.FileName.Trim.Length <> 0 Then
                        iValidFileCounter += 1

                        'accept only jpg
                        Dim extension As String = Path.GetExtension(file.FileName)
                        ' Path.GetExtension keeps the dot and LCase makes the test
                        ' case-insensitive, so PHOTO.JPG passes while photo.jpg.txt or a name with
                        ' no extension fails.
                        If LCase(extension) <> ".jpg" And LCase(extension) <> ".jpeg" Then
                            'invalid - assume theres a corrupted/unexpected file type in user selection
                            bValid = False
                            sInvalidFileMessage = "Your file collection contains unknown file types. Only JPG/JPEG file types are accepted for News and Your Project uploads."
                            ' The first bad file stops the scan and rejects the whole batch; with
                            ' a.jpg, b.gif, c.jpg the loop stops at b.gif and nothing is saved.
                            Exit For
                        End If

                    End If
                Next
            Else
                For i As Integer = 0 To collection.Count - 1
                    Dim file As HttpPostedFile = collection(i)
                    If file.FileName.Trim.Length <> 0 Then
                        iValidFileCounter += 1

                        'accept only jpg/jpeg or png
                        Dim extension As String = Path.GetExtension(file.FileName)
                        If LCase(extension) <> ".jpg" And LCase(extension) <> ".jpeg" And LCase(extension) <> ".png" Then
                            'invalid - assume theres a corrupted/unexpected file type in user selection
                            bValid = False
                            sInvalidFileMessage = "Your file collection contains unknown file types. Only JPG/JPEG and PNG file types are accepted for Range Unit and Retailer Image uploads."
                            Exit For
                        End If

                    End If
                Next
            End If


            'is file selection valid?
            If bValid = False Then
                ' Extension errors are reported before the empty-selection check, and both end the
                ' handler before any folder is created.
                lbl_feedback.Text = sInvalidFileMessage
                Exit Sub
            End If

            'does user have any files selected?
            If iValidFileCounter = 0 Then
                lbl_feedback.Text = "You must select at least 1 image file."
                Exit Sub
            End If

            ' Fixed image folders collect all uploads in one shared folder, so uploading a name
            ' that already exists there replaces that file, since SaveAs writes over an existing
            ' file.
            If (lst_image_types.SelectedValue.ToString = "range_units" Or lst_image_types.SelectedValue.ToString = "retailer_images") Then

                'config path
                Dim sFolderPath As String = Server.MapPath("~/images/") & lst_image_types.SelectedValue.ToString & "/"

                'create folder if it doesnt exist
                If Not Directory.Exists(sFolderPath) Then
                    ' Created on demand so the first upload works even when the populate method
                    ' found no folder to list.
                    Directory.CreateDirectory(sFolderPath)
                End If

                Dim iFilesSaved As Integer = 0

                'save all files to sFolderPath
                For i As Integer = 0 To collection.Count - 1
                    Dim file As HttpPostedFile = collection(i)
                    If file.FileName.Trim.Length <> 0 Then
                        'save file
                        Try
                            ' Path.GetFileName strips any client-side directory part that a
                            ' browser may send with the name, so only the bare name is joined to
                            ' the folder path.
                            file.SaveAs(sFolderPath & Path.GetFileName(file.FileName))
                            ' A file that fails to save is skipped without stopping the loop and
                            ' is not counted, so the message reports only files actually written.
                            iFilesSaved += 1
                        Catch ex As Exception

                        End Try

                    End If
                Next

                ' Directory.Delete without recursion succeeds only on an empty folder and its
                ' error is ignored, so a folder that already held earlier images stays in place.
                If iFilesSaved = 0 Then
                    'remove the directory
                    Try
                        Directory.Delete(sFolderPath)
                    Catch ex As Exception

                    End Try
                End If

                ' Uses the selected item's display text lower-cased; if that text is Range Units
                ' and three files were written, the message reads 3 files have been saved to the
                ' range units section.
                lbl_feedback.Text = iFilesSaved & " files have been saved to the " & LCase(lst_image_types.SelectedItem.ToString.Trim) & " section."

                'reset form
                tb_folder_name.Text = String.Empty
                lst_image_types.ClearSelection()
                ' The type list returns to its first entry after every completed save.
                lst_image_types.SelectedIndex = 0

                'refresh existing controls
                populate_existing_news_folders()
                populate_existing_your_projects_folders()
                populate_existing_range_units_files()
                populate_existing_retailer_image_files()

            Else

                'folder name must be a single folder directly inside the section folder
                If Not is_plain_folder_name(tb_folder_name.Text.Trim) Then
                    ' Checked only in this branch because only here does user text become part of
                    ' the path; the rule keeps the new folder a direct child of the section
                    ' folder.
                    lbl_feedback.Text = "Item name contains characters that cannot be used in a folder name, no files were saved."
                    Exit Sub
                End If

                'config path for a news or your projects submission
                Dim sFolderPath As String = Server.MapPath("/uploads/") & lst_image_types.SelectedValue.ToString & "/" & tb_folder_name.Text.Trim & "/"

                'create folder if it doesnt exist
                If Not Directory.Exists(sFolderPath) Then
                    'if directory doesnt exist we can save
                    Directory.CreateDirectory(sFolderPath)

                    ' Reached only when the item folder was just created, so an upload never adds
                    ' to an existing item and a repeated item name is refused in the Else branch
                    ' below.
                    Dim iFilesSaved As Integer = 0

                    'save all files to sFolderPath
                    For i As Integer = 0 To collection.Count - 1
                        Dim file As HttpPostedFile = collection(i)
                        If file.FileName.Trim.Length <> 0 Then
                            'save file
                            Try
                                ' Same bare-name save as the fixed-folder branch; a failed file is
                                ' skipped and the loop goes on.
                                file.SaveAs(sFolderPath & Path.GetFileName(file.FileName))
                                iFilesSaved += 1
                            Catch ex As Exception

                            End Try

                        End If
                    Next

                    ' An item folder with no saved files is removed so it does not appear as an
                    ' empty entry in the folder list.
                    If iFilesSaved = 0 Then
                        'remove the directory
                        Try
                            Directory.Delete(sFolderPath)
                        Catch ex As Exception

                        End Try
                    End If

                    lbl_feedback.Text = iFilesSaved & " files have been saved to the " & LCase(lst_image_types.SelectedItem.ToString.Trim) & " section."

                    'reset form
                    tb_folder_name.Text = String.Empty
                    lst_image_types.ClearSelection()
                    lst_image_types.SelectedIndex = 0

                    'refresh existing controls
                    populate_existing_news_folders()
                    populate_existing_your_projects_folders()
                    ' The retailer images list is not rebound here, and this branch writes only
                    ' under /uploads.
                    populate_existing_range_units_files()

                Else
                    'folder with same name already exists
                    lbl_feedback.Text = "Folder already exists, no files were saved."
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' True only for a single non-empty name segment: summer range passes, while .., a/b or a:b
    ''' fail because / and : are among the invalid file name characters on Windows.
    ''' </summary>
    Private Function is_plain_folder_name(ByVal name As String) As Boolean
        Return name.Length > 0 AndAlso name <> "." AndAlso name <> ".." AndAlso name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
    End Function

#Region "Manage News Folders"

    ''' <summary>
    ''' Runs for every repeater item, including header and footer; an empty list only reveals the
    ''' empty message in the footer, otherwise each item and alternating item gets its folder name.
    ''' </summary>
    Private Sub rpt_news_folders_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rpt_news_folders.ItemDataBound

        ' DataSource is the List(Of String) set by the populate method just before DataBind, so
        ' counting it tells whether any rows were bound.
        If CType(rpt_news_folders.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                'display empty message
                Dim lbl As Label = e.Item.FindControl("lbl_news_folders_empty")
                lbl.Visible = True
            End If
        Else
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

                'populate the folder name label
                Dim rw As String = e.Item.DataItem
                ' DataItem is the folder name string itself, because the source is a plain list of
                ' names.
                Dim lblFName As Label = e.Item.FindControl("lbl_folder_name")
                lblFName.Text = rw

                'command argument on delete button - value to be fetched in click event
                Dim btn As Button = e.Item.FindControl("btn_delete_news_folder")
                ' CommandArgument is kept in the button's ViewState, so the click handler can read
                ' the name back on the postback.
                btn.CommandArgument = rw

            End If
        End If


    End Sub

    Protected Sub btn_delete_news_folder_Click(sender As Object, e As EventArgs)

        ' sender is the clicked Button inside the repeater row, which the implicit cast relies on.
        Dim btn As Button = sender
        Dim sFolderName As String = btn.CommandArgument.ToString.Trim

        'delete folder/subfolders/files
        Directory.Delete(Server.MapPath("/uploads/news/" & sFolderName), True)

        'refresh folders
        populate_existing_news_folders()

        ' A Directory.Delete failure, such as a folder already removed, throws before the list is
        ' rebound or this message is set.
        lbl_feedback.Text = "News folder deleted."

    End Sub

#End Region

#Region "Manage 'Your Projects' Folders"

    ''' <summary>
    ''' Same pattern as the news repeater, using the your projects list, its own empty label and its
    ''' own delete button.
    ''' </summary>
    Private Sub rpt_your_projects_folders_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rpt_your_projects_folders.ItemDataBound

        If CType(rpt_your_projects_folders.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                'display empty message
                Dim lbl As Label = e.Item.FindControl("lbl_your_projects_folders_empty")
                lbl.Visible = True
            End If
        Else
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

                'populate the folder name label
                Dim rw As String = e.Item.DataItem
                Dim lblFName As Label = e.Item.FindControl("lbl_folder_name")
                lblFName.Text = rw

                'command argument on delete button - value to be fetched in click event
                Dim btn As Button = e.Item.FindControl("btn_delete_your_projects_folder")
                btn.CommandArgument = rw

            End If
        End If


    End Sub

    ''' <summary>
    ''' Removes the named your projects folder with every file and subfolder below it, then rebinds
    ''' only that list.
    ''' </summary>
    Protected Sub btn_delete_your_projects_folder_Click(sender As Object, e As EventArgs)

        Dim btn As Button = sender
        Dim sFolderName As String = btn.CommandArgument.ToString.Trim

        'delete folder/subfolders/files
        Directory.Delete(Server.MapPath("/uploads/your_projects/" & sFolderName), True)

        'refresh folders
        populate_existing_your_projects_folders()

        lbl_feedback.Text = "Your projects folder deleted."

    End Sub

#End Region

#Region "Manage Range Units"

    ''' <summary>
    ''' Same pattern, but each row is a file name from ~/images/range_units rather than a folder.
    ''' </summary>
    Private Sub rpt_range_units_files_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rpt_range_units_files.ItemDataBound

        ' Because the populate method skips binding when the folder is missing, this empty branch
        ' runs only for a folder that exists but holds no files.
        If CType(rpt_range_units_files.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                'display empty message
                Dim lbl As Label = e.Item.FindControl("lbl_range_units_folder_empty")
                lbl.Visible = True
            End If
        Else
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

                'populate the file name label
                Dim rw As String = e.Item.DataItem
                Dim lblFName As Label = e.Item.FindControl("lbl_filename")
                lblFName.Text = rw

                'command argument on delete button - value to be fetched in click event
                Dim btn As Button = e.Item.FindControl("btn_delete_range_units_file")
                btn.CommandArgument = rw

            End If
        End If


    End Sub

    ''' <summary>
    ''' Deletes one file by name; File.Delete does not throw when the file is already gone, so a
    ''' repeated click still shows the success message.
    ''' </summary>
    Protected Sub btn_delete_range_units_file_Click(sender As Object, e As EventArgs)

        Dim btn As Button = sender
        Dim sFileName As String = btn.CommandArgument.ToString.Trim

        'delete file
        File.Delete(Server.MapPath("~/images/range_units/" & sFileName))

        'refresh folders
        populate_existing_range_units_files()

        lbl_feedback.Text = "Range units image file deleted."

    End Sub

#End Region

#Region "Manage Retailer Image Files"

    ''' <summary>
    ''' Same pattern for retailer image files, with the row showing a file name in lbl_filename.
    ''' </summary>
    Private Sub rpt_retailer_image_files_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rpt_retailer_image_files.ItemDataBound

        If CType(rpt_retailer_image_files.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                'display empty message
                Dim lbl As Label = e.Item.FindControl("lbl_retailer_images_folder_empty")
                lbl.Visible = True
            End If
        Else
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

                'populate the file name label
                Dim rw As String = e.Item.DataItem
                Dim lblFName As Label = e.Item.FindControl("lbl_filename")
                lblFName.Text = rw

                'command argument on delete button - value to be fetched in click event
                Dim btn As Button = e.Item.FindControl("btn_delete_retailer_image_file")
                btn.CommandArgument = rw

            End If
        End If


    End Sub

    ''' <summary>
    ''' Deletes one retailer image by the name carried on the clicked row, then rebinds just that
    ''' list.
    ''' </summary>
    Protected Sub btn_delete_retailer_image_file_Click(sender As Object, e As EventArgs)

        Dim btn As Button = sender
        Dim sFileName As String = btn.CommandArgument.ToString.Trim

        'delete file
        File.Delete(Server.MapPath("~/images/retailer_images/" & sFileName))

        'refresh folders
        populate_existing_retailer_image_files()

        lbl_feedback.Text = "Retailer image file deleted."

    End Sub

#End Region

End Class
