Imports System.Web.Routing
Imports Newtonsoft.Json
Imports System.Collections.ObjectModel
Imports System.Web.UI
Imports System.Text
''' <summary>
''' Shows one story, picked by the news_id route value, with an image slider, a back link, and links
''' to the related retailer and ranges.
''' </summary>
Public Class news_story
    Inherits System.Web.UI.Page
    Public Property current_news_id As Integer
        Set(ByVal value As Integer)
            Me.ViewState("current_news_id") = value
        End Set
        Get
            ' When nothing is stored, this returns Nothing, which an Integer property turns into
            ' 0.
            If Me.ViewState("current_news_id") Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(Me.ViewState("current_news_id"), Integer)
            End If
        End Get
    End Property
    ''' <summary>
    ''' This runs when the page is constructed. The facebook:AppId app setting must exist, or
    ''' ToString throws before Page_Load runs.
    ''' </summary>
    Dim facebook_app_id As String = System.Web.Configuration.WebConfigurationManager.AppSettings("facebook:AppId").ToString.Trim
    Public Property current_news_headliine As String
        Set(ByVal value As String)
            Me.ViewState("current_news_headliine") = value
        End Set
        Get
            If Me.ViewState("current_news_headliine") Is Nothing Then
                ' When nothing is stored, this getter returns the string "0", not an empty string.
                Return 0
            Else
                Return DirectCast(Me.ViewState("current_news_headliine"), String)
            End If
        End Get
    End Property
    Public Property news_info_tab_mode As String
        Set(ByVal value As String)
            Me.ViewState("news_info_tab_mode") = value
        End Set
        Get
            If Me.ViewState("news_info_tab_mode") Is Nothing Then
                ' "Description" must match the tab item value added in Page_Load and the Select
                ' Case in populate_news_info_tabs.
                Return "Description"
            Else
                Return DirectCast(Me.ViewState("news_info_tab_mode"), String)
            End If
        End Get
    End Property
    Public Property page_title As String
        Set(ByVal value As String)
            Me.ViewState("page_title") = value
        End Set
        Get
            If Me.ViewState("page_title") Is Nothing Then
                Return String.Empty
            Else
                Return DirectCast(Me.ViewState("page_title"), String)
            End If
        End Get
    End Property
    Public Property page_description As String
        Set(ByVal value As String)
            Me.ViewState("page_description") = value
        End Set
        Get
            If Me.ViewState("page_description") Is Nothing Then
                Return String.Empty
            Else
                Return DirectCast(Me.ViewState("page_description"), String)
            End If
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim my_events_controller As New events_controller
        my_events_controller.set_nav_selection("news", e)
        'testing class tools here
        Dim my_class_tools As New general_tools
        ' Goes False when the route id is not numeric. All population below is then skipped and
        ' the page renders without a story.
        Dim setup_ok As Boolean = True
        'might have multiple bullet points to report outside of related ops - so set a counter for this here and we pass as ref so can increment it.
        Dim related_bullet_counter As Integer = 0
        If Not IsPostBack Then
            'set our news id here - if try to set it with an invalid numeric it will not throw an exception here - but by try to get it when we check it in the related function- is my initial thinking - not tested.s
            If IsNumeric(Page.RouteData.Values("news_id")) Then
                current_news_id = CType(Page.RouteData.Values("news_id"), Integer)
            Else
                setup_ok = False
                'no chance to create news object (at time of writing) with an incorrect id - a mimimum validation rule could, for example, exclude negative numbers etc.
            End If
            If setup_ok Then
                ' Runs on the first request only. On postbacks current_news_id comes back from
                ' view state instead of the route.
                Dim the_news As New news(current_news_id, False)
                Me.current_news_headliine = the_news.headline
                page_title = the_news.headline
                ' Keeps intros of up to 150 characters whole. Longer ones keep their first 146
                ' characters, trimmed, plus "...". A 200-character intro gives at most 149
                ' characters.
                If the_news.introduction.Trim.Length <= 150 Then
                    page_description = the_news.introduction.Trim
                Else
                    page_description = String.Format("{0}...", Left(the_news.introduction.Trim, 146).Trim)
                End If


                lbl_news_headline.Text = current_news_headliine
                'add default description here.

                Dim li_description As New WebControls.ListItem
                li_description.Text = "Description"
                li_description.Value = "Description"
                ' The counter is the insert position, so tabs keep the order they are added in.
                bl_info_tabs.Items.Insert(related_bullet_counter, li_description)
                related_bullet_counter += 1
                news_info_tab_mode = "Description"
                populate_image_slider()
            End If
        End If
        ' Runs on every request, postbacks included, so the back link and related items are
        ' rebuilt each time.
        If setup_ok Then
            'probably need to set an update label for the related ranges here as well - will be dynamic so every time we populate it  we can set the label as visible and populated.
            'adding the help here has maybe slightly diminshed the utility of the back function arrow - it may be better to preserve that and remove the help area here - mm.
            If Not IsNothing(Request.UrlReferrer) Then

                ' "/Retailers/" is tested before "/News", so a referrer URL containing both gets
                ' the retailer text.
                If InStr(Request.UrlReferrer.ToString, "/Retailers/") Then
                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = " to retailer"
                ElseIf InStr(Request.UrlReferrer.ToString, "/News") Then
                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = " to news"
                Else
                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = ""
                End If

            Else
                ' With no referrer, such as a bookmark or a typed address, the back link is
                ' hidden.
                hyp_back.Visible = False
                lbl_back_link_text.Text = String.Empty
            End If
            '' don't need to get any related ops here , may consider pulling in related news articles that are tagged despite them not being products.
            'all we need to do is see if we have anything that does exist in this case - 
            'debate about whether to include toggleing of content af static content - that may place - only if there are no additional items.
            Dim there_is_at_aleast_one_related_item As Boolean = False
            ' The story is loaded again here because this block also runs on postbacks, when the
            ' first-load object does not exist.
            Dim current_news_object As New news(current_news_id, False)
            ' A retailer_id of 0 means no retailer is linked, so its placeholder is hidden.
            If current_news_object.retailer_id <> 0 Then
                Dim related_retailer As New retailer(current_news_object.retailer_id, False)
                hyp_retailer_information.Text = "Click here"
                lbl_retailer_information.Text = String.Format(" for more information about {0}.", Server.HtmlEncode(related_retailer.screen_name))
                ' RetailerRoute must declare retailer_name and retailer_id parameters.
                Dim my_route_values_retailer As New RouteValueDictionary(New With {.retailer_name = my_class_tools.route_safe(related_retailer.screen_name), .retailer_id = related_retailer.ID})
                Dim vpd_retailer As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "RetailerRoute", my_route_values_retailer)
                hyp_retailer_information.NavigateUrl = vpd_retailer.VirtualPath
                ph_related_items_retailer.Visible = True
                there_is_at_aleast_one_related_item = True
            Else
                ph_related_items_retailer.Visible = False
            End If
            'now try to get our associated ranges 
            related_bullet_counter = 0
            Dim my_news_product_collection As New news_product_collection()
            my_news_product_collection.get_active_public_news_products_by_news_id(current_news_id)
            If my_news_product_collection.Count <> 0 Then
                'make csv of product ids and use them to grab product ranges.
                Dim csv_product_ids As String = String.Empty
                ' Products 4, 9 and 15 give the string "4,9,15". A comma is added only once the
                ' string is not empty.
                For Each np As news_product In my_news_product_collection
                    If csv_product_ids.Trim.Length <> 0 Then
                        csv_product_ids &= ","
                    End If
                    csv_product_ids &= np.product_id
                Next
                Dim associated_ranges As New range_collection
                associated_ranges.get_active_public_current_ranges_by_product_id_csv(csv_product_ids)
                If associated_ranges.Count <> 0 Then
                    bl_associated_ranges.Items.Clear()
                    For Each ar As range In associated_ranges
                        Dim my_range_route_values As New RouteValueDictionary(New With {.collection_name = my_class_tools.route_safe(ar.collection_name), .range_name = my_class_tools.route_safe(ar.range_name), .range_id = ar.ID})
                        ' RangeRoute must declare collection_name, range_name and range_id
                        ' parameters.
                        Dim vpd_range As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "RangeRoute", my_range_route_values)
                        Dim li_range As New WebControls.ListItem
                        li_range.Text = ar.range_name
                        ' The item value holds the range URL, not the range id.
                        li_range.Value = vpd_range.VirtualPath
                        bl_associated_ranges.Items.Insert(related_bullet_counter, li_range)
                        related_bullet_counter += 1
                    Next
                    ph_related_items_ranges.Visible = True
                    there_is_at_aleast_one_related_item = True
                Else
                    'no active current ranges
                    ph_related_items_ranges.Visible = False
                End If
            Else
                'no products
                ph_related_items_ranges.Visible = False
            End If

            'show the related items non item dependent div if nothing else (probably in the none/empty category) - there should not need to be any none item in this scenario...hmmm probably should include news selection?
            'poss - should avoid adding output message here if nothing is returened - just don't add a message. - would need a further if first if there to check that
            'as an example you woukld have to probably expose the collection row count / not mess with controls being visible or not and just incrmentally add list items.
            'rememeber adding a second set of related ops when there were none - so needed to remove existing related one set which then meant that they had to be rebound....
            'think way forward is incremental listbox creation then may be easier.
            ' note any associated news returns we could check for here and include in the no record condition.
            related_bullet_counter = 0
            ' The empty placeholder shows only when neither a retailer nor any range was found.
            If there_is_at_aleast_one_related_item Then
                ph_related_empty.Visible = False
            Else
                ph_related_empty.Visible = True
            End If


            'try to do the description first quickly please.
            populate_news_info_tabs(current_news_object)
        End If
    End Sub


    ''' <summary>
    ''' Writes one startup script line, slider_1 = new slider(...), built from the story's active
    ''' fader images. Full-size images are read from /images/news/{id}/fullsize/.
    ''' </summary>
    Public Sub populate_image_slider()
        Dim slider_name As String = "slider_1"
        Dim image_dir As String = String.Format("/images/news/{0}/fullsize/", Me.current_news_id)
        Dim slider_labels_id As String = "label" 'not using text yet.
        Dim my_news_fader_images As New news_fader_image_collection
        my_news_fader_images.get_active_news_fader_images_by_news_id(Me.current_news_id)
        Dim temp_row_string As New StringBuilder
        Dim str_img_ids As String = ""
        Dim str_img_custom_positions As String = ""
        Dim str_img_custom_divs As String = ""
        Dim str_img_custom_transitions As String = ""
        For Each img As news_fader_image In my_news_fader_images
            If str_img_ids.Trim.Length <> 0 Then str_img_ids &= ","
            ' Images 7 and 8 give "7.jpg","8.jpg". The names are double-quoted so they are
            ' JavaScript string literals.
            str_img_ids &= """" & img.ID & ".jpg"""
            'show the full image
            Dim img_pos As String = String.Empty
            'need to revert to full image display only.
            img_pos = String.Format("50% {0}%", img.image_position)
            If str_img_custom_positions.Trim.Length <> 0 Then str_img_custom_positions &= ","
            str_img_custom_positions &= "'" & img_pos & "'"
            'bring in the divs - we may not need this but will keep it going for now.
            temp_row_string = New StringBuilder
            If str_img_custom_divs.Trim.Length <> 0 Then str_img_custom_divs &= ","
            ' Each entry is an empty quoted string, so this array always has the same length as
            ' the image array.
            str_img_custom_divs &= """" & temp_row_string.ToString & """"
            Dim cust_transition As String = String.Empty
            cust_transition = ""
            If str_img_custom_transitions.Trim.Length <> 0 Then str_img_custom_transitions &= ","
            str_img_custom_transitions &= """" & cust_transition & """"
        Next
        Dim js_object_line As String = String.Format("{0} = new slider(""{1}"",""{2}"",[{3}],[{4}],""{5}"",[{6}],[{7}]);", slider_name, slider_name, image_dir, str_img_ids, str_img_custom_positions, slider_labels_id, str_img_custom_divs, str_img_custom_transitions)
        ' Registering through ScriptManager lets the script run on a full page load. The
        ' "slider_script" key registers it only once per request.
        ScriptManager.RegisterStartupScript(Me.Page, Me.Page.GetType(), "slider_script", js_object_line, True)
    End Sub
    ''this is a (momentarily) reduced version of the category pages version - I doubt we will be supplying the user with any downloads here and so will not be wanting any tabs.
    Public Sub populate_news_info_tabs(ByVal current_news As news)
        'hide all display panels
        pnl_news_info_description.Visible = False
        ' Marks only the tab whose value equals news_info_tab_mode as active and clears the class
        ' on every other tab.
        For Each li As WebControls.ListItem In bl_info_tabs.Items
            'set our class so we can add default highliting whatever item is selected.
            If li.Value = news_info_tab_mode Then
                li.Attributes("Class") = "active"
            Else
                'need to make sure we clear this - in case adding here will not overwrite this 
                li.Attributes("Class") = ""
            End If
        Next
        Dim StringTools As New class_tools
        ' Only "Description" is handled. Any other mode leaves the description panel hidden.
        Select Case Me.news_info_tab_mode
            Case "Description"

                ' The introduction, quote and quote name are wrapped with their own CSS classes.
                ' The story body gets plain paragraphs.
                lit_news_introduction.Text = StringTools.format_as_paragraphs_with_class(current_news.introduction, "news_intro")
                lit_news_story.Text = StringTools.format_as_paragraphs(current_news.story)
                lit_news_quote.Text = StringTools.format_as_paragraphs_with_class(current_news.quote, "news_quote")
                lit_news_quote_name.Text = StringTools.format_as_paragraphs_with_class(current_news.quote_name, "news_name")
                pnl_news_info_description.Visible = True
                'updatepanels.Update will probably only be necessary in the default.aspx
        End Select
    End Sub


End Class
