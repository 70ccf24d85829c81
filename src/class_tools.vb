Option Explicit On

Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public Class class_tools
    ''' <summary>
    ''' Moves the named columns to the front of dt_source in the given order and returns the same
    ''' table. Other columns keep their relative order after them. Names not found are skipped and
    ''' the rest close up: with "b" missing, {"a","b","c"} puts a at 0 and c at 1.
    ''' </summary>
    Function set_columns_order(ByVal dt_source As DataTable, ByVal column_names As String()) As DataTable
        ' Check that each column_name specified actually exists in the datasource
        ' If it doesn’t then remove colname from array_list

        Dim al_column_names As List(Of String) = column_names.ToList
        ' The loop runs over the original array, so removing from the list copy does not change
        ' the sequence being enumerated.
        For Each col_name As String In column_names
            If Not dt_source.Columns.Contains(col_name) Then
                al_column_names.Remove(col_name)
            End If
        Next

        ' Now reorganise the given columns
        For Each col_name As String In al_column_names
            ' IndexOf returns the first position, so a name given twice ends up at its first
            ' position.
            dt_source.Columns(col_name).SetOrdinal(al_column_names.IndexOf(col_name))
        Next
        Return dt_source
    End Function

    ''' <summary>
    ''' Wraps text in &lt;p&gt; tags and turns each blank line (two Environment.NewLine in a row)
    ''' into a paragraph break. Single line breaks stay inside the paragraph. Example: "a" &amp; NL
    ''' &amp; NL &amp; "b" gives "&lt;p&gt;a&lt;/p&gt;&lt;p&gt;b&lt;/p&gt;". Blank input gives
    ''' "&lt;p&gt;&lt;/p&gt;", and Nothing throws on Trim.
    ''' </summary>
    Function format_as_paragraphs(ByVal target_text As String) As String
        Dim lcl_text As String = String.Empty
        ' Trimming first stops leading or trailing blank lines from producing empty paragraphs at
        ' either end. Only the exact Environment.NewLine pair is matched, so text with other line
        ' endings stays one paragraph.
        lcl_text = "<p>" & target_text.Trim & "</p>"
        lcl_text = lcl_text.Replace(Environment.NewLine & Environment.NewLine, "</p><p>")

        If Not Right(lcl_text, 4) = "</p>" Then
            lcl_text += "</p>"
        End If

        Return lcl_text
    End Function

    ''' <summary>
    ''' Works like format_as_paragraphs, but every &lt;p&gt; carries class_name. Blank input returns
    ''' an empty string rather than an empty paragraph.
    ''' </summary>
    Function format_as_paragraphs_with_class(ByVal target_text As String, class_name As String) As String
        Dim lcl_text As String = String.Empty

        ' VB treats a nonzero Length as True, so only non-blank text is wrapped.
        If target_text.Trim.Length Then

            lcl_text = String.Format("<p class=""" & class_name & """>") & target_text.Trim & "</p>"
            lcl_text = lcl_text.Replace(Environment.NewLine & Environment.NewLine, "</p><p class=""" & class_name & """>")

            If Not Right(lcl_text, 4) = "</p>" Then
                lcl_text += "</p>"
            End If

        End If

        Return lcl_text
    End Function

    ''' <summary>
    ''' True only when target_item matches a whole comma-separated entry. Padding both sides with
    ''' commas stops "2" matching inside "12,3". Entries are not trimmed, so "1, 2" does not contain
    ''' "2". Both arguments must be non-Nothing, because And evaluates both Trim calls.
    ''' </summary>
    Function found_in_csv(ByVal source_csv As String, ByVal target_item As String) As Boolean
        Dim item_found As Boolean = False

        If source_csv.Trim.Length <> 0 And target_item.Trim.Length <> 0 Then
            If InStr("," & source_csv & ",", "," & target_item & ",") Then
                item_found = True
            End If
        End If

        Return item_found
    End Function

    ''' <summary>
    ''' Writes a resized copy only when the source exists and the destination does not, so an
    ''' existing output file is never replaced. Modes 2 and 3 need NewImageSize above 0. The default
    ''' of 0 yields a zero dimension, and the Bitmap constructor then throws.
    ''' </summary>
    Sub resize_and_place_image(ByVal resize_mode As Integer, ByVal source_image_file_path As String, ByVal destination_image_file_path As String, Optional ByVal NewImageSize As Integer = 0)
        ' NewImageSize is the maximum dimension of the image.  Aspect ratio is maintained
        ' resize_mode represents the resizing mode:
        ' 1  Absolute Width and Height    - Keeps the original width and height
        ' 2  Largest of Width or Height   - Any changes to width or height will be scaled to fit NewImageSize
        ' 3  Width                        - All images will be resized with defined NewImageSize as width

        If System.IO.File.Exists(source_image_file_path) And Not System.IO.File.Exists(destination_image_file_path) Then

            ' FromFile keeps the source file locked until FullsizeImage is disposed.
            Dim FullsizeImage As Image = Image.FromFile(New FileInfo(source_image_file_path).FullName)
            Dim ResizedImage As Bitmap = Nothing
            Dim g As Graphics = Nothing
            Try

            Dim ImageWidth As Integer
            Dim Imageheight As Integer
            Dim fImageHeight As Single
            Dim fImagewidth As Single

            ' Correct JPG rotations based on Exif properties
            If FullsizeImage.PropertyIdList.Contains(&H112) Then
                Select Case CInt(FullsizeImage.GetPropertyItem(&H112).Value(0))
                    Case 1
                        ' landscape, do nothing
                    Case 8
                        ' rotated 90 right
                        ' de-rotate:
                        FullsizeImage.RotateFlip(RotateFlipType.Rotate270FlipNone)
                    Case 3
                        ' bottoms up
                        FullsizeImage.RotateFlip(RotateFlipType.Rotate180FlipNone)
                    Case 6
                        ' rotated 90 left
                        ' de-rotate:
                        FullsizeImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
                End Select
            End If

            fImageHeight = FullsizeImage.Height
            fImagewidth = FullsizeImage.Width

            ImageWidth = CInt(fImagewidth)
            Imageheight = CInt(fImageHeight)

            Select Case resize_mode
                Case 1
                    ' Keep the original width and height
                    ImageWidth = CInt(fImagewidth)
                    Imageheight = CInt(fImageHeight)
                ' The shorter side is the one capped at NewImageSize. With NewImageSize 500, a
                ' portrait 1000x2000 becomes 500x1000 and a landscape 3000x2000 becomes 750x500.
                ' Images whose shorter side already fits are not enlarged.
                Case 2
                    ' CONTAIN
                    ' Any changes to width or height will be scaled to fit NewImageSize
                    If fImagewidth < fImageHeight Then
                        If Not fImagewidth <= NewImageSize Then
                            ImageWidth = NewImageSize
                            Imageheight = CInt(fImageHeight / fImagewidth * NewImageSize)
                        End If
                    Else
                        If fImageHeight > NewImageSize Then
                            Imageheight = NewImageSize
                            ImageWidth = CInt(fImagewidth / fImageHeight * NewImageSize)
                        End If
                    End If
                ' Example: 2000x1000 with NewImageSize 500 becomes 500x250. CInt rounds halves to
                ' even. Images no wider than NewImageSize keep their size.
                Case 3
                    ' Width
                    ' All images will be resized with defined NewImageSize as width
                    If Not fImagewidth <= NewImageSize Then
                        ImageWidth = NewImageSize
                        Imageheight = CInt(fImageHeight / fImagewidth * NewImageSize)
                    Else
                        ImageWidth = CInt(fImagewidth)
                        Imageheight = CInt(fImageHeight)
                    End If
            End Select

            'Image to draw the full size image onto
            ResizedImage = New Bitmap(ImageWidth, Imageheight)

            'Graphics object is a drawing surface associated with the Bitmap
            g = Graphics.FromImage(ResizedImage)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.DrawImage(FullsizeImage, 0, 0, ImageWidth, Imageheight)
            ' A new Bitmap carries no Exif data, so the saved copy has no Orientation tag for
            ' viewers to apply a second time. Save without a format falls back to the PNG encoder,
            ' whatever the destination extension.
            ResizedImage.Save(destination_image_file_path)

            Finally
            FullsizeImage.Dispose()
            If ResizedImage IsNot Nothing Then ResizedImage.Dispose()
            If g IsNot Nothing Then g.Dispose()
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Resizes every gif, jpg, jpeg, bmp and png file in SourceFolder and writes it into
    ''' DestinationFolder. Mode numbers differ from resize_and_place_image: 1 here caps the width
    ''' (mode 3 there), and 2 matches mode 2 there. The output path is joined with no separator, so
    ''' DestinationFolder must end with one. With an empty prefix and the same folder, the save
    ''' targets the still-open source file and fails.
    ''' </summary>
    Public Sub ResizeImagesInFolder(ByVal resize_type As Integer, ByVal SourceFolder As String, ByVal DestinationFolder As String, ByVal NewImageSize As Integer, Optional ByVal resized_filename_prefix As String = "")
        ' NewImageSize is the maximum dimension of the image.  Aspect ratio is maintained
        ' resize_type represents the resizing mode:
        ' 1 => the width is limited to NewImageSize
        ' 2 => the larger of width or height is limited to NewImageSize

        If Not Directory.Exists(SourceFolder) Then
            Throw New Exception("SourceFolder does not exist")
        End If
        If Not Directory.Exists(DestinationFolder) Then
            Directory.CreateDirectory(DestinationFolder)
        End If
        Dim di As DirectoryInfo = New DirectoryInfo(SourceFolder)
        ' Search for image filetypes - option = case insensitive
        Dim fiArray As ArrayList = New ArrayList
        fiArray.AddRange(di.GetFiles("*.gif"))
        fiArray.AddRange(di.GetFiles("*.jpg"))
        fiArray.AddRange(di.GetFiles("*.jpeg"))
        fiArray.AddRange(di.GetFiles("*.bmp"))
        fiArray.AddRange(di.GetFiles("*.png"))
        Dim Fi As FileInfo
        For Each Fi In fiArray
            Dim FullsizeImage As Image = Image.FromFile(Fi.FullName)
            Dim ResizedImage As Bitmap = Nothing
            Dim g As Graphics = Nothing
            Try

            ' Correct JPG rotations based on Exif properties
            If FullsizeImage.PropertyIdList.Contains(&H112) Then
                Select Case CInt(FullsizeImage.GetPropertyItem(&H112).Value(0))
                    Case 1
                        ' landscape, do nothing
                    Case 8
                        ' rotated 90 right
                        ' de-rotate:
                        FullsizeImage.RotateFlip(RotateFlipType.Rotate270FlipNone)
                    Case 3
                        ' bottoms up
                        FullsizeImage.RotateFlip(RotateFlipType.Rotate180FlipNone)
                    Case 6
                        ' rotated 90 left
                        ' de-rotate:
                        FullsizeImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
                End Select
            End If

            'get the image current width and height
            Dim oldheight As Single = FullsizeImage.Height
            Dim oldwidth As Single = FullsizeImage.Width

            Dim newwidth As Integer
            Dim newheight As Integer

            ' Keep the original size unless the resize mode changes it
            newwidth = CInt(oldwidth)
            newheight = CInt(oldheight)

            Select Case resize_type
                Case 1
                    ' CONTAIN
                    ' into variable width, define height. Width is maxNewImageSize if original is > maxNewImageSize
                    If oldwidth > NewImageSize Then
                        newwidth = NewImageSize
                        newheight = CInt(oldheight / oldwidth * NewImageSize)
                    Else
                        newwidth = CInt(oldwidth)
                        newheight = CInt(oldheight)
                    End If
                ' As in resize_and_place_image mode 2, the shorter side is capped at NewImageSize,
                ' and smaller images are not enlarged.
                Case 2
                    ' CONTAIN
                    ' Any changes to width or height will be scaled to fit NewImageSize
                    If oldwidth < oldheight Then
                        If Not oldwidth <= NewImageSize Then
                            newwidth = NewImageSize
                            newheight = CInt(oldheight / oldwidth * NewImageSize)
                        End If
                    Else
                        If oldheight > NewImageSize Then
                            newheight = NewImageSize
                            newwidth = CInt(oldwidth / oldheight * NewImageSize)
                        End If
                    End If
            End Select
            'Image to draw the full size image onto
            ResizedImage = New Bitmap(newwidth, newheight)
            'Graphics object is a drawing surface associated with the Bitmap
            g = Graphics.FromImage(ResizedImage)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.CompositingQuality = CompositingQuality.HighQuality
            g.SmoothingMode = SmoothingMode.HighQuality
            g.DrawImage(FullsizeImage, 0, 0, newwidth, newheight)
            ResizedImage.Save(DestinationFolder & resized_filename_prefix & Fi.Name)

            Finally
            FullsizeImage.Dispose()
            If ResizedImage IsNot Nothing Then ResizedImage.Dispose()
            If g IsNot Nothing Then g.Dispose()
            End Try
        Next Fi
    End Sub

End Class
