''' <summary>
''' Finds collections reached from the product images of the items loaded by get_all_index_items
''' that have no redundant_coll record yet. It creates those records by copying the live coll data,
''' then lists them in a grid sorted by name. A button click drives a nested walk: item, then its
''' redundant product images, then product, range and collection. Each lookup counts as not found
''' when its ID is 0. Each newly created collection also gets a redundant_product_family_coll copied
''' from the live link when that link exists and no redundant one does. The result table is kept in
''' ViewState through dt_output, so it survives postbacks.
''' </summary>
Public Class add_missing_redundant_collections
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' While ViewState holds nothing, the getter returns a fresh two-column table that is not
    ''' stored, so changes to it are lost unless it is assigned back through the setter.
    ''' </summary>
    Public Property dt_output As DataTable
        Get
            If (ViewState("dt_output") Is Nothing) Then
                Dim dt As DataTable = New DataTable("dt_output")
                dt.Columns.Add("collection_id", GetType(Integer))
                dt.Columns.Add("collection_name", GetType(String))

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

        ' Only the first load clears the time label; postbacks keep whatever the last run wrote.
        If Not IsPostBack Then

            lit_last_load_time.Text = String.Empty

        End If

    End Sub

    Private Sub btn_submit_Click(sender As Object, e As EventArgs) Handles btn_submit.Click

        ' Taken once, so every record saved by this click carries the same timestamp text.
        Dim redundant_timestamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
        ' Binding an empty table first clears the previous results before the walk starts.
        gv_output.DataSource = New DataTable
        gv_output.DataBind()

        Dim white_list As New redundant_library_image_collection
        white_list.get_all_index_items()

        dt_output.Rows.Clear()
        ' Clone copies only the columns, so this run's additions collect in an empty table with
        ' the same schema, which is stored through the setter at the end.
        Dim dt_master As DataTable = dt_output.Clone

        For Each white_listed_image As redundant_library_image In white_list

            Dim redundant_product_image_images As New redundant_product_image_collection
            redundant_product_image_images.get_all_redundant_product_images_by_image_id(white_listed_image.ID)


            For Each redundant_product_image As redundant_product_image In redundant_product_image_images

                ' Each ID check below treats 0 as a failed lookup and skips the rest of the chain
                ' for this product image.
                Dim redundant_product As New redundant_product(redundant_product_image.product_id, False)

                If redundant_product.ID <> 0 Then

                    Dim redundant_range As New redundant_range(redundant_product.range_id, False)

                    If redundant_range.ID <> 0 Then

                        Dim redundant_collection As New redundant_coll(redundant_range.collection_id, False)

                        ' Only a collection with no redundant record goes on to be created; an
                        ' existing one is left untouched.
                        If redundant_collection.ID = 0 Then

                            Dim _collection As New coll(redundant_range.collection_id, False)

                            If _collection.ID <> 0 Then

                                Dim missing_redundant_collection As New redundant_coll
                                missing_redundant_collection.redundant_timestamp = redundant_timestamp
                                ' The status comes from the product image that led here, not from
                                ' the collection.
                                missing_redundant_collection.redundant_status = redundant_product_image.redundant_status
                                missing_redundant_collection.ID = _collection.ID
                                missing_redundant_collection.active = _collection.active
                                missing_redundant_collection.public_item = _collection.public_item
                                ' live is set to 1 whatever the source collection holds.
                                missing_redundant_collection.live = 1
                                missing_redundant_collection.collection_name = _collection.collection_name
                                missing_redundant_collection.collection_full_name = _collection.collection_full_name
                                missing_redundant_collection.description = _collection.description
                                missing_redundant_collection.image_filename = _collection.image_filename
                                missing_redundant_collection.display_order = _collection.display_order
                                missing_redundant_collection.display_on_sydavia_site = _collection.display_on_sydavia_site
                                missing_redundant_collection.display_on_oblavik_site = _collection.display_on_oblavik_site
                                missing_redundant_collection.display_in_caption = _collection.display_in_caption
                                ' Lock timestamp and user are reset rather than copied from the
                                ' source.
                                missing_redundant_collection.lock_timestamp = String.Empty
                                missing_redundant_collection.lock_user_id = 0
                                missing_redundant_collection.Save()

                                ' Only collections saved in this run are listed.
                                Dim dr As DataRow = dt_master.NewRow
                                dr.Item("collection_id") = missing_redundant_collection.ID
                                dr.Item("collection_name") = missing_redundant_collection.collection_name
                                dt_master.Rows.Add(dr)

                                Dim live_product_family_coll As New product_family_coll
                                live_product_family_coll.get_product_family_coll_by_collection_id(_collection.ID)

                                ' A product family link is copied only when the live link exists
                                ' and, in the next check, no redundant link exists for the same
                                ' collection_id.
                                If live_product_family_coll.ID <> 0 Then

                                    Dim redundant_product_family_coll As New redundant_product_family_coll
                                    redundant_product_family_coll.get_redundant_product_family_coll_by_collection_id(_collection.ID)

                                    If redundant_product_family_coll.ID = 0 Then


                                        ' The object from the failed lookup is filled in and saved
                                        ' as the new record, taking its ID from the live link.
                                        redundant_product_family_coll.redundant_timestamp = redundant_timestamp
                                        redundant_product_family_coll.redundant_status = redundant_product_image.redundant_status
                                        redundant_product_family_coll.ID = live_product_family_coll.ID
                                        redundant_product_family_coll.active = live_product_family_coll.active
                                        redundant_product_family_coll.live = 1
                                        redundant_product_family_coll.collection_id = live_product_family_coll.collection_id
                                        redundant_product_family_coll.product_family_id = live_product_family_coll.product_family_id
                                        redundant_product_family_coll.lock_timestamp = String.Empty
                                        redundant_product_family_coll.lock_user_id = 0
                                        redundant_product_family_coll.Save()

                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            Next

        Next

        ' Setting the view sort and calling ToTable gives a sorted copy, so rows Oak, Ash come out
        ' Ash, Oak.
        dt_master.DefaultView.Sort = "collection_name ASC"
        dt_master = dt_master.DefaultView.ToTable
        ' Assigning through the setter stores the table in ViewState so the grid data survives
        ' later postbacks.
        dt_output = dt_master
        dt_master = Nothing

        gv_output.DataSource = dt_output
        gv_output.DataBind()

        ' The label shows the completion time with a leading space.
        lit_last_load_time.Text = String.Format(" {0}", Now.ToString)


    End Sub

End Class
