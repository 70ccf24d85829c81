' Backfills a missing range on product image records and logs each change. On button press, each
' product image under every library image whose range_id is 0 is given the range of its product,
' then saved. This happens only when both the product and that range load with nonzero IDs.
' Changes are collected in a sorted table kept in ViewState through dt_output and bound to
' gv_output.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data

Public Class populate_missing_redundant_quick_search_range_ids
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Backed by ViewState. An empty four-column table is returned, but not stored, until the
    ''' setter assigns one.
    ''' </summary>
    Public Property dt_output() As DataTable
        Get

            If ViewState("dt_output") Is Nothing Then
                Dim temp_table As New DataTable("dt_output")
                With temp_table.Columns
                    .Add("product_image_record_id", GetType(Integer))
                    .Add("column_updated", GetType(String))
                    .Add("column_old_value", GetType(Integer))
                    .Add("column_new_value", GetType(Integer))
                End With
                Return temp_table
            Else
                Return CType(ViewState("dt_output"), DataTable)
            End If

        End Get
        Set(value As DataTable)
            ViewState("dt_output") = value
        End Set
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            lit_last_load_time.Text = String.Empty
        End If
    End Sub


    Private Sub btn_submit_Click(sender As Object, e As EventArgs) Handles btn_submit.Click
        Dim right_now As DateTime = Now
        Dim right_now_string As String
        right_now_string = right_now.ToString("yyyy-MM-dd HH:mm:ss")
        gv_output.DataSource = New DataTable
        gv_output.DataBind()

        Dim the_local_image_library_collection As New redundant_library_image_collection
        the_local_image_library_collection.get_all_index_items()
        dt_output.Rows.Clear()
        ' An empty copy of the schema collects the log rows.
        Dim temp_table As DataTable = dt_output.Clone
        For Each the_library_image As redundant_library_image In the_local_image_library_collection
            Dim the_product_image_collection As New redundant_product_image_collection
            the_product_image_collection.get_all_redundant_product_images_by_image_id(the_library_image.ID)
            For Each the_product_image As redundant_product_image In the_product_image_collection
                ' Records that already hold a range are skipped, so old_value is always 0 and
                ' reruns only touch records still unset.
                If the_product_image.range_id = 0 Then
                    Dim old_value As Integer = the_product_image.range_id
                    Dim the_product As New redundant_product(the_product_image.product_id, False)
                    If the_product.ID <> 0 Then
                        Dim the_range As New redundant_range(the_product.range_id, False)
                        If the_range.ID <> 0 Then
                            ' The loaded range's ID is written after passing the nonzero check
                            ' above, so a logged new value is never 0. For example, record 55
                            ' whose product has range 9 logs 55, range_id, 0, 9.
                            the_product_image.range_id = the_range.ID
                            the_product_image.Save()
                            Dim the_newrow As DataRow = temp_table.NewRow
                            the_newrow("product_image_record_id") = the_product_image.ID
                            the_newrow("column_updated") = "range_id"
                            the_newrow("column_old_value") = old_value
                            the_newrow("column_new_value") = the_range.ID
                            temp_table.Rows.Add(the_newrow)
                        End If
                    End If
                End If
            Next
        Next
        temp_table.DefaultView.Sort = "product_image_record_id ASC, column_updated ASC"
        ' The sorted view is copied into a new table before being stored and bound.
        temp_table = temp_table.DefaultView.ToTable
        dt_output = temp_table
        temp_table = Nothing

        gv_output.DataSource = dt_output
        gv_output.DataBind()
        ' The leading space separates the finish time from whatever precedes the literal.
        lit_last_load_time.Text = String.Format(" {0}", Now.ToString)
    End Sub
End Class
