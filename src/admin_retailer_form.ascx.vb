' Edits one retailer record in an admin form: Page_Init fills the controls from the stored
' retailer, and the buttons add or close, revert, delete with related records, or email the
' retailer a request to confirm its details. Saving runs in two stages. First the click, or
' Page_Unload on a tab change or timeout, checks the edit lock and the input and hands an audit
' dataset to events_controller. Then external_save_controller_response_event, subscribed to the
' Shared save_controller_response_event in Page_Init and removed in Page_Unload, writes the
' record, looks up coordinates, updates related users and permissions and navigates.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' The host sets item_id, save_mode, locked_timestamp and, if it wishes, user_type before Init,
''' because Page_Init reads them at once to fill the form and to set up the buttons.
''' </summary>
Public Class admin_retailer_form
    Inherits System.Web.UI.UserControl

    Protected WithEvents updatePanel_collection_edit As Global.System.Web.UI.UpdatePanel
    Protected WithEvents pnl_retailer_edit As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Holds the lock time this page believes it owns, written as yyyy-MM-dd HH:mm:ss after each
    ''' renewal. In edit mode it is compared to the second with the stored lock_timestamp before any
    ''' save is allowed.
    ''' </summary>
    Protected WithEvents hf_native_lock_timestamp As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents lbl_update_request_status As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btn_launch_email_update_send As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lbl_last_update_type As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cb_edit_retailer_active As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents tb_edit_retailer_name As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents val_retailer_name As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents custom_val_retailer_name As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents tb_edit_retailer_trading_name As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_account_number As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents val_account_number As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents tb_edit_retailer_address_1 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_address_2 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_address_3 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_address_4 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_postcode As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Marked invalid by the save click when the remote postcode check fails, together with a
    ''' CustomValidator added to Page.Validators that carries the message text.
    ''' </summary>
    Protected WithEvents custom_val_postcode As Global.System.Web.UI.WebControls.CustomValidator
    ''' <summary>
    ''' The item text is what gets stored as the retailer's country, and value "0" means no country.
    ''' The part of the value before the first underscore is the country code used by the postcode
    ''' check and the coordinate lookups.
    ''' </summary>
    Protected WithEvents lst_edit_retailer_country As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents tb_edit_retailer_longitude As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_latitude As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_location As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_location_city As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_web_address As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_email As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents val_regex_email As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents tb_edit_retailer_telephone As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_description As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_hours_Mon As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_hours_Tue As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_hours_Wed As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_hours_Thur As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_hours_Fri As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_hours_Sat As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tb_edit_retailer_hours_Sun As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The first item is a placeholder with value "0", which the save paths turn into an empty
    ''' image_filename.
    ''' </summary>
    Protected WithEvents lst_image_filename As Global.System.Web.UI.WebControls.ListBox
    ''' <summary>
    ''' Each SelectedValue here is stored in one of the retailer's integer status fields. A change
    ''' in sydavia_retailer, km_retailer or oblavik_retailer also rebuilds library permissions and
    ''' may set or clear prospective_date.
    ''' </summary>
    Protected WithEvents lst_edit_retailer_sydavia_premium As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents lst_edit_fifty_percent_displays As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents lst_edit_retailer_sydavia_retailer As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents lst_edit_retailer_km_retailer As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents lst_edit_retailer_oblavik_retailer As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents btn_edit_retailer_save As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btn_edit_retailer_revert As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btn_cancel_add As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btn_edit_retailer_delete As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Shown only after btn_edit_retailer_delete_Click finds the record; nothing is deleted until
    ''' btn_confirm_delete is clicked.
    ''' </summary>
    Protected WithEvents pnl_confirm_delete_retailer As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lit_confirm_delete_retailer_name As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents btn_confirm_delete As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btn_cancel_delete As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Popup for the update-details email. btn_launch_email_update_send_Click opens it with the
    ''' recipient filled from the stored email, and it is hidden again after a send or a cancel.
    ''' </summary>
    Protected WithEvents pnl_send_update_email_popup As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents tb_update_details_email_recipient As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents val_email As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents regex_email As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents btn_update_details_email_send As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btn_update_details_email_cancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents pnl_form_feedback As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents validation_summary_popup As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents validation_summary_popup_update_email_sender As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents lb_form_feedback_continue As Global.System.Web.UI.WebControls.LinkButton

    ''' <summary>
    ''' Set by the save click and by Page_Unload when their checks fail. While it is True, the click
    ''' shows the error popup and Page_Unload writes only the lock.
    ''' </summary>
    Private _form_error As Boolean
    ''' <summary>
    ''' Key of the retailer being edited. Every handler reloads the record by this value rather than
    ''' keeping a copy across postbacks.
    ''' </summary>
    Public _item_id As Integer
    ''' <summary>
    ''' Lock time supplied by the host. It is copied into hf_native_lock_timestamp only while that
    ''' field does not already hold a date.
    ''' </summary>
    Public _locked_timestamp As String
    ''' <summary>
    ''' Nothing until the host sets it, in which case Page_Init fills it from the user of the
    ''' current session. In edit mode only user_types.super_user gets the delete button.
    ''' </summary>
    Public _user_type As Nullable(Of Integer)
    ''' <summary>
    ''' 1 puts the form in add mode (Add and Cancel buttons, no delete) and 2 in edit mode (Close
    ''' button, lock check before saving). Other values leave the buttons as in the markup and skip
    ''' the lock check, as add mode does.
    ''' </summary>
    Public _save_mode As Integer

    Public Property form_error() As Boolean
        Get
            Return Me._form_error
        End Get
        Set(ByVal value As Boolean)
            Me._form_error = value
        End Set
    End Property

    Public Property user_type() As Nullable(Of Integer)
        Get
            Return Me._user_type
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me._user_type = value
        End Set
    End Property

    Public Property item_id As Integer
        Get
            Return Me._item_id
        End Get
        Set(value As Integer)
            Me._item_id = value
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
            Return Me._save_mode
        End Get
        Set(value As Integer)
            Me._save_mode = value
        End Set
    End Property

    ''' <summary>
    ''' The handler is added here and removed in Page_Unload, so the Shared event only reaches
    ''' controls of requests still running. The form is reset and refilled from the stored record on
    ''' every request, postbacks included. ASP.NET loads posted values after Init, so a user's edits
    ''' still replace what is set here.
    ''' </summary>
    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        'set up event handling
        AddHandler events_controller.save_controller_response_event, AddressOf Me.external_save_controller_response_event

        'set up literals and buttons
        cb_edit_retailer_active.Checked = False
        ' Defaults used when no record loads: empty texts, each status list on its second item
        ' (index 1) and the country list on its first.
        tb_edit_retailer_account_number.Text = String.Empty
        tb_edit_retailer_name.Text = String.Empty
        tb_edit_retailer_trading_name.Text = String.Empty
        tb_edit_retailer_address_1.Text = String.Empty
        tb_edit_retailer_address_2.Text = String.Empty
        tb_edit_retailer_address_3.Text = String.Empty
        tb_edit_retailer_address_4.Text = String.Empty
        lst_edit_retailer_sydavia_premium.ClearSelection()
        lst_edit_retailer_sydavia_premium.SelectedIndex = 1
        lst_edit_fifty_percent_displays.ClearSelection()
        lst_edit_fifty_percent_displays.SelectedIndex = 1
        lst_edit_retailer_sydavia_retailer.ClearSelection()
        lst_edit_retailer_sydavia_retailer.SelectedIndex = 1
        lst_edit_retailer_km_retailer.ClearSelection()
        lst_edit_retailer_km_retailer.SelectedIndex = 1
        lst_edit_retailer_oblavik_retailer.ClearSelection()
        lst_edit_retailer_oblavik_retailer.SelectedIndex = 1
        lst_edit_retailer_country.SelectedIndex = 0
        tb_edit_retailer_description.Text = String.Empty
        tb_edit_retailer_web_address.Text = String.Empty
        tb_edit_retailer_email.Text = String.Empty
        tb_edit_retailer_hours_Mon.Text = String.Empty
        tb_edit_retailer_hours_Tue.Text = String.Empty
        tb_edit_retailer_hours_Wed.Text = String.Empty
        tb_edit_retailer_hours_Thur.Text = String.Empty
        tb_edit_retailer_hours_Fri.Text = String.Empty
        tb_edit_retailer_hours_Sat.Text = String.Empty
        tb_edit_retailer_hours_Sun.Text = String.Empty
        tb_edit_retailer_postcode.Text = String.Empty
        tb_edit_retailer_telephone.Text = String.Empty
        tb_edit_retailer_longitude.Text = String.Empty
        tb_edit_retailer_latitude.Text = String.Empty
        tb_edit_retailer_location.Text = String.Empty
        tb_edit_retailer_location_city.Text = String.Empty


        ' With no user type from the host, the signed-in user is loaded through the session entry
        ' whose key is kept in Application("user_session_id"). setup_buttons uses the result to
        ' decide on the delete button.
        If IsNothing(Me.user_type) Then
            Dim obj_user_base As user_base = New user_base(Session(Context.Application("user_session_id")), False)
            Me.user_type = obj_user_base.user_type
        End If

        If IsNumeric(item_id) Then
            Dim obj_retailer As retailer = New retailer(item_id, True)
            ' A load that yields ID 0 counts as no record. The form keeps its defaults, the
            ' buttons are not set up and the containing panel is hidden.
            If obj_retailer.ID <> 0 Then

                'set up checkbox
                cb_edit_retailer_active.Checked = CType(Convert.ToInt16(obj_retailer.active), Boolean)

                'populate textboxes
                tb_edit_retailer_name.Text = obj_retailer.name
                tb_edit_retailer_trading_name.Text = obj_retailer.trading_name
                tb_edit_retailer_account_number.Text = obj_retailer.account_number
                tb_edit_retailer_address_1.Text = obj_retailer.address_1
                tb_edit_retailer_address_2.Text = obj_retailer.address_2
                tb_edit_retailer_address_3.Text = obj_retailer.address_3
                tb_edit_retailer_address_4.Text = obj_retailer.address_4
                ' Country is matched by list text, the same text the save paths store. A stored
                ' country that is missing from the list falls back to the first item.
                Me.set_retailer_country_list_option(obj_retailer.country)
                tb_edit_retailer_description.Text = obj_retailer.description
                tb_edit_retailer_web_address.Text = obj_retailer.web_address
                tb_edit_retailer_email.Text = obj_retailer.email
                tb_edit_retailer_hours_Mon.Text = obj_retailer.opening_hours_Mon
                tb_edit_retailer_hours_Tue.Text = obj_retailer.opening_hours_Tue
                tb_edit_retailer_hours_Wed.Text = obj_retailer.opening_hours_Wed
                tb_edit_retailer_hours_Thur.Text = obj_retailer.opening_hours_Thur
                tb_edit_retailer_hours_Fri.Text = obj_retailer.opening_hours_Fri
                tb_edit_retailer_hours_Sat.Text = obj_retailer.opening_hours_Sat
                tb_edit_retailer_hours_Sun.Text = obj_retailer.opening_hours_Sun
                tb_edit_retailer_postcode.Text = obj_retailer.postcode
                tb_edit_retailer_telephone.Text = obj_retailer.telephone
                ' longitude and latitude are nullable. A missing value leaves the textbox empty
                ' from the reset above.
                If Not IsNothing(obj_retailer.longitude) Then
                    tb_edit_retailer_longitude.Text = obj_retailer.longitude.Value
                End If
                If Not IsNothing(obj_retailer.latitude) Then
                    tb_edit_retailer_latitude.Text = obj_retailer.latitude.Value
                End If
                tb_edit_retailer_location.Text = obj_retailer.location
                tb_edit_retailer_location_city.Text = obj_retailer.location_city

                'set selected option of retailer status block rule checkbox lists
                lst_edit_retailer_sydavia_premium.SelectedValue = obj_retailer.sydavia_premium
                ' Each stored status must equal an item value in its list, because setting
                ' SelectedValue to a value the list lacks raises an exception.
                lst_edit_fifty_percent_displays.SelectedValue = obj_retailer.fifty_percent_displays
                lst_edit_retailer_sydavia_retailer.SelectedValue = obj_retailer.sydavia_retailer
                lst_edit_retailer_km_retailer.SelectedValue = obj_retailer.km_retailer
                lst_edit_retailer_oblavik_retailer.SelectedValue = obj_retailer.oblavik_retailer

                'populate retailer image list
                Me.populate_retailer_image_list(obj_retailer.image_filename)

                'now check to see if we need to show or hide the timeout countdown timer
                If Not IsDate(hf_native_lock_timestamp.Value) Then
                    ' Only a field that does not yet hold a date takes the host's
                    ' locked_timestamp. A lock time the field already carries is left in place.
                    hf_native_lock_timestamp.Value = locked_timestamp
                End If

                ' In edit mode, prepare_save_controller receives the audit dataset of the record
                ' as loaded. A later save hands over the edited dataset through
                ' action_save_controller.
                If save_mode = 2 Then
                    Dim obj_events_controller As events_controller = New events_controller()
                    obj_events_controller.prepare_save_controller(obj_retailer.audit_dataset, e)
                End If

                ' Buttons and update-status labels are set up only when the record exists.
                setup_buttons()
                setup_email_update_status()
            Else
                ' The panel the parent finds under its own ID is hidden, so none of the empty form
                ' is shown.
                Dim basket As Panel = CType(Me.Parent.FindControl(Me.Parent.ID), Panel)
                basket.Visible = False
            End If


        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the image list on each call. It starts with a "Please choose …" item of value "0",
    ''' then adds one item per file in the folder, named by the bare file name, and selects the item
    ''' equal to current_retailer_image. An empty or unknown current name selects nothing, and the
    ''' save paths then store an empty image_filename either way.
    ''' </summary>
    Sub populate_retailer_image_list(ByVal current_retailer_image As String)

        lst_image_filename.Items.Clear()
        Dim li_empty As New ListItem
        li_empty.Value = "0"
        li_empty.Text = "Please choose …"
        ' ListItem equality compares both Value and Text, so IndexOf finds an item only when both
        ' match, and such an item is not added again.
        If lst_image_filename.Items.IndexOf(li_empty) = -1 Then
            lst_image_filename.Items.Insert(0, li_empty)
        End If

        ' The folder is mapped from the application root. Every file in it becomes an item
        ' whatever its type, and a missing folder leaves only the placeholder.
        Dim retailer_images_dir As New System.IO.DirectoryInfo(Server.MapPath("~/images/retailer_images"))
        If retailer_images_dir.Exists Then

            For Each retailer_image As System.IO.FileInfo In retailer_images_dir.GetFiles()

                'add to list
                Dim str_retailer_image As String = retailer_image.Name.ToString

                Dim li As New ListItem
                li.Value = retailer_image.Name.ToString
                li.Text = str_retailer_image

                ' The comparison is on the bare file name without any folder, so the stored
                ' image_filename must hold just the name for it to be preselected.
                If current_retailer_image = str_retailer_image Then
                    li.Selected = True
                Else
                    li.Selected = False
                End If
                If lst_image_filename.Items.IndexOf(li) = -1 Then
                    lst_image_filename.Items.Add(li)
                End If

            Next

        End If
    End Sub

    ''' <summary>
    ''' Clears any selection, then selects the first item whose display text equals the stored
    ''' country name. When no item matches, index 0 is selected instead, so exactly one item ends up
    ''' selected.
    ''' </summary>
    Sub set_retailer_country_list_option(ByVal retailer_country_name As Object)
        lst_edit_retailer_country.ClearSelection()
        Dim country_match As Boolean = False
        For Each li As ListItem In lst_edit_retailer_country.Items
            If li.Text = retailer_country_name Then
                li.Selected = True
                country_match = True
                Exit For
            End If
        Next
        If country_match = False Then
            lst_edit_retailer_country.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Sets the buttons from save_mode. Mode 1 shows Cancel, labels the save button Add and hides
    ''' delete. Mode 2 hides Cancel, labels it Close and shows delete only to a super_user. Any
    ''' other mode changes nothing.
    ''' </summary>
    Sub setup_buttons()
        Select Case save_mode
            Case 1
                btn_cancel_add.Visible = True
                btn_edit_retailer_save.Text = "Add"
                btn_edit_retailer_delete.Visible = False
            Case 2
                btn_cancel_add.Visible = False
                btn_edit_retailer_save.Text = "Close"
                ' user_type is Nullable, so Nothing is tested first and also means no delete
                ' button.
                If Not IsNothing(user_type) Then
                    If user_type = user_base.user_types.super_user Then
                        btn_edit_retailer_delete.Visible = True
                    Else
                        btn_edit_retailer_delete.Visible = False
                    End If
                Else
                    btn_edit_retailer_delete.Visible = False
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Fills the two status labels from a freshly loaded record. Each label keeps an en dash unless
    ''' its timestamp parses as a date; then it shows the status text, an en dash, and the short
    ''' time and short date. Example: awaiting_ret_response shows "Update email sent", a dash, then
    ''' time and date. Label Text is rendered as HTML, so "&amp;ndash;" appears as a dash.
    ''' </summary>
    Sub setup_email_update_status()
        lbl_update_request_status.Text = "&ndash;"
        lbl_last_update_type.Text = "&ndash;"
        Dim obj_retailer As retailer = New retailer(item_id, False)

        If IsDate(obj_retailer.update_details_timestamp) Then
            Dim str_update_status As String = String.Empty
            ' A status outside these five cases leaves the text empty, so the label begins with
            ' the dash.
            Select Case obj_retailer.update_details_status
                Case retailer.update_details_statuses.awaiting_ret_response
                    str_update_status = "Update email sent"
                Case retailer.update_details_statuses.ret_response_no_update
                    str_update_status = "No updates required"
                Case retailer.update_details_statuses.ret_suggested_updates_awaiting_acceptance
                    str_update_status = "Retailers updates received"
                Case retailer.update_details_statuses.ret_suggested_updates_accepted
                    str_update_status = "Retailers updates accepted"
                Case retailer.update_details_statuses.ret_suggested_updates_declined
                    str_update_status = "Retailers updates declined"
            End Select
            lbl_update_request_status.Text = String.Format("{0} &ndash; {1} {2} ", str_update_status, CType(obj_retailer.update_details_timestamp, Date).ToShortTimeString, CType(obj_retailer.update_details_timestamp, Date).ToShortDateString)
        End If

        ' Same pattern for the last update: Admin or Retailer, or an empty type for any other
        ' value, followed by the short time and date.
        If IsDate(obj_retailer.last_update_timestamp) Then
            Dim str_update_type As String = String.Empty
            Select Case obj_retailer.last_update_type
                Case retailer.last_update_types.Admin
                    str_update_type = "Admin"
                Case retailer.last_update_types.Retailer
                    str_update_type = "Retailer"
            End Select
            lbl_last_update_type.Text = String.Format("{0} &ndash; {1} {2} ", str_update_type, CType(obj_retailer.last_update_timestamp, Date).ToShortTimeString, CType(obj_retailer.last_update_timestamp, Date).ToShortDateString)
        End If

    End Sub

    ''' <summary>
    ''' Passes the retailer key as text to add_cancel_click. What happens to the record from there
    ''' is up to the events controller.
    ''' </summary>
    Private Sub btn_cancel_add_Click(sender As Object, e As EventArgs) Handles btn_cancel_add.Click
        Dim obj_events_controller As events_controller = New events_controller()
        Dim str_item_id As String = item_id.ToString
        obj_events_controller.add_cancel_click(str_item_id, e)
    End Sub

    ''' <summary>
    ''' Reloads the stored retailer into the form and discards unsaved edits. Unlike Page_Init, it
    ''' clears each list before setting SelectedValue and blanks the coordinate boxes when the
    ''' stored values are Nothing. On a postback these controls hold posted values, which would
    ''' otherwise survive the revert.
    ''' </summary>
    Private Sub btn_edit_retailer_revert_Click(sender As Object, e As EventArgs) Handles btn_edit_retailer_revert.Click
        Dim obj_retailer As retailer = New retailer(item_id, True)
        If obj_retailer.ID <> 0 Then

            'set up retailer active checkbox
            cb_edit_retailer_active.Checked = CType(Convert.ToInt16(obj_retailer.active), Boolean)

            tb_edit_retailer_name.Text = obj_retailer.name
            tb_edit_retailer_trading_name.Text = obj_retailer.trading_name
            tb_edit_retailer_account_number.Text = obj_retailer.account_number
            tb_edit_retailer_address_1.Text = obj_retailer.address_1
            tb_edit_retailer_address_2.Text = obj_retailer.address_2
            tb_edit_retailer_address_3.Text = obj_retailer.address_3
            tb_edit_retailer_address_4.Text = obj_retailer.address_4
            set_retailer_country_list_option(obj_retailer.country)
            tb_edit_retailer_description.Text = obj_retailer.description
            tb_edit_retailer_web_address.Text = obj_retailer.web_address
            tb_edit_retailer_email.Text = obj_retailer.email
            tb_edit_retailer_hours_Mon.Text = obj_retailer.opening_hours_Mon
            tb_edit_retailer_hours_Tue.Text = obj_retailer.opening_hours_Tue
            tb_edit_retailer_hours_Wed.Text = obj_retailer.opening_hours_Wed
            tb_edit_retailer_hours_Thur.Text = obj_retailer.opening_hours_Thur
            tb_edit_retailer_hours_Fri.Text = obj_retailer.opening_hours_Fri
            tb_edit_retailer_hours_Sat.Text = obj_retailer.opening_hours_Sat
            tb_edit_retailer_hours_Sun.Text = obj_retailer.opening_hours_Sun
            tb_edit_retailer_postcode.Text = obj_retailer.postcode
            tb_edit_retailer_telephone.Text = obj_retailer.telephone

            'set selected option of retailer status block rule checkbox lists
            lst_edit_retailer_sydavia_premium.ClearSelection()
            lst_edit_retailer_sydavia_premium.SelectedValue = obj_retailer.sydavia_premium
            lst_edit_fifty_percent_displays.ClearSelection()
            lst_edit_fifty_percent_displays.SelectedValue = obj_retailer.fifty_percent_displays
            lst_edit_retailer_sydavia_retailer.ClearSelection()
            lst_edit_retailer_sydavia_retailer.SelectedValue = obj_retailer.sydavia_retailer
            lst_edit_retailer_km_retailer.ClearSelection()
            lst_edit_retailer_km_retailer.SelectedValue = obj_retailer.km_retailer
            lst_edit_retailer_oblavik_retailer.ClearSelection()
            lst_edit_retailer_oblavik_retailer.SelectedValue = obj_retailer.oblavik_retailer

            If Not IsNothing(obj_retailer.longitude) Then
                tb_edit_retailer_longitude.Text = obj_retailer.longitude.Value
            Else
                tb_edit_retailer_longitude.Text = String.Empty
            End If
            If Not IsNothing(obj_retailer.latitude) Then
                tb_edit_retailer_latitude.Text = obj_retailer.latitude.Value
            Else
                tb_edit_retailer_latitude.Text = String.Empty
            End If
            tb_edit_retailer_location.Text = obj_retailer.location
            tb_edit_retailer_location_city.Text = obj_retailer.location_city


            'now check to see if we need to show or hide the timeout countdown timer
            If Not IsDate(hf_native_lock_timestamp.Value) Then
                hf_native_lock_timestamp.Value = locked_timestamp
            End If

            Me.populate_retailer_image_list(obj_retailer.image_filename)

            ' As in Page_Init, the reverted record's audit dataset goes to prepare_save_controller
            ' in edit mode.
            If save_mode = 2 Then
                Dim obj_events_controller As events_controller = New events_controller()
                obj_events_controller.prepare_save_controller(obj_retailer.audit_dataset, e)
            End If

            ' setup_buttons is not called here, so the buttons keep the state Page_Init gave them.
            setup_email_update_status()

        Else
            Dim basket As Panel = CType(Me.Parent.FindControl(Me.Parent.ID), Panel)
            basket.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Handles Add or Close in five steps: check the lock, validate, copy the form into a freshly
    ''' loaded record, and hand its audit dataset to the events controller with save_silent_mode 0.
    ''' Apart from renewing the lock, nothing is written here;
    ''' external_save_controller_response_event does the write. A lock failure reports the owner
    ''' through edit_save_denied_click, and a validation failure shows the error popup.
    ''' </summary>
    Private Sub btn_edit_retailer_save_Click(sender As Object, e As EventArgs) Handles btn_edit_retailer_save.Click

        ' Read to get the current lock and the stored postcode and country. The form values go
        ' into a second instance loaded further down.
        Dim obj_retailer_database As retailer = New retailer(item_id, False)

        Dim can_save As Boolean = False
        Dim save_silent_mode As Integer
        Dim guid As String = System.Guid.NewGuid().ToString()

        'check for concurrency
        If save_mode = 2 Then
            ' In edit mode, saving needs both timestamps to parse as dates, to agree to the
            ' second, and the lock to belong to the session's user. Example: if another save from
            ' elsewhere renewed the stored lock, this page's hidden field is behind, DateDiff is
            ' not 0 and can_save stays False.
            If IsDate(obj_retailer_database.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                If DateDiff(DateInterval.Second, CType(obj_retailer_database.lock_timestamp, Date), CType(hf_native_lock_timestamp.Value, Date)) = 0 And obj_retailer_database.lock_user_id = Session(Application("user_session_id")) Then
                    ' The lock is renewed in both the hidden field and the stored record, so they
                    ' match on the next save from this page. It is saved now, before validation,
                    ' so a save that then fails validation still extends the lock.
                    can_save = True
                    Dim current_time As Date = Now
                    hf_native_lock_timestamp.Value = current_time.ToString("yyyy-MM-dd HH:mm:ss")
                    obj_retailer_database.lock_timestamp = current_time.ToString("yyyy-MM-dd HH:mm:ss")
                    obj_retailer_database.Save()
                End If
            End If
        Else
            ' Outside edit mode no lock is checked and saving is allowed.
            can_save = True
        End If

        form_error = False
        'now run server side validation, and set form_error to true if fails, then handle in code just before calling the save controller
        If Not Page.IsValid Then
            ' Page.IsValid reflects the validators that ran for this postback before the click
            ' event.
            form_error = True
        End If

        'now the server side validation for postcode, only it the postcode has actually been changed
        If form_error = False Then
            ' The remote postcode check runs only when all three hold: the postcode or country
            ' differs from the stored record, the postcode is not blank, and the country value's
            ' code before the first underscore is UK. Example: an unchanged postcode with an
            ' unchanged country skips the call entirely.
            If (obj_retailer_database.postcode <> tb_edit_retailer_postcode.Text.Trim Or obj_retailer_database.country <> lst_edit_retailer_country.SelectedItem.Text) And tb_edit_retailer_postcode.Text.Trim.Length <> 0 And lst_edit_retailer_country.SelectedValue.Split("_")(0) = "UK" Then
                ' On failure, a CustomValidator already set invalid is added to Page.Validators in
                ' group form_group. A summary for that group then lists "Postcode is invalid", and
                ' the field's own validator is marked invalid too.
                If Not location_tools.postcodes_io_validate_postcode(tb_edit_retailer_postcode.Text.Trim) Then
                    form_error = True
                    Dim custom_validator As New CustomValidator
                    custom_validator.IsValid = False
                    custom_validator.ErrorMessage = "Postcode is invalid"
                    custom_validator.ValidationGroup = "form_group"
                    Page.Validators.Add(custom_validator)
                    custom_val_postcode.IsValid = False
                End If
            End If
        End If

        'save to database
        Dim obj_retailer_live As retailer = New retailer(item_id, True)

        ' Only obj_retailer_live, filled with the form values, has its audit dataset handed on.
        ' obj_retailer_database above served just for the lock and the comparisons.
        If form_error = False Then
            If can_save Then
                With obj_retailer_live
                    .active = Convert.ToInt32(cb_edit_retailer_active.Checked)
                    .name = tb_edit_retailer_name.Text.Trim
                    .trading_name = tb_edit_retailer_trading_name.Text.Trim
                    .account_number = tb_edit_retailer_account_number.Text.Trim
                    ' Value "0" is the placeholder and is stored as an empty file name; no
                    ' selection gives an empty value and also stores an empty name.
                    If lst_image_filename.SelectedValue <> "0" Then
                        .image_filename = lst_image_filename.SelectedValue.ToString.Trim
                    Else
                        .image_filename = ""
                    End If

                    .address_1 = tb_edit_retailer_address_1.Text.Trim
                    .address_2 = tb_edit_retailer_address_2.Text.Trim
                    .address_3 = tb_edit_retailer_address_3.Text.Trim
                    .address_4 = tb_edit_retailer_address_4.Text.Trim
                    ' Country is saved as the item's display text, which is what
                    ' set_retailer_country_list_option matches on. Value "0" stores an empty
                    ' country.
                    If lst_edit_retailer_country.SelectedItem.Value <> "0" Then
                        .country = lst_edit_retailer_country.SelectedItem.Text
                    Else
                        .country = ""
                    End If
                    .description = tb_edit_retailer_description.Text.Trim
                    .web_address = tb_edit_retailer_web_address.Text.Trim
                    .email = tb_edit_retailer_email.Text.Trim
                    .opening_hours_Mon = tb_edit_retailer_hours_Mon.Text.Trim
                    .opening_hours_Tue = tb_edit_retailer_hours_Tue.Text.Trim
                    .opening_hours_Wed = tb_edit_retailer_hours_Wed.Text.Trim
                    .opening_hours_Thur = tb_edit_retailer_hours_Thur.Text.Trim
                    .opening_hours_Fri = tb_edit_retailer_hours_Fri.Text.Trim
                    .opening_hours_Sat = tb_edit_retailer_hours_Sat.Text.Trim
                    .opening_hours_Sun = tb_edit_retailer_hours_Sun.Text.Trim
                    .postcode = tb_edit_retailer_postcode.Text.Trim
                    .telephone = tb_edit_retailer_telephone.Text.Trim

                    ' The status properties take the lists' selected values as strings. The
                    ' response handler later reads them back as integers for its comparisons.
                    .sydavia_premium = lst_edit_retailer_sydavia_premium.SelectedValue
                    .fifty_percent_displays = lst_edit_fifty_percent_displays.SelectedValue
                    .oblavik_retailer = lst_edit_retailer_oblavik_retailer.SelectedValue
                    .km_retailer = lst_edit_retailer_km_retailer.SelectedValue
                    .sydavia_retailer = lst_edit_retailer_sydavia_retailer.SelectedValue

                    ' A blank coordinate is stored as Nothing. Non-blank text, which the form's
                    ' validators require to be a number, is converted to Decimal using the current
                    ' culture.
                    If tb_edit_retailer_longitude.Text.Trim.Length = 0 Then
                        .longitude = Nothing
                    Else
                        .longitude = CType(tb_edit_retailer_longitude.Text.Trim, Decimal)
                    End If
                    If tb_edit_retailer_latitude.Text.Trim.Length = 0 Then
                        .latitude = Nothing
                    Else
                        .latitude = CType(tb_edit_retailer_latitude.Text.Trim, Decimal)
                    End If
                    .location = tb_edit_retailer_location.Text.Trim
                    .location_city = tb_edit_retailer_location_city.Text.Trim

                    .cross_system_key = obj_retailer_live.cross_system_key
                    .creation_date = obj_retailer_live.creation_date
                    .last_update_timestamp = obj_retailer_live.last_update_timestamp
                    ' The lock is cleared in the data handed over. The response handler also
                    ' clears it for save_silent_mode 0 and 2 before writing.
                    .lock_timestamp = String.Empty
                    .lock_user_id = 0
                End With

                'refresh audit dataset
                obj_retailer_live.refresh_audit_dataset()

                'saving because we have a add or edit save click
                save_silent_mode = 0

                'hand-off to save controller
                Dim obj_events_controller As events_controller = New events_controller()
                ' Mode 0 is the visible save. Any reply raised on save_controller_response_event
                ' reaches external_save_controller_response_event, which writes the record and
                ' then navigates through add_save_click, edit_save_click or
                ' no_changes_saved_click.
                obj_events_controller.action_save_controller(save_silent_mode, obj_retailer_live.audit_dataset, e)

            Else
                'can't save because we have a concurrency error
                Dim obj_user_base As New user_base(obj_retailer_live.lock_user_id, False)
                ' The lock owner's name and lock time are shown as dd/MM/yyyy and HH:mm:ss. The time
                ' is left out when the stored lock_timestamp is not a date.
                Dim str_locker_name As String = obj_user_base.screen_name & If(IsDate(obj_retailer_live.lock_timestamp), " (on " & CType(obj_retailer_live.lock_timestamp, Date).ToString("dd/MM/yyyy") & " at " & CType(obj_retailer_live.lock_timestamp, Date).ToString("HH:mm:ss") & ")", "")
                ' edit_save_denied_click receives the lock owner's display text, and the form
                ' stays unsaved.
                Dim obj_events_controller As events_controller = New events_controller()
                obj_events_controller.edit_save_denied_click(str_locker_name, e)

            End If
        Else
            'redisplay form in error
            If form_error Then
                ' The popup is revealed by a startup script registered with ScriptManager against
                ' the panel, so it also runs after a partial postback inside the update panel.
                Dim sbld_javascript As System.Text.StringBuilder = New System.Text.StringBuilder()
                sbld_javascript.AppendLine(" document.getElementById(""div_error_popup"").style.visibility = 'visible';")
                System.Web.UI.ScriptManager.RegisterStartupScript(pnl_retailer_edit, pnl_retailer_edit.GetType(), "show_error", sbld_javascript.ToString, True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only opens the confirmation panel, showing the account number and the HTML-encoded name. A
    ''' Literal renders its text as raw HTML, hence the encoding.
    ''' </summary>
    Private Sub btn_edit_retailer_delete_Click(sender As Object, e As EventArgs) Handles btn_edit_retailer_delete.Click
        lit_confirm_delete_retailer_name.Text = String.Empty
        Dim obj_retailer_database As New retailer(item_id, False)
        If obj_retailer_database.ID <> 0 Then
            lit_confirm_delete_retailer_name.Text = String.Format("{0} {1}", obj_retailer_database.account_number, Server.HtmlEncode(obj_retailer_database.name))
            pnl_confirm_delete_retailer.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Closes the confirmation without touching any record.
    ''' </summary>
    Private Sub btn_cancel_delete_Click(sender As Object, e As EventArgs) Handles btn_cancel_delete.Click
        lit_confirm_delete_retailer_name.Text = String.Empty
        pnl_confirm_delete_retailer.Visible = False
    End Sub

    ''' <summary>
    ''' Removes the retailer and its dependents in a fixed order. Displays, library permissions and
    ''' users are deleted; news and projects are kept but flagged redundant_record 1; only then is
    ''' the retailer deleted. Each step has its own Try with an empty Catch, so an error in one kind
    ''' of record stops the rest of that kind but not the later steps or the final Delete.
    ''' </summary>
    Private Sub btn_confirm_delete_Click(sender As Object, e As EventArgs) Handles btn_confirm_delete.Click
        lit_confirm_delete_retailer_name.Text = String.Empty
        Dim obj_retailer_database As New retailer(item_id, False)
        If obj_retailer_database.ID <> 0 Then

            'first check for treat foods and bin retailer displays for retailer
            Dim obj_events_controller As events_controller = New events_controller()
            ' The name is taken while the record still exists, because edit_delete_click needs it
            ' after the delete.
            Dim str_data_name As String = String.Format("{0} {1}", obj_retailer_database.account_number, obj_retailer_database.name)
            Try
                Dim obj_retailer_display_collection As New retailer_display_collection
                obj_retailer_display_collection.get_retailer_displays_by_retailer_id(obj_retailer_database.ID)
                For Each obj_retailer_display As retailer_display In obj_retailer_display_collection
                    obj_retailer_display.delete()
                Next
            Catch ex2 As Exception
                'do nothing
            End Try

            'check for library_permissions
            Try
                Dim obj_library_permissions_collection As New library_permission_collection
                obj_library_permissions_collection.get_library_permissions_by_retailer_id(obj_retailer_database.ID, 0, 0)
                For Each obj_library_permissions As library_permission In obj_library_permissions_collection
                    obj_library_permissions.delete()
                Next
            Catch ex2 As Exception
                'do nothing
            End Try

            'check for retailer users
            Try
                Dim obj_user_base_collection As New user_base_collection
                obj_user_base_collection.get_all_users_by_retailer_id(obj_retailer_database.ID)
                For Each obj_user_base As user_base In obj_user_base_collection
                    obj_user_base.delete()
                Next
            Catch ex2 As Exception
                'do nothing
            End Try

            'check for retailer news
            Try
                Dim obj_news_collection As New news_collection
                obj_news_collection.get_all_non_redundant_news_by_retailer_id(obj_retailer_database.ID)
                For Each obj_news As news In obj_news_collection
                    obj_news.redundant_record = 1
                    obj_news.Save()
                Next
            Catch ex2 As Exception
                'do nothing
            End Try

            'check for retailer projects
            Try
                Dim obj_your_project_collection As New your_project_collection
                obj_your_project_collection.get_all_non_redundant_your_projects_by_retailer_id(obj_retailer_database.ID)
                For Each obj_your_project As your_project In obj_your_project_collection
                    obj_your_project.redundant_record = 1
                    obj_your_project.Save()
                Next
            Catch ex2 As Exception
                'do nothing
            End Try

            ' The retailer goes last, after all the dependent records above have been handled.
            obj_retailer_database.Delete()

            pnl_confirm_delete_retailer.Visible = False

            'handle the way back to the collection via the event controller
            obj_events_controller.edit_delete_click(str_data_name, e)

        End If
        ' The panel is also hidden when the record was already gone and nothing was deleted.
        pnl_confirm_delete_retailer.Visible = False
    End Sub


    ''' <summary>
    ''' Prefills the recipient with the stored email. The admin may change it, or clear it so no
    ''' email is sent.
    ''' </summary>
    Private Sub btn_launch_email_update_send_Click(sender As Object, e As EventArgs) Handles btn_launch_email_update_send.Click

        Dim obj_retailer_database As New retailer(item_id, False)
        tb_update_details_email_recipient.Text = obj_retailer_database.email
        pnl_send_update_email_popup.Visible = True

    End Sub


    Private Sub btn_update_details_email_cancel_Click(sender As Object, e As EventArgs) Handles btn_update_details_email_cancel.Click
        tb_update_details_email_recipient.Text = String.Empty
        pnl_send_update_email_popup.Visible = False
    End Sub

    ''' <summary>
    ''' Replaces any pending temp_retailer for this retailer with a snapshot of the stored details
    ''' under a new guid token. It then marks the retailer as awaiting a response and, when a
    ''' recipient is given, emails two links that carry the token. Both the snapshot and the email
    ''' use the stored record, not unsaved form edits.
    ''' </summary>
    Private Sub btn_update_details_email_send_Click(sender As Object, e As EventArgs) Handles btn_update_details_email_send.Click

        'first pre-qualify if any temp_retailer record exists, for this retailer, and if it does, delete it
        Dim obj_temp_retailer_database As New temp_retailer(item_id, False)
        obj_temp_retailer_database.delete()

        Dim obj_retailer_database As New retailer(item_id, False)

        'next create a new temp_retailer record and update all the fields
        Dim obj_temp_retailer As New temp_retailer()
        ' The same guid is stored as update_token and placed at the end of both links, which ties
        ' a reply to this snapshot.
        Dim guid As String = System.Guid.NewGuid().ToString

        obj_temp_retailer.retailer_id = obj_retailer_database.ID
        obj_temp_retailer.update_token = guid

        obj_temp_retailer.name = obj_retailer_database.name
        obj_temp_retailer.trading_name = obj_retailer_database.trading_name
        obj_temp_retailer.address_1 = obj_retailer_database.address_1
        obj_temp_retailer.address_2 = obj_retailer_database.address_2
        obj_temp_retailer.address_3 = obj_retailer_database.address_3
        obj_temp_retailer.address_4 = obj_retailer_database.address_4
        obj_temp_retailer.postcode = obj_retailer_database.postcode
        obj_temp_retailer.country = obj_retailer_database.country
        obj_temp_retailer.email = obj_retailer_database.email
        obj_temp_retailer.telephone = obj_retailer_database.telephone
        obj_temp_retailer.opening_hours_Mon = obj_retailer_database.opening_hours_Mon
        obj_temp_retailer.opening_hours_Tue = obj_retailer_database.opening_hours_Tue
        obj_temp_retailer.opening_hours_Wed = obj_retailer_database.opening_hours_Wed
        obj_temp_retailer.opening_hours_Thur = obj_retailer_database.opening_hours_Thur
        obj_temp_retailer.opening_hours_Fri = obj_retailer_database.opening_hours_Fri
        obj_temp_retailer.opening_hours_Sat = obj_retailer_database.opening_hours_Sat
        obj_temp_retailer.opening_hours_Sun = obj_retailer_database.opening_hours_Sun
        obj_temp_retailer.description = obj_retailer_database.description

        ' The snapshot is written before the status change is saved and before any email goes out.
        obj_temp_retailer.add_temp_retailer()


        'now the retailer update fields
        obj_retailer_database.update_details_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
        ' The status is set to awaiting response even when no email is sent because the recipient
        ' box is blank.
        obj_retailer_database.update_details_status = retailer.update_details_statuses.awaiting_ret_response
        obj_retailer_database.Save()

        'check for email address
        If tb_update_details_email_recipient.Text.Trim.Length <> 0 Then


            'now send email to Retailer
            Dim template_path As String

            ' The first link goes to the confirm-details path and the second to the update-details
            ' path, each ending in the token.
            Dim confirm_domain As String = String.Format("https://www.stockist-portal.example/Retailer/CorrectDetails/{0}", guid)
            Dim update_domain As String = String.Format("https://www.stockist-portal.example/Retailer/UpdateDetails/{0}", guid)

            'set up params, merge fields, in template order
            Dim param As String() = {confirm_domain,
                update_domain,
                obj_retailer_database.name,
                obj_retailer_database.trading_name,
                obj_retailer_database.address_1,
                obj_retailer_database.address_2,
                obj_retailer_database.address_3,
                obj_retailer_database.address_4,
                obj_retailer_database.postcode,
                obj_retailer_database.country,
                obj_retailer_database.email,
                obj_retailer_database.telephone,
                obj_retailer_database.opening_hours_Mon,
                obj_retailer_database.opening_hours_Tue,
                obj_retailer_database.opening_hours_Wed,
                obj_retailer_database.opening_hours_Thur,
                obj_retailer_database.opening_hours_Fri,
                obj_retailer_database.opening_hours_Sat,
                obj_retailer_database.opening_hours_Sun,
                obj_retailer_database.description}

            'parse the template into a message body
            template_path = Server.MapPath("/email_templates/retailer_update_details_request.html")
            ' The template is mapped from the site root. The params array has 20 entries, and its
            ' order must match the template's merge fields: the two links, then name through
            ' description.
            Dim obj_emailer As Sydavia.emailer = New emailer()
            obj_emailer.construct_email_body_retailer_update_details_request(template_path, param)

            'add message and subject and footer to obj
            obj_emailer.recipients = tb_update_details_email_recipient.Text.Trim

            'send email
            Try
                ' A send error is swallowed, so the stored status stays at awaiting response and
                ' the popup closes whether or not the email went out.
                obj_emailer.send_email(0)
            Catch ex As Exception

            End Try
        End If

        ' Reloads the record, so the labels show the status and time just saved.
        setup_email_update_status()

        pnl_send_update_email_popup.Visible = False

    End Sub

    ''' <summary>
    ''' On a tab change ("bl_tabs") or a detected timeout, the form being left (not the one the page
    ''' shows) is handed to the save controller silently: mode 1 keeps the lock and mode 2 releases
    ''' it. The shared event handler is always removed here.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        ' The Try exists only for the Finally that removes the handler. Exceptions still propagate
        ' once RemoveHandler has run.
        Try

        Dim obj_retailer_database_live As retailer = New retailer(item_id, False)
        Dim is_timeout As Boolean = False
        ' A target whose ID is one character, or that splits on underscores into exactly two parts
        ' with a numeric second part, counts as a timeout. Example: "t_30" splits into {"t","30"}
        ' and is a timeout, while "bl_tabs" splits into {"bl","tabs"} and is not. "auto", returned
        ' when no control is found, is neither.
        Dim postback_control_id As String = getPostBackControlID()
        If postback_control_id.Length = 1 Then
            is_timeout = True
        End If

        If Not is_timeout Then
            Dim arr_postback_control_id As String() = postback_control_id.Split("_")
            If arr_postback_control_id.Count = 2 Then
                If IsNumeric(arr_postback_control_id(1)) Then
                    is_timeout = True
                End If
            End If
        End If

        ' Any other postback target, such as the save button, skips the silent save here.
        If (postback_control_id = "bl_tabs" Or is_timeout) And Context.Items("edit_form_shown") Is Nothing Then
            Dim can_save As Boolean = False
            Dim save_silent_mode As Integer
            Dim guid As String = System.Guid.NewGuid.ToString

            'check for concurrency
            If save_mode = 2 Then
                ' Same lock check as the save click. Passing it renews the lock in the hidden
                ' field, in the stored record and in obj_retailer_database_live, whose renewed
                ' lock_timestamp the tab-change branch below copies.
                If IsDate(obj_retailer_database_live.lock_timestamp) And IsDate(hf_native_lock_timestamp.Value) Then
                    If DateDiff(DateInterval.Second, CType(obj_retailer_database_live.lock_timestamp, Date), CType(hf_native_lock_timestamp.Value, Date)) = 0 And obj_retailer_database_live.lock_user_id = Session(Application("user_session_id")) Then
                        can_save = True
                        Dim current_time As Date = Now
                        hf_native_lock_timestamp.Value = current_time.ToString("yyyy-MM-dd HH:mm:ss")
                        obj_retailer_database_live.lock_timestamp = current_time.ToString("yyyy-MM-dd HH:mm:ss")
                        obj_retailer_database_live.Save()
                    End If
                End If
            Else
                ' Outside edit mode no lock is checked.
                can_save = True
            End If

            ' Coordinates that are no numbers cannot be stored, so the form is then left unsaved.
            form_error = (tb_edit_retailer_longitude.Text.Trim.Length <> 0 And Not IsNumeric(tb_edit_retailer_longitude.Text.Trim)) Or (tb_edit_retailer_latitude.Text.Trim.Length <> 0 And Not IsNumeric(tb_edit_retailer_latitude.Text.Trim))

            'save to database
            Dim obj_retailer_database As retailer = New retailer(item_id, True)

            ' A failed coordinate check leads to the ElseIf below, which writes only the lock.
            ' Without that check, the Decimal conversions further down would throw on non-numeric
            ' text.
            If form_error = False Then
                If can_save Then
                    With obj_retailer_database
                        .active = Convert.ToInt32(cb_edit_retailer_active.Checked)
                        .name = tb_edit_retailer_name.Text.Trim
                        .trading_name = tb_edit_retailer_trading_name.Text.Trim
                        .account_number = tb_edit_retailer_account_number.Text.Trim
                        If lst_image_filename.SelectedValue <> "0" Then
                            .image_filename = lst_image_filename.SelectedValue.ToString.Trim
                        Else
                            .image_filename = ""
                        End If

                        .address_1 = tb_edit_retailer_address_1.Text.Trim
                        .address_2 = tb_edit_retailer_address_2.Text.Trim
                        .address_3 = tb_edit_retailer_address_3.Text.Trim
                        .address_4 = tb_edit_retailer_address_4.Text.Trim
                        If lst_edit_retailer_country.SelectedItem.Value <> "0" Then
                            .country = lst_edit_retailer_country.SelectedItem.Text
                        Else
                            .country = ""
                        End If
                        .description = tb_edit_retailer_description.Text.Trim
                        .web_address = tb_edit_retailer_web_address.Text.Trim
                        .email = tb_edit_retailer_email.Text.Trim
                        .opening_hours_Mon = tb_edit_retailer_hours_Mon.Text.Trim
                        .opening_hours_Tue = tb_edit_retailer_hours_Tue.Text.Trim
                        .opening_hours_Wed = tb_edit_retailer_hours_Wed.Text.Trim
                        .opening_hours_Thur = tb_edit_retailer_hours_Thur.Text.Trim
                        .opening_hours_Fri = tb_edit_retailer_hours_Fri.Text.Trim
                        .opening_hours_Sat = tb_edit_retailer_hours_Sat.Text.Trim
                        .opening_hours_Sun = tb_edit_retailer_hours_Sun.Text.Trim
                        .postcode = tb_edit_retailer_postcode.Text.Trim
                        .telephone = tb_edit_retailer_telephone.Text.Trim

                        .sydavia_premium = lst_edit_retailer_sydavia_premium.SelectedValue
                        .fifty_percent_displays = lst_edit_fifty_percent_displays.SelectedValue
                        .oblavik_retailer = lst_edit_retailer_oblavik_retailer.SelectedValue
                        .km_retailer = lst_edit_retailer_km_retailer.SelectedValue
                        .sydavia_retailer = lst_edit_retailer_sydavia_retailer.SelectedValue

                        If tb_edit_retailer_longitude.Text.Trim.Length = 0 Then
                            .longitude = Nothing
                        Else
                            .longitude = CType(tb_edit_retailer_longitude.Text.Trim, Decimal)
                        End If
                        If tb_edit_retailer_latitude.Text.Trim.Length = 0 Then
                            .latitude = Nothing
                        Else
                            .latitude = CType(tb_edit_retailer_latitude.Text.Trim, Decimal)
                        End If
                        .location = tb_edit_retailer_location.Text.Trim
                        .location_city = tb_edit_retailer_location_city.Text.Trim

                        .cross_system_key = obj_retailer_database.cross_system_key
                        .creation_date = obj_retailer_database.creation_date
                        .last_update_timestamp = obj_retailer_database.last_update_timestamp
                        ' A timeout releases the lock. A tab change keeps the owner and the time
                        ' just renewed, rewritten as yyyy-MM-dd HH:mm:ss.
                        If is_timeout Then
                            .lock_timestamp = String.Empty
                            .lock_user_id = 0
                        Else
                            .lock_timestamp = CType(obj_retailer_database_live.lock_timestamp, Date).ToString("yyyy-MM-dd HH:mm:ss")
                            .lock_user_id = obj_retailer_database_live.lock_user_id
                        End If


                    End With

                    'refresh audit dataset
                    obj_retailer_database.refresh_audit_dataset()

                    'time out takes the same route as a tab change, but the controller just cleans up, and doesn't branch the success / fail response
                    'the same goes for a page refresh or browser navigation
                    If is_timeout = True Then
                        'tab navigation away from a screen where no changes had been made, allow these to navigate away without error messages
                        save_silent_mode = 2
                    Else
                        'a standard tab navigation away from a screen in post submission form error mode, just go away
                        save_silent_mode = 1
                    End If

                    'hand-off to save controller
                    Dim obj_events_controller As New events_controller
                    ' After the hand-off, the controller's audit is cleared and it is given the
                    ' lock time just set, which is an empty string after a timeout.
                    obj_events_controller.action_save_controller(save_silent_mode, obj_retailer_database.audit_dataset, e)
                    obj_events_controller.clear_audit(Nothing, e)
                    obj_events_controller.lock_timestamp_update(obj_retailer_database.lock_timestamp, e)

                End If

            ElseIf can_save Then
                'nothing is changed, so make sure the lock timestamp is preserved
                With obj_retailer_database
                    If is_timeout Then
                        .lock_timestamp = String.Empty
                        .lock_user_id = 0
                    Else
                        ' A lock that does not parse as a date is copied unchanged instead of
                        ' being reformatted, so the conversion is attempted only on a date.
                        .lock_timestamp = If(IsDate(obj_retailer_database_live.lock_timestamp), CType(obj_retailer_database_live.lock_timestamp, Date).ToString("yyyy-MM-dd HH:mm:ss"), obj_retailer_database_live.lock_timestamp)
                        .lock_user_id = obj_retailer_database_live.lock_user_id
                    End If
                    ' Only the lock fields are set on the freshly loaded record, so this save
                    ' writes the lock and none of the form's edits.
                    .Save()
                End With
            End If

        End If

        Finally
        'remove event handler
        RemoveHandler events_controller.save_controller_response_event, AddressOf Me.external_save_controller_response_event
        End Try

    End Sub

    ''' <summary>
    ''' Runs for each reply raised on the Shared save_controller_response_event. sender carries a
    ''' Boolean: True writes the form into the record, False updates only the lock. save_silent_mode
    ''' sets lock and navigation: 0 releases the lock and navigates, 2 releases it quietly, and 1
    ''' keeps it quietly.
    ''' </summary>
    Private Sub external_save_controller_response_event(ByVal save_silent_mode As Integer, ByVal sender As Object, ByVal e As System.EventArgs)
        ' Because the event is Shared, every live instance of this control in any request is
        ' subscribed. Comparing this control's Context with HttpContext.Current ignores replies
        ' raised during another request.
        If Context IsNot HttpContext.Current Then Exit Sub

        ' The conversion needs a Boolean, or a value convertible to one, as sender.
        Dim save_changes As Boolean = CType(sender, Boolean)

        'set up event controller for handing back to controller
        Dim obj_events_controller As events_controller = New events_controller()
        Dim str_item_id As String = item_id.ToString

        'save the original undefiled retailer record, which is until now totally unchanged, for reference purposes
        Dim obj_retailer_database As retailer = New retailer(item_id, True)
        ' These former values are read before any assignment. After the save they decide whether
        ' user names, library permissions and prospective_date change.
        Dim former_retailer_screen_name As String = obj_retailer_database.screen_name
        Dim former_retailer_account_number As String = obj_retailer_database.account_number
        Dim former_sydavia_retailer As Integer = obj_retailer_database.sydavia_retailer
        Dim former_km_retailer As Integer = obj_retailer_database.km_retailer
        Dim former_oblavik_retailer As Integer = obj_retailer_database.oblavik_retailer
        If save_changes Then

            'here we can check to see if the address lookup calls are required
            'an empty postcode or country clears the location values, and unless the postcode or country has actually changed we don't call for amendments
            If tb_edit_retailer_postcode.Text.Trim.Length = 0 Or lst_edit_retailer_country.SelectedValue = "0" Then
                ' A blank postcode or no country clears the location, whatever coordinates the
                ' form holds.
                obj_retailer_database.longitude = Nothing
                obj_retailer_database.latitude = Nothing
                obj_retailer_database.location = String.Empty
                obj_retailer_database.location_city = String.Empty
            Else
                'the postcode has changed and there is some value there
                'and the country has changed and there is some value there

                If obj_retailer_database.postcode <> tb_edit_retailer_postcode.Text.Trim Or obj_retailer_database.country <> lst_edit_retailer_country.SelectedItem.Text Then
                    ' The stored postcode and country are compared before postcode is overwritten
                    ' further down. Moving that assignment above this test would make a changed
                    ' postcode look unchanged and skip the lookup. The location is cleared first,
                    ' so a lookup that returns nothing leaves it empty.
                    obj_retailer_database.longitude = Nothing
                    obj_retailer_database.latitude = Nothing
                    obj_retailer_database.location = String.Empty
                    obj_retailer_database.location_city = String.Empty

                    'ok so we have a change in postcode or country, and the new values are not empty, so lets do a lat, long lookup
                    Dim postcode_lat_lng_lookup As List(Of String)
                    ' The country code is the part of the selected value before the first
                    ' underscore. The postcode has '+' turned into spaces before URL encoding, so
                    ' "X1+2YZ" and "X1 2YZ" both become "X1+2YZ".
                    Dim str_country As String = Split(lst_edit_retailer_country.SelectedValue, "_")(0).ToString
                    Dim str_postcode As String = Server.UrlEncode(tb_edit_retailer_postcode.Text.Trim.Replace("+", " "))

                    'here we will continue to use postcodes.io when the call is for a UK based postcode, but use google api for the rest
                    If lst_edit_retailer_country.SelectedItem.Text = "UK" Or lst_edit_retailer_country.SelectedItem.Text = "Northern Ireland" Or lst_edit_retailer_country.SelectedItem.Text = "Scotland" Or lst_edit_retailer_country.SelectedItem.Text = "Isle Of Man" Or lst_edit_retailer_country.SelectedItem.Text = "Eire" Or lst_edit_retailer_country.SelectedItem.Text = "Southern Ireland" Then
                        ' The branch is chosen by the item's display text among six names; every
                        ' other country goes to search_tools.
                        postcode_lat_lng_lookup = location_tools.get_lat_lng_by_postcode(str_postcode, str_country)
                        'update lat and long
                        'here we will get the outcode
                        Dim postcode_lookup As New postcode_lookup
                        ' The outcode is the text before the first space of the trimmed postcode,
                        ' after '+' becomes a space: "X1 2YZ" gives "X1".
                        postcode_lookup.get_postcode_lookup_by_outcode(tb_edit_retailer_postcode.Text.Trim.Replace("+", " ").Split(" ")(0).ToString)

                        ' Two entries are read as latitude, then longitude. Any other count leaves
                        ' both cleared, and a non-numeric entry would make the Decimal conversion
                        ' throw.
                        If postcode_lat_lng_lookup.Count = 2 Then
                            obj_retailer_database.latitude = CType(postcode_lat_lng_lookup(0).ToString, Decimal)
                            obj_retailer_database.longitude = CType(postcode_lat_lng_lookup(1).ToString, Decimal)
                        End If

                        ' Town and county are taken only when the outcode lookup found a row (ID
                        ' not 0). Otherwise location and location_city stay empty.
                        If postcode_lookup.ID <> 0 Then
                            obj_retailer_database.location_city = postcode_lookup.town
                            obj_retailer_database.location = postcode_lookup.county
                        End If


                    Else
                        'here we can call the google lat lng call
                        Dim postcode_lat_lng_city_lookup As List(Of String) = search_tools.get_google_lat_lng_city_county_by_postcode_and_country(str_postcode, str_country)
                        ' Four entries are read as latitude, longitude, city and county, in that
                        ' order. Any other count leaves all four cleared.
                        If postcode_lat_lng_city_lookup.Count = 4 Then
                            obj_retailer_database.latitude = CType(postcode_lat_lng_city_lookup(0).ToString, Decimal)
                            obj_retailer_database.longitude = CType(postcode_lat_lng_city_lookup(1).ToString, Decimal)
                            obj_retailer_database.location_city = postcode_lat_lng_city_lookup(2).ToString
                            obj_retailer_database.location = postcode_lat_lng_city_lookup(3).ToString
                        End If

                    End If

                Else
                    ' With postcode and country unchanged, the form's own coordinates and location
                    ' text are kept, so hand-edited values survive.
                    If tb_edit_retailer_longitude.Text.Trim.Length = 0 Then
                        obj_retailer_database.longitude = Nothing
                    Else
                        obj_retailer_database.longitude = CType(tb_edit_retailer_longitude.Text.Trim, Decimal)
                    End If
                    If tb_edit_retailer_latitude.Text.Trim.Length = 0 Then
                        obj_retailer_database.latitude = Nothing
                    Else
                        obj_retailer_database.latitude = CType(tb_edit_retailer_latitude.Text.Trim, Decimal)
                    End If
                    obj_retailer_database.location = tb_edit_retailer_location.Text.Trim
                    obj_retailer_database.location_city = tb_edit_retailer_location_city.Text.Trim
                End If


            End If


            obj_retailer_database.active = Convert.ToInt32(cb_edit_retailer_active.Checked)
            obj_retailer_database.name = tb_edit_retailer_name.Text.Trim
            obj_retailer_database.trading_name = tb_edit_retailer_trading_name.Text.Trim
            obj_retailer_database.account_number = tb_edit_retailer_account_number.Text.Trim
            If lst_image_filename.SelectedValue <> "0" Then
                obj_retailer_database.image_filename = lst_image_filename.SelectedValue.ToString.Trim
            Else
                obj_retailer_database.image_filename = ""
            End If

            obj_retailer_database.address_1 = tb_edit_retailer_address_1.Text.Trim
            obj_retailer_database.address_2 = tb_edit_retailer_address_2.Text.Trim
            obj_retailer_database.address_3 = tb_edit_retailer_address_3.Text.Trim
            obj_retailer_database.address_4 = tb_edit_retailer_address_4.Text.Trim
            obj_retailer_database.postcode = tb_edit_retailer_postcode.Text.Trim
            If lst_edit_retailer_country.SelectedItem.Value <> "0" Then
                obj_retailer_database.country = lst_edit_retailer_country.SelectedItem.Text
            Else
                obj_retailer_database.country = ""
            End If
            obj_retailer_database.description = tb_edit_retailer_description.Text.Trim
            obj_retailer_database.web_address = tb_edit_retailer_web_address.Text.Trim
            obj_retailer_database.email = tb_edit_retailer_email.Text.Trim
            obj_retailer_database.opening_hours_Mon = tb_edit_retailer_hours_Mon.Text.Trim
            obj_retailer_database.opening_hours_Tue = tb_edit_retailer_hours_Tue.Text.Trim
            obj_retailer_database.opening_hours_Wed = tb_edit_retailer_hours_Wed.Text.Trim
            obj_retailer_database.opening_hours_Thur = tb_edit_retailer_hours_Thur.Text.Trim
            obj_retailer_database.opening_hours_Fri = tb_edit_retailer_hours_Fri.Text.Trim
            obj_retailer_database.opening_hours_Sat = tb_edit_retailer_hours_Sat.Text.Trim
            obj_retailer_database.opening_hours_Sun = tb_edit_retailer_hours_Sun.Text.Trim
            obj_retailer_database.telephone = tb_edit_retailer_telephone.Text.Trim

            obj_retailer_database.sydavia_premium = lst_edit_retailer_sydavia_premium.SelectedValue
            obj_retailer_database.fifty_percent_displays = lst_edit_fifty_percent_displays.SelectedValue
            obj_retailer_database.oblavik_retailer = lst_edit_retailer_oblavik_retailer.SelectedValue
            obj_retailer_database.km_retailer = lst_edit_retailer_km_retailer.SelectedValue
            obj_retailer_database.sydavia_retailer = lst_edit_retailer_sydavia_retailer.SelectedValue


            'save to database
            obj_retailer_database.cross_system_key = obj_retailer_database.cross_system_key
            obj_retailer_database.creation_date = obj_retailer_database.creation_date
            ' Each full save stamps the current time as the last update and marks it as an Admin
            ' update, which setup_email_update_status then displays.
            obj_retailer_database.last_update_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            obj_retailer_database.last_update_type = retailer.last_update_types.Admin

            'here we will update the prospective date for whether the retailer has just joined a block this save or not.
            If (former_sydavia_retailer <> obj_retailer_database.sydavia_retailer Or former_km_retailer <> obj_retailer_database.km_retailer Or former_oblavik_retailer <> obj_retailer_database.oblavik_retailer) AndAlso (obj_retailer_database.sydavia_retailer <> retailer.shop_types.prospective And obj_retailer_database.km_retailer <> retailer.shop_types.prospective And obj_retailer_database.oblavik_retailer <> retailer.shop_types.prospective) Then
                ' Example: sydavia_retailer changes from another type to prospective. The first
                ' test fails because a list is now prospective, the second matches, and
                ' prospective_date becomes today. If a list changes away from prospective and none
                ' is prospective afterwards, the date is cleared. If no list changed, the date
                ' stays as stored.
                obj_retailer_database.prospective_date = String.Empty
            Else
                ' When one list changes to a non-prospective type while another, unchanged, stays
                ' prospective, neither branch writes and the date is kept.
                If (former_sydavia_retailer <> obj_retailer_database.sydavia_retailer And obj_retailer_database.sydavia_retailer = retailer.shop_types.prospective) Or (former_km_retailer <> obj_retailer_database.km_retailer And obj_retailer_database.km_retailer = retailer.shop_types.prospective) Or (former_oblavik_retailer <> obj_retailer_database.oblavik_retailer And obj_retailer_database.oblavik_retailer = retailer.shop_types.prospective) Then
                    obj_retailer_database.prospective_date = Now.ToString("yyyy-MM-dd")
                End If

            End If

            ' Modes 0 and 2 release the lock. Mode 1 keeps the stored owner and rewrites the time
            ' as yyyy-MM-dd HH:mm:ss, which requires the stored lock to parse as a date.
            If save_silent_mode = 0 Or save_silent_mode = 2 Then
                obj_retailer_database.lock_timestamp = String.Empty
                obj_retailer_database.lock_user_id = 0
            Else
                obj_retailer_database.lock_timestamp = CType(obj_retailer_database.lock_timestamp, Date).ToString("yyyy-MM-dd HH:mm:ss")
                obj_retailer_database.lock_user_id = obj_retailer_database.lock_user_id
            End If
            ' The retailer is written here, or in the no-changes branch below; nowhere else in
            ' this handler.
            obj_retailer_database.Save()

            'now we have saved the live record we need to re-write any retailer name and account number information 
            'that is stored in any user records for this retailer (if there is only 1 user record...)
            'as a new save (including existing values together with the new updated values) will refresh the object
            Dim obj_retailer_database_updated As retailer = New retailer(item_id, False)

            'so here we need to change the screen_name of and account_number (hidden) against all users associated with the retailer account
            If save_mode = 2 AndAlso (obj_retailer_database_updated.screen_name <> former_retailer_screen_name Or obj_retailer_database_updated.account_number <> former_retailer_account_number) Then
                ' Generic users carry the retailer as "account_number screen_name" in first_name.
                ' They are rewritten only in edit mode, and only when one of the two values
                ' differs after the reload.
                Dim obj_user_base_collection As user_base_collection = New user_base_collection
                obj_user_base_collection.get_generic_users_by_retailer_id(item_id)
                For Each obj_user_base As user_base In obj_user_base_collection
                    obj_user_base.first_name = String.Format("{0} {1}", obj_retailer_database_updated.account_number, obj_retailer_database_updated.screen_name)
                    obj_user_base.Save()
                Next
            End If

            'now update the library permissions if the retailer status has changed
            If obj_retailer_database_updated.sydavia_retailer <> former_sydavia_retailer Or obj_retailer_database_updated.km_retailer <> former_km_retailer Or obj_retailer_database_updated.oblavik_retailer <> former_oblavik_retailer Then
                'update all the current library permissions for this retailer
                Dim obj_library_permission_collection As New library_permission_collection
                ' The three new status values are passed whenever any one of them changed.
                obj_library_permission_collection.create_default_library_permissions(item_id, obj_retailer_database_updated.sydavia_retailer, obj_retailer_database_updated.km_retailer, obj_retailer_database_updated.oblavik_retailer)
            End If


            ' In add mode, a retailer without a generic user gets one auto log-in account. The
            ' guid hashed into its password is not kept anywhere after hashing, and auto_login_key
            ' is left empty.
            If save_mode = 1 Then
                Dim obj_user_base_collection As New user_base_collection
                obj_user_base_collection.get_generic_users_by_retailer_id(item_id)
                If obj_user_base_collection.Count = 0 Then

                    ' Reloaded after the save, so first_name uses the stored account number and
                    ' screen_name.
                    Dim obj_retailer_database_2 As retailer = New retailer(item_id, False)

                    'first add a default auto log-in account into the database
                    Dim guid As String = System.Guid.NewGuid().ToString
                    Dim obj_user_base As New user_base With {
                        .active = 1,
                        .first_name = String.Format("{0} {1}", obj_retailer_database_2.account_number, obj_retailer_database_2.screen_name),
                        .surname = "Auto log-in account",
                        .email = "-",
                        .user_type = user_base.user_types.generic_user,
                        .retailer_id = obj_retailer_database_2.ID,
                        .generic_user = 1,
                        .reset_token = String.Empty,
                        .reset_request_timestamp = String.Empty}
                    Dim obj_security_tools As New security_tools
                    Dim str_salt As String = obj_security_tools.GenerateRandomSalt()
                    ' The hash input is the salt followed by a new guid, not the guessable account number.
                    Dim str_hash As String = obj_security_tools.get_hash(str_salt & guid)
                    With obj_user_base
                        .salt = str_salt
                        .password = str_hash
                        .reset_token = String.Empty
                        .reset_request_timestamp = String.Empty
                        .auto_login_key = String.Empty
                        .lock_timestamp = String.Empty
                        .lock_user_id = 0
                    End With
                    obj_user_base.Save()

                End If
            End If

            'send the response straight back with events controller, to go to the collection
            'handle the way back to the collection via the event controller, as needed
            'if there are no updates to the mandatory fields, then just send back to the collection page

            If save_silent_mode = 0 Then
                ' Navigation happens only for save_silent_mode 0: add_save_click in add mode and
                ' edit_save_click in edit mode. The silent modes leave navigation to the tab
                ' change or timeout that started them.
                If save_mode = 1 Then
                    obj_events_controller.add_save_click(str_item_id, e)
                ElseIf save_mode = 2 Then
                    obj_events_controller.edit_save_click(str_item_id, e)
                End If
            End If
        Else
            ' No changes are written. Only the lock is updated, by the same mode rule as the full
            ' save.
            With obj_retailer_database
                If save_silent_mode = 0 Or save_silent_mode = 2 Then
                    .lock_timestamp = String.Empty
                    .lock_user_id = 0
                Else
                    .lock_timestamp = CType(obj_retailer_database.lock_timestamp, Date).ToString("yyyy-MM-dd HH:mm:ss")
                    .lock_user_id = obj_retailer_database.lock_user_id
                End If

                .Save()
            End With

            If save_silent_mode = 0 Then
                obj_events_controller.no_changes_saved_click(str_item_id, e)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the ID of the control that caused the postback. It uses __EVENTTARGET when set;
    ''' otherwise it takes the first form key that names a Button or ImageButton. When nothing is
    ''' found, reading ID from Nothing throws and the Catch returns "auto", which Page_Unload treats
    ''' as neither a tab change nor a timeout.
    ''' </summary>
    Private Function getPostBackControlID() As String

        Try
            Dim ctl As Control = Nothing

            'first we will check the "__EVENTTARGET" because if post back made by an auto postback control
            'then we will get the Control ID from "__EVENTTARGET"
            Dim ctrlname As String = Page.Request.Params("__EVENTTARGET")
            ' An empty __EVENTTARGET, as sent with a plain submit button, falls through to the
            ' form scan.
            If (ctrlname IsNot Nothing) AndAlso (ctrlname <> String.Empty) Then
                ctl = Page.FindControl(ctrlname)
            Else
                'if the control is none of the AutoPostback then we have to iterate through the Form collection 
                'key to get the control Name
                Dim ctrlStr As String = String.Empty
                Dim c As Control = Nothing
                For Each item As String In Page.Request.Form

                    ' An ImageButton posts its click position as name.x and name.y; dropping the
                    ' last two characters gives the control name.
                    If item.EndsWith(".x") OrElse item.EndsWith(".y") Then
                        ctrlStr = item.Substring(0, item.Length - 2)
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(item)
                    End If
                    If TypeOf c Is Button OrElse TypeOf c Is ImageButton Then
                        ctl = c
                        Exit For
                    End If
                Next
            End If

            ' ID is the short ID rather than the UniqueID, which is why Page_Unload can compare it
            ' with "bl_tabs" directly.
            Return ctl.ID
        Catch ex As Exception
            Return "auto"
        End Try


    End Function

End Class
