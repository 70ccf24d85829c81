''' <summary>
''' Builds an HTML caption for the image whose numeric ID is typed into the text box, and shows it
''' in a label. The image's products are grouped by range and finish type, with their finish names
''' collected as comma lists. That table is sorted by name and walked once to write range spans,
''' finish types and finish names, joined with "with" and "and". The image's handle products are
''' then grouped by parent range name and appended with their codes. Invalid input, empty results
''' and exceptions all end as plain messages in the same label.
''' </summary>
Public Class captions : Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            Me.tb_image_name.Text = String.Empty
            Me.lbl_caption_result.Text = String.Empty

        End If

    End Sub

    ''' <summary>
    ''' Every path sets result and falls through to the single label assignment at the end.
    ''' error_flag stops the caption work when the ID check fails.
    ''' </summary>
    Private Sub btn_generate_caption_Click(sender As Object, e As EventArgs) Handles btn_generate_caption.Click

        '#############################################################################################################

        'initialise
        Dim result As String = String.Empty
        Dim error_flag As Boolean = False

        Try
            'validation
            If Me.tb_image_name.Text.Trim.Length = 0 Or Not IsNumeric(Me.tb_image_name.Text.Trim) Then

                result = "Invalid image ID"
                error_flag = True

            End If

            If Not error_flag Then

                ' This is reached only after the check above has rejected blank and non-numeric
                ' text, so CInt gets a numeric string.
                Dim image_id As Integer = CInt(Me.tb_image_name.Text.Trim)

                'get relevant products for image
                Dim products_in_image As New product_collection
                products_in_image.get_all_caption_products_in_use_by_given_image_id_admin(image_id)

                If products_in_image.Count = 0 Then

                    result = "No products found for this image"

                Else

                    'initialise datatable
                    Dim ranges_and_finish_types As New DataTable
                    ' The columns are untyped, so ids are stored as strings. The two csv columns
                    ' collect finish ids and names for one range and finish type pair.
                    ranges_and_finish_types.Columns.Add("range_id")
                    ranges_and_finish_types.Columns.Add("range_name")
                    ranges_and_finish_types.Columns.Add("finish_type_id")
                    ranges_and_finish_types.Columns.Add("finish_type_name")
                    ranges_and_finish_types.Columns.Add("finish_id_csv")
                    ranges_and_finish_types.Columns.Add("finish_name_csv")

                    'populate datatable using products in image
                    For Each prod As product In products_in_image
                        ' First pass: one row is made per distinct range_id and finish_type_id
                        ' pair, found by a filter built from the two ids, so a repeated pair adds
                        ' nothing.
                        Dim existing_rows() As DataRow = ranges_and_finish_types.Select("range_id = " & prod.range_id & " AND finish_type_id = " & prod.finish_type_id)
                        If existing_rows.Count = 0 Then
                            Dim new_row As DataRow = ranges_and_finish_types.NewRow
                            new_row("range_id") = prod.range_id
                            new_row("range_name") = prod.range_name
                            new_row("finish_type_id") = prod.finish_type_id
                            new_row("finish_type_name") = prod.finish_type_name
                            new_row("finish_id_csv") = ""
                            new_row("finish_name_csv") = ""
                            ranges_and_finish_types.Rows.Add(new_row)
                        End If
                    Next

                    'add finishes to datatable
                    For Each prod As product In products_in_image

                        ' Second pass: each product appends its finish id and name, each followed
                        ' by a comma, to its pair's row. A pair with finishes White and then Grey
                        ' ends up holding "White,Grey,".
                        For Each dr_info As DataRow In ranges_and_finish_types.Rows
                            If dr_info("range_id") = prod.range_id And dr_info("finish_type_id") = prod.finish_type_id Then
                                dr_info("finish_id_csv") &= prod.finish_id & ","
                                dr_info("finish_name_csv") &= prod.finish_name & ","
                            End If
                        Next

                    Next

                    'sort the datatable
                    Dim dv As New DataView(ranges_and_finish_types)
                    dv.Sort = "range_name ASC, finish_type_name ASC"
                    ranges_and_finish_types = dv.ToTable()
                    ' ToTable(True) keeps only rows that are distinct over all columns, in the
                    ' sorted order produced above.
                    ranges_and_finish_types = ranges_and_finish_types.DefaultView.ToTable(True)

                    'loop through the datatable to create the caption
                    Dim str_builder As New System.Text.StringBuilder
                    ' Zero in the last_ ids marks that no row has been written yet.
                    Dim last_range_id As Integer = 0
                    Dim last_finish_type_id As Integer = 0
                    Dim current_range_id As Integer = 0
                    Dim current_finish_type_id As Integer = 0
                    Dim finish_type_counter As Integer = 0
                    For Each dr_info As DataRow In ranges_and_finish_types.Rows

                        current_range_id = dr_info("range_id")
                        current_finish_type_id = dr_info("finish_type_id")

                        ' A new range, or the first row, starts a range span followed by " in ".
                        ' Before every range but the first, " with " joins it to the text so far,
                        ' and the finish type count restarts.
                        If last_range_id = 0 Or current_range_id <> last_range_id Then

                            If str_builder.ToString.Count <> 0 Then
                                str_builder.Append(" with ")
                            End If

                            str_builder.Append("<span class='range'>" & dr_info("range_name") & "</span> in ")

                            finish_type_counter = 0

                        End If

                        ' A new finish type adds its name, with " with " in front from the second
                        ' type on. Example: rows A/Gloss/"White,Grey," and A/Matt/"Black," give
                        ' "<span class='range'>A</span> in Gloss White and Grey with Matt Black".
                        If last_finish_type_id = 0 Or current_finish_type_id <> last_finish_type_id Or current_range_id <> last_range_id Then

                            finish_type_counter += 1
                            If finish_type_counter > 1 Then
                                str_builder.Append(" with ")
                            End If

                            ' A blank finish type name writes nothing, so only the finish names
                            ' follow " in ".
                            If dr_info("finish_type_name").ToString.Trim.Length <> 0 Then
                                str_builder.Append(dr_info("finish_type_name"))
                            End If

                        End If

                        ' Trailing commas are dropped, the last remaining comma becomes " and ",
                        ' and the other commas get a following space. "Oak,Ash,Walnut," becomes
                        ' "Oak, Ash and Walnut", and "Oak," becomes "Oak".
                        Dim finish_csv As String = dr_info("finish_name_csv").ToString.TrimEnd(",")
                        Dim last_comma_position As Integer = finish_csv.LastIndexOf(",")
                        If last_comma_position >= 0 Then
                            finish_csv = finish_csv.Substring(0, last_comma_position) & " and " & finish_csv.Substring(last_comma_position + 1)
                        End If

                        finish_csv = Replace(finish_csv, ",", ", ")

                        str_builder.Append(" " & finish_csv)

                        last_finish_type_id = current_finish_type_id
                        last_range_id = current_range_id

                    Next

                    'get collection codes
                    Dim pc_dt As New product_collection
                    ' The image's handle products are read through their parent_range_name and
                    ' parent_range_code columns and grouped below the same way as the finishes.
                    Dim dt As DataTable = pc_dt.get_all_handle_products_featured_in_image_by_image_id_dt(image_id)

                    Dim collections_in_image As New DataTable
                    collections_in_image.Columns.Add("parent_range_name")
                    collections_in_image.Columns.Add("parent_range_code_csv")
                    'populate datatable using products in image
                    For Each dr_info As DataRow In dt.Rows
                        ' Single quotes in the name are doubled so the filter's string literal
                        ' stays intact.
                        Dim existing_rows() As DataRow = collections_in_image.Select("parent_range_name = '" & dr_info("parent_range_name").ToString.Replace("'", "''") & "'")
                        If existing_rows.Count = 0 Then
                            Dim new_row As DataRow = collections_in_image.NewRow
                            new_row("parent_range_name") = dr_info("parent_range_name")
                            collections_in_image.Rows.Add(new_row)
                        End If
                    Next
                    For Each prod As DataRow In dt.Rows

                        For Each dr_info As DataRow In collections_in_image.Rows
                            If dr_info("parent_range_name") = prod("parent_range_name") Then
                                dr_info("parent_range_code_csv") &= prod("parent_range_code") & ","
                            End If
                        Next

                    Next

                    'sort
                    Dim dv_2 As New DataView(collections_in_image)
                    dv_2.Sort = "parent_range_name ASC"
                    collections_in_image = dv_2.ToTable()
                    ' After sorting by name and removing duplicates, each row holds a different
                    ' parent range name.
                    collections_in_image = collections_in_image.DefaultView.ToTable(True)

                    Dim str_builder_2 As New System.Text.StringBuilder
                    Dim last_collection_name As String = ""
                    Dim current_collection_name As String = ""
                    For Each dr_info As DataRow In collections_in_image.Rows
                        current_collection_name = dr_info("parent_range_name")
                        Dim code_csv As String = dr_info("parent_range_code_csv").ToString.TrimEnd(",").Replace(",", " / ")
                        If last_collection_name = "" Or (current_collection_name <> last_collection_name) Then
                            ' The builder is empty only before the first collection, so " with "
                            ' appears once, joining the collections to the finish text.
                            If str_builder_2.ToString.Count = 0 Then
                                str_builder_2.Append(" with ")
                            End If
                            Dim plural_letter As String = ""
                            ' More than one code makes the lowercased name plural. For example,
                            ' "Handle" with codes "H1,H2," writes "<span
                            ' class='range'>handles</span>  (H1 / H2) ".
                            If code_csv.Split("/").Count > 1 Then
                                plural_letter = "s"
                            End If
                            str_builder_2.Append(String.Format("<span class='range'>{0}{1}</span> ", LCase(dr_info("parent_range_name")), plural_letter))
                        End If
                        str_builder_2.Append(" (" & code_csv & ") ")
                        last_collection_name = current_collection_name
                    Next
                    ' If there are no handle products, the second part is empty and the caption is
                    ' the finish text alone.
                    result = str_builder.ToString & str_builder_2.ToString

                End If

            End If

        Catch ex As Exception

            ' Any exception replaces the result with its message, so no partly built caption is
            ' shown.
            result = "There was a problem. " & ex.Message.ToString

        End Try

        ' Label text is rendered as-is, so the spans in the caption act as markup.
        Me.lbl_caption_result.Text = result

    End Sub

End Class
