' Builds the collections page: on the first request it marks the navigation selection and binds
' the active public collections to an outer repeater. As each collection row binds, its thumbnail
' background, name and paragraph-formatted description are filled, and its active public ranges
' are bound to a nested repeater in that row. Each range row then gets a name link and an image
' link to one short route, showing the range's search image or a default picture.
Imports System.Web.UI.WebControls

Public Class collections1
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Data is fetched and bound only on the first request, not on postbacks.
        If Not IsPostBack Then
            Dim my_events_controller As New events_controller
            Call my_events_controller.set_nav_selection("our_collections", e)

            Dim my_coll_collection As New coll_collection

            ' Get the collections
            my_coll_collection.get_active_public_coll_collections_for_website()
            ' The collection object itself is the data source, so each row's DataItem is a coll,
            ' which the item handler casts.
            rpt_collection_links.DataSource = my_coll_collection
            rpt_collection_links.DataBind()
        End If
    End Sub
    Private Sub rpt_collection_links_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_collection_links.ItemDataBound
        Dim my_general_tools As New general_tools
        Dim my_class_tools As New class_tools
        Dim coll_current As coll
        coll_current = CType(e.Item.DataItem, coll)

        Dim div_collection_image As System.Web.UI.HtmlControls.HtmlGenericControl = CType(e.Item.FindControl("div_collection_image"), System.Web.UI.HtmlControls.HtmlGenericControl)
        ' The trimmed image filename becomes a thumbnail URL with a .jpg suffix, applied as the
        ' div's CSS background.
        div_collection_image.Style.Add("background-image", "url(https://images.sydavia.example/uploads/thumbnails/" & coll_current.image_filename.Trim & ".jpg)")

        Dim lit_collection_name As Literal = CType(e.Item.FindControl("lit_collection_name"), Literal)
        lit_collection_name.Text = coll_current.collection_full_name

        Dim lit_collection_description As Literal = CType(e.Item.FindControl("lit_collection_description"), Literal)
        lit_collection_description.Text = my_class_tools.format_as_paragraphs(coll_current.description)

        ' Populate the range links
        Dim ph_collection_range_links As PlaceHolder = CType(e.Item.FindControl("ph_collection_range_links"), PlaceHolder)
        Dim my_range_collection As New range_collection
        ' One range query runs per collection row, so database work grows with the number of
        ' collections.
        Call my_range_collection.get_active_public_ranges_by_collection_id(coll_current.ID)

        Dim rpt_ranges As Repeater = CType(e.Item.FindControl("rpt_ranges"), Repeater)
        ' Binding here raises ItemDataBound for each range row of this collection.
        rpt_ranges.DataSource = my_range_collection
        rpt_ranges.DataBind()
    End Sub
    Protected Sub rpt_ranges_ItemDataBound(sender As Object, e As RepeaterItemEventArgs)
        ' Header, footer and separator rows carry no data item, so only item and alternating rows
        ' are filled.
        If e.Item.ItemType = ListItemType.AlternatingItem OrElse e.Item.ItemType = ListItemType.Item Then

            Dim my_general_tools As New general_tools

            Dim range_current As range
            range_current = CType(e.Item.DataItem, range)

            Dim my_range_product_image As New range_product_image
            Call my_range_product_image.get_range_product_image_search_image_owner(
                range_current.ID
            )

            Dim hyp_range_name As HyperLink
            Dim hyp_range_image As HyperLink

            hyp_range_name = CType(e.Item.FindControl("hyp_range_name"), HyperLink)
            hyp_range_name.Text = range_current.range_name
            ' The name and image links share this route built from the range name, so both open
            ' the same range page.
            hyp_range_name.NavigateUrl = String.Format("~/{0}", my_general_tools.short_route_safe(range_current.range_name))

            hyp_range_image = CType(e.Item.FindControl("hyp_range_image"), HyperLink)
            ' When the image lookup leaves the filename Nothing, a bundled default picture is
            ' shown instead of a thumbnail.
            If Not IsNothing(my_range_product_image.image_filename) Then
                hyp_range_image.ImageUrl = String.Format("https://images.sydavia.example/uploads/thumbnails/{0}.jpg", my_range_product_image.image_filename)
            Else
                hyp_range_image.ImageUrl = String.Format("/images/door-and-drawer-front.png")
            End If
            hyp_range_image.NavigateUrl = String.Format("~/{0}", my_general_tools.short_route_safe(range_current.range_name))

        End If
    End Sub

End Class
