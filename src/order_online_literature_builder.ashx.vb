' HTTP handler that returns an HTML fragment, sent as plain text, listing downloadable literature
' for one document type. It groups documents by product family and then by document category,
' writing a heading at each level and one PDF link per document. An empty result or a failure
' produces a short message instead.
Imports System
Imports System.Web

Public Class order_online_literature_builder
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        context.Response.ContentType = "text/plain"
        Try
            Dim doc_type As String = context.Request("doc_type")
            Dim output As New System.Text.StringBuilder
            Dim doc_type_defined As String = String.Empty
            If IsNumeric(doc_type) = True Then
                ' A doc_type that is not numeric or falls outside 1 to 5 leaves output empty, so
                ' the response body is blank.
                If CDbl(doc_type) >= 1 And CDbl(doc_type) <= 5 Then
                    Dim h_document_html As New System.Text.StringBuilder
                    Select Case doc_type
                        Case 1 : doc_type_defined = "Brochures"
                        Case 2 : doc_type_defined = "Price Guides"
                        Case 3 : doc_type_defined = "Forms"
                        Case 4 : doc_type_defined = "Technical Information"
                        Case 5 : doc_type_defined = "Miscellaneous"
                    End Select
                    Dim tally As Integer = 0
                    h_document_html.AppendLine("<h2 class=""block"">" & doc_type_defined & "</h2>")
                    Dim pfc As New product_family_collection
                    pfc.get_active_product_families()
                    For Each pf As product_family In pfc
                        Dim dc As New document_collection
                        ' Each returned document stands for one distinct category of this family
                        ' and type; families with none get no heading.
                        dc.get_active_unique_document_categories_by_pf_and_document_type(pf.ID, doc_type)
                        If dc.Count <> 0 Then
                            h_document_html.AppendLine("<h3 class=""block"">" & pf.name & "</h3>")
                            For Each d As document In dc
                                ' Documents with category 0 are listed under the family heading
                                ' without a category heading.
                                If d.document_category > 0 Then
                                    h_document_html.AppendLine("<h4 class=""block"">" & d.document_category_name & "</h4>")
                                End If
                                Dim dc_ As New document_collection
                                dc_.get_active_documents_by_pf_type_category(d.product_family_id, d.document_type, d.document_category)
                                For Each d_ As document In dc_
                                    ' Left drops the last four characters of the original
                                    ' filename, so guide.pdf becomes guide before URL-encoding.
                                    Dim doc_view_string As String = String.Format("<p><img src=""/images/PDF_32.png"" alt=""PDF icon"" /> <a href = ""https://www.literature-downloads.example/Literature/Download/{0}/{1}"" target=""_blank"">{2}</a></p>", d_.ID, context.Server.UrlEncode(Left(d_.pdf_original_filename, d_.pdf_original_filename.Length - 4)), d_.title)
                                    h_document_html.AppendLine(doc_view_string)
                                    tally += 1
                                Next
                            Next
                        End If
                    Next
                    ' tally counts links across all families; if it stays 0, only the not-found
                    ' message is sent.
                    If tally <> 0 Then
                        output.Append(h_document_html.ToString)
                    Else
                        output.AppendLine("<p>No literature found.</p>")
                    End If
                End If
            End If
            context.Response.Write(output.ToString())
        Catch ex As Exception
            ' Because output is written only once it is fully built, a failure midway sends just
            ' this message rather than partial HTML.
            context.Response.Write("Content cannot be displayed.")
        End Try

    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
