Imports System.Web.UI
Imports System.Web.UI.WebControls
''' <summary>
''' Lists every active news story as a clickable tile that links to its story page through the
''' NewsStoryRoute route.
''' </summary>
Public Class news2
    Inherits System.Web.UI.Page
    Public my_general_tools As New general_tools

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Binds only on the first request. On postback the repeater rebuilds its tiles from view
        ' state, so ItemDataBound does not run again.
        If Not IsPostBack Then
            Dim my_events_controller As New events_controller
            my_events_controller.set_nav_selection("news", e)
            populate_projects()
        End If
    End Sub

    Public Sub populate_projects()
        Dim my_news_collection As New news_collection
        my_news_collection.get_all_active_news_by_date_DESC(0)
        ' An empty collection leaves the repeater unbound, so the page shows no tiles at all.
        If my_news_collection.Count <> 0 Then
            rpt_news_squares.DataSource = my_news_collection
            rpt_news_squares.DataBind()
        End If
    End Sub
    Private Sub rpt_news_squares_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_news_squares.ItemDataBound
        ' grab the object bound to this row
        Dim current_news As news
        current_news = e.Item.DataItem
        'we need to grab the first image and set it as the background for the div.
        Dim my_news_fader_image_col As New news_fader_image_collection
        my_news_fader_image_col.get_active_news_fader_images_by_news_id(current_news.ID)


        Dim rpt_div_news_image_container As HtmlControls.HtmlGenericControl = CType(e.Item.FindControl("div_news_image_container"), HtmlControls.HtmlGenericControl)
        ' The first active fader image becomes the tile thumbnail. For story 12 and image 5 the
        ' URL is /images/news/12/thumbnail/5.jpg. Stories with no images get no background.
        If my_news_fader_image_col.Count <> 0 Then
            rpt_div_news_image_container.Style.Add("background-image", "url(/images/news/" & current_news.ID & "/thumbnail/" & my_news_fader_image_col(0).id & ".jpg)")
        End If
        'set a route for our news page.
        Dim my_values As New Web.Routing.RouteValueDictionary(New With {.headline = my_general_tools.route_safe(current_news.headline), .news_id = current_news.ID})
        ' NewsStoryRoute must declare headline and news_id parameters. The headline goes through
        ' route_safe before it is put in the URL.
        Dim vpd As Web.Routing.VirtualPathData = Web.Routing.RouteTable.Routes.GetVirtualPath(Nothing, "NewsStoryRoute", my_values)
        'set a div onlick to target our new route.
        'you will need to add the OnClick to an extension class to accomodate the 'on click attribute.
        rpt_div_news_image_container.Attributes.Add("OnClick", "location.href='" & (vpd.VirtualPath) & "'")
        'now set the label bind.
        Dim rpt_label As Label = CType(e.Item.FindControl("lbl_headline"), Label)
        rpt_label.Text = current_news.headline.Trim
    End Sub


End Class
