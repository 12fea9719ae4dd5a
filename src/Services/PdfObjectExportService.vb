' Renders user-placed text, images and shapes onto a copy of an existing PDF and writes the result
' to a destination path. ExportDocument validates the paths, filters each object list, opens the
' source in modify mode, and for every page draws objects in a fixed stacking order: below-text
' images, text, the remaining images, then shapes. Each Draw helper converts the object's 0–1 page
' ratios into points through Clamp01 and opens its own XGraphics on the page, so every later call
' paints over earlier ones. Images are first re-encoded by BuildRenderedImage into temporary PNG
' files, which ExportDocument deletes together with its temporary output PDF whether or not the
' export succeeds.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports DraviTec.Models
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Services
''' <summary>
''' Stateless helper: all state lives in locals and in the tempImages list passed down from
''' ExportDocument.
''' </summary>
Public NotInheritable Class PdfObjectExportService
    ''' <summary>
    ''' Private constructor, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub ExportDocument(sourcePath As String, destinationPath As String, textObjects As IEnumerable(Of PdfTextObject), imageObjects As IEnumerable(Of PdfImageObject), Optional shapeObjects As IEnumerable(Of PdfShapeObject) = Nothing)
        If String.IsNullOrWhiteSpace(sourcePath) Then
            Throw New ArgumentException("Đường dẫn PDF nguồn không hợp lệ.", NameOf(sourcePath))
        End If

        If String.IsNullOrWhiteSpace(destinationPath) Then
            Throw New ArgumentException("Đường dẫn PDF đích không hợp lệ.", NameOf(destinationPath))
        End If

        If Not File.Exists(sourcePath) Then
            Throw New FileNotFoundException("Không tìm thấy PDF nguồn.", sourcePath)
        End If

        ' Text is exported when it is new and non-empty, or when it is original PDF text the user
        ' changed; an original item edited to empty still passes, so its old text is whited out
        ' and nothing is drawn over it.
        Dim exportedTexts = If(textObjects, Enumerable.Empty(Of PdfTextObject)()).
            Where(Function(item) item IsNot Nothing AndAlso ((Not item.IsOriginalPdfText AndAlso Not String.IsNullOrEmpty(item.Text)) OrElse (item.IsOriginalPdfText AndAlso item.IsModified))).
            ToList()
        ' Images whose file path is blank or no longer exists are silently dropped rather than
        ' failing the export.
        Dim exportedImages = If(imageObjects, Enumerable.Empty(Of PdfImageObject)()).
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.ImagePath) AndAlso File.Exists(item.ImagePath)).
            ToList()
        Dim exportedShapes = If(shapeObjects, Enumerable.Empty(Of PdfShapeObject)()).
            Where(Function(item) item IsNot Nothing).
            ToList()

        ' A bare file name yields an empty directory, so the working directory is used for the
        ' temporary file instead.
        Dim destinationDirectory = Path.GetDirectoryName(destinationPath)
        If String.IsNullOrWhiteSpace(destinationDirectory) Then
            destinationDirectory = Directory.GetCurrentDirectory()
        End If
        Directory.CreateDirectory(destinationDirectory)

        ' The temporary PDF sits beside the destination under a unique hidden-style name, so the
        ' destination is overwritten only after a complete save succeeds.
        Dim tempOutputPath = Path.Combine(destinationDirectory, "." & Path.GetFileName(destinationPath) & "." & Guid.NewGuid().ToString("N") & ".tmp.pdf")
        Dim tempImages As New List(Of String)()

        Try
            Using pdfDoc = PdfReader.Open(sourcePath, PdfDocumentOpenMode.Modify)
                ' PDFsharp writes soft masks and alpha only into PDF 1.4 or later.
                If pdfDoc.Version < 14 Then pdfDoc.Version = 14
                ' Within a page, draw order sets the stacking: each Draw call appends content
                ' after everything drawn before it.
                For pageIndex = 0 To pdfDoc.PageCount - 1
                    Dim page = pdfDoc.Pages(pageIndex)

                    ' Layer matching is case-insensitive; any layer value other than "BelowText",
                    ' including null, puts the image above the text.
                    For Each imageItem In exportedImages.Where(Function(item) item.PageIndex = pageIndex AndAlso String.Equals(item.Layer, "BelowText", StringComparison.OrdinalIgnoreCase))
                        DrawImageObject(page, imageItem, tempImages)
                    Next

                    For Each textItem In exportedTexts.Where(Function(item) item.PageIndex = pageIndex)
                        DrawTextObject(page, textItem)
                    Next

                    For Each imageItem In exportedImages.Where(Function(item) item.PageIndex = pageIndex AndAlso Not String.Equals(item.Layer, "BelowText", StringComparison.OrdinalIgnoreCase))
                        DrawImageObject(page, imageItem, tempImages)
                    Next

                    For Each shapeItem In exportedShapes.Where(Function(item) item.PageIndex = pageIndex)
                        DrawShapeObject(page, shapeItem)
                    Next
                Next

                pdfDoc.Save(tempOutputPath)
            End Using

            ' Overwrite is allowed, so an existing destination file is replaced.
            File.Copy(tempOutputPath, destinationPath, True)
        Finally
            ' Cleanup errors are swallowed so that they cannot mask an exception from the export
            ' itself.
            Try
                If File.Exists(tempOutputPath) Then
                    File.Delete(tempOutputPath)
                End If
            Catch
            End Try

            For Each tempImage In tempImages
                Try
                    If File.Exists(tempImage) Then
                        File.Delete(tempImage)
                    End If
                Catch
                End Try
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Draws one text object: it optionally whites out the original text area, applies rotation,
    ''' then draws by role (watermark or stamp centred in the box, OCR text on a single vertically
    ''' centred line, anything else line by line) and finally adds a stamp border.
    ''' </summary>
    Private Shared Sub DrawTextObject(page As PdfPage, item As PdfTextObject)
        Dim fontStyle As XFontStyleEx = XFontStyleEx.Regular
        If item.Bold Then fontStyle = fontStyle Or XFontStyleEx.Bold
        If item.Italic Then fontStyle = fontStyle Or XFontStyleEx.Italic
        If item.Underline Then fontStyle = fontStyle Or XFontStyleEx.Underline
        If item.Strikeout Then fontStyle = fontStyle Or XFontStyleEx.Strikeout

        ' Unicode encoding lets non-Latin characters render; the size is floored at 1 point so
        ' zero or negative font sizes still build a valid font.
        Dim font As New XFont(item.FontName, Math.Max(1, item.FontSize), fontStyle, New XPdfFontOptions(PdfFontEncoding.Unicode))
        Dim isOcrRecognizedText = String.Equals(item.Role, "OcrText", StringComparison.OrdinalIgnoreCase)
        ' Recognised OCR text always prints black, whatever colour the item carries.
        Dim effectiveTextColor = If(isOcrRecognizedText, System.Drawing.Color.Black, item.ForeColor)
        Dim brush As XBrush = New XSolidBrush(XColor.FromArgb(effectiveTextColor.A, effectiveTextColor.R, effectiveTextColor.G, effectiveTextColor.B))

        ' Ratios are clamped to 0–1, so positions can never leave the page; for example an XRatio
        ' of 0.25 on a 600-point-wide page gives x = 150.
        Dim x = Clamp01(item.XRatio) * page.Width.Point
        Dim y = Clamp01(item.YRatio) * page.Height.Point
        ' Without a width ratio the box runs to 6 points short of the right edge, at least 10
        ' points wide; on a 595-point page with x = 100 that is 489.
        Dim width As Double = If(item.WidthRatio > 0, Math.Max(10, Clamp01(item.WidthRatio) * page.Width.Point), Math.Max(10, page.Width.Point - x - 6))
        ' Without a height ratio the box is 1.8 font sizes tall with a 20-point minimum; a
        ' 12-point font gives 21.6.
        Dim height As Double = If(item.HeightRatio > 0, Math.Max(10, Clamp01(item.HeightRatio) * page.Height.Point), Math.Max(20, item.FontSize * 1.8))
        Dim isWatermark = String.Equals(item.Role, "Watermark", StringComparison.OrdinalIgnoreCase)

        Using gfx = XGraphics.FromPdfPage(page)
            ' Edited original text is hidden by painting white over its old position before the
            ' new text is drawn on top.
            If item.IsOriginalPdfText AndAlso item.IsModified Then
                Dim eraseItems As New List(Of XRect)()
                ' Several erase rectangles, in page ratios, take priority over the single source
                ' box.
                If item.SourceEraseRects IsNot Nothing AndAlso item.SourceEraseRects.Count > 0 Then
                    For Each rect In item.SourceEraseRects
                        Dim sourceX As Double = Clamp01(rect.X) * page.Width.Point
                        Dim sourceY As Double = Clamp01(rect.Y) * page.Height.Point
                        Dim sourceWidth As Double = Math.Max(0.2, Clamp01(rect.Width) * page.Width.Point)
                        Dim sourceHeight As Double = Math.Max(0.2, Clamp01(rect.Height) * page.Height.Point)
                        eraseItems.Add(New XRect(sourceX, sourceY, sourceWidth, sourceHeight))
                    Next
                Else
                    ' Without recorded source bounds, the current text box stands in as the area
                    ' to erase.
                    Dim sourceX As Double = If(item.HasSourceBounds, Clamp01(item.SourceXRatio) * page.Width.Point, x)
                    Dim sourceY As Double = If(item.HasSourceBounds, Clamp01(item.SourceYRatio) * page.Height.Point, y)
                    Dim sourceWidth As Double = If(item.HasSourceBounds AndAlso item.SourceWidthRatio > 0, Math.Max(1, Clamp01(item.SourceWidthRatio) * page.Width.Point), width)
                    Dim sourceHeight As Double = If(item.HasSourceBounds AndAlso item.SourceHeightRatio > 0, Math.Max(1, Clamp01(item.SourceHeightRatio) * page.Height.Point), height)
                    eraseItems.Add(New XRect(sourceX, sourceY, sourceWidth, sourceHeight))
                End If

                ' Each erase box grows by the inset on every side, 0.55 points for OCR text and
                ' 0.35 otherwise, then is clipped to the page; a box at x = 100 with width 50
                ' becomes x = 99.65 with width 50.7.
                Dim eraseInsets = If(isOcrRecognizedText, 0.55, 0.35)
                For Each eraseRect In eraseItems
                    Dim eraseX = Math.Max(0, eraseRect.X - eraseInsets)
                    Dim eraseY = Math.Max(0, eraseRect.Y - eraseInsets)
                    Dim eraseWidth = Math.Min(page.Width.Point - eraseX, eraseRect.Width + eraseInsets * 2)
                    Dim eraseHeight = Math.Min(page.Height.Point - eraseY, eraseRect.Height + eraseInsets * 2)
                    If eraseWidth > 0 AndAlso eraseHeight > 0 Then
                        gfx.DrawRectangle(XBrushes.White, eraseX, eraseY, eraseWidth, eraseHeight)
                    End If
                Next
            End If

            Dim graphicsState As XGraphicsState = Nothing
            ' Rotations within 0.01 degrees of zero are treated as none, and no graphics state is
            ' saved.
            If Math.Abs(item.Rotation) > 0.01 Then
                graphicsState = gfx.Save()
                Dim centerX = x + width / 2
                ' Watermarks rotate about the centre of their full box; other text rotates about
                ' the centre of its first line, using the same 1.8-font-size height as the default
                ' box height.
                Dim centerY = If(isWatermark, y + height / 2, y + Math.Max(20, item.FontSize * 1.8) / 2)
                gfx.TranslateTransform(centerX, centerY)
                gfx.RotateTransform(item.Rotation)
                gfx.TranslateTransform(-centerX, -centerY)
            End If

            ' Empty text ends here, after any erasing, restoring the graphics state before
            ' leaving.
            If String.IsNullOrEmpty(item.Text) Then
                If graphicsState IsNot Nothing Then
                    gfx.Restore(graphicsState)
                End If
                Return
            End If

            ' Watermark and stamp text is centred both ways inside the box; line breaks are not
            ' split here.
            If isWatermark OrElse String.Equals(item.Role, "Stamp", StringComparison.OrdinalIgnoreCase) Then
                Dim format As New XStringFormat() With {
                    .Alignment = XStringAlignment.Center,
                    .LineAlignment = XLineAlignment.Center
                }
                gfx.DrawString(item.Text, font, brush, New XRect(x, y, width, height), format)
            Else
                If isOcrRecognizedText Then
                    Dim format As New XStringFormat() With {
                        .LineAlignment = XLineAlignment.Center
                    }

                    ' Alignment is trimmed and case-insensitive; unknown or missing values fall
                    ' back to left alignment.
                    Select Case (If(item.Alignment, String.Empty)).Trim().ToLowerInvariant()
                        Case "center"
                            format.Alignment = XStringAlignment.Center
                        Case "right"
                            format.Alignment = XStringAlignment.Far
                        Case Else
                            format.Alignment = XStringAlignment.Near
                    End Select

                    gfx.DrawString(item.Text, font, brush, New XRect(x, y, width, height), format)
                Else
                    ' Plain text goes through DrawMultilineText, which starts at the box top and
                    ' ignores the box height.
                    DrawMultilineText(gfx, item.Text, font, brush, x, y, width, item.Alignment)
                End If
            End If

            ' The stamp border below is drawn after this restore, so it uses the page's unrotated
            ' coordinates.
            If graphicsState IsNot Nothing Then
                gfx.Restore(graphicsState)
            End If

            If String.Equals(item.Role, "Stamp", StringComparison.OrdinalIgnoreCase) Then
                ' Border width is floored at 0.5 points so a zero width still produces a visible
                ' line.
                Dim borderPen As New XPen(XColor.FromArgb(item.BorderColor.A, item.BorderColor.R, item.BorderColor.G, item.BorderColor.B), Math.Max(0.5, item.BorderWidth))
                ApplyPdfDashStyle(borderPen, item.BorderStyle)
                DrawRoundedRectanglePdf(gfx, borderPen, x, y, width, height, Math.Max(0, item.BorderRadius))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Draws one image scaled into its box; the re-encoded PNG path is recorded in tempImages so
    ''' ExportDocument can delete it afterwards.
    ''' </summary>
    Private Shared Sub DrawImageObject(page As PdfPage, item As PdfImageObject, tempImages As List(Of String))
        Dim renderedPath = BuildRenderedImage(item.ImagePath, item.Rotation, item.Opacity)
        tempImages.Add(renderedPath)

        Dim x = Clamp01(item.XRatio) * page.Width.Point
        Dim y = Clamp01(item.YRatio) * page.Height.Point
        ' Width and height have a 1-point minimum, so zero ratios still draw a tiny image rather
        ' than failing.
        Dim width = Math.Max(1, Clamp01(item.WidthRatio) * page.Width.Point)
        Dim height = Math.Max(1, Clamp01(item.HeightRatio) * page.Height.Point)

        Using gfx = XGraphics.FromPdfPage(page)
            Using image = XImage.FromFile(renderedPath)
                gfx.DrawImage(image, x, y, width, height)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Produces a rotated, alpha-adjusted PNG copy of the image in the system temp folder and
    ''' returns its path; the caller owns and deletes that file.
    ''' </summary>
    Private Shared Function BuildRenderedImage(sourcePath As String, rotation As Integer, opacity As Double) As String
        ' Normalises any angle into 0–359; -90 becomes ((-90 Mod 360) + 360) Mod 360 = 270, while
        ' angles that are not multiples of 90 leave the bitmap unrotated.
        Dim rotationNormalized = ((rotation Mod 360) + 360) Mod 360
        ' Opacity is clamped to 0–1; for example 1.5 becomes 1 and -0.2 becomes 0.
        Dim alpha = CSng(Math.Max(0, Math.Min(1, opacity)))

        Using loaded = System.Drawing.Image.FromFile(sourcePath)
            ' Copying into a new Bitmap lets the image be rotated in memory without altering the
            ' loaded source.
            Using bitmap As New Bitmap(loaded)
                Select Case rotationNormalized
                    Case 90
                        bitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
                    Case 180
                        bitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
                    Case 270
                        bitmap.RotateFlip(RotateFlipType.Rotate270FlipNone)
                End Select

                ' Drawing onto a 32-bit ARGB bitmap cleared to transparent keeps an alpha channel,
                ' so the PNG carries the opacity into the PDF as a soft mask.
                Dim withAlpha As New Bitmap(bitmap.Width, bitmap.Height, PixelFormat.Format32bppArgb)
                Using g = Graphics.FromImage(withAlpha)
                    g.Clear(Color.Transparent)
                    Dim matrix As New ColorMatrix()
                    ' Matrix33 scales each pixel's alpha, so an opacity of 0.5 halves every
                    ' pixel's existing alpha.
                    matrix.Matrix33 = alpha
                    Using attrs As New ImageAttributes()
                        attrs.SetColorMatrix(matrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
                        g.DrawImage(bitmap, New Rectangle(0, 0, withAlpha.Width, withAlpha.Height), 0, 0, bitmap.Width, bitmap.Height, GraphicsUnit.Pixel, attrs)
                    End Using
                End Using

                ' A GUID name keeps concurrent exports and repeated images from overwriting one
                ' another's temp files.
                Dim output = Path.Combine(Path.GetTempPath(), "DraviTec_img_" & Guid.NewGuid().ToString("N") & ".png")
                withAlpha.Save(output, ImageFormat.Png)
                withAlpha.Dispose()
                Return output
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Maps a dash-style name case-insensitively onto the pen; null and unrecognised names give a
    ''' solid line.
    ''' </summary>
    Private Shared Sub ApplyPdfDashStyle(pen As XPen, styleName As String)
        If pen Is Nothing Then
            Return
        End If

        Select Case (If(styleName, "Solid")).ToLowerInvariant()
            Case "dash"
                pen.DashStyle = XDashStyle.Dash
            Case "dot"
                pen.DashStyle = XDashStyle.Dot
            Case "dashdot"
                pen.DashStyle = XDashStyle.DashDot
            Case Else
                pen.DashStyle = XDashStyle.Solid
        End Select
    End Sub

    ''' <summary>
    ''' Outlines a rounded rectangle from four straight edges and four quarter arcs, used for stamp
    ''' borders.
    ''' </summary>
    Private Shared Sub DrawRoundedRectanglePdf(gfx As XGraphics, pen As XPen, x As Double, y As Double, width As Double, height As Double, radius As Double)
        ' Radius is limited to half the shorter side; a 40 by 20 box asking for 15 gets 10, and
        ' anything under 0.5 falls back to a square-cornered rectangle.
        radius = Math.Max(0, Math.Min(radius, Math.Min(width, height) / 2))
        If radius < 0.5 Then
            gfx.DrawRectangle(pen, x, y, width, height)
            Return
        End If

        Dim diameter As Double = radius * 2

        ' Going clockwise from the top edge, each arc's bounding square sits in its corner, and in
        ' y-down page space angles 270, 0, 90 and 180 start the top-right, bottom-right,
        ' bottom-left and top-left corners.
        gfx.DrawLine(pen, x + radius, y, x + width - radius, y)
        gfx.DrawArc(pen, x + width - diameter, y, diameter, diameter, 270, 90)
        gfx.DrawLine(pen, x + width, y + radius, x + width, y + height - radius)
        gfx.DrawArc(pen, x + width - diameter, y + height - diameter, diameter, diameter, 0, 90)
        gfx.DrawLine(pen, x + width - radius, y + height, x + radius, y + height)
        gfx.DrawArc(pen, x, y + height - diameter, diameter, diameter, 90, 90)
        gfx.DrawLine(pen, x, y + height - radius, x, y + radius)
        gfx.DrawArc(pen, x, y, diameter, diameter, 180, 90)
    End Sub

    ''' <summary>
    ''' Draws one shape inside a saved graphics state, rotated about the centre of its bounding box,
    ''' choosing the geometry by case-insensitive shape type.
    ''' </summary>
    Private Shared Sub DrawShapeObject(page As PdfPage, item As PdfShapeObject)
        Dim x1 = Clamp01(item.X1Ratio) * page.Width.Point
        Dim y1 = Clamp01(item.Y1Ratio) * page.Height.Point
        Dim x2 = Clamp01(item.X2Ratio) * page.Width.Point
        Dim y2 = Clamp01(item.Y2Ratio) * page.Height.Point
        ' A drawing never sets X1..Y2: its box, and so its centre of rotation, comes from its
        ' points, as on screen.
        If String.Equals(item.ShapeType, "Drawing", StringComparison.OrdinalIgnoreCase) AndAlso item.Points.Count > 0 Then
            x1 = item.Points.Min(Function(pt) Clamp01(pt.X)) * page.Width.Point
            y1 = item.Points.Min(Function(pt) Clamp01(pt.Y)) * page.Height.Point
            x2 = item.Points.Max(Function(pt) Clamp01(pt.X)) * page.Width.Point
            y2 = item.Points.Max(Function(pt) Clamp01(pt.Y)) * page.Height.Point
        End If

        ' Stroke width is floored at 0.5 points; the same pen outlines every shape type.
        Dim strokePen As New XPen(XColor.FromArgb(item.StrokeColor.A, item.StrokeColor.R, item.StrokeColor.G, item.StrokeColor.B), Math.Max(0.5, item.StrokeWidth))
        ApplyPdfDashStyle(strokePen, item.StrokeStyle)

        Using gfx = XGraphics.FromPdfPage(page)
            ' The state is always saved here and restored after the Select, so this shape's
            ' rotation never carries into later drawing on the page.
            Dim graphicsState = gfx.Save()
            If Math.Abs(item.Rotation) > 0.01 Then
                Dim centerX = (x1 + x2) / 2
                Dim centerY = (y1 + y2) / 2
                gfx.TranslateTransform(centerX, centerY)
                gfx.RotateTransform(item.Rotation)
                gfx.TranslateTransform(-centerX, -centerY)
            End If

            Select Case (If(item.ShapeType, String.Empty)).ToLowerInvariant()
                Case "rectangle"
                    ' Min and Abs normalise the corners, so a rectangle dragged from bottom-right
                    ' to top-left still gets a positive width and height.
                    Dim rectangle = New XRect(Math.Min(x1, x2), Math.Min(y1, y2), Math.Abs(x2 - x1), Math.Abs(y2 - y1))
                    If item.CornerRadius > 0 Then
                        ' DrawRoundedRectangle takes corner ellipse sizes, so the radius, capped
                        ' at half the shorter side, is doubled.
                        Dim ellipseSize = Math.Max(0, Math.Min(item.CornerRadius, Math.Min(rectangle.Width, rectangle.Height) / 2)) * 2
                        ' A fill with zero alpha means no fill, and only the outline is drawn.
                        If item.FillColor.A > 0 Then
                            Dim fill As New XSolidBrush(XColor.FromArgb(item.FillColor.A, item.FillColor.R, item.FillColor.G, item.FillColor.B))
                            gfx.DrawRoundedRectangle(strokePen, fill, rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height, ellipseSize, ellipseSize)
                        Else
                            gfx.DrawRoundedRectangle(strokePen, rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height, ellipseSize, ellipseSize)
                        End If
                    Else
                        If item.FillColor.A > 0 Then
                            Dim fill As New XSolidBrush(XColor.FromArgb(item.FillColor.A, item.FillColor.R, item.FillColor.G, item.FillColor.B))
                            gfx.DrawRectangle(strokePen, fill, rectangle)
                        Else
                            gfx.DrawRectangle(strokePen, rectangle)
                        End If
                    End If
                Case "ellipse", "oval"
                    Dim rect = New XRect(Math.Min(x1, x2), Math.Min(y1, y2), Math.Abs(x2 - x1), Math.Abs(y2 - y1))
                    If item.FillColor.A > 0 Then
                        Dim fill As New XSolidBrush(XColor.FromArgb(item.FillColor.A, item.FillColor.R, item.FillColor.G, item.FillColor.B))
                        gfx.DrawEllipse(strokePen, fill, rect)
                    Else
                        gfx.DrawEllipse(strokePen, rect)
                    End If
                Case "arrow"
                    gfx.DrawLine(strokePen, x1, y1, x2, y2)

                    ' The arrowhead barbs sit about 148 degrees (0.82 π) either side of the line
                    ' direction, so they fold back from the tip at (x2, y2).
                    Dim angle = Math.Atan2(y2 - y1, x2 - x1)
                    ' Barb length grows with stroke width and never drops below 8 points; a
                    ' 2-point stroke gives 10.
                    Dim head = Math.Max(8, item.StrokeWidth * 5)
                    Dim leftX = x2 + Math.Cos(angle + Math.PI * 0.82) * head
                    Dim leftY = y2 + Math.Sin(angle + Math.PI * 0.82) * head
                    Dim rightX = x2 + Math.Cos(angle - Math.PI * 0.82) * head
                    Dim rightY = y2 + Math.Sin(angle - Math.PI * 0.82) * head
                    gfx.DrawLine(strokePen, x2, y2, leftX, leftY)
                    gfx.DrawLine(strokePen, x2, y2, rightX, rightY)
                Case "drawing"
                    ' A drawing is a polyline through consecutive points; fewer than two points
                    ' draw nothing, and its bounding box only sets the rotation centre.
                    If item.Points.Count > 1 Then
                        For pointIndex = 1 To item.Points.Count - 1
                            Dim pointA = item.Points(pointIndex - 1)
                            Dim pointB = item.Points(pointIndex)
                            Dim ax = Clamp01(pointA.X) * page.Width.Point
                            Dim ay = Clamp01(pointA.Y) * page.Height.Point
                            Dim bx = Clamp01(pointB.X) * page.Width.Point
                            Dim by = Clamp01(pointB.Y) * page.Height.Point
                            gfx.DrawLine(strokePen, ax, ay, bx, by)
                        Next
                    End If
                ' Unknown or missing shape types, including plain lines, draw a single straight
                ' segment between the two endpoints.
                Case Else
                    gfx.DrawLine(strokePen, x1, y1, x2, y2)
            End Select

            gfx.Restore(graphicsState)
        End Using
    End Sub

    ''' <summary>
    ''' Draws text one source line at a time downward from y, using the same horizontal alignment on
    ''' every line; lines are not wrapped to the width.
    ''' </summary>
    Private Shared Sub DrawMultilineText(gfx As XGraphics, text As String, font As XFont, brush As XBrush, x As Double, y As Double, availableWidth As Double, alignment As String)
        ' Windows line breaks and lone carriage returns are turned into line feeds first, so every
        ' break style splits the same way.
        Dim lines = text.Replace(Environment.NewLine, vbLf).Replace(vbCr, vbLf).Split({ControlChars.Lf})
        ' Line spacing is the larger of 1.28 times the font size and the font's own height; a
        ' 10-point font advances at least 12.8 points per line.
        Dim lineHeight As Double = Math.Max(font.Size * 1.28, font.GetHeight())
        Dim currentY = y

        For Each line In lines
            Dim format As New XStringFormat() With {.LineAlignment = XLineAlignment.Near}
            Select Case (If(alignment, String.Empty)).Trim().ToLowerInvariant()
                Case "center"
                    format.Alignment = XStringAlignment.Center
                Case "right"
                    format.Alignment = XStringAlignment.Far
                Case Else
                    format.Alignment = XStringAlignment.Near
            End Select

            ' Each line's box is 1.2 times the line spacing tall, yet the next line starts only
            ' one line spacing lower.
            gfx.DrawString(line, font, brush, New XRect(x, currentY, availableWidth, lineHeight * 1.2), format)
            currentY += lineHeight
        Next
    End Sub

    ''' <summary>
    ''' Keeps a page ratio within 0–1, so 1.2 becomes 1 and -0.1 becomes 0.
    ''' </summary>
    Private Shared Function Clamp01(value As Double) As Double
        Return Math.Max(0, Math.Min(1, value))
    End Function
End Class
End Namespace
