Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class prospective_retailers
    Inherits System.Web.UI.Page

#Region "properties"

    ''' <summary>
    ''' Kept in ViewState so the result of the first-load key check survives postbacks; it reads as
    ''' False until set.
    ''' </summary>
    Property request_valid As Boolean
        Get
            If Me.ViewState("request_valid") Is Nothing Then
                Return False
            Else
                Return Me.ViewState("request_valid")
            End If
        End Get
        Set(ByVal value As Boolean)
            Me.ViewState("request_valid") = value
        End Set
    End Property

    ''' <summary>
    ''' When True, build_review_table queries again instead of reusing the ViewState copy; the click
    ''' handlers set it after each change.
    ''' </summary>
    Property refresh_data As Boolean
        Get
            If Me.ViewState("refresh_data") Is Nothing Then
                Return False
            Else
                Return Me.ViewState("refresh_data")
            End If
        End Get
        Set(value As Boolean)
            ViewState("refresh_data") = value
        End Set
    End Property

    Property current_key As String
        Get
            If Me.ViewState("current_key") Is Nothing Then
                Return String.Empty
            Else
                Return Me.ViewState("current_key")
            End If
        End Get
        Set(value As String)
            ViewState("current_key") = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the logged-in user's asm_number rather than the user ID, and 0 when no valid key was
    ''' found.
    ''' </summary>
    Property current_asm_user_id As Integer
        Get
            If Me.ViewState("current_asm_user_id") Is Nothing Then
                Return 0
            Else
                Return Me.ViewState("current_asm_user_id")
            End If
        End Get
        Set(value As Integer)
            ViewState("current_asm_user_id") = value
        End Set
    End Property

    Property reload_data As Boolean
        Get
            If Me.ViewState("reload_data") Is Nothing Then
                Return False
            Else
                Return Me.ViewState("reload_data")
            End If
        End Get
        Set(value As Boolean)
            ViewState("reload_data") = value
        End Set
    End Property

    ''' <summary>
    ''' Stored in ViewState between postbacks, so retailer_collection must be serializable for
    ''' ViewState to persist it.
    ''' </summary>
    Property current_prospective_retailers As retailer_collection
        Get
            If Me.ViewState("current_prospective_retailers") Is Nothing Then
                Return Nothing
            Else
                Return CType(Me.ViewState("current_prospective_retailers"), retailer_collection)
            End If
        End Get
        Set(value As retailer_collection)
            ViewState("current_prospective_retailers") = value
        End Set
    End Property

    ''' <summary>
    ''' When never set, the getter works out the first day of the current month on each read, as
    ''' yyyy-MM-01; both extend handlers write this value to the retailer.
    ''' </summary>
    Property new_prospective_date As String
        Get
            If ViewState("new_prospective_date") Is Nothing Then
                Return String.Format("{0}-{1}-01", Year(Date.Now), Month(Date.Now).ToString("00"))
            Else
                Return ViewState("new_prospective_date")
            End If
        End Get
        Set(value As String)
            ViewState("new_prospective_date") = value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' The login check runs only on the first request, but set_screen_mode and build_review_table
    ''' run on every request, postbacks included.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not (IsPostBack) Then

            ' Both placeholders start hidden so that set_screen_mode can reveal exactly one of
            ' them.
            request_valid = False
            refresh_data = True
            ph_prospective_retailers_valid.Visible = False
            ph_prospective_retailers_invalid.Visible = False

            'check login key
            If Not IsNothing(Session("sydavia_asm_key")) AndAlso Not Session("sydavia_asm_key").ToString.Trim.Length = 0 Then

                ' The trimmed session key is kept in ViewState, and the user is looked up by it as
                ' an auto-login key.
                current_key = Session("sydavia_asm_key").ToString.Trim

                Dim asm_user As New user_base

                asm_user.get_user_by_auto_login_key(current_key, 1)

                ' A non-zero ID counts as a match; only then is the request valid and the ASM
                ' number recorded.
                If Not asm_user.ID = 0 Then

                    request_valid = True
                    ' If no user matched, this stays 0 and the review table is queried with ASM
                    ' number 0.
                    current_asm_user_id = asm_user.asm_number

                End If

            End If

        End If

        set_screen_mode()
        build_review_table()

    End Sub

    ''' <summary>
    ''' This only ever sets a placeholder to True; the reset to False happens on first load, and
    ''' later postbacks keep visibility through ViewState.
    ''' </summary>
    Sub set_screen_mode()

        If request_valid Then
            ph_prospective_retailers_valid.Visible = True
        Else
            ph_prospective_retailers_invalid.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Rebinds the repeater on every call but queries the database only when refresh_data is set or
    ''' no cached collection exists.
    ''' </summary>
    Sub build_review_table()

        'build collection of underlying grid data for this asm
        If refresh_data = True Or IsNothing(current_prospective_retailers) Then

            ' The search window is the whole previous calendar month, with the start as the first
            ' of that month in yyyy-MM-01 form.
            Dim current_date = DateAdd(DateInterval.Month, -1, Date.Now)
            Dim search_start_date = String.Format("{0}-{1}-01", Year(current_date), Month(current_date).ToString("00"))
            ' The end is found by adding one month to the start and stepping back one day, so a
            ' start of February 1 in a non-leap year gives February 28.
            Dim search_end_date_temp As Date = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, CDate(search_start_date)))
            Dim search_end_date = String.Format("{0}-{1}-{2}", Year(search_end_date_temp), Month(search_end_date_temp).ToString("00"), Day(search_end_date_temp).ToString("00"))

            Dim prospective_retailers As New retailer_collection

            prospective_retailers.get_prospective_retailers_by_user_asm_within_last_month(current_asm_user_id, search_start_date, search_end_date)

            current_prospective_retailers = New retailer_collection
            current_prospective_retailers = prospective_retailers

            ' After this, later postbacks bind from the ViewState copy without querying until a
            ' handler sets refresh_data again.
            refresh_data = False

        End If

        rpt_prospective_retailers.DataSource = current_prospective_retailers
        rpt_prospective_retailers.DataBind()

    End Sub

    ''' <summary>
    ''' Builds each repeater row: an encoded name, address and contact list, plus which remove and
    ''' extend buttons show, based on the retailer's three line flags.
    ''' </summary>
    Private Sub rpt_prospective_retailers_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_prospective_retailers.ItemDataBound

        Dim row_retailer As retailer = CType(e.Item.DataItem, retailer)

        'retailer name
        CType(e.Item.FindControl("lit_retailer_name"), Literal).Text = Server.HtmlEncode(row_retailer.name)

        'retailer address
        Dim retailer_address As String = String.Empty
        ' Each non-blank part is HTML-encoded and followed by <br>; the postcode gets none, so the
        ' trailing break is stripped only when the postcode is blank, e.g. "1 High St<br>" becomes
        ' "1 High St".
        If Not row_retailer.address_1.Trim.Length = 0 Then retailer_address &= Server.HtmlEncode(row_retailer.address_1.Trim) & "<br>"
        If Not row_retailer.address_2.Trim.Length = 0 Then retailer_address &= Server.HtmlEncode(row_retailer.address_2.Trim) & "<br>"
        If Not row_retailer.address_3.Trim.Length = 0 Then retailer_address &= Server.HtmlEncode(row_retailer.address_3.Trim) & "<br>"
        If Not row_retailer.address_4.Trim.Length = 0 Then retailer_address &= Server.HtmlEncode(row_retailer.address_4.Trim) & "<br>"
        If Not row_retailer.postcode.Trim.Length = 0 Then retailer_address &= Server.HtmlEncode(row_retailer.postcode.Trim)
        retailer_address = retailer_address.Trim
        If retailer_address.EndsWith("<br>") Then retailer_address = retailer_address.Substring(0, retailer_address.Length - 4)

        CType(e.Item.FindControl("lit_retailer_full_address"), Literal).Text = retailer_address

        'retailer contacts
        Dim users As New user_base_collection
        ' Runs a contact query for every row bound, so the number of lookups grows with the number
        ' of retailers listed.
        users.get_all_users_by_retailer_id(row_retailer.ID)

        Dim contact_names As String = String.Empty

        For Each user As user_base In users
            contact_names &= Server.HtmlEncode(user.screen_name) & "<br>"
        Next

        contact_names = contact_names.Trim
        ' Strips the final <br> so the list ends on a name; with no contacts, the literal is
        ' empty.
        If contact_names.EndsWith("<br>") Then contact_names = contact_names.Substring(0, contact_names.Length - 4)
        CType(e.Item.FindControl("lit_retailer_contact_names"), Literal).Text = contact_names

        'build buttons to remove prospective retailer from product lines and calc total removable lines
        Dim ph_remove_button_sydavia As PlaceHolder = CType(e.Item.FindControl("ph_remove_button_sydavia"), PlaceHolder)
        Dim ph_remove_button_km As PlaceHolder = CType(e.Item.FindControl("ph_remove_button_km"), PlaceHolder)
        Dim ph_remove_button_oblavik As PlaceHolder = CType(e.Item.FindControl("ph_remove_button_oblavik"), PlaceHolder)

        Dim btn_remove_sydavia As Button = CType(e.Item.FindControl("btn_remove_sydavia"), Button)
        Dim btn_remove_km As Button = CType(e.Item.FindControl("btn_remove_km"), Button)
        Dim btn_remove_oblavik As Button = CType(e.Item.FindControl("btn_remove_oblavik"), Button)

        ' Counts the lines on which the retailer is prospective; the id keeps only the last
        ' matching line, and it is used only when the count is 1.
        Dim applicable_removable_lines As Integer = 0
        Dim applicable_removable_line_id As String = String.Empty

        'Sydavia
        If row_retailer.sydavia_retailer = retailer.shop_types.prospective Then
            ' The retailer ID goes into CommandArgument, and the matching remove handler converts
            ' it back to an Integer.
            btn_remove_sydavia.CommandArgument = row_retailer.ID
            ph_remove_button_sydavia.Visible = True
            applicable_removable_line_id = "sydavia"
            applicable_removable_lines += 1
        Else
            ph_remove_button_sydavia.Visible = False
        End If

        'KM
        If row_retailer.km_retailer = retailer.shop_types.prospective Then
            btn_remove_km.CommandArgument = row_retailer.ID
            ph_remove_button_km.Visible = True
            applicable_removable_line_id = "km"
            applicable_removable_lines += 1
        Else
            ph_remove_button_km.Visible = False
        End If

        'OBLAVIK
        If row_retailer.oblavik_retailer = retailer.shop_types.prospective Then
            btn_remove_oblavik.CommandArgument = row_retailer.ID
            ph_remove_button_oblavik.Visible = True
            applicable_removable_line_id = "oblavik"
            applicable_removable_lines += 1
        Else
            ph_remove_button_oblavik.Visible = False
        End If

        'build extend buttons
        Dim btn_extend As Button = CType(e.Item.FindControl("btn_extend"), Button)
        Dim btn_extend_all As Button = CType(e.Item.FindControl("btn_extend_all"), Button)

        btn_extend.Visible = False
        btn_extend_all.Visible = False

        'if only 1 removable line, then only show the single extend button with option for that single retailer line selected
        If applicable_removable_lines = 1 Then

            ' Gives "line_id", e.g. "km_42"; btn_extend_Click splits on "_" and reads the ID from
            ' the second part, which works because none of the three line ids contains an
            ' underscore.
            btn_extend.CommandArgument = String.Format("{0}_{1}", applicable_removable_line_id, row_retailer.ID)
            btn_extend.Visible = True

        ElseIf applicable_removable_lines > 1
            btn_extend_all.CommandArgument = row_retailer.ID
            btn_extend_all.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Reloads the retailer named in CommandArgument and, if any line is still prospective, saves
    ''' new_prospective_date as its single retailer-wide prospective_date.
    ''' </summary>
    Protected Sub btn_extend_Click(sender As Object, e As EventArgs)

        Dim prospective_id_string As String = String.Empty
        Dim prospective_id As Integer = 0

        Dim btn As Button = CType(sender, Button)

        ' A bad argument (no "_" or a non-numeric ID) or a failing load or save is caught here and
        ' shown to the user as a browser alert.
        Try
            Dim product_id_string As String = btn.CommandArgument.Split("_")(0).ToString
            ' Assigning the string to an Integer relies on implicit conversion, which throws for
            ' non-numeric text; the Catch below handles that.
            prospective_id = btn.CommandArgument.Split("_")(1).ToString

            Dim current_prospective_retailer As New retailer(prospective_id, False)

            'extend selected line
            If Not current_prospective_retailer.ID = 0 Then

                If current_prospective_retailer.sydavia_retailer = retailer.shop_types.prospective Or current_prospective_retailer.km_retailer = retailer.shop_types.prospective Or current_prospective_retailer.oblavik_retailer = retailer.shop_types.prospective Then

                    current_prospective_retailer.prospective_date = new_prospective_date

                    current_prospective_retailer.Save()

                End If

            End If

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(up_prospective_retailers, up_prospective_retailers.GetType(), "extend_error", "alert('The prospective retailer could not be extended.');", True)
        End Try


        ' Refreshes whether or not the extend succeeded, so the table always shows stored data.
        refresh_data = True
        build_review_table()

    End Sub

    ''' <summary>
    ''' Same as btn_extend_Click, except CommandArgument holds only the ID; the same retailer-wide
    ''' date is written.
    ''' </summary>
    Protected Sub btn_extend_all_Click(sender As Object, e As EventArgs)

        Dim prospective_id As Integer = 0

        Dim btn As Button = CType(sender, Button)

        Try
            prospective_id = btn.CommandArgument.ToString

            Dim current_prospective_retailer As New retailer(prospective_id, False)

            'extend *all* lines
            If Not current_prospective_retailer.ID = 0 Then

                If current_prospective_retailer.sydavia_retailer = retailer.shop_types.prospective Or current_prospective_retailer.km_retailer = retailer.shop_types.prospective Or current_prospective_retailer.oblavik_retailer = retailer.shop_types.prospective Then

                    current_prospective_retailer.prospective_date = new_prospective_date

                    current_prospective_retailer.Save()

                End If

            End If

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(up_prospective_retailers, up_prospective_retailers.GetType(), "extend_all_error", "alert('The prospective retailer could not be extended.');", True)
        End Try


        refresh_data = True
        build_review_table()

    End Sub

    ''' <summary>
    ''' Clears the sydavia flag, saves, rebuilds permissions from the new flags, then may delete the
    ''' retailer entirely if it now has no lines.
    ''' </summary>
    Protected Sub btn_remove_sydavia_Click(sender As Object, e As EventArgs)


        Dim prospective_id As Integer = 0

        ' This handler has no Try, so a non-numeric argument raises an unhandled exception instead
        ' of an alert.
        prospective_id = CType(sender, Button).CommandArgument.ToString

        Dim current_prospective_retailer As New retailer(prospective_id, False)

        'remove prospective retailer from sydavia products line
        If Not current_prospective_retailer.ID = 0 Then

            If current_prospective_retailer.sydavia_retailer = retailer.shop_types.prospective Then
                current_prospective_retailer.sydavia_retailer = 0

                ' The save must come before delete_retailer_without_roles, which reloads the
                ' retailer by ID and checks the stored flags.
                current_prospective_retailer.Save()

                'remove library permissions
                update_library_permissions(current_prospective_retailer)

                'delete any contacts that no longer need to be retained
                delete_retailer_without_roles(current_prospective_retailer.ID)

            End If

        End If

        refresh_data = True
        build_review_table()

    End Sub

    ''' <summary>
    ''' Same flow as btn_remove_sydavia_Click, for the km flag.
    ''' </summary>
    Protected Sub btn_remove_km_Click(sender As Object, e As EventArgs)

        Dim prospective_id As Integer = 0

        prospective_id = CType(sender, Button).CommandArgument.ToString

        Dim current_prospective_retailer As New retailer(prospective_id, False)

        'remove prospective retailer from km products line
        If Not current_prospective_retailer.ID = 0 Then

            If current_prospective_retailer.km_retailer = retailer.shop_types.prospective Then
                current_prospective_retailer.km_retailer = 0

                current_prospective_retailer.Save()

                'remove library permissions
                update_library_permissions(current_prospective_retailer)

                'delete any contacts that no longer need to be retained
                delete_retailer_without_roles(current_prospective_retailer.ID)

            End If


        End If

        refresh_data = True
        build_review_table()

    End Sub

    ''' <summary>
    ''' Same flow as btn_remove_sydavia_Click, for the oblavik flag.
    ''' </summary>
    Protected Sub btn_remove_oblavik_Click(sender As Object, e As EventArgs)

        Dim prospective_id As Integer = 0

        prospective_id = CType(sender, Button).CommandArgument.ToString

        Dim current_prospective_retailer As New retailer(prospective_id, False)

        'remove prospective retailer from oblavik products line
        If Not current_prospective_retailer.ID = 0 Then

            If current_prospective_retailer.oblavik_retailer = retailer.shop_types.prospective Then
                current_prospective_retailer.oblavik_retailer = 0

                current_prospective_retailer.Save()

                'remove library permissions
                update_library_permissions(current_prospective_retailer)

                'delete any contacts that no longer need to be retained
                delete_retailer_without_roles(current_prospective_retailer.ID)

            End If


        End If

        refresh_data = True
        build_review_table()

    End Sub

    ''' <summary>
    ''' Passes the retailer's current flags, so a line just set to 0 gets default permissions for 0.
    ''' </summary>
    Sub update_library_permissions(ByVal target_retailer As retailer)

        Dim new_library_permissions As New library_permission_collection
        new_library_permissions.create_default_library_permissions(target_retailer.ID, target_retailer.sydavia_retailer, target_retailer.km_retailer, target_retailer.oblavik_retailer)

    End Sub

    ''' <summary>
    ''' Reloads the retailer by ID and deletes it, with all its contacts, only when all three line
    ''' flags are 0 and prospective_date parses as a date.
    ''' </summary>
    Sub delete_retailer_without_roles(ByVal target_retailer_id As Integer)

        Dim target_retailer As New retailer(target_retailer_id, False)

        If Not target_retailer.ID = 0 Then

            ' Because And does not short-circuit, all four conditions are evaluated every time.
            If target_retailer.sydavia_retailer = 0 And target_retailer.km_retailer = 0 And target_retailer.oblavik_retailer = 0 And IsDate(target_retailer.prospective_date) Then

                'remove values from library permissions
                update_library_permissions(target_retailer)

                'delete any contacts that need to be deleted
                Dim contacts As New user_base_collection
                contacts.get_all_users_by_retailer_id(target_retailer.ID)

                For Each contact As user_base In contacts
                    contact.delete()
                Next

                ' The retailer record is deleted last, after its permissions and contacts.
                target_retailer.Delete()

            End If

        End If

    End Sub

End Class
