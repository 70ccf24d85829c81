' Kitchen project search page: on every load it builds one checkbox per active finish type and
' feature, and the search button turns the ticked boxes into comma-separated ID lists. A project
' is kept only if at least one public current range found from its product IDs matches a chosen
' finish type or feature, and it is tagged with a match count and the matched names. The kept
' projects are sorted by match count, then date, and bound to a repeater, whose item handler
' builds each route link, match bullet list and thumbnail. Panel visibility switches between the
' search form and the results view.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class kitchen_search
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ec As New events_controller
        ec.set_nav_selection("your_kitchens", e)
        ' The checkboxes are rebuilt here on every request, postbacks included, with the same IDs,
        ' so the click handler can find them and read their posted Checked state.
        populate_finsh_types_checkboxes()
        populate_features_checkboxes()
        ' On a first visit only the form and its title show; on postback the visibility is left as
        ' the event handlers set it.
        If IsPostBack = False Then
            ph_search_form.Visible = True
            ph_search_title.Visible = True
            ph_search_results_title.Visible = False
            ph_no_criteria_selected.Visible = False
            ph_search_results.Visible = False
            rpt_search_results.Visible = False
            ph_no_results.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Each finish type becomes a right-aligned checkbox inside its own div; the click handler
    ''' relies on this div-then-checkbox nesting and on the ID prefix to recover the finish type ID.
    ''' </summary>
    Sub populate_finsh_types_checkboxes()
        Dim ftc As New finish_type_collection
        ftc.get_dos_active_public_finish_types()
        For Each ft As finish_type In ftc
            Dim cb As New System.Web.UI.WebControls.CheckBox
            cb.ID = "finish_type_cb_" & ft.ID
            cb.Text = ft.name
            cb.TextAlign = WebControls.TextAlign.Right
            Dim finish_type_div As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            finish_type_div.ID = "finish_type_div_" & ft.ID
            finish_type_div.Attributes("class") = "search_option"
            finish_type_div.Controls.Add(cb)
            ph_checkboxes_finish_types.Controls.Add(finish_type_div)
        Next
    End Sub

    ''' <summary>
    ''' Uses the same layout as the finish type boxes, with the feature_cb_ prefix that the click
    ''' handler strips to get the feature ID.
    ''' </summary>
    Sub populate_features_checkboxes()
        Dim fc As New feature_collection
        fc.get_active_features_sydavia_website()
        For Each f As feature In fc
            Dim cb As New System.Web.UI.WebControls.CheckBox
            cb.ID = "feature_cb_" & f.ID
            cb.Text = f.name
            cb.TextAlign = WebControls.TextAlign.Right
            Dim feature_div As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            feature_div.ID = "feature_div_" & f.ID
            feature_div.Attributes("class") = "search_option"
            feature_div.Controls.Add(cb)
            ph_checkboxes_features.Controls.Add(feature_div)
        Next
    End Sub

    ''' <summary>
    ''' Builds comma-separated lists of ticked finish type and feature IDs plus a readable
    ''' description of the ticked labels, then filters, scores and sorts projects against them and
    ''' switches to the results view.
    ''' </summary>
    Private Sub btn_kitchen_search_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_kitchen_search.Click
        Dim selected_finish_type_ids_cb As String = String.Empty
        Dim all_finish_type_ids_cb As String = String.Empty
        Dim search_description As String = String.Empty
        For Each control As Web.UI.Control In ph_checkboxes_finish_types.Controls
            If TypeOf control Is System.Web.UI.HtmlControls.HtmlGenericControl Then
                For Each cb_control As Web.UI.Control In control.Controls
                    If TypeOf cb_control Is System.Web.UI.WebControls.CheckBox Then
                        Dim ftcb As Web.UI.WebControls.CheckBox = CType(cb_control, CheckBox)
                        ' Strips the prefix added in populate_finsh_types_checkboxes, so a
                        ' checkbox ID of finish_type_cb_12 yields 12.
                        Dim finish_type_id As Integer = CInt(ftcb.ID.Replace("finish_type_cb_", ""))
                        ' A comma is added only after the first entry, so IDs 3, 7 and 12 become
                        ' 3,7,12 with no leading or trailing comma.
                        If all_finish_type_ids_cb.Trim.Length <> 0 Then all_finish_type_ids_cb &= ","
                        all_finish_type_ids_cb &= finish_type_id
                        If ftcb.Checked = True Then
                            If selected_finish_type_ids_cb.Trim.Length <> 0 Then selected_finish_type_ids_cb &= ","
                            selected_finish_type_ids_cb &= finish_type_id
                            ' The description mixes finish type and feature labels into one
                            ' comma-and-space list, which is later shown as the search terms.
                            If search_description.Trim.Length <> 0 Then search_description &= ", "
                            search_description &= ftcb.Text
                        End If
                    End If
                Next
            End If
        Next

        Dim selected_feature_ids_cb As String = String.Empty
        Dim all_feature_ids_cb As String = String.Empty

        For Each control As Web.UI.Control In ph_checkboxes_features.Controls
            If TypeOf control Is System.Web.UI.HtmlControls.HtmlGenericControl Then
                For Each cb_control As Web.UI.Control In control.Controls
                    If TypeOf cb_control Is System.Web.UI.WebControls.CheckBox Then
                        Dim fcb As Web.UI.WebControls.CheckBox = CType(cb_control, CheckBox)
                        Dim feature_id As Integer = CInt(fcb.ID.Replace("feature_cb_", ""))
                        If all_feature_ids_cb.Trim.Length <> 0 Then all_feature_ids_cb &= ","
                        all_feature_ids_cb &= feature_id
                        If fcb.Checked = True Then
                            If selected_feature_ids_cb.Trim.Length <> 0 Then selected_feature_ids_cb &= ","
                            selected_feature_ids_cb &= feature_id
                            If search_description.Trim.Length <> 0 Then search_description &= ", "
                            search_description &= fcb.Text
                        End If
                    End If
                Next
            End If
        Next

        ' With nothing ticked no search runs: only the no-criteria message is shown and the form
        ' stays visible.
        If selected_finish_type_ids_cb.Trim.Length = 0 And selected_feature_ids_cb.Trim.Length = 0 Then
            ph_no_criteria_selected.Visible = True
        Else
            Dim match_finish_type_ids_cb As String = selected_finish_type_ids_cb
            Dim match_feature_ids_cb As String = selected_feature_ids_cb
            Dim ypc As New your_project_collection
            Dim your_projects_dt As DataTable = ypc.get_all_active_your_projects_by_date_DESC_dt(0, 1)
            'alter table to accept a match count field and an match count csv name field
            Dim dc As New DataColumn
            dc.ColumnName = "match_count"
            dc.DataType = Type.GetType("System.Int32")
            dc.DefaultValue = 0
            your_projects_dt.Columns.Add(dc)
            dc = New DataColumn
            dc.ColumnName = "match_names_csv"
            dc.DataType = Type.GetType("System.String")
            dc.DefaultValue = ""
            your_projects_dt.Columns.Add(dc)
            ' Walks the rows from last to first because non-matching rows are removed at index c
            ' inside the loop; going forward would skip the row after each removal.
            For c As Integer = your_projects_dt.Rows.Count - 1 To 0 Step -1
                Dim include_project As Boolean = False
                Dim products As String = your_projects_dt.Rows(c).Item("product_id_csv").ToString
                Dim r_c As New range_collection
                ' Only public current ranges that contain this project's products are checked,
                ' each one against the selected finish type and feature IDs.
                Dim public_ranges As DataTable = r_c.get_active_public_current_ranges_by_product_id_csv_dt(products)
                For Each r As DataRow In public_ranges.Rows
                    Dim finish_types_dt As New DataTable
                    Dim rc As New range_collection
                    finish_types_dt = rc.get_active_public_finish_types_by_range_id_finish_types_csv_dt(CInt(r.Item("id").ToString), match_finish_type_ids_cb)
                    Dim features_dt As New range_feature_collection
                    features_dt.get_active_public_range_features_by_range_id_feature_id_csv(CInt(r.Item("id").ToString), match_feature_ids_cb)
                    ' Once any range matches, include_project stays True for this project's
                    ' remaining ranges, so later ranges without matches just add zero to the
                    ' count.
                    If finish_types_dt.Rows.Count <> 0 Or features_dt.Count <> 0 Then
                        include_project = True
                    End If
                    If include_project = True Then
                        Dim match_names_csv As String = String.Empty
                        Dim match_count As Integer = 0
                        For Each ft_r As DataRow In finish_types_dt.Rows
                            match_count += 1
                            If match_names_csv.Trim.Length <> 0 Then match_names_csv &= ","
                            match_names_csv &= ft_r.Item("name")
                        Next
                        For Each rf As range_feature In features_dt
                            match_count += 1
                            If match_names_csv.Trim.Length <> 0 Then match_names_csv &= ","
                            match_names_csv &= rf.feature_name
                        Next
                        ' Counts and names add up over ranges: if one range matches two finish
                        ' types and another matches one feature, the project ends with match_count
                        ' 3 and three names.
                        your_projects_dt.Rows(c).Item("match_count") += match_count
                        ' A comma is inserted only when both the stored list and the new names are
                        ' non-empty, so no empty entries appear in the list.
                        If your_projects_dt.Rows(c).Item("match_names_csv").ToString.Trim.Length <> 0 And match_names_csv.Trim.Length <> 0 Then your_projects_dt.Rows(c).Item("match_names_csv") &= ","
                        your_projects_dt.Rows(c).Item("match_names_csv") &= match_names_csv
                    End If
                Next
                ' Projects where no range matched are removed from the table here.
                If include_project = False Then your_projects_dt.Rows.Remove(your_projects_dt.Rows(c))
            Next
            If your_projects_dt.Rows.Count <> 0 Then
                'perform usual sort
                Dim dv As New DataView(your_projects_dt)
                ' Best matches come first, and equal counts are ordered newest first; ToTable
                ' hands the repeater the rows in that sorted order.
                dv.Sort = "match_count DESC, project_date DESC"
                rpt_search_results.DataSource = dv.ToTable
                rpt_search_results.DataBind()
                rpt_search_results.Visible = True
            Else
                ph_no_results.Visible = True
            End If

            ' The results view replaces the form whether or not anything matched; when the table
            ' ended up empty, the no-results placeholder was already made visible above.
            ph_search_form.Visible = False
            ph_search_results.Visible = True

            ph_search_title.Visible = False
            ph_search_results_title.Visible = True

            lbl_search_terms.Text = String.Empty
            lbl_search_terms.Text = search_description

        End If
    End Sub

    ''' <summary>
    ''' Restores the same panel visibility as a first visit so the form can be submitted again.
    ''' </summary>
    Private Sub lb_search_again_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lb_search_again.Click
        ph_search_results.Visible = False
        ph_no_criteria_selected.Visible = False
        ph_search_form.Visible = True

        ph_search_title.Visible = True
        ph_search_results_title.Visible = False

        rpt_search_results.Visible = False
        ph_no_results.Visible = False
    End Sub

    ''' <summary>
    ''' Runs once per result row, loading the project and its retailer by ID to build the route
    ''' link, list the matched names and pick a thumbnail.
    ''' </summary>
    Private Sub rpt_search_results_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpt_search_results.ItemDataBound

        Dim gt As New general_tools
        Dim drv As DataRowView = CType(e.Item.DataItem, DataRowView)
        Dim yp As New your_project(CInt(drv.Item("id")), False)
        yp.build_dynamic_title()
        Dim rt As New retailer(CInt(drv.Item("retailer_id")), False)
        ' The retailer name and dynamic title pass through route_safe before filling the route's
        ' name values, and the project ID identifies the specific project.
        Dim yp_route_value_dict As New System.Web.Routing.RouteValueDictionary(New With {.retailer_name = gt.route_safe(rt.name), .your_kitchen_name = gt.route_safe(yp.dynamic_title), .your_kitchen_id = drv.Item("id")})
        ' The URL is generated from the named route YourKitchensProjectRoute, and both the title
        ' link and the go-to link use this one path.
        Dim yp_vpd As System.Web.Routing.VirtualPathData = System.Web.Routing.RouteTable.Routes.GetVirtualPath(Nothing, "YourKitchensProjectRoute", yp_route_value_dict)
        Dim hyp_your_kitchen_title As Web.UI.WebControls.HyperLink = CType(e.Item.FindControl("hyp_your_kitchen_title"), Web.UI.WebControls.HyperLink)
        ' The title is HTML-encoded because HyperLink.Text is rendered without encoding.
        hyp_your_kitchen_title.Text = Server.HtmlEncode(yp.dynamic_title)
        hyp_your_kitchen_title.NavigateUrl = yp_vpd.VirtualPath
        Dim hyp_go_to_your_kitchen As Web.UI.WebControls.HyperLink = CType(e.Item.FindControl("hyp_go_to_your_kitchen"), Web.UI.WebControls.HyperLink)
        hyp_go_to_your_kitchen.NavigateUrl = yp_vpd.VirtualPath
        Dim bl_matching_feature_names As Web.UI.WebControls.BulletedList = CType(e.Item.FindControl("bl_matching_feature_names"), Web.UI.WebControls.BulletedList)

        ' Each comma-separated entry of the row's match_names_csv becomes one bullet, in the order
        ' the matches were appended: finish types, then features, for each range.
        For Each match_feature_name As String In drv.Item("match_names_csv").ToString.Trim.Split(",")
            Dim li As New Web.UI.WebControls.ListItem
            li.Text = match_feature_name
            bl_matching_feature_names.Items.Add(li)
        Next

        Dim img_kitchen As Web.UI.WebControls.Image = CType(e.Item.FindControl("img_kitchen"), Web.UI.WebControls.Image)
        Dim ypfic As New your_project_fader_image_collection
        ypfic.get_active_your_project_fader_images_by_your_project_id(CInt(drv.Item("id").ToString))
        ' The first fader image is the thumbnail, e.g. ~/images/your_projects/42/thumbnail/7.jpg.
        ' Without one, the image is hidden.
        If ypfic.Count <> 0 Then
            img_kitchen.ImageUrl = "~/images/your_projects/" & drv.Item("id").ToString & "/thumbnail/" & ypfic(0).id & ".jpg"
            img_kitchen.Visible = True
        Else
            img_kitchen.Visible = False
        End If

    End Sub

End Class
