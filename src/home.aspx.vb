' Builds the home page. On the first request it registers a startup script that creates an image
' slider from the stored carousel images, and binds two repeaters to project and news collections
' trimmed to three items each. Each repeater row is then finished in its ItemDataBound handler.
' The handler looks up the item's first active fader image for a thumbnail background, resolves a
' named route into a click target and fills the title literal. Both handlers use my_general_tools
' to make route values URL-safe.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization
Imports System.Web.Routing

Public Class home
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared by both ItemDataBound handlers, which pass retailer names, a fixed name and news
    ''' headlines through its route_safe before they become route values.
    ''' </summary>
    Public my_general_tools As New general_tools

#Region "Page"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Everything below runs only on the first request, so postbacks neither rebind the
        ' repeaters nor register the slider script again here.
        If Not IsPostBack Then
            populate_image_slider()

            'YOUR KITCHENS (load 3 most recent)
            Dim the_active_your_project_collection = New your_project_collection()
            the_active_your_project_collection.get_all_active_your_projects_by_date_DESC(0, 1)
            ' Removes from the end down to index 3 so the earlier indices stay valid and items 0
            ' to 2 remain. With 5 items it removes 4, then 3. With 3 or fewer items the loop does
            ' not run.
            For i = the_active_your_project_collection.Count - 1 To 3 Step -1
                the_active_your_project_collection.RemoveAt(i)
            Next
            rpt_home_your_kitchens.DataSource = the_active_your_project_collection
            rpt_home_your_kitchens.DataBind()

            'NEWS & EVENTS (load 3 most recent)
            Dim the_active_news_collection = New news_collection
            the_active_news_collection.get_all_active_news_by_date_DESC(0)
            ' Same trim as above: only the first three news items survive.
            For i = the_active_news_collection.Count - 1 To 3 Step -1
                the_active_news_collection.RemoveAt(i)
            Next
            rpt_home_news.DataSource = the_active_news_collection
            rpt_home_news.DataBind()

        End If

    End Sub

#End Region




#Region "Repeater: Slider"
    ''' <summary>
    ''' Builds four parallel lists, with one entry per carousel image in collection order, and
    ''' inlines them as array literals into a single constructor call. Each list gets a comma only
    ''' before its second and later entries, so there is no leading or trailing comma. With no
    ''' images, all four arrays come out empty.
    ''' </summary>
    Public Sub populate_image_slider()
        Dim slider_name As String = "slider_1"
        Dim slider_base_url As String = "https://images.example/uploads/web/"
        Dim slider_caption_div_id As String = "title"

        Dim slider_images_array As String = ""
        Dim slider_image_text_positions_array As String = ""
        Dim slider_captions_array As String = ""
        Dim slider_hrefs_array As String = ""

        Dim my_carousel_image_collection As New carousel_image_collection()
        my_carousel_image_collection.get_carousel_images(1)
        For Each the_carousel_image As carousel_image In my_carousel_image_collection

            'slider_images
            If slider_images_array.Trim.Length <> 0 Then
                slider_images_array = slider_images_array + ","
            End If
            ' Each entry is the filename plus .jpg inside double quotes. For example, filename abc
            ' gives "abc.jpg", with the filename text inserted as it is.
            slider_images_array = slider_images_array + """" + the_carousel_image.image_filename + ".jpg"""

            'slider_images_text_positions
            Dim image_text_position_string As String = String.Empty
            ' The horizontal position is fixed at 50% and only the vertical one comes from the
            ' image, so image_position 30 yields '50% 30%' in single quotes.
            image_text_position_string = String.Format("50% {0}%", the_carousel_image.image_position)
            If slider_image_text_positions_array.Trim.Length <> 0 Then
                slider_image_text_positions_array = slider_image_text_positions_array + ","
            End If
            slider_image_text_positions_array = slider_image_text_positions_array + "'" + image_text_position_string + "'"

            'slider_captions
            Dim image_caption_string As String = String.Empty
            ' The caption is written as a quoted, escaped script string literal. Nothing gives "".
            image_caption_string = New JavaScriptSerializer().Serialize(If(the_carousel_image.caption, String.Empty))
            If slider_captions_array.Trim.Length <> 0 Then
                slider_captions_array = slider_captions_array + ","
            End If
            slider_captions_array = slider_captions_array + image_caption_string

            'slider_hrefs_array
            Dim image_link_string As String = String.Empty
            ' The link goes through the same string literal handling as the caption.
            image_link_string = New JavaScriptSerializer().Serialize(If(the_carousel_image.link, String.Empty))
            If slider_hrefs_array.Trim.Length <> 0 Then
                slider_hrefs_array = slider_hrefs_array + ","
            End If
            slider_hrefs_array = slider_hrefs_array + image_link_string

        Next

        ' For two images the result has the form slider_1 = new slider("slider_1","base
        ' url",["a.jpg","b.jpg"],['50% 30%','50% 60%'],"title",["cap a","cap b"],["link a","link
        ' b"]). The script variable and the first argument are both slider_name.
        Dim script_string As String = String.Format("{0} = new slider(""{1}"",""{2}"",[{3}],[{4}],""{5}"",[{6}],[{7}]);", _
                                                    slider_name, _
                                                    slider_name, _
                                                    slider_base_url, _
                                                    slider_images_array, _
                                                    slider_image_text_positions_array, _
                                                    slider_caption_div_id, _
                                                    slider_captions_array, _
                                                    slider_hrefs_array)
        ' The final True makes ScriptManager add the script tags. The type and key pair identifies
        ' the registration, so a second registration with the same key on this page is ignored.
        ScriptManager.RegisterStartupScript(Me.Page, Me.Page.GetType(), "slider_script", script_string, True)

    End Sub
#End Region


#Region "Repeater: Your kitchens"
    Private Sub rpt_home_your_kitchens_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_home_your_kitchens.ItemDataBound
        ' Header, footer and separator items carry no data item, so only Item and AlternatingItem
        ' rows are processed.
        If e.Item.ItemType = ListItemType.AlternatingItem OrElse _
            e.Item.ItemType = ListItemType.Item Then 'you have to consider the alternating item style here otherwise it doesnt work
            Dim the_your_kitchen As your_project = DirectCast(e.Item.DataItem, your_project)
            ' Must run before dynamic_SEO_title is read further down.
            the_your_kitchen.build_dynamic_SEO_title(1)

            Dim the_your_kitchen_fader_image_collection As New your_project_fader_image_collection
            the_your_kitchen_fader_image_collection.get_active_your_project_fader_images_by_your_project_id(the_your_kitchen.ID)
            ' Projects with no active fader image get no background, click handler or title from
            ' this code.
            If the_your_kitchen_fader_image_collection.Count <> 0 Then
                Dim the_retailer As New retailer(the_your_kitchen.retailer_id, False)
                Dim the_retailer_name As String = "Retailer_not_found"
                ' A retailer ID of 0 is treated as a failed lookup, so the route falls back to the
                ' placeholder name.
                If the_retailer.ID <> 0 Then
                    the_retailer_name = the_retailer.name
                End If

                Dim the_div As HtmlControls.HtmlGenericControl = DirectCast(e.Item.FindControl("div_yk"), HtmlControls.HtmlGenericControl)

                ' Only the first fader image is used. Project 12 with a first image id of 40 gives
                ' url(/images/your_projects/12/thumbnail/40.jpg).
                the_div.Style.Add("background-image", "url(/images/your_projects/" & _
                                  the_your_kitchen.ID & "/thumbnail/" & _
                                  the_your_kitchen_fader_image_collection(0).id & _
                                  ".jpg)")
                Dim YourKitchen_Project_route_data = New RouteValueDictionary(New With { _
                         .retailer_name = my_general_tools.route_safe(the_retailer_name), _
                         .your_kitchen_name = my_general_tools.route_safe("YourKitchen"), _
                         .your_kitchen_id = the_your_kitchen.ID})


                ' Builds the URL from the named route and the three values; the route definition
                ' decides the shape of the path.
                Dim YourKitchen_project_url As VirtualPathData = _
                    RouteTable.Routes.GetVirtualPath(Nothing, _
                                                 "YourKitchensProjectRoute", _
                                                 YourKitchen_Project_route_data)
                ' Clicking anywhere on the tile navigates to the generated project path.
                the_div.Attributes.Add("OnClick", "location.href='" + YourKitchen_project_url.VirtualPath + "'")

                Dim the_literal_yk_title As Literal = DirectCast(e.Item.FindControl("lit_yk_title"), Literal)
                the_literal_yk_title.Text = the_your_kitchen.dynamic_SEO_title


            End If
        End If


    End Sub
#End Region

#Region "Repeater: News"
    Private Sub rpt_home_news_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_home_news.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem OrElse _
        e.Item.ItemType = ListItemType.Item Then 'you have to consider the alternating item style here otherwise it doesnt work
            Dim the_news As news = DirectCast(e.Item.DataItem, news)
            Dim the_literal_news_title As Literal = DirectCast(e.Item.FindControl("lit_news_title"), Literal)

            Dim the_news_fader_image_collection As New news_fader_image_collection
            the_news_fader_image_collection.get_active_news_fader_images_by_news_id(the_news.ID)

            Dim the_div As HtmlControls.HtmlGenericControl = DirectCast(e.Item.FindControl("div_news"), HtmlControls.HtmlGenericControl)
            ' Unlike the projects repeater, a missing fader image only drops the background here;
            ' the link and title are still set for every news item.
            If the_news_fader_image_collection.Count <> 0 Then
                the_div.Style.Add("background-image", "url(/images/news/" & _
                                  the_news.ID & "/thumbnail/" & _
                                  the_news_fader_image_collection(0).id & _
                                  ".jpg)")

            End If

            ' The headline is made route safe for the URL, while the title shown below uses the
            ' trimmed raw headline.
            Dim news_story_route_data = New RouteValueDictionary(New With { _
                     .headline = my_general_tools.route_safe(the_news.headline), _
                     .news_id = the_news.ID})

            Dim news_story_url As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, _
                 "NewsStoryRoute", _
                 news_story_route_data)
            the_div.Attributes.Add("OnClick", "location.href='" + news_story_url.VirtualPath + "'")

            the_literal_news_title.Text = the_news.headline.Trim
        End If

    End Sub
#End Region

End Class
