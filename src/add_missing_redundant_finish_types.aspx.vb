''' <summary>
''' Runs the same walk as the collection page, but for finish types. For each redundant product
''' image of the items from get_all_index_items, it follows the product to its redundant finish and
''' then to that finish's finish type. When no redundant_finish_type exists but the live finish_type
''' does, it copies the live fields into a new redundant_finish_type and saves it. Lookups count as
''' not found when ID is 0. The created finish types are collected into a table sorted by name, kept
''' in ViewState through dt_output and bound to the grid.
''' </summary>
Public Class add_missing_redundant_finish_types
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' While ViewState is empty, each read returns a new unsaved table, so the table must be set
    ''' back to persist.
    ''' </summary>
    Public Property dt_output As DataTable
        Get
            If (ViewState("dt_output") Is Nothing) Then
                Dim dt As DataTable = New DataTable("dt_output")
                dt.Columns.Add("finish_type_id", GetType(Integer))
                dt.Columns.Add("finish_type_name", GetType(String))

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

        ' One timestamp is shared by all records created by this click.
        Dim redundant_timestamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
        gv_output.DataSource = New DataTable
        gv_output.DataBind()

        Dim white_list As New redundant_library_image_collection
        white_list.get_all_index_items()

        dt_output.Rows.Clear()
        ' Results build in an empty copy of the schema; the stored table changes only at the end.
        Dim dt_master As DataTable = dt_output.Clone

        For Each white_listed_image As redundant_library_image In white_list

            Dim redundant_product_image_images As New redundant_product_image_collection
            redundant_product_image_images.get_all_redundant_product_images_by_image_id(white_listed_image.ID)


            For Each redundant_product_image As redundant_product_image In redundant_product_image_images

                Dim redundant_product As New redundant_product(redundant_product_image.product_id, False)

                If redundant_product.ID <> 0 Then

                    Dim redundant_finish As New redundant_finish(redundant_product.finish_id, False)

                    If redundant_finish.ID <> 0 Then

                        ' The finish type is reached through the redundant finish, so a product
                        ' whose finish has no redundant record is skipped here.
                        Dim redundant_finish_type As New redundant_finish_type(redundant_finish.finish_type_id, False)

                        If redundant_finish_type.ID = 0 Then

                            Dim finish_type As New finish_type(redundant_finish.finish_type_id, False)

                            If finish_type.ID <> 0 Then

                                Dim missing_redundant_finish_type As New redundant_finish_type
                                missing_redundant_finish_type.redundant_timestamp = redundant_timestamp
                                ' Status is copied from the product image that led to this finish
                                ' type.
                                missing_redundant_finish_type.redundant_status = redundant_product_image.redundant_status
                                missing_redundant_finish_type.ID = finish_type.ID
                                missing_redundant_finish_type.active = finish_type.active
                                missing_redundant_finish_type.public_item = finish_type.public_item
                                ' live is forced to 1 rather than copied.
                                missing_redundant_finish_type.live = 1
                                missing_redundant_finish_type.name = finish_type.name
                                missing_redundant_finish_type.description = finish_type.description
                                missing_redundant_finish_type.SEO_phrase = finish_type.SEO_phrase
                                missing_redundant_finish_type.include_in_name = finish_type.include_in_name
                                missing_redundant_finish_type.display_on_site = finish_type.display_on_site
                                ' Lock fields start reset instead of copying any lock from the
                                ' source.
                                missing_redundant_finish_type.lock_timestamp = String.Empty
                                missing_redundant_finish_type.lock_user_id = 0
                                missing_redundant_finish_type.Save()

                                ' Only finish types saved in this run get a row.
                                Dim dr As DataRow = dt_master.NewRow
                                dr.Item("finish_type_id") = missing_redundant_finish_type.ID
                                dr.Item("finish_type_name") = missing_redundant_finish_type.name
                                dt_master.Rows.Add(dr)

                            End If

                        End If

                    End If

                End If

            Next

        Next

        ' Produces a sorted copy by name, so Satin, Gloss becomes Gloss, Satin.
        dt_master.DefaultView.Sort = "finish_type_name ASC"
        dt_master = dt_master.DefaultView.ToTable
        ' Stored in ViewState via the setter so the listing survives postbacks.
        dt_output = dt_master
        dt_master = Nothing

        gv_output.DataSource = dt_output
        gv_output.DataBind()

        lit_last_load_time.Text = String.Format(" {0}", Now.ToString)


    End Sub

End Class
