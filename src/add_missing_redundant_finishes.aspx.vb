''' <summary>
''' Adds redundant_finish records for finishes used by redundant products that have none, copying
''' each from the live finish. It lists the additions sorted by name and then by code. A button
''' click walks the items from get_all_index_items, each item's redundant product images and their
''' redundant product. It then checks redundant_finish by the product's finish_id, where an ID of 0
''' counts as not found. Unlike the finish type page, the finish itself is checked directly rather
''' than through another record. The resulting four-column table is stored in ViewState through
''' dt_output.
''' </summary>
Public Class add_missing_redundant_finishes
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' With nothing in ViewState, each read returns a fresh four-column table, which is kept only
    ''' once assigned back.
    ''' </summary>
    Public Property dt_output As DataTable
        Get
            If (ViewState("dt_output") Is Nothing) Then
                Dim dt As DataTable = New DataTable("dt_output")
                dt.Columns.Add("finish_id", GetType(Integer))
                dt.Columns.Add("finish_name", GetType(String))
                dt.Columns.Add("finish_code", GetType(String))
                dt.Columns.Add("finish_type_id", GetType(Integer))

                Return dt

            Else
                Return CType(ViewState("dt_output"), DataTable)
            End If
        End Get
        Set(ByVal value As DataTable)
            ViewState("dt_output") = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            lit_last_load_time.Text = String.Empty

        End If

    End Sub

    Private Sub btn_submit_Click(sender As Object, e As EventArgs) Handles btn_submit.Click

        ' Shared timestamp for every finish created in this run.
        Dim redundant_timestamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
        ' Empties the grid before the results are rebuilt.
        gv_output.DataSource = New DataTable
        gv_output.DataBind()

        Dim white_list As New redundant_library_image_collection
        white_list.get_all_index_items()

        dt_output.Rows.Clear()
        ' Clone gives an empty table with the same columns to collect this run's additions.
        Dim dt_master As DataTable = dt_output.Clone

        For Each white_listed_image As redundant_library_image In white_list

            Dim redundant_product_image_images As New redundant_product_image_collection
            redundant_product_image_images.get_all_redundant_product_images_by_image_id(white_listed_image.ID)


            For Each redundant_product_image As redundant_product_image In redundant_product_image_images

                Dim redundant_product As New redundant_product(redundant_product_image.product_id, False)

                If redundant_product.ID <> 0 Then

                    Dim redundant_finish As New redundant_finish(redundant_product.finish_id, False)

                    ' Only finishes without a redundant record go on; existing ones are left as
                    ' they are.
                    If redundant_finish.ID = 0 Then

                        ' The live finish is loaded with the product's finish_id, the same key
                        ' that just failed the redundant lookup.
                        Dim finish As New finish(redundant_product.finish_id, False)

                        If finish.ID <> 0 Then

                            Dim missing_redundant_finish As New redundant_finish()
                            With missing_redundant_finish
                                .redundant_timestamp = redundant_timestamp
                                ' Status is taken from the product image through which the finish
                                ' was reached.
                                .redundant_status = redundant_product_image.redundant_status
                                .ID = finish.ID
                                .active = finish.active
                                .public_item = finish.public_item
                                ' live is set to 1 whatever the source says.
                                .live = 1
                                .finish_name = finish.finish_name
                                .finish_code = finish.finish_code
                                .finish_type_id = finish.finish_type_id
                                .SEO_phrase = finish.SEO_phrase
                                .image_filename = finish.image_filename

                                ' Each colour component gets the source value when it has one and
                                ' Nothing otherwise, so an unset component stays unset in the
                                ' copy.
                                If IsNothing(finish.r_value) = False Then
                                    .r_value = finish.r_value
                                Else
                                    .r_value = Nothing
                                End If

                                If IsNothing(finish.g_value) = False Then
                                    .g_value = finish.g_value
                                Else
                                    .g_value = Nothing
                                End If

                                If IsNothing(finish.b_value) = False Then
                                    .b_value = finish.b_value
                                Else
                                    .b_value = Nothing
                                End If

                                If IsNothing(finish.c_value) = False Then
                                    .c_value = finish.c_value
                                Else
                                    .c_value = Nothing
                                End If

                                If IsNothing(finish.m_value) = False Then
                                    .m_value = finish.m_value
                                Else
                                    .m_value = Nothing
                                End If

                                If IsNothing(finish.y_value) = False Then
                                    .y_value = finish.y_value
                                Else
                                    .y_value = Nothing
                                End If

                                If IsNothing(finish.k_value) = False Then
                                    .k_value = finish.k_value
                                Else
                                    .k_value = Nothing
                                End If

                                ' display_on_tab is copied as is, with no Nothing check.
                                .display_on_tab = finish.display_on_tab

                                ' Lock fields are reset, not copied.
                                .lock_timestamp = String.Empty
                                .lock_user_id = 0
                                .Save()
                            End With

                            ' Rows are added only for finishes saved in this run.
                            Dim dr As DataRow = dt_master.NewRow
                            dr.Item("finish_id") = missing_redundant_finish.ID
                            dr.Item("finish_name") = missing_redundant_finish.finish_name
                            dr.Item("finish_code") = missing_redundant_finish.finish_code
                            dr.Item("finish_type_id") = missing_redundant_finish.finish_type_id
                            dt_master.Rows.Add(dr)

                        End If

                    End If

                End If

            Next

        Next

        ' Sorts by name, with code breaking ties: Oak/B2, Ash/C1, Oak/A1 come out as Ash/C1,
        ' Oak/A1, Oak/B2.
        dt_master.DefaultView.Sort = "finish_name ASC,finish_code ASC"
        dt_master = dt_master.DefaultView.ToTable
        ' Kept in ViewState via the setter for later postbacks.
        dt_output = dt_master
        dt_master = Nothing

        gv_output.DataSource = dt_output
        gv_output.DataBind()

        ' Completion time shown with a leading space.
        lit_last_load_time.Text = String.Format(" {0}", Now.ToString)


    End Sub

End Class
