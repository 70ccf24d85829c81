' Drives an admin editor for a single finish record: it fills the form from the database, saves
' edits under a per-user edit lock, and can discontinue the finish together with the records tied
' to it. Page_Init rebuilds the lists and fields on every request and subscribes to a shared
' save-response event, which Page_Unload removes again at the end of the same request. Saves go
' through events_controller, and external_save_controller_response_event writes the form values to
' the record and releases or keeps the lock. Discontinuing takes two clicks: the preview handler
' gathers affected ids into ViewState lists, and the confirm handler archives, flags or deletes
' the records those lists name.
Imports System.IO
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' item_id, save_mode and locked_timestamp are plain fields, not ViewState, so the hosting page
''' must assign them on every request before Init, because Page_Init reads all three. The
''' discontinue preview's id lists are kept in ViewState instead, since they must survive until the
''' confirm postback.
''' </summary>
Public Class admin_finish_form
    Inherits System.Web.UI.UserControl

#Region "Events"

#Region "page events"
    ''' <summary>
    ''' Runs on every request, postbacks included, so both lists are rebuilt and the fields refilled
    ''' from the database each time. On a postback the values the editor posted are loaded into the
    ''' controls after Init, so they replace these database values and unsaved edits reach the save
    ''' handlers.
    ''' </summary>
    Protected Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init

        'add event sub for popup session save selection
        AddHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event

        'on first load of data, reset values, set radio buttons to first item
        lst_finish_types.ClearSelection()
        lst_finish_images.ClearSelection()

        tb_edit_finish_code.Text = String.Empty
        tb_edit_finish_name.Text = String.Empty
        tb_edit_finish_SEO_phrase.Text = String.Empty
        tb_edit_r_value.Text = String.Empty
        tb_edit_g_value.Text = String.Empty
        tb_edit_b_value.Text = String.Empty
        tb_edit_c_value.Text = String.Empty
        tb_edit_m_value.Text = String.Empty
        tb_edit_y_value.Text = String.Empty
        tb_edit_k_value.Text = String.Empty

        cb_edit_finish_active.Checked = False
        cb_edit_finish_public_item.Checked = False
        cb_edit_finish_display_on_tab.Checked = False
        tb_edit_finish_display_order.Text = String.Empty

        'get all finish types
        Dim oFinishTypes As New finish_type_collection
        oFinishTypes.get_all_index_items()

        'bind collection to rpt
        lst_finish_types.DataSource = oFinishTypes
        ' The type list is data-bound, and the loop that selects the record's type converts each
        ' value with CInt, so every value the binding produces must be a whole number.
        lst_finish_types.DataBind()
        'create new litem
        Dim nFinishType As New ListItem
        ' Value "0" stands for no type chosen: the unload path treats a selected "0" as a form
        ' error, and the entry is inserted at index 0 so the bound types follow it.
        nFinishType.Value = "0"
        nFinishType.Text = "Please choose …"
        'insert item at first position
        lst_finish_types.Items.Insert(0, nFinishType)

        'bind images to lst
        Dim aDirectories As String() = Directory.GetFiles(Server.MapPath("~/uploads/finishes"))
        Dim iFinishImageCounter As Integer = 0
        For Each _dir As String In aDirectories
            iFinishImageCounter += 1
            Dim nFinishImage As New ListItem
            ' Values are running positions 1, 2, 3 in the order GetFiles returns, not ids, so
            ' adding or removing a file can shift them; this is why the record stores the file
            ' name and the selection loop below compares Text.
            nFinishImage.Value = iFinishImageCounter
            'get filename and add to list item test
            nFinishImage.Text = String.Format("{0}", Path.GetFileName(_dir))
            'add to lst
            lst_finish_images.Items.Add(nFinishImage)
        Next
        ' None is inserted at index 0 with value "0" after the files, so the first file sits at
        ' index 1 with value 1. The close button tests SelectedValue <> "0" while the unload and
        ' response paths test SelectedIndex > 0; both rely on None staying first with value 0.
        Dim nFinishImageNone As New ListItem
        nFinishImageNone.Value = "0"
        nFinishImageNone.Text = "None"
        'insert item at first position
        lst_finish_images.Items.Insert(0, nFinishImageNone)

        If IsNumeric(item_id) Then
            'get post details from db
            Dim oFinish As New finish(item_id, True)

            ' ID 0 after the load means no row exists for item_id; control then goes to the Else
            ' branch, which hides the editor panel.
            If oFinish.ID <> 0 Then


                ' Convert.ToInt16 turns the stored flag into a number that VB converts to Boolean
                ' for Checked, so any nonzero flag ticks the box and 0 leaves it clear.
                cb_edit_finish_active.Checked = Convert.ToInt16(oFinish.active)
                cb_edit_finish_public_item.Checked = Convert.ToInt16(oFinish.public_item)
                cb_edit_finish_display_on_tab.Checked = Convert.ToInt16(oFinish.display_on_tab)
                tb_edit_finish_code.Text = oFinish.finish_code
                tb_edit_finish_name.Text = oFinish.finish_name
                tb_edit_finish_SEO_phrase.Text = oFinish.SEO_phrase
                tb_edit_finish_display_order.Text = oFinish.display_order

                'r
                If Not IsNothing(oFinish.r_value) Then
                    tb_edit_r_value.Text = oFinish.r_value
                Else
                    tb_edit_r_value.Text = String.Empty
                End If

                'g
                If Not IsNothing(oFinish.g_value) Then
                    tb_edit_g_value.Text = oFinish.g_value
                Else
                    tb_edit_g_value.Text = String.Empty
                End If

                'b
                If Not IsNothing(oFinish.b_value) Then
                    tb_edit_b_value.Text = oFinish.b_value
                Else
                    tb_edit_b_value.Text = String.Empty
                End If

                'c
                If Not IsNothing(oFinish.c_value) Then
                    tb_edit_c_value.Text = oFinish.c_value
                Else
                    tb_edit_c_value.Text = String.Empty
                End If

                'm
                If Not IsNothing(oFinish.m_value) Then
                    tb_edit_m_value.Text = oFinish.m_value
                Else
                    tb_edit_m_value.Text = String.Empty
                End If

                'y
                If Not IsNothing(oFinish.y_value) Then
                    tb_edit_y_value.Text = oFinish.y_value
                Else
                    tb_edit_y_value.Text = String.Empty
                End If

                'k
                If Not IsNothing(oFinish.k_value) Then
                    tb_edit_k_value.Text = oFinish.k_value
                Else
                    tb_edit_k_value.Text = String.Empty
                End If

                'set finish type and image
                'set finish type
                For i As Integer = 0 To lst_finish_types.Items.Count - 1
                    ' Each value goes through CInt, the "0" placeholder included; the first entry
                    ' equal to the record's finish_type_id is selected and the search stops, so
                    ' duplicate values select only the first.
                    If CInt(lst_finish_types.Items(i).Value) = oFinish.finish_type_id Then
                        lst_finish_types.Items(i).Selected = True
                        Exit For
                    End If
                Next

                'set image
                For i As Integer = 0 To lst_finish_images.Items.Count - 1
                    ' Images match on the displayed file name, so a stored name with no file of
                    ' that name in the uploads folder leaves no entry selected.
                    If lst_finish_images.Items(i).Text = oFinish.image_filename Then
                        lst_finish_images.Items(i).Selected = True
                        Exit For
                    End If
                Next

                'set timestamp
                If Not IsDate(hf_native_lock_timestamp.Value) Then
                    hf_native_lock_timestamp.Value = locked_timestamp
                End If

                'if save mode = 2 prepare save
                If save_mode = 2 Then
                    'prepare data save
                    Dim events As New events_controller
                    ' In edit mode (2) only, the loaded record's audit dataset goes to
                    ' prepare_save_controller before any form values are applied to it.
                    events.prepare_save_controller(oFinish.audit_dataset, e)
                End If

                'set button visibility
                btn_edit_finish_revert.Visible = True

                'set edit/create mode buttons
                If save_mode = 1 Then
                    ' The discontinue button is hidden in add mode (1) and shown in every other
                    ' mode, since it acts on the record loaded by item_id.
                    btn_discontinue_finish.Visible = False
                Else
                    btn_discontinue_finish.Visible = True
                End If
                ' setup_buttons runs only when a record was found; with no row the panel is hidden
                ' and the button labels are left as they were.
                setup_buttons()

            Else
                'if post does not exist hide edit panel
                DirectCast(Me.Parent.FindControl(Me.Parent.ID), Panel).Visible = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' Mode 1 shows the cancel button and labels the close button Add; mode 2 hides cancel and
    ''' labels it Close; any other value changes neither. Page_Init calls this only after a record
    ''' loads, and the revert handler does not call it.
    ''' </summary>
    Public Sub setup_buttons()

        'minor function to setup button text and visibility based on save mode
        'using this method of manipulating visibility of buttons rather than build methods in their use
        'so that if extraneous buttons are added to user control, code will not break
        Select Case save_mode
            Case 1
                btn_cancel_add.Visible = True
                btn_edit_finish_close.Text = "Add"

            Case 2
                btn_cancel_add.Visible = False
                btn_edit_finish_close.Text = "Close"
        End Select
    End Sub


#End Region

#Region "controls in landing panel"

#Region "add/create post"
    Private Sub btn_cancel_add_Click(sender As Object, e As EventArgs) Handles btn_cancel_add.Click
        'hide edit_panel save popup
        'new event to wrap code
        Dim events As New events_controller
        ' Only the item id, as text, and the event args are passed on; the controller decides what
        ' cancelling does, and this method itself saves nothing.
        events.add_cancel_click(item_id.ToString, e)

    End Sub

#End Region

    ''' <summary>
    ''' Reloads the stored record into the form, discarding the editor's unsaved changes, because it
    ''' runs after posted values have been loaded and overwrites them. The steps repeat Page_Init,
    ''' except that the image list is emptied first and the button labels and discontinue button are
    ''' left as Page_Init set them.
    ''' </summary>
    Private Sub btn_edit_finish_revert_Click(sender As Object, e As EventArgs) Handles btn_edit_finish_revert.Click

        'flush lst
        lst_finish_images.Items.Clear()
        lst_finish_types.ClearSelection()
        lst_finish_images.ClearSelection()

        tb_edit_finish_code.Text = String.Empty
        tb_edit_finish_name.Text = String.Empty
        tb_edit_finish_display_order.Text = String.Empty
        tb_edit_finish_SEO_phrase.Text = String.Empty
        tb_edit_r_value.Text = String.Empty
        tb_edit_g_value.Text = String.Empty
        tb_edit_b_value.Text = String.Empty
        tb_edit_c_value.Text = String.Empty
        tb_edit_m_value.Text = String.Empty
        tb_edit_y_value.Text = String.Empty
        tb_edit_k_value.Text = String.Empty
        cb_edit_finish_active.Checked = False
        cb_edit_finish_public_item.Checked = False
        cb_edit_finish_display_on_tab.Checked = False

        'get all finish types
        Dim oFinishTypes As New finish_type_collection
        oFinishTypes.get_all_index_items()

        'bind collection to rpt
        lst_finish_types.DataSource = oFinishTypes
        lst_finish_types.DataBind()
        'create new litem
        Dim nFinishType As New ListItem
        nFinishType.Value = "0"
        nFinishType.Text = "Please choose …"
        'insert item at first position
        lst_finish_types.Items.Insert(0, nFinishType)

        'bind images to lst
        Dim aDirectories As String() = Directory.GetFiles(Server.MapPath("~/uploads/finishes"))
        Dim iFinishImageCounter As Integer = 0
        For Each _dir As String In aDirectories
            iFinishImageCounter += 1
            Dim nFinishImage As New ListItem
            nFinishImage.Value = iFinishImageCounter
            'get filename and add to list item test
            nFinishImage.Text = String.Format("{0}", Path.GetFileName(_dir))
            'add to lst
            lst_finish_images.Items.Add(nFinishImage)
        Next
        Dim nFinishImageNone As New ListItem
        nFinishImageNone.Value = "0"
        nFinishImageNone.Text = "None"
        'insert item at first position
        lst_finish_images.Items.Insert(0, nFinishImageNone)

        'reload data from db
        If IsNumeric(item_id) Then
            'get post details from db
            Dim oFinish As New finish(item_id, True)

            If oFinish.ID <> 0 Then
                cb_edit_finish_active.Checked = Convert.ToInt16(oFinish.active)
                cb_edit_finish_public_item.Checked = Convert.ToInt16(oFinish.public_item)
                cb_edit_finish_display_on_tab.Checked = Convert.ToInt16(oFinish.display_on_tab)
                tb_edit_finish_code.Text = oFinish.finish_code
                tb_edit_finish_name.Text = oFinish.finish_name
                tb_edit_finish_display_order.Text = oFinish.display_order

                tb_edit_finish_SEO_phrase.Text = oFinish.SEO_phrase

                'r
                If Not IsNothing(oFinish.r_value) Then
                    tb_edit_r_value.Text = oFinish.r_value
                Else
                    tb_edit_r_value.Text = String.Empty
                End If

                'g
                If Not IsNothing(oFinish.g_value) Then
                    tb_edit_g_value.Text = oFinish.g_value
                Else
                    tb_edit_g_value.Text = String.Empty
                End If

                'b
                If Not IsNothing(oFinish.b_value) Then
                    tb_edit_b_value.Text = oFinish.b_value
                Else
                    tb_edit_b_value.Text = String.Empty
                End If

                'c
                If Not IsNothing(oFinish.c_value) Then
                    tb_edit_c_value.Text = oFinish.c_value
                Else
                    tb_edit_c_value.Text = String.Empty
                End If

                'm
                If Not IsNothing(oFinish.m_value) Then
                    tb_edit_m_value.Text = oFinish.m_value
                Else
                    tb_edit_m_value.Text = String.Empty
                End If

                'y
                If Not IsNothing(oFinish.y_value) Then
                    tb_edit_y_value.Text = oFinish.y_value
                Else
                    tb_edit_y_value.Text = String.Empty
                End If

                'k
                If Not IsNothing(oFinish.k_value) Then
                    tb_edit_k_value.Text = oFinish.k_value
                Else
                    tb_edit_k_value.Text = String.Empty
                End If

                'set finish type and image
                'set finish type
                For i As Integer = 0 To lst_finish_types.Items.Count - 1
                    If CInt(lst_finish_types.Items(i).Value) = oFinish.finish_type_id Then
                        lst_finish_types.Items(i).Selected = True
                        Exit For
                    End If
                Next

                'set image
                For i As Integer = 0 To lst_finish_images.Items.Count - 1
                    If lst_finish_images.Items(i).Text = oFinish.image_filename Then
                        lst_finish_images.Items(i).Selected = True
                        Exit For
                    End If
                Next

                'set timestamp
                If Not IsDate(hf_native_lock_timestamp.Value) Then
                    ' The hidden field normally already holds a date here, so the lock time the
                    ' editor started with is kept rather than reset.
                    hf_native_lock_timestamp.Value = locked_timestamp
                End If

                'if save mode = 2 prepare save
                If save_mode = 2 Then
                    'prepare data save
                    Dim events As New events_controller
                    ' As in Page_Init, the audit dataset is prepared from the reloaded record in
                    ' edit mode only.
                    events.prepare_save_controller(oFinish.audit_dataset, e)
                End If

                'set button visibility
                btn_edit_finish_revert.Visible = True
            Else
                'if post does not exist hide edit panel
                DirectCast(Me.Parent.FindControl(Me.Parent.ID), Panel).Visible = False
            End If
        End If
    End Sub

#End Region

#Region "controls in form panel"

    ''' <summary>
    ''' Saves the form in two stages: it first checks that this session still holds the edit lock
    ''' and, if so, refreshes the lock time; then, when validators pass, it lays the form onto a
    ''' fresh read of the record, clears the lock fields and sends the audit dataset to
    ''' action_save_controller. A lock that no longer matches leads to a denial message naming its
    ''' holder instead.
    ''' </summary>
    Private Sub btn_edit_finish_close_Click(sender As Object, e As EventArgs) Handles btn_edit_finish_close.Click

        'get date values from object
        Dim oFinish As New finish(item_id, False)

        'session status
        Dim blnIsSessionStatus As Boolean = False

        'declare audit timestamp
        Dim strSessionTimestamp As String = Guid.NewGuid.ToString

        ' Mode 2 edits a stored row and must still own its lock; any other mode, such as 1 for a
        ' new record, skips the check and counts as owning it.
        If save_mode = 2 Then 'not for create entirely new record

            '1. do the sessions match?
            ' a. check lock timestamps against each other
            '    replace seconds to prevent mysql formatting errors
            If IsDate(oFinish.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                ' DateDiff counts whole seconds, so the two lock times match when they agree to
                ' the second; the times written below use the yyyy-MM-dd HH:mm:ss form, which
                ' carries no fractions.
                Dim b_lock_timestamp_equal As Object = DateDiff(DateInterval.Second, CType(oFinish.lock_timestamp, Date), CType(hf_native_lock_timestamp.Value, Date)) = 0

                ' b. check user id
                Dim b_lock_user_id_matches As Object = oFinish.lock_user_id = Session.Item(Application.Item("user_session_id"))

                ' Both flags are typed Object and And evaluates both. On success the lock time
                ' moves to now in the hidden field and the database alike, so the two still match
                ' on the next postback.
                If b_lock_timestamp_equal And b_lock_user_id_matches Then
                    blnIsSessionStatus = True

                    Dim oDateTimeNow As Date = Now
                    hf_native_lock_timestamp.Value = oDateTimeNow.ToString("yyyy-MM-dd HH:mm:ss")

                    'refresh lock timestamp
                    oFinish.lock_timestamp = oDateTimeNow.ToString("yyyy-MM-dd HH:mm:ss")
                    ' Saving this read writes only the new lock time, since no other field on it
                    ' was changed.
                    oFinish.Save()
                End If
            End If
        Else
            'for completely new record, do not need to obey session variables
            blnIsSessionStatus = True
        End If

        ' form_error is reset on each click and then set from Page.IsValid, so the validators on
        ' this form decide whether anything is written.
        form_error = False
        'check form validity
        If Not Page.IsValid Then
            form_error = True
        End If

        'get existing record to update record with new content
        Dim oRecord As New finish(item_id, True)
        If Not form_error Then
            Dim iSaveFinishCode As Integer

            If blnIsSessionStatus Then

                With oRecord

                    'status
                    .active = Convert.ToInt32(cb_edit_finish_active.Checked)
                    .public_item = Convert.ToInt32(cb_edit_finish_public_item.Checked)
                    .finish_name = tb_edit_finish_name.Text.Trim
                    .finish_code = tb_edit_finish_code.Text.Trim
                    .finish_type_id = lst_finish_types.SelectedValue.ToString
                    .SEO_phrase = tb_edit_finish_SEO_phrase.Text.Trim

                    'image
                    If lst_finish_images.SelectedValue <> "0" Then
                        .image_filename = lst_finish_images.SelectedItem.ToString.Trim
                    Else
                        .image_filename = ""
                    End If

                    'r
                    If IsNumeric(tb_edit_r_value.Text.Trim) Then
                        .r_value = CInt(tb_edit_r_value.Text.Trim)
                    Else
                        .r_value = Nothing
                    End If

                    'g
                    If IsNumeric(tb_edit_g_value.Text.Trim) Then
                        .g_value = CInt(tb_edit_g_value.Text.Trim)
                    Else
                        .g_value = Nothing
                    End If

                    'b
                    If IsNumeric(tb_edit_b_value.Text.Trim) Then
                        .b_value = CInt(tb_edit_b_value.Text.Trim)
                    Else
                        .b_value = Nothing
                    End If

                    'c
                    If IsNumeric(tb_edit_c_value.Text.Trim) Then
                        .c_value = CInt(tb_edit_c_value.Text.Trim)
                    Else
                        .c_value = Nothing
                    End If

                    'm
                    If IsNumeric(tb_edit_m_value.Text.Trim) Then
                        .m_value = CInt(tb_edit_m_value.Text.Trim)
                    Else
                        .m_value = Nothing
                    End If

                    'y
                    If IsNumeric(tb_edit_y_value.Text.Trim) Then
                        .y_value = CInt(tb_edit_y_value.Text.Trim)
                    Else
                        .y_value = Nothing
                    End If

                    'k
                    If IsNumeric(tb_edit_k_value.Text.Trim) Then
                        .k_value = CInt(tb_edit_k_value.Text.Trim)
                    Else
                        .k_value = Nothing
                    End If

                    ' Convert.ToInt16 maps a ticked box to 1 and an empty one to 0.
                    .display_on_tab = Convert.ToInt16(cb_edit_finish_display_on_tab.Checked)
                    ' A non-numeric or empty display order leaves the value already on the record,
                    ' so clearing the box does not reset the order.
                    If IsNumeric(tb_edit_finish_display_order.Text.Trim) Then
                        .display_order = CInt(tb_edit_finish_display_order.Text.Trim)
                    End If

                    'lock status and datetime
                    .lock_timestamp = String.Empty
                    .lock_user_id = 0

                End With

                'send object to audit dataset processor
                oRecord.refresh_audit_dataset()

                'send audit dataset with replacement record to audit process
                iSaveFinishCode = 0

                'initialise save module
                Dim events_module_save As New events_controller
                events_module_save.action_save_controller(iSaveFinishCode, oRecord.audit_dataset, e)

            Else
                'deny save because currently locked by another user session
                Dim oUser As New user_base(oRecord.lock_user_id, False)
                ' The denial message shows who holds the lock and, when a lock time is stored,
                ' since when, formatted as day/month/year and 24-hour time.
                Dim msg_screen_name As String = oUser.screen_name & If(IsDate(oRecord.lock_timestamp), " (on " & CType(oRecord.lock_timestamp, Date).ToString("dd/MM/yyyy") & " at " & CType(oRecord.lock_timestamp, Date).ToString("HH:mm:ss") & ")", "")
                'new click event
                Dim events_module As New events_controller
                events_module.edit_save_denied_click(msg_screen_name, e)

            End If


        Else
            'do not save if error
            If form_error Then

                'build popup js
                Dim JavaScript As New StringBuilder
                JavaScript.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")

                ' Registered with ScriptManager against the panel, the script also runs after a
                ' partial-page postback; the show_error key keeps it to one copy per request.
                ScriptManager.RegisterStartupScript(Me.pnl_finish_edit, pnl_finish_edit.GetType(), "show_error", JavaScript.ToString, True)
            End If
        End If
    End Sub
    Private Sub btn_edit_finish_delete_Click(sender As Object, e As EventArgs) Handles btn_edit_finish_delete.Click


    End Sub
    ''' <summary>
    ''' First click of a two-step discontinue: it counts the products, images, projects, featured
    ''' items, news and retailer displays tied to this finish and stores their ids in ViewState, so
    ''' the confirm click on a later postback acts on exactly the records previewed. This handler
    ''' calls no save or delete.
    ''' </summary>
    Private Sub btn_discontinue_finish_Click(sender As Object, e As EventArgs) Handles btn_discontinue_finish.Click

        'flush lists
        list_product_ids = New List(Of Integer)
        list_image_ids = New List(Of Integer)
        list_your_kitchen_ids = New List(Of Integer)
        list_kos_ids = New List(Of Integer)
        list_news_ids = New List(Of Integer)
        list_retailer_display_ids = New List(Of Integer)

        'get finish
        Dim oFinish As New finish(item_id, False)

        'set finish name
        lbl_preview_discontinue_finish_name.Text = oFinish.finish_name

        'QUICK REFERENCE - images related to finish by product ->
        'get all products for this finish
        Dim oProducts As New product_collection
        ' Products are looked up by the finish id; each one's id goes into both the CSV used by
        ' the later searches and list_product_ids.
        oProducts.get_all_products_by_finish_id(item_id)

        'loop through csvs of ids
        Dim product_ids_csv As String = String.Empty
        Dim image_count As Integer = 0
        Dim product_count As Integer = 0

        For Each product As product In oProducts

            'add products to lst
            If product_ids_csv.Trim.Length <> 0 Then product_ids_csv &= ","
            product_ids_csv &= product.ID

            list_product_ids.Add(product.ID)
        Next

        ' With no products the image search is skipped and both counts stay 0.
        If oProducts.Count <> 0 Then
            Dim otoolsSearch As New image_search_tools()
            ' The search takes the product CSV and a second argument of 2, and leaves its rows in
            ' dt_image_search_results.
            otoolsSearch.get_admin_images_by_product_ids(product_ids_csv, 2)

            product_count = oProducts.Count
            image_count = otoolsSearch.dt_image_search_results.Rows.Count

            'pass image ids to coll
            For Each row As Object In otoolsSearch.dt_image_search_results.Rows
                ' Each row's id column is read as an image id; these images are archived and
                ' deleted by the confirm click.
                list_image_ids.Add(CInt(row("id")))
            Next
        End If

        'set image count
        lbl_preview_product_count.Text = CStr(product_count)
        lbl_preview_image_count.Text = CStr(image_count)

        '03 YOUR KITCHEN -> Get any "your kitchen" items from whatever product has been discontinued
        Dim your_kitchen_count As Integer = 0
        Dim oYourKitchens As New your_project_collection
        ' The project, news and retailer-display lookups all take the product CSV, so each is
        ' skipped and reported as 0 when the finish has no products.
        If product_ids_csv.Trim.Length <> 0 Then
            oYourKitchens.get_your_projects_by_associated_products_id_csv(product_ids_csv, 0)
            your_kitchen_count = oYourKitchens.Count

            'populate id's into list to be discontinued
            For Each your_kitchen As your_project In oYourKitchens
                list_your_kitchen_ids.Add(your_kitchen.ID)
            Next
        End If

        lbl_preview_your_kitchen_count.Text = CStr(your_kitchen_count)

        '==> KITCHEN OF THE SEASON -> get one or more active Kitchens of the season for that "your kitchen"
        Dim oKithcenSeason As New project_of_the_season_collection
        ' All featured items are loaded and matched in memory against the projects found above;
        ' with no projects nothing matches and the count stays 0.
        oKithcenSeason.get_all_index_items()

        Dim kos_count As Integer = 0
        For Each kos As project_of_the_season In oKithcenSeason
            For Each oYourKitchen As your_project In oYourKitchens
                ' An item counts once if any of its three project slots names one of those
                ' projects; Exit For stops the inner loop at the first match, so an item matching
                ' in slots 1 and 3 adds 1, not 2, and its id is listed once.
                If kos.your_project_id_1 = oYourKitchen.ID Or kos.your_project_id_2 = oYourKitchen.ID Or kos.your_project_id_3 = oYourKitchen.ID Then
                    kos_count += 1

                    'add to lst
                    list_kos_ids.Add(kos.ID)

                    Exit For
                End If
            Next
        Next
        lbl_preview_kos_count.Text = CStr(kos_count)

        '05 RELATED ITEMS -> News items associated to any active products with the finish chosen
        'related articles
        Dim news_count As Integer = 0
        Dim oNews As New news_collection
        If product_ids_csv.Trim.Length <> 0 Then
            oNews.get_news_by_associated_products_id_csv(product_ids_csv, 0)
            news_count = oNews.Count

            'add to lst
            For Each news As news In oNews
                list_news_ids.Add(news.ID)
            Next
        End If

        'set count
        lbl_preview_related_items_news.Text = CStr(news_count)

        '06 RETAILER DISPLAY -> items by product id from all active products
        Dim retailer_display_count As Integer = 0
        Dim oRetailer As New retailer_display_collection
        If product_ids_csv.Trim.Length <> 0 Then
            oRetailer.get_retailer_displays_by_product_id_csv(product_ids_csv)
            retailer_display_count = oRetailer.Count

            'pass these results to the list as well
            For Each retailer As retailer_display In oRetailer
                list_retailer_display_ids.Add(retailer.ID)
            Next
        End If

        'set value of controls
        lbl_preview_retailer_display_count.Text = CStr(retailer_display_count)

        'show overview popup
        Dim JavaScript As New StringBuilder
        ' The overview popup is shown by script registered the same way as the error popup, under
        ' the key show_overview.
        JavaScript.AppendLine(" document.getElementById(""discontinue_overview_div"").style.visibility = 'visible';")
        ScriptManager.RegisterStartupScript(Me.pnl_finish_edit, pnl_finish_edit.GetType(), "show_overview", JavaScript.ToString, True)

    End Sub
    ''' <summary>
    ''' Second step of discontinuing: it works through the ids stored by the preview click, flagging
    ''' featured items, projects and news as redundant, deleting retailer displays and range image
    ''' links, archiving then deleting product image links, products and library images, and finally
    ''' archiving and deleting the finish itself. Related collections, ranges, finishes and finish
    ''' types get an archived copy but stay in place.
    ''' </summary>
    Private Sub btn_confirm_discontinue_Click(sender As Object, e As EventArgs) Handles btn_confirm_discontinue.Click

        'set literal timestamp for processing
        Dim timestamp As String
        Dim temp_timestamp As Date = Now
        ' This one timestamp is shared by the redundant copies written below, except the final
        ' finish copy, which reads Now again; the library image copies also stamp
        ' discontinued_date with Now.
        timestamp = temp_timestamp.ToString("yyyy-MM-dd HH:mm:ss")

        ' Sort works on the list instance stored in ViewState, so each loop below visits its ids
        ' in ascending order.
        list_kos_ids.Sort()
        list_your_kitchen_ids.Sort()
        list_news_ids.Sort()
        list_retailer_display_ids.Sort()
        list_product_ids.Sort()
        list_image_ids.Sort()

        ' class_tools supplies found_in_csv, which keeps each id once in the four CSV strings
        ' built from the product image links.
        Dim class_tools As New class_tools
        Dim str_affected_finish_ids As String = String.Empty
        Dim str_affected_finish_type_ids As String = String.Empty
        Dim str_affected_range_ids As String = String.Empty
        Dim str_affected_collection_ids As String = String.Empty

        'featured projects
        For Each kos_id As Integer In list_kos_ids
            Dim objKos As New project_of_the_season(kos_id, False)
            ' Featured items, projects and news articles are kept but flagged with
            ' redundant_record = 1, whereas retailer displays below are deleted outright.
            objKos.redundant_record = 1
            objKos.Save()

        Next

        '==> YOUR KITCHEN - mark all "Your kitchen projects" connected to the discontinued products
        For Each your_kitchen_id As Integer In list_your_kitchen_ids
            Dim objYourKitchen As New your_project(your_kitchen_id, False)
            objYourKitchen.redundant_record = 1
            objYourKitchen.Save()

        Next

        'articles
        For Each news_id As Integer In list_news_ids
            Dim objNews As New news(news_id, False)
            objNews.redundant_record = 1
            objNews.Save()

        Next

        'retailer display
        For Each retailer_display_id As Integer In list_retailer_display_ids
            Dim objRetailer As New retailer_display(retailer_display_id, False)
            ' Each retailer display is loaded by id and then deleted, with no archived copy made
            ' here.
            objRetailer.delete()
        Next

        'E. fix images
        ' delete range images and range fader images linked to the affected images

        If list_image_ids.Count <> 0 Then

            'get range images
            Dim images_range As New range_product_image_collection
            ' String.Join over the sorted image ids gives a CSV such as "4,9,31", used to find
            ' range images and range fader images; these are deleted before the library images
            ' themselves are archived further down.
            images_range.get_range_product_images_by_image_id_csv(String.Join(",", list_image_ids))

            For Each range_image As range_product_image In images_range
                range_image.delete()
            Next

            'get range fader images
            Dim images_range_fader As New range_fader_image_collection
            images_range_fader.get_range_fader_images_by_image_id_csv(String.Join(",", list_image_ids))

            For Each range_fader_image As range_fader_image In images_range_fader
                range_fader_image.delete()
            Next

        End If

        '4. product_images --!>
        'copy each record to the redundant table, then delete it
        'B. fix products
        If list_product_ids.Count > 0 Then
            ' Everything from here to the finish type archive runs only when the finish had
            ' products, because the collections, ranges, finishes and finish types to archive are
            ' gathered from those products' image links.
            Dim img_Collection As New product_image_collection
            img_Collection.get_all_image_links_affected_by_discontinued_product_csv(String.Join(",", list_product_ids))

            For Each rcd_Image As product_image In img_Collection
                'create serialised list of affected outcomes for update query
                If Not class_tools.found_in_csv(str_affected_collection_ids, rcd_Image.collection_id.ToString) Then
                    If str_affected_collection_ids.Trim.Length <> 0 Then str_affected_collection_ids &= ","
                    str_affected_collection_ids &= rcd_Image.collection_id
                End If

                If Not class_tools.found_in_csv(str_affected_range_ids, rcd_Image.range_id.ToString) Then
                    If str_affected_range_ids.Trim.Length <> 0 Then str_affected_range_ids &= ","
                    str_affected_range_ids &= rcd_Image.range_id
                End If

                If Not class_tools.found_in_csv(str_affected_finish_ids, rcd_Image.finish_id.ToString) Then
                    If str_affected_finish_ids.Trim.Length <> 0 Then str_affected_finish_ids &= ","
                    str_affected_finish_ids &= rcd_Image.finish_id
                End If

                If Not class_tools.found_in_csv(str_affected_finish_type_ids, rcd_Image.finish_type_id.ToString) Then
                    If str_affected_finish_type_ids.Trim.Length <> 0 Then str_affected_finish_type_ids &= ","
                    str_affected_finish_type_ids &= rcd_Image.finish_type_id
                End If

                ' saving can raise a duplicate index exception in redundant_product_image, so retry with a negated id
                Dim rcd_redundant_product_image As New redundant_product_image
                rcd_redundant_product_image.redundant_timestamp = timestamp
                ' Status 2 is written on every redundant copy this handler makes.
                rcd_redundant_product_image.redundant_status = 2
                ' The copy keeps the link's own id, which is the value the negated-id retry below
                ' replaces.
                rcd_redundant_product_image.ID = rcd_Image.ID
                rcd_redundant_product_image.product_id = rcd_Image.product_id
                rcd_redundant_product_image.image_id = rcd_Image.image_id
                rcd_redundant_product_image.collection_id = rcd_Image.collection_id
                rcd_redundant_product_image.range_id = rcd_Image.range_id
                rcd_redundant_product_image.finish_type_id = rcd_Image.finish_type_id
                rcd_redundant_product_image.finish_id = rcd_Image.finish_id

                Try
                    rcd_redundant_product_image.Save()
                Catch ex As Exception
                    Try
                        ' A retry with the negated id, for example 42 becomes -42. If this save
                        ' also fails, the error is raised and the link row is kept.
                        rcd_redundant_product_image.ID = -rcd_Image.ID
                        rcd_redundant_product_image.Save()

                    Catch ex1 As Exception
                        Throw
                    End Try
                End Try


                ' The link row is deleted only after its copy has been saved.
                rcd_redundant_product_image = Nothing

                'this is their final parting
                rcd_Image.Delete()

            Next

            '<!--5. category/range --!>
            'get listed record and place in redundant table
            'only add a redundant collection when none exists yet
            If str_affected_collection_ids.Trim.Length <> 0 Then
                ' Split turns the CSV back into id strings, and each is passed as a string to the
                ' record constructors below.
                Dim arr_collection_ids() As String = str_affected_collection_ids.Split(",")
                For i As Integer = 0 To arr_collection_ids.Length - 1

                    Dim collection_id As String = arr_collection_ids(i)
                    Dim oRedundantColl As New redundant_coll(collection_id, False)
                    ' Each collection is archived at most once: a redundant_coll that loads with
                    ' ID 0 has no copy yet, and the live collection must exist, with ID not 0, to
                    ' be copied.
                    If oRedundantColl.ID = 0 Then
                        Dim oColl As New coll(collection_id, False)

                        If oColl.ID <> 0 Then
                            oRedundantColl.redundant_timestamp = timestamp
                            oRedundantColl.redundant_status = 2
                            oRedundantColl.ID = oColl.ID
                            oRedundantColl.active = oColl.active
                            oRedundantColl.public_item = oColl.public_item
                            ' Live is 1 on the collection, family, range, finish and finish type
                            ' copies, whose originals stay in place, and 0 on the product and
                            ' discontinued-finish copies, whose originals are deleted.
                            oRedundantColl.live = 1
                            oRedundantColl.collection_name = oColl.collection_name
                            oRedundantColl.collection_full_name = oColl.collection_full_name
                            oRedundantColl.description = oColl.description
                            oRedundantColl.image_filename = oColl.image_filename
                            oRedundantColl.display_order = oColl.display_order
                            oRedundantColl.display_on_sydavia_site = oColl.display_on_sydavia_site
                            oRedundantColl.display_on_oblavik_site = oColl.display_on_oblavik_site
                            oRedundantColl.display_in_caption = oColl.display_in_caption
                            'lock status and datetime
                            oRedundantColl.lock_timestamp = String.Empty
                            oRedundantColl.lock_user_id = 0

                            oRedundantColl.Save()


                            'products by family
                            '<!--5. category/range --!>
                            '<!--this is also done for product family table notwithstanding that it is usually unnecessary as there is direct one on one mapping from product family id to headline parent category (eg door panel) --!>
                            Dim oProductFamilycoll As New product_family_coll
                            oProductFamilycoll.get_product_family_coll_by_collection_id(oColl.ID)
                            ' The family link is found by collection id and archived only when it
                            ' exists and no redundant copy for that collection is present yet; the
                            ' live link is left untouched.
                            If oProductFamilycoll.ID <> 0 Then

                                Dim oRedundantProductFamilycoll As New redundant_product_family_coll
                                oRedundantProductFamilycoll.get_redundant_product_family_coll_by_collection_id(oColl.ID)
                                If oRedundantProductFamilycoll.ID = 0 Then

                                    oRedundantProductFamilycoll.redundant_timestamp = timestamp
                                    oRedundantProductFamilycoll.redundant_status = 2
                                    oRedundantProductFamilycoll.ID = oProductFamilycoll.ID
                                    oRedundantProductFamilycoll.active = oProductFamilycoll.active
                                    oRedundantProductFamilycoll.live = 1
                                    oRedundantProductFamilycoll.collection_id = oProductFamilycoll.collection_id
                                    oRedundantProductFamilycoll.product_family_id = oProductFamilycoll.product_family_id
                                    'lock status and datetime
                                    oRedundantProductFamilycoll.lock_timestamp = String.Empty
                                    oRedundantProductFamilycoll.lock_user_id = 0

                                    oRedundantProductFamilycoll.Save()
                                End If

                            End If

                        End If
                    End If
                Next
            End If

            If str_affected_range_ids.Trim.Length <> 0 Then
                Dim arr_range_ids() As String = str_affected_range_ids.Split(",")
                For Each range_id As String In arr_range_ids

                    Dim oRedundantRange As New redundant_range(range_id, False)
                    ' Ranges follow the same rule as collections: copied once, only if the live
                    ' range exists, and left in place.
                    If oRedundantRange.ID = 0 Then
                        Dim oRange As New range(range_id, False)

                        If oRange.ID <> 0 Then
                            oRedundantRange.redundant_timestamp = timestamp
                            oRedundantRange.redundant_status = 2
                            oRedundantRange.ID = oRange.ID
                            oRedundantRange.active = oRange.active
                            oRedundantRange.public_item = oRange.public_item
                            oRedundantRange.live = 1
                            oRedundantRange.range_name = oRange.range_name
                            oRedundantRange.range_code = oRange.range_code
                            oRedundantRange.collection_id = oRange.collection_id
                            oRedundantRange.range_description = oRange.range_description
                            oRedundantRange.SEO_phrase = oRange.SEO_phrase
                            oRedundantRange.page_title = oRange.page_title
                            oRedundantRange.page_description = oRange.page_description
                            oRedundantRange.bespoke_painted = oRange.bespoke_painted
                            oRedundantRange.tailored_fit = oRange.tailored_fit
                            oRedundantRange.simply_sydavia = oRange.simply_sydavia
                            'lock status and datetime
                            oRedundantRange.lock_timestamp = String.Empty
                            oRedundantRange.lock_user_id = 0

                            oRedundantRange.Save()
                        End If
                    End If
                Next
            End If

            If str_affected_finish_ids.Trim.Length <> 0 Then

                Dim arr_affected_finish_ids() As String = str_affected_finish_ids.Split(",")
                For Each oFinishId As String In arr_affected_finish_ids
                    ' The finish being discontinued can be among these ids, because its own
                    ' products' image links carry it.
                    Dim oRedundantFinish As New redundant_finish(oFinishId, False)
                    If oRedundantFinish.ID = 0 Then
                        ' Copying follows the same once-only rule; the seven value fields go
                        ' across unchanged, a missing one as Nothing.
                        Dim oFinish As New finish(oFinishId, False)
                        If oFinish.ID <> 0 Then
                            With oRedundantFinish
                                .redundant_timestamp = timestamp
                                .redundant_status = 2
                                .ID = oFinish.ID
                                .active = oFinish.active
                                .public_item = oFinish.public_item
                                .live = 1
                                .finish_name = oFinish.finish_name
                                .finish_code = oFinish.finish_code
                                .finish_type_id = oFinish.finish_type_id
                                .SEO_phrase = oFinish.SEO_phrase
                                .image_filename = oFinish.image_filename

                                'r
                                If Not IsNothing(oFinish.r_value) Then
                                    .r_value = oFinish.r_value
                                Else
                                    .r_value = Nothing
                                End If

                                'g
                                If Not IsNothing(oFinish.g_value) Then
                                    .g_value = oFinish.g_value
                                Else
                                    .g_value = Nothing
                                End If

                                'b
                                If Not IsNothing(oFinish.b_value) Then
                                    .b_value = oFinish.b_value
                                Else
                                    .b_value = Nothing
                                End If

                                'c
                                If Not IsNothing(oFinish.c_value) Then
                                    .c_value = oFinish.c_value
                                Else
                                    .c_value = Nothing
                                End If

                                'm
                                If Not IsNothing(oFinish.m_value) Then
                                    .m_value = oFinish.m_value
                                Else
                                    .m_value = Nothing
                                End If

                                'y
                                If Not IsNothing(oFinish.y_value) Then
                                    .y_value = oFinish.y_value
                                Else
                                    .y_value = Nothing
                                End If

                                'k
                                If Not IsNothing(oFinish.k_value) Then
                                    .k_value = oFinish.k_value
                                Else
                                    .k_value = Nothing
                                End If

                                .display_on_tab = oFinish.display_on_tab

                                'lock status and datetime
                                .lock_timestamp = String.Empty
                                .lock_user_id = 0

                            End With
                            oRedundantFinish.Save()


                        End If

                    End If
                Next
            End If

            If str_affected_finish_type_ids.Trim.Length <> 0 Then

                Dim arr_finish_type_ids() As String = str_affected_finish_type_ids.Split(",")
                For Each id As String In arr_finish_type_ids
                    ' Finish types follow the same once-only rule, copying the type's display
                    ' settings alongside its name and description.
                    Dim oRedundantFinishType As New redundant_finish_type(id, False)
                    If oRedundantFinishType.ID = 0 Then
                        Dim oFinishType As New finish_type(id, False)

                        If oFinishType.ID <> 0 Then
                            oRedundantFinishType.redundant_timestamp = timestamp
                            oRedundantFinishType.redundant_status = 2
                            oRedundantFinishType.ID = oFinishType.ID
                            oRedundantFinishType.active = oFinishType.active
                            oRedundantFinishType.public_item = oFinishType.public_item
                            oRedundantFinishType.live = 1
                            oRedundantFinishType.name = oFinishType.name
                            oRedundantFinishType.description = oFinishType.description
                            oRedundantFinishType.SEO_phrase = oFinishType.SEO_phrase
                            oRedundantFinishType.include_in_name = oFinishType.include_in_name
                            oRedundantFinishType.display_on_site = oFinishType.display_on_site
                            'lock status and datetime
                            oRedundantFinishType.lock_timestamp = String.Empty
                            oRedundantFinishType.lock_user_id = 0

                            oRedundantFinishType.Save()
                        End If
                    End If
                Next
            End If

        End If


        '<!--2. products --!>
        'copy each product of the finish to the redundant table, then delete it
        For Each product_id As Integer In list_product_ids
            ' Products are archived with live 0 and then deleted, after the image-link loop above
            ' has already removed their links.
            Dim oProduct As New product(product_id, False)

            Dim oRedundantProduct As New redundant_product
            With oRedundantProduct
                .redundant_timestamp = timestamp
                .redundant_status = 2

                .ID = oProduct.ID
                .live = 0
                .active = oProduct.active
                .public_item = oProduct.public_item
                .range_id = oProduct.range_id
                .finish_id = oProduct.finish_id
                .stock = oProduct.stock
                .seasonal_finish = oProduct.seasonal_finish
                .new_finish = oProduct.new_finish
                .sample_door = oProduct.sample_door
                .sample_door_image_filename = oProduct.sample_door_image_filename

                'lock status and datetime
                .lock_timestamp = String.Empty
                .lock_user_id = 0

                .Save()
            End With

            oProduct.delete()


        Next

        '<!--3. library images --!>
        'copy all library images to the redundant table, then delete them
        For Each image_id As Integer In list_image_ids
            ' Each library image is copied with processed and successor set to 0 and
            ' discontinued_date set to now, then deleted once the copy is saved.
            Dim oLibraryImage As New library_image(image_id)

            Dim oRedundantLibraryImage As New redundant_library_image
            With oRedundantLibraryImage
                .redundant_timestamp = timestamp
                .redundant_status = 2
                .redundant_image_file_processed = 0
                .successor_image_id = 0

                .ID = oLibraryImage.ID
                .original_filename = oLibraryImage.original_filename
                .resolution = oLibraryImage.resolution
                .photographer = oLibraryImage.photographer
                .retouched = oLibraryImage.retouched
                .description = oLibraryImage.description
                .sydavia_premium = oLibraryImage.sydavia_premium
                .real_kitchen = oLibraryImage.real_kitchen
                .seasonal_content = oLibraryImage.seasonal_content
                .publish = oLibraryImage.publish
                .original_file_date = oLibraryImage.original_file_date
                .shoot_date = oLibraryImage.shoot_date
                .discontinued_date = Now.ToString("yyyy-MM-dd HH:mm:ss")
                .availability_date = oLibraryImage.availability_date

                Try
                    ' Same fallback as the image links: a failed save is retried once with the id
                    ' negated; a second failure propagates, so that image is not deleted and the
                    ' remaining steps of this handler, the finish's own removal included, do not
                    ' run.
                    .Save()
                Catch ex As Exception
                    Try
                        .ID = -oLibraryImage.ID
                        .Save()
                    Catch ex1 As Exception
                        Throw
                    End Try
                End Try

            End With

            oLibraryImage.Delete()

        Next


        'A. fix finish
        '<!--1. finish --!>
        'get finish
        Dim oNativeFinish As New finish(item_id, False)

        'create redundant finish
        Dim oRedundantNativeFinish As New redundant_finish
        ' The finish is read again and archived last, with live 0, after every record gathered for
        ' it has been handled; its copy takes a fresh Now for redundant_timestamp.
        With oRedundantNativeFinish
            .redundant_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            .redundant_status = 2
            .ID = oNativeFinish.ID
            .active = oNativeFinish.active
            .public_item = oNativeFinish.public_item
            .live = 0
            .finish_name = oNativeFinish.finish_name
            .finish_code = oNativeFinish.finish_code
            .finish_type_id = oNativeFinish.finish_type_id
            .SEO_phrase = oNativeFinish.SEO_phrase
            .image_filename = oNativeFinish.image_filename

            'r
            If Not IsNothing(oNativeFinish.r_value) Then
                .r_value = oNativeFinish.r_value
            Else
                .r_value = Nothing
            End If

            'g
            If Not IsNothing(oNativeFinish.g_value) Then
                .g_value = oNativeFinish.g_value
            Else
                .g_value = Nothing
            End If

            'b
            If Not IsNothing(oNativeFinish.b_value) Then
                .b_value = oNativeFinish.b_value
            Else
                .b_value = Nothing
            End If

            'c
            If Not IsNothing(oNativeFinish.c_value) Then
                .c_value = oNativeFinish.c_value
            Else
                .c_value = Nothing
            End If

            'm
            If Not IsNothing(oNativeFinish.m_value) Then
                .m_value = oNativeFinish.m_value
            Else
                .m_value = Nothing
            End If

            'y
            If Not IsNothing(oNativeFinish.y_value) Then
                .y_value = oNativeFinish.y_value
            Else
                .y_value = Nothing
            End If

            'k
            If Not IsNothing(oNativeFinish.k_value) Then
                .k_value = oNativeFinish.k_value
            Else
                .k_value = Nothing
            End If


            .display_on_tab = oNativeFinish.display_on_tab

            'lock status and datetime
            .lock_timestamp = String.Empty
            .lock_user_id = 0

            .Save()
        End With
        ' Deleting the finish is the last database step; the message below reads the finish name
        ' from this same object.
        oNativeFinish.delete()


        ' populate results of operation onto form
        'save response
        Dim events_module As New events_controller
        Dim strMsg As String = String.Format("{0} has been discontinued.", oNativeFinish.finish_name)
        events_module.edit_discontinue_complete(strMsg, e)

    End Sub


#End Region

#End Region

#Region "Reports and Dialogues"

    ''' <summary>
    ''' Runs at the end of every request. When the postback came from the tab control or from a
    ''' control whose id marks leaving the form, it saves the form and updates the lock, because the
    ''' editor left without pressing the close button; the form the page shows does neither. The
    ''' handler added in Page_Init is removed at the end of this method.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        ' The Finally below removes the handler added in Page_Init even when a save throws, so
        ' each control instance leaves the shared event at the end of its own request.
        Try
        'if not closed via the button, then need to do the same, to ensure page lock removed
        'get date values from object
        Dim oFinish As New finish(item_id, False)

        'get post back control button
        Dim postBackButtonID As String = getPostBackControlID()
        ' getPostBackControlID, called just above, gives the id of the control that posted back,
        ' or "auto" when none is found; this flag marks ids that mean the editor is leaving the
        ' form.
        Dim blnPageUnloadInstruction As Boolean = False
        'get parent prefix
        If postBackButtonID.Length = 1 Then blnPageUnloadInstruction = True
        ' One-character ids, and ids of two underscore-joined parts whose second part is numeric
        ' such as "tab_3", count as leaving; "btn_edit_finish_close" splits into four parts and
        ' "auto" into one, so neither does.
        If Not blnPageUnloadInstruction Then
            Dim arrId() As String = postBackButtonID.Split("_")
            If CType(arrId.Count, Integer) = 2 AndAlso IsNumeric(arrId(1)) Then blnPageUnloadInstruction = True
        End If

        'only operate on system ID
        If (postBackButtonID = "bl_tabs" Or blnPageUnloadInstruction) And Context.Items("edit_form_shown") Is Nothing Then
            ' Work happens only for the tab-switch id bl_tabs or a leaving id, and only while
            ' Context.Items has no edit_form_shown entry for this request; anything else, the
            ' close button included, goes straight to the Finally.
            Dim blnIsSessionStatus As Boolean = False

            ' The lock check repeats the close button's: same date parsing, same to-the-second
            ' comparison and the same lock refresh on success.
            If save_mode = 2 Then 'not for create entirely new record

                '1. do the sessions match?
                ' a. check lock timestamps against each other
                '    replace seconds to prevent mysql formatting errors
                If IsDate(oFinish.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                    Dim b_lock_timestamp_equal As Object = DateDiff(DateInterval.Second, CType(oFinish.lock_timestamp, Date), CType(hf_native_lock_timestamp.Value, Date)) = 0

                    ' b. check user id
                    Dim b_lock_user_id_matches As Object = oFinish.lock_user_id = Session.Item(Application.Item("user_session_id"))

                    If b_lock_timestamp_equal And b_lock_user_id_matches Then
                        blnIsSessionStatus = True

                        Dim oDateTimeNow As Date = Now
                        hf_native_lock_timestamp.Value = oDateTimeNow.ToString("yyyy-MM-dd HH:mm:ss")

                        'refresh lock timestamp
                        oFinish.lock_timestamp = oDateTimeNow.ToString("yyyy-MM-dd HH:mm:ss")
                        oFinish.Save()
                    End If

                End If
            Else
                'for completely new record, do not need to obey session variables
                blnIsSessionStatus = True
            End If

            ' form_error is reused here but set by direct field checks instead of Page.IsValid: a
            ' blank name or code, or the type placeholder "0", counts as an error.
            form_error = False

            'get existing record to update record with new content
            Dim oRecord As New finish(item_id, True)

            'check page validity
            If tb_edit_finish_name.Text.Trim.Length = 0 Or tb_edit_finish_code.Text.Trim.Length = 0 Or lst_finish_types.SelectedValue = "0" Then
                form_error = True
            End If

            If Not form_error Then

                ' As with the close button, nothing is saved unless this session owns the lock or
                ' is adding a new record.
                If blnIsSessionStatus Then
                    Dim iSaveFinishCode As Integer

                    With oRecord

                        'status
                        .active = Convert.ToInt32(cb_edit_finish_active.Checked)
                        .public_item = Convert.ToInt32(cb_edit_finish_public_item.Checked)
                        .finish_name = tb_edit_finish_name.Text.Trim
                        .finish_code = tb_edit_finish_code.Text.Trim
                        .finish_type_id = lst_finish_types.SelectedValue.ToString
                        .SEO_phrase = tb_edit_finish_SEO_phrase.Text.Trim

                        'image
                        If lst_finish_images.SelectedIndex > 0 Then
                            .image_filename = lst_finish_images.SelectedItem.ToString.Trim
                        Else
                            .image_filename = ""
                        End If

                        'r
                        If IsNumeric(tb_edit_r_value.Text.Trim) Then
                            .r_value = CInt(tb_edit_r_value.Text.Trim)
                        Else
                            .r_value = Nothing
                        End If

                        'g
                        If IsNumeric(tb_edit_g_value.Text.Trim) Then
                            .g_value = CInt(tb_edit_g_value.Text.Trim)
                        Else
                            .g_value = Nothing
                        End If

                        'b
                        If IsNumeric(tb_edit_b_value.Text.Trim) Then
                            .b_value = CInt(tb_edit_b_value.Text.Trim)
                        Else
                            .b_value = Nothing
                        End If

                        'c
                        If IsNumeric(tb_edit_c_value.Text.Trim) Then
                            .c_value = CInt(tb_edit_c_value.Text.Trim)
                        Else
                            .c_value = Nothing
                        End If

                        'm
                        If IsNumeric(tb_edit_m_value.Text.Trim) Then
                            .m_value = CInt(tb_edit_m_value.Text.Trim)
                        Else
                            .m_value = Nothing
                        End If

                        'y
                        If IsNumeric(tb_edit_y_value.Text.Trim) Then
                            .y_value = CInt(tb_edit_y_value.Text.Trim)
                        Else
                            .y_value = Nothing
                        End If

                        'k
                        If IsNumeric(tb_edit_k_value.Text.Trim) Then
                            .k_value = CInt(tb_edit_k_value.Text.Trim)
                        Else
                            .k_value = Nothing
                        End If

                        .display_on_tab = Convert.ToInt16(cb_edit_finish_display_on_tab.Checked)
                        If IsNumeric(tb_edit_finish_display_order.Text.Trim) Then
                            .display_order = CInt(tb_edit_finish_display_order.Text.Trim)
                        End If

                        'lock status and datetime
                        If blnPageUnloadInstruction Then
                            .lock_timestamp = String.Empty
                            .lock_user_id = 0
                        Else
                            ' On a tab switch the lock read at the top of this handler is written
                            ' back reformatted, which in edit mode the refresh above has just
                            ' moved to now; leaving clears it instead.
                            .lock_timestamp = CDate(oFinish.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                            .lock_user_id = CInt(oFinish.lock_user_id)
                        End If


                    End With

                    'send object to audit dataset processor
                    oRecord.refresh_audit_dataset()

                    'send audit dataset with replacement record to audit process
                    'if post back then send update mode rather than save mode
                    If blnPageUnloadInstruction Then iSaveFinishCode = 2 Else iSaveFinishCode = 1


                    'initialise save module
                    Dim events_module_save As New events_controller
                    ' Leaving sends code 2 and a tab switch code 1, both different from the close
                    ' button's 0.
                    events_module_save.action_save_controller(iSaveFinishCode, oRecord.audit_dataset, e)
                    events_module_save.clear_audit(Nothing, e)
                    ' The controller is then told the lock time now on the record, which is empty
                    ' when leaving.
                    events_module_save.lock_timestamp_update(oRecord.lock_timestamp, e)

                End If
            ElseIf blnIsSessionStatus Then
                'update lock status only
                With oRecord
                    'lock status and datetime
                    If blnPageUnloadInstruction Then
                        .lock_timestamp = String.Empty
                        .lock_user_id = 0
                    Else
                        .lock_timestamp = If(IsDate(oFinish.lock_timestamp), CDate(oFinish.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss"), oFinish.lock_timestamp)
                        .lock_user_id = CInt(oFinish.lock_user_id)
                    End If

                    ' With a form error but the lock owned, only the lock fields change, so
                    ' leaving still releases the lock even though the edits are not saved.
                    .Save()
                End With
            End If
        End If

        Finally
        'remove event sub for popup session save selection
        RemoveHandler events_controller.save_controller_response_event, AddressOf external_save_controller_response_event
        End Try

    End Sub
    ''' <summary>
    ''' Receives the outcome of a controller save through the shared event: sender says whether a
    ''' save took place, and save_silent_mode decides the lock and the message. Modes 0 and 2
    ''' release the lock and 1 keeps it; only mode 0 reports to the editor, with an add or edit
    ''' message by save_mode when saved, or a no-changes message otherwise.
    ''' </summary>
    Private Sub external_save_controller_response_event(ByVal save_silent_mode As Integer, ByVal sender As Object, ByVal e As System.EventArgs)
        ' Because the event is shared, every subscribed instance hears it; one whose Context is
        ' not the current request's returns at once, so only the control on this request reacts.
        If Context IsNot HttpContext.Current Then Exit Sub
        'this procedure finalises all save routines and sends details back to the javascript tool

        'declare indicator on whether save has actually occurred from events save controller
        Dim bln_save_action_has_taken_place As Boolean = CBool(sender)

        ' sender carries a flag rather than an object: CBool turns it into whether the controller
        ' reports a save, which chooses between applying the form and touching only the lock.
        Dim events As New events_controller
        Dim str_item_id As String = item_id.ToString

        'reload field data from db
        Dim oFinish As New finish(item_id, True)

        ' Reading the record again means the form values are laid over the latest stored row,
        ' including any lock change saved earlier in this request.
        If bln_save_action_has_taken_place Then
            'proceed with save

            'status

            With oFinish
                .active = Convert.ToInt32(cb_edit_finish_active.Checked)
                .public_item = Convert.ToInt32(cb_edit_finish_public_item.Checked)
                .finish_name = tb_edit_finish_name.Text.Trim
                .finish_code = tb_edit_finish_code.Text.Trim
                .finish_type_id = lst_finish_types.SelectedValue.ToString
                .SEO_phrase = tb_edit_finish_SEO_phrase.Text.Trim

                'image
                If lst_finish_images.SelectedIndex > 0 Then
                    .image_filename = lst_finish_images.SelectedItem.ToString.Trim
                Else
                    .image_filename = ""
                End If

                'r
                If IsNumeric(tb_edit_r_value.Text.Trim) Then
                    .r_value = CInt(tb_edit_r_value.Text.Trim)
                Else
                    .r_value = Nothing
                End If

                'g
                If IsNumeric(tb_edit_g_value.Text.Trim) Then
                    .g_value = CInt(tb_edit_g_value.Text.Trim)
                Else
                    .g_value = Nothing
                End If

                'b
                If IsNumeric(tb_edit_b_value.Text.Trim) Then
                    .b_value = CInt(tb_edit_b_value.Text.Trim)
                Else
                    .b_value = Nothing
                End If

                'c
                If IsNumeric(tb_edit_c_value.Text.Trim) Then
                    .c_value = CInt(tb_edit_c_value.Text.Trim)
                Else
                    .c_value = Nothing
                End If

                'm
                If IsNumeric(tb_edit_m_value.Text.Trim) Then
                    .m_value = CInt(tb_edit_m_value.Text.Trim)
                Else
                    .m_value = Nothing
                End If

                'y
                If IsNumeric(tb_edit_y_value.Text.Trim) Then
                    .y_value = CInt(tb_edit_y_value.Text.Trim)
                Else
                    .y_value = Nothing
                End If

                'k
                If IsNumeric(tb_edit_k_value.Text.Trim) Then
                    .k_value = CInt(tb_edit_k_value.Text.Trim)
                Else
                    .k_value = Nothing
                End If

                .display_on_tab = Convert.ToInt16(cb_edit_finish_display_on_tab.Checked)
                If IsNumeric(tb_edit_finish_display_order.Text.Trim) Then
                    .display_order = CInt(tb_edit_finish_display_order.Text.Trim)
                End If

                'lock status and datetime
                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    ' Modes 0 and 2 clear both lock fields; mode 1 keeps the stored holder and
                    ' writes the stored lock time back in yyyy-MM-dd HH:mm:ss form.
                    .lock_timestamp = String.Empty
                    .lock_user_id = 0
                Else
                    .lock_timestamp = CDate(oFinish.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = CInt(oFinish.lock_user_id)
                End If

            End With

            'save to db
            oFinish.Save()
            'if silent save then do not reset status

            If save_silent_mode = 0 Then

                'popup not needed when switching tabs
                If save_mode = 1 Then
                    'ok/save as add save
                    events.add_save_click(str_item_id, e)

                ElseIf save_mode = 2 Then
                    'ok/save as edit save
                    events.edit_save_click(str_item_id, e)
                End If
            End If
        Else
            'report no action taken

            'populate fields with lock details from db record
            With oFinish
                ' No save took place, so the form values are not applied and only the lock fields
                ' follow the same mode rule before the record is saved.
                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    'update locks for silently switching tabs or posting back from other process
                    .lock_timestamp = String.Empty
                    .lock_user_id = 0
                Else
                    'when save takes place, update lock details for active tabs / form editing
                    .lock_timestamp = CDate(oFinish.lock_timestamp).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = CInt(oFinish.lock_user_id)
                End If
            End With
            oFinish.Save()

            If save_silent_mode = 0 Then
                ' Only mode 0 reports that nothing changed; modes 1 and 2 stay silent, so
                ' switching tabs or leaving shows no message.
                events.no_changes_saved_click(str_item_id, e)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Finds the control that caused the postback, trying the event target first and then scanning
    ''' the posted form keys; the id it returns drives the leave and tab-switch decisions in
    ''' Page_Unload.
    ''' </summary>
    Private Function getPostBackControlID() As String
        Try

            Dim _control As Control = Nothing
            ' __EVENTTARGET is filled by the client postback script for link buttons and
            ' auto-postback controls; plain submit buttons leave it empty, which sends control to
            ' the form scan.
            Dim ctrlname As String = Page.Request.Params("__EVENTTARGET")
            If ctrlname IsNot Nothing AndAlso ctrlname <> String.Empty Then
                _control = Page.FindControl(ctrlname)
            Else

                'without an event target, look for a button or image button among the posted form keys
                Dim ctrlStr As String = String.Empty
                Dim c As System.Web.UI.Control = Nothing
                For Each ctl As String In Page.Request.Form
                    ' An image button posts its click as name.x and name.y, so the two-character
                    ' suffix is cut off before the lookup.
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If
                    ' The first Button or ImageButton found among the posted keys wins; other
                    ' controls that post values, such as text boxes, are passed over.
                    If TypeOf c Is Button OrElse TypeOf c Is ImageButton Then
                        _control = c
                        Exit For
                    End If
                Next
            End If

            ' When no control is found _control is Nothing and reading ID throws; the Catch turns
            ' that, and any other failure, into "auto".
            Return _control.ID

        Catch ex As Exception
            Return "auto"
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Each list property keeps its list in ViewState under its own name, so ids gathered by the
    ''' discontinue preview survive until the confirm click. When ViewState has no entry the getter
    ''' returns a new list without storing it, so callers assign a list through the setter before
    ''' adding to it.
    ''' </summary>
    Private Property list_product_ids As List(Of Integer)
        Get
            Dim lst As List(Of Integer)
            If ViewState("list_product_ids") Is Nothing Then
                lst = New List(Of Integer)
            Else
                lst = DirectCast(ViewState("list_product_ids"), List(Of Integer))
            End If
            Return lst
        End Get
        Set(value As List(Of Integer))
            ViewState("list_product_ids") = value
        End Set
    End Property
    Private Property list_image_ids As List(Of Integer)
        Get
            Dim lst As List(Of Integer)
            If ViewState("list_image_ids") Is Nothing Then
                lst = New List(Of Integer)
            Else
                lst = DirectCast(ViewState("list_image_ids"), List(Of Integer))
            End If
            Return lst
        End Get
        Set(value As List(Of Integer))
            ViewState("list_image_ids") = value
        End Set
    End Property
    Private Property list_your_kitchen_ids As List(Of Integer)
        Get
            Dim lst As List(Of Integer)
            If ViewState("list_your_kitchen_ids") Is Nothing Then
                lst = New List(Of Integer)
            Else
                lst = DirectCast(ViewState("list_your_kitchen_ids"), List(Of Integer))
            End If
            Return lst
        End Get
        Set(value As List(Of Integer))
            ViewState("list_your_kitchen_ids") = value
        End Set
    End Property
    Private Property list_kos_ids As List(Of Integer)
        Get
            Dim lst As List(Of Integer)
            If ViewState("list_kos_ids") Is Nothing Then
                lst = New List(Of Integer)
            Else
                lst = DirectCast(ViewState("list_kos_ids"), List(Of Integer))
            End If
            Return lst
        End Get
        Set(value As List(Of Integer))
            ViewState("list_kos_ids") = value
        End Set
    End Property
    Private Property list_news_ids As List(Of Integer)
        Get
            Dim lst As List(Of Integer)
            If ViewState("list_news_ids") Is Nothing Then
                lst = New List(Of Integer)
            Else
                lst = DirectCast(ViewState("list_news_ids"), List(Of Integer))
            End If
            Return lst
        End Get
        Set(value As List(Of Integer))
            ViewState("list_news_ids") = value
        End Set
    End Property
    Private Property list_retailer_display_ids As List(Of Integer)
        Get
            Dim lst As List(Of Integer)
            If ViewState("list_retailer_display_ids") Is Nothing Then
                lst = New List(Of Integer)
            Else
                lst = DirectCast(ViewState("list_retailer_display_ids"), List(Of Integer))
            End If
            Return lst
        End Get
        Set(value As List(Of Integer))
            ViewState("list_retailer_display_ids") = value
        End Set
    End Property

    Private _form_error As Boolean
    ''' <summary>
    ''' Set by the close button and the unload path for the current request only; it is a plain
    ''' field, so it does not carry over between postbacks.
    ''' </summary>
    Public Property form_error As Boolean
        Get
            Return _form_error
        End Get
        Set(value As Boolean)
            _form_error = value
        End Set
    End Property
    Public _item_id As Integer
    ''' <summary>
    ''' The finish every load, save and discontinue step here acts on; an id with no matching row
    ''' makes Page_Init hide the parent panel.
    ''' </summary>
    Public Property item_id As Integer
        Get
            Return _item_id
        End Get
        Set(value As Integer)
            _item_id = value
        End Set
    End Property

    Private _collection_id As String
    Public Property collection_id As String
        Get
            Return _collection_id
        End Get
        Set(value As String)
            _collection_id = value
        End Set
    End Property

    Public _locked_timestamp As String
    ''' <summary>
    ''' Seeds the hidden lock field in Page_Init and the revert handler while that field holds no
    ''' date; the save paths accept the lock only when it parses as a date.
    ''' </summary>
    Public Property locked_timestamp As String
        Get
            Return _locked_timestamp
        End Get
        Set(value As String)
            _locked_timestamp = value
        End Set
    End Property

    Public _save_mode As Integer
    ''' <summary>
    ''' 1 adds a new record and 2 edits a stored one: mode 2 enforces the edit lock and calls
    ''' prepare_save_controller, while mode 1 shows the Add and cancel buttons and hides
    ''' discontinue.
    ''' </summary>
    Public Property save_mode As Integer
        Get
            Return _save_mode
        End Get
        Set(value As Integer)
            _save_mode = value
        End Set
    End Property

End Class
