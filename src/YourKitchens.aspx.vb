' On first load, this page highlights the your_kitchens navigation entry and binds active
' projects, newest first, to a repeater. For each bound project it loads the project's fader
' images. When there is at least one image, the tile gets the first image's thumbnail as its
' background, a click target built from a route, and the project's SEO title.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Routing

Public Class yourkitchens
    Inherits System.Web.UI.Page

    Public my_general_tools As general_tools = New general_tools()

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        If Not IsPostBack Then
            Dim my_events_controller As events_controller = New events_controller
            my_events_controller.set_nav_selection("your_kitchens", e)
            populate_projects()
        End If

    End Sub

    Sub populate_projects()

        Dim my_projects As your_project_collection = New your_project_collection

        my_projects.get_all_active_your_projects_by_date_DESC(0, 1)

        ' An empty collection leaves the repeater unbound, so no tiles render.
        If my_projects.Count <> 0 Then
            rpt_project_squares.DataSource = my_projects
            rpt_project_squares.DataBind()
        End If

    End Sub

    Private Sub rpt_project_squares_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_project_squares.ItemDataBound

        Dim this_your_project As your_project = e.Item.DataItem
        ' Must run before dynamic_SEO_title is read for the heading below.
        this_your_project.build_dynamic_SEO_title(1)

        Dim my_project_images As your_project_fader_image_collection = New your_project_fader_image_collection

        my_project_images.get_active_your_project_fader_images_by_your_project_id(this_your_project.ID)

        ' Projects with no active images keep the bare template: no thumbnail, link or title.
        If my_project_images.Count <> 0 Then

            ' get the retailer to build the SEO safe url navigation

            Dim this_retailer As retailer = New retailer(this_your_project.retailer_id, False)

            ' Placeholder keeps the route buildable when the retailer lookup yields ID 0.
            Dim SEO_safe_retailer_name As String = "Retailer_not_found"

            If this_retailer.ID <> 0 Then
                SEO_safe_retailer_name = this_retailer.name
            End If

            ' link thumbnail to the project page
            Dim project_image_container As Web.UI.HtmlControls.HtmlGenericControl = e.Item.FindControl("div_project_image_container")
            ' For example, project 12 whose first image has id 34 gives
            ' url(/images/your_projects/12/thumbnail/34.jpg).
            project_image_container.Style.Add("background-image", "url(/images/your_projects/" & this_your_project.ID & "/thumbnail/" & my_project_images(0).id & ".jpg)")


            Dim vals As New RouteValueDictionary(New With {.retailer_name = my_general_tools.route_safe(SEO_safe_retailer_name), .your_kitchen_name = my_general_tools.route_safe("YourKitchen"), .your_kitchen_id = this_your_project.ID})
            ' The named route's URL pattern arranges these three values into the final path.
            Dim vPath = RouteTable.Routes.GetVirtualPath(Nothing, "YourKitchensProjectRoute", vals)

            project_image_container.Attributes.Add("OnClick", "location.href='" & vPath.VirtualPath & "'")

            ' full heading
            Dim lbl_project_title As Label = e.Item.FindControl("lbl_project_title")
            lbl_project_title.Text = this_your_project.dynamic_SEO_title

        End If

    End Sub

End Class
