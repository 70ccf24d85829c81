' Admin user control that links products to a news item. It lists the products already attached
' and offers a three-level cascading choice of collection, range and product. It adds or deletes
' links, with audit calls around each save or delete. The cascade's current choices live in
' Session under keys suffixed with the item id, so each news item keeps its own state; Page_Load
' seeds or rebuilds the lists, and the SelectedIndexChanged handlers, which run after Load, then
' narrow them. The posting control's id, found by getPostBackControlID at the start of Page_Load,
' steers both Page_Load and those handlers. The close button and certain postbacks caught in
' Page_Unload clear the news item's lock fields.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class admin_news_product_form
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Set by the add handler: true when page validation or the duplicate check fails, and a
    ''' startup script then shows the error popup.
    ''' </summary>
    Private _form_error As Boolean
    ''' <summary>
    ''' News item id; also the suffix of every Session key used here and the news_id given to new
    ''' links.
    ''' </summary>
    Public _item_id As Integer
    ''' <summary>
    ''' Only seeds hf_native_lock_timestamp in Page_Load, and only when that hidden field does not
    ''' already hold a date.
    ''' </summary>
    Public _locked_timestamp As String
    ''' <summary>
    ''' Page_Load sets this to 1 on every load before its Select Case reads it.
    ''' </summary>
    Public _save_mode As Integer
    ''' <summary>
    ''' Filled at the start of Page_Load; the change handlers compare it with their own list's id so
    ''' they act only when that list posted back.
    ''' </summary>
    Public current_postback_control_id As String
    ''' <summary>
    ''' Backing store of collection_id; separate from the Session collection choice that
    ''' populate_ranges_list reads.
    ''' </summary>
    Dim _collection_id As String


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

    Public Property collection_id() As String
        Get
            Return _collection_id
        End Get
        Set(ByVal Value As String)
            _collection_id = Value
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


    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Makes the hosting page's form post its data as multipart/form-data.
        Me.Page.Form.Attributes.Add("enctype", "multipart/form-data")
        save_mode = 1
        'see what the id is of the control that caused the postback
        current_postback_control_id = getPostBackControlID()

        ' Every branch below first rebinds the attached-products repeater, then seeds or tops up
        ' the cascade lists.
        If IsNumeric(item_id) Then

            populate_existing_project_products()

            Select Case save_mode

                Case 1 'native
                    ' A load not caused by the cascade lists or the add/close buttons starts the
                    ' cascade fresh. This includes the first request, where getPostBackControlID
                    ' returns "auto". All three Session choices go to 0, so ranges load for
                    ' collection 0 and products for range 0.
                    If current_postback_control_id <> "lst_retailer_display_collections" And
                         current_postback_control_id <> "lst_retailer_display_ranges" And
                         current_postback_control_id <> "lst_retailer_display_products" And
                         current_postback_control_id <> "btn_edit_project_product_add" And
                         current_postback_control_id <> "btn_edit_project_products_close" Then
                        Session("news_product_project_" & item_id) = item_id
                        Session("news_product_collection_" & item_id) = 0
                        Session("news_product_range_" & item_id) = 0
                        Session("news_product_product_" & item_id) = 0

                        populate_collections_list(True)
                        populate_ranges_list(True)
                        populate_retailer_display_products_list(True)
                    End If

                    ' Postbacks from the cascade keep the stored choices; the lists are only
                    ' topped up, and the IndexOf checks skip items already restored from view
                    ' state.
                    If current_postback_control_id = "lst_retailer_display_collections" Or
                        current_postback_control_id = "lst_retailer_display_ranges" Or
                        current_postback_control_id = "lst_retailer_display_products" Or
                        current_postback_control_id = "btn_edit_project_product_add" Or
                        current_postback_control_id = "btn_edit_project_products_close" Then
                        populate_collections_list(False)
                        populate_ranges_list(False)
                        populate_retailer_display_products_list(False)
                    End If

                ' Mirrors Case 1 branch for branch.
                Case 2 'native
                    If current_postback_control_id <> "lst_retailer_display_collections" And
                         current_postback_control_id <> "lst_retailer_display_ranges" And
                         current_postback_control_id <> "lst_retailer_display_products" And
                         current_postback_control_id <> "btn_edit_project_product_add" And
                         current_postback_control_id <> "btn_edit_project_products_close" Then
                        Session("news_product_project_" & item_id) = item_id
                        Session("news_product_collection_" & item_id) = 0
                        Session("news_product_range_" & item_id) = 0
                        Session("news_product_product_" & item_id) = 0

                        populate_collections_list(True)
                        populate_ranges_list(True)
                        populate_retailer_display_products_list(True)

                    End If

                    If current_postback_control_id = "lst_retailer_display_collections" Or
                        current_postback_control_id = "lst_retailer_display_ranges" Or
                        current_postback_control_id = "lst_retailer_display_products" Or
                        current_postback_control_id = "btn_edit_project_product_add" Or
                        current_postback_control_id = "btn_edit_project_products_close" Then
                        populate_collections_list(False)
                        populate_ranges_list(False)
                        populate_retailer_display_products_list(False)
                    End If

            End Select

            ' A date already round-tripped in the hidden field is kept; only a missing or non-date
            ' value is replaced by locked_timestamp.
            If Not IsDate(hf_native_lock_timestamp.Value) Then hf_native_lock_timestamp.Value = locked_timestamp

        End If

    End Sub


    ''' <summary>
    ''' Rebinds the repeater to all links for item_id; called on load and after each add and delete
    ''' so the list shows the saved state.
    ''' </summary>
    Sub populate_existing_project_products()
        Dim nps As New news_product_collection
        nps.get_news_products_by_news_id(item_id)
        rpt_project_products.DataSource = nps
        rpt_project_products.DataBind()
    End Sub


    ''' <summary>
    ''' With an empty source only the footer is touched, showing its empty-text label. Otherwise
    ''' each item or alternating row shows its product name and gives its delete button the link ID
    ''' that btn_delete_project_product_Click reads.
    ''' </summary>
    Private Sub rpt_project_products_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_project_products.ItemDataBound

        Dim g As New general_tools
        ' The data source is counted each time the event fires, that is for the header, every row
        ' and the footer.
        If CType(rpt_project_products.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                DirectCast(e.Item.FindControl("lbl_project_products_empty"), Label).Visible = True
                Exit Sub
            End If
        ElseIf e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim np As news_product = e.Item.DataItem
            Dim lbl_project_product As Label = e.Item.FindControl("lbl_project_product")
            Dim t As String = np.range_name & " "
            ' Example: range "Oak", finish type "  ", finish "Natural" gives "Oak Natural"; with
            ' finish type "Matt" it gives "Oak Matt Natural".
            If np.finish_type_name.Trim.Length <> 0 Then t &= np.finish_type_name & " "
            t &= np.finish_name
            lbl_project_product.Text = t

            Dim btn_delete_project_product As Button = e.Item.FindControl("btn_delete_project_product")
            btn_delete_project_product.CommandArgument = np.ID

        End If

    End Sub

    ''' <summary>
    ''' Adds the value-0 placeholder and every index collection. ListItem equality compares Text and
    ''' Value, so IndexOf finds items already present from view state or an earlier call and no
    ''' duplicates are added.
    ''' </summary>
    Sub populate_collections_list(first_load As Boolean)

        Dim li_0 As New ListItem
        li_0.Value = "0"
        li_0.Text = "Please choose …"
        ' Appended rather than inserted; on an empty list that still makes it the first entry.
        If lst_retailer_display_collections.Items.IndexOf(li_0) = -1 Then lst_retailer_display_collections.Items.Add(li_0)

        Dim c As New coll_collection()
        c.get_all_index_items()
        For Each col As coll In c
            Dim li As New ListItem
            li.Value = col.ID
            li.Text = col.collection_name
            If lst_retailer_display_collections.Items.IndexOf(li) = -1 Then lst_retailer_display_collections.Items.Add(li)
        Next

    End Sub


    ''' <summary>
    ''' Lists the ranges of the collection stored in Session (0 after a reset) under the
    ''' placeholder; Insert at index 0 keeps the placeholder on top even when restored items already
    ''' exist.
    ''' </summary>
    Sub populate_ranges_list(first_load As Boolean)

        ' The Session value may be a SelectedValue string or the Integer 0 set on reset; CInt
        ' handles both.
        Dim collection_id As Integer = CInt(Session("news_product_collection_" & item_id))
        Dim rc As New range_collection
        rc.get_ranges_by_collection_id(collection_id)

        Dim li_0 As New ListItem
        li_0.Value = "0"
        li_0.Text = "Please choose …"
        If lst_retailer_display_ranges.Items.IndexOf(li_0) = -1 Then lst_retailer_display_ranges.Items.Insert(0, li_0)

        For Each r As range In rc

            Dim li As New ListItem
            li.Value = r.ID
            li.Text = r.range_name
            If lst_retailer_display_ranges.Items.IndexOf(li) = -1 Then lst_retailer_display_ranges.Items.Add(li)

        Next

    End Sub


    ''' <summary>
    ''' Same pattern for the products of the stored range. Here the text always joins range, finish
    ''' type and finish with spaces, with no blank-finish-type check.
    ''' </summary>
    Sub populate_retailer_display_products_list(first_load As Boolean)
        Dim range_id As Integer = CInt(Session("news_product_range_" & item_id))

        Dim li_0 As New ListItem
        li_0.Value = "0"
        li_0.Text = "Please choose …"
        If lst_retailer_display_products.Items.IndexOf(li_0) = -1 Then lst_retailer_display_products.Items.Insert(0, li_0)

        Dim pc As New product_collection
        pc.get_available_products_by_range_id(range_id)

        For Each p As product In pc
            Dim li As New ListItem
            li.Value = p.ID
            li.Text = p.range_name & " " & p.finish_type_name & " " & p.finish_name
            If lst_retailer_display_products.Items.IndexOf(li) = -1 Then lst_retailer_display_products.Items.Add(li)
        Next

    End Sub


    ''' <summary>
    ''' A new collection invalidates the range: range resets to 0 and both child lists are emptied
    ''' and rebuilt, so ranges come from the new collection and products from range 0.
    ''' </summary>
    Private Sub lst_retailer_display_collections_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles lst_retailer_display_collections.SelectedIndexChanged

        If current_postback_control_id = "lst_retailer_display_collections" Then
            Session("news_product_collection_" & item_id) = lst_retailer_display_collections.SelectedValue
            Session("news_product_range_" & item_id) = 0
            ' The product choice is read before the product list is cleared below.
            Session("news_product_product_" & item_id) = lst_retailer_display_products.SelectedValue

            lst_retailer_display_ranges.ClearSelection()
            lst_retailer_display_ranges.Items.Clear()
            populate_ranges_list(False)

            lst_retailer_display_products.ClearSelection()
            lst_retailer_display_products.Items.Clear()
            populate_retailer_display_products_list(False)
        End If

    End Sub

    ''' <summary>
    ''' A new range keeps the collection, stores all three current values, then rebuilds only the
    ''' product list for the new range.
    ''' </summary>
    Private Sub lst_retailer_display_ranges_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles lst_retailer_display_ranges.SelectedIndexChanged
        If current_postback_control_id = "lst_retailer_display_ranges" Then
            Session("news_product_collection_" & item_id) = lst_retailer_display_collections.SelectedValue
            Session("news_product_range_" & item_id) = lst_retailer_display_ranges.SelectedValue
            Session("news_product_product_" & item_id) = lst_retailer_display_products.SelectedValue

            lst_retailer_display_products.ClearSelection()
            lst_retailer_display_products.Items.Clear()

            populate_retailer_display_products_list(False)
        End If

    End Sub

    ''' <summary>
    ''' The audit is prepared from the record's own audit dataset before delete, so it captures the
    ''' row as it stood; action and clear follow, then the repeater is rebound.
    ''' </summary>
    Protected Sub btn_delete_project_product_Click(sender As Object, e As EventArgs)
        Dim btn As Button = sender
        Dim np As New news_product(btn.CommandArgument, True)
        Dim c As New events_controller
        c.prepare_audit(np.audit_dataset, e)
        np.delete()

        c.action_audit(Nothing, e)
        c.clear_audit(Nothing, e)

        populate_existing_project_products()

    End Sub

    Private Sub btn_edit_project_product_add_Click(sender As Object, e As System.EventArgs) Handles btn_edit_project_product_add.Click

        form_error = False

        If Not Page.IsValid Then
            form_error = True
        End If

        ' The link record with ID 0 is created before validation so its ID can be passed to the
        ' duplicate check.
        Dim np As New news_product(0, True)
        Dim c As New events_controller()
        c.prepare_audit(Nothing, e)

        If Not form_error Then
            ' Counts existing links pairing this news item with the chosen product.
            Dim existing_count As Integer = np.news_product_duplicate_count(item_id, CInt(lst_retailer_display_products.SelectedValue), np.ID)
            If existing_count <> 0 Then
                form_error = True

                ' The added validator joins form_group so a summary for that group shows the
                ' message; custom_val_project_product_exists is also marked invalid.
                Dim custom_validator As New CustomValidator()
                custom_validator.IsValid = False
                custom_validator.ErrorMessage = "The selected product already exists for this news story"
                custom_validator.ValidationGroup = "form_group"

                Page.Validators.Add(custom_validator)
                custom_val_project_product_exists.IsValid = False
            End If
        End If

        If Not form_error Then
            np.active = 1
            np.news_id = item_id
            np.product_id = CInt(lst_retailer_display_products.SelectedValue)
            np.lock_timestamp = ""
            np.lock_user_id = 0
            ' Save's return value becomes the ID, and the audit dataset is refreshed so
            ' action_audit records the stored row.
            np.ID = np.Save()
            np.refresh_audit_dataset()

            c.action_audit(np.audit_dataset, e)
            c.clear_audit(Nothing, e)

            ' finally, re-print all the products for this project
            populate_existing_project_products()

        End If


        ' Registered against pnl_edit so the script runs after a partial or full postback and
        ' reveals div_error_popup.
        If form_error Then
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ScriptManager.RegisterStartupScript(pnl_edit, pnl_edit.GetType(), "show_error", sb.ToString, True)
        End If

    End Sub


    ''' <summary>
    ''' Clears the audit, blanks the news item's lock fields and saves. It then calls
    ''' no_changes_saved_click, passing the item id as text through the local locked_timestamp,
    ''' which hides the field of that name.
    ''' </summary>
    Private Sub btn_edit_project_products_close_Click(sender As Object, e As System.EventArgs) Handles btn_edit_project_products_close.Click

        'release the lock on the current project item
        Dim locked_timestamp As String = item_id

        Dim n As New news(item_id, False)
        Dim c As New events_controller
        c.clear_audit(Nothing, e)

        n.lock_timestamp = ""
        n.lock_user_id = 0
        n.Save()


        ' when * UN * locking, pass the updated and lock timestamp back to the front end
        c.no_changes_saved_click(locked_timestamp, e)
    End Sub


    ''' <summary>
    ''' Clears the news lock after the request when the posting id is one character long, or splits
    ''' on "_" into exactly two parts with a numeric second part. For example "btn_12" tears down;
    ''' "btn_edit_project_product_add" splits into five parts and "auto" into one, so neither does.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As System.EventArgs) Handles Me.Unload

        Dim teardown_lock As Boolean = False

        'see what the id is of the control that caused the postback
        Dim current_postback_control_id As String = getPostBackControlID()
        If current_postback_control_id.Length = 1 Then teardown_lock = True
        If Not teardown_lock Then
            Dim split_id() As String = current_postback_control_id.Split("_")
            If split_id.Count = 2 Then
                If IsNumeric(split_id(1)) Then
                    teardown_lock = True
                End If
            End If
        End If

        If teardown_lock Then
            Dim n As New news(item_id, False)
            n.lock_timestamp = ""
            n.lock_user_id = 0
            n.Save()
        End If

    End Sub

    Private Function getPostBackControlID() As String

        Try

            ' If the current postback control is not a TextChanged event of any TextBoxes or the SelectedIndexChanged event of any DropDownList,
            ' return the ID of the currently passed control.

            Dim control As Control = Nothing
            ' Controls that post through __doPostBack, such as auto-postback lists, name
            ' themselves in __EVENTTARGET.
            Dim controlName As String = Page.Request.Params("__EVENTTARGET")

            If controlName IsNot Nothing AndAlso controlName <> String.Empty Then
                ' If the post-back was not performed by an ImageButtom page.FindControl(eventTarger)
                ' Otherwise iterate through the post-backed elements of the form until the actual posting control is caught.
                control = Page.FindControl(controlName)

            Else
                Dim controlStartingWithIdName As String = String.Empty
                Dim ctl As Control = Nothing

                ' Submit and image buttons instead appear among the form keys; the first key that
                ' resolves to a Button or ImageButton is taken.
                For Each item As String In Page.Request.Form

                    '' If the post-backed control is of type ImageButton, Page.Request.Form returns its ID 
                    '' with the string ".x" at its end, such as "imgbtn_myImageButton.x".
                    '' In order for page.FindControl to find the control that initiated the post-back, 
                    '' we must remove the ".x" from it. IF ".y" is used when using an input button, must remove that part too

                    If item.EndsWith(".x") OrElse item.EndsWith(".y") Then
                        ' Example: "btn_go.x" becomes "btn_go".
                        controlStartingWithIdName = item.Substring(0, item.Length - 2)
                        ctl = Page.FindControl(controlStartingWithIdName)
                    Else
                        ctl = Page.FindControl(item)
                    End If

                    If TypeOf ctl Is Button OrElse TypeOf ctl Is ImageButton Then
                        control = ctl
                        Exit For
                    End If
                Next

            End If

            ' If no control was found, control is Nothing and this line throws, which the Catch
            ' turns into "auto".
            Return control.ID

        Catch ex As Exception

            Return "auto"

        End Try

    End Function

End Class
