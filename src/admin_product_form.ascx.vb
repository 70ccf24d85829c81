' Manages the products of one range, each product pairing the range held in item_id with a finish,
' inside an admin page. Page_Load fills the finish and sample-door image drop-downs and binds the
' repeater of existing products, whose rows can save their flags, delete an unlinked product or
' start a discontinue. Discontinuing takes two postbacks: the preview collects every affected ID
' into six ViewState lists and shows counts, and the confirm handler reads those lists back to
' archive and delete records. Edits go through events_controller in the order prepare_audit,
' action_audit, clear_audit. The range's record lock is cleared on close and, for some postback
' sources, on unload.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text

''' <summary>
''' Code-behind for the product user control; item_id must be set to the range ID before Load,
''' because every query in this class reads it as the range.
''' </summary>
Public Class admin_product_form
    Inherits System.Web.UI.UserControl

    'variables used to collect values for audit purposes and error - prevention
    Private _form_error As Boolean
    ''' <summary>
    ''' Holds the range ID; no product ID is stored here.
    ''' </summary>
    Public _item_id As Integer
    Private _collection_id As String

    ''' <summary>
    ''' Copied into hf_native_lock_timestamp only while that hidden field does not yet hold a date,
    ''' so the first lock timestamp is kept across postbacks.
    ''' </summary>
    Public _locked_timestamp As String

    ' 1 = Add
    ' 2 = Edit
    Public _save_mode As Integer
    Public current_postback_control_id As String

    Public Property form_error() As Boolean
        Get
            Return _form_error
        End Get
        Set(ByVal value As Boolean)
            _form_error = value
        End Set
    End Property


    Public Property item_id() As Integer
        Get
            Return _item_id
        End Get
        Set(ByVal value As Integer)
            _item_id = value
        End Set
    End Property

    Public Property collection_id() As String
        Get
            Return _collection_id
        End Get
        Set(ByVal value As String)
            _collection_id = value
        End Set
    End Property

    Public Property locked_timestamp() As String
        Get
            Return _locked_timestamp
        End Get
        Set(ByVal value As String)
            _locked_timestamp = value
        End Set
    End Property

    Public Property save_mode() As Integer
        Get
            Return _save_mode
        End Get
        Set(ByVal value As Integer)
            _save_mode = value
        End Set
    End Property

    ''' <summary>
    ''' Product IDs to discontinue, kept in ViewState between the preview and confirm postbacks. The
    ''' getter hands back a new empty list that is not stored when the key is missing, so the list
    ''' must be assigned through the setter before Add. The setter puts the instance into ViewState,
    ''' later getter calls return that same instance, and the added items persist. The five lists
    ''' below follow the same rule.
    ''' </summary>
    Private Property list_product_ids() As List(Of Integer)
        Get
            If ViewState("list_product_ids") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("list_product_ids"), List(Of Integer))
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            ViewState("list_product_ids") = value
        End Set
    End Property

    ''' <summary>
    ''' Library image IDs found by the discontinue preview; the confirm step archives and deletes
    ''' these images and removes the range and fader images that use them.
    ''' </summary>
    Private Property list_image_ids() As List(Of Integer)
        Get
            If ViewState("list_image_ids") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("list_image_ids"), List(Of Integer))
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            ViewState("list_image_ids") = value
        End Set
    End Property

    ''' <summary>
    ''' your_project IDs linked to the product; the confirm step flags each one with
    ''' redundant_record = 1.
    ''' </summary>
    Private Property list_your_kitchen_ids() As List(Of Integer)
        Get
            If ViewState("list_your_kitchen_ids") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("list_your_kitchen_ids"), List(Of Integer))
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            ViewState("list_your_kitchen_ids") = value
        End Set
    End Property

    ''' <summary>
    ''' project_of_the_season IDs that point at an affected your_project through any of their three
    ''' project slots.
    ''' </summary>
    Private Property list_kos_ids() As List(Of Integer)
        Get
            If ViewState("list_kos_ids") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("list_kos_ids"), List(Of Integer))
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            ViewState("list_kos_ids") = value
        End Set
    End Property

    ''' <summary>
    ''' News IDs linked to the product; the confirm step flags each one as a redundant record.
    ''' </summary>
    Private Property list_news_ids() As List(Of Integer)
        Get
            If ViewState("list_news_ids") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("list_news_ids"), List(Of Integer))
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            ViewState("list_news_ids") = value
        End Set
    End Property

    ''' <summary>
    ''' Retailer display IDs that use the product; the confirm step deletes these records outright
    ''' instead of archiving them.
    ''' </summary>
    Private Property list_retailer_display_ids() As List(Of Integer)
        Get
            If ViewState("list_retailer_display_ids") Is Nothing Then
                Return New List(Of Integer)
            Else
                Return CType(ViewState("list_retailer_display_ids"), List(Of Integer))
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            ViewState("list_retailer_display_ids") = value
        End Set
    End Property


    ''' <summary>
    ''' Runs on every request, postbacks included, and before any button handler, so the lists and
    ''' repeater are rebuilt before a handler reads them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Page_Load always resets the mode to add.
        save_mode = 1
        ' Both drop-downs are cleared and refilled, and each ends with its "Please choose" entry
        ' selected.
        populate_finishes_list()
        populate_image_list()

        ' Unticks the five flags of the add form.
        cb_edit_product_public.Checked = False
        cb_edit_product_stock.Checked = False
        cb_edit_product_seasonal_finish.Checked = False
        cb_edit_product_sample_door.Checked = False
        cb_edit_product_new_finish.Checked = False

        ' IsDate fails for an empty or non-date value, so only in that case is the hidden field
        ' filled from locked_timestamp.
        If Not IsDate(hf_native_lock_timestamp.Value) Then
            hf_native_lock_timestamp.Value = locked_timestamp
        End If

        'render products
        populate_existing_products()

    End Sub


    ''' <summary>
    ''' Rebuilds the finish drop-down from the finishes that get_available_product_finishes_by_range
    ''' returns for this range. Value is the finish ID and index 0 is the "0" placeholder. The add
    ''' handler reads the selected value as the new product's finish.
    ''' </summary>
    Public Sub populate_finishes_list()

        lst_product_finishes.Items.Clear()
        Dim range_id As Integer = item_id

        'the first item in the list is always "please select..."

        Dim li_please_select As New ListItem
        li_please_select.Value = "0"
        li_please_select.Text = "Please choose …"

        ' The list was just cleared, so this test always finds nothing and the placeholder always
        ' goes in at index 0.
        If lst_product_finishes.Items.IndexOf(li_please_select) = -1 Then
            lst_product_finishes.Items.Insert(0, li_please_select)
        End If

        Dim fc As New finish_collection
        ' Fills fc with this range's finishes; the collection is then enumerated as finish
        ' objects.
        fc.get_available_product_finishes_by_range(range_id)
        For Each f As finish In fc
            Dim li As New ListItem

            li.Value = f.ID
            ' The text shows the name followed by the code in brackets; a finish with
            ' full_name_and_type "A" and finish_code "B" shows as "A (B)".
            li.Text = String.Format("{0} ({1})", f.full_name_and_type, f.finish_code)
            ' ListItemCollection.IndexOf matches an item with the same Text and Value, so a finish
            ' returned twice is listed once.
            If lst_product_finishes.Items.IndexOf(li) = -1 Then
                lst_product_finishes.Items.Add(li)
            End If

        Next

        ' The placeholder always sits at index 0, so it becomes the default selection.
        lst_product_finishes.Items(0).Selected = True

    End Sub

    ''' <summary>
    ''' Binds all products of the range to the repeater. DataBind raises ItemDataBound for the
    ''' header, each row and the footer, and that handler fills the rows' controls.
    ''' </summary>
    Public Sub populate_existing_products()

        Dim range_id As Integer = item_id

        Dim pc As New product_collection
        pc.get_all_products_by_range_id(range_id)

        rpt_products.DataSource = pc
        rpt_products.DataBind()

    End Sub

    ''' <summary>
    ''' Fills one repeater row from its product. With no products, it only makes the footer's empty
    ''' label visible.
    ''' </summary>
    Private Sub rpt_products_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_products.ItemDataBound

        Dim cls_gen_tools As New general_tools

        '--if product collection is zero and item type is footer then show the product empty label
        If CType(rpt_products.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then


            ' With an empty source only the header and footer are bound, so the empty-state label
            ' is handled in the footer.
            If e.Item.ItemType = ListItemType.Footer Then

                Dim lbl As Label = CType(e.Item.FindControl("lbl_products_empty"), Label)
                lbl.Visible = True

            End If

        Else
            ' Header, footer and separator items carry no product, so only data rows are filled.
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

                Dim p As product = CType(e.Item.DataItem, product)
                Dim lbl As Label = CType(e.Item.FindControl("lbl_product_name"), Label)

                lbl.Text = String.Format("{0} ({1})", p.full_name_and_type, p.finish_code)

                Dim label_for_cb As HtmlGenericControl = CType(e.Item.FindControl("label_for_cb_edit_existing_public"), HtmlGenericControl)
                Dim cb As CheckBox = CType(e.Item.FindControl("cb_edit_existing_public"), CheckBox)


                ' Pointing the label's for attribute at the checkbox's rendered ClientID lets a
                ' click on the label toggle that row's checkbox. Each row has its own ClientID, so
                ' this is set per row.
                label_for_cb.Attributes("for") = cb.ClientID


                ' The product flags are integers: 1 ticks the box, and any other value, 0
                ' included, leaves it unticked. The four blocks below follow the same rule.
                If p.public_item = 1 Then
                    cb.Checked = True
                Else
                    cb.Checked = False
                End If

                label_for_cb = CType(e.Item.FindControl("label_for_cb_edit_existing_stock"), HtmlGenericControl)
                cb = CType(e.Item.FindControl("cb_edit_existing_stock"), CheckBox)


                label_for_cb.Attributes("for") = cb.ClientID

                If p.stock = 1 Then
                    cb.Checked = True
                Else
                    cb.Checked = False
                End If

                label_for_cb = CType(e.Item.FindControl("label_for_cb_edit_existing_seasonal_finish"), HtmlGenericControl)
                cb = CType(e.Item.FindControl("cb_edit_existing_seasonal_finish"), CheckBox)

                label_for_cb.Attributes("for") = cb.ClientID

                If p.seasonal_finish = 1 Then
                    cb.Checked = True
                Else
                    cb.Checked = False
                End If

                label_for_cb = CType(e.Item.FindControl("label_for_cb_edit_existing_new_finish"), HtmlGenericControl)
                cb = CType(e.Item.FindControl("cb_edit_existing_new_finish"), CheckBox)


                label_for_cb.Attributes("for") = cb.ClientID


                If p.new_finish = 1 Then
                    cb.Checked = True
                Else
                    cb.Checked = False
                End If

                label_for_cb = CType(e.Item.FindControl("label_for_cb_edit_existing_sample_door"), HtmlGenericControl)
                cb = CType(e.Item.FindControl("cb_edit_existing_sample_door"), CheckBox)


                label_for_cb.Attributes("for") = cb.ClientID


                If p.sample_door = 1 Then
                    cb.Checked = True
                Else
                    cb.Checked = False
                End If

                ' A blank or whitespace-only filename leaves the label at its markup default.
                ' Otherwise ".jpg" is appended, so "door12" shows as "door12.jpg".
                If p.sample_door_image_filename.Trim.Length = 0 Then

                Else
                    lbl = CType(e.Item.FindControl("lbl_existing_sample_door_image_filename"), Label)
                    lbl.Text = String.Format("{0}.jpg", p.sample_door_image_filename)
                End If

                Dim ibtn As Button

                ibtn = CType(e.Item.FindControl("btn_apply_existing_product_settings"), Button)
                ' Each row button carries the product ID as text; the ItemCommand, discontinue and
                ' delete handlers turn it back into an Integer with CInt.
                ibtn.CommandArgument = CStr(p.ID)

                ibtn = CType(e.Item.FindControl("btn_discontinue_product"), Button)
                ibtn.CommandArgument = CStr(p.ID)

                Dim btn As Button = CType(e.Item.FindControl("btn_delete_product"), Button)
                btn.CommandArgument = CStr(p.ID)

                ' Runs up to four collection lookups for each row. The delete handler repeats the
                ' same check on the server, because links may be added between rendering and the
                ' click.
                If product_in_use(p.ID) Then
                    btn.Enabled = False
                    btn.ToolTip = "Delete unavailable - product in use"
                Else
                    btn.Enabled = True
                    btn.ToolTip = ""
                End If


            End If
        End If

    End Sub

    ''' <summary>
    ''' Reports whether any product_image link, retailer display, news product or your_project
    ''' product references the product. Each later lookup runs only while nothing has matched, so
    ''' the first hit ends the search.
    ''' </summary>
    Public Function product_in_use(ByVal target_product_id As Integer) As Boolean

        ' Nothing assigned to a Boolean is False, so the result stays False until a lookup finds a
        ' row.
        Dim result As Boolean = Nothing

        '--------has this product got any product_image links?
        Dim pic As New product_image_collection
        pic.get_all_links_by_product_id(target_product_id)

        If pic.Count <> 0 Then
            result = True
        End If

        '--------has this product been used in a retailer display?
        If Not result Then
            Dim rdc As New retailer_display_collection
            ' This lookup takes a CSV string, and a single ID such as 17 is passed as "17".
            rdc.get_retailer_displays_by_product_id_csv(target_product_id.ToString)

            If rdc.Count <> 0 Then
                result = True
            End If
        End If

        '--------has this product been used in a news article?
        If Not result Then
            Dim npc As New news_product_collection
            npc.get_news_products_by_product_id(target_product_id)

            If npc.Count <> 0 Then
                result = True
            End If
        End If

        '--------has this product been used in a your project?
        If Not result Then
            Dim ypc As New your_project_product_collection
            ypc.get_your_project_products_by_product_id(target_product_id)

            If ypc.Count <> 0 Then
                result = True
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Rebuilds the sample-door image drop-down with the range's library images, leaving out any
    ''' image already used by a range_product_image of the same range. Value is the library image
    ''' ID, which the add handler stores as the sample door image and sends as the iid parameter.
    ''' </summary>
    Public Sub populate_image_list()

        lst_images.Items.Clear()

        Dim range_id As Integer = item_id

        Dim div As New library_image_collection
        ' All library images for the range are candidates.
        div.get_library_images_by_range(range_id)

        Dim rpic As New range_product_image_collection
        ' Existing range product images give the exclusion set for the loop below.
        rpic.get_range_product_images_by_range_id(range_id)


        'the first item in the list is always "please select..."

        Dim li_please_select As New ListItem
        li_please_select.Value = "0"
        li_please_select.Text = "Please choose …"

        ' As with the finish list, the list was just cleared, so the placeholder is always
        ' inserted at index 0.
        If lst_images.Items.IndexOf(li_please_select) = -1 Then
            lst_images.Items.Insert(0, li_please_select)
        End If


        For Each di As library_image In div


            'iterate through the collection to find out whether or not it's in use
            Dim filename_is_in_use As Boolean = False

            ' Nested scan: for each library image every range product image is checked, so the
            ' work grows with the product of the two counts. Exit For stops at the first match.
            For Each rpi As range_product_image In rpic

                ' An image is excluded when its ID equals the image_filename value of any range
                ' product image. For example, library image 42 is hidden if some range product
                ' image has image_filename 42.
                If di.ID = rpi.image_filename Then
                    'the filename IS already in use by the current item
                    filename_is_in_use = True
                    Exit For
                End If

            Next

            If Not filename_is_in_use Then
                Dim li As New ListItem

                ' The ID, not the filename, is the value the add handler reads back.
                li.Value = di.ID
                li.Text = di.image_filename


                If lst_images.Items.IndexOf(li) = -1 Then
                    lst_images.Items.Add(li)
                End If
            End If



        Next

        ' The placeholder "0" is the default, and the add handler treats it as no image.
        lst_images.Items(0).Selected = True


    End Sub

    ''' <summary>
    ''' Every button inside a repeater row bubbles its command here, so only the apply button is
    ''' acted on. The row's five checkboxes are written to the product, active is forced to 1, and
    ''' the record lock is cleared.
    ''' </summary>
    Private Sub rpt_products_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rpt_products.ItemCommand

        ' Delete and discontinue buttons in the row also raise ItemCommand, and they are handled
        ' by their own Click handlers.
        If CType(e.CommandSource, Control).ID <> "btn_apply_existing_product_settings" Then Exit Sub

        ' Loads the product named by the clicked row's CommandArgument.
        Dim p As New product(CInt(e.CommandArgument), True)
        Dim cb_public As CheckBox = CType(e.Item.FindControl("cb_edit_existing_public"), CheckBox)
        Dim cb_stock As CheckBox = CType(e.Item.FindControl("cb_edit_existing_stock"), CheckBox)
        Dim cb_seasonal_finish As CheckBox = CType(e.Item.FindControl("cb_edit_existing_seasonal_finish"), CheckBox)
        Dim cb_sample_door As CheckBox = CType(e.Item.FindControl("cb_edit_existing_sample_door"), CheckBox)
        Dim cb_new_finish As CheckBox = CType(e.Item.FindControl("cb_edit_existing_new_finish"), CheckBox)

        'setup events_controller for the audit 
        Dim cls_events As New events_controller
        ' prepare_audit gets the dataset as loaded, before any change, and action_audit later gets
        ' the one refreshed after Save, so the audit call sees both states.
        cls_events.prepare_audit(p.audit_dataset, e)

        ' Saving from a row always makes the product active again.
        p.active = 1
        ' Convert.ToInt16 turns True into 1 and False into 0, matching the 1-means-ticked rule
        ' used when the row was bound.
        p.public_item = Convert.ToInt16(cb_public.Checked)
        ' Range, finish and sample door filename are given their own loaded values, so Save writes
        ' them back unchanged.
        p.range_id = p.range_id
        p.finish_id = p.finish_id
        p.stock = Convert.ToInt16(cb_stock.Checked)
        p.seasonal_finish = Convert.ToInt16(cb_seasonal_finish.Checked)
        p.new_finish = Convert.ToInt16(cb_new_finish.Checked)
        p.sample_door = Convert.ToInt16(cb_sample_door.Checked)
        p.sample_door_image_filename = p.sample_door_image_filename
        ' Clearing the lock fields releases any edit lock held on this product when it is saved.
        p.lock_timestamp = ""
        p.lock_user_id = 0
        p.Save()

        ' Refreshing must come after Save so the audit gets the stored values.
        p.refresh_audit_dataset()

        cls_events.action_audit(p.audit_dataset, e)
        ' Ends the audit cycle that prepare_audit started.
        cls_events.clear_audit(Nothing, e)

        ' Rebinding shows the saved flags, and the finish list is refilled because available
        ' finishes depend on the range's products.
        populate_existing_products()
        populate_finishes_list()

    End Sub


    ''' <summary>
    ''' Wired from the markup through the row button. CommandArgument holds the product ID, and
    ''' nothing is deleted if the product is now linked anywhere.
    ''' </summary>
    Protected Sub btn_delete_product_Click(sender As Object, e As EventArgs)

        Dim ibtn As Button = CType(sender, Button)
        Dim p As New product(CInt(ibtn.CommandArgument), True)

        ' Rechecked here, because the disabled button on the client does not stop a postback built
        ' by other means.
        If Not product_in_use(p.ID) Then

            'setup events_controller for the audit 
            Dim cls_events As New events_controller
            ' The dataset is captured before delete; after deletion there is no record left, so
            ' action_audit receives Nothing.
            cls_events.prepare_audit(p.audit_dataset, e)

            p.delete()

            cls_events.action_audit(Nothing, e)
            cls_events.clear_audit(Nothing, e)

        Else

        End If


        ' All three lists are rebuilt, so the product leaves the repeater and its finish and image
        ' become selectable again.
        populate_existing_products()
        populate_finishes_list()
        populate_image_list()

    End Sub

    ''' <summary>
    ''' Releases the range's edit lock and logs a cancel event according to save_mode.
    ''' </summary>
    Private Sub btn_edit_product_close_Click(sender As Object, e As EventArgs) Handles btn_edit_product_close.Click

        Dim range_id As Integer = item_id

        '-----------------------audit
        'setup events_controller for the audit      
        Dim range_string As String = CStr(range_id)

        Dim cls_events As New events_controller
        ' Any audit prepared earlier in the session is discarded before the cancel is logged.
        cls_events.clear_audit(Nothing, e)

        ' Saving the range with an empty timestamp and user 0 frees it for other editors.
        Dim r As New range(range_id, False)

        r.lock_timestamp = ""
        r.lock_user_id = 0

        r.Save()

        Select Case save_mode
            Case Is = 1
                cls_events.add_cancel_click(range_string, e)
            Case Is = 2
                cls_events.edit_cancel_click(range_string, e)
        End Select


    End Sub

    ''' <summary>
    ''' Adds a product for this range and the chosen finish after the validators and a duplicate
    ''' check pass, then refreshes the lists and shows the error popup if anything failed.
    ''' </summary>
    Private Sub btn_edit_product_add_Click(sender As Object, e As EventArgs) Handles btn_edit_product_add.Click

        'validate that the finish name isn't already in use
        form_error = False

        ' Page.IsValid reflects the markup validators; reading it assumes validation has run for
        ' this postback.
        If Not Page.IsValid Then
            form_error = True
        End If



        ' A blank product with ID 0. It is passed as the exclusion ID in the duplicate count, so
        ' no existing row is excluded.
        Dim p As New product(0, True)

        'setup events_controller for the audit     
        Dim cls_events As New events_controller

        ' There is no existing record, so no before-state is passed; the state after Save is given
        ' to action_audit.
        cls_events.prepare_audit(Nothing, e)

        If Not form_error Then
            '-----validate that the product isn't already in use in this project
            Dim existing_count As Integer
            ' Counts products that already join this range to the chosen finish; any count above 0
            ' blocks the insert. The placeholder "0" converts to finish 0.
            existing_count = p.product_range_finish_duplicate_count(item_id, CInt(lst_product_finishes.SelectedValue), p.ID)

            If Not existing_count = 0 Then
                form_error = True

                ' A CustomValidator created with IsValid False and added to Page.Validators lets a
                ' validation summary for "form_group" list the message without any markup for it.
                Dim cv As New CustomValidator
                cv.IsValid = False
                cv.ErrorMessage = "Finish type name is already in use"
                cv.ValidationGroup = "form_group"
                Page.Validators.Add(cv)

                ' Also marks the markup's own product-exists validator invalid so its text shows
                ' next to the field.
                custom_val_product_exists.IsValid = False
            End If
        End If

        If Not form_error Then

            With p
                .active = 1
                .public_item = Convert.ToInt32(cb_edit_product_public.Checked)
                .range_id = item_id
                .finish_id = CInt(lst_product_finishes.SelectedValue)
                .stock = Convert.ToInt32(cb_edit_product_stock.Checked)
                .seasonal_finish = Convert.ToInt32(cb_edit_product_seasonal_finish.Checked)
                .new_finish = Convert.ToInt32(cb_edit_product_new_finish.Checked)
                .sample_door = Convert.ToInt32(cb_edit_product_sample_door.Checked)
                ' "0" is the placeholder, so no image is stored; any other value is the library
                ' image ID from populate_image_list, trimmed.
                If lst_images.SelectedValue = "0" Then

                    .sample_door_image_filename = String.Empty
                Else


                .sample_door_image_filename = CStr(lst_images.SelectedValue.ToString.Trim)
                End If

                .lock_timestamp = ""
                .lock_user_id = 0
            End With

            ' Save on a new product returns the new ID, which the audit refresh needs.
            p.ID = p.Save()

            p.refresh_audit_dataset()

            cls_events.action_audit(p.audit_dataset, e)
            cls_events.clear_audit(Nothing, e)

            ' Only an actual image choice triggers a web image request.
            If Not lst_images.SelectedValue = "0" Then

                Dim gt As New general_tools
                ' The URI is the application setting followed by "?iid=" and the image ID; with
                ' the setting U and ID 42 the request goes to "U?iid=42".
                gt.make_web_request(String.Format("{0}?iid={1}", Application("generate_web_image_uri"), CInt(lst_images.SelectedValue.ToString.Trim)))


            End If


            ' The refreshed lists include the new product and drop the finish and image it used.
            populate_existing_products()
            populate_finishes_list()
            populate_image_list()

            ' The add form is emptied only after a successful save; on error the user's ticks
            ' stay.
            cb_edit_product_public.Checked = False
            cb_edit_product_stock.Checked = False
            cb_edit_product_seasonal_finish.Checked = False
            cb_edit_product_new_finish.Checked = False
            cb_edit_product_sample_door.Checked = False

        End If


        If form_error Then

            Dim sb As New StringBuilder
            sb.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")

            ' Registering against pnl_product_edit lets the script run after a partial postback of
            ' its update panel. The key "show_error" keeps it to one copy per response, and True
            ' wraps it in script tags.
            ScriptManager.RegisterStartupScript(pnl_product_edit, pnl_product_edit.GetType(), "show_error", sb.ToString, True)


        End If

    End Sub

    ''' <summary>
    ''' First step of discontinuing. It collects every record the product affects into the ViewState
    ''' lists, shows the count of each kind and opens the overview panel. Nothing is changed until
    ''' btn_confirm_discontinue is clicked, and its handler reads these lists.
    ''' </summary>
    Protected Sub btn_discontinue_product_Click(sender As Object, e As EventArgs)

        ' Resetting all six lists first stops IDs from an earlier preview in the same page session
        ' from reaching the confirm step, and puts a stored instance in ViewState so the Add calls
        ' below persist.
        list_product_ids = New List(Of Integer)
        list_image_ids = New List(Of Integer)
        list_your_kitchen_ids = New List(Of Integer)
        list_kos_ids = New List(Of Integer)
        list_news_ids = New List(Of Integer)
        list_retailer_display_ids = New List(Of Integer)

        Dim ibtn As Button = CType(sender, Button)
        Dim the_product_id As Integer = CInt(ibtn.CommandArgument)
        ' The confirm button gets the same product ID, so the confirm handler knows which product
        ' to name in the audit.
        btn_confirm_discontinue.CommandArgument = CStr(the_product_id)

        ' Loaded only to show the product's name and finish code in the preview.
        Dim p As New product(the_product_id, False)

        lbl_preview_discontinue_product_name.Text = String.Format("{0} ({1})", p.full_name_and_type, p.finish_code)



        ' The lookups below take CSV strings; with a single product this is just its ID as text.
        Dim the_product_id_csv As String = CStr(the_product_id)

        '---------------------------find how many active images are affected
        Dim image_count As Integer = 0

        ' The product itself is the only entry in the product list.
        list_product_ids.Add(CInt(the_product_id_csv))

        Dim ism As New image_search_tools
        ' Image search results come back in dt_image_search_results; each row's "id" column is a
        ' library image ID.
        ism.get_admin_images_by_product_ids(the_product_id_csv, 2)
        ' The row count is the number shown, and every row's ID is also kept for the confirm step.
        image_count = ism.dt_image_search_results.Rows.Count
        For Each drv As Object In ism.dt_image_search_results.Rows
            list_image_ids.Add(CInt(drv("id")))
        Next

        'display the image count
        lbl_preview_image_count.Text = CStr(image_count)

        '---------------------------find affected your projects / kitchens
        Dim affected_your_project_count As Integer = 0

        Dim yc As New your_project_collection

        If the_product_id_csv.Trim.Length = 0 Then
            'the product_variations_csv is empty - do nothing
        Else
            ' Projects found here are reused below to find the affected project_of_the_season
            ' items.
            yc.get_your_projects_by_associated_products_id_csv(the_product_id_csv, 0)
            affected_your_project_count = yc.Count()

            For Each yp As your_project In yc
                list_your_kitchen_ids.Add(yp.ID)
            Next
        End If

        'display the your project / kitchen count
        lbl_preview_your_kitchen_count.Text = CStr(affected_your_project_count)

        '----------------------------find affected kos items (indirectly affected by any their_project links)
        Dim affected_project_of_the_season_count As Integer = 0


        Dim pc_kos As New project_of_the_season_collection
        ' All project_of_the_season items are loaded, and each is tested against the affected
        ' projects.
        pc_kos.get_all_index_items()

        affected_project_of_the_season_count = 0

        For Each pots As project_of_the_season In pc_kos
            'iterate through each kos (regardless of year) and see if it pertains to one or more of the affected your_projects

            For Each yp As your_project In yc
                ' A match in any of the three slots counts the item once; Exit For keeps an item
                ' that names two affected projects from being counted or listed twice. An item
                ' with slots 5 and 7, when both projects are affected, counts as 1.
                If pots.your_project_id_1 = yp.ID Or pots.your_project_id_2 = yp.ID Or pots.your_project_id_3 = yp.ID Then
                    affected_project_of_the_season_count += 1
                    list_kos_ids.Add(pots.ID)
                    Exit For
                End If
            Next

        Next

        lbl_preview_kos_count.Text = CStr(affected_project_of_the_season_count)

        '----------------------------find news items impacted by product discontinuation
        Dim affected_news_item_count As Integer = 0
        Dim nc As New news_collection

        If the_product_id_csv.Trim.Length = 0 Then
            'the product_variations_csv is empty - do nothing

        Else
            ' Fills nc with news items associated with the product ID.
            nc.get_news_by_associated_products_id_csv(the_product_id_csv, 0)
            affected_news_item_count = nc.Count

            For Each n As news In nc
                list_news_ids.Add(n.ID)
            Next
        End If

        lbl_preview_related_items_news.Text = CStr(affected_news_item_count)

        '----------------------------find products impacted by retailer display
        Dim affected_retailer_display_item_count As Integer = 0
        Dim rdc As New retailer_display_collection

        If the_product_id_csv.Trim.Length = 0 Then
            'the product_variations_csv is empty - do nothing


        Else
            ' The same CSV lookup product_in_use uses, here keeping every display found.
            rdc.get_retailer_displays_by_product_id_csv(the_product_id_csv)
            affected_retailer_display_item_count = rdc.Count

            For Each rd As retailer_display In rdc
                list_retailer_display_ids.Add(rd.ID)
            Next
        End If

        lbl_preview_retailer_display_count.Text = CStr(affected_retailer_display_item_count)


        Dim sb As New StringBuilder
        sb.AppendLine(" document.getElementById(""discontinue_overview_div"").style.visibility = 'visible';")
        ' The key "show_overview" keeps one copy of the script per response; the script makes the
        ' overview div visible.
        ScriptManager.RegisterStartupScript(pnl_product_edit, pnl_product_edit.GetType(), "show_overview", sb.ToString, True)


    End Sub


    ''' <summary>
    ''' Second step of discontinuing, run from the overview panel. It depends entirely on the lists
    ''' stored by the preview: if they are missing, the getters return empty lists and only the
    ''' audit event is logged. Linked items are flagged or removed, image links and their parent
    ''' records are copied into the redundant tables, and then the product and its library images
    ''' are copied and deleted.
    ''' </summary>
    Private Sub btn_confirm_discontinue_Click(sender As Object, e As EventArgs) Handles btn_confirm_discontinue.Click

        ' One timestamp, formatted like "yyyy-MM-dd HH:mm:ss", is stamped on every archive row
        ' written here.
        Dim the_redundant_timestamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss")

        Dim ibtn As Button = CType(sender, Button)
        Dim the_product_id As Integer = CInt(ibtn.CommandArgument)
        ' Loaded before the product is deleted further down, so its name is still available for
        ' the closing audit message.
        Dim p As New product(the_product_id, False)

        ' Sorting makes each list run in ascending ID order. It sorts the instances held in
        ' ViewState.
        list_kos_ids.Sort()
        list_your_kitchen_ids.Sort()
        list_news_ids.Sort()
        list_retailer_display_ids.Sort()
        list_product_ids.Sort()
        list_image_ids.Sort()

        '#################################################################################################
        '-------------------------------------------------------------------redundant_coll

        Dim cls_tools As New class_tools

        ' These four CSV strings collect distinct IDs from the deleted image links and drive the
        ' archiving of collections, ranges, finishes and finish types below.
        Dim finish_str As String = String.Empty
        Dim finish_type_str As String = String.Empty
        Dim region_str As String = String.Empty
        Dim collection_str As String = String.Empty

        '-------------------------------------------------------------------redundant_project_of_the_season

        For Each kos_id As Integer In list_kos_ids

            ' Project of the season items are kept and only flagged with redundant_record = 1.
            Dim pots As New project_of_the_season(kos_id, False)
            pots.redundant_record = 1
            pots.Save()

        Next

        '-------------------------------------------------------------------redundant_your_project
        For Each your_kitchen_id As Integer In list_your_kitchen_ids
            Dim yk As New your_project(your_kitchen_id, False)
            yk.redundant_record = 1
            yk.Save()
        Next

        '-------------------------------------------------------------------redundant_news
        For Each news_id As Integer In list_news_ids
            Dim n As New news(news_id, False)
            n.redundant_record = 1
            n.Save()
        Next

        '-------------------------------------------------------------------redundant_retailer_display
        For Each retailer_display_id As Integer In list_retailer_display_ids
            ' Retailer displays that use the product are deleted without an archive copy.
            Dim rd As New retailer_display(retailer_display_id, False)
            rd.delete()
        Next

        '-------------------------------------------------------------------redundant_range_image
        If list_image_ids.Count = 0 Then
            'there were no active library images to delete
        Else
            Dim ric As New range_product_image_collection
            ' String.Join on the integer list builds the CSV; IDs 3 and 9 give "3,9".
            ric.get_range_product_images_by_image_id_csv(String.Join(",", list_image_ids))

            For Each p_var_img As range_product_image In ric
                p_var_img.delete()
            Next

            '-------------------------------------------------------------------redundant_range_fader_image
            Dim rfic As New range_fader_image_collection
            ' Fader images that use the same library images are removed in the same way.
            rfic.get_range_fader_images_by_image_id_csv(String.Join(",", list_image_ids))

            For Each fader_img As range_fader_image In rfic
                fader_img.delete()
            Next
        End If

        '-------------------------------------------------------------------redundant_product_image
        If list_product_ids.Count > 0 Then

            Dim pic As New product_image_collection
            ' Finds the product_image links affected by the product, each carrying its collection,
            ' range, finish and finish type IDs.
            pic.get_all_image_links_affected_by_discontinued_product_csv(String.Join(",", list_product_ids))

            For Each p_img As product_image In pic
                'obtain the finish_str (e.g. "1,2,3,4", the finish_type_str (e.g. "1,2,3,4"), the region_str (e.g. "1,2,3,4") and collection_str (e.g. "1,2,3") needed for the redundant product_family_coll and redundant_coll record(s)
                If cls_tools.found_in_csv(collection_str, CStr(p_img.collection_id)) = False Then
                    If collection_str.Trim.Length <> 0 Then
                        collection_str &= ","
                    End If
                    collection_str &= CStr(p_img.collection_id)
                End If
                '
                If cls_tools.found_in_csv(region_str, CStr(p_img.range_id)) = False Then
                    If region_str.Trim.Length <> 0 Then
                        region_str &= ","
                    End If
                    region_str &= CStr(p_img.range_id)
                End If
                '
                If cls_tools.found_in_csv(finish_str, CStr(p_img.finish_id)) = False Then
                    If finish_str.Trim.Length <> 0 Then
                        finish_str &= ","
                    End If
                    finish_str &= CStr(p_img.finish_id)
                End If
                '
                If cls_tools.found_in_csv(finish_type_str, CStr(p_img.finish_type_id)) = False Then
                    If finish_type_str.Trim.Length <> 0 Then
                        finish_type_str &= ","
                    End If
                    finish_type_str &= CStr(p_img.finish_type_id)
                End If

                'save the redundant_prod_img
                Dim rpi As New redundant_product_image
                rpi.redundant_timestamp = the_redundant_timestamp
                ' Every archive row written in this handler uses status 2.
                rpi.redundant_status = 2
                ' The archive row keeps the live link's ID and foreign keys, so it mirrors the
                ' deleted record.
                rpi.ID = p_img.ID

                rpi.product_id = p_img.product_id
                rpi.image_id = p_img.image_id

                rpi.collection_id = p_img.collection_id
                rpi.range_id = p_img.range_id

                rpi.finish_type_id = p_img.finish_type_id
                rpi.finish_id = p_img.finish_id


                ' The copy is saved before the live link is deleted, so a failed Save raises an
                ' exception before anything is removed.
                rpi.Save()

                'delete the product_image
                p_img.Delete()

            Next

            '-------------------------------------------------------------------redundant_product_coll
            'do products freed up any coll that can be added to redundant_coll


            '-----if collections have been affected, check to see if any
            '-----product family collections are now empty. If so then
            '-----log the affected coll and product_family_coll rows into
            '-----the relevant redundant tables

            If Not collection_str.Trim.Length = 0 Then
                ' Split gives back the string IDs, and CInt turns each into an Integer.
                Dim collection_id_array() As String = collection_str.Split(CChar(","))

                For Each this_collection_id_item As String In collection_id_array

                    ' A redundant_coll loaded with ID 0 means no archive copy exists yet. Only
                    ' then is the live collection read, and a live ID of 0 means there is none, so
                    ' nothing is written.
                    Dim cl_test As New redundant_coll(CInt(this_collection_id_item), False)
                    If cl_test.ID = 0 Then
                        Dim cl As New coll(CInt(this_collection_id_item), False)
                        If Not cl.ID = 0 Then

                            'save into redundant coll

                            cl_test.redundant_timestamp = the_redundant_timestamp
                            cl_test.redundant_status = 2

                            ' The archive keeps the live collection's ID, so the next discontinue
                            ' that reaches this collection finds it and skips it.
                            cl_test.ID = cl.ID

                            cl_test.active = cl.active
                            cl_test.public_item = cl.public_item
                            ' Copied collections, ranges, finishes and finish types are written
                            ' with live = 1; the archived product below uses live = 0.
                            cl_test.live = 1
                            cl_test.collection_name = cl.collection_name
                            cl_test.collection_full_name = cl.collection_full_name
                            cl_test.description = cl.description
                            cl_test.image_filename = cl.image_filename
                            cl_test.display_order = cl.display_order
                            cl_test.display_on_sydavia_site = cl.display_on_sydavia_site
                            cl_test.display_on_oblavik_site = cl.display_on_oblavik_site
                            cl_test.display_in_caption = cl.display_in_caption


                            cl_test.lock_timestamp = String.Empty
                            cl_test.lock_user_id = 0

                            '--------
                            cl_test.Save()

                            'test to see if the product_family_coll is empty. If so, then Insert that empty data into
                            'redundant_product_family coll because it will have nothing in the image coll

                            Dim pfc_test As New product_family_coll
                            ' Loads the product family collection for this collection, if there is
                            ' one.
                            pfc_test.get_product_family_coll_by_collection_id(cl.ID)

                            If Not pfc_test.ID = 0 Then

                                Dim rpfc_test As New redundant_product_family_coll
                                rpfc_test.get_redundant_product_family_coll_by_collection_id(cl.ID)

                                ' Archives the family collection only if it exists and has no
                                ' archive row for this collection yet.
                                If rpfc_test.ID = 0 Then

                                    rpfc_test.redundant_timestamp = the_redundant_timestamp
                                    rpfc_test.redundant_status = 2

                                    rpfc_test.ID = pfc_test.ID

                                    rpfc_test.active = pfc_test.active
                                    rpfc_test.live = 1

                                    rpfc_test.collection_id = pfc_test.collection_id
                                    rpfc_test.product_family_id = pfc_test.product_family_id

                                    rpfc_test.lock_timestamp = String.Empty
                                    rpfc_test.lock_user_id = 0

                                    '--------
                                    rpfc_test.Save()

                                Else

                                End If
                            End If

                        Else

                        End If

                    Else

                    End If

                Next


            End If

            '-------------------------------------------------------------------redundant_range

            If Not region_str.Trim.Length = 0 Then
                Dim region_id_array() As String = region_str.Split(CChar(","))

                For Each this_range_id_item As String In region_id_array

                    ' Same pattern for ranges: an archive row is written only when none exists and
                    ' the live range is found.
                    Dim range_test As New redundant_range(CInt(this_range_id_item), False)

                    If range_test.ID = 0 Then
                        Dim r As New range(CInt(this_range_id_item), False)

                        If Not r.ID = 0 Then
                            'save into redundant_range
                            range_test.redundant_timestamp = the_redundant_timestamp
                            range_test.redundant_status = 2

                            range_test.ID = r.ID
                            range_test.active = r.active
                            range_test.public_item = r.public_item
                            range_test.live = 1
                            range_test.range_name = r.range_name
                            range_test.range_code = r.range_code
                            range_test.collection_id = r.collection_id
                            range_test.range_description = r.range_description
                            range_test.SEO_phrase = r.SEO_phrase
                            range_test.page_title = r.page_title
                            range_test.page_description = r.page_description
                            range_test.bespoke_painted = r.bespoke_painted
                            range_test.tailored_fit = r.tailored_fit
                            range_test.simply_sydavia = r.simply_sydavia

                            range_test.lock_timestamp = String.Empty
                            range_test.lock_user_id = 0
                            '--------
                            range_test.Save()

                        Else

                        End If
                    Else

                    End If
                Next

            End If

            '-------------------------------------------------------------------redundant_finish
            'Insert into redundant_finish if a. it is not already there
            '                                AND b. the live_version record exists

            If Not finish_str.Trim.Length = 0 Then
                Dim finish_id_array() As String = finish_str.Split(CChar(","))

                For Each this_finish_id_item As String In finish_id_array

                    ' Same pattern for finishes: archive only when absent, and only when the live
                    ' finish exists.
                    Dim finish_test As New redundant_finish(CInt(this_finish_id_item), False)

                    If finish_test.ID = 0 Then
                        Dim f As New finish(CInt(this_finish_id_item), False)

                        If Not f.ID = 0 Then

                            'save into redundant finish
                            With finish_test
                                .redundant_timestamp = the_redundant_timestamp
                                .redundant_status = 2
                                .ID = f.ID
                                .active = f.active
                                .public_item = f.public_item
                                .live = 1
                                .finish_name = f.finish_name
                                .finish_code = f.finish_code
                                .finish_type_id = f.finish_type_id
                                .SEO_phrase = f.SEO_phrase
                                .image_filename = f.image_filename
                                ' Each of the seven colour values is copied as it is, and Nothing
                                ' is carried over when the live value is Nothing.
                                If Not IsNothing(f.r_value) Then
                                    .r_value = f.r_value
                                Else
                                    .r_value = Nothing

                                End If

                                If Not IsNothing(f.g_value) Then
                                    .g_value = f.g_value
                                Else
                                    .g_value = Nothing
                                End If

                                If Not IsNothing(f.b_value) Then
                                    .b_value = f.b_value
                                Else
                                    .b_value = Nothing
                                End If

                                If Not IsNothing(f.c_value) Then
                                    .c_value = f.c_value
                                Else
                                    .c_value = Nothing
                                End If

                                If Not IsNothing(f.m_value) Then
                                    .m_value = f.m_value
                                Else
                                    .m_value = Nothing
                                End If

                                If Not IsNothing(f.y_value) Then
                                    .y_value = f.y_value
                                Else
                                    .y_value = Nothing
                                End If

                                If Not IsNothing(f.k_value) Then
                                    .k_value = f.k_value
                                Else
                                    .k_value = Nothing
                                End If

                                .display_on_tab = f.display_on_tab
                                .lock_timestamp = String.Empty
                                .lock_user_id = 0

                                '
                                .Save()
                            End With

                        Else

                        End If
                    Else

                    End If

                Next

            End If


            '-------------------------------------------------------------------redundant_finish_type
            'Insert into redundant_finish_type if a. it is not already there
            '                                     AND b. the live_version record exists

            If Not finish_type_str.Trim.Length = 0 Then

                Dim finish_type_id_array() As String = finish_type_str.Split(CChar(","))

                For Each this_finish_type_id_item As String In finish_type_id_array

                    ' Same pattern for finish types.
                    Dim finish_type_test As New redundant_finish_type(CInt(this_finish_type_id_item), False)

                    If finish_type_test.ID = 0 Then

                        Dim ft As New finish_type(CInt(this_finish_type_id_item), False)

                        If Not ft.ID = 0 Then

                            'save into redundant finish type
                            finish_type_test.redundant_timestamp = the_redundant_timestamp
                            finish_type_test.redundant_status = 2
                            finish_type_test.ID = ft.ID
                            finish_type_test.active = ft.active
                            finish_type_test.public_item = ft.public_item
                            finish_type_test.live = 1
                            finish_type_test.name = ft.name
                            finish_type_test.description = ft.description
                            finish_type_test.SEO_phrase = ft.SEO_phrase
                            finish_type_test.include_in_name = ft.include_in_name
                            finish_type_test.display_on_site = ft.display_on_site

                            finish_type_test.lock_timestamp = String.Empty
                            finish_type_test.lock_user_id = 0
                            '
                            finish_type_test.Save()

                        Else

                        End If


                    Else

                    End If

                Next

            End If


        End If

        '-------------------------------------------------------------------redundant_product
        For Each product_id As Integer In list_product_ids

            ' Each listed product is copied with live = 0 and then deleted; the preview lists only
            ' the one discontinued product.
            Dim p_var As New product(product_id, False)
            Dim redundant_p_var As New redundant_product

            redundant_p_var.redundant_timestamp = the_redundant_timestamp
            redundant_p_var.redundant_status = 2
            redundant_p_var.live = 0

            redundant_p_var.ID = p_var.ID
            redundant_p_var.active = p_var.active
            redundant_p_var.public_item = p_var.public_item
            redundant_p_var.range_id = p_var.range_id
            redundant_p_var.finish_id = p_var.finish_id
            redundant_p_var.stock = p_var.stock
            redundant_p_var.seasonal_finish = p_var.seasonal_finish
            redundant_p_var.new_finish = p_var.new_finish
            redundant_p_var.sample_door = p_var.sample_door
            redundant_p_var.sample_door_image_filename = p_var.sample_door_image_filename

            redundant_p_var.lock_timestamp = String.Empty
            redundant_p_var.lock_user_id = 0

            ' The archive Save comes before the delete, so the live row is removed only after its
            ' copy is written.
            redundant_p_var.Save()

            'delete the live record
            p_var.delete()



        Next

        '-------------------------------------------------------------------redundant_library_image
        For Each library_image_id As Integer In list_image_ids

            ' Each library image found by the preview is copied into redundant_library_image and
            ' then deleted.
            Dim l_i As New library_image(library_image_id)

            Dim r_li As New redundant_library_image

            r_li.redundant_timestamp = the_redundant_timestamp
            r_li.redundant_status = 2
            ' New archive rows start with redundant_image_file_processed at 0.
            r_li.redundant_image_file_processed = 0
            r_li.ID = l_i.ID
            r_li.original_filename = l_i.original_filename
            r_li.resolution = l_i.resolution
            r_li.photographer = l_i.photographer
            r_li.retouched = l_i.retouched
            r_li.description = l_i.description
            r_li.sydavia_premium = l_i.sydavia_premium
            r_li.real_kitchen = l_i.real_kitchen
            r_li.seasonal_content = l_i.seasonal_content
            r_li.publish = l_i.publish
            r_li.original_file_date = l_i.original_file_date
            r_li.shoot_date = l_i.shoot_date
            ' This is a fresh Now, so it can differ slightly from the_redundant_timestamp used on
            ' the other archive rows.
            r_li.discontinued_date = Now.ToString("yyyy-MM-dd HH:mm:ss")
            r_li.availability_date = l_i.availability_date

            'in the event that the Try fails it is due to the parent library_image having being previously discontinued
            'Try to save again using a negative value to represent that it is an erroneous (or orphaned) copy
            Try
                'this seems to be throwing an SQL constraint error (disallowing a duplicate key).
                'Even though there is no record in redundant_library_image that has the primary key of the
                'library_image being added
                r_li.Save()
            Catch ex As Exception
                Try
                    ' The retry stores the negated ID, so image 57 is archived as -57. If the
                    ' retry also fails, that exception is swallowed and the live image is still
                    ' deleted next.
                    r_li.ID = (0 - l_i.ID)
                    r_li.Save()
                Catch ex2 As Exception

                End Try

            End Try


            l_i.Delete()

        Next


        'product variants
        Dim cls_events As New events_controller
        Dim affected_product_desc As String
        ' With full_name_and_type "A" and finish_code "B" the message reads "A (B) has been
        ' discontinued.".
        affected_product_desc = String.Format("{0} ({1}) has been discontinued.", p.full_name_and_type, p.finish_code)

        cls_events.edit_discontinue_complete(affected_product_desc, e)


    End Sub

    ''' <summary>
    ''' At the end of each request, releases the range's lock when the postback came from a control
    ''' whose ID is one character long or has the form name_number.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload

        'Establish whether or not the id submittted for the control id to be used for the postback or command event
        'was the summary or choose a project options. i.e. what control should be used as a poll for the amount of
        'countdown time available

        Dim proceed_with_unlock As Boolean = False


        'retrieve the hidden field'

        Dim temp_control_id = getPostBackControlID()
        ' A one-character ID, such as "3", leads to an unlock.
        If temp_control_id.Length = 1 Then
            'this is the case where there is only an id provided for one control, implying that it is of local naming scope
            'i.e. on the datapager
            proceed_with_unlock = True

        Else
            ' "p_1" splits into "p" and "1", and the numeric second part allows the unlock.
            ' "btn_edit_product_add" gives four parts and "auto" gives one, so neither unlocks.
            Dim temp_control_id_array() As String = temp_control_id.Split("_")

            If temp_control_id_array.Count = 2 Then
                If IsNumeric(temp_control_id_array(1)) Then

                    'this is the case where there are two parts to the id, where the second part is numeric. e.g. p_1
                    proceed_with_unlock = True

                End If
            End If
        End If

        If proceed_with_unlock Then

            ' Despite its name, p is the range identified by item_id; clearing both lock fields
            ' and saving releases it.
            Dim p As New range(item_id, False)

            p.lock_timestamp = ""
            p.lock_user_id = 0

            p.Save()


        End If

    End Sub

    ''' <summary>
    ''' Finds the ID of the control that caused the postback. It reads __EVENTTARGET first, which
    ''' __doPostBack fills, and otherwise looks in the posted form keys for a Button or ImageButton.
    ''' Any exception, including having no control to read an ID from, makes it return "auto".
    ''' </summary>
    Private Function getPostBackControlID() As String
        Try
            Dim temp_ctrl As Control = Nothing

            'Get the first key in __EVENTTARGET
            Dim ctrlname As String = Page.Request.Params("__EVENTTARGET")

            ' An empty __EVENTTARGET means a plain submit button or image button posted the form.
            If ctrlname IsNot Nothing AndAlso ctrlname <> String.Empty Then
                'A control triggered the postback, and its name is value of the first key, __EVENTTARGET
                temp_ctrl = Page.FindControl(ctrlname)
            Else
                'The postback was triggered from something other than a control
                'Examine the other keys.
                Dim ctrlStr As String = String.Empty
                Dim c As Control = Nothing

                For Each ctl As String In Page.Request.Form
                    'Checking only for the Button

                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ' An image button posts its click point as name.x and name.y, so dropping
                        ' the last two characters gives its name: "ctl00$img.x" becomes
                        ' "ctl00$img".
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If

                    ' Submit buttons post their name only when clicked, so the first Button or
                    ' ImageButton among the form keys is taken as the source.
                    If TypeOf c Is Button OrElse TypeOf c Is ImageButton Then
                        temp_ctrl = c
                        Exit For
                    End If

                Next
            End If
            ' If no control was found, temp_ctrl is Nothing, reading ID throws, and the Catch
            ' returns "auto".
            Return temp_ctrl.ID
        Catch ex As Exception
            Return "auto"
        End Try

    End Function
End Class
