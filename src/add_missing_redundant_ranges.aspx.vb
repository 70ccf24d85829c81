Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing

''' <summary>
''' For each archived product found through an archived library image, this copies its live range
''' into the archived range table when no archived range exists, and lists the ranges added.
''' </summary>
Public Class add_missing_redundant_ranges
    Inherits System.Web.UI.Page

#Region "DATA"
    ''' <summary>
    ''' Until first assigned, each read builds a new empty table that is not kept. Only the setter
    ''' stores it in ViewState.
    ''' </summary>
    Public Property dt_output As DataTable
        Get
            If ViewState("dt_output") Is Nothing Then
                Dim dt_temp As New DataTable("dt_output")
                With dt_temp.Columns
                    .Add("range_id", GetType(Integer))
                    .Add("range_name", GetType(String))
                    .Add("range_code", GetType(String))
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

        ' Taken once so every range added in this run shares the same timestamp.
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

        'processs each redundant library image
        For Each redundant_library_image In col_redundant_library_images

            'get the linked redundant product images
            Dim col_redundant_product_images As New redundant_product_image_collection
            col_redundant_product_images.get_all_redundant_product_images_by_image_id(redundant_library_image.ID)

            'process each linked redundant product image
            For Each redundant_product_image In col_redundant_product_images

                'get the product
                Dim redundant_product As New redundant_product(redundant_product_image.product_id)

                'we only want the range here
                If redundant_product.ID <> 0 Then

                    'get the redundant range
                    Dim redundant_range As New redundant_range(redundant_product.range_id)

                    'if the range record does not exist, check and add the live range to the redundant range table
                    If redundant_range.ID = 0 Then

                        'get the live range
                        Dim live_range As New range(redundant_product.range_id)

                        'if the live range exists, copy it to the redundant table
                        If live_range.ID <> 0 Then

                            'create a new redundant range instance to populate
                            Dim new_redundant_range As New redundant_range

                            'set the new redundant range attributes
                            new_redundant_range.redundant_timestamp = redundant_timestamp
                            ' The status comes from the product image that led to this range, not
                            ' from the live range.
                            new_redundant_range.redundant_status = redundant_product_image.redundant_status

                            'force the new redundant range ID to match the live range ID (counterpart to the redundant quick search tables and redundant_quick_search_filter table)
                            new_redundant_range.ID = live_range.ID
                            new_redundant_range.active = live_range.active
                            new_redundant_range.public_item = live_range.public_item

                            'assume live
                            new_redundant_range.live = 1

                            new_redundant_range.range_name = live_range.range_name
                            new_redundant_range.range_code = live_range.range_code
                            ' The collection ID is copied as it stands on the live range. The
                            ' collection pages read it from here.
                            new_redundant_range.collection_id = live_range.collection_id
                            new_redundant_range.range_description = live_range.range_description
                            new_redundant_range.SEO_phrase = live_range.SEO_phrase
                            new_redundant_range.page_title = live_range.page_title
                            new_redundant_range.page_description = live_range.page_description
                            new_redundant_range.bespoke_painted = live_range.bespoke_painted
                            new_redundant_range.tailored_fit = live_range.tailored_fit
                            new_redundant_range.simply_sydavia = live_range.simply_sydavia

                            'ensure that any edits to the new object are reset for persistent record locking
                            new_redundant_range.lock_timestamp = String.Empty
                            new_redundant_range.lock_user_id = 0

                            'save (add)
                            new_redundant_range.Save()

                            'update the output table
                            Dim i_row As DataRow = dt_output_work.NewRow
                            ' The values are read back from the object after Save, so the row
                            ' shows what it held once saved.
                            i_row("range_id") = new_redundant_range.ID
                            i_row("range_name") = new_redundant_range.range_name
                            i_row("range_code") = new_redundant_range.range_code
                            dt_output_work.Rows.Add(i_row)

                        End If

                    End If

                End If

            Next

        Next

        'update and bind the output table
        dt_output_work.DefaultView.Sort = "range_name ASC,range_code ASC"
        ' Ordered by name then code. ToTable keeps that order in the stored copy.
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
