Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class admin_retailer_user_form
    Inherits System.Web.UI.UserControl

    Private _form_error As Boolean
    Public _item_id As Integer
    Public _locked_timestamp As String
    Public _save_mode As Integer
    Private _collection_id As String
    Public current_postback_control_id As String

#Region "  Public Properties  "
    Public Property form_error As Boolean
        Get
            Return _form_error
        End Get
        Set(value As Boolean)
            _form_error = value
        End Set
    End Property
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
#End Region

#Region "  Page Handlers  "
    ''' <summary>
    ''' Load hides the confirm popup on every request. Click handlers run after Load, so the delete
    ''' button can still show it in the same postback.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        'force save mode to update as this form is only for editing existing record
        save_mode = 1

        'get the control_id of the last postback
        current_postback_control_id = getPostBackControlID()

        'load the form controls with the relevant record details
        If IsNumeric(item_id) Then
            'hide the delete retailer user popup
            pnl_confirm_delete_popup.Visible = False

            'populate the existing retailer_users
            populate_existing_retailer_users()

            'lock the record
            If IsDate(hf_native_lock_timestamp.Value) = False Then
                ' The first lock timestamp is kept across postbacks. The field is only filled when
                ' it does not already hold a date.
                hf_native_lock_timestamp.Value = locked_timestamp
            End If
        End If
    End Sub
    Public Sub populate_existing_retailer_users()
        Dim c As New user_base_collection
        c.get_all_users_by_retailer_id(item_id)
        rpt_retailer_users.DataSource = c
        rpt_retailer_users.DataBind()
    End Sub
    Private Sub rpt_retailer_users_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_retailer_users.ItemDataBound
        ' An empty data source only shows the footer's empty label, and no rows are bound.
        If (CType(rpt_retailer_users.DataSource, IEnumerable).Cast(Of Object)().Count() = 0) Then
            If (e.Item.ItemType = ListItemType.Footer) Then
                Dim lbl_retailer_user_full_names_empty As Label = e.Item.FindControl("lbl_retailer_user_full_names_empty")
                lbl_retailer_user_full_names_empty.Visible = True
            End If
        ElseIf (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem) Then
            Dim r_user As user_base = e.Item.DataItem
            Dim lbl_retailer_user_full_name As Label = e.Item.FindControl("lbl_retailer_user_full_name")
            Dim lbl_retailer_user_email As Label = e.Item.FindControl("lbl_retailer_user_email")
            Dim btn_delete_retailer_user As Button = e.Item.FindControl("btn_delete_retailer_user")
            Dim lbl_auto_login_account As Label = e.Item.FindControl("lbl_auto_login_account")
            ' The automatic login account gets no delete button, and its command argument is set
            ' to 0.
            If (r_user.generic_user = 1) Then
                lbl_retailer_user_full_name.Text = String.Format("{0}", Server.HtmlEncode(r_user.first_name))
                lbl_retailer_user_email.Text = "&mdash;"
                btn_delete_retailer_user.CommandArgument = 0
                btn_delete_retailer_user.Visible = False
                lbl_auto_login_account.Visible = True
            Else
                lbl_retailer_user_full_name.Text = String.Format("{0} {1}", Server.HtmlEncode(r_user.first_name), Server.HtmlEncode(r_user.surname))
                lbl_retailer_user_email.Text = String.Format("{0}", r_user.email)
                btn_delete_retailer_user.CommandArgument = r_user.ID
                btn_delete_retailer_user.Visible = True
                lbl_auto_login_account.Visible = False
            End If
        End If
    End Sub
    Protected Sub btn_delete_retailer_user_Click(sender As Object, e As EventArgs)
        lbl_confirm_delete_full_name.Text = String.Empty
        lbl_confirm_delete_email.Text = String.Empty
        Dim c As Button = sender
        Dim r_user As New user_base(c.CommandArgument, True)
        ' A user that loads with ID 0 gets no confirmation. The popup stays hidden and the list is
        ' rebound.
        If (r_user.ID <> 0) Then
            lb_confirm_delete_retailer_user.CommandArgument = r_user.ID
            lbl_confirm_delete_full_name.Text = String.Format("{0} {1}", Server.HtmlEncode(r_user.first_name), Server.HtmlEncode(r_user.surname))
            lbl_confirm_delete_email.Text = r_user.email
            pnl_confirm_delete_popup.Visible = True
        Else
            pnl_confirm_delete_popup.Visible = False
            populate_existing_retailer_users()
        End If
    End Sub
    Private Sub lb_confirm_delete_retailer_user_Click(sender As Object, e As EventArgs) Handles lb_confirm_delete_retailer_user.Click
        Dim c As LinkButton = sender
        Dim r_user As New user_base(c.CommandArgument, True)
        Dim ev As New events_controller
        ' The audit dataset is read before delete() so the trail records the user as it was. The
        ' audit is then actioned and cleared for this request.
        ev.prepare_audit(r_user.audit_dataset, e)
        r_user.delete()
        ev.action_audit(Nothing, e)
        ev.clear_audit(Nothing, e)
        populate_existing_retailer_users()
    End Sub
    Private Sub btn_edit_retailer_user_close_Click(sender As Object, e As EventArgs) Handles btn_edit_retailer_user_close.Click
        'close the edit panel
        Dim current_account_panel_id As String = item_id

        Dim ev As New events_controller
        'clear audit trail session variable
        ev.clear_audit(Nothing, e)

        'remove record level restrictions and reset lock values
        Dim r As New retailer(item_id, False)
        ' An empty timestamp and lock user 0 release the record for other users. This happens
        ' before no_changes_saved_click runs.
        r.lock_timestamp = ""
        r.lock_user_id = 0
        r.Save()

        'no changes to save, so fire click event direct
        ev.no_changes_saved_click(current_account_panel_id, e)
    End Sub
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        Dim _no_post_back As Boolean = False

        'get the control_id of the postback
        Dim c_id As String = getPostBackControlID()

        'it is conceivable that no control was involved
        If c_id.Length = 1 Then
            _no_post_back = True
        End If

        'form control postbacks are in the format "comtrol_id_formid"
        'test to see if the second half is numeric to determine that it is a form

        'also, the postbacks could be from repeated controls - so they will have
        'an additional first part as defined by the repeating list
        'It is possible that the c_id originated in this form, but from an updatepanel in the repeater
        'This will cause a lock issue for other users, so the c_id needs to be verified

        If _no_post_back = False Then
            Dim id_parts() As String = c_id.Split("_")
            ' Only ids with exactly two parts and a numeric second part clear the lock. For
            ' example "panel_42" clears it, while "btn_delete_retailer_user" has four parts and
            ' "auto" has one, so both keep the lock.
            If id_parts.Count = 2 Then
                If IsNumeric(id_parts(1)) = True Then
                    _no_post_back = True
                End If
            End If
        End If

        ' This clears the lock in the same way as the close button: an empty timestamp and lock
        ' user 0.
        If _no_post_back Then
            'remove record level restrictions and reset lock values
            Dim r As New retailer(item_id, False)
            r.lock_timestamp = ""
            r.lock_user_id = 0
            r.Save()
        End If
    End Sub
#End Region

#Region "  Private Subs and Functions  "
    Private Function getPostBackControlID() As String
        Dim ControlID As String
        Try
            Dim controlName As String
            Dim foundControl As Control
            Dim id As String
            Dim postControl As Control = Nothing

            ' handle controls that post back through __EVENTTARGET ...
            controlName = Page.Request.Params("__EVENTTARGET")
            ' Controls that post back through script, such as LinkButtons, name themselves in
            ' __EVENTTARGET.
            If (controlName IsNot Nothing) AndAlso (controlName <> String.Empty) Then
                postControl = Page.FindControl(controlName)
            Else
                ' handle Button and ImageButton controls ...
                id = String.Empty
                foundControl = Nothing

                ' Buttons and ImageButtons post their own name as a form field, so the first such
                ' field found is taken as the source.
                For Each ctl As String In Page.Request.Form
                    ' An ImageButton posts its name with ".x" and ".y" coordinate suffixes, so
                    ' those two characters are dropped before the lookup.
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        id = ctl.Substring(0, (ctl.Length - 2))
                        foundControl = Page.FindControl(id)
                    Else
                        foundControl = Page.FindControl(ctl)
                    End If

                    If TypeOf foundControl Is Button OrElse TypeOf foundControl Is ImageButton Then
                        postControl = foundControl
                        Exit For
                    End If
                Next
            End If
            ' If no posting control is found, postControl is Nothing and this throws. The catch
            ' then returns "auto".
            ControlID = postControl.ID
        Catch ex As Exception
            ControlID = "auto"
        End Try
        Return ControlID
    End Function
#End Region
End Class
