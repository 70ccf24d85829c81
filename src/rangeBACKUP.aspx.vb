' Renders the public page for one kitchen range, picked by the numeric range_id route value, and
' drives its tabbed information panel. On the first request Page_Load checks the ID, fills the
' header, the related-range slide repeater and the tab list, and calls populate_image_slider to
' emit a client-side slider script. On every request it then calls populate_range_info_tabs, which
' shows one of four panels according to range_info_tab_mode. The range ID, the names and the tab
' mode live in ViewState, so postbacks from the tab list and the display-search link can rebuild
' the panel without route data. The repeater ItemDataBound handlers format each slide, door,
' handle and finish row.
Imports System.Collections.Generic
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Routing


Public Class rangeBACKUP
    Inherits System.Web.UI.Page

#Region "Properties"
    ''' <summary>
    ''' Backed by ViewState so the ID taken from the route on the first request is still known on
    ''' postbacks, where the route is not read again; reads 0 when nothing has been stored.
    ''' </summary>
    Public Property current_range_id() As Integer
        Get
            If ViewState.Item("current_range_id") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState.Item("current_range_id"))
            End If
        End Get
        Set(ByVal val As Integer)
            ViewState.Item("current_range_id") = val
        End Set
    End Property
    Public Property current_collection_name() As String
        Get
            If ViewState.Item("current_collection_name") Is Nothing Then
                Return 0
            Else
                Return CStr(ViewState.Item("current_collection_name"))
            End If
        End Get
        Set(ByVal val As String)
            ViewState.Item("current_collection_name") = val
        End Set
    End Property
    Public Property current_range_name() As String
        Get
            If ViewState.Item("current_range_name") Is Nothing Then
                Return 0
            Else
                Return CStr(ViewState.Item("current_range_name"))
            End If
        End Get
        Set(ByVal val As String)
            ViewState.Item("current_range_name") = val
        End Set
    End Property
    Public Property current_range_name_with_code() As String
        Get
            If ViewState.Item("current_range_name_with_code") Is Nothing Then
                Return 0
            Else
                Return CStr(ViewState.Item("current_range_name_with_code"))
            End If
        End Get
        Set(ByVal val As String)
            ViewState.Item("current_range_name_with_code") = val
        End Set
    End Property

    ''' <summary>
    ''' Holds the Value of the selected tab, which is "Description", "Doors", "Handles" or a finish
    ''' type ID as text. Defaults to "Description" so a first render with no stored state shows the
    ''' description panel.
    ''' </summary>
    Public Property range_info_tab_mode() As String
        Get
            If ViewState.Item("range_info_tab_mode") Is Nothing Then
                Return "Description"
            Else
                Return CStr(ViewState.Item("range_info_tab_mode"))
            End If
        End Get
        Set(ByVal val As String)
            ViewState.Item("range_info_tab_mode") = val
        End Set
    End Property


#End Region

#Region "Pageload"
    ''' <summary>
    ''' Any failure along the way (a bad route value or an unknown range) leaves blnLoad False, and
    ''' the final branch then redirects to the site root instead of rendering.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim oEventsController As New events_controller
        oEventsController.set_nav_selection("our_collections", e)
        Dim oGEneralTools = New general_tools
        'This boolean value indicated wether the page can be loaded.
        'If anything fails along the way, the page load cancels
        Dim blnLoad As Boolean = True
        ' Runs only on the first request; on postbacks the labels, back link and tab list items
        ' set here are carried over by the controls' view state rather than rebuilt.
        If Not IsPostBack Then
            If Not IsNothing(Request.UrlReferrer) Then
                If InStr(Request.UrlReferrer.ToString, "RangeSearch") Then
                    hyp_back.NavigateUrl = "~/RangeSearch"
                    lbl_back_link_text.Text = " to range search"
                ElseIf InStr(Request.UrlReferrer.ToString, "Retailer") Then
                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = " to retailer"
                ElseIf InStr(Request.UrlReferrer.ToString, "/OurKitchens/") Then
                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = ""
                ElseIf InStr(Request.UrlReferrer.ToString, "/OurKitchens") Then
                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = " to our kitchens"
                ElseIf InStr(Request.UrlReferrer.ToString, "YourKitchens") Then
                    hyp_back.NavigateUrl = "javascript:history.back()"
                    lbl_back_link_text.Text = " to your kitchen"

                End If
            Else
                'No references, no back link!
                hyp_back.Visible = False
                lbl_back_link_text.Text = String.Empty
            End If

            'Retrieve the intial arguments from the route data


            'Test whether arguments have bee populated
            If IsNumeric(Page.RouteData.Values("range_id")) Then
                current_range_id = CInt(Page.RouteData.Values("range_id"))
            Else
                ' A missing or non-numeric route value such as "abc" never sets current_range_id
                ' and leads to the redirect at the end of Page_Load.
                blnLoad = False

            End If


            'Stop the load if anything fails
            If blnLoad = True Then
                'Instantiate appropriate thing
                Dim oCurrentRange As New range(current_range_id, 1, 1)
                'If the current_ID isnt populated the thing doesnt exists and we should redirect
                If oCurrentRange.ID = 0 Then
                    ' An ID of 0 after construction is treated as "range not found", which also
                    ' ends in the redirect.
                    blnLoad = False
                Else
                    'populate variables
                    current_collection_name = oCurrentRange.collection_name
                    current_range_name = oCurrentRange.range_name
                    ' Builds the display name with the code in brackets, e.g. range_name "Alto"
                    ' and range_code "AL1" give "Alto (AL1)".
                    current_range_name_with_code = oCurrentRange.range_name & " (" & oCurrentRange.range_code & ")"

                    'Setup page
                    If oCurrentRange.collection_id = 15 Then
                        ' For collection_id 15 the collection is shown as the logo image, with the
                        ' collection name as its alternate text, instead of the text label; every
                        ' other collection shows the label and hides the logo.
                        lbl_collection_name.Text = String.Empty
                        lbl_collection_name.Visible = False
                        img_simply_sydavia_logo.AlternateText = current_collection_name
                        img_simply_sydavia_logo.Visible = True
                    Else
                        lbl_collection_name.Text = current_collection_name
                        lbl_collection_name.Visible = True
                        img_simply_sydavia_logo.Visible = False
                        img_simply_sydavia_logo.AlternateText = String.Empty
                    End If
                    lbl_range_name.Text = current_range_name


                    lb_display_search.Text = "Click here"
                    lbl_display_search_text.Text = String.Format("to find a display of {0} near you.", current_range_name)


                    ' Fills the slide repeater with the range's associated ranges; each row is
                    ' formatted in rpt_slider_slides_ItemDataBound.
                    Dim oRangeAssociateCollection As New range_collection
                    oRangeAssociateCollection.get_active_current_range_associates_by_range_id(current_range_id)
                    rpt_slider_slides.DataSource = oRangeAssociateCollection
                    rpt_slider_slides.DataBind()

                    'Populate info tabs since it takes longer to sort than fetch them
                    Dim iInsertIndexForInfoTabs As Integer = 0
                    'Insert Description
                    Dim oDescListItem As New ListItem
                    oDescListItem.Text = "Description"
                    oDescListItem.Value = "Description"
                    ' Items are inserted at a running index that grows by one after each insert,
                    ' which yields the same order as appending: Description, then each finish
                    ' type, then Doors and Handles when they apply.
                    bl_info_tabs.Items.Insert(iInsertIndexForInfoTabs, oDescListItem)
                    iInsertIndexForInfoTabs += 1
                    Dim oFinishTypeCollection As New finish_type_collection
                    oFinishTypeCollection.get_finish_types_by_products_in_range(current_range_id, False)
                    For Each oFinishType As finish_type In oFinishTypeCollection
                        Dim nextLI As New ListItem
                        nextLI.Text = oFinishType.name
                        ' Finish type tabs carry the numeric finish type ID as their Value;
                        ' populate_range_info_tabs tells them apart from the named tabs with
                        ' IsNumeric in its Case Else branch.
                        nextLI.Value = CStr(oFinishType.ID)
                        bl_info_tabs.Items.Insert(iInsertIndexForInfoTabs, nextLI)
                        iInsertIndexForInfoTabs += 1
                    Next

                    Dim oRangeProductImageCollection As New range_product_image_collection
                    oRangeProductImageCollection.get_active_range_product_images_by_range_id(current_range_id)
                    ' The Doors tab is added only when the same query the Doors panel uses returns
                    ' at least one image, so the tab never leads to a list that query leaves
                    ' empty.
                    If oRangeProductImageCollection.Count <> 0 Then
                        Dim oDoorsListItem As New ListItem
                        oDoorsListItem.Text = "Doors"
                        oDoorsListItem.Value = "Doors"
                        bl_info_tabs.Items.Insert(iInsertIndexForInfoTabs, oDoorsListItem)
                        iInsertIndexForInfoTabs += 1
                    End If


                    'Get all range product images which have at least ONE product in the range using the corresponding handle image
                    Dim ohandlePEopleCollection As New product_collection
                    Dim dt_handle_products As DataTable = ohandlePEopleCollection.get_all_handle_products_featured_in_range_images_by_range_id_dt(current_range_id)
                    ' Likewise, the Handles tab appears only when the handle query used by the
                    ' Handles panel returns rows; this is the last insert, so the index is not
                    ' advanced.
                    If dt_handle_products.Rows.Count <> 0 Then
                        Dim oHandlesListItem As New ListItem
                        oHandlesListItem.Text = "Handles"
                        oHandlesListItem.Value = "Handles"
                        bl_info_tabs.Items.Insert(iInsertIndexForInfoTabs, oHandlesListItem)
                    End If


                    'Set the default view
                    range_info_tab_mode = "Description"

                    ' The slider script is registered only on the first request, because this call
                    ' sits inside the Not IsPostBack block.
                    populate_image_slider()

                End If
            End If
        End If


        ' Runs on every request, postbacks included. Page events fire before control events, so on
        ' a tab click this first renders the stored mode and bl_info_tabs_Click then renders the
        ' newly chosen one.
        If blnLoad = True Then

            ' The range is loaded again here because the object from the first-request block is
            ' out of scope and does not exist on postbacks.
            Dim oCurrentRange As New range(current_range_id, False)
            populate_range_info_tabs(oCurrentRange)

        Else
            'If any stage of the load failed, dump the user back at the default landing page area.

            Response.Redirect("~/")
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Each data item is a range object from range_collection. The slide shows its name, a
    ''' background thumbnail taken from the image that range_product_image returns for the range ID,
    ''' and a click handler that navigates to that range's own page.
    ''' </summary>
    Private Sub rpt_slider_slides_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_slider_slides.ItemDataBound
        Dim oRange As range = e.Item.DataItem
        Dim lbl_slide_caption As Label = e.Item.FindControl("lbl_slide_caption")
        lbl_slide_caption.Text = oRange.range_name

        'Find the item image
        Dim oRangeProductImage As New range_product_image

        oRangeProductImage.get_range_product_image_search_image_owner(oRange.ID)

        Dim div_slide_image_container As HtmlGenericControl = DirectCast(e.Item.FindControl("div_slide_image_container"), HtmlGenericControl)
        div_slide_image_container.Style.Add("background-image", "url('https://images.example/uploads/thumbnails/" & oRangeProductImage.image_filename & ".jpg')")
        Dim oGeneralTools = New general_tools
        ' Builds the three values the "RangeRoute" route needs. The names pass through route_safe
        ' before they go into the path, and the ID is the raw range ID.
        Dim oRoutedataParameters As New RouteValueDictionary(New With {.collection_name = oGeneralTools.route_safe(oRange.collection_name), .range_name = oGeneralTools.route_safe(oRange.range_name), .range_id = oRange.ID})
        Dim oRouteInfo As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "RangeRoute", oRoutedataParameters)
        ' The whole slide container becomes clickable by setting location.href to the virtual path
        ' produced from the route.
        div_slide_image_container.Attributes.Add("OnClick", "location.href='" & oRouteInfo.VirtualPath & "'")

    End Sub

#Region "Populate Image Slider"
    ''' <summary>
    ''' Emits one client call that builds "slider_1" from four parallel array literals: image file
    ''' names, background positions, caption texts and placeholder entries. Each fader image of the
    ''' current range adds exactly one entry to each array, so entries at the same index describe
    ''' the same slide.
    ''' </summary>
    Sub populate_image_slider()

        'we are dynamically setting up a script line to call the client script to set up the slider
        'we will create a single larger string to pass to the array
        Dim strSliderName As String = "slider_1"
        Dim strBasePath As String = "https://images.example/uploads/web/"
        Dim strPlaceholderImage As String = "label"
        Dim oRangeFaderImageCollection As New range_fader_image_collection

        oRangeFaderImageCollection.get_range_fader_images_by_range_id(current_range_id)

        Dim sb As New StringBuilder
        Dim strImagesCSV As String = ""
        Dim strImagePositionsCSV As String = ""
        Dim strNavigateUrlCSV As String = ""
        Dim strPlaceholderImageCSV As String = ""
        'Populate  the csvs

        For Each oRangeFaderImage As range_fader_image In oRangeFaderImageCollection

            'Images - populate the images 
            If strImagesCSV.Trim.Length <> 0 Then
                ' A comma is placed only before the second and later entries, so a range with no
                ' fader images yields empty arrays "[]".
                strImagesCSV &= ","
            End If
            strImagesCSV &= """" & oRangeFaderImage.image_filename & ".jpg" & """"

            'Image positions - populate the image positions and build a CSV
            Dim strPosition As String = String.Empty
            ' Only the vertical offset varies per image; e.g. image_position 30 gives the CSS
            ' position "50% 30%".
            strPosition = String.Format("50% {0}%", oRangeFaderImage.image_position)
            If strImagePositionsCSV.Trim.Length <> 0 Then
                strImagePositionsCSV &= ","
            End If
            strImagePositionsCSV &= "'" & strPosition & "'"

            'Add slide title
            Dim oProductCollection As New product_collection

            ' Loads the products whose captions belong to this fader image; they may come from
            ' several ranges and finish types, and the caption below groups them accordingly.
            oProductCollection.get_all_caption_products_in_use_by_given_image_id(oRangeFaderImage.image_filename)


            'As we can have multiple finish types, we need to split and build multiple line items in the final output
            Dim dt_product_finish_types As New DataTable
            ' One row per distinct (range_id, finish_type_id) pair, with the matching finish IDs
            ' and names gathered into comma-terminated lists.
            dt_product_finish_types.Columns.Add("range_id")
            dt_product_finish_types.Columns.Add("range_name")
            dt_product_finish_types.Columns.Add("finish_type_id")
            dt_product_finish_types.Columns.Add("finish_type_name")
            dt_product_finish_types.Columns.Add("finish_id_csv")
            dt_product_finish_types.Columns.Add("finish_name_csv")

            'Start building out data

            For Each oProduct As product In oProductCollection
                'First pass, pupulated finish types for distinct
                If dt_product_finish_types.Select("range_id = " & oProduct.range_id & " AND finish_type_id = " & oProduct.finish_type_id).Count = 0 Then
                    'If the finishTYPE doesnt exist then add it
                    Dim row_product_finish_type As DataRow = dt_product_finish_types.NewRow
                    ' First pass: a row is created only when DataTable.Select finds no row with
                    ' the same range and finish type, and its lists start empty so the second pass
                    ' can append to them.
                    row_product_finish_type("range_id") = oProduct.range_id
                    row_product_finish_type("range_name") = oProduct.range_name
                    row_product_finish_type("finish_type_id") = oProduct.finish_type_id
                    row_product_finish_type("finish_type_name") = oProduct.finish_type_name
                    row_product_finish_type("finish_id_csv") = ""
                    row_product_finish_type("finish_name_csv") = ""

                    dt_product_finish_types.Rows.Add(row_product_finish_type)
                End If
            Next

            'Now we have all finishTYPES, lets examine all the products again and populate where necessary. 
            'We have to loop throuogh twice as we may get additional Rows and the loop will error and we may miss some data ifwe do it all in one go, so
            For Each oProduct As product In oProductCollection
                ' Second pass: every product appends its finish ID and name, each followed by a
                ' comma, to its pair's row. E.g. two products of one pair with finishes "Oak" and
                ' "Ash" leave finish_name_csv as "Oak,Ash,".
                For Each row_product_finish_type As DataRow In dt_product_finish_types.Rows
                    If row_product_finish_type("range_id") = oProduct.range_id And row_product_finish_type("finish_type_id") = oProduct.finish_type_id Then
                        'Add finish and finish_id to CSVs
                        row_product_finish_type("finish_id_csv") &= CStr(oProduct.finish_id) & ","
                        row_product_finish_type("finish_name_csv") &= oProduct.finish_name & ","
                    End If
                Next
            Next


            'Now do reordering of the datatable with njew views so rows are appended in the right place
            'ordering the datatable
            Dim myDV As New DataView(dt_product_finish_types)
            ' Sorting by range name and then finish type name fixes the order of the groups in the
            ' caption text.
            myDV.Sort = "range_name ASC, finish_type_name ASC"
            dt_product_finish_types = myDV.ToTable()

            ' ToTable(True) keeps only distinct rows across all columns; the sorted order carries
            ' over.
            dt_product_finish_types = dt_product_finish_types.DefaultView.ToTable(True)

            ' Copies the rows of the current range first and then all other ranges, so the caption
            ' always begins with the range being viewed while each group keeps its sorted order.
            Dim dt_product_finish_types_ordered As DataTable = dt_product_finish_types.Clone
            For Each row_range_product_storage_location As DataRow In dt_product_finish_types.Rows
                If row_range_product_storage_location("range_id") = current_range_id Then
                    Dim arow As DataRow = dt_product_finish_types_ordered.NewRow
                    arow("range_id") = row_range_product_storage_location("range_id")
                    arow("range_name") = row_range_product_storage_location("range_name")
                    arow("finish_type_id") = row_range_product_storage_location("finish_type_id")
                    arow("finish_type_name") = row_range_product_storage_location("finish_type_name")
                    arow("finish_id_csv") = row_range_product_storage_location("finish_id_csv")
                    arow("finish_name_csv") = row_range_product_storage_location("finish_name_csv")
                    dt_product_finish_types_ordered.Rows.Add(arow)
                End If
            Next
            For Each row_range_product_storage_location As DataRow In dt_product_finish_types.Rows
                If row_range_product_storage_location("range_id") <> current_range_id Then
                    Dim arow As DataRow = dt_product_finish_types_ordered.NewRow
                    arow("range_id") = row_range_product_storage_location("range_id")
                    arow("range_name") = row_range_product_storage_location("range_name")
                    arow("finish_type_id") = row_range_product_storage_location("finish_type_id")
                    arow("finish_type_name") = row_range_product_storage_location("finish_type_name")
                    arow("finish_id_csv") = row_range_product_storage_location("finish_id_csv")
                    arow("finish_name_csv") = row_range_product_storage_location("finish_name_csv")
                    dt_product_finish_types_ordered.Rows.Add(arow)
                End If
            Next
            dt_product_finish_types = dt_product_finish_types_ordered.Copy

            ' Builds a caption such as "Alto in Painted Red, Blue and Green with Matt White with
            ' Bravo in Gloss Grey". The tracking variables decide when a new range or a new finish
            ' type starts, and each row's finish names are appended after its type name.
            Dim sb_image_label As New StringBuilder
            Dim int_previous_range_id As Integer = 0
            Dim int_previous_finish_type_id As Integer = 0
            Dim int_current_range_id As Integer = 0
            Dim int_current_finish_type_id As Integer = 0
            Dim int_finish_type_non_empty_count As Integer = 0
            For Each product_finish_type_row As DataRow In dt_product_finish_types.Rows
                int_current_range_id = product_finish_type_row("range_id")
                int_current_finish_type_id = product_finish_type_row("finish_type_id")

                'stoculate range in
                If int_previous_range_id = 0 Or int_current_range_id <> int_previous_range_id Then
                    ' A new range starts with " with " only when text already exists, so the first
                    ' range has no leading joiner; the finish type counter resets per range.
                    If sb_image_label.ToString.Count <> 0 Then
                        sb_image_label.Append(" with ")
                    End If
                    sb_image_label.Append(product_finish_type_row("range_name") & " in ")
                    int_finish_type_non_empty_count = 0
                End If

                'populpate finish_type(s)
                If int_previous_finish_type_id = 0 Or int_current_range_id <> int_previous_range_id Or int_current_finish_type_id <> int_previous_finish_type_id Then
                    ' A second or later finish type within the same range is joined with " with ",
                    ' e.g. "Painted ... with Matt ...".
                    int_finish_type_non_empty_count += 1
                    If int_finish_type_non_empty_count > 1 Then
                        sb_image_label.Append(" with ")
                    End If
                    ' A blank finish type name adds no text, so the finish names follow the
                    ' range's "in " directly, separated only by the single space appended below.
                    If product_finish_type_row("finish_type_name").ToString.Trim.Length <> 0 Then
                        sb_image_label.Append(product_finish_type_row("finish_type_name"))
                    End If
                End If


                'Populate  finish_names - need to reverse any final comma and replave the last comma if necessary with one comma and the word 'and' and single space
                Dim strNewCSV As String = product_finish_type_row("finish_name_csv").ToString.TrimEnd(","c)
                ' Turns the last comma into " and " and then spaces the rest. E.g.
                ' "Red,Blue,Green," is trimmed to "Red,Blue,Green", becomes "Red,Blue and Green",
                ' then "Red, Blue and Green"; a single name like "Oak" has no comma and stays as
                ' it is.
                Dim i As Integer = strNewCSV.LastIndexOf(",")
                If i >= 0 Then
                    strNewCSV = strNewCSV.Substring(0, i) & " and " & strNewCSV.Substring(i + 1)
                End If
                strNewCSV = Replace(strNewCSV, ",", ", ")
                sb_image_label.Append(" " & strNewCSV)

                ' Remembering the previous IDs is what lets the next row see whether it continues
                ' the same range and finish type.
                int_previous_finish_type_id = int_current_finish_type_id
                int_previous_range_id = int_current_range_id
            Next


            'Add the label to the CSV list
            If strNavigateUrlCSV.Trim.Length <> 0 Then
                strNavigateUrlCSV &= ","
            End If
            ' The caption is added at the same index as its image in the image list.
            strNavigateUrlCSV &= """" & sb_image_label.ToString & """"

            'Add the placeholder Image to the CSV
            Dim strPH_Image As String = String.Empty
            strPH_Image = ""

            If strPlaceholderImageCSV.Trim.Length <> 0 Then
                strPlaceholderImageCSV &= ","
            End If
            ' Each image adds an empty placeholder entry so this array stays the same length as
            ' the others.
            strPlaceholderImageCSV &= """" & strPH_Image & """"
        Next


        'Declare the Script
        Dim strSliderScript As String

        ' Produces a statement of the form slider_1 = new slider("slider_1","<base
        ' path>",[images],[positions],"label",[captions],[placeholders]); with the CSV strings
        ' dropped inside the square brackets.
        strSliderScript = String.Format("{0} = new slider(""{1}"",""{2}"",[{3}],[{4}],""{5}"",[{6}],[{7}]);", strSliderName, strSliderName, strBasePath, strImagesCSV, strImagePositionsCSV, strPlaceholderImage, strNavigateUrlCSV, strPlaceholderImageCSV)

        ' Registered under the key "slider_script" with script tags added; the key means a second
        ' registration with the same key in one request is ignored.
        ScriptManager.RegisterStartupScript(Page, Page.GetType(), "slider_script", strSliderScript, True)




    End Sub
#End Region

#Region "Populate Range Info Boxes"
    ''' <summary>
    ''' Hides all four panels, marks the matching tab "active", then fills and shows only the panel
    ''' for range_info_tab_mode. Data is fetched only for the visible panel, so each call costs one
    ''' panel's queries.
    ''' </summary>
    Sub populate_range_info_tabs(current_range As range)


        pnl_range_info_description.Visible = False
        pnl_range_info_finish_type.Visible = False
        pnl_range_info_doors.Visible = False
        pnl_range_info_handles.Visible = False

        'Set the selected class onto the desired bl item
        For Each liItem As ListItem In bl_info_tabs.Items
            ' Every item is reset, so only the item whose Value equals the stored mode keeps the
            ' "active" class.
            If liItem.Value = range_info_tab_mode Then
                liItem.Attributes.Item("Class") = "active"
            Else
                liItem.Attributes.Item("Class") = ""
            End If

        Next

        Dim oClassTools As New class_tools


        'Initiate different info tabs depending on the tab active
        Select Case range_info_tab_mode
            Case "Description"
                ' The description is passed through format_as_paragraphs before it is placed in
                ' the literal.
                lit_range_description.Text = oClassTools.format_as_paragraphs(current_range.range_description)

                img_bespoke_painted.Visible = False
                img_tailored_fit.Visible = False
                ' Each badge shows only when its flag equals exactly 1; it is hidden first so a
                ' previous render cannot leave it visible.
                If current_range.bespoke_painted = 1 Then
                    img_bespoke_painted.Visible = True
                End If
                If current_range.tailored_fit = 1 Then
                    img_tailored_fit.Visible = True
                End If


                ' The feature list is cleared before binding so repeated calls on postbacks do not
                ' stack up old items.
                bl_features.Items.Clear()
                Dim oRangeFeatureCollection As New range_feature_collection
                oRangeFeatureCollection.get_active_public_range_features_by_range_id(current_range_id)

                bl_features.DataSource = oRangeFeatureCollection
                bl_features.DataBind()


                pnl_range_info_description.Visible = True
            Case "Doors"

                'Get all range product images
                Dim oRangeProductImageCollection As New range_product_image_collection
                ' Uses the same query that decided in Page_Load whether the Doors tab exists.
                oRangeProductImageCollection.get_active_range_product_images_by_range_id(current_range_id)
                rpt_doors.DataSource = oRangeProductImageCollection
                rpt_doors.DataBind()

                pnl_range_info_doors.Visible = True
            Case "Handles"

                'Get all range product images which have at least ONE product in the range using the corresponding handle image
                Dim oKitchenHandleCollection As New product_collection
                ' Binds the DataTable directly, so rpt_handles_ItemDataBound receives DataRowView
                ' items rather than product objects.
                Dim dt_handles As DataTable = oKitchenHandleCollection.get_all_handle_products_featured_in_range_images_by_range_id_dt(current_range_id)
                rpt_handles.DataSource = dt_handles
                rpt_handles.DataBind()


                pnl_range_info_handles.Visible = True
            Case Else

                pnl_range_info_finish_type.Visible = True
                'Instantiate an object with the cun9rent active tab value as the ID (its a finish type)
                'Check tis is numeric to prevent errors as all other conditions are covered
                If IsNumeric(range_info_tab_mode) Then
                    ' Any value that reaches this branch and is numeric is treated as a finish
                    ' type ID; a non-numeric unknown value shows the finish panel with its
                    ' previous or empty content.
                    Dim oFinishType As New finish_type(range_info_tab_mode, False)
                    lit_finish_type_description.Text = oClassTools.format_as_paragraphs(oFinishType.description)

                    'List all products of that finish type
                    Dim oProductCollection As New product_collection
                    ' Lists the range's available products of the chosen finish type; the method
                    ' name says stocked items come first.
                    oProductCollection.get_available_products_by_range_id_finish_type_id_stock_first(current_range_id, range_info_tab_mode, False)
                    rpt_finish_type_products.DataSource = oProductCollection
                    rpt_finish_type_products.DataBind()
                End If

        End Select


    End Sub


    ''' <summary>
    ''' Formats one finish product per row: a name label, a swatch div and the stocked and new
    ''' badges.
    ''' </summary>
    Private Sub rpt_finish_type_products_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_finish_type_products.ItemDataBound
        ' The bound source is counted on each call, and the footer is still bound when the source
        ' is empty, which is how the empty-list message gets shown when there are no products.
        If DirectCast(rpt_finish_type_products.DataSource, IEnumerable).Cast(Of Object)().Count() = 0 Then
            If (e.Item.ItemType = ListItemType.Footer) Then
                'Show the empty list message
                Dim lbl_product_displays_empty As Label = e.Item.FindControl("lbl_product_displays_empty")
                lbl_product_displays_empty.Visible = True
            End If
        ElseIf (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem) Then
            Dim oProduct As product = e.Item.DataItem
            'Populate the finish name

            Dim lbl_product_name As Label = e.Item.FindControl("lbl_product_name")

            Dim strLabelText As String = ""
            ' The finish type name is prefixed only when it is not blank; e.g. "Matt" and "Oak"
            ' give "Matt Oak", while a blank type gives just "Oak".
            If oProduct.finish_type_name.Trim.Length <> 0 Then
                strLabelText = oProduct.finish_type_name & " "
            End If
            strLabelText &= oProduct.finish_name

            lbl_product_name.Text = strLabelText

            'Populate the finish image div
            Dim div_finish As HtmlGenericControl = DirectCast(e.Item.FindControl("div_finish"), HtmlGenericControl)
            'Add different item if we are to show an image or an RGB code
            Dim strFinishFieldValue As String = String.Empty
            ' A finish with an image file gets that sample image as its CSS background; otherwise
            ' its stored RGB value is used as the background colour.
            If oProduct.finish_image_filename.Trim.Length <> 0 Then
                'finish sample image file
                strFinishFieldValue = "url(/uploads/finishes/" & oProduct.finish_image_filename.Trim & ")"
            Else
                'finish sample RGB
                strFinishFieldValue = oProduct.finish_rgb
            End If


            div_finish.Attributes.Add("style", "background:" & strFinishFieldValue)


            Dim div_stocked_finish As HtmlGenericControl = DirectCast(e.Item.FindControl("div_stocked_finish"), HtmlGenericControl)
            ' Each badge shows only when its flag is exactly 1; any other value hides it.
            If oProduct.stock = 1 Then
                div_stocked_finish.Visible = True
            Else
                div_stocked_finish.Visible = False

            End If

            Dim div_new_finish As HtmlGenericControl = DirectCast(e.Item.FindControl("div_new_finish"), HtmlGenericControl)
            If oProduct.new_finish = 1 Then
                div_new_finish.Visible = True
            Else
                div_new_finish.Visible = False
            End If

        End If

    End Sub



    Private Sub rpt_doors_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_doors.ItemDataBound
        ' Same empty-source check as the finish repeater: with no door images only the footer's
        ' empty message is shown.
        If DirectCast(rpt_doors.DataSource, IEnumerable).Cast(Of Object)().Count() = 0 Then
            If (e.Item.ItemType = ListItemType.Footer) Then
                'Show the empty list message
                Dim lbl_doors_empty As Label = e.Item.FindControl("lbl_doors_empty")
                lbl_doors_empty.Visible = True
            End If
        ElseIf (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem) Then
            Dim orange_product_image As range_product_image = e.Item.DataItem
            'Populate the finish name
            Dim lbl_door_name As Label = e.Item.FindControl("lbl_door_name")
            lbl_door_name.Text = orange_product_image.name

            'Populate the finish image div
            Dim img_door As HtmlImage = DirectCast(e.Item.FindControl("img_door"), HtmlImage)

            Dim strImage As String = String.Empty
            ' The image source is set only when a file name exists; otherwise img_door keeps
            ' whatever its markup sets.
            If orange_product_image.image_filename.Trim.Length <> 0 Then
                strImage = "https://images.example/uploads/thumbnails/" & orange_product_image.image_filename.Trim & ".jpg"
                img_door.Src = strImage
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rows are DataRowView items from the handle query; this repeater has no empty-list handling
    ''' because the Handles tab exists only when rows exist.
    ''' </summary>
    Private Sub rpt_handles_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_handles.ItemDataBound
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim oProduct As DataRowView = TryCast(e.Item.DataItem, DataRowView)

            'Populate the finish name
            Dim lbl_product_name As Label = DirectCast(e.Item.FindControl("lbl_product_name"), Label)
            ' Captions each handle with its parent range name and code, e.g. "Alto (AL1)".
            lbl_product_name.Text = String.Format("{0} ({1})", oProduct("parent_range_name").ToString.Trim, oProduct("parent_range_code"))

            'Populate the finish image div
            Dim div_handle As HtmlGenericControl = DirectCast(e.Item.FindControl("div_handle"), HtmlGenericControl)
            Dim strImage As String = String.Empty
            strImage = "url(https://images.example/uploads/thumbnails/" & oProduct("range_handle_image_filename").ToString.Trim & ".jpg)"
            div_handle.Attributes.Add("style", "background:" & strImage)
        End If
    End Sub

#End Region


#Region "Clicks"
    ''' <summary>
    ''' The chosen item's Value becomes the stored mode, so it survives later postbacks, and the
    ''' panel is rebuilt from a freshly loaded range.
    ''' </summary>
    Private Sub bl_info_tabs_Click(sender As Object, e As BulletedListEventArgs) Handles bl_info_tabs.Click
        Dim selectedIndex As Integer = e.Index
        Dim li As ListItem = bl_info_tabs.Items(selectedIndex)

        range_info_tab_mode = li.Value

        Dim oCurrentRange As New range(current_range_id, False)
        populate_range_info_tabs(oCurrentRange)
    End Sub

    ''' <summary>
    ''' Hands the current range ID, as text, to the display search page through the session key
    ''' "fad_search_term" before redirecting there.
    ''' </summary>
    Private Sub lb_display_search_Click(sender As Object, e As EventArgs) Handles lb_display_search.Click
        Dim strSearchCriteria As String = CStr(current_range_id)
        Session.Item("fad_search_term") = strSearchCriteria
        Response.Redirect("~/DisplaySearch")

    End Sub
#End Region

End Class
