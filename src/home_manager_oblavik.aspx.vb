Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Manages carousel records for page ID 2. Display order is kept as consecutive integers from 1:
''' adding appends after the last record, up and down swap neighbours, deleting closes the gap, and
''' any zero triggers a full renumber.
''' </summary>
Public Class home_manager_oblavik
    Inherits System.Web.UI.Page

#Region "procedural code"

    ' flag to indicate when an error occurs during validation of form inputs
    Dim form_error As Boolean

#End Region

#Region "form event handlers"

    ''' <summary>
    ''' The lists are filled only on first load; after each change the handlers rebind them
    ''' themselves.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' exit this sub if the page has been posted back to the server
        If IsPostBack Then
            ' On postback the lists and repeater come back from view state; rebinding here would
            ' clear lst_images and reselect its first item before btn_add_Click reads
            ' SelectedValue.
            Exit Sub
        End If

        ' set nav breadcrumb
        Dim events As New events_controller
        events.set_nav_selection("home_manager_oblavik", e)

        populate_image_list()
        populate_existing_images()

    End Sub

    ''' <summary>
    ''' populates list of images available for selection
    ''' </summary>
    ''' <remarks></remarks>
    Sub populate_image_list()

        ' clear list
        lst_images.Items.Clear()

        ' populate list with images from library
        ' =======================================

        ' instantiate image library collection
        Dim images As New library_image_collection

        ' get all gallery images
        images.get_all_index_items()

        ' get images currently used in homepage carousel
        ' used to indicate in list if an image is used or not
        Dim carousel_images As New carousel_image_collection
        ' Page ID 2 must match the page_id saved in btn_add_Click, or added images would not be
        ' marked as in use.
        carousel_images.get_carousel_images(2)

        ' instantiate listitem in top position of 'images' listbox control
        Dim initial_image_listitem As New ListItem
        ' Value "0" marks the placeholder; btn_add_Click skips web image generation when this item
        ' is selected.
        initial_image_listitem.Value = "0"
        initial_image_listitem.Text = "Please choose …"

        ' check listbox doesn't already contain this item and insert item if necessary
        If lst_images.Items.IndexOf(initial_image_listitem) = -1 Then
            lst_images.Items.Insert(0, initial_image_listitem)
        End If

        ' loop thru image library and insert image filenames into dropdown
        For Each image As library_image In images

            ' declare variable to hold final text value for listitem
            Dim image_name As String = String.Empty

            ' copy image name into variable
            image_name = image.image_filename

            ' append (unpublished) to listitem text value if image not published
            If image.publish = 0 Then
                ' Suffixes change only the text; the value stays the image ID, so selection and
                ' the in-use check are unaffected.
                image_name &= " (unpublished)"
            End If

            ' loop thru carousel images
            For Each carousel_image As carousel_image In carousel_images

                ' check if current image is already used in homepage carousel
                If image.ID = carousel_image.image_filename Then
                    ' append text to indicate this image is already used
                    image_name &= " (in use)"

                    ' drop out of the loop if match found
                    Exit For

                End If

            Next

            ' instantiate a listitem to represent this step
            Dim li As New ListItem

            ' set listitem value to image id
            li.Value = image.ID

            ' set listitem text to image filename
            li.Text = image_name

            ' check listitem doesn't already exist in 'images' listbox control
            If lst_images.Items.IndexOf(li) = -1 Then

                ' add listitem representing step to listbox control
                lst_images.Items.Add(li)

            End If

        Next

        'set initial selection
        lst_images.Items(0).Selected = True

    End Sub

    ''' <summary>
    ''' populates repeater with images currently being used in homepage carousel
    ''' </summary>
    ''' <remarks></remarks>
    Sub populate_existing_images()

        ' instantiate image library collection
        Dim carousel_images As New carousel_image_collection

        ' get images currently used in homepage carousel
        carousel_images.get_carousel_images(2)

        ' check if any record has a 'display_order' of 0 
        ' two (or more) records will have an order value of 0 if new images have just been appended to the collection
        Dim display_order_not_set As Boolean = False
        ' A single zero triggers renumbering of every record as 1, 2, 3 in the order the
        ' collection returns them, saving each one. Example: orders 0, 0, 3 become 1, 2, 3.
        For Each carousel_image As carousel_image In carousel_images
            If carousel_image.display_order = 0 Then
                display_order_not_set = True
                Exit For
            End If
        Next

        ' apply display order if any display_order values are 0 - this will be the case if new images have just been added
        ' or there's a conflict in display order values for whatever reason
        If display_order_not_set Then

            ' declare int variable to store order       
            Dim order As Integer = 1 ' must start with 1 as the display_order starts at 0

            ' loop thru image collection and assign order integer to carousel images
            For Each carousel_image As carousel_image In carousel_images

                ' set display_order
                carousel_image.display_order = order

                ' save changes to back to db
                carousel_image.Save()

                ' increment order int variable by 1
                order += 1

            Next

        End If

        ' bind collection of carousel images to repeater
        rpt_current_images.DataSource = carousel_images
        ' ItemDataBound reads DataSource back to detect an empty carousel, so the collection must
        ' be assigned before DataBind.
        rpt_current_images.DataBind()

    End Sub

    ''' <summary>
    ''' add/populate content for each carousel image inside the repeater
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub rpt_current_images_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_current_images.ItemDataBound

        ' check repeater has content
        If CType(rpt_current_images.DataSource, IEnumerable).Cast(Of Object)().Count = 0 Then

            ' show empty list message
            If e.Item.ItemType = ListItemType.Footer Then

                ' get the control you added since it isn't bound to a datasource   
                Dim lbl_images_empty As Label = CType(e.Item.FindControl("lbl_images_empty"), Label)
                ' The footer template must contain lbl_images_empty; it is only shown when the
                ' bound collection has no records.
                lbl_images_empty.Visible = True

            End If

            ' exit sub
            Exit Sub

        End If

        ' DataItem is only set for item and alternating rows; header, footer and separator rows
        ' fall through.
        If e.Item.ItemType = ListItemType.Item Or
            e.Item.ItemType = ListItemType.AlternatingItem Then

            ' cast dataitem to carousel_image
            Dim carousel_image As carousel_image = DirectCast(e.Item.DataItem, carousel_image)

            ' name
            Dim lbl_image_name As Label = CType(e.Item.FindControl("lbl_image_name"), Label)
            ' Example: a stored ID of 12 is shown as "12.jpg".
            lbl_image_name.Text = carousel_image.image_filename & ".jpg"

            ' position
            Dim lbl_image_position As Label = CType(e.Item.FindControl("lbl_image_position"), Label)
            ' Example: an image_position of 50 is shown as "50%".
            lbl_image_position.Text = String.Format("{0}%", carousel_image.image_position)

            ' caption
            Dim lbl_image_caption As Label = CType(e.Item.FindControl("lbl_image_caption"), Label)
            lbl_image_caption.Text = carousel_image.caption

            ' link
            Dim lbl_image_link As Label = CType(e.Item.FindControl("lbl_image_link"), Label)
            lbl_image_link.Text = carousel_image.link

            ' move image up
            Dim btn_image_up As Button = CType(e.Item.FindControl("btn_image_up"), Button)
            ' The up, down and delete handlers read the record ID back from CommandArgument, so
            ' all three buttons must carry carousel_image.ID.
            btn_image_up.CommandArgument = carousel_image.ID

            ' move image down
            Dim btn_image_down As Button = CType(e.Item.FindControl("btn_image_down"), Button)
            btn_image_down.CommandArgument = carousel_image.ID

            ' delete image
            Dim btn_delete_image As Button = CType(e.Item.FindControl("btn_delete_image"), Button)
            btn_delete_image.CommandArgument = carousel_image.ID

        End If

    End Sub

    ''' <summary>
    ''' add image to carousel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btn_add_Click(sender As Object, e As EventArgs) Handles btn_add.Click

        ' set form error to false
        form_error = False

        ' re-validate to ensure client side script can't be bypassed
        If Page.IsValid = False Then
            ' When any validator fails, nothing is saved and only the error popup script below
            ' runs.
            form_error = True
        End If

        ' create empty carousel_image instance which is used to extract audit data from form - see end of sub
        Dim carousel_image As New carousel_image(0, True)

        ' initialise event_controller class
        Dim events As New events_controller

        ' populate event properties
        ' ==============================================================================================================
        events.prepare_audit(Nothing, e)

        ' create carousel_image record
        If form_error = False Then

            ' declare int variable to hold display_order
            Dim carousel_image_order_index As Integer = 1

            ' instantiate carousel_image_collection and populate with current carousel_images
            Dim carousel_images As New carousel_image_collection
            ' The new position is the last item's display_order plus one, which relies on
            ' get_carousel_images returning records in ascending display_order. Example: a last
            ' order of 4 gives 5; an empty carousel keeps the default of 1.
            carousel_images.get_carousel_images(2)

            ' get last item in collection if collection not empty
            If carousel_images.Count <> 0 Then

                ' increment carousel_image_order_index to next index value
                carousel_image_order_index = CType(carousel_images(carousel_images.Count - 1), carousel_image).display_order + 1

            End If

            ' get data entry values and store in object class props
            ' ========================================================
            carousel_image.active = 1
            ' Must stay equal to the ID passed to get_carousel_images, or the new record would be
            ' missing from every list on this page.
            carousel_image.page_id = 2
            ' image_filename stores the library image ID taken from the list value, not a file
            ' name; populate_image_list matches it against image.ID to mark images in use, and the
            ' repeater shows it with ".jpg" appended.
            carousel_image.image_filename = lst_images.SelectedValue
            carousel_image.caption = tb_caption.Text.Trim
            carousel_image.link = tb_link.Text.Trim

            carousel_image.image_position = lst_image_positions.SelectedValue
            carousel_image.display_order = carousel_image_order_index
            carousel_image.lock_timestamp = ""
            carousel_image.lock_user_id = 0

            ' create new carousel image record and store the record identifier 
            carousel_image.ID = carousel_image.Save()

            ' update carousel_image object audit dataset
            carousel_image.refresh_audit_dataset()

            ' set event properties
            ' ===================================================================================
            events.action_audit(carousel_image.audit_dataset, e)

            ' clear audit properties from object class
            events.clear_audit(Nothing, e)

            ' generate web image file
            If lst_images.SelectedValue <> "0" Then

                ' instantiate class
                Dim tools As New general_tools
                ' Runs after the record is saved. The selected library image ID is passed as iid,
                ' e.g. "?iid=12" appended to the generate_web_image_uri application value; CInt
                ' throws if the value is not numeric.
                tools.make_web_request(String.Format("{0}?iid={1}", Application("generate_web_image_uri"), CInt(lst_images.SelectedValue.ToString.Trim)))

            End If

            'clear form inputs
            tb_caption.Text = String.Empty
            tb_link.Text = String.Empty
            lst_image_positions.ClearSelection()

            'set initial selection
            lst_image_positions.SelectedIndex = 5

            ' populate list of existing images
            populate_existing_images()

            ' populate list of images available for selection
            populate_image_list()

        End If

        ' form validation FAIL — launch error popup modal
        ' ===============================================
        If form_error Then

            ' declare string variable to hold client script
            Dim client_script As New System.Text.StringBuilder

            ' ScriptManager.RegisterStartupScript runs the script after both full and asynchronous
            ' postbacks.
            With client_script

                ' make div visible
                .AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")

            End With

            ' launch the validation summary popup
            ScriptManager.RegisterStartupScript(Page, Page.GetType(), "show_error", client_script.ToString, True)

        End If

    End Sub

    ''' <summary>
    ''' reposition carousel image up
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub btn_image_up_Click(sender As Object, e As EventArgs)

        ' cast sender as Button
        Dim btn_image_up As Button = CType(sender, Button)

        ' obtain record id from button's command argument
        Dim carousel_image_id As Integer = CInt(btn_image_up.CommandArgument)

        ' create instance of carousel_image object
        Dim carousel_image As New carousel_image(carousel_image_id, False)

        ' if display is not 1 (first) then
        If carousel_image.display_order <> 1 Then

            ' instantiate image library collection
            Dim carousel_images As New carousel_image_collection

            ' get images currently used in homepage carousel
            carousel_images.get_carousel_images(2)

            ' loop thru images
            For Each record As carousel_image In carousel_images

                ' set record below current position down a notch
                If record.display_order = carousel_image.display_order - 1 Then
                    record.display_order += 1
                    record.Save()
                End If

                ' set selected image up a notch
                If record.ID = carousel_image_id Then
                    ' carousel_image is a separate instance loaded before the loop, so its
                    ' display_order keeps the original value throughout and both tests compare
                    ' against the starting position. Example: moving the image at 3 sets the image
                    ' at 2 to 3 and this one to 2.
                    record.display_order -= 1
                    record.Save()
                End If

            Next

            ' re-populate list of existing images
            populate_existing_images()

        End If

    End Sub

    ''' <summary>
    ''' reposition carousel image down
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub btn_image_down_Click(sender As Object, e As EventArgs)

        ' cast sender as Button
        Dim btn_image_down As Button = CType(sender, Button)

        ' obtain record id from button's command argument
        Dim carousel_image_id As Integer = CInt(btn_image_down.CommandArgument)

        ' create instance of carousel_image object
        Dim carousel_image As New carousel_image(carousel_image_id, False)

        ' instantiate image library collection
        Dim carousel_images As New carousel_image_collection

        ' get images currently used in homepage carousel
        carousel_images.get_carousel_images(2)

        ' get last item in collection
        Dim last_item As carousel_image = carousel_images(carousel_images.Count - 1)

        ' if display order number is less than the last item in the collection then
        ' ie. we can't incrememt image position below last image
        If carousel_image.display_order < last_item.display_order Then

            ' loop thru images
            For Each record As carousel_image In carousel_images

                ' set selected image down a notch
                If record.ID = carousel_image_id Then
                    ' After this increment the record's display_order equals the old position plus
                    ' one, so the next test must exclude its ID or it would be moved straight
                    ' back. Example: the image at 2 goes to 3 and the image at 3 goes to 2.
                    record.display_order += 1
                    record.Save()
                End If

                ' set record below current position up a notch
                If (record.ID <> carousel_image_id) And (record.display_order = carousel_image.display_order + 1) Then
                    record.display_order -= 1
                    record.Save()
                End If

            Next

            ' re-populate list of existing images
            populate_existing_images()

        End If

    End Sub

    ''' <summary>
    ''' delete image from carousel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub btn_delete_image_Click(sender As Object, e As EventArgs)

        ' cast sender as Button
        Dim btn_delete_image As Button = CType(sender, Button)

        ' delete carousel_image
        ' get record id of carousel_image from button's command argument value
        Dim carousel_image_id As Integer = btn_delete_image.CommandArgument

        ' instantiate carousel_image 
        Dim carousel_image As New carousel_image(carousel_image_id, True)

        ' initialise event_controller class
        Dim events As New events_controller

        ' populate event properties
        ' ==============================================================================================================
        events.prepare_audit(carousel_image.audit_dataset, e)

        ' delete carousel_image link record
        ' ===================================================================================================

        ' instantiate carousel_image collection object
        Dim carousel_images As New carousel_image_collection

        ' get collection of car_image records
        carousel_images.get_carousel_images(2)

        ' select
        Dim last_item As carousel_image = carousel_images(carousel_images.Count - 1)

        ' re-calibrate function parameters
        ' ======================================================================================
        ' check the display_order value of the last item in the collection and the image being deleted. 
        ' If the display_order number of the deleted image is less than the display_order number of the last item then
        ' we decrease the display_order number of all lower order display_order numbers by 1 to prevent skipped
        ' values. 
        If carousel_image.display_order < last_item.display_order Then

            ' loop thru images
            For Each record As carousel_image In carousel_images

                'if record has a higher display_order number than deleted item
                If record.display_order > carousel_image.display_order Then

                    ' then decrease display_order number by 1
                    record.display_order -= 1

                    ' save amendments
                    record.Save()

                End If

            Next

        End If
        ' ==========================================================================================

        ' delete link
        carousel_image.delete()

        ' set event properties
        ' ===================================================================================
        events.action_audit(Nothing, e)

        ' clear audit properties from object class
        events.clear_audit(Nothing, e)

        ' re-populate list of existing images
        populate_existing_images()

        ' populate list of images available for selection
        populate_image_list()

    End Sub

#End Region

End Class
