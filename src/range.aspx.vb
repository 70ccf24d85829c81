' Renders a public page for one kitchen range, chosen by the numeric range_id route value, and
' redirects to the site root when that id is absent, non-numeric or matches no range. On the first
' request Page_Load sets the back link from the referrer and loads the range. It stores the id and
' names in ViewState and binds the slider, related-literature repeaters and the JavaScript image
' fader. On every request, postbacks included, populate_full_range_info rebuilds the description,
' features, doors, handles and finish panels from the same id. Repeater ItemDataBound handlers
' fill each row and bind nested repeaters, and several handlers re-read current_range_id from
' ViewState.
Option Explicit On
Imports System.Linq
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Web.Routing
Imports System.Collections.Generic

Public Class range1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared helper instance used by the finish-type row handler to turn a description into
    ''' paragraphs, so that handler does not create one per row.
    ''' </summary>
    Dim my_class_tools As New class_tools

    ''' <summary>
    ''' Kept in ViewState so postbacks and the display-search click still know which range the first
    ''' request loaded; reads as 0 until Page_Load stores a value.
    ''' </summary>
    Public Property current_range_id() As Integer
        Get
            If (ViewState.Item("current_range_id") Is Nothing) Then
                Return 0
            Else
                Return DirectCast(ViewState.Item("current_range_id"), Integer)
            End If
        End Get

        Set(ByVal value As Integer)
            ViewState.Item("current_range_id") = value
        End Set
    End Property

    ''' <summary>
    ''' Filled once on the first request from the loaded range and carried across postbacks in
    ''' ViewState, like the range name properties below.
    ''' </summary>
    Public Property current_collection_name() As String
        Get
            If (ViewState.Item("current_collection_name") Is Nothing) Then
                Return 0
            Else
                Return DirectCast(ViewState.Item("current_collection_name"), String)
            End If
        End Get

        Set(ByVal value As String)
            ViewState.Item("current_collection_name") = value
        End Set
    End Property

    Public Property current_range_name() As String
        Get
            If (ViewState.Item("current_range_name") Is Nothing) Then
                Return 0
            Else
                Return DirectCast(ViewState.Item("current_range_name"), String)
            End If
        End Get

        Set(ByVal value As String)
            ViewState.Item("current_range_name") = value
        End Set
    End Property

    Public Property current_range_name_with_code() As String
        Get
            If (ViewState.Item("current_range_name_with_code") Is Nothing) Then
                Return 0
            Else
                Return DirectCast(ViewState.Item("current_range_name_with_code"), String)
            End If
        End Get

        Set(ByVal value As String)
            ViewState.Item("current_range_name_with_code") = value
        End Set
    End Property


    ''' <summary>
    ''' Returns an empty string until the first request copies the range's page title in; the
    ''' description property below follows the same pattern.
    ''' </summary>
    Public Property page_title() As String
        Get
            If (ViewState.Item("page_title") Is Nothing) Then
                Return String.Empty
            Else
                Return DirectCast(ViewState.Item("page_title"), String)
            End If
        End Get

        Set(ByVal value As String)
            ViewState.Item("page_title") = value
        End Set
    End Property


    Public Property page_description() As String
        Get
            If (ViewState.Item("page_description") Is Nothing) Then
                Return String.Empty

            Else
                Return DirectCast(ViewState.Item("page_description"), String)
            End If
        End Get

        Set(ByVal value As String)
            ViewState.Item("page_description") = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first request parses the route and loads the range; on a postback valid stays True,
    ''' so the full range info is rebuilt from the id kept in ViewState.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim my_events As New events_controller
        ' Marks the site navigation as being on the collections section before any range data is
        ' loaded.
        my_events.set_nav_selection("our_collections", e)

        Dim my_general_tools As New general_tools

        Dim valid As Boolean = True

        If Not IsPostBack Then


            ' Without a referrer the back link is hidden; a referrer that matches none of the
            ' patterns below leaves the hyperlink as the markup sets it.
            If Not IsNothing(Request.UrlReferrer) Then
                If InStr(Request.UrlReferrer.ToString, "RangeSearch") <> 0 Then

                    ' Search referrals go to a fixed route, while the other branches use browser
                    ' history so the user returns to the exact page they came from.
                    hyp_back.NavigateUrl = "~/RangeSearch"
                    lbl_back_link_text.Text = " to range search"

                Else If InStr(Request.UrlReferrer.ToString, "Retailer") <> 0 Then


                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = " to retailer"


                Else If InStr(Request.UrlReferrer.ToString, "/OurKitchens/") <> 0 Then

                    ' The "/OurKitchens/" test has to come before the plain "/OurKitchens" test,
                    ' because the shorter text also matches URLs with the trailing slash; those
                    ' deeper pages get no link suffix.
                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = ""
                    
                Else If InStr(Request.UrlReferrer.ToString, "/OurKitchens") <> 0 Then


                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = " to our kitchens"

                Else If InStr(Request.UrlReferrer.ToString, "YourKitchens") <> 0 Then


                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = " to your kitchen"

                End If


            Else

                hyp_back.Visible = False
                lbl_back_link_text.Text = String.Empty

            End If


            ' A missing or non-numeric route value, for example "abc", sets valid to False and
            ' ends in the redirect at the bottom of the method.
            If IsNumeric(Page.RouteData.Values("range_id")) Then
                current_range_id = Page.RouteData.Values("range_id")
            Else
                valid = False
            End If


            If valid Then

                ' A loaded range whose ID is still 0 counts as not found and triggers the same
                ' redirect as a bad route value.
                Dim this_range As New range(current_range_id, 1, 1)

                If this_range.ID = 0 Then
                    valid = False
                Else

                    page_title = this_range.page_title
                    page_description = this_range.page_description

                    current_collection_name = this_range.collection_name
                    current_range_name = this_range.range_name
                    ' Produces text such as "Alpha (AB12)" from the range name and its code.
                    current_range_name_with_code = this_range.range_name & " (" & this_range.range_code & ")"

                    ' The logo is shown only for collection id 15, and its alternate text is set
                    ' to the collection name; every other collection hides it and clears the text.
                    If this_range.collection_id = 15 Then
                        img_simply_sydavia_logo.AlternateText = current_collection_name
                        img_simply_sydavia_logo.Visible = True
                    Else
                        img_simply_sydavia_logo.Visible = False
                        img_simply_sydavia_logo.AlternateText = String.Empty
                    End If

                    lbl_range_name.Text = current_range_name
                    lb_display_search.Text = "Click here"
                    lbl_display_search_text.Text = String.Format("to find a display of {0} near you.", current_range_name)


                    ' The slider repeater binds ranges returned for this range id;
                    ' rpt_slider_slides_ItemDataBound turns each one into a clickable thumbnail.
                    Dim current_range_associates_collection As New range_collection
                    current_range_associates_collection.get_active_current_range_associates_by_range_id(current_range_id)
                    rpt_slider_slides.DataSource = current_range_associates_collection
                    rpt_slider_slides.DataBind()


                    Dim document_type_collection As New document_type_collection
                    document_type_collection.get_unique_document_types_by_related_range_id(current_range_id)
                    rpt_related_literature_document_types.DataSource = document_type_collection
                    rpt_related_literature_document_types.DataBind()


                    ' Builds the fader's startup script; it has to run after current_range_id is
                    ' set because it reads that property.
                    populate_image_slider()

                End If

            End If

        End If

        ' Runs on both first requests and postbacks; the range is loaded again with a different
        ' constructor call than the one used above.
        If valid Then
            Dim current_range As New range(current_range_id, False)
            populate_full_range_info(current_range)
        Else
            ' Response.Redirect ends the current response by default, so nothing after it renders
            ' for an invalid range.
            Response.Redirect("~/")
        End If


    End Sub

    ''' <summary>
    ''' Each slide shows a related range's name, a thumbnail from that range's product image and a
    ''' click handler that opens the range's own page.
    ''' </summary>
    Private Sub rpt_slider_slides_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_slider_slides.ItemDataBound
        Dim slider_range As range = e.Item.DataItem

        'The label
        Dim lbl As Label = e.Item.FindControl("lbl_slide_caption")
        lbl.Text = slider_range.range_name

        'Get the image to go in the onclick event
        Dim range_product_image As New range_product_image
        range_product_image.get_range_product_image_search_image_owner(slider_range.ID)

        'The div
        Dim div_slide_image_container As HtmlGenericControl = e.Item.FindControl("div_slide_image_container")
        ' The thumbnail is set as a CSS background, with the image filename stored without its
        ' ".jpg" extension.
        div_slide_image_container.Style.Add("background-image", "url('https://images.kitchen-maker.example/uploads/thumbnails/" & range_product_image.image_filename & ".jpg')")

        'Create the onclick event
        Dim my_general_tools As New general_tools

        ' Builds the RangeRoute URL from route-safe collection and range names plus the numeric
        ' id, so the link matches the routed form of this page.
        Dim newRVD As New RouteValueDictionary(New With {
            .collection_name = my_general_tools.route_safe(slider_range.collection_name),
            .range_name = my_general_tools.route_safe(slider_range.range_name),
            .range_id = slider_range.ID
        })
        Dim vpd As VirtualPathData = System.Web.Routing.RouteTable.Routes.GetVirtualPath(Nothing, "RangeRoute", newRVD)

        div_slide_image_container.Attributes.Add("OnClick", "location.href='" & vpd.VirtualPath & "'")

    End Sub

    ''' <summary>
    ''' Emits one JavaScript slider constructor with four parallel arrays (images, positions,
    ''' tooltips, permalinks); the entries at the same index describe the same fader image.
    ''' </summary>
    Sub populate_image_slider()

        Dim slider_name As String = "slider_1"
        ' Fader images come from the web folder, whereas slides, doors and handles use the
        ' thumbnails folder.
        Dim image_path As String = "https://images.kitchen-maker.example/uploads/web/"
        Dim action_type As String = "label"

        Dim range_fader_image_collection As New range_fader_image_collection
        range_fader_image_collection.get_range_fader_images_by_range_id(current_range_id)

        Dim sb As New Text.StringBuilder
        Dim images As String = ""
        Dim positions As String = ""
        Dim tooltips As String = ""
        Dim permalinks As String = ""


        ' Each array gets a comma before every entry except the first. For example, filenames 101
        ' and 102 at positions 30 and 60 yield images "101.jpg","102.jpg" and positions '50%
        ' 30%','50% 60%'.
        For Each range_fader_image As range_fader_image In range_fader_image_collection
            'Appended to image src to get image
            If images.Trim.Length <> 0 Then
                images = images & ","
            End If
            images = images & Chr(34) & range_fader_image.image_filename & ".jpg" & Chr(34)

            'Image position
            Dim this_position As String = String.Empty
            ' Horizontal position is fixed at 50%; only the vertical percentage comes from the
            ' image record.
            this_position = String.Format("50% {0}%", range_fader_image.image_position)

            If positions.Trim.Length <> 0 Then
                positions = positions & ","
            End If
            positions = positions & "'" & this_position & "'"

            '-----------------------------------------------------------------------------
            'Tooltip - finish name and finish type name, separated by commas
            '-----------------------------------------------------------------------------
            Dim this_product_collection As New product_collection
            ' The image filename has to be numeric text, because it is converted to an integer and
            ' used as the image id when looking up captioned products.
            this_product_collection.get_all_caption_products_in_use_by_given_image_id(CInt(range_fader_image.image_filename))

            'Group them by finish type within this range within this image

            Dim dt_range_finishtype_list As New DataTable
            ' Columns are added without a type, so every value is stored as text and later
            ' comparisons rely on Visual Basic converting between text and numbers.
            dt_range_finishtype_list.Columns.Add("range_id")
            dt_range_finishtype_list.Columns.Add("range_name")
            dt_range_finishtype_list.Columns.Add("finish_type_id")
            dt_range_finishtype_list.Columns.Add("finish_type_name")
            dt_range_finishtype_list.Columns.Add("finish_id_csv")
            dt_range_finishtype_list.Columns.Add("finish_name_csv")

            ' First pass: adds one row per distinct range and finish-type pair found among the
            ' captioned products, with both CSV columns empty.
            For Each product As product In this_product_collection
                'If we haven't added the range/finish type combo to the dt, then add it
                If dt_range_finishtype_list.Select("range_id = " & product.range_id & " AND finish_type_id = " & product.finish_type_id).Count = 0 Then
                    Dim dr As DataRow = dt_range_finishtype_list.NewRow
                    dr.Item("range_id") = product.range_id
                    dr.Item("range_name") = product.range_name
                    dr.Item("finish_type_id") = product.finish_type_id
                    dr.Item("finish_type_name") = product.finish_type_name
                    dr.Item("finish_id_csv") = ""
                    dr.Item("finish_name_csv") = ""
                    dt_range_finishtype_list.Rows.Add(dr)
                End If
            Next

            ' Second pass: appends each product's finish id and name, each followed by a comma, to
            ' the row for its range and finish type. Two gloss finishes White and Grey give
            ' "White,Grey,".
            For Each product As product In this_product_collection
                For Each row As DataRow In dt_range_finishtype_list.Rows
                    If row.Item("range_id") = product.range_id And row.Item("finish_type_id") = product.finish_type_id Then
                        row.Item("finish_id_csv") &= product.finish_id & ","
                        row.Item("finish_name_csv") &= product.finish_name & ","
                    End If
                Next
            Next

            ' Sorts by range name and then finish-type name. ToTable(True) then drops rows that
            ' are identical in every column.
            Dim dv As New DataView(dt_range_finishtype_list)
            dv.Sort = "range_name ASC, finish_type_name ASC"
            dt_range_finishtype_list = dv.ToTable
            ' From here each row describes one range and finish type with its accumulated finish
            ' lists, ready to be reordered and turned into text.
            dt_range_finishtype_list = dt_range_finishtype_list.DefaultView.ToTable(True)

            'OK so we have the unique list, now shuffle the datatable so that current range comes first
            Dim dt_shuffled As DataTable = dt_range_finishtype_list.Clone

            'Add the current range to the shuffled datatable
            For Each row As DataRow In dt_range_finishtype_list.Rows
                ' Copies the current range's rows first, keeping their sorted order, so the
                ' tooltip always starts with the range being viewed.
                If row.Item("range_id") = current_range_id Then
                    Dim dr As DataRow = dt_shuffled.NewRow
                    dr.Item("range_id") = row.Item("range_id")
                    dr.Item("range_name") = row.Item("range_name")
                    dr.Item("finish_type_id") = row.Item("finish_type_id")
                    dr.Item("finish_type_name") = row.Item("finish_type_name")
                    dr.Item("finish_id_csv") = row.Item("finish_id_csv")
                    dr.Item("finish_name_csv") = row.Item("finish_name_csv")
                    dt_shuffled.Rows.Add(dr)
                End If
            Next

            'Then add the rest of the ranges to the shuffled datatable
            For Each row As DataRow In dt_range_finishtype_list.Rows
                ' Copies the remaining ranges after it, still in name order.
                If row.Item("range_id") <> current_range_id Then
                    Dim dr As DataRow = dt_shuffled.NewRow
                    dr.Item("range_id") = row.Item("range_id")
                    dr.Item("range_name") = row.Item("range_name")
                    dr.Item("finish_type_id") = row.Item("finish_type_id")
                    dr.Item("finish_type_name") = row.Item("finish_type_name")
                    dr.Item("finish_id_csv") = row.Item("finish_id_csv")
                    dr.Item("finish_name_csv") = row.Item("finish_name_csv")
                    dt_shuffled.Rows.Add(dr)
                End If

            Next

            Dim content As New Text.StringBuilder
            ' 0 serves as "no previous row", so this grouping assumes range and finish-type ids
            ' are never 0.
            Dim last_range_id As Integer = 0
            Dim last_finish_type_id As Integer = 0
            Dim row_range_id As Integer = 0
            Dim current_finish_type_id As Integer = 0
            Dim current_finish_type_count As Integer = 0

            ' Turns the rows into one sentence. Rows (Alpha, Gloss, "White,Grey,"), (Alpha, Matt,
            ' "Black,") and (Beta, Gloss, "Red,Blue,Green,") give "Alpha in Gloss White and Grey
            ' with Matt Black with Beta in Gloss Red, Blue and Green".
            For Each row As DataRow In dt_shuffled.Rows

                row_range_id = row.Item("range_id")
                current_finish_type_id = row.Item("finish_type_id")

                ' A new range adds " with " unless it is the first text, then "Name in ", and
                ' resets the finish-type counter so the first type of each range gets no joiner.
                If last_range_id = 0 Or (row_range_id <> last_range_id) Then

                    'Start a new range
                    If content.ToString.Count <> 0 Then
                        content.Append(" with ")
                    End If

                    content.Append(row.Item("range_name") & " in ")

                    'Reset finish type count
                    current_finish_type_count = 0

                End If

                ' A change of range also counts as a new finish type, even when the type id
                ' repeats, so the next range's first type is always written.
                If last_finish_type_id = 0 Or (current_finish_type_id <> last_finish_type_id) Or (row_range_id <> last_range_id) Then

                    current_finish_type_count = current_finish_type_count + 1

                    If current_finish_type_count > 1 Then
                        content.Append(" with ")
                    End If

                    ' A blank finish-type name writes nothing here, but the finish list is still
                    ' appended after it.
                    If row.Item("finish_type_name").ToString.Trim.Length <> 0 Then
                        content.Append(row.Item("finish_type_name"))
                    End If

                End If

                'Add list of finishes
                Dim this_finish_name_list As String = row.Item("finish_name_csv").ToString.TrimEnd(",")
                ' Removes the trailing comma, then turns the last remaining comma into " and ".
                ' "Red,Blue,Green," becomes "Red,Blue and Green", then "Red, Blue and Green"; a
                ' single name has no comma and stays unchanged.
                Dim pos As Integer = this_finish_name_list.LastIndexOf(",")
                If pos >= 0 Then
                    this_finish_name_list = this_finish_name_list.Substring(0, pos) & " and " & this_finish_name_list.Substring(pos + 1)
                End If

                this_finish_name_list = Replace(this_finish_name_list, ",", ", ")
                content.Append(" " & this_finish_name_list)

                'End the current finish type for this range
                last_finish_type_id = current_finish_type_id
                last_range_id = row_range_id

            Next

            If tooltips.Trim.Length <> 0 Then
                tooltips = tooltips & ","
            End If
            ' Each image's tooltip is wrapped in double quotes as a JavaScript string literal.
            tooltips = tooltips & Chr(34) & content.ToString & Chr(34)


            'Range permalink
            Dim permalink As String = String.Empty

            permalink = ""

            If permalinks.Trim.Length <> 0 Then
                permalinks = permalinks & ","
            End If
            ' Each permalink entry is an empty quoted string, which keeps the permalinks array the
            ' same length as the others.
            permalinks = permalinks & Chr(34) & permalink & Chr(34)

        Next

        ' Result has the form slider_1 = new
        ' slider("slider_1","<path>",[images],[positions],"label",[tooltips],[permalinks]); the
        ' variable name is also passed to the constructor.
        Dim js_init As String = String.Format("{0} = new slider(""{1}"",""{2}"",[{3}],[{4}],""{5}"",[{6}],[{7}]);", New Object() {slider_name, slider_name, image_path, images, positions, action_type, tooltips, permalinks})
        ' The fixed key "slider_script" registers the script once per page, and True makes ASP.NET
        ' wrap it in script tags.
        ScriptManager.RegisterStartupScript(Page, Page.GetType(), "slider_script", js_init, True)

    End Sub

    ''' <summary>
    ''' Every section is hidden first and shown again only when its query returns rows, so a range
    ''' with no doors, handles or finishes shows no empty panels.
    ''' </summary>
    Sub populate_full_range_info(ByVal current_range As range)

        'So this all hangs off the range, don't want to go through brochure to get to specific range, as range can be stand-alone
        pnl_range_info_finish_types.Visible = False
        ' Because this runs on every load, resetting visibility here keeps results from an earlier
        ' request from carrying over.
        pnl_seasonal_finishes.Visible = False
        pnl_range_info_doors.Visible = False
        pnl_range_info_handles.Visible = False

        Dim my_tools As New class_tools
        ' The description goes into a Literal after paragraph formatting, so the formatter's
        ' output is written into the page as markup.
        lit_range_description.Text = my_tools.format_as_paragraphs(current_range.range_description)

        img_bespoke_painted.Visible = False
        img_tailored_fit.Visible = False

        'Left side


        If current_range.bespoke_painted = 1 Then
            img_bespoke_painted.Visible = True
        End If

        If current_range.tailored_fit = 1 Then
            img_tailored_fit.Visible = True
        End If

        'Fill features
        bl_features.Items.Clear()

        Dim range_feature_collection As New range_feature_collection
        range_feature_collection.get_active_public_range_features_by_range_id(current_range_id)
        bl_features.DataSource = range_feature_collection
        bl_features.DataBind()

        'Show doors links
        Dim range_product_image_collection As New range_product_image_collection
        range_product_image_collection.get_active_range_product_images_by_range_id(current_range_id)

        ' The doors repeater is bound only when images exist, so an empty collection leaves the
        ' panel hidden.
        If range_product_image_collection.Count <> 0 Then
            rpt_doors.DataSource = range_product_image_collection
            rpt_doors.DataBind()
            pnl_range_info_doors.Visible = True
        End If


        'Handles
        Dim product_collection As New product_collection
        ' Handles come back as a DataTable, so rpt_handles_ItemDataBound reads each row through a
        ' DataRowView rather than a typed object.
        Dim dt_handles As DataTable = product_collection.get_all_handle_products_featured_in_range_images_by_range_id_dt(current_range_id)

        If dt_handles.Rows.Count <> 0 Then
            rpt_handles.DataSource = dt_handles
            rpt_handles.DataBind()
            pnl_range_info_handles.Visible = True
        End If

        'Fill finish types

        Dim seasonal_product_collection As New product_collection
        ' Seasonal finishes are bound separately from the per-type finishes, and their sub-panel
        ' is shown only when this collection is non-empty.
        seasonal_product_collection.get_available_products_by_range_id_seasonal(current_range_id)

        If seasonal_product_collection.Count <> 0 Then
            rpt_seasonal_finishes.DataSource = seasonal_product_collection
            rpt_seasonal_finishes.DataBind()
        End If

        Dim finish_type_collection As New finish_type_collection
        finish_type_collection.get_finish_types_by_products_in_range(current_range_id, False)

        If finish_type_collection.Count <> 0 Then

            rpt_finish_types.DataSource = finish_type_collection
            rpt_finish_types.DataBind()


        End If

        ' The outer finishes panel appears if either standard finish types or seasonal products
        ' exist; with seasonal products only, the outer panel shows with an unbound finish-type
        ' repeater.
        If finish_type_collection.Count <> 0 Or seasonal_product_collection.Count <> 0 Then
            pnl_range_info_finish_types.Visible = True
            If seasonal_product_collection.Count <> 0 Then
                pnl_seasonal_finishes.Visible = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each finish-type row shows its name and formatted description, then binds a nested repeater
    ''' of this range's products in that finish type.
    ''' </summary>
    Private Sub rpt_finish_types_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_finish_types.ItemDataBound
        'Rpt_Range_Finish_Type - Item

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            ' Header, footer and separator rows have no data item, which is why only Item and
            ' AlternatingItem rows are handled.
            Dim this_finish_type As finish_type = e.Item.DataItem
            Dim lit_finish_type_name As Literal = e.Item.FindControl("lit_finish_type_name")
            lit_finish_type_name.Text = this_finish_type.name
            Dim lit_finish_type_description As Literal = e.Item.FindControl("lit_finish_type_description")
            lit_finish_type_description.Text = my_class_tools.format_as_paragraphs(this_finish_type.description)

            Dim in_stock_product_collection As New product_collection()
            ' Uses the ViewState range id together with the bound finish type's id to choose the
            ' products for the nested repeater.
            in_stock_product_collection.get_available_products_by_range_id_finish_type_id_stock_first(current_range_id, this_finish_type.ID, False)

            Dim rpt_finish_type_products As Repeater = e.Item.FindControl("rpt_finish_type_products")
            rpt_finish_type_products.DataSource = in_stock_product_collection
            rpt_finish_type_products.DataBind()


        End If
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only where an event hookup names it; Protected access lets
    ''' the page's markup reference it.
    ''' </summary>
    Protected Sub rpt_finish_type_products_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)
        ' The data source is counted again for every row, and rows are filled only when it is
        ' non-empty.
        If CType(sender.DataSource, IEnumerable).Cast(Of Object).Count <> 0 Then
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                Dim this_product As product = e.Item.DataItem

                Dim lbl_finish_name As Label = e.Item.FindControl("lbl_finish_name")
                Dim finish_name As String = ""
                ' The label joins type and finish: "Gloss" and "White" give "Gloss White", and an
                ' empty type gives just "White".
                If this_product.finish_type_name.Trim.Length <> 0 Then
                    finish_name = this_product.finish_type_name & " "
                End If
                finish_name = finish_name & this_product.finish_name
                lbl_finish_name.Text = finish_name

                Dim img_finish_image As Image = e.Item.FindControl("img_finish_image")
                If this_product.finish_image_filename.Trim.Length <> 0 Then
                    ' Swatch images are served from the site's finishes upload folder; with no
                    ' filename the image control is hidden instead of rendering a broken image.
                    img_finish_image.ImageUrl = "~/uploads/finishes/" & this_product.finish_image_filename.Trim
                    img_finish_image.AlternateText = finish_name
                Else
                    img_finish_image.Visible = False
                End If

                Dim div_finish As HtmlGenericControl = e.Item.FindControl("div_finish")

                If this_product.finish_rgb.Trim.Length <> 0 Then
                    ' Swatch colour is written straight into an inline style, so finish_rgb has to
                    ' be a valid CSS colour value.
                    div_finish.Attributes.Add("style", "background-color:" & this_product.finish_rgb.Trim)
                End If

                Dim div_stocked_finish As HtmlGenericControl = e.Item.FindControl("div_stocked_finish")
                ' Only the value 1 shows the stocked and new badges; any other value hides them.
                If this_product.stock = 1 Then
                    div_stocked_finish.Visible = True
                Else
                    div_stocked_finish.Visible = False
                End If

                Dim div_new_finish As HtmlGenericControl = e.Item.FindControl("div_new_finish")
                If this_product.new_finish = 1 Then
                    div_new_finish.Visible = True
                Else
                    div_new_finish.Visible = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills seasonal finish rows the same way the per-type product handler does, so changes to how
    ''' a finish is displayed need making in both places.
    ''' </summary>
    Private Sub rpt_seasonal_finishes_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_seasonal_finishes.ItemDataBound
        If CType(sender.DataSource, IEnumerable).Cast(Of Object).Count <> 0 Then
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                Dim this_product As product = e.Item.DataItem

                Dim lbl_finish_name As Label = e.Item.FindControl("lbl_finish_name")
                Dim finish_name As String = ""
                If this_product.finish_type_name.Trim.Length <> 0 Then
                    finish_name = this_product.finish_type_name & " "
                End If
                finish_name = finish_name & this_product.finish_name
                lbl_finish_name.Text = finish_name

                Dim img_finish_image As Image = e.Item.FindControl("img_finish_image")
                If this_product.finish_image_filename.Trim.Length <> 0 Then
                    img_finish_image.ImageUrl = "~/uploads/finishes/" & this_product.finish_image_filename.Trim
                    img_finish_image.AlternateText = finish_name
                Else
                    img_finish_image.Visible = False
                End If

                Dim div_finish As HtmlGenericControl = e.Item.FindControl("div_finish")

                If this_product.finish_rgb.Trim.Length <> 0 Then
                    div_finish.Attributes.Add("style", "background-color:" & this_product.finish_rgb.Trim)
                End If

                Dim div_stocked_finish As HtmlGenericControl = e.Item.FindControl("div_stocked_finish")
                If this_product.stock = 1 Then
                    div_stocked_finish.Visible = True
                Else
                    div_stocked_finish.Visible = False
                End If

                Dim div_new_finish As HtmlGenericControl = e.Item.FindControl("div_new_finish")
                If this_product.new_finish = 1 Then
                    div_new_finish.Visible = True
                Else
                    div_new_finish.Visible = False
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty data source shows the footer's "no doors" label; otherwise each row shows a door
    ''' name and thumbnail.
    ''' </summary>
    Private Sub rpt_doors_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_doors.ItemDataBound

        ' Reads the repeater's own DataSource rather than the sender, which gives the same object
        ' here.
        If CType(rpt_doors.DataSource, IEnumerable).Cast(Of Object).Count = 0 Then
            If e.Item.ItemType = ListItemType.Footer Then
                Dim lbl_doors_empty As Label = e.Item.FindControl("lbl_doors_empty")
                lbl_doors_empty.Visible = True
            End If

        Else
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

                ' Doors are range product images, the same type whose filename the slider uses for
                ' its thumbnails.
                Dim this_range_product_image As range_product_image = e.Item.DataItem

                Dim lbl_door_name As Label = e.Item.FindControl("lbl_door_name")
                lbl_door_name.Text = this_range_product_image.name

                Dim img_door As HtmlImage = e.Item.FindControl("img_door")
                Dim door_src As String = String.Empty
                ' With a blank filename the image source is left unset rather than pointing at a
                ' missing thumbnail.
                If this_range_product_image.image_filename.Trim.Length <> 0 Then
                    door_src = "https://images.kitchen-maker.example/uploads/thumbnails/" & this_range_product_image.image_filename.Trim & ".jpg"
                    img_door.Src = door_src
                End If


            End If
        End If

    End Sub

    ''' <summary>
    ''' Each handle row shows the parent range name with its code, for example "Bar (H12)", plus a
    ''' thumbnail whose alternate text is the parent range description.
    ''' </summary>
    Private Sub rpt_handles_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_handles.ItemDataBound

        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then

            ' Rows come from the DataTable bound in populate_full_range_info, so each DataItem is
            ' a DataRowView and columns are read by name.
            Dim row_view As DataRowView = TryCast(e.Item.DataItem, DataRowView)


            Dim lbl_product_name As Label = e.Item.FindControl("lbl_product_name")
            lbl_product_name.Text = String.Format("{0} ({1})", row_view("parent_range_name").ToString.Trim, row_view("parent_range_code"))

            Dim img_handle_image As Image = e.Item.FindControl("img_handle_image")
            img_handle_image.ImageUrl = "https://images.kitchen-maker.example/uploads/thumbnails/" & row_view("range_handle_image_filename").ToString.Trim & ".jpg"
            img_handle_image.AlternateText = row_view("parent_range_description").ToString.Trim

        End If

    End Sub

    ''' <summary>
    ''' Shows one list per document type, loading the active documents of that type linked to this
    ''' range for each row.
    ''' </summary>
    Private Sub rpt_related_literature_document_types_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_related_literature_document_types.ItemDataBound

        If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Item Or e.Item.ItemType = System.Web.UI.WebControls.ListItemType.AlternatingItem Then

            Dim this_document_type As document_type = e.Item.DataItem

            Dim this_document_collection As New document_collection
            this_document_collection.get_active_documents_by_document_type_and_related_range_id(this_document_type.ID, current_range_id)

            ' A type with no documents for this range hides its whole row, so no empty heading
            ' appears.
            If this_document_collection.Count = 0 Then

                e.Item.Visible = False

            Else

                Dim lit_related_literature_document_type_name As Literal = e.Item.FindControl("lit_related_literature_document_type_name")
                lit_related_literature_document_type_name.Text = this_document_type.name

                Dim bl_literature As BulletedList = e.Item.FindControl("bl_literature")
                bl_literature.Items.Clear()

                For Each this_document As document In this_document_collection

                    Dim li As New ListItem
                    li.Text = this_document.title
                    ' Drops the last four characters of the stored filename to form the URL slug,
                    ' so "brochure.pdf" gives "/Literature/Download/<id>/brochure"; the filename
                    ' is expected to end in a four-character extension.
                    li.Value = "javascript:window.open('/Literature/Download/" & this_document.ID & "/" & Left(this_document.pdf_original_filename, Len(this_document.pdf_original_filename) - 4) & "');"
                    bl_literature.Items.Add(li)

                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Passes the range id to the display search page through session state rather than the URL,
    ''' then redirects there.
    ''' </summary>
    Private Sub lb_display_search_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lb_display_search.Click

        Dim this_range_id As String = current_range_id

        ' Stored as text under a fixed session key, which the display search page has to read
        ' using the same key.
        Session("fad_search_term") = this_range_id

        Response.Redirect("~/DisplaySearch")

    End Sub

End Class
