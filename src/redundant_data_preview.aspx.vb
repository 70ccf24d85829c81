' Lists product image records that have a zero reference, or a reference whose loaded record
' reports ID 0. The refresh button walks each product image under every library image and copies
' its five reference ids. It then loads each referenced record to capture its ID and keeps the row
' only if any of those values is 0. The kept rows are sorted and stored in ViewState through
' dt_preview before binding to gv_preview.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data

Public Class redundant_data_preview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Backed by ViewState. When nothing is stored, the getter builds an empty fifteen-column table
    ''' but does not store it.
    ''' </summary>
    Public Property dt_preview() As DataTable
        Get

            If ViewState("dt_preview") Is Nothing Then
                Dim temp_table As New DataTable("dt_preview")
                With temp_table.Columns
                    .Add("rdnt_library_image_id", GetType(Integer))
                    .Add("rdnt_library_image_timestamp", GetType(DateTime))
                    .Add("rdnt_library_image_redundant_status", GetType(Integer))
                    .Add("rdnt_product_image_record_id", GetType(Integer))
                    .Add("rdnt_product_image_product_id", GetType(Integer))
                    .Add("rdnt_product_image_collection_id", GetType(Integer))
                    .Add("rdnt_product_image_range_id", GetType(Integer))
                    .Add("rdnt_product_image_finish_type_id", GetType(Integer))
                    .Add("rdnt_product_image_finish_id", GetType(Integer))
                    .Add("rdnt_collection_record", GetType(Integer))
                    .Add("rdnt_collection_product_family_link_record", GetType(Integer))
                    .Add("rdnt_range_record", GetType(Integer))
                    .Add("rdnt_finish_type_record", GetType(Integer))
                    .Add("rdnt_finish_record", GetType(Integer))
                    .Add("rdnt_product_record", GetType(Integer))

                End With
                Return temp_table
            Else
                Return CType(ViewState("dt_preview"), DataTable)
            End If

        End Get
        Set(value As DataTable)
            ViewState("dt_preview") = value
        End Set
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            lit_last_load_time.Text = String.Empty
        End If
    End Sub


    Private Sub btn_refresh_list_Click(sender As Object, e As EventArgs) Handles btn_refresh_list.Click
        ' Clears the grid from any earlier refresh.
        gv_preview.DataSource = New DataTable
        gv_preview.DataBind()

        Dim the_local_image_library_collection As New redundant_library_image_collection
        the_local_image_library_collection.get_all_index_items()
        dt_preview.Rows.Clear()
        ' Clone gives an empty table with the preview schema, and rows are built against it.
        Dim temp_table As DataTable = dt_preview.Clone
        For Each the_library_image As redundant_library_image In the_local_image_library_collection
            Dim the_product_image_collection As New redundant_product_image_collection
            the_product_image_collection.get_all_redundant_product_images_by_image_id(the_library_image.ID)
            For Each the_product_image As redundant_product_image In the_product_image_collection
                Dim the_newrow As DataRow = temp_table.NewRow
                the_newrow("rdnt_library_image_id") = the_library_image.ID
                ' CDate converts whatever redundant_timestamp holds to a DateTime. A value it
                ' cannot convert throws and ends the refresh.
                the_newrow("rdnt_library_image_timestamp") = CDate(the_library_image.redundant_timestamp)
                the_newrow("rdnt_library_image_redundant_status") = the_library_image.redundant_status
                the_newrow("rdnt_product_image_record_id") = the_product_image.ID
                the_newrow("rdnt_product_image_product_id") = the_product_image.product_id
                the_newrow("rdnt_product_image_collection_id") = the_product_image.collection_id
                the_newrow("rdnt_product_image_range_id") = the_product_image.range_id
                the_newrow("rdnt_product_image_finish_type_id") = the_product_image.finish_type_id
                the_newrow("rdnt_product_image_finish_id") = the_product_image.finish_id
                ' A zero reference is recorded as 0 for both the record and the link, with no
                ' lookup. Otherwise the record columns hold whatever ID the loaded object reports,
                ' and elsewhere in these pages an ID of 0 is read as not found.
                If the_product_image.collection_id <> 0 Then
                    Dim the_collection As New redundant_coll(the_product_image.collection_id, False)
                    the_newrow("rdnt_collection_record") = the_collection.ID
                    Dim the_product_collection_link_collection As New redundant_product_family_coll
                    ' The family link is looked up by collection id, and the ID of the loaded link
                    ' object is stored.
                    the_product_collection_link_collection.get_redundant_product_family_coll_by_collection_id(the_product_image.collection_id)
                    the_newrow("rdnt_collection_product_family_link_record") = the_product_collection_link_collection.ID
                Else
                    the_newrow("rdnt_collection_record") = 0
                    the_newrow("rdnt_collection_product_family_link_record") = 0
                End If
                ' Range, finish type, finish and product follow the same pattern: look up only
                ' when the reference is nonzero and store the loaded ID, otherwise store 0.
                If the_product_image.range_id <> 0 Then
                    Dim the_range As New redundant_range(the_product_image.range_id, False)
                    the_newrow("rdnt_range_record") = the_range.ID
                Else
                    the_newrow("rdnt_range_record") = 0
                End If

                If the_product_image.finish_type_id <> 0 Then
                    Dim the_finish_type As New redundant_finish_type(the_product_image.finish_type_id, False)
                    the_newrow("rdnt_finish_type_record") = the_finish_type.ID
                Else
                    the_newrow("rdnt_finish_type_record") = 0
                End If

                If the_product_image.finish_id <> 0 Then
                    Dim the_finish As New redundant_finish(the_product_image.finish_id, False)
                    the_newrow("rdnt_finish_record") = the_finish.ID
                Else
                    the_newrow("rdnt_finish_record") = 0
                End If

                If the_product_image.product_id <> 0 Then
                    Dim the_product As New redundant_product(the_product_image.product_id, False)
                    the_newrow("rdnt_product_record") = the_product.ID
                Else
                    the_newrow("rdnt_product_record") = 0
                End If

                ' A row is kept when any of the eleven reference or record values is 0; the
                ' library image columns are not checked. For example, an image with range_id 0
                ' also has rdnt_range_record 0 and is kept. An image whose five references all
                ' load with nonzero IDs is dropped.
                If the_newrow("rdnt_product_image_product_id") = 0 OrElse _
                    the_newrow("rdnt_product_image_collection_id") = 0 OrElse _
                the_newrow("rdnt_product_image_range_id") = 0 OrElse _
                the_newrow("rdnt_product_image_finish_type_id") = 0 OrElse _
                the_newrow("rdnt_product_image_finish_id") = 0 OrElse _
                the_newrow("rdnt_collection_record") = 0 OrElse _
                the_newrow("rdnt_collection_product_family_link_record") = 0 OrElse _
                the_newrow("rdnt_range_record") = 0 OrElse _
                the_newrow("rdnt_finish_type_record") = 0 OrElse _
                the_newrow("rdnt_finish_record") = 0 OrElse _
                the_newrow("rdnt_product_record") = 0 Then
                    ' Rows not added here are discarded, because NewRow alone does not put a row
                    ' in the table.
                    temp_table.Rows.Add(the_newrow)
                End If

            Next
        Next

        ' Groups the problem rows by collection, then by range, finish type and finish, so records
        ' with the same references sit together.
        temp_table.DefaultView.Sort = "rdnt_product_image_collection_id ASC, " + _
        "rdnt_product_image_range_id ASC, " + _
        "rdnt_product_image_finish_type_id ASC, " + _
        "rdnt_product_image_finish_id ASC"
        ' The sorted view is copied into a new table so the stored and bound data keep that order.
        temp_table = temp_table.DefaultView.ToTable
        dt_preview = temp_table
        temp_table = Nothing

        gv_preview.DataSource = dt_preview
        gv_preview.DataBind()
        ' Shows when the refresh finished.
        lit_last_load_time.Text = String.Format(" {0}", Now.ToString)

    End Sub
End Class
