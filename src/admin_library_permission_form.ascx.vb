Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class admin_library_permission_form
    Inherits System.Web.UI.UserControl

    Public Property form_error As Boolean
    Public _item_id As Integer
    Private _retailer_id As String
    Public _locked_timestamp As String
    Public _save_mode As Integer
    Public current_library_permission As library_permission
    Public current_postback_control_id As String


    Public Property item_id() As Integer
        Get
            Return _item_id
        End Get
        Set(value As Integer)
            _item_id = value
        End Set
    End Property

    Public Property retailer_id() As String
        Get
            Return _retailer_id
        End Get
        Set(value As String)
            _retailer_id = value
        End Set
    End Property

    Public Property locked_timestamp() As String
        Get
            Return _locked_timestamp
        End Get
        Set(value As String)
            _locked_timestamp = value
        End Set
    End Property

    Public Property save_mode() As Integer
        Get
            Return _save_mode
        End Get
        Set(value As Integer)
            _save_mode = value
        End Set
    End Property

    ''' <summary>
    ''' Save mode is set to 1 on every load, including postbacks.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '--store the screen (i.e. this form) save mode.   Once an associate has opened the library permission form -items may be added and removed and (linking type table item or basic type hybrid).  Because of this, we know everything has been added / associated with the parent directly - there is no need to *save*.  But with previously existing (on the summary screen), the parent is saved through the item editor control.  This is then how we test where save really pertains.
        _save_mode = 1

        '--need to check to see if the generic user exists.  If not, the message is displayed telling the associate to create it.   If it does, then everything is fine.
        Me.set_generate_auto_login_content()

        '--populate the list of collections from which associates may add permission data.
        Me.populate_collection_list()

        '--set the previously recorded locking timestamp held in the native variable of this class to the locking timestamp hiddenfield used to hold the variable on the UI side.
        If Not IsDate(hf_native_lock_timestamp.Value) Then
            hf_native_lock_timestamp.Value = locked_timestamp
        End If

        '--may see existing library permissions for the current retailer.
        populate_existing_library_permissions()

    End Sub

    Sub set_generate_auto_login_content()
        '--set the interfaces so that the generic user exists / create new message is shown as required.
        Me.ph_generic_user_exists.Visible = False
        Me.ph_generic_user_missing.Visible = False
        Dim user_base_collection As New user_base_collection
        ' item_id is used as the retailer key throughout this control. The retailer_id property is
        ' not read.
        user_base_collection.get_generic_users_by_retailer_id(Me.item_id)
        If user_base_collection.Count = 0 Then
            Me.ph_generic_user_missing.Visible = True
        Else
            Me.ph_generic_user_exists.Visible = True
        End If
    End Sub

    Sub populate_collection_list()
        '--clear the list boxes.
        lst_collections.Items.Clear()

        '--need to set the local variable here as data binding propogates the UI value and not the class property value.
        Dim _retailer_id As Integer = Me.item_id

        '--repopulate the collection list (as normal).
        Dim coll_collection As New coll_collection
        coll_collection.get_available_library_permission_collections_by_retailer(_retailer_id)

        '--populate the form based on the collection object.

        '--make sure there is a 'Please choose' listitem in the list - if not insert it.
        Dim default_listitem As New ListItem
        default_listitem.Value = "0"
        default_listitem.Text = "Please choose …"
        ' After Clear the list is empty, so the default item is always inserted at index 0.
        If lst_collections.Items.IndexOf(default_listitem) = -1 Then
            lst_collections.Items.Insert(0, default_listitem)
        End If

        '--loop through all collections in our newly populated object.
        For Each item_collection As coll In coll_collection

            '--define new listitem object for each collection in the collection.
            Dim item_listitem As New ListItem

            '--define a new listitem based on this item's collection object.
            item_listitem.Value = item_collection.ID
            item_listitem.Text = item_collection.collection_name

            '--if the listitem does not exist add it to the list.
            If Me.lst_collections.Items.IndexOf(item_listitem) = -1 Then
                ' ListItem equality compares both Value and Text, so a repeated ID and name pair
                ' is added only once.
                Me.lst_collections.Items.Add(item_listitem)
            End If

        Next

        '--set the selected item - there should always be at least a please choose (because of the dynamic population, we can now do it on a zero index, rather than the value.
        lst_collections.Items.Item(0).Selected = True

    End Sub

    Sub populate_existing_library_permissions()
        Dim library_permission_collection As New library_permission_collection
        library_permission_collection.get_library_permissions_by_retailer_id(item_id, 0, 0)
        rpt_library_permissions.DataSource = library_permission_collection
        rpt_library_permissions.DataBind()
    End Sub

    Private Sub rpt_library_permissions_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_library_permissions.ItemDataBound

        ' When the data source is empty, item rows are skipped and only the footer's empty label
        ' is made visible.
        If CType(Me.rpt_library_permissions.DataSource, IEnumerable).Cast(Of Object)().Count = 0 Then
            If (e.Item.ItemType = ListItemType.Footer) Then
                CType(e.Item.FindControl("lbl_library_permissions_empty"), Label).Visible = True
            End If
        ElseIf (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.AlternatingItem) Then
            Dim li_current_library_permission As library_permission = CType(e.Item.DataItem, library_permission)

            '--may want to store a value to the button (so the command_args) equals the library_permission ID.
            CType(e.Item.FindControl("lbl_collection_name"), Label).Text = li_current_library_permission.collection_name
            ' The permission ID carried in CommandArgument is read back as an Integer by the
            ' delete handler.
            CType(e.Item.FindControl("btn_delete_library_permission"), Button).CommandArgument = li_current_library_permission.ID

        End If

    End Sub

    Private Sub btn_create_generic_user_Click(sender As Object, e As EventArgs) Handles btn_create_generic_user.Click

        '--the generic user does not exist.   Create it automatically, display the table and hide the more detailed warning.
        Dim user_base_collection As New user_base_collection
        user_base_collection.get_generic_users_by_retailer_id(Me.item_id)
        ' The count is checked again at click time, so a repeated click or a second session does
        ' not create a second generic user for the retailer.
        If user_base_collection.Count = 0 Then
            Dim current_retailer As New retailer(Me.item_id, False)
            Dim new_guid As String = Guid.NewGuid.ToString
            Dim new_user As New user_base With {.active = 1, .first_name = String.Format("{0} {1}", current_retailer.account_number, current_retailer.screen_name), .surname = "Auto log-in account", .email = "-", .user_type = user_base.user_types.generic_user, .retailer_id = current_retailer.ID, .generic_user = 1, .reset_token = String.Empty, .reset_request_timestamp = String.Empty}
            Dim security_tools As New security_tools
            Dim new_password_salt As String = security_tools.GenerateRandomSalt
            Dim hash As String = security_tools.get_hash(new_password_salt & new_guid) '--password is the *salt + a new guid*, so it can't be guessed from the account number.
            new_user.salt = new_password_salt
            new_user.password = hash
            new_user.reset_token = ""
            new_user.reset_request_timestamp = ""
            new_user.lock_timestamp = ""
            new_user.lock_user_id = 0
            new_user.Save()
        End If
        ' The placeholders are switched whether or not a user was created here.
        ph_generic_user_missing.Visible = False
        ph_generic_user_exists.Visible = True

    End Sub

    Private Sub btn_edit_library_permission_close_Click(sender As Object, e As EventArgs) Handles btn_edit_library_permission_close.Click

        '--just kind of make sure we are still working with the particular item / branch container.
        Dim _retailer_id As String = Me.item_id

        '--the events controller is used to create a single point to record all the events (audits etc.).
        Dim events_controller As New events_controller
        events_controller.clear_audit(Nothing, e)

        '--get the retailer object.
        Dim current_retailer As New retailer(Me.item_id, False)

        '--unlock the item (until we can think of a better way!).
        current_retailer.lock_timestamp = ""
        ' Clearing the timestamp and user ID releases the retailer lock before Save writes it.
        current_retailer.lock_user_id = 0

        '--finally save the object.   Sometimes it can be locked / unlocked or an audit field populated in the save:  but it does not appear here.
        current_retailer.Save()

        '--provide feedback to the user and reset the interfaces.
        events_controller.no_changes_saved_click(_retailer_id, e)

    End Sub

    Private Sub btn_edit_library_permission_add_Click(sender As Object, e As EventArgs) Handles btn_edit_library_permission_add.Click

        '--start by resetting the form_error variable each time we save.
        Me.form_error = False

        '--should be server side validation.   For example, if the listbox is rendered back disabled - its Selected item is not returned in the vanilla code - we know the validation has failed in this case.
        If Not Page.IsValid Then
            Me.form_error = True
        End If

        '--define our object.
        Dim current_library_permission As New library_permission(0, True)

        '--the events controller is used to create a single point to record all the events (audits etc.).
        Dim events_controller As New events_controller
        ' prepare_audit runs even when the page is invalid, but action_audit and clear_audit run
        ' only in the success branch.
        events_controller.prepare_audit(Nothing, e)

        '--call the fields that need to be associated with the object.
        If Not Me.form_error Then

            '--set default table settings and associate with the object.
            current_library_permission.active = 1
            current_library_permission.retailer_id = Me.item_id
            ' The selected value must be numeric, otherwise this conversion throws. The default
            ' item supplies "0".
            current_library_permission.collection_id = CType(lst_collections.SelectedValue, Integer)
            current_library_permission.lock_timestamp = ""
            current_library_permission.lock_user_id = 0

            '--now save the object - each time we save - get the primary key too.   If this is blank (as it is to begin with), a new library permission record will be created and the id returned from the insert operation.
            current_library_permission.ID = current_library_permission.Save()

            '--deal with the audit.   The audit functionality uses the 'audit_dataset' tag.   If this is populated (you will need to do this yourself as you populate the object's fields the audit_datset is usually safely ignore - as with the deletion below.
            current_library_permission.refresh_audit_dataset()
            events_controller.action_audit(current_library_permission.audit_dataset, e)

            events_controller.clear_audit(Nothing, e)

            '--repopulate data related content.  The added collection is removed from the available list and shown in the existing permissions.
            Me.populate_collection_list()
            Me.populate_existing_library_permissions()

        End If

        If Me.form_error Then
            '--the form needs to be redisplayed - until we are sure that the areas control function is working then we show the full form - even if we have to reload it!
            Dim JavaScriptString As New System.Text.StringBuilder
            JavaScriptString.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
            ' Registering through ScriptManager against the panel makes the script run after a
            ' partial UpdatePanel postback. The final True wraps it in script tags.
            ScriptManager.RegisterStartupScript(pnl_library_permission_edit, pnl_library_permission_edit.GetType(), "show_error", JavaScriptString.ToString(), True)
        End If

    End Sub
    ''' <summary>
    ''' This handler is Protected and has no Handles clause, so it can be bound from the repeater's
    ''' delete button.
    ''' </summary>
    Protected Sub btn_delete_library_permission_Click(sender As Object, e As EventArgs)

        '--when deleting a library permission, pass the command argument from the button (which holds the library permission id) into a new library permission object.
        Dim be_closing_cast As Button = CType(sender, Button)

        '--create new current_library_permission object.
        Dim current_library_permission As New library_permission(CType(be_closing_cast.CommandArgument, Integer), True)

        '--the events controller is used to create a single point to record all the events (audits etc.).
        Dim events_controller As New events_controller

        '--carry out delete operation.   Deleting should prepare the audit (the library permission is joined in the audit), the actual delete procedure is called and an action audit is generated (related to the deleted library permission).
        events_controller.prepare_audit(current_library_permission.audit_dataset, e)

        current_library_permission.delete()

        ' action_audit and clear_audit must follow the delete in this order so the prepared audit
        ' is recorded and then reset.
        events_controller.action_audit(Nothing, e)
        events_controller.clear_audit(Nothing, e)

        '--repopulate data related content.  The deleted item will then be moved from the current list to the available list.   As the collections list is reset, new items will need to be selected by default - this is done in the function below the now = deleted (really de-associated) item will be selected in the left list box.
        Me.populate_collection_list()
        Me.populate_existing_library_permissions()

    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload

        '--decide from the control that caused the postback whether the item should be unlocked.
        Dim unlock_item As Boolean = False
        Dim postback_control_id As String = getPostBackControlID()
        ' Page_Unload runs on every request, including the first GET. With nothing posted,
        ' getPostBackControlID returns "auto", which is neither one character long nor two parts,
        ' so the retailer stays locked.
        If postback_control_id.Length = 1 Then
            unlock_item = True
        End If

        If Not unlock_item Then
            ' Only an ID of exactly two underscore-separated parts with a numeric second part
            ' unlocks, e.g. "x_12". Named IDs such as "btn_edit_library_permission_close" split
            ' into five parts and never unlock here; that button unlocks in its own click handler.
            Dim id_parts() As String = postback_control_id.Split("_"c)
            If id_parts.Count = 2 AndAlso IsNumeric(id_parts(1)) Then
                unlock_item = True
            End If
        End If

        '--unlock the retailer and save it.
        If unlock_item Then
            Dim current_retailer As New retailer(Me.item_id, False)
            current_retailer.lock_timestamp = ""
            current_retailer.lock_user_id = 0
            current_retailer.Save()
        End If

    End Sub
    Private Function getPostBackControlID() As String
        Try
            'html controls post values through its name attribute
            'asp controls post values via the name attribute of an
            'hidden field called __EVENTTARGET
            Dim control As Control = Nothing
            Dim controlName As String = Page.Request.Params("__EVENTTARGET")
            'if generated by ASP control EVENTTARGET is not empty
            If controlName IsNot Nothing AndAlso controlName <> String.Empty Then
                control = Page.FindControl(controlName) 'and that is it
            Else
                'if generated by html control, loop through the Form variables
                'and return the variable that is also a control
                Dim ctrStr As String = String.Empty
                Dim c As Control = Nothing
                For Each ctl As [String] In Page.Request.Form
                    'html button with an image should end in .x of .y
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ' Image inputs post their click coordinates as "name.x" and "name.y", so
                        ' two characters are removed, e.g. "img_go.x" becomes "img_go".
                        ctrStr = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If
                    ' The first Button or ImageButton met in form order is taken; other posted
                    ' fields are ignored.
                    If TypeOf c Is Button OrElse TypeOf c Is ImageButton Then
                        control = c
                        Exit For
                    End If
                Next
            End If
            ' If no control was found, control is Nothing and this line throws. The Catch then
            ' returns "auto", as it does for any other failure.
            Return control.ID
        Catch ex As Exception
            Return "auto"
        End Try

    End Function

End Class
