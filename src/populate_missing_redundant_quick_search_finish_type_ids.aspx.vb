' Backfills a missing finish type on product image records and reports each change. When the
' button is pressed, each product image under every library image with finish_type_id 0 takes the
' finish_type_id of the finish its product points to. That record is then saved and gets a row in
' a log table. The log is sorted, kept in ViewState through dt_output and shown in gv_output.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data

Public Class populate_missing_redundant_quick_search_finish_type_ids
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Backed by ViewState. When nothing is stored, the getter returns a new empty four-column
    ''' table without storing it, so only the setter makes a table persist.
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
        ' Clears whatever the grid showed from the previous run.
        gv_output.DataSource = New DataTable
        gv_output.DataBind()

        Dim the_local_image_library_collection As New redundant_library_image_collection
        the_local_image_library_collection.get_all_index_items()
        dt_output.Rows.Clear()
        ' Clone copies only the column schema, giving an empty log with the expected columns.
        Dim temp_table As DataTable = dt_output.Clone
        For Each the_library_image As redundant_library_image In the_local_image_library_collection
            Dim the_product_image_collection As New redundant_product_image_collection
            the_product_image_collection.get_all_redundant_product_images_by_image_id(the_library_image.ID)
            For Each the_product_image As redundant_product_image In the_product_image_collection
                ' Only unset values are touched, so old_value is always 0 and a rerun skips
                ' records already filled with a nonzero value.
                If the_product_image.finish_type_id = 0 Then
                    Dim old_value As Integer = the_product_image.finish_type_id
                    Dim the_product As New redundant_product(the_product_image.product_id, False)
                    ' Both lookups must return a nonzero ID, or the image is left unchanged and
                    ' nothing is logged. If the finish's own finish_type_id is 0, the image is
                    ' still saved and logged as 0 to 0.
                    If the_product.ID <> 0 Then
                        Dim the_finish As New redundant_finish(the_product.finish_id, False)
                        If the_finish.ID <> 0 Then
                            the_product_image.finish_type_id = the_finish.finish_type_id
                            the_product_image.Save()
                            ' For example, image record 55 whose product's finish has type 7 logs
                            ' 55, finish_type_id, 0, 7.
                            Dim the_newrow As DataRow = temp_table.NewRow
                            the_newrow("product_image_record_id") = the_product_image.ID
                            the_newrow("column_updated") = "finish_type_id"
                            the_newrow("column_old_value") = old_value
                            the_newrow("column_new_value") = the_finish.finish_type_id
                            temp_table.Rows.Add(the_newrow)
                        End If
                    End If
                End If
            Next
        Next
        temp_table.DefaultView.Sort = "product_image_record_id ASC, column_updated ASC"
        ' ToTable turns the view's sort order into a new table, which is the one stored and bound.
        temp_table = temp_table.DefaultView.ToTable
        dt_output = temp_table
        temp_table = Nothing

        gv_output.DataSource = dt_output
        gv_output.DataBind()
        lit_last_load_time.Text = String.Format(" {0}", Now.ToString)
    End Sub
End Class
