Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing

''' <summary>
''' Fills a collection_id of 0 on archived product images from the archived range of their archived
''' product, and lists each change.
''' </summary>
Public Class populate_missing_redundant_quick_search_collection_ids
    Inherits System.Web.UI.Page

#Region "DATA"
    ''' <summary>
    ''' Until first assigned, each read returns a new empty table that is not kept. Only the setter
    ''' stores it in ViewState.
    ''' </summary>
    Public Property dt_output As DataTable
        Get
            If ViewState("dt_output") Is Nothing Then
                Dim dt_temp As New DataTable("dt_output")
                With dt_temp.Columns
                    .Add("product_image_record_id", GetType(Integer))
                    .Add("column_updated", GetType(String))
                    .Add("column_old_value", GetType(Integer))
                    .Add("column_new_value", GetType(Integer))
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
        If Not IsPostBack Then

            lit_last_load_time.Text = String.Empty

        End If

    End Sub
#End Region

#Region "SUBMIT"
    Private Sub btn_submit_Click(sender As Object, e As EventArgs) Handles btn_submit.Click

        Dim redundant_timestamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss")


        'reset the output
        gv_output.DataSource = New DataTable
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

            'get all linked redundant product images
            Dim col_redundant_product_images As New redundant_product_image_collection
            col_redundant_product_images.get_all_redundant_product_images_by_image_id(redundant_library_image.ID)

            'process each linked redundant product_image
            For Each redundant_product_image In col_redundant_product_images

                ' Only zero values are touched, so column_old_value is always 0 in the output.
                If redundant_product_image.collection_id = 0 Then

                    'store the old value
                    Dim old_value As Integer = redundant_product_image.collection_id

                    'get the redundant product
                    Dim redundant_product As New redundant_product(redundant_product_image.product_id)

                    ' The image is left unchanged and unreported when its product or that
                    ' product's range has an ID of 0.
                    If redundant_product.ID <> 0 Then

                        'get the redundant range
                        Dim redundant_range As New redundant_range(redundant_product.range_id)

                        If redundant_range.ID <> 0 Then

                            'the collection id is 0 and the product and range exist
                            'update the redundant product image collection_id to keep the quick search data complete

                            'assign the collection id
                            redundant_product_image.collection_id = redundant_range.collection_id

                            'save (update)
                            redundant_product_image.Save()

                            'update the output table
                            Dim i_row As DataRow = dt_output_work.NewRow
                            i_row("product_image_record_id") = redundant_product_image.ID
                            i_row("column_updated") = "collection_id"
                            i_row("column_old_value") = old_value
                            ' If the range's own collection_id is 0, the image is still saved and
                            ' reported with old and new values both 0.
                            i_row("column_new_value") = redundant_range.collection_id
                            dt_output_work.Rows.Add(i_row)

                        End If

                    End If

                End If
            Next

        Next

        'update and bind the output table
        dt_output_work.DefaultView.Sort = "product_image_record_id ASC, column_updated ASC"
        ' Sorts a copy of the rows, so the table stored in ViewState and bound to the grid keeps
        ' this order.
        dt_output_work = dt_output_work.DefaultView.ToTable
        dt_output = dt_output_work
        dt_output_work = Nothing

        gv_output.DataSource = dt_output
        gv_output.DataBind()

        'update the page label
        lit_last_load_time.Text = String.Format(" {0}", Now.ToString)

    End Sub
#End Region

End Class
