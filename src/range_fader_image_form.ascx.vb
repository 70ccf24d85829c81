' Edits the set of fader images attached to one range, whose ID is held in item_id. Each load
' rebuilds a drop-down of the range's library images and binds a repeater of its current fader
' images, renumbering their display order first when any is zero. The repeater's buttons carry
' record IDs in CommandArgument, and the up, down and delete handlers read these to change display
' orders, save, and rebind. Add and delete wrap their changes in prepare_audit, action_audit and
' clear_audit calls on an events_controller. Closing the form, and some unloads, clear the range's
' lock fields.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

Partial Class admin_range_fader_image_form
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Set by the add handler when page validation fails, and then used to choose between saving
    ''' and showing the error popup.
    ''' </summary>
    Private _form_error As Boolean
    ''' <summary>
    ''' Holds the range ID, which every query, new record and lock release in this control uses.
    ''' </summary>
    Public _item_id As Integer
    ''' <summary>
    ''' Copied into hf_native_lock_timestamp on load unless that hidden field already holds a date.
    ''' </summary>
    Public _locked_timestamp As String
    Public _save_mode As Integer
    Public current_postback_control_id As String

    Public Property form_error As Boolean
        Get
            Return _form_error
        End Get
        Set(ByVal Value As Boolean)
            _form_error = Value
        End Set
    End Property
    Public Property item_id As Integer
        Get
            Return _item_id
        End Get
        Set(ByVal Value As Integer)
            _item_id = Value
        End Set
    End Property
    Private _range_id As String
    Public Property range_id As String
        Get
            Return _range_id
        End Get
        Set(ByVal Value As String)
            _range_id = Value
        End Set
    End Property
    Public Property locked_timestamp As String
        Get
            Return _locked_timestamp
        End Get
        Set(ByVal Value As String)
            _locked_timestamp = Value
        End Set
    End Property
    Public Property save_mode As Integer
        Get
            Return _save_mode
        End Get
        Set(ByVal Value As Integer)
            _save_mode = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs on every request, postbacks included, before any button click handler, so the drop-down
    ''' and repeater are rebuilt each time.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        save_mode = 1

        populate_image_list()

        ' image details
        If Not IsDate(hf_native_lock_timestamp.Value) Then
            ' Keeping an existing date lets the value captured on the first load survive postbacks
            ' instead of being overwritten.
            hf_native_lock_timestamp.Value = locked_timestamp
        End If

        ' images
        populate_existing_images()

    End Sub
    ''' <summary>
    ''' Builds the drop-down from the range's library images and marks each entry's state in its
    ''' text.
    ''' </summary>
    Sub populate_image_list()

        lst_images.Items.Clear()

        ' range
        Dim thisRange As Integer = item_id

        Dim imageFiles As New library_image_collection
        imageFiles.get_library_images_by_range(thisRange)

        Dim usedImages As New range_fader_image_collection
        usedImages.get_range_fader_images_by_range_id(thisRange)

        ' populate the drop down list with empty value
        Dim emptyItem As New ListItem
        ' The add handler treats the value "0" as no image when it decides whether to request a
        ' thumbnail.
        emptyItem.Value = "0"
        emptyItem.Text = "Please choose …"
        ' ListItem equality compares both Text and Value, and the list has just been cleared, so
        ' this check always inserts the placeholder.
        If lst_images.Items.IndexOf(emptyItem) = -1 Then lst_images.Items.Insert(0, emptyItem)

        ' populate the drop down list with image filenames
        For Each libImage As library_image In imageFiles

            Dim imageText As String = String.Empty
            imageText = libImage.image_filename

            If libImage.publish = 0 Then
                imageText &= " (unpublished)"
            End If

            ' A library image counts as used when its ID equals some fader image's image_filename.
            ' The GoTo leaves the inner loop at the first match, so " (in use)" is added only
            ' once; for example, an unpublished, used file "a" shows as "a (unpublished) (in
            ' use)".
            For Each usedImage As range_fader_image In usedImages
                If libImage.ID = usedImage.image_filename Then
                    imageText &= " (in use)"
                    GoTo skipImageAdd
                End If
            Next

skipImageAdd:

            Dim thisItem As New ListItem
            thisItem.Value = libImage.ID
            thisItem.Text = imageText

            ' Skips an entry whose text and value both match one already added.
            If lst_images.Items.IndexOf(thisItem) = -1 Then
                lst_images.Items.Add(thisItem)
            End If

        Next

        ' Item 0 is the placeholder, so each rebuild resets the selection to it.
        lst_images.Items(0).Selected() = True

    End Sub
    ''' <summary>
    ''' Loads the range's fader images, repairs their ordering if needed and binds them to the
    ''' repeater.
    ''' </summary>
    Sub populate_existing_images()

        Dim thisRange As Integer = item_id

        ' set the image display order
        Dim existingImages As New range_fader_image_collection()
        existingImages.get_range_fader_images_by_range_id(thisRange)

        ' check that the display order is set
        Dim displayOrderSet As Boolean = False
        ' displayOrderSet becomes True as soon as any image has display order 0, and the GoTo
        ' stops the scan at that point.
        For Each existingImage As range_fader_image In existingImages
            If existingImage.display_order = 0 Then
                displayOrderSet = True
                GoTo skipDisplayOrderCheck
            End If
        Next

skipDisplayOrderCheck:

        If displayOrderSet Then
            Dim imageOrder As Integer = 1
            ' Renumbers in collection order and saves each image on its own; orders 0, 2, 5 become
            ' 1, 2, 3.
            For Each existingImage As range_fader_image In existingImages
                existingImage.display_order = imageOrder
                existingImage.Save()
                imageOrder += 1
            Next
        End If

        ' bind the data to the list
        rpt_images.DataSource = existingImages
        ' Binding raises rpt_images_ItemDataBound for every row and for the footer.
        rpt_images.DataBind()

    End Sub
    Private Sub rpt_images_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rpt_images.ItemDataBound

        ' An empty data source still binds the footer, which holds the empty-list label.
        If CType(rpt_images.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then

            If e.Item.ItemType = ListItemType.Footer Then
                Dim noImagesLabel As Label = e.Item.FindControl("lbl_images_empty")
                noImagesLabel.Visible = True
            End If

        Else

            If (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.AlternatingItem) Then

                Dim existingImage As range_fader_image = e.Item.DataItem

                Dim lbl_image_name As Label = e.Item.FindControl("lbl_image_name")
                ' ".jpg" is added to whatever image_filename holds, for display only.
                lbl_image_name.Text = existingImage.image_filename & ".jpg"

                Dim lbl_image_position As Label = e.Item.FindControl("lbl_image_position")
                ' A position of 50 is shown as "50%".
                lbl_image_position.Text = String.Format("{0}%", existingImage.image_position)

                Dim btn_image_up As Button = e.Item.FindControl("btn_image_up")
                ' The click handlers convert this record ID back to an Integer to find the image.
                btn_image_up.CommandArgument = existingImage.ID

                Dim btn_image_down As Button = e.Item.FindControl("btn_image_down")
                btn_image_down.CommandArgument = existingImage.ID

                Dim btn_delete_image As Button = e.Item.FindControl("btn_delete_image")
                btn_delete_image.CommandArgument = existingImage.ID

            End If

        End If

    End Sub
    ''' <summary>
    ''' Moves an image one step toward order 1 by swapping places with the image just above it.
    ''' </summary>
    Protected Sub btn_image_up_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' range id
        Dim thisItem As Integer = item_id

        ' get the selected range fader image display order
        Dim selectedImage As Integer = DirectCast(sender, Button).CommandArgument()

        ' get the image details
        Dim currentImage As New range_fader_image(selectedImage, False)

        ' Order 1 is the top, so nothing is saved or rebound.
        If currentImage.display_order = 1 Then
            ' nothing changes
        Else

            ' get the images
            Dim existingImages As New range_fader_image_collection()
            existingImages.get_range_fader_images_by_range_id(thisItem)

            ' currentImage is a separate object, so its display_order keeps its original value
            ' while the collection entries change, and both tests compare against it. For a
            ' selected image at 3, the image at 2 becomes 3 and the selected one becomes 2.
            For Each existingImage As range_fader_image In existingImages

                ' move the previous image down
                If existingImage.display_order = (currentImage.display_order - 1) Then
                    existingImage.display_order += 1
                    existingImage.Save()
                End If

                ' move the selected image up
                If existingImage.ID = selectedImage Then
                    existingImage.display_order -= 1
                    existingImage.Save()
                End If

            Next

            ' Rebinds only the repeater; the drop-down does not change.
            populate_existing_images()

        End If

    End Sub
    ''' <summary>
    ''' Moves an image one step away from order 1 by swapping places with the image just below it.
    ''' </summary>
    Protected Sub btn_image_down_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' range id
        Dim thisItem As Integer = item_id

        ' get the selected range fader image display order
        Dim selectedImage As Integer = DirectCast(sender, Button).CommandArgument()

        ' get the image details
        Dim currentImage As New range_fader_image(selectedImage, False)

        ' get the number of the last image
        Dim existingImages As New range_fader_image_collection()
        existingImages.get_range_fader_images_by_range_id(thisItem)
        ' The display order of the collection's last element is the upper bound.
        Dim lastImage As range_fader_image = existingImages(existingImages.Count() - 1)

        If currentImage.display_order >= lastImage.display_order Then
            ' nothing changes
        Else

            For Each existingImage As range_fader_image In existingImages

                ' move the selected image down
                If existingImage.ID = selectedImage Then
                    existingImage.display_order += 1
                    existingImage.Save()
                End If

                ' move the next image up
                If Not (existingImage.ID = selectedImage) And (existingImage.display_order = (currentImage.display_order + 1)) Then
                    existingImage.display_order -= 1
                    existingImage.Save()
                End If

            Next

            populate_existing_images()

        End If


    End Sub
    ''' <summary>
    ''' Deletes an image and closes the gap it leaves in the display order.
    ''' </summary>
    Protected Sub btn_delete_image_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' range id
        Dim thisItem As Integer = item_id

        ' number selected image
        Dim thisButton As Button = CType(sender, Button)
        Dim selectedImage As Integer = thisButton.CommandArgument()

        ' get the image details
        Dim thisImage As New range_fader_image(selectedImage, True)

        Dim thisController As New events_controller
        ' The audit snapshot is taken from the loaded record before it is deleted.
        thisController.prepare_audit(thisImage.audit_dataset, e)

        ' get the number of the last image
        Dim existingImages As New range_fader_image_collection()
        existingImages.get_range_fader_images_by_range_id(thisItem)
        Dim lastImage As range_fader_image = existingImages(existingImages.Count() - 1)

        ' Deleting the last image leaves no later orders to shift.
        If thisImage.display_order >= lastImage.display_order Then
            ' nothing changes
        Else

            For Each existingImage As range_fader_image In existingImages

                ' Deleting order 2 of four shifts orders 3 and 4 to 2 and 3.
                If existingImage.display_order > thisImage.display_order Then
                    existingImage.display_order -= 1
                    existingImage.Save()
                End If

            Next

        End If

        ' delete the image
        thisImage.delete()

        ' The prepared snapshot is recorded only after the record is gone.
        thisController.action_audit(Nothing, e)
        thisController.clear_audit(Nothing, e)

        populate_existing_images()
        ' Rebuilding the drop-down drops the " (in use)" mark from the deleted image's entry.
        populate_image_list()

    End Sub
    ''' <summary>
    ''' Validates the form, appends a new fader image to the range, audits it and requests a
    ''' thumbnail.
    ''' </summary>
    Private Sub btn_edit_range_image_add_Click(sender As Object, e As EventArgs) Handles btn_edit_range_image_add.Click

        form_error = False

        ' check the page is valid before trying to do anything
        If Not Page.IsValid Then
            ' An invalid form skips the save and goes to the ElseIf branch, which shows the popup.
            form_error = True
        End If

        ' create a new item
        Dim thisItem As New range_fader_image(0, True)

        ' create the controller object
        Dim thisController As New events_controller
        ' No snapshot is passed because the new record has none yet.
        thisController.prepare_audit(Nothing, e)

        If Not form_error Then

            ' set the image display order
            Dim imageOrder As Integer = 1

            Dim existingImages As New range_fader_image_collection()
            existingImages.get_range_fader_images_by_range_id(item_id)

            If existingImages.Count <> 0 Then
                ' The new image goes after the last element; a last order of 4 gives 5, and an
                ' empty range gives 1.
                imageOrder = existingImages(existingImages.Count() - 1).display_order + 1
            End If

            ' create the record
            thisItem.active = 1
            thisItem.range_id = item_id
            thisItem.image_filename = lst_images.SelectedValue
            thisItem.image_position = lst_image_positions.SelectedValue
            thisItem.display_order = imageOrder
            thisItem.lock_timestamp = ""
            thisItem.lock_user_id = 0
            ' The ID returned by Save is stored so that refresh_audit_dataset reads the new
            ' record.
            thisItem.ID = thisItem.Save()

            thisItem.refresh_audit_dataset()
            thisController.action_audit(thisItem.audit_dataset, e)
            thisController.clear_audit(Nothing, e)

            ' fire off the web request to generate a thumbnail “queued” version
            If lst_images.SelectedValue <> "0" Then
                Dim thisTools As New general_tools

                ' Builds the request from the application-level generate_web_image_uri setting,
                ' with the selected image ID as the iid parameter.
                Dim downloadURI As String = String.Format("{0}?iid={1}", Application("generate_web_image_uri"), CInt(lst_images.SelectedValue.ToString().Trim()))
                thisTools.make_web_request(downloadURI)
            End If

            ' refresh the images list
            populate_existing_images()

            ' refresh the “available images” list
            populate_image_list()

            ' scroll to the final image to add in the positions to insert an image
            Me.lst_image_positions.ClearSelection()
            ' Selects the sixth position entry, because the index is zero-based.
            Me.lst_image_positions.SelectedIndex = 5

        ElseIf (form_error) Then
            ' show the alert
            Dim jScript As New Text.StringBuilder
            jScript.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ' Registering through ScriptManager on the panel lets the popup script run after
            ' partial postbacks as well as full ones.
            ScriptManager.RegisterStartupScript(Me.pnl_range_image_edit, pnl_range_image_edit.GetType(), "show_error", jScript.ToString, True)
        End If

    End Sub
    ''' <summary>
    ''' Cancels editing: clears the audit, blanks the range's lock fields, then reports that no
    ''' changes were saved.
    ''' </summary>
    Private Sub btn_edit_range_image_close_Click(sender As Object, e As EventArgs) Handles btn_edit_range_image_close.Click

        ' nothing is chnaged
        Dim itemLabel As String = item_id

        Dim thisController As New events_controller
        thisController.clear_audit(Nothing, e)

        ' release the lock on the record
        Dim releaseRange As New range(item_id, False)
        releaseRange.lock_timestamp = ""
        releaseRange.lock_user_id = 0
        releaseRange.Save()

        thisController.no_changes_saved_click(itemLabel, e)

    End Sub
    ''' <summary>
    ''' Decides on unload whether to release the range lock, based on the ID of the control that
    ''' caused the postback.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload

        '' see if we have a null post back control (they don't trigger a Page_Unload event when clicked)
        Dim runUnLock As Boolean = False

        Dim controlID As String = getPostBackControlID()

        ' this control closing might be happening due to the fact that the user clicked the browser "Back" button
        ' in which case 2 events happen, close form plus Page_Unload – in the latter case, the controlID will be a single character so look out for that …
        If controlID.Length = 1 Then
            runUnLock = True
        End If

        If Not runUnLock Then

            Dim result() As String = controlID.Split("_")

            ' if the control ID ends in a number then try to unlock the record
            If result.Count() = 2 AndAlso IsNumeric(result(1)) Then
                runUnLock = True
            End If

        End If

        If runUnLock Then

            ' release the lock on the record
            Dim releaseRange As New range(item_id, False)
            releaseRange.lock_timestamp = ""
            releaseRange.lock_user_id = 0
            releaseRange.Save()

        End If

    End Sub
    ''' <summary>
    ''' Returns the ID of the control that caused the postback, or "auto" when none can be found.
    ''' </summary>
    Private Function getPostBackControlID() As String

        Try
            Dim postBackControl As Control = Nothing

            ' handle ImageButton/Button controls
            Dim postBackControlName As String = Me.Page.Request.Params.Get("__EVENTTARGET")
            ' __EVENTTARGET is filled by the __doPostBack script that LinkButtons and
            ' auto-postback controls use; ordinary submit buttons leave it empty.
            If Not postBackControlName Is Nothing AndAlso postBackControlName <> String.Empty Then
                postBackControl = Me.Page.FindControl(postBackControlName)
            Else

                ' handle non-ImageButton/Button controls (nested search)
                Dim foundControl As String = String.Empty
                Dim candidateControl As Control = Nothing

                For Each thisControl As String In Me.Page.Request.Form
                    ' An ImageButton posts its click coordinates as name.x and name.y, so the last
                    ' two characters are removed to get its name.
                    If thisControl.EndsWith(".x") OrElse thisControl.EndsWith(".y") Then
                        foundControl = thisControl.Substring(0, thisControl.Length - 2)
                        candidateControl = Me.Page.FindControl(foundControl)
                    Else
                        candidateControl = Me.Page.FindControl(thisControl)
                    End If
                    ' The first form key that resolves to a Button or ImageButton wins.
                    If TypeOf candidateControl Is Button OrElse TypeOf candidateControl Is ImageButton Then
                        postBackControl = candidateControl
                        Exit For
                    End If
                Next

            End If

            Return postBackControl.ID
        Catch ex As Exception
            ' Any exception gives "auto", including reading .ID on Nothing when no control was
            ' found, and Page_Unload never unlocks for that value.
            Return "auto"
        End Try

    End Function
End Class
