' Renders the public detail page for one customer kitchen project, identified by the numeric
' your_kitchen_id route value. On the first request Page_Load reads the id from the route and
' loads the project. It then fills the back link, the retailer and display-search links, the
' related-range and related-kitchen lists, the retailer's other-kitchens slider, the Open Graph
' meta tags and the client-side image slider script. The id, titles, range csv and active tab are
' kept in ViewState so postback handlers can rebuild the project without the route. Every request
' that passes the route check ends by rebuilding the info tab panels, after which the tab click
' and display-search handlers react to user actions.
Imports System.Web.Routing
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class yourkitchen
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Project id read from the route on first load and carried through postbacks in ViewState; the
    ''' tab click handler and the info tab rebuild depend on it, and it reads 0 until a valid route
    ''' has set it.
    ''' </summary>
    Public Property current_your_kitchen_id() As Integer
        Get
            If (ViewState("current_your_kitchen_id") Is Nothing) Then
                Return 0
            Else
                Return DirectCast(ViewState("current_your_kitchen_id"), Integer)
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("current_your_kitchen_id") = value
        End Set
    End Property

    ''' <summary>
    ''' Project titles cached on first load; the plain title feeds the display-search wording and
    ''' the SEO title becomes the encoded page heading.
    ''' </summary>
    Public Property current_your_kitchen_title() As String
        Get
            If (ViewState("current_your_kitchen_title") Is Nothing) Then
                Return 0
            Else
                Return DirectCast(ViewState("current_your_kitchen_title"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("current_your_kitchen_title") = value
        End Set
    End Property

    Public Property current_your_kitchen_SEO_title() As String
        Get
            If (ViewState("current_your_kitchen_SEO_title") Is Nothing) Then
                Return 0
            Else
                Return DirectCast(ViewState("current_your_kitchen_SEO_title"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("current_your_kitchen_SEO_title") = value
        End Set
    End Property

    ''' <summary>
    ''' Comma-separated range ids of the project, taken from the loaded project and handed to the
    ''' display search page when that link is clicked.
    ''' </summary>
    Public Property current_your_kitchen_range_id_csv() As String
        Get
            If (ViewState("current_your_kitchen_range_id_csv") Is Nothing) Then
                Return ""
            Else
                Return DirectCast(ViewState("current_your_kitchen_range_id_csv"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("current_your_kitchen_range_id_csv") = value
        End Set
    End Property

    ''' <summary>
    ''' Value of the currently selected info tab, matched against the bullet list item values;
    ''' defaults to "Description", the only tab the page adds and the only mode
    ''' populate_your_kitchen_info_tabs renders.
    ''' </summary>
    Public Property your_kitchen_info_tab_mode() As String
        Get
            If (ViewState("your_kitchen_info_tab_mode") Is Nothing) Then
                Return "Description"
            Else
                Return DirectCast(ViewState("your_kitchen_info_tab_mode"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("your_kitchen_info_tab_mode") = value
        End Set
    End Property

    ''' <summary>
    ''' Empty until populate_image_slider fills it from the related-displays text of the first
    ''' slider image; later images leave it unchanged because it is only set while empty.
    ''' </summary>
    Public Property page_title() As String
        Get
            If (ViewState("page_title") Is Nothing) Then
                Return String.Empty
            Else
                Return DirectCast(ViewState("page_title"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("page_title") = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the SEO title built with argument 1, distinct from current_your_kitchen_SEO_title,
    ''' which is built with argument 2.
    ''' </summary>
    Public Property page_description() As String
        Get
            If (ViewState("page_description") Is Nothing) Then
                Return String.Empty
            Else
                Return DirectCast(ViewState("page_description"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("page_description") = value
        End Set
    End Property

    ''' <summary>
    ''' Read from application settings each time the page object is created, before Load runs; it is
    ''' used only for the app id meta tag when a social post is found.
    ''' </summary>
    Dim facebook_app_id As String = System.Web.Configuration.WebConfigurationManager.AppSettings("facebook:AppId").ToString.Trim

    ''' <summary>
    ''' Everything inside the Not IsPostBack block runs once per page view and is then carried by
    ''' ViewState and control state; only the info tab rebuild at the end runs on postbacks too.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim events_controller As events_controller = New events_controller
        events_controller.set_nav_selection("your_kitchens", e)

        Dim general_tools As general_tools = New general_tools
        Dim route_safe_collection_name As String = String.Empty
        Dim route_safe_range_name As String = String.Empty
        Dim route_safe_finish_type_name As String = String.Empty
        Dim is_valid_route As Boolean = True
        Dim field_ordinal As Integer = 0

        If Not IsPostBack Then

            'Set up link back
            If Not IsNothing(Request.UrlReferrer) Then
                ' Checked from most to least specific: "YourKitchens/Search" and
                ' "/YourKitchens/Competition" must be tested before the bare "YourKitchens", which
                ' would otherwise match both. A referrer matching none of the four leaves the back
                ' link as the markup defines it.
                If InStr(Request.UrlReferrer.ToString, "YourKitchens/Search") <> 0 Then
                    hyp_back.NavigateUrl = "~/YourKitchens/Search"
                    lbl_back_link_text.Text = " to your kitchens search"
                ElseIf InStr(Request.UrlReferrer.ToString, "/YourKitchens/Competition") <> 0 Then
                    hyp_back.NavigateUrl = "~/YourKitchens/Competition"
                    lbl_back_link_text.Text = " to competition"
                ElseIf InStr(Request.UrlReferrer.ToString, "YourKitchens") <> 0 Then
                    hyp_back.NavigateUrl = "~/YourKitchens"
                    lbl_back_link_text.Text = " to your kitchens"
                ElseIf InStr(Request.UrlReferrer.ToString, "/Retailers/") <> 0 Then
                    ' A retailer URL varies with the retailer, so the link steps back through the
                    ' browser history instead of rebuilding that URL.
                    hyp_back.NavigateUrl = "#"
                    hyp_back.Attributes.Add("onclick", "javascript:history.go(-1);return false;")
                    lbl_back_link_text.Text = " to retailer"
                End If
            Else
                ' With no referrer (direct visit, bookmark) there is nowhere to return to, so the
                ' back link is hidden.
                hyp_back.Visible = False
                lbl_back_link_text.Text = String.Empty
            End If

            ' Route values are objects; IsNumeric guards the CInt conversion. A missing or
            ' non-numeric id marks the route invalid.
            If (IsNumeric(Me.Page.RouteData.Values("your_kitchen_id"))) Then
                current_your_kitchen_id = CInt(Me.Page.RouteData.Values("your_kitchen_id"))
            Else
                is_valid_route = False
            End If

            'Exit on a invalid route
            If Not (is_valid_route) Then
                ' Leaves the page unpopulated. is_valid_route stays False, so the info tab rebuild
                ' at the end of Page_Load is skipped as well.
                Exit Sub
            End If

            ' Each title is read right after the build call that produces it. dynamic_SEO_title is
            ' read again after build_dynamic_SEO_title(1), so the argument-2 result must already
            ' be copied into current_your_kitchen_SEO_title.
            Dim selected_your_kitchen As your_project = New your_project(current_your_kitchen_id, False)
            selected_your_kitchen.build_dynamic_title()
            selected_your_kitchen.build_dynamic_SEO_title(2)
            current_your_kitchen_title = selected_your_kitchen.dynamic_title
            current_your_kitchen_range_id_csv = selected_your_kitchen.range_id_csv
            current_your_kitchen_SEO_title = selected_your_kitchen.dynamic_SEO_title

            'RELATED DISPLAYS
            selected_your_kitchen.build_dynamic_SEO_title(1)
            ' The argument-1 SEO title becomes the page description, separate from the argument-2
            ' heading text.
            page_description = selected_your_kitchen.dynamic_SEO_title

            'Set link to retailer
            hyp_retailer_information.Text = "Click here"
            ' The retailer name is HTML-encoded because it is written into a label's Text, which
            ' is emitted as markup.
            lbl_retailer_information.Text = String.Format("for more information about {0}.", Server.HtmlEncode(selected_your_kitchen.retailer_name))

            ' The retailer link URL is generated from the named route "RetailerRoute", so it
            ' follows that route's pattern instead of a hand-built string.
            Dim rd_retailer As New RouteValueDictionary(New With {.retailer_name = general_tools.route_safe(selected_your_kitchen.retailer_name), .retailer_id = selected_your_kitchen.retailer_id})
            Dim rdpath_retailer As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "RetailerRoute", rd_retailer)
            hyp_retailer_information.NavigateUrl = rdpath_retailer.VirtualPath

            'Looking for stockist at
            lb_display_search.Text = "Click here"
            Try
                ' Keeps only the title text before " for " and turns " and " into " or ". For
                ' example, "Shaker in Oak and Walnut for Kitchen" gives "to find a display of
                ' Shaker in Oak or Walnut near you."; any exception while building it falls back
                ' to the generic sentence.
                lbl_display_search_text.Text = String.Format("to find a display of {0} near you.", Split(current_your_kitchen_title, " for ")(0)).Replace(" and ", " or ")
            Catch ex As Exception
                lbl_display_search_text.Text = "to find a display near you."
            End Try

            ' The SEO title is encoded here because the label renders its Text as raw markup.
            lbl_your_kitchen_title.Text = Server.HtmlEncode(current_your_kitchen_SEO_title)

            'Populate related items
            Dim relateddisplays_your_project_products As your_project_product_collection = New your_project_product_collection
            ' Related ranges, the related-kitchens list and its placeholder are only handled when
            ' the project has at least one active public product; otherwise those controls keep
            ' their markup defaults.
            relateddisplays_your_project_products.get_active_public_your_project_products_by_your_project_id(current_your_kitchen_id)
            If relateddisplays_your_project_products.Count <> 0 Then

                Dim your_project_product_id_csv As String = String.Empty

                For Each your_project_product As your_project_product In relateddisplays_your_project_products
                    ' A comma goes before every id except the first, so products 12, 15 and 20
                    ' give "12,15,20".
                    If your_project_product_id_csv.Trim.Length <> 0 Then
                        your_project_product_id_csv = your_project_product_id_csv & ","
                    End If

                    your_project_product_id_csv = your_project_product_id_csv & your_project_product.product_id
                Next

                'Get the range id csv
                Dim relateddisplays_related_ranges As range_collection = New range_collection
                ' The range lookup receives the product id csv built just above, turning this
                ' project's products into the ranges they belong to.
                relateddisplays_related_ranges.get_active_public_current_range_associates_by_product_id_csv(your_project_product_id_csv)

                For Each range As range In relateddisplays_related_ranges
                    Dim rd As New RouteValueDictionary(New With {.collection_name = general_tools.route_safe(range.collection_name), .range_name = general_tools.route_safe(range.range_name), .range_id = range.ID})
                    Dim rdpath As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "RangeRoute", rd)

                    Dim range_item As System.Web.UI.WebControls.ListItem = New System.Web.UI.WebControls.ListItem
                    range_item.Text = range.range_name
                    range_item.Value = rdpath.VirtualPath

                    ' Inserting at a counter that rises by one per item adds items in collection
                    ' order, the same as appending.
                    bl_associated_ranges.Items.Insert(field_ordinal, range_item)
                    field_ordinal = field_ordinal + 1
                Next
                ' field_ordinal is shared by the next list, so it is reset to start that list at
                ' position 0.
                field_ordinal = 0

                'Other kitchens by product
                Dim relatedkitchens_your_projects As your_project_collection = New your_project_collection

                ' The current project id is passed in along with the arguments 0 and 1.
                relatedkitchens_your_projects.get_active_public_your_projects_related_by_products(current_your_kitchen_id, 0, 1)
                If relatedkitchens_your_projects.Count <> 0 Then
                    ph_related_items_other_kitchens_by_products.Visible = True
                    ' Both heading variants are hidden first; then the one matching the number of
                    ' entries in range_id_csv is shown. "7" splits into one entry and gives the
                    ' singular heading, "7,9" gives the plural one, and an empty csv also splits
                    ' into one entry.
                    lbl_other_your_kitchens_title_multiple_items.Visible = False
                    lbl_other_your_kitchens_title_single_item.Visible = False

                    'Count the number of associated ranges
                    If selected_your_kitchen.range_id_csv.Split(",").Count = 1 Then
                        lbl_other_your_kitchens_title_single_item.Visible = True
                    Else
                        lbl_other_your_kitchens_title_multiple_items.Visible = True
                    End If

                    For Each your_kitchen As your_project In relatedkitchens_your_projects
                        Dim rd As New RouteValueDictionary(New With {.retailer_name = general_tools.route_safe(your_kitchen.retailer_name), .your_kitchen_name = general_tools.route_safe("YourKitchen"), .your_kitchen_id = your_kitchen.ID})
                        Dim rdpath As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "YourKitchensProjectRoute", rd)

                        your_kitchen.build_dynamic_title()

                        Dim bl_other_kitchens_by_product_item As System.Web.UI.WebControls.ListItem = New System.Web.UI.WebControls.ListItem
                        bl_other_kitchens_by_product_item.Text = your_kitchen.dynamic_title
                        bl_other_kitchens_by_product_item.Value = rdpath.VirtualPath

                        bl_other_kitchens_by_product.Items.Insert(field_ordinal, bl_other_kitchens_by_product_item)
                        field_ordinal = field_ordinal + 1
                    Next

                Else
                    ph_related_items_other_kitchens_by_products.Visible = False
                End If
                field_ordinal = 0

            End If

            'Other kitchens by retailer
            Dim other_your_kitchens As your_project_collection = New your_project_collection

            ' The current project's own ID is passed alongside its retailer id, so this lookup is
            ' for the retailer's other projects.
            other_your_kitchens.get_other_active_your_projects_by_retailer_id(selected_your_kitchen.retailer_id, selected_your_kitchen.ID, 0, 1)
            If other_your_kitchens.Count = 0 Then
                ph_other_kitchens.Visible = False
            Else
                ph_other_kitchens.Visible = True
                lbl_other_kitchens_company_name.Text = Server.HtmlEncode(selected_your_kitchen.retailer_name)
                ' Binding raises rpt_slider_slides_ItemDataBound for each project, which fills
                ' that slide's caption, thumbnail and click target.
                rpt_slider_slides.DataSource = other_your_kitchens
                rpt_slider_slides.DataBind()
            End If

            Dim bl_info_tabs_description_item As System.Web.UI.WebControls.ListItem = New System.Web.UI.WebControls.ListItem
            bl_info_tabs_description_item.Text = "Description"
            bl_info_tabs_description_item.Value = "Description"
            ' Only a Description tab is added. your_kitchen_info_tab_mode is set to match so the
            ' tab rebuild marks it active.
            bl_info_tabs.Items.Insert(field_ordinal, bl_info_tabs_description_item)
            field_ordinal = field_ordinal + 1
            your_kitchen_info_tab_mode = "Description"

            ' Needs current_your_kitchen_id to be set already, since it builds image paths and
            ' product lookups from it.
            populate_image_slider()

            'Get the latest facebook post
            Dim facebook_post As facebook_post = New facebook_post
            ' The Open Graph tags are filled only when a post is found, that is when its ID is
            ' non-zero; otherwise they keep their markup values.
            facebook_post.get_latest_fb_post_by_type_item_item(1, current_your_kitchen_id)

            If facebook_post.ID <> 0 Then
                og_meta_title.Attributes.Item("content") = facebook_post.name
                og_meta_image.Attributes.Item("content") = String.Format("http://dev.sydavia.co.uk/{0}", facebook_post.image_filename)
                og_meta_url.Attributes.Item("content") = facebook_post.link
                og_meta_type.Attributes.Item("content") = "website"
                og_meta_description.Attributes.Item("content") = facebook_post.description
                fb_meta_app_id.Attributes.Item("content") = facebook_app_id
            End If
            'End facebook post
        End If

        ' Runs on first load and on every postback. On a tab click postback, Load runs before the
        ' Click handler, so the panels are built with the old mode here and then rebuilt with the
        ' new one by bl_info_tabs_Click.
        If is_valid_route Then
            Dim selected_your_kitchen As your_project = New your_project(current_your_kitchen_id, False)
            populate_your_kitchen_info_tabs(selected_your_kitchen)
        End If

    End Sub

    ''' <summary>
    ''' Fills one slide of the retailer's other-kitchens slider from the your_project bound to that
    ''' repeater item.
    ''' </summary>
    Private Sub rpt_slider_slides_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_slider_slides.ItemDataBound

        Dim general_tools As general_tools = New general_tools
        Dim route_safe_collection_name As String = String.Empty
        Dim route_safe_range_name As String = String.Empty
        Dim route_safe_finish_type_name As String = String.Empty
        Dim is_valid_route As Boolean = True
        Dim field_ordinal As Integer = 0

        ' The bound item is cast to your_project, the element type of the collection bound in
        ' Page_Load.
        Dim your_kitchen As your_project = DirectCast(e.Item.DataItem, your_project)
        your_kitchen.build_dynamic_title()

        'CAPTION
        Dim lbl_slide_caption As System.Web.UI.WebControls.Label = CType(e.Item.FindControl("lbl_slide_caption"), System.Web.UI.WebControls.Label)
        ' The caption keeps only the dynamic title text before " for ", trimmed, so "Shaker in Oak
        ' for Kitchen" is captioned "Shaker in Oak".
        lbl_slide_caption.Text = Split(your_kitchen.dynamic_title, " for ")(0).ToString.Trim

        'CONTAINER
        Dim your_project_fader_image_collection As your_project_fader_image_collection = New your_project_fader_image_collection
        your_project_fader_image_collection.get_active_your_project_fader_images_by_your_project_id(your_kitchen.ID)

        Dim div_slide_image_container As System.Web.UI.HtmlControls.HtmlGenericControl = CType(e.Item.FindControl("div_slide_image_container"), System.Web.UI.HtmlControls.HtmlGenericControl)

        If your_project_fader_image_collection.Count <> 0 Then
            ' Uses the first active fader image as the slide thumbnail: project 42 with first
            ' image 7 gives url('/images/your_projects/42/thumbnail/7.jpg'). With no images no
            ' background is set.
            div_slide_image_container.Style.Add("background-image", "url('/images/your_projects/" & your_kitchen.ID & "/thumbnail/" & your_project_fader_image_collection(0).ID & ".jpg')")
        End If

        'ROUTE
        Dim rd As New RouteValueDictionary(New With {.retailer_name = general_tools.route_safe(your_kitchen.retailer_name), .your_kitchen_name = general_tools.route_safe("YourKitchen"), .your_kitchen_id = your_kitchen.ID})
        Dim rdpath As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "YourKitchensProjectRoute", rd)

        ' The whole slide acts as a link by setting location.href to the virtual path generated
        ' from YourKitchensProjectRoute.
        div_slide_image_container.Attributes.Add("OnClick", "location.href='" & rdpath.VirtualPath & "'")

    End Sub

    ''' <summary>
    ''' Builds one JavaScript statement that creates the page's image slider. It passes four
    ''' parallel arrays with one entry per active fader image: file names, background positions,
    ''' related-displays text and descriptions. The arrays stay aligned because each loop pass
    ''' appends exactly one entry to each.
    ''' </summary>
    Sub populate_image_slider()

        Dim slider_id As String = "slider_1"
        ' Image ids are appended to this folder on the client, so project 42 uses
        ' /images/your_projects/42/fullsize/.
        Dim image_url As String = String.Format("/images/your_projects/{0}/fullsize/", current_your_kitchen_id)
        Dim dropdown_style As String = "label"

        Dim your_project_fader_image_collection As your_project_fader_image_collection = New your_project_fader_image_collection
        your_project_fader_image_collection.get_active_your_project_fader_images_by_your_project_id(current_your_kitchen_id)

        Dim sb_slider_item As Text.StringBuilder = New Text.StringBuilder
        Dim array_image_ids_csv As String = ""
        Dim array_image_positions_csv As String = ""

        Dim array_descriptions_csv As String = ""

        Dim array_related_ranges_csv As String = ""

        Dim product_collection1 As product_collection = New product_collection
        ' Loaded once outside the image loop; the related-displays text depends only on these
        ' products, so every image gets the same text.
        product_collection1.get_all_products_in_use_by_given_your_kitchen_id(current_your_kitchen_id)

        For Each your_project_fader_image As your_project_fader_image In your_project_fader_image_collection

            If array_image_ids_csv.Trim.Length <> 0 Then
                array_image_ids_csv = array_image_ids_csv & ","
            End If
            ' Each entry is double-quoted, giving a JavaScript string array such as
            ' "7.jpg","8.jpg".
            array_image_ids_csv = array_image_ids_csv & Chr(34) & your_project_fader_image.ID & ".jpg" & Chr(34)

            Dim image_position As String = String.Empty
            ' Only the vertical position varies: an image_position of 30 becomes '50% 30%'.
            image_position = String.Format("50% {0}%", your_project_fader_image.image_position)

            If array_image_positions_csv.Trim.Length <> 0 Then
                array_image_positions_csv = array_image_positions_csv & ","
            End If
            array_image_positions_csv = array_image_positions_csv & "'" & image_position & "'"

            'Get the related displays
            Dim dt_related_displays As System.Data.DataTable = New DataTable
            ' The grouping table is rebuilt from scratch on every image pass, so rows never
            ' accumulate across images.
            dt_related_displays.Columns.Add("range_id")
            dt_related_displays.Columns.Add("range_name")
            dt_related_displays.Columns.Add("finish_type_id")
            dt_related_displays.Columns.Add("finish_type_name")
            dt_related_displays.Columns.Add("finish_id_csv")
            dt_related_displays.Columns.Add("finish_name_csv")


            For Each product1 As product In product_collection1
                ' Creates one row per distinct range and finish type pair; Select finds an
                ' existing pair, so duplicates are skipped.
                If dt_related_displays.Select("range_id = " & product1.range_id & " AND finish_type_id = " & product1.finish_type_id).Count = 0 Then
                    Dim dr As System.Data.DataRow = dt_related_displays.NewRow
                    dr.Item("range_id") = product1.range_id
                    dr.Item("range_name") = product1.range_name
                    dr.Item("finish_type_id") = product1.finish_type_id
                    dr.Item("finish_type_name") = product1.finish_type_name
                    dr.Item("finish_id_csv") = ""
                    dr.Item("finish_name_csv") = ""
                    dt_related_displays.Rows.Add(dr)
                End If
            Next

            For Each product1 As product In product_collection1
                For Each dr As System.Data.DataRow In dt_related_displays.Rows
                    ' Second pass: each product adds its finish id and name, each followed by a
                    ' comma, to its pair's row, for example "Ivory,Sage,".
                    If dr.Item("range_id") = product1.range_id And dr.Item("finish_type_id") = product1.finish_type_id Then
                        'FINISH ID
                        dr.Item("finish_id_csv") = dr.Item("finish_id_csv") & product1.finish_id & ","
                        'FINISH NAME
                        dr.Item("finish_name_csv") = dr.Item("finish_name_csv") & product1.finish_name & ","
                    End If
                Next
            Next

            Dim new_ordered_dt_related_displays As DataView = New DataView(dt_related_displays)
            ' Rows are sorted by range name, then finish type name, so all finish types of a range
            ' are adjacent; ToTable(True) then drops exact duplicate rows.
            new_ordered_dt_related_displays.Sort = "range_name ASC, finish_type_name ASC"
            dt_related_displays = new_ordered_dt_related_displays.ToTable()
            dt_related_displays = dt_related_displays.DefaultView.ToTable(True)

            'CONCATENATE INTO STRING
            Dim sb_related_displays As Text.StringBuilder = New Text.StringBuilder

            Dim previous_range_id As Integer = 0
            Dim previous_finish_type_id As Integer = 0
            Dim current_range_id As Integer = 0
            Dim current_finish_type_id As Integer = 0
            Dim counter As Integer = 0

            For Each dr As System.Data.DataRow In dt_related_displays.Rows
                current_range_id = CType(dr.Item("range_id"), Integer)
                current_finish_type_id = CType(dr.Item("finish_type_id"), Integer)

                ' A new range starts a new phrase, with " with " between ranges after the first,
                ' and resets the per-range finish type counter.
                If previous_range_id = 0 Or current_range_id <> previous_range_id Then
                    If sb_related_displays.ToString.Count <> 0 Then
                        sb_related_displays.Append(" with ")
                    End If
                    sb_related_displays.Append("" & dr.Item("range_name") & " in ")
                    counter = 0
                End If

                ' The range check makes sure the first finish type of each new range is written
                ' even when its id equals the previous range's last one. Later finish types in the
                ' same range are joined with " with ", so Shaker with Painted (Ivory, Sage) and
                ' Wood (Oak) reads "Shaker in Painted Ivory and Sage with Wood Oak".
                If previous_finish_type_id = 0 Or current_finish_type_id <> previous_finish_type_id Or current_range_id <> previous_range_id Then

                    counter = counter + 1
                    If counter > 1 Then
                        'no need to type the full range name more than once
                        sb_related_displays.Append(" with ")
                    End If

                    If dr.Item("finish_type_name").ToString.Trim.Length <> 0 Then
                        sb_related_displays.Append(dr.Item("finish_type_name"))
                    End If
                End If

                Dim modified_finish_names_csv As String

                ' Drops the trailing commas, turns the last comma into " and " and spaces the
                ' rest: "Ivory,Sage,Stone," becomes "Ivory, Sage and Stone". A single name has no
                ' comma left and is used as is.
                modified_finish_names_csv = dr.Item("finish_name_csv").ToString.TrimEnd(",")
                Dim pos As Integer = modified_finish_names_csv.LastIndexOf(",")
                If pos >= 0 Then
                    modified_finish_names_csv = modified_finish_names_csv.Substring(0, pos) & " and " & modified_finish_names_csv.Substring(pos + 1)
                End If

                modified_finish_names_csv = Replace(modified_finish_names_csv, ",", ", ")

                sb_related_displays.Append(" " & modified_finish_names_csv)

                previous_finish_type_id = current_finish_type_id
                previous_range_id = current_range_id
            Next

            ' Adds this image's related-displays text as one double-quoted array entry.
            If array_related_ranges_csv.Trim.Length <> 0 Then
                array_related_ranges_csv = array_related_ranges_csv & ","
            End If
            array_related_ranges_csv = array_related_ranges_csv & Chr(34) & sb_related_displays.ToString & Chr(34)

            'Get the page title
            If page_title.Trim.Length = 0 Then
                ' Only the first image sets the title, since later passes find it non-empty; with
                ' no images it stays empty.
                page_title = String.Format("{0} by Sydavia", sb_related_displays.ToString)
            End If

            'Get the description
            Dim description As String = String.Empty
            description = ""

            If array_descriptions_csv.Trim.Length <> 0 Then
                array_descriptions_csv = array_descriptions_csv & ","
            End If
            ' Adds one description entry per image so this array stays the same length as the
            ' other three.
            array_descriptions_csv = array_descriptions_csv & Chr(34) & description & Chr(34)

        Next

        ' Doubled quotes inside the format are literal quotes. A two-image project 42 yields
        ' something like slider_1 = new
        ' slider("slider_1","/images/your_projects/42/fullsize/",["7.jpg","8.jpg"],['50% 30%','50%
        ' 60%'],"label",[...],["",""]); with no images every array is [].
        Dim sb_slider_javascript As String = String.Format("{0} = new slider(""{1}"",""{2}"",[{3}],[{4}],""{5}"",[{6}],[{7}]);", slider_id, slider_id, image_url, array_image_ids_csv, array_image_positions_csv, dropdown_style, array_related_ranges_csv, array_descriptions_csv)
        ' Passing True makes ScriptManager wrap the statement in script tags; the key
        ' "slider_script" limits it to one registration per page type.
        ScriptManager.RegisterStartupScript(Page, Page.GetType(), "slider_script", sb_slider_javascript, True)
    End Sub

    ''' <summary>
    ''' Shows the panel for your_kitchen_info_tab_mode and marks the matching tab active; called
    ''' from Page_Load on every valid request and again from the tab click handler.
    ''' </summary>
    Sub populate_your_kitchen_info_tabs(ByVal current_your_kitchen As your_project)
        ' Every panel is hidden first, so only the selected mode's panel is visible; a mode with
        ' no Case branch leaves all of them hidden.
        pnl_range_info_description.Visible = False
        pnl_range_info_finish_type.Visible = False
        pnl_range_info_doors.Visible = False

        'Active the tab
        For Each item As System.Web.UI.WebControls.ListItem In bl_info_tabs.Items
            ' Sets the class attribute "active" on the tab whose value equals the current mode and
            ' clears it on the others.
            If item.Value = your_kitchen_info_tab_mode Then
                item.Attributes.Item("Class") = "active"
            Else
                item.Attributes.Item("Class") = ""
            End If
        Next

        Dim class_tools As class_tools = New class_tools

        ' "Description" is the only mode with a branch here.
        Select Case your_kitchen_info_tab_mode
            Case "Description"
                lit_range_description.Text = class_tools.format_as_paragraphs(current_your_kitchen.brief)
                img_bespoke_painted.Visible = False
                img_tailored_fit.Visible = False
                bl_features.Items.Clear()

                Dim your_project_product_collection As New your_project_product_collection
                ' Products are loaded with current_your_kitchen_id from ViewState, not with the
                ' passed project's own id.
                your_project_product_collection.get_active_public_your_project_products_by_your_project_id(current_your_kitchen_id)

                If your_project_product_collection.Count <> 0 Then

                    Dim your_project_product_id_csv As String = String.Empty

                    For Each your_project_product As your_project_product In your_project_product_collection
                        If your_project_product_id_csv.Trim.Length <> 0 Then
                            your_project_product_id_csv = your_project_product_id_csv & ","
                        End If

                        your_project_product_id_csv = your_project_product_id_csv & your_project_product.product_id
                    Next

                    'Get the range features
                    Dim unique_range_features As range_feature_collection = New range_feature_collection
                    ' bl_features was cleared above, so with no products the features list stays
                    ' empty instead of keeping items from a previous bind.
                    unique_range_features.get_active_unique_range_features_by_product_id_csv(your_project_product_id_csv)
                    bl_features.DataSource = unique_range_features
                    bl_features.DataBind()

                    Dim unique_ranges As New range_collection
                    Dim range_sums As System.Data.DataTable = unique_ranges.get_active_range_sums_by_product_id_csv_dt(your_project_product_id_csv)

                    If range_sums.Rows.Count <> 0 Then

                        ' Only the first row of the range sums is read; a non-zero count turns the
                        ' matching badge image on, and the badges start hidden above.
                        If range_sums.Rows(0).Item("tailored_fit_count") <> 0 Then
                            img_tailored_fit.Visible = True
                        End If

                        If range_sums.Rows(0).Item("bespoke_painted_count") <> 0 Then
                            img_bespoke_painted.Visible = True
                        End If
                    End If

                End If
                pnl_range_info_description.Visible = True
        End Select
    End Sub

    ''' <summary>
    ''' Renders one finish per item of rpt_finish_type_products; for an empty data source it shows
    ''' only the footer's empty message.
    ''' </summary>
    Private Sub rpt_finish_type_products_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_finish_type_products.ItemDataBound

        ' The data source is enumerated and counted on every item event. When it is empty, the
        ' footer turns on its empty message and all other item types exit early.
        If CType(rpt_finish_type_products.DataSource, IEnumerable).Cast(Of Object)().Count = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                Dim lbl_product_displays_empty As System.Web.UI.WebControls.Label = CType(e.Item.FindControl("lbl_product_displays_empty"), System.Web.UI.WebControls.Label)
                lbl_product_displays_empty.Visible = True
            End If
            Exit Sub
        End If

        ' Header, footer and separator items carry no product, so only data rows are filled.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim finish_type As product = DirectCast(e.Item.DataItem, product)

            Dim lbl_product_name As System.Web.UI.WebControls.Label = CType(e.Item.FindControl("lbl_product_name"), System.Web.UI.WebControls.Label)
            Dim product_name = ""

            ' The finish type name is put in front of the finish name only when present: "Painted
            ' Ivory", or just "Ivory" when the type name is blank.
            If finish_type.finish_type_name.Trim.Length <> 0 Then
                product_name = finish_type.finish_type_name & " "
            End If
            product_name = product_name & finish_type.finish_name
            lbl_product_name.Text = product_name

            Dim div_finish As System.Web.UI.HtmlControls.HtmlGenericControl = CType(e.Item.FindControl("div_finish"), System.Web.UI.HtmlControls.HtmlGenericControl)

            Dim finish_img As String = String.Empty

            ' Uses the uploaded finish image as the CSS background when a filename exists,
            ' otherwise the finish_rgb value.
            If finish_type.finish_image_filename.Trim.Length <> 0 Then
                finish_img = "url(/uploads/finishes/" & finish_type.finish_image_filename.Trim & ")"
            Else
                finish_img = finish_type.finish_rgb
            End If

            div_finish.Attributes.Add("style", "background:" & finish_img)

            Dim div_stocked_finish As System.Web.UI.HtmlControls.HtmlGenericControl = CType(e.Item.FindControl("div_stocked_finish"), System.Web.UI.HtmlControls.HtmlGenericControl)

            'Stocked?
            If finish_type.stock = 1 Then
                ' Only a stock value of exactly 1 shows the stocked marker; any other value hides
                ' it.
                div_stocked_finish.Visible = True
            Else
                div_stocked_finish.Visible = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Renders door images for rpt_doors using the same empty-source pattern as the finish
    ''' repeater.
    ''' </summary>
    Private Sub rpt_doors_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_doors.ItemDataBound

        If CType(rpt_doors.DataSource, IEnumerable).Cast(Of Object)().Count = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                Dim lbl_doors_empty As System.Web.UI.WebControls.Label = CType(e.Item.FindControl("lbl_doors_empty"), System.Web.UI.WebControls.Label)
                lbl_doors_empty.Visible = True
            End If
            Exit Sub
        End If

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim range_product_image As range_product_image = DirectCast(e.Item.DataItem, range_product_image)

            Dim lbl_door_name As System.Web.UI.WebControls.Label = CType(e.Item.FindControl("lbl_door_name"), System.Web.UI.WebControls.Label)
            lbl_door_name.Text = range_product_image.name

            Dim img_door As System.Web.UI.HtmlControls.HtmlImage = CType(e.Item.FindControl("img_door"), System.Web.UI.HtmlControls.HtmlImage)

            Dim image_path As String = String.Empty

            ' The image source is set only when a filename exists; otherwise img_door keeps
            ' whatever src the markup gives it.
            If range_product_image.image_filename.Trim.Length <> 0 Then
                image_path = "https://images.sydavia.co.uk/uploads/thumbnails/" & range_product_image.image_filename.Trim & ".jpg"
                img_door.Src = image_path
            End If

        End If

    End Sub

    ''' <summary>
    ''' Maps the clicked bullet index to its item value, stores it as the tab mode in ViewState, and
    ''' rebuilds the panels for the project reloaded from the ViewState id.
    ''' </summary>
    Private Sub bl_info_tabs_Click(sender As Object, e As BulletedListEventArgs) Handles bl_info_tabs.Click
        Dim selected_tab As Integer = e.Index
        Dim tab As System.Web.UI.WebControls.ListItem = bl_info_tabs.Items(selected_tab)
        ' Storing the mode in ViewState keeps the chosen tab selected on later postbacks.
        your_kitchen_info_tab_mode = tab.Value
        Dim selected_your_kitchen As your_project = New your_project(current_your_kitchen_id, False)
        populate_your_kitchen_info_tabs(selected_your_kitchen)
    End Sub

    ''' <summary>
    ''' Hands the project's range id csv to the display search page through Session, since the
    ''' redirect starts a new request that cannot see this page's ViewState.
    ''' </summary>
    Private Sub lb_display_search_Click(sender As Object, e As EventArgs) Handles lb_display_search.Click
        Dim fad_search_term As String = ""

        fad_search_term = current_your_kitchen_range_id_csv
        Session("fad_search_term") = fad_search_term
        Response.Redirect("~/DisplaySearch")
    End Sub

End Class
