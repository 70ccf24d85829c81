''' <summary>
''' Copies each indexed product image's collection, range, finish type and finish from its product
''' and saves the image, then shows the old and new values in a grid. The button handler collects
''' rows in a schema-only copy of dt_output, sorts them by the old values, and assigns the sorted
''' table back through the property, which keeps it in ViewState across postbacks.
''' </summary>
Public Class refresh_product_image_shortcuts
    Inherits System.Web.UI.Page

    Public Property dt_output As DataTable
        Get
            ' When nothing is stored yet, this returns a new empty table with the ten report
            ' columns. Only the setter puts a table into ViewState.
            If ViewState("dt_output") Is Nothing Then
                Dim dt As New DataTable("dt_output")
                With dt.Columns
                    .Add("product_image_record_id", GetType(Integer))
                    .Add("image_id", GetType(Integer))
                    .Add("old_collection", GetType(Integer))
                    .Add("new_collection", GetType(Integer))
                    .Add("old_range", GetType(Integer))
                    .Add("new_range", GetType(Integer))
                    .Add("old_finish_type", GetType(Integer))
                    .Add("new_finish_type", GetType(Integer))
                    .Add("old_finish", GetType(Integer))
                    .Add("new_finish", GetType(Integer))
                End With
                Return dt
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

        dt_output.Rows.Clear()
        ' Clone copies the column schema but no rows.
        Dim dt_current As DataTable = dt_output.Clone()

        Dim piw As New product_image_collection
        piw.get_all_index_items()

        For Each pi As product_image In piw
            Dim product As New product(pi.product_id, False)

            ' The image's values are recorded as old before the assignments below overwrite them
            ' with the product's values.
            Dim dr_current As DataRow = dt_current.NewRow()
            dr_current("product_image_record_id") = pi.ID
            dr_current("image_id") = pi.image_id
            dr_current("old_collection") = pi.collection_id
            dr_current("new_collection") = product.collection_id
            dr_current("old_range") = pi.range_id
            dr_current("new_range") = product.range_id
            dr_current("old_finish_type") = pi.finish_type_id
            dr_current("new_finish_type") = product.finish_type_id
            dr_current("old_finish") = pi.finish_id
            dr_current("new_finish") = product.finish_id
            dt_current.Rows.Add(dr_current)

            pi.product_id = product.ID
            pi.collection_id = product.collection_id
            pi.range_id = product.range_id
            pi.finish_type_id = product.finish_type_id
            pi.finish_id = product.finish_id
            ' Each image is saved inside the loop, so a failure partway through leaves the earlier
            ' images already updated.
            pi.Save()
        Next

        ' old_finish has no direction given, so it also sorts ascending. ToTable then makes a copy
        ' whose rows are in that order.
        dt_current.DefaultView.Sort = "old_collection ASC,old_range ASC,old_finish_type ASC,old_finish"
        dt_current = dt_current.DefaultView.ToTable()
        dt_output = dt_current
        dt_current = Nothing

        gv_output.DataSource = dt_output
        gv_output.DataBind()

        lit_last_load_time.Text = String.Format("Refresh complete at {0}", Now.ToString)
    End Sub

End Class
