' Looks up a retailer's coordinates from its postcode through an XML geocoding service and saves
' them on the retailer. The first load fills a dropdown with a "0" placeholder and the retailers
' that have a postcode, with the details panel hidden. Picking a retailer shows its stored
' latitude, longitude and postcode and puts its ID on the set-location button's CommandArgument.
' That argument is the state shared between the two postback handlers, and clear_form resets it to
' "0". The button handler geocodes, saves on an "OK" status, then resets the form and the list.
Imports System.Web.UI.WebControls
Imports System.Xml

Public Class set_retailer_location
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            populate_retailer_list()
            With ph_retailer_location_details
                .Visible = False
            End With
        End If
    End Sub

    Sub populate_retailer_list()
        ' The placeholder's value "0" is what the selection handler checks to hide the details
        ' panel.
        Dim itm As ListItem = New ListItem()
            itm.Value = "0"
            itm.Text = "Choose a retailer ..."
            lst_retailers.Items.Add(itm)

        Dim retailers As New retailer_collection
        retailers.get_all_index_items()

        For Each r As retailer In retailers
            ' Only retailers whose postcode is not blank after trimming are listed, since the
            ' button handler geocodes from the postcode.
            If r.postcode.Trim.Length <> 0 Then
                itm = New ListItem()
                itm.Value = r.ID.ToString
                itm.Text = $"({r.account_number}) {r.name.ToString} ({r.postcode})"

                lst_retailers.Items.Add(itm)
            End If
        Next
    End Sub  'populate_retailer_list

    Private Sub lst_retailers_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_retailers.SelectedIndexChanged
        lbl_feedback.Text = String.Empty
        If lst_retailers.SelectedValue = "0" Then
            clear_form()
            ph_retailer_location_details.Visible = False
        Else
            ' The retailer is loaded again from the selected value, and an ID of 0 afterwards is
            ' treated as no retailer found.
            Dim r As New retailer(CInt(lst_retailers.SelectedValue.ToString.Trim), False)
            If r.ID <> 0 Then
                clear_form()
                ph_retailer_location_details.Visible = True
                ' The ID travels on the button's CommandArgument so the click handler knows which
                ' retailer to update.
                btn_set_location.CommandArgument = CStr(r.ID)
                ' Latitude and longitude may have no value, in which case their boxes stay empty
                ' after clear_form.
                If Not IsNothing(r.latitude) Then tb_current_lat.Text = CStr(r.latitude.Value)
                If Not IsNothing(r.longitude) Then tb_current_long.Text = CStr(r.longitude.Value)
                tb_current_postcode.Text = r.postcode
            Else
                clear_form()
                ph_retailer_location_details.Visible = False
            End If
        End If
    End Sub  'lst_retailers_SelectedIndexChanged

    Sub clear_form()
        ' Sets the button's carried ID to 0, the same value the list uses for no selection.
        btn_set_location.CommandArgument = CStr(0)
        tb_current_lat.Text = String.Empty
        tb_current_long.Text = String.Empty
        tb_current_postcode.Text = String.Empty
    End Sub  'clear_form

    Private Sub btn_set_location_Click(sender As Object, e As EventArgs) Handles btn_set_location.Click
        Dim success As Boolean = False

        ' The ID comes from the button, not the list, and IsNumeric guards the CInt conversion
        ' below.
        Dim r_id As String = CType(sender, Button).CommandArgument
        If IsNumeric(r_id) Then
            Dim r As New retailer(CInt(r_id), False)
            If r.ID <> 0 Then
                Dim url_friendly_search As String = Server.UrlEncode(r.postcode.Trim)
                Dim xDoc As New XmlDocument
                ' The request URL is the configured "google:GeocodeXmlUrl" setting plus the
                ' URL-encoded postcode, and XmlDocument.Load fetches and parses the response.
                xDoc.Load(ConfigurationManager.AppSettings("google:GeocodeXmlUrl") & "?address=" & url_friendly_search & "&key=YOUR_GOOGLE_MAPS_API_KEY")

                Dim xStatus As XmlNodeList = xDoc.DocumentElement.SelectNodes("/GeocodeResponse")
                Dim status As String = String.Empty
                ' If the root is not GeocodeResponse the status stays empty and nothing is saved.
                For Each node As XmlNode In xStatus
                    status = node.SelectSingleNode("status").InnerText
                Next
                If status = "OK" Then
                    Dim results As XmlNodeList = xDoc.DocumentElement.SelectNodes("/GeocodeResponse/result/geometry/location")
                    Dim lat As String = String.Empty
                    Dim lng As String = String.Empty
                    ' When several results are returned, the loop leaves the last result's
                    ' coordinates in lat and lng.
                    For Each node As XmlNode In results
                        lat = node.SelectSingleNode("lat").InnerText
                        lng = node.SelectSingleNode("lng").InnerText
                    Next

                    ' XmlConvert.ToDecimal parses with the invariant format, so a "." decimal
                    ' point works whatever the server culture.
                    r.update_location_data(XmlConvert.ToDecimal(lat), XmlConvert.ToDecimal(lng))
                    success = True
                End If
            End If
        End If

        If success Then
            ' The selected item's text is HTML-encoded before display, and it is read before the
            ' list is reset below.
            lbl_feedback.Text = "The location details for " & Server.HtmlEncode(lst_retailers.SelectedItem.ToString) & " have been updated."
        Else
            lbl_feedback.Text = "Location details could not be updated."
        End If
        ' Success or not, the form, panel and list return to the placeholder state, so another
        ' update needs a fresh selection.
        clear_form()
        With ph_retailer_location_details
            .Visible = False
        End With
        lst_retailers.ClearSelection()
        lst_retailers.SelectedIndex = 0
    End Sub  'btn_set_location_Click
End Class
