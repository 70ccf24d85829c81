Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing

''' <summary>
''' Scans every archived library image. For each linked product image whose product has no archived
''' record, it copies the live product into the archived table and lists the result.
''' </summary>
Public Class add_missing_redundant_products
    Inherits System.Web.UI.Page

#Region "DATA"
    ''' <summary>
    ''' Until first assigned, each read builds a new empty table that is not kept in ViewState, so
    ''' rows added to it are lost. Assigning a table is what stores it.
    ''' </summary>
    Public Property dt_output As DataTable
        Get
            If ViewState("dt_output") Is Nothing Then
                Dim dt_temp As New DataTable("dt_output")
                With dt_temp.Columns
                    .Add("redundant_product_image_record_id", GetType(Integer))
                    .Add("redundant_product_record_id_added", GetType(Integer))
                End With
                Return dt_temp
            Else
                Return DirectCast(ViewState("dt_output"), DataTable)
            End If
        End Get
        Set(value As DataTable)
            ViewState("dt_output") = value
        End Set
    End Property
#End Region

#Region "PAGE LOAD"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The label is cleared only on the first request. On postbacks it keeps its last value
        ' until the button runs again.
        If Not IsPostBack Then

            lit_last_load_time.Text = String.Empty

        End If

    End Sub
#End Region

#Region "SUBMIT"
    Private Sub btn_submit_Click(sender As Object, e As EventArgs) Handles btn_submit.Click

        ' Taken once so every record added in this run carries the same timestamp. This 24-hour
        ' format sorts as text in time order.
        Dim redundant_timestamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss")


        'reset the output
        gv_output.DataSource = New DataTable
        ' The grid is emptied first, so if the run fails part way the grid shows nothing rather
        ' than stale results.
        gv_output.DataBind()

        'get a collection of all redundant library images
        Dim col_redundant_library_images As New redundant_library_image_collection
        col_redundant_library_images.get_all_index_items()

        'clear the output
        dt_output.Rows.Clear()

        'get a DT to work with (this is cleared each time, but mitigates the need for a datatable clone each pass)
        Dim dt_output_work As DataTable = dt_output.Clone

        'process each redundant library image
        For Each redundant_library_image In col_redundant_library_images

            'get the live products meta for the redundant image
            Dim col_redundant_product_images As New redundant_product_image_collection
            col_redundant_product_images.get_all_redundant_product_images_by_image_id(redundant_library_image.ID)

            'process each live product meta
            For Each redundant_product_image In col_redundant_product_images

                ' An ID of 0 is treated as no archived record, and only that case goes on to copy.
                Dim redundant_product As New redundant_product(redundant_product_image.product_id)

                'if the redundant product record does not exist, check and add the live product to the redundant product table
                If redundant_product.ID = 0 Then

                    Dim live_product As New product(redundant_product_image.product_id)

                    ' Products with no live record are skipped and produce no output row.
                    If live_product.ID <> 0 Then

                        Dim new_redundant_product As New redundant_product(live_product.ID, False)

                        ' Checked again by the live ID before adding, so an archived row already
                        ' found here is never overwritten.
                        If new_redundant_product.ID = 0 Then

                            'the live product does not appear to exist in the redundant table
                            'create a redundant product record
                            new_redundant_product.redundant_timestamp = redundant_timestamp
                            ' The status comes from the linked image record, not from the live
                            ' product.
                            new_redundant_product.redundant_status = redundant_product_image.redundant_status
                            new_redundant_product.ID = live_product.ID 'force the new redundant product ID to match the live product ID (counterpart to the redundant quick search tables and redundant_quick_search_filter table)
                            'products are mostly sepcific to a particular website, so pass the live product image values into the redundant product table as they are copied directly from the live product table
                            'assume live
                            new_redundant_product.live = 1
                            new_redundant_product.active = live_product.active
                            new_redundant_product.public_item = live_product.public_item
                            new_redundant_product.range_id = live_product.range_id
                            new_redundant_product.finish_id = live_product.finish_id
                            new_redundant_product.stock = live_product.stock
                            new_redundant_product.seasonal_finish = live_product.seasonal_finish
                            new_redundant_product.new_finish = live_product.new_finish
                            new_redundant_product.sample_door = live_product.sample_door
                            new_redundant_product.sample_door_image_filename = live_product.sample_door_image_filename

                            'ensure that any edits to the new object are reset for persistent record locking
                            new_redundant_product.lock_timestamp = String.Empty
                            new_redundant_product.lock_user_id = 0

                            'save (add)
                            new_redundant_product.Save()

                            'update the output table
                            Dim i_row As DataRow = dt_output_work.NewRow
                            i_row("redundant_product_image_record_id") = redundant_product_image.ID
                            ' Reports the live ID because the new archived record was given that
                            ' ID.
                            i_row("redundant_product_record_id_added") = live_product.ID
                            dt_output_work.Rows.Add(i_row)

                        End If

                    End If

                End If

            Next

        Next

        'update and bind the output table
        dt_output_work.DefaultView.Sort = "redundant_product_image_record_id ASC,redundant_product_record_id_added ASC"
        ' The sort applies only to the view. ToTable copies the rows in that order, so the stored
        ' and bound table keep it.
        dt_output_work = dt_output_work.DefaultView.ToTable
        ' Stored in ViewState so the result survives later postbacks.
        dt_output = dt_output_work
        dt_output_work = Nothing

        gv_output.DataSource = dt_output
        gv_output.DataBind()

        'update the page label
        lit_last_load_time.Text = String.Format(" {0}", Now.ToString)

    End Sub
#End Region

End Class
