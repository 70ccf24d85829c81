''' <summary>
''' For the finish whose id is in item_id, lists each product family that has product ranges in that
''' finish, and clears the finish's lock fields when the form closes. Page_Load keeps the hidden
''' lock timestamp and binds the family repeater, whose ItemDataBound handler runs one range query
''' per family with item_id, so item_id must be set before Load runs. The close button clears the
''' audit, blanks the lock fields and saves, then calls no_changes_saved_click. Page_Unload runs on
''' every request and blanks the lock fields again only when getPostBackControlID returns an ID of a
''' particular shape.
''' </summary>
Public Class admin_finish_products_form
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

        ' Only a value that does not parse as a date is replaced, so once the hidden field holds a
        ' date, its posted value survives later postbacks and locked_timestamp is ignored.
        If Not IsDate(hf_native_lock_timestamp.Value) Then
            hf_native_lock_timestamp.Value = locked_timestamp
        End If

        populate_finish_products()
    End Sub

    Sub populate_finish_products()
        Dim these_product_families As New product_family_collection
        these_product_families.get_all_index_items()

        rpt_product_families.DataSource = these_product_families
        rpt_product_families.DataBind()
    End Sub

    Private Sub rpt_product_families_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_product_families.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim this_product_family As product_family = e.Item.DataItem
            Dim these_products As New product_collection
            ' Ranges are filtered by this family's ID and by item_id as the finish id; an empty
            ' table means the family has no products in this finish, and its row is hidden.
            Dim these_ranges As DataTable = these_products.get_all_products_range_unique_by_product_family_and_finish_id_dt(this_product_family.ID, item_id)

            If these_ranges.Rows.Count <> 0 Then
                CType(e.Item.FindControl("lit_product_family_name"), Literal).Text = this_product_family.name

                Dim rpt_ranges As Repeater = e.Item.FindControl("rpt_ranges")
                rpt_ranges.DataSource = these_ranges
                rpt_ranges.DataBind()
            Else
                e.Item.Visible = False
            End If
        End If
    End Sub

    Private Sub btn_edit_finish_products_close_Click(sender As Object, e As EventArgs) Handles btn_edit_finish_products_close.Click
        ' The integer id is turned into its decimal text, so 42 becomes "42", before it is passed
        ' to no_changes_saved_click.
        Dim this_item_id As String = item_id

        Dim events_controls As New events_controller
        events_controls.clear_audit(Nothing, e)
        Dim this_finish = New finish(item_id, False)
        ' An empty timestamp and user id 0 are written together and persisted by Save, the same
        ' pair Page_Unload writes.
        this_finish.lock_timestamp = ""
        this_finish.lock_user_id = 0
        this_finish.Save()
        events_controls.no_changes_saved_click(this_item_id, e)
    End Sub

    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        'Need to figure out what control clicked, if the cancel button was completely clicked the cancel lock on control
        'click event close, if off form unlock only
        Dim close_active As Boolean = False
        Dim control_id As String = getPostBackControlID()
        ' A single-character ID counts as a close, while the fallback "auto" has four characters
        ' and never does.
        If control_id.Length = 1 Then
            close_active = True
        End If
        If close_active = False Then
            ' An ID that splits on underscores into exactly two parts with a numeric second part
            ' also counts, so "x_3" qualifies, but "btn_edit_finish_products_close" gives five
            ' parts and is left to its own click handler.
            Dim control_split() As String = control_id.Split("_")
            If control_split.Count = 2 Then
                If IsNumeric(control_split(1)) Then
                    close_active = True
                End If
            End If
        End If
        If close_active Then
            Dim this_finish = New finish(item_id, False)
            this_finish.lock_timestamp = ""
            this_finish.lock_user_id = 0
            this_finish.Save()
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
                control = Page.FindControl(controlName)
            Else
                ' if __EVENTTARGET is null, the control is a button type and we need to
                ' iterate over the form collection to find it
                Dim ctrlStr As String = String.Empty
                Dim c As Control = Nothing
                ' Plain buttons post only their own name as a form key, so the first key that
                ' resolves to a Button or ImageButton is taken as the sender.
                For Each ctl As String In Page.Request.Form
                    ' handle ImageButton controls ...
                    If (ctl.EndsWith(".x") OrElse ctl.EndsWith(".y")) Then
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

            ' On a first GET there is no event target and no button key, so control stays Nothing,
            ' reading its ID throws, and the Catch returns "auto".
            getPostBackControlID = control.ID
        Catch ex As Exception
            getPostBackControlID = "auto"
        End Try
    End Function
End Class
