Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO

''' <summary>
''' Serves a brochure PDF chosen by the numeric document_item_id route value, or shows a not-found
''' message.
''' </summary>
Public Class download_document
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Each failed check sets this to False, and every later check is skipped.
        Dim file_downloaded As Boolean = True
        Dim document_item_id As Integer = 0
        Dim pdf_original_filename As String = String.Empty

        ' check that 2nd 3rd part of route is numeric - convert to Integer
        If IsNumeric(Me.Page.RouteData.Values("document_item_id")) Then
            ' it passed the numeric test - so convert it to ID 
            document_item_id = Me.Page.RouteData.Values("document_item_id")
        Else
            file_downloaded = False
        End If

        ' check if the 3rd or 5th part of route is NOT empty
        If file_downloaded = True Then

            ' A non-zero Length counts as True. The filename route value must be present, but the
            ' file is found by ID only.
            If Me.Page.RouteData.Values("pdf_original_filename").ToString.Trim.Length Then

                pdf_original_filename = Me.Page.RouteData.Values("pdf_original_filename")

                ' populate the documemnt item - if ID is 0 then don;t download
            Else
                file_downloaded = False
            End If

        End If

        ' check that the document is in the DB
        ' and that the file exists in uploads/documents/pdf
        If file_downloaded = True Then

            Dim document1 As New document(document_item_id, False)

            ' An ID of zero means no document record was loaded.
            If document1.ID Then

                Dim document_path As String = Server.MapPath(String.Format("~/uploads/documents/pdf/{0}.pdf", document_item_id))

                If File.Exists(document_path) Then

                    Dim download_temp_file As New Net.WebClient
                    ' The whole file is read into memory, so content-length matches the bytes
                    ' written.
                    Dim pdf_file As Byte() = download_temp_file.DownloadData(document_path)

                    If Not pdf_file Is Nothing Then

                        Response.Clear()
                        Response.ContentType = "application/pdf"
                        Response.AddHeader("content-length", pdf_file.Length.ToString)
                        Response.BinaryWrite(pdf_file)
                        Response.End()

                    End If

                Else
                    file_downloaded = False
                End If
            Else
                file_downloaded = False
            End If

        End If

        If file_downloaded = False Then
            ' The same not-found message covers a bad ID, an empty filename, a missing record or a
            ' missing file.
            ph_pdf_not_found.Visible = True
        End If

    End Sub

End Class
