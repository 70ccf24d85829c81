' Lets a retailer who opened a link carrying an update token review and edit their stored details,
' then submits the edits as a pending suggestion and emails a summary with accept and decline
' links. On the first request, Page_Load looks up the pending retailer record by the token from
' the route. It fills the form and snapshots every loaded value into the ViewState-backed
' original_* properties. On postback, btn_submit_details_Click reloads that record by the token
' kept in ViewState, overwrites it with the trimmed form values under a fresh GUID token, saves
' it, and marks the main retailer record as awaiting acceptance. It then pairs each field's new
' value with a 0/1 flag from is_item_updated, comparing against the snapshot, and hands that list
' and both links to the emailer.
Imports System.Web
Public Class retailer_update_details
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Token that identifies the pending record behind this page. It is set from the route on the
    ''' first load and read back on every postback, because ViewState is the only place it survives
    ''' between requests.
    ''' </summary>
    Public Property current_update_token() As String
        Get
            If Me.ViewState("current_update_token") Is Nothing Then
                ' With no entry yet, the Integer 0 is implicitly converted, so the getter yields
                ' the string "0" rather than Nothing or an empty string; every property in this
                ' class follows the same pattern.
                Return 0
            Else
                ' ViewState hands back Object, so the stored value is cast back to String before
                ' returning.
                Return CType(Me.ViewState("current_update_token"), String)
            End If
        End Get

        Set(ByVal value As String)
            ' Whatever is assigned here is serialized into the page's ViewState and comes back on
            ' the next postback of this page only.
            Me.ViewState("current_update_token") = value
        End Set
    End Property
    ''' <summary>
    ''' Snapshot of the name as first loaded, compared on submit with the edited value to set that
    ''' field's changed flag; each original_* property below does the same for its own field.
    ''' </summary>
    Public Property original_name() As String
        Get
            If Me.ViewState("original_name") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_name"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_name") = value
        End Set
    End Property
    Public Property original_trading_name() As String
        Get
            If Me.ViewState("original_trading_name") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_trading_name"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_trading_name") = value
        End Set
    End Property
    Public Property original_address_1() As String
        Get
            If Me.ViewState("original_address_1") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_address_1"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_address_1") = value
        End Set
    End Property
    Public Property original_address_2() As String
        Get
            If Me.ViewState("original_address_2") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_address_2"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_address_2") = value
        End Set
    End Property
    Public Property original_address_3() As String
        Get
            If Me.ViewState("original_address_3") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_address_3"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_address_3") = value
        End Set
    End Property
    Public Property original_address_4() As String
        Get
            If Me.ViewState("original_address_4") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_address_4"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_address_4") = value
        End Set
    End Property
    Public Property original_postcode() As String
        Get
            If Me.ViewState("original_postcode") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_postcode"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_postcode") = value
        End Set
    End Property
    Public Property original_country() As String
        Get
            If Me.ViewState("original_country") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_country"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_country") = value
        End Set
    End Property
    Public Property original_email() As String
        Get
            If Me.ViewState("original_email") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_email"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_email") = value
        End Set
    End Property
    Public Property original_telephone() As String
        Get
            If Me.ViewState("original_telephone") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_telephone"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_telephone") = value
        End Set
    End Property
    ''' <summary>
    ''' The seven weekday hours snapshots hold free text, one per day from Mon to Sun, and are
    ''' compared as plain strings with no parsing of times.
    ''' </summary>
    Public Property original_retailer_hours_Mon() As String
        Get
            If Me.ViewState("original_retailer_hours_Mon") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_retailer_hours_Mon"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_retailer_hours_Mon") = value
        End Set
    End Property
    Public Property original_retailer_hours_Tue() As String
        Get
            If Me.ViewState("original_retailer_hours_Tue") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_retailer_hours_Tue"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_retailer_hours_Tue") = value
        End Set
    End Property
    Public Property original_retailer_hours_Wed() As String
        Get
            If Me.ViewState("original_retailer_hours_Wed") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_retailer_hours_Wed"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_retailer_hours_Wed") = value
        End Set
    End Property
    Public Property original_retailer_hours_Thur() As String
        Get
            If Me.ViewState("original_retailer_hours_Thur") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_retailer_hours_Thur"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_retailer_hours_Thur") = value
        End Set
    End Property
    Public Property original_retailer_hours_Fri() As String
        Get
            If Me.ViewState("original_retailer_hours_Fri") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_retailer_hours_Fri"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_retailer_hours_Fri") = value
        End Set
    End Property
    Public Property original_retailer_hours_Sat() As String
        Get
            If Me.ViewState("original_retailer_hours_Sat") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_retailer_hours_Sat"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_retailer_hours_Sat") = value
        End Set
    End Property
    Public Property original_retailer_hours_Sun() As String
        Get
            If Me.ViewState("original_retailer_hours_Sun") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_retailer_hours_Sun"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_retailer_hours_Sun") = value
        End Set
    End Property
    ''' <summary>
    ''' Last snapshot in the set; together with the seventeen above it covers every editable field
    ''' on the form.
    ''' </summary>
    Public Property original_description() As String
        Get
            If Me.ViewState("original_description") Is Nothing Then
                Return 0
            Else
                Return CType(Me.ViewState("original_description"), String)
            End If
        End Get

        Set(ByVal value As String)
            Me.ViewState("original_description") = value
        End Set
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Setup runs only on the first request, because Load fires before the click handler on a
        ' postback and refilling the text boxes here would overwrite the user's edits before they
        ' are saved.
        If Not IsPostBack Then
            ' With no update_token in the route there is nothing to look up, so the
            ' invalid-request panel is shown instead of the form.
            If Not IsNothing(Page.RouteData.Values("update_token")) Then
                ' The route value is an Object and is converted to String on assignment; keeping
                ' it in ViewState lets the submit handler reload the same record later.
                current_update_token = Page.RouteData.Values("update_token")
                Dim temp_ret As New temp_retailer
                temp_ret.get_temp_retailer_by_update_token(current_update_token, False)
                ' A retailer_id of 0 after the lookup is taken to mean no matching pending record,
                ' and the form stays hidden.
                If temp_ret.retailer_id <> 0 Then
                    ' The form panel is shown only on this branch, so the submit button can only
                    ' be reached after a successful lookup.
                    pnl_update_details_form.Visible = True
                    tb_edit_retailer_name.Text = temp_ret.name
                    tb_edit_retailer_trading_name.Text = temp_ret.trading_name
                    tb_edit_retailer_address_1.Text = temp_ret.address_1
                    tb_edit_retailer_address_2.Text = temp_ret.address_2
                    tb_edit_retailer_address_3.Text = temp_ret.address_3
                    tb_edit_retailer_address_4.Text = temp_ret.address_4
                    tb_edit_retailer_postcode.Text = temp_ret.postcode
                    tb_edit_retailer_country.Text = temp_ret.country
                    tb_edit_retailer_email.Text = temp_ret.email
                    tb_edit_retailer_telephone.Text = temp_ret.telephone
                    tb_edit_retailer_hours_Mon.Text = temp_ret.opening_hours_Mon
                    tb_edit_retailer_hours_Tue.Text = temp_ret.opening_hours_Tue
                    tb_edit_retailer_hours_Wed.Text = temp_ret.opening_hours_Wed
                    tb_edit_retailer_hours_Thur.Text = temp_ret.opening_hours_Thur
                    tb_edit_retailer_hours_Fri.Text = temp_ret.opening_hours_Fri
                    tb_edit_retailer_hours_Sat.Text = temp_ret.opening_hours_Sat
                    tb_edit_retailer_hours_Sun.Text = temp_ret.opening_hours_Sun
                    tb_edit_retailer_description.Text = temp_ret.description

                    'set the original fields
                    original_name = temp_ret.name
                    ' These snapshots must be taken on this first load, since on postback the text
                    ' boxes already hold edited text and the loaded values would be lost.
                    original_trading_name = temp_ret.trading_name
                    original_address_1 = temp_ret.address_1
                    original_address_2 = temp_ret.address_2
                    original_address_3 = temp_ret.address_3
                    original_address_4 = temp_ret.address_4
                    original_postcode = temp_ret.postcode
                    original_country = temp_ret.country
                    original_email = temp_ret.email
                    original_telephone = temp_ret.telephone
                    original_retailer_hours_Mon = temp_ret.opening_hours_Mon
                    original_retailer_hours_Tue = temp_ret.opening_hours_Tue
                    original_retailer_hours_Wed = temp_ret.opening_hours_Wed
                    original_retailer_hours_Thur = temp_ret.opening_hours_Thur
                    original_retailer_hours_Fri = temp_ret.opening_hours_Fri
                    original_retailer_hours_Sat = temp_ret.opening_hours_Sat
                    original_retailer_hours_Sun = temp_ret.opening_hours_Sun
                    original_description = temp_ret.description
                Else
                    pnl_invalid_request.Visible = True
                End If
            Else
                pnl_invalid_request.Visible = True
            End If
        End If


    End Sub

    Private Sub btn_submit_details_Click(sender As Object, e As EventArgs) Handles btn_submit_details.Click

        'get our details over to a temp object
        Dim temp_retailer_data As New temp_retailer
        ' Reloads by the token kept in ViewState so the object starts from the stored record and
        ' only the fields listed below are overwritten; this depends on Page_Load having set the
        ' token on the first request.
        temp_retailer_data.get_temp_retailer_by_update_token(current_update_token, False)

        'create a new update token

        Dim retailer_details_update_token As String = System.Guid.NewGuid.ToString

        temp_retailer_data.retailer_id = temp_retailer_data.retailer_id
        ' The new token is assigned before update_temp_retailer runs, so it is saved together with
        ' the edited values and matches the links built further down.
        temp_retailer_data.update_token = retailer_details_update_token

        'now run over the form fields
        temp_retailer_data.name = tb_edit_retailer_name.Text.Trim
        ' Every form value is trimmed, so "  High Street " is saved as "High Street".
        temp_retailer_data.trading_name = tb_edit_retailer_trading_name.Text.Trim
        temp_retailer_data.address_1 = tb_edit_retailer_address_1.Text.Trim
        temp_retailer_data.address_2 = tb_edit_retailer_address_2.Text.Trim
        temp_retailer_data.address_3 = tb_edit_retailer_address_3.Text.Trim
        temp_retailer_data.address_4 = tb_edit_retailer_address_4.Text.Trim
        temp_retailer_data.postcode = tb_edit_retailer_postcode.Text.Trim
        temp_retailer_data.country = tb_edit_retailer_country.Text.Trim
        temp_retailer_data.email = tb_edit_retailer_email.Text.Trim
        temp_retailer_data.telephone = tb_edit_retailer_telephone.Text.Trim
        temp_retailer_data.opening_hours_Mon = tb_edit_retailer_hours_Mon.Text.Trim
        temp_retailer_data.opening_hours_Tue = tb_edit_retailer_hours_Tue.Text.Trim
        temp_retailer_data.opening_hours_Wed = tb_edit_retailer_hours_Wed.Text.Trim
        temp_retailer_data.opening_hours_Thur = tb_edit_retailer_hours_Thur.Text.Trim
        temp_retailer_data.opening_hours_Fri = tb_edit_retailer_hours_Fri.Text.Trim
        temp_retailer_data.opening_hours_Sat = tb_edit_retailer_hours_Sat.Text.Trim
        temp_retailer_data.opening_hours_Sun = tb_edit_retailer_hours_Sun.Text.Trim
        temp_retailer_data.description = tb_edit_retailer_description.Text.Trim


        ' The pending record is saved first. The later status change and email then always refer
        ' to data that is already stored.
        temp_retailer_data.update_temp_retailer()

        ' Loads the main retailer by the pending record's retailer_id; only its timestamp and
        ' status are changed here, while the suggested values stay on the pending record.
        Dim original_retailer As New retailer(temp_retailer_data.retailer_id, False)
        ' The custom format uses HH, a 24-hour clock, so two in the afternoon is written as 14
        ' with no AM/PM marker.
        original_retailer.update_details_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
        ' Setting this status, then calling Save, is what flags the main record as having a
        ' suggestion awaiting acceptance.
        original_retailer.update_details_status = retailer.update_details_statuses.ret_suggested_updates_awaiting_acceptance 'designate the type of update
        original_retailer.Save()

        'email our confirmation
        Dim details_changed As New List(Of List(Of String))

        ' Each inner list is [flag, new value]: the Integer from is_item_updated becomes "0" or
        ' "1" when added to this string list. For example, an original of "Smith Ltd" and a new
        ' value of "Smith Limited" give {"1", "Smith Limited"}.
        Dim name_updated As New List(Of String)
        name_updated.Add(is_item_updated(original_name, temp_retailer_data.name))
        name_updated.Add(temp_retailer_data.name)
        details_changed.Add(name_updated)

        Dim trading_name_updated As New List(Of String)
        trading_name_updated.Add(is_item_updated(original_trading_name, temp_retailer_data.trading_name))
        trading_name_updated.Add(temp_retailer_data.trading_name)
        details_changed.Add(trading_name_updated)

        Dim address_1_updated As New List(Of String)
        address_1_updated.Add(is_item_updated(original_address_1, temp_retailer_data.address_1))
        address_1_updated.Add(temp_retailer_data.address_1)
        details_changed.Add(address_1_updated)

        Dim address_2_updated As New List(Of String)
        address_2_updated.Add(is_item_updated(original_address_2, temp_retailer_data.address_2))
        address_2_updated.Add(temp_retailer_data.address_2)
        details_changed.Add(address_2_updated)

        Dim address_3_updated As New List(Of String)
        address_3_updated.Add(is_item_updated(original_address_3, temp_retailer_data.address_3))
        address_3_updated.Add(temp_retailer_data.address_3)
        details_changed.Add(address_3_updated)

        Dim address_4_updated As New List(Of String)
        address_4_updated.Add(is_item_updated(original_address_4, temp_retailer_data.address_4))
        address_4_updated.Add(temp_retailer_data.address_4)
        details_changed.Add(address_4_updated)

        Dim postcode_updated As New List(Of String)
        postcode_updated.Add(is_item_updated(original_postcode, temp_retailer_data.postcode))
        postcode_updated.Add(temp_retailer_data.postcode)
        details_changed.Add(postcode_updated)

        Dim country_updated As New List(Of String)
        country_updated.Add(is_item_updated(original_country, temp_retailer_data.country))
        country_updated.Add(temp_retailer_data.country)
        details_changed.Add(country_updated)

        Dim email_updated As New List(Of String)
        email_updated.Add(is_item_updated(original_email, temp_retailer_data.email))
        email_updated.Add(temp_retailer_data.email)
        details_changed.Add(email_updated)

        Dim telephone_updated As New List(Of String)
        telephone_updated.Add(is_item_updated(original_telephone, temp_retailer_data.telephone))
        telephone_updated.Add(temp_retailer_data.telephone)
        details_changed.Add(telephone_updated)

        Dim opening_hours_Mon_updated As New List(Of String)
        ' The hours entries compare against the original_retailer_hours_* snapshots, so a day left
        ' untouched gives a flag of "0".
        opening_hours_Mon_updated.Add(is_item_updated(original_retailer_hours_Mon, temp_retailer_data.opening_hours_Mon))
        opening_hours_Mon_updated.Add(temp_retailer_data.opening_hours_Mon)
        details_changed.Add(opening_hours_Mon_updated)

        Dim opening_hours_Tue_updated As New List(Of String)
        opening_hours_Tue_updated.Add(is_item_updated(original_retailer_hours_Tue, temp_retailer_data.opening_hours_Tue))
        opening_hours_Tue_updated.Add(temp_retailer_data.opening_hours_Tue)
        details_changed.Add(opening_hours_Tue_updated)

        Dim opening_hours_Wed_updated As New List(Of String)
        opening_hours_Wed_updated.Add(is_item_updated(original_retailer_hours_Wed, temp_retailer_data.opening_hours_Wed))
        opening_hours_Wed_updated.Add(temp_retailer_data.opening_hours_Wed)
        details_changed.Add(opening_hours_Wed_updated)

        Dim opening_hours_Thur_updated As New List(Of String)
        opening_hours_Thur_updated.Add(is_item_updated(original_retailer_hours_Thur, temp_retailer_data.opening_hours_Thur))
        opening_hours_Thur_updated.Add(temp_retailer_data.opening_hours_Thur)
        details_changed.Add(opening_hours_Thur_updated)

        Dim opening_hours_Fri_updated As New List(Of String)
        opening_hours_Fri_updated.Add(is_item_updated(original_retailer_hours_Fri, temp_retailer_data.opening_hours_Fri))
        opening_hours_Fri_updated.Add(temp_retailer_data.opening_hours_Fri)
        details_changed.Add(opening_hours_Fri_updated)

        Dim opening_hours_Sat_updated As New List(Of String)
        opening_hours_Sat_updated.Add(is_item_updated(original_retailer_hours_Sat, temp_retailer_data.opening_hours_Sat))
        opening_hours_Sat_updated.Add(temp_retailer_data.opening_hours_Sat)
        details_changed.Add(opening_hours_Sat_updated)

        Dim opening_hours_Sun_updated As New List(Of String)
        opening_hours_Sun_updated.Add(is_item_updated(original_retailer_hours_Sun, temp_retailer_data.opening_hours_Sun))
        opening_hours_Sun_updated.Add(temp_retailer_data.opening_hours_Sun)
        details_changed.Add(opening_hours_Sun_updated)

        Dim description_updated As New List(Of String)
        description_updated.Add(is_item_updated(original_description, temp_retailer_data.description))
        description_updated.Add(temp_retailer_data.description)
        ' details_changed ends with 18 pairs in a fixed order, name first and description last.
        ' The pairs carry no field names, so each field is known only by its position, and a new
        ' field needs a pair added in the matching place.
        details_changed.Add(description_updated)

        ' Both links embed the newly generated token, not the one that came in on the route, so
        ' they point at the record as just saved.
        Dim accept_confirm_url As String = System.String.Format("https://www.retailer-portal.example/Retailer/AcceptUpdate/{0}", retailer_details_update_token)
        Dim decline_confirm_url As String = System.String.Format("https://www.retailer-portal.example/Retailer/DeclineUpdate/{0}", retailer_details_update_token)

        ' The accept link is at index 0 and the decline link at index 1.
        Dim accept_decline_array As String() = {accept_confirm_url, decline_confirm_url}

        Dim emailer_tool As New emailer
        ' The template path is resolved from the site root with MapPath before the body is built
        ' from it, the two links and the change list.
        emailer_tool.construct_email_body_retailer_update_details_confirm(Server.MapPath("/email_templates/sydavia_update_details_confirm.html"), accept_decline_array, details_changed)
        emailer_tool.recipients = "updates@retailer-portal.example"
        ' On a send failure the pending data and the review status are already saved. The form
        ' stays shown under the new token so the retailer can submit again.
        Try
            ' A False return leaves the form visible. The record was saved under the new token, so
            ' the token is switched to it and the next submit reloads the record by that value.
            If Not emailer_tool.send_email(0) Then
                current_update_token = retailer_details_update_token
                Exit Sub
            End If
        Catch ex As Exception

        End Try
        ' The form is hidden and the confirmation shown once the email was sent.
        pnl_update_details_form.Visible = False
        ' The confirmation panel replaces the form, so the submit button is no longer shown for
        ' this page.
        pnl_update_details_confirmation.Visible = True
    End Sub

    ''' <summary>
    ''' Returns 1 when the strings differ and 0 when they are equal. VB string comparison treats
    ''' Nothing as an empty string, so Nothing against "" gives 0, and under Option Compare Binary
    ''' "abc" against "ABC" gives 1.
    ''' </summary>
    Function is_item_updated(old_value As String, new_value As String) As Integer
        Dim update_result As Integer = 0
        If old_value <> new_value Then
            update_result = 1
        End If
        Return update_result
    End Function
End Class
