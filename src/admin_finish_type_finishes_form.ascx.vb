''' <summary>
''' For the finish type whose id is in item_id, lists its finishes, and clears the finish type's
''' lock fields when the form closes. Page_Load keeps the hidden lock timestamp and binds the finish
''' repeater from a query keyed by item_id. The close button clears the audit, blanks the lock
''' timestamp and user id, saves, then calls no_changes_saved_click. Page_Unload asks
''' getPostBackControlID which control posted and blanks the lock fields again for IDs of a
''' particular shape.
''' </summary>
Public Class admin_finish_type_finishes_form
    Inherits System.Web.UI.UserControl

    Public Property form_error As Boolean
    Public _item_id As Integer
    Public Property item_id As Integer
        Get
            Return _item_id
        End Get
        Set(value As Integer)
            _item_id = value
        End Set
    End Property

    Public _locked_timestamp As String
    Public Property locked_timestamp As String
        Get
            Return _locked_timestamp
        End Get
        Set(value As String)
            _locked_timestamp = value
        End Set
    End Property

    Public _save_mode As Integer
    Public Property save_mode As Integer
        Get
            Return _save_mode
        End Get
        Set(value As Integer)
            _save_mode = value
        End Set
    End Property

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        save_mode = 1

        ' A posted value that already parses as a date is kept, so locked_timestamp only seeds the
        ' field while it holds no date.
        If Not IsDate(hf_native_lock_timestamp.Value) Then
            hf_native_lock_timestamp.Value = locked_timestamp
        End If

        populate_finish_type_finishes()
    End Sub

    Sub populate_finish_type_finishes()
        Dim these_finishes As New finish_collection
        ' item_id is used here as the finish type id, so it must be set before Load runs.
        these_finishes.get_all_finishes_by_finish_type_id_order_by_name_code(item_id)

        rpt_finishes.DataSource = these_finishes
        rpt_finishes.DataBind()
    End Sub

    Private Sub btn_edit_finish_type_finishes_close_Click(sender As Object, e As EventArgs) Handles btn_edit_finish_type_finishes_close.Click
        ' The integer id is passed on as its decimal text, so 7 becomes "7".
        Dim this_item_id As String = item_id

        Dim events_controls As New events_controller
        events_controls.clear_audit(Nothing, e)
        Dim this_finish_type = New finish_type(item_id, False)
        ' An empty timestamp and user id 0 are persisted by Save, the same pair Page_Unload
        ' writes.
        this_finish_type.lock_timestamp = ""
        this_finish_type.lock_user_id = 0
        this_finish_type.Save()
        events_controls.no_changes_saved_click(this_item_id, e)
    End Sub

    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        'Need to figure out what control clicked, if the cancel button was completely clicked the cancel lock on control
        'click event close, if off form unlock only
        Dim close_active As Boolean = False
        Dim control_id As String = getPostBackControlID()
        ' A one-character ID triggers the clearing; "auto", returned when no sender is found, has
        ' four characters and does not.
        If control_id.Length = 1 Then
            close_active = True
        End If
        If close_active = False Then
            ' Two underscore parts with a numeric tail, such as "x_5", also trigger it, while
            ' "btn_edit_finish_type_finishes_close" splits into six parts and does not.
            Dim control_split() As String = control_id.Split("_")
            If control_split.Count = 2 Then
                If IsNumeric(control_split(1)) Then
                    close_active = True
                End If
            End If
        End If
        If close_active Then
            Dim this_finish_type = New finish_type(item_id, False)
            this_finish_type.lock_timestamp = ""
            this_finish_type.lock_user_id = 0
            this_finish_type.Save()
        End If
    End Sub

    ' gets the ID of the control that posted back
    Private Function getPostBackControlID() As String
        Try
            Dim control As Control = Nothing
            ' first we will check the "__EVENTTARGET" because if post back made by the controls
            ' which used "_doPostBack" function also available in Request.Form collection.
            Dim controlName As String = Page.Request.Params("__EVENTTARGET")
            If ((Not (controlName) Is Nothing) _
                        AndAlso (controlName <> String.Empty)) Then
                ' A postback raised through script names its sender in __EVENTTARGET, so that name
                ' is looked up directly.
                control = Page.FindControl(controlName)
            Else
                ' if __EVENTTARGET is null, the control is a button type and we need to
                ' iterate over the form collection to find it
                Dim ctrlStr As String = String.Empty
                Dim c As Control = Nothing
                For Each ctl As String In Page.Request.Form
                    ' handle ImageButton controls ...
                    If (ctl.EndsWith(".x") OrElse ctl.EndsWith(".y")) Then
                        ' ImageButton keys end in ".x" or ".y", so those two characters are
                        ' dropped before FindControl.
                        ctrlStr = ctl.Substring(0, (ctl.Length - 2))
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If

                    If ((TypeOf c Is System.Web.UI.WebControls.Button) _
                                OrElse (TypeOf c Is System.Web.UI.WebControls.ImageButton)) Then
                        control = c
                        Exit For
                    End If
                Next
            End If

            ' If no Button or ImageButton key matched, control is still Nothing, reading its ID
            ' throws, and the function returns "auto".
            getPostBackControlID = control.ID
        Catch ex As Exception
            getPostBackControlID = "auto"
        End Try
    End Function
End Class
