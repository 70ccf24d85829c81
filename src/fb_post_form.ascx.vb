' Publishes a project to a Facebook page from an admin form and keeps a history of those posts. On
' every load it fills the description, image list and post history, then registers browser script
' that loads the Facebook SDK and checks the login state. When connected, the script copies the
' user access token into a hidden field; otherwise it clicks a hidden server button that redirects
' to the login page. Posting first saves and audits a record, then exchanges the user token for a
' page token and posts the link to the page feed, deleting the saved record if that fails. Closing
' the form, or a postback whose control ID passes a shape check at unload, clears the project's
' lock fields.
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Xml
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text

Public Class admin_your_project_fb_post_form
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Read at construction from app settings; a missing key makes construction fail, because
    ''' ToString is called on Nothing.
    ''' </summary>
    Dim facebook_app_id As String = System.Web.Configuration.WebConfigurationManager.AppSettings("facebook:AppId").ToString().Trim()
    Dim facebook_page_id As String = System.Web.Configuration.WebConfigurationManager.AppSettings("facebook:PageId").ToString().Trim()

    ''' <summary>
    ''' Supplies route_safe, which shapes the retailer name and fixed segment of the post link.
    ''' </summary>
    Public my_general_tools As New general_tools

    ''' <summary>
    ''' Set only by btn_post_Click: true when page validation fails or any step of the Facebook post
    ''' fails, and it decides between clearing the form and rolling the saved record back.
    ''' </summary>
    Public Property form_error() As Boolean

    ''' <summary>
    ''' Read by Load, the post handler and both unlock paths, so it needs its value before Load
    ''' runs; left unset it is 0.
    ''' </summary>
    Public _item_id As Integer
    Public Property item_id() As Integer
        Get
            Return _item_id
        End Get
        Set(value As Integer)
            _item_id = value
        End Set
    End Property

    Public _locked_timestamp As String
    Public Property locked_timestamp() As String
        Get
            Return _locked_timestamp
        End Get
        Set(value As String)
            _locked_timestamp = value
        End Set
    End Property

    Public _save_mode As Integer
    Public Property save_mode() As Integer
        Get
            Return _save_mode
        End Get
        Set(value As Integer)
            _save_mode = value
        End Set
    End Property

    Public current_postback_control_id As String

    ''' <summary>
    ''' Runs on every request, postbacks included, and before the click handlers here, so the
    ''' description, image list and history are reloaded from the database each time.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        save_mode = 1 '1 = update 
        populate_description()
        populate_image_list()
        populate_post_history()

        ' The script defines get_current_login_status and fb_logout and calls the first at once;
        ' server client IDs are spliced in so it can find the rendered hidden field and buttons.
        Dim sb_fb As New StringBuilder

        sb_fb.AppendLine("  //get current Facebook login status")

        sb_fb.AppendLine("  function get_current_login_status() {")
        sb_fb.AppendLine(" FB.getLoginStatus(function (response) {")

        ' Only the connected state stores the token in hf_a_t, which btn_post_Click later sends as
        ' the user token when asking for the page token.
        sb_fb.AppendLine("     if (response.status === 'connected') {")
        sb_fb.AppendLine("         var uid = response.authResponse.userID;")
        sb_fb.AppendLine("        var accessToken = response.authResponse.accessToken;")

        sb_fb.AppendLine("         var hf_a_t = document.getElementById('" + hf_a_t.ClientID + "');")
        sb_fb.AppendLine("     hf_a_t.value = accessToken;")

        sb_fb.AppendLine("     console.log('Logged in with authentication to use app.');")

        sb_fb.AppendLine("   FB.api('/me', 'get', { access_token: accessToken, fields: 'id,name' }, function (response_me) {")
        sb_fb.AppendLine("      console.log('response_me.name = ' + response_me.name);")
        sb_fb.AppendLine("      var fb_current_name = document.getElementById('fb_current_name');")
        sb_fb.AppendLine("       fb_current_name.innerText = 'as ' + response_me.name;")
        sb_fb.AppendLine("   });")

        ' Every other status clicks btn_hidden_redirect, whose server handler sends the browser to
        ' the login page.
        sb_fb.AppendLine("  } else if (response.status === 'not_authorized') {")

        sb_fb.AppendLine("   //logged in as INcorrect facebook user - auto click server side button to clear session flag and redirect to facebook login page")
        sb_fb.AppendLine("   var btn_hidden_redirect = document.getElementById('" + btn_hidden_redirect.ClientID + "');")
        sb_fb.AppendLine("       btn_hidden_redirect.click();")

        sb_fb.AppendLine("  } else {")

        sb_fb.AppendLine("  //logged in as INcorrect facebook user - auto click server side button to clear session flag and redirect to facebook login page")
        sb_fb.AppendLine("  var btn_hidden_redirect = document.getElementById('" + btn_hidden_redirect.ClientID + "');")
        sb_fb.AppendLine("   btn_hidden_redirect.click();")

        sb_fb.AppendLine("   }")

        sb_fb.AppendLine("  });")

        sb_fb.AppendLine("  }")

        sb_fb.AppendLine("  //logout button click")
        ' After logout it clicks the close button, so the server close handler clears the lock and
        ' ends the edit.
        sb_fb.AppendLine("  function fb_logout() {")

        sb_fb.AppendLine("          FB.logout(function (response) {")
        sb_fb.AppendLine("          // 'auto click tab close button to unlock record and close form")
        sb_fb.AppendLine("               var btn_your_kitchen_fb_post_close = document.getElementById('" + btn_your_kitchen_fb_post_close.ClientID + "');")
        sb_fb.AppendLine("    btn_your_kitchen_fb_post_close.click();")
        sb_fb.AppendLine(" });")

        sb_fb.AppendLine("  }")
        sb_fb.AppendLine("get_current_login_status();")

        ' Registering against the UpdatePanel lets the script run after asynchronous postbacks as
        ' well. The fixed key prevents duplicate registration within one request.
        ' The SDK the script calls comes first; the app id in its address makes it initialise itself.
        ScriptManager.RegisterClientScriptInclude(updatePanel_edit, updatePanel_edit.GetType(), "FacebookSdk", ConfigurationManager.AppSettings("facebook:SdkUrl") & "#xfbml=1&version=v2.12&appId=" & facebook_app_id)
        ' A fixed key means the startup script is registered once per request even though Load
        ' runs on every postback.
        ScriptManager.RegisterStartupScript(updatePanel_edit, updatePanel_edit.GetType(), "FacebookUserControl", sb_fb.ToString, True)
    End Sub

    ''' <summary>
    ''' Loads the project and shows its trimmed brief; brief must not be Nothing, since ToString is
    ''' called on it.
    ''' </summary>
    Public Sub populate_description()
        Dim obj_your_project As New your_project(item_id, True)
        tb_your_kitchen_fb_post_description.Text = obj_your_project.brief.ToString.Trim
    End Sub

    ''' <summary>
    ''' The bound collection also drives the link: btn_post_Click counts the repeater rows bound
    ''' here.
    ''' </summary>
    Public Sub populate_post_history()
        Dim obj_facebook_posts As New your_project_fb_post_collection
        obj_facebook_posts.get_facebook_posts_by_item_id(1, item_id) 'your_kitchens
        rpt_historical_posts.DataSource = obj_facebook_posts
        rpt_historical_posts.DataBind()
    End Sub

    ''' <summary>
    ''' The empty test reads the whole data source on each row event. With no posts, only the footer
    ''' reacts and shows lbl_posts_empty; otherwise only Item and AlternatingItem rows are filled,
    ''' and header and footer are left alone.
    ''' </summary>
    Private Sub rpt_historical_posts_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_historical_posts.ItemDataBound
        If CType(rpt_historical_posts.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                CType(e.Item.FindControl("lbl_posts_empty"), Label).Visible = True
            End If
        Else
            If (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem) Then
                Dim current_facebook_post As facebook_post = CType(e.Item.DataItem, facebook_post)

                CType(e.Item.FindControl("lbl_post_date"), Label).Text = current_facebook_post.post_date
                CType(e.Item.FindControl("lbl_name"), Label).Text = current_facebook_post.name
                CType(e.Item.FindControl("lbl_description"), Label).Text = current_facebook_post.description
                CType(e.Item.FindControl("lbl_link"), Label).Text = current_facebook_post.link
                CType(e.Item.FindControl("lbl_image"), Label).Text = current_facebook_post.image_filename
            End If

        End If

    End Sub


    ''' <summary>
    ''' Reached when the client script finds the browser not connected to the app; it always
    ''' redirects to the login page with target yk.
    ''' </summary>
    Private Sub btn_hidden_redirect_Click(sender As Object, e As EventArgs) Handles btn_hidden_redirect.Click
        Dim str_target As String = Request("target")
        Response.Redirect("~/admin/facebook_login.aspx?target=yk")
    End Sub

    ''' <summary>
    ''' Rebuilds the list from scratch: the placeholder first, then one entry per fader image, with
    ''' the image ID as value and the original filename as text.
    ''' </summary>
    Public Sub populate_image_list()

        lst_images.ClearSelection()
        lst_images.Items.Clear()

        Dim item_choose_a_perspective As New ListItem
        ' Value 0 marks the placeholder; if it reaches the post handler still selected, the image
        ' path ends in /0.jpg.
        item_choose_a_perspective.Value = 0
        item_choose_a_perspective.Text = "Please choose …"
        If lst_images.Items.IndexOf(item_choose_a_perspective) = -1 Then
            lst_images.Items.Add(item_choose_a_perspective)
        End If

        Dim obj_your_project_fader_image_collection As New your_project_fader_image_collection
        obj_your_project_fader_image_collection.get_your_project_fader_images_by_your_project_id(item_id)
        For Each obj_your_project_fader_image As your_project_fader_image In obj_your_project_fader_image_collection
            Dim item As New ListItem
            item.Value = obj_your_project_fader_image.ID
            item.Text = obj_your_project_fader_image.original_filename

            ' ListItem equality compares both value and text, so an entry with the same ID and
            ' filename as one already present is added only once.
            If lst_images.Items.IndexOf(item) = -1 Then
                lst_images.Items.Add(item)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Order matters: validate, save and audit the record, then call Facebook; the record exists
    ''' before the remote call so a failure can delete it by its new ID.
    ''' </summary>
    Private Sub btn_post_Click(sender As Object, e As EventArgs) Handles btn_post.Click
        form_error = False
        Dim str_error_message As String = String.Empty
        If Page.IsValid = False Then form_error = True

        If form_error = False Then
            Dim str_a_t As String = hf_a_t.Value.ToString.Trim
            Dim str_form_your_project_fb_post_name As String = tb_your_kitchen_fb_post_name.Text.Trim
            Dim str_form_your_project_fb_post_description As String = tb_your_kitchen_fb_post_description.Text.Trim
            ' The selected list value is the image ID. For example, item_id 42 with image 7 gives
            ' "images/your_projects/42/thumbnail/7.jpg".
            Dim str_form_your_project_fb_post_image As String = String.Format("images/your_projects/{0}/thumbnail/{1}.jpg", item_id, lst_images.SelectedValue.ToString.Trim)

            Dim obj_your_project As New your_project(item_id, False)
            Dim obj_retailer As New retailer(obj_your_project.retailer_id, False)

            obj_your_project.build_dynamic_title()

            ' Counts the history rows bound during Load, which are the posts made before this one.
            ' With none the suffix is empty; with 3 earlier posts the segment becomes the
            ' route_safe literal followed by 3, so repeat posts of one project get distinct links.
            Dim str_post_count As String = String.Empty
            If rpt_historical_posts.Items.Count > 0 Then
                str_post_count = rpt_historical_posts.Items.Count.ToString
            End If

            ' The link ends with the project ID, after the route_safe retailer name and the
            ' numbered segment.
            Dim str_link As String = String.Format("http://dev.yourkitchens.example/YourKitchens/{0}/{1}{2}/{3}", my_general_tools.route_safe(obj_retailer.name), my_general_tools.route_safe("YourKitchen"), str_post_count, obj_your_project.ID)

            Dim int_new_id As Integer = 0
            Dim obj_your_project_fb_post As New your_project_fb_post(0, True)

            ' The audit is prepared before the record changes, actioned with the saved record's
            ' dataset afterwards, and then cleared.
            Dim v_events_controller As New events_controller 'audit
            v_events_controller.prepare_audit(Nothing, e)

            obj_your_project_fb_post.active = 1
            obj_your_project_fb_post.item_type = 1 'your_kitchen
            obj_your_project_fb_post.item_id = item_id
            obj_your_project_fb_post.name = str_form_your_project_fb_post_name
            obj_your_project_fb_post.description = str_form_your_project_fb_post_description
            obj_your_project_fb_post.caption = ""
            obj_your_project_fb_post.link = str_link
            obj_your_project_fb_post.image_filename = str_form_your_project_fb_post_image
            ' Stored as a sortable text timestamp in server local time, which the history repeater
            ' shows as it stands.
            obj_your_project_fb_post.post_date = Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' Save returns the new ID; writing it back lets the audit dataset and any later delete
            ' refer to the stored row.
            int_new_id = obj_your_project_fb_post.Save()
            obj_your_project_fb_post.ID = int_new_id

            obj_your_project_fb_post.refresh_audit_dataset()
            v_events_controller.action_audit(obj_your_project_fb_post.audit_dataset, e)
            v_events_controller.clear_audit(Nothing, e)  'clear unused audit 

            'POST TO FACEBOOK PAGE
            Try

                Dim Page_Access_Token As String = ""
                Dim fb_page_token_strings As String = ""
                ' Asks the Graph endpoint from config for the page's access_token field, using the
                ' user token taken from the hidden field.
                Dim fb_page_access_token_api_url As String = String.Format("{2}/{0}?fields=access_token&access_token={1}", facebook_page_id, str_a_t, ConfigurationManager.AppSettings("facebook:GraphUrl"))

                'get page access token
                Dim fb_page_token_data As String
                ' WebClient.OpenRead throws on a network failure or HTTP error status, which lands
                ' in the catch below and triggers the rollback.
                Using webClient As New System.Net.WebClient, resultStream As Stream = webClient.OpenRead(fb_page_access_token_api_url), reader As New StreamReader(resultStream)
                    fb_page_token_data = reader.ReadToEnd
                End Using
                fb_page_token_strings = fb_page_token_data

                'convert string to stream
                Dim byteArray As Byte() = New UTF8Encoding().GetBytes(fb_page_token_strings)
                ' The JSON reply becomes a byte stream because the JSON reader in
                ' GetXDocumentFromJSON reads streams, not strings.
                Dim stream As New MemoryStream(byteArray)

                'convert json data to xml
                Dim docFromJSON As XmlDocument = GetXDocumentFromJSON(stream)
                ' The JSON reader maps the top-level object to an element named root, with each
                ' property as a child element, so /root picks the object and access_token its
                ' token. If that property is absent, SelectSingleNode gives Nothing, InnerText
                ' throws, and the catch handles it.
                Dim nodes As XmlNodeList = docFromJSON.DocumentElement.SelectNodes("/root")

                For Each node As XmlNode In nodes
                    Page_Access_Token = node.SelectSingleNode("access_token").InnerText
                Next node

                Dim fb_page_feed_api_url As String = String.Format("{1}/v2.12/{0}/feed", facebook_page_id, ConfigurationManager.AppSettings("facebook:GraphUrl"))

                ' The body carries only the link and the page token; the name, description and
                ' image saved in the record are not sent.
                Dim post_strings As String = String.Format("link={0}&access_token={1}", str_link, Page_Access_Token)

                Dim encoding As New ASCIIEncoding() 'Use UTF8Encoding for XML
                Dim postData As Byte() = encoding.GetBytes(post_strings)

                Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.Create(fb_page_feed_api_url)

                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                ' ContentLength comes from the same byte array that is written, so the declared
                ' and sent lengths match.
                request.ContentLength = postData.Length

                Dim post_stream As Stream = request.GetRequestStream()
                post_stream.Write(postData, 0, postData.Length)
                post_stream.Close()

                ' GetResponse throws for error statuses, so the Else branch is reached only by
                ' success codes other than 200.
                Using post_response As System.Net.HttpWebResponse = request.GetResponse()
                If post_response.StatusCode = System.Net.HttpStatusCode.OK Then
                    Dim post_responseStream As StreamReader = New StreamReader(post_response.GetResponseStream())
                    Dim post_responseString As String = post_responseStream.ReadToEnd()
                Else
                    form_error = True
                    str_error_message = "An error has occurred whilst making post to Facebook."
                End If

                End Using

            Catch ex As Exception
                ' The exception text becomes the message shown in the error popup.
                form_error = True
                str_error_message = ex.Message.ToString
            End Try

            ' On success the image list and history are reloaded, so the new post appears and the
            ' next link gets a higher count, and then the text fields are emptied.
            If form_error = False Then
                'clear form
                populate_image_list()

                populate_post_history()

                'clear form field
                tb_your_kitchen_fb_post_description.Text = String.Empty 'description populated on page load
                tb_your_kitchen_fb_post_name.Text = String.Empty
            Else
                'remove from database 
                Dim obj_your_project_fb_post_Remove As New your_project_fb_post(int_new_id, False)
                ' Rolls back the row saved above by the ID Save returned; the audit entry for it
                ' has already been written.
                obj_your_project_fb_post_Remove.delete()

                form_error = True
                'add error
                Dim custom_val_your_kitchen_fb_post As New CustomValidator
                custom_val_your_kitchen_fb_post.IsValid = False
                custom_val_your_kitchen_fb_post.ErrorMessage = "FACEBOOK POST ERROR: " + str_error_message
                custom_val_your_kitchen_fb_post.ValidationGroup = "form_group"
                Page.Validators.Add(custom_val_your_kitchen_fb_post)
                custom_val_facebook_error.IsValid = False

                Dim sb As New StringBuilder
                sb.AppendLine(" document.getElementById(""" + "div_error_popup" + """).style.visibility = 'visible';")
                ' Keys show_fb_error and show_error differ, so each failure path registers its own
                ' popup script.
                ScriptManager.RegisterStartupScript(pnl_edit, pnl_edit.GetType(), "show_fb_error", sb.ToString, True)
            End If

        ElseIf form_error = True Then
            Dim sb_err As New StringBuilder
            sb_err.AppendLine(" document.getElementById(""" + "div_error_popup" + """).style.visibility = 'visible';")
            ScriptManager.RegisterStartupScript(pnl_edit, pnl_edit.GetType(), "show_error", sb_err.ToString, True)
        End If

    End Sub

    'Convert Json string Rather Jsondocument to Xmldocument 
    Protected Function GetXDocumentFromJSON(ByVal jsonStream As Stream) As XmlDocument
        Dim doc As XmlDocument = New XmlDocument()
        ' Max quotas lift the reader's size limits; Read moves onto the root element, so
        ' ReadOuterXml returns the whole document as XML text.
        Dim reader As XmlDictionaryReader = JsonReaderWriterFactory.CreateJsonReader(jsonStream, XmlDictionaryReaderQuotas.Max)
        reader.Read()
        doc.LoadXml(reader.ReadOuterXml())
        Return doc
    End Function

    ''' <summary>
    ''' Runs for the close button, including the click made by the client fb_logout. It clears the
    ''' audit, blanks the lock fields, saves, and lets no_changes_saved_click handle the audit and
    ''' the redirect to the parent.
    ''' </summary>
    Private Sub btn_your_kitchen_fb_post_close_Click(sender As Object, e As EventArgs) Handles btn_your_kitchen_fb_post_close.Click
        'close without true false action
        Dim str_item_id As String = item_id
        'clear audit without save - no action
        Dim v_events_controller As New events_controller
        v_events_controller.clear_audit(Nothing, e)

        'unlock record in database
        Dim obj_your_project As New your_project(item_id, False)
        obj_your_project.lock_timestamp = ""
        obj_your_project.lock_user_id = 0
        obj_your_project.Save()

        v_events_controller.no_changes_saved_click(str_item_id, e) 'audit redirect to parent
    End Sub

    ''' <summary>
    ''' Runs at the end of every request. For example, "btn_7" splits into btn and 7, the second
    ''' part is numeric, and the lock is cleared. "btn_post" and "auto" do not match, so the lock
    ''' stays.
    ''' </summary>
    Private Sub Page_Unload(sender As Object, e As EventArgs) Handles Me.Unload
        Dim button_used As Boolean = False
        Dim control_id As String = Me.getPostBackControlID
        If control_id.Length = 1 Then
            button_used = True
        End If

        If button_used = False Then
            Dim current_postback_control_id_array() As String = control_id.Split("_")
            Dim current_postback_control_id_array_length As Integer = current_postback_control_id_array.Count

            If current_postback_control_id_array_length = 2 Then
                If IsNumeric(current_postback_control_id_array(1)) Then
                    button_used = True
                End If
            End If
        End If

        If button_used = True Then
            'unlock record in database
            Dim obj_your_project As New your_project(item_id, False)
            obj_your_project.lock_timestamp = ""
            obj_your_project.lock_user_id = 0
            obj_your_project.Save()
        End If
    End Sub

    ''' <summary>
    ''' Returns the ID of the control that caused the postback. It reads __EVENTTARGET first, then
    ''' the first Button or ImageButton named among the form keys.
    ''' </summary>
    Private Function getPostBackControlID() As String
        Try
            Dim control As Control = Nothing

            ' first we will check the "__EVENTTARGET" because if post back made by the controls
            ' which used "_doPostBack" function also available in Request.Form collection.
            Dim controlName As String = Page.Request.Params("__EVENTTARGET")
            If (controlName IsNot Nothing AndAlso controlName <> String.Empty) Then
                control = Page.FindControl(controlName)
            Else
                Dim ctrlStr As String = String.Empty
                Dim c As Control = Nothing
                For Each ctl As String In Page.Request.Form
                    ' handle ImageButton they having an additional "quasi-property" 
                    ' so that we have to remove it
                    If ctl.EndsWith(".x") OrElse ctl.EndsWith(".y") Then
                        ctrlStr = ctl.Substring(0, ctl.Length - 2)
                        c = Page.FindControl(ctrlStr)
                    Else
                        c = Page.FindControl(ctl)
                    End If
                    If (TypeOf c Is Button OrElse TypeOf c Is ImageButton) Then
                        control = c
                        Exit For
                    End If
                Next
            End If
            ' When no control is found, control is Nothing and this throws; the catch then returns
            ' "auto", as on a first request with no postback.
            Return control.ID
        Catch ex As Exception
            Return "auto"
        End Try
    End Function

End Class
