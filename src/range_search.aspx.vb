' Builds a range search page where visitors tick finish types and features, then lists active
' public ranges that match at least one ticked item, with the most matches first. The checkbox
' lists are rebuilt from the database on every request so the click handler can read their posted
' state. The click handler recovers each id from the checkbox ID, joins the ticked ids into
' comma-separated lists and filters a DataTable of ranges row by row. It adds match count and
' match name columns, sorts the table and binds it to the repeater, whose item handler turns each
' row into links, a bullet list and an image. The back link restores the placeholder visibility of
' the first visit.
Imports System.Web.Routing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class range_search
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The checkbox IDs come from record ids, so the same ids must be loaded on every request for
    ''' the posted checked values to reach the same controls.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        're-populate the dynamically-generated selct criteria check boxes before post-back
        populate_finsh_types_checkboxes()
        populate_features_checkboxes()

        ' On the first visit only the form and its title show; every result placeholder stays
        ' hidden until a search runs.
        If Not IsPostBack Then
            Dim events_controller As New events_controller
            events_controller.set_nav_selection("our_collections", e)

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
    ''' Each finish type becomes a checkbox inside its own div, for example id 7 gives
    ''' "finish_type_cb_7" inside "finish_type_div_7". The click handler strips this exact prefix to
    ''' get the id back, so both places must change together.
    ''' </summary>
    Public Sub populate_finsh_types_checkboxes()
        Dim finish_types As New finish_type_collection
        finish_types.get_dos_active_public_finish_types()

        For Each fin As finish_type In finish_types
            Dim ft_cb As New CheckBox
            ft_cb.ID = "finish_type_cb_" & fin.ID
            ft_cb.Text = fin.name
            ft_cb.TextAlign = TextAlign.Right

            Dim ft_div As New HtmlGenericControl("div")
            ft_div.ID = "finish_type_div_" & fin.ID
            ft_div.Attributes("class") = "search_option"
            ft_div.Controls.Add(ft_cb)

            ph_checkboxes_finish_types.Controls.Add(ft_div)

        Next

    End Sub

    ''' <summary>
    ''' Same layout as the finish types, with the "feature_cb_" prefix that the click handler strips
    ''' off.
    ''' </summary>
    Public Sub populate_features_checkboxes()
        Dim features As New feature_collection
        features.get_active_features_sydavia_website()

        For Each fea As feature In features
            Dim fea_cb As New CheckBox
            fea_cb.ID = "feature_cb_" & fea.ID
            fea_cb.Text = fea.name
            fea_cb.TextAlign = TextAlign.Right

            Dim fea_div As New HtmlGenericControl("div")
            fea_div.ID = "feature_div_" & fea.ID
            fea_div.Attributes("class") = "search_option"
            fea_div.Controls.Add(fea_cb)

            ph_checkboxes_features.Controls.Add(fea_div)

        Next

    End Sub

    Private Sub btn_range_search_Click(sender As Object, e As EventArgs) Handles btn_range_search.Click
        ' http://stackoverflow.com/questions/30202466/getting-value-from-checked-checkbox-in-c-sharp

        Dim get_range_ids_with_this_finish_type As String = String.Empty
        Dim all_finish_type_ids_csv As String = String.Empty
        Dim funi_search_terms As String = String.Empty
        ' Only checkboxes inside div controls are read, which matches how the populate methods
        ' nest them; ticked ids 3 and 9 give the list "3,9".
        For Each ctrl As Control In ph_checkboxes_finish_types.Controls
            ' Check if it is Generic Control (div)
            If TypeOf ctrl Is HtmlGenericControl Then
                For Each chk As Control In ctrl.Controls
                    ' Check if it is CheckBox
                    If TypeOf chk Is CheckBox Then
                        Dim cbox As CheckBox = DirectCast(chk, CheckBox)
                        ' Every checkbox here must carry the prefix followed by a whole number, or
                        ' CInt throws.
                        Dim finsh_type_id As Integer = CInt(cbox.ID.Replace("finish_type_cb_", ""))

                        'Add to csv of all ids:
                        If all_finish_type_ids_csv.Trim.Length <> 0 Then all_finish_type_ids_csv &= ","
                        all_finish_type_ids_csv &= finsh_type_id

                        If cbox.Checked = True Then
                            'This finsh type was selected:
                            If get_range_ids_with_this_finish_type.Trim.Length <> 0 Then get_range_ids_with_this_finish_type &= ","
                            get_range_ids_with_this_finish_type &= finsh_type_id

                            ' The display names of ticked finish types and features share one ", "
                            ' separated string that is shown in the search terms label.
                            If funi_search_terms.Trim.Length <> 0 Then funi_search_terms &= ", "
                            funi_search_terms &= cbox.Text

                        End If
                    End If
                Next

            Else
                'Ignore

            End If
        Next

        Dim get_range_ids_with_this_feature As String = String.Empty
        Dim all_feature_ids_csv As String = String.Empty
        For Each ctrl As Control In ph_checkboxes_features.Controls
            ' Check if it is Generic Control (div)
            If TypeOf ctrl Is HtmlGenericControl Then
                For Each chk As Control In ctrl.Controls
                    ' Check if it is CheckBox
                    If TypeOf chk Is CheckBox Then
                        Dim cbox As CheckBox = DirectCast(chk, CheckBox)
                        Dim feature_id As Integer = CInt(cbox.ID.Replace("feature_cb_", ""))

                        'Add to csv of all ids:
                        If all_feature_ids_csv.Trim.Length <> 0 Then all_feature_ids_csv &= ","
                        all_feature_ids_csv &= feature_id

                        If cbox.Checked = True Then
                            'This feature was selected:
                            If get_range_ids_with_this_feature.Trim.Length <> 0 Then get_range_ids_with_this_feature &= ","
                            get_range_ids_with_this_feature &= feature_id

                            If funi_search_terms.Trim.Length <> 0 Then funi_search_terms &= ", "
                            funi_search_terms &= cbox.Text

                        End If
                    End If
                Next

            Else
                'Ignore

            End If
        Next

        ' With nothing ticked the message is shown and the handler stops; the form stays visible
        ' because no other placeholder is changed.
        If get_range_ids_with_this_finish_type.Trim.Length = 0 And get_range_ids_with_this_feature.Trim.Length = 0 Then
            ph_no_criteria_selected.Visible = True
            Exit Sub

        End If

        Dim finish_type_ids_csv As String = get_range_ids_with_this_finish_type
        Dim feature_ids_csv As String = get_range_ids_with_this_feature

        'Get ALL ranges...
        Dim all_active_public_ranges As New range_collection
        Dim all_active_public_ranges_dt As DataTable
        all_active_public_ranges_dt = all_active_public_ranges.get_active_public_site_ranges_dt

        'Alter the DataTable here (add columns, etc.)...
        all_active_public_ranges_dt.Columns.Add("match_count", GetType(Integer))
        all_active_public_ranges_dt.Columns.Add("match_names_csv")

        ' The loop runs from the last row to the first because rows are removed in place; removing
        ' row i does not shift the rows still to be visited.
        For i As Integer = all_active_public_ranges_dt.Rows.Count - 1 To 0 Step -1
            Dim include_this_item As Boolean = False

            Dim range_id As Integer = CInt(all_active_public_ranges_dt.Rows(i)("id").ToString)
            Dim range_finish_types As New DataTable
            Dim range_finish_types_collection As New range_collection
            ' Each range costs two lookups, both narrowed to the ticked id lists; the finish type
            ' result supplies names in its "name" column.
            range_finish_types = range_finish_types_collection.get_active_public_finish_types_by_range_id_finish_types_csv_dt(range_id, finish_type_ids_csv)

            Dim range_features As New range_feature_collection
            range_features.get_active_public_range_features_by_range_id_feature_id_csv(range_id, feature_ids_csv)

            ' A match on either list is enough, so a range with only a feature match is kept.
            If range_finish_types.Rows.Count <> 0 Or range_features.Count <> 0 Then
                ' Only include if match for finish type or feature...
                include_this_item = True

            End If

            If include_this_item = False Then
                ' Then remove the entire row from the datatable
                all_active_public_ranges_dt.Rows.Remove(all_active_public_ranges_dt.Rows(i))

            Else
                ' Create a csv of all features matched:
                Dim matching_feature_names_csv As String = String.Empty
                Dim max_feature_name_count As Integer = 0

                ' The count adds the matching finish type rows and feature entries; 2 finish types
                ' named A and B plus 1 feature named C give match_count 3 and match_names_csv
                ' "A,B,C".
                For Each dr As DataRow In range_finish_types.Rows
                    max_feature_name_count += 1
                    If matching_feature_names_csv.Trim.Length <> 0 Then matching_feature_names_csv &= ","
                    matching_feature_names_csv &= dr("name")
                Next

                For Each ft As range_feature In range_features
                    max_feature_name_count += 1
                    If matching_feature_names_csv.Trim.Length <> 0 Then matching_feature_names_csv &= ","
                    matching_feature_names_csv &= ft.feature_name
                Next

                all_active_public_ranges_dt.Rows(i)("match_count") = max_feature_name_count
                all_active_public_ranges_dt.Rows(i)("match_names_csv") = matching_feature_names_csv

            End If
        Next i

        'Display the results:
        If all_active_public_ranges_dt.Rows.Count <> 0 Then
            'Sort table, put these results at the top:
            Dim dv As New DataView(all_active_public_ranges_dt)
            ' Ties on match count fall back to the range name, which relies on the ranges table
            ' having a range_name column.
            dv.Sort = "match_count DESC, range_name ASC"
            ' ToTable copies the rows in the view's sorted order, so the repeater shows that
            ' order.
            rpt_search_results.DataSource = dv.ToTable
            rpt_search_results.DataBind()
            rpt_search_results.Visible = True

        Else
            ph_no_results.Visible = True

        End If

        ' The results panel replaces the form whether or not any range matched, so the no-results
        ' message appears there too.
        ph_search_form.Visible = False
        ph_search_results.Visible = True
        ph_search_title.Visible = False
        ph_search_results_title.Visible = True

        ' Update search terms:
        lbl_search_terms.Text = String.Empty
        ' Shows the display names of every ticked option.
        lbl_search_terms.Text = funi_search_terms

    End Sub

    ''' <summary>
    ''' Puts every placeholder back to its first-visit state without running the search again.
    ''' </summary>
    Private Sub lb_back_Click(sender As Object, e As EventArgs) Handles lb_back.Click

        ph_search_results.Visible = False
        ph_no_criteria_selected.Visible = False
        ph_search_form.Visible = True
        ph_search_title.Visible = True

        ph_search_results_title.Visible = False
        rpt_search_results.Visible = False
        ph_no_results.Visible = False

    End Sub

    Private Sub rpt_search_results_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rpt_search_results.ItemDataBound
        Dim tools As New general_tools
        Dim drv As DataRowView = DirectCast(e.Item.DataItem, DataRowView)

        ' The route values are the collection name and range name, both passed through route_safe,
        ' plus the range id. The "RangeRoute" route must accept these values, or GetVirtualPath
        ' returns Nothing.
        Dim route_dict As New RouteValueDictionary(New With {.collection_name = tools.route_safe(drv("collection_name").ToString.Trim),
                                                                .range_name = tools.route_safe(drv("range_name").ToString.Trim),
                                                                .range_id = drv("id").ToString.Trim
                                                                })
        Dim range_vpd As VirtualPathData = RouteTable.Routes.GetVirtualPath(Nothing, "RangeRoute", route_dict)

        ' Both the name link and the separate go-to-range link point at the same routed path; the
        ' name link text adds the range code in brackets.
        Dim lnk As HyperLink = DirectCast(e.Item.FindControl("hyp_range_name"), HyperLink)
        lnk.Text = drv("range_name").ToString.Trim & " (" & drv("range_code").ToString.Trim & ")"
        lnk.NavigateUrl = range_vpd.VirtualPath

        Dim lnk_go_to_range As HyperLink = DirectCast(e.Item.FindControl("hyp_go_to_range"), HyperLink)
        lnk_go_to_range.NavigateUrl = range_vpd.VirtualPath

        ' Populate the bulleted list to show features matched:
        Dim bl As BulletedList = DirectCast(e.Item.FindControl("bl_matching_feature_names"), BulletedList)
        ' The comma-joined match names are split back into one bullet each, so a name that itself
        ' contains a comma shows as two bullets.
        For Each s As String In drv("match_names_csv").ToString.Trim.Split(","c) ' The csv list of matches
            Dim li As New ListItem
            li.Text = s
            bl.Items.Add(li)
        Next

        Dim img_door As Image = DirectCast(e.Item.FindControl("img_door"), Image)

        ' The thumbnail only shows when the row has a door image filename; ".jpg" is appended to
        ' build its URL, and rows without one hide the image.
        If Not (IsDBNull(drv("door_image_filename"))) Then
            img_door.ImageUrl = "https://images.shopfront.example/uploads/thumbnails/" & drv("door_image_filename").ToString.Trim & ".jpg"
            img_door.Visible = True

        Else
            img_door.Visible = False

        End If

    End Sub

End Class
