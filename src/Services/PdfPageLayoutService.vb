' Rearranges and annotates PDF files with PdfSharp. ExtractPages, SplitEveryPage and ReplacePages
' import pages from a source opened in Import mode into fresh documents, while every annotating
' method hands a callback to UpdateDocument, which opens the file in Modify mode, runs it, then
' saves to a sibling ".layout.tmp" file and copies that over the original. Page selections go
' through NormalizeIndices (deduplicated, ascending), and each index is checked by
' ValidatePageIndex before use, so a bad index throws ArgumentOutOfRangeException. ReplacePages
' writes its result back over the source through ReplaceFile, using the same temp-file route.
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Annotations
Imports PdfSharp.Pdf.IO

Namespace Services
    Public NotInheritable Class PdfPageLayoutService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Pages come out in ascending index order whatever order the caller gave, and duplicates
        ''' are dropped: {4, 1, 4} yields source pages 1 then 4. Indices are validated inside the
        ''' loop, so an out-of-range one throws before Save and no output file is written.
        ''' </summary>
        Public Shared Sub ExtractPages(path As String, pageIndices As IEnumerable(Of Integer), outputPath As String)
            Dim sortedIndices = NormalizeIndices(pageIndices)
            If sortedIndices.Count = 0 Then Throw New InvalidOperationException("Chưa chọn trang.")

            Using source = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                Using target = New PdfDocument()
                    For Each pageIndex In sortedIndices
                        ValidatePageIndex(source, pageIndex)
                        target.AddPage(source.Pages(pageIndex))
                    Next
                    target.Save(outputPath)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Writes one file per page, numbered from 1 and zero-padded to three digits, e.g.
        ''' "Report_Trang_007.pdf" for index 6; a blank baseName becomes "PDF". A page number above
        ''' 999 simply prints four digits. The folder is created even when the source has no pages.
        ''' </summary>
        Public Shared Sub SplitEveryPage(path As String, outputFolder As String, baseName As String)
            Directory.CreateDirectory(outputFolder)

            Using source = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                For pageIndex = 0 To source.PageCount - 1
                    Using target = New PdfDocument()
                        target.AddPage(source.Pages(pageIndex))
                        Dim fileName = String.Concat(If(String.IsNullOrWhiteSpace(baseName), "PDF", baseName), "_Trang_", (pageIndex + 1).ToString("000"), ".pdf")
                        target.Save(System.IO.Path.Combine(outputFolder, fileName))
                    End Using
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Swaps a contiguous run of source pages for every page of the replacement file and
        ''' overwrites the source path. Example: 10 source pages, indices {3, 4, 5}, a 2-page
        ''' replacement gives 0, 1, 2, R0, R1, 6, 7, 8, 9, which is 9 pages.
        ''' </summary>
        Public Shared Sub ReplacePages(path As String, pageIndices As IEnumerable(Of Integer), replacementPdf As String)
            Dim sortedIndices = NormalizeIndices(pageIndices)
            If sortedIndices.Count = 0 Then Throw New InvalidOperationException("Chưa chọn trang cần thay.")
            ' Contiguity is what lets the method check only the first and last index and treat
            ' everything between them as removed.
            EnsureContiguous(sortedIndices)

            Using source = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                Using replacement = PdfReader.Open(replacementPdf, PdfDocumentOpenMode.Import)
                    If replacement.PageCount = 0 Then Throw New InvalidOperationException("PDF thay thế không có trang.")

                    Dim startIndex = sortedIndices(0)
                    Dim endIndex = sortedIndices(sortedIndices.Count - 1)
                    ValidatePageIndex(source, startIndex)
                    ValidatePageIndex(source, endIndex)

                    Using target = New PdfDocument()
                        For pageIndex = 0 To source.PageCount - 1
                            ' The replacement pages are inserted when the loop reaches startIndex,
                            ' before the exclusion test below, so they occupy the removed range's
                            ' position.
                            If pageIndex = startIndex Then
                                For replacementIndex = 0 To replacement.PageCount - 1
                                    target.AddPage(replacement.Pages(replacementIndex))
                                Next
                            End If
                            ' Pages from startIndex through endIndex inclusive are skipped; every
                            ' other source page keeps its relative order.
                            If pageIndex < startIndex OrElse pageIndex > endIndex Then
                                target.AddPage(source.Pages(pageIndex))
                            End If
                        Next
                        ReplaceFile(path, target)
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' All measurements are clamped first: font at least 6 pt, line thickness 0.25 to 10, line
        ''' width 10 to 100 percent of the text width, and both edge offsets 0 to 50 mm. Blank
        ''' header or footer text is skipped, but the separator lines are still drawn when their
        ''' flags are set.
        ''' </summary>
        Public Shared Sub AddHeaderFooter(path As String, pageIndices As IEnumerable(Of Integer), headerText As String, footerText As String, fontSize As Double, headerAlignment As String, footerAlignment As String, headerTopMm As Double, footerBottomMm As Double, drawHeaderLine As Boolean, drawFooterLine As Boolean, lineThickness As Double, lineStyle As String, lineWidthPercent As Double)
            Dim sortedIndices = NormalizeIndices(pageIndices)
            If sortedIndices.Count = 0 Then Throw New InvalidOperationException("Chưa chọn trang.")

            Dim safeFontSize = Math.Max(6R, fontSize)
            Dim safeLineThickness = Math.Max(0.25R, Math.Min(10R, lineThickness))
            Dim safeLineWidthPercent = Math.Max(10R, Math.Min(100R, lineWidthPercent))
            Dim safeHeaderTopMm = Math.Max(0R, Math.Min(50R, headerTopMm))
            Dim safeFooterBottomMm = Math.Max(0R, Math.Min(50R, footerBottomMm))
            UpdateDocument(path, Sub(document)
                                     Dim font = New XFont("Arial", safeFontSize, XFontStyleEx.Regular, New XPdfFontOptions(PdfFontEncoding.Unicode))
                                     For Each pageIndex In sortedIndices
                                         ValidatePageIndex(document, pageIndex)
                                         Dim page = document.Pages(pageIndex)
                                         Using graphics = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append)
                                             ' Text boxes span the page width minus 10 mm on each
                                             ' side and are 10 mm tall; the alignment string only
                                             ' moves text horizontally within that box.
                                             Dim sideMargin = XUnit.FromMillimeter(10.0).Point
                                             Dim textHeightMm = 10.0
                                             Dim textHeight = XUnit.FromMillimeter(textHeightMm).Point
                                             Dim headerTop = XUnit.FromMillimeter(safeHeaderTopMm).Point
                                             ' This is the top of the footer box, measured up from
                                             ' the page bottom by the offset plus the box height.
                                             ' On an 842 pt tall page with a 10 mm offset: 842 -
                                             ' 20 mm (about 56.7 pt) puts the box top near 785.3
                                             ' pt.
                                             Dim footerBottom = page.Height.Point - XUnit.FromMillimeter(safeFooterBottomMm + textHeightMm).Point

                                             If Not String.IsNullOrWhiteSpace(headerText) Then
                                                 graphics.DrawString(headerText, font, XBrushes.Black, New XRect(sideMargin, headerTop, page.Width.Point - sideMargin * 2, textHeight), GetTextFormat(headerAlignment))
                                             End If
                                             If Not String.IsNullOrWhiteSpace(footerText) Then
                                                 graphics.DrawString(footerText, font, XBrushes.Black, New XRect(sideMargin, footerBottom, page.Width.Point - sideMargin * 2, textHeight), GetTextFormat(footerAlignment))
                                             End If

                                             Dim pen = BuildLinePen(safeLineThickness, lineStyle)
                                             ' The line is centred on the page. Example: a 595 pt
                                             ' wide page leaves about 538.3 pt between margins; at
                                             ' 50 percent the line is about 269.2 pt long and
                                             ' starts near x = 162.9.
                                             Dim lineWidth = (page.Width.Point - sideMargin * 2) * (safeLineWidthPercent / 100R)
                                             Dim lineX1 = (page.Width.Point - lineWidth) / 2R
                                             Dim lineX2 = lineX1 + lineWidth
                                             If drawHeaderLine Then
                                                 ' The header line sits 1.5 mm below the header box,
                                                 ' while the footer line below sits 2 mm above the
                                                 ' footer box.
                                                 Dim lineY = headerTop + textHeight + XUnit.FromMillimeter(1.5).Point
                                                 graphics.DrawLine(pen, lineX1, lineY, lineX2, lineY)
                                             End If
                                             If drawFooterLine Then
                                                 Dim lineY = footerBottom - XUnit.FromMillimeter(2.0).Point
                                                 graphics.DrawLine(pen, lineX1, lineY, lineX2, lineY)
                                             End If
                                         End Using
                                     Next
                                 End Sub)
        End Sub

        ''' <summary>
        ''' Matching trims and ignores case; Nothing, empty or unrecognised values fall back to
        ''' centred. Every result is top-aligned vertically.
        ''' </summary>
        Private Shared Function GetTextFormat(alignment As String) As XStringFormat
            Select Case If(alignment, String.Empty).Trim().ToLowerInvariant()
                Case "left"
                    Return XStringFormats.TopLeft
                Case "right"
                    Return XStringFormats.TopRight
                Case Else
                    Return XStringFormats.TopCenter
            End Select
        End Function

        ''' <summary>
        ''' Accepts both English and localized style names, trimmed and case-insensitive; anything
        ''' unrecognised, including Nothing, gives a solid line.
        ''' </summary>
        Private Shared Function BuildLinePen(lineThickness As Double, lineStyle As String) As XPen
            Dim pen = New XPen(XColors.Black, lineThickness)
            Select Case If(lineStyle, String.Empty).Trim().ToLowerInvariant()
                Case "dash", "dashed", "gạch đứt"
                    pen.DashStyle = XDashStyle.Dash
                Case "dot", "dotted", "chấm"
                    pen.DashStyle = XDashStyle.Dot
                Case "dashdot", "dash dot", "gạch chấm"
                    pen.DashStyle = XDashStyle.DashDot
                Case Else
                    pen.DashStyle = XDashStyle.Solid
            End Select
            Return pen
        End Function

        ''' <summary>
        ''' Unlike the other page operations there is no empty-selection check here, so an empty or
        ''' Nothing selection draws nothing but the file is still saved back.
        ''' </summary>
        Public Shared Sub AddWatermark(path As String, pageIndices As IEnumerable(Of Integer), text As String, fontSize As Double, opacity As Double, angle As Double)
            If String.IsNullOrWhiteSpace(text) Then Throw New InvalidOperationException("Chưa nhập Watermark.")
            Dim safeSize = Math.Max(12R, fontSize)
            Dim sortedIndices = NormalizeIndices(pageIndices)
            ' Opacity is clamped to 0.05 to 1 and scaled to a 0 to 255 alpha; CInt rounds half to
            ' even, so 0.5 gives 127.5 and then 128, and 0 becomes 0.05, giving 12.75 and then 13.
            Dim alpha = CInt(Math.Max(0.05R, Math.Min(1R, opacity)) * 255)
            UpdateDocument(path, Sub(document)
                                     Dim font = New XFont("Arial", safeSize, XFontStyleEx.Bold, New XPdfFontOptions(PdfFontEncoding.Unicode))
                                     Dim brush = New XSolidBrush(XColor.FromArgb(alpha, 110, 110, 110))
                                     For Each pageIndex In sortedIndices
                                         ValidatePageIndex(document, pageIndex)
                                         Dim page = document.Pages(pageIndex)
                                         Using graphics = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append)
                                             ' The origin is moved to the page centre and rotated
                                             ' there, so the text turns about the middle of the
                                             ' page; Save and Restore keep the transform from
                                             ' persisting on the graphics.
                                             Dim state = graphics.Save()
                                             graphics.TranslateTransform(page.Width.Point / 2R, page.Height.Point / 2R)
                                             graphics.RotateTransform(angle)
                                             ' The box spans the full page width, centred
                                             ' horizontally on the new origin, and runs from one
                                             ' font size above it to 1.5 font sizes below, so its
                                             ' centre sits a quarter font size below the page
                                             ' centre.
                                             graphics.DrawString(text, font, brush, New XRect(-page.Width.Point / 2R, -safeSize, page.Width.Point, safeSize * 2.5), XStringFormats.Center)
                                             graphics.Restore(state)
                                         End Using
                                     Next
                                 End Sub)
        End Sub

        ''' <summary>
        ''' Start number is floored at 0, digit count clamped to 1 through 12, font size floored at
        ''' 6.
        ''' </summary>
        Public Shared Sub AddBatesNumbers(path As String, pageIndices As IEnumerable(Of Integer), prefix As String, startNumber As Integer, digits As Integer, fontSize As Double)
            Dim sortedIndices = NormalizeIndices(pageIndices)
            If sortedIndices.Count = 0 Then Throw New InvalidOperationException("Chưa chọn trang.")
            Dim safeStart = Math.Max(0, startNumber)
            Dim safeDigits = Math.Max(1, Math.Min(12, digits))
            Dim safeSize = Math.Max(6R, fontSize)
            UpdateDocument(path, Sub(document)
                                     Dim font = New XFont("Arial", safeSize, XFontStyleEx.Regular, New XPdfFontOptions(PdfFontEncoding.Unicode))
                                     ' The counter advances once per selected page in ascending
                                     ' index order, not by physical page number: selecting pages 2
                                     ' and 5 with start 7 labels them 7 and 8.
                                     Dim value = safeStart
                                     For Each pageIndex In sortedIndices
                                         ValidatePageIndex(document, pageIndex)
                                         Dim page = document.Pages(pageIndex)
                                         ' The custom format pads with zeros to the digit count:
                                         ' prefix "ABC-", value 7 and 6 digits give "ABC-000007".
                                         ' A value wider than the digit count prints all its
                                         ' digits.
                                         Dim label = If(prefix, String.Empty) & value.ToString(New String("0"c, safeDigits))
                                         Using graphics = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append)
                                             Dim margin = XUnit.FromMillimeter(10.0).Point
                                             ' The label is right-aligned in a 9 mm tall box whose
                                             ' top is 14 mm above the page bottom, inside 10 mm
                                             ' side margins.
                                             graphics.DrawString(label, font, XBrushes.Black, New XRect(margin, page.Height.Point - XUnit.FromMillimeter(14.0).Point, page.Width.Point - margin * 2, XUnit.FromMillimeter(9.0).Point), XStringFormats.TopRight)
                                         End Using
                                         value += 1
                                     Next
                                 End Sub)
        End Sub

        Public Shared Sub AddBookmark(path As String, pageIndex As Integer, title As String)
            If String.IsNullOrWhiteSpace(title) Then Throw New InvalidOperationException("Tên Bookmark trống.")
            UpdateDocument(path, Sub(document)
                                     ValidatePageIndex(document, pageIndex)
                                     ' The third argument opens the new outline entry; an
                                     ' out-of-range index throws before anything is added.
                                     document.Outlines.Add(title, document.Pages(pageIndex), True)
                                 End Sub)
        End Sub

        Public Shared Sub AddWebLink(path As String, pageIndex As Integer, url As String, labelText As String)
            If String.IsNullOrWhiteSpace(url) Then Throw New InvalidOperationException("URL trống.")
            UpdateDocument(path, Sub(document)
                                     ValidatePageIndex(document, pageIndex)
                                     Dim page = document.Pages(pageIndex)
                                     ' A blank label shows the URL itself.
                                     Dim label = If(String.IsNullOrWhiteSpace(labelText), url, labelText)
                                     Dim font = New XFont("Arial", 10, XFontStyleEx.Regular, New XPdfFontOptions(PdfFontEncoding.Unicode))
                                     Dim x = XUnit.FromMillimeter(12.0).Point
                                     Dim y = page.Height.Point - XUnit.FromMillimeter(25.0).Point
                                     ' Width is a rough 7 pt per character, at least 35 mm (about
                                     ' 99.2 pt) and at most the page width minus 24 mm; a
                                     ' 20-character label gets 140 pt.
                                     Dim width = Math.Min(page.Width.Point - XUnit.FromMillimeter(24.0).Point, Math.Max(XUnit.FromMillimeter(35.0).Point, label.Length * 7R))
                                     Dim height = XUnit.FromMillimeter(8.0).Point
                                     Using graphics = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append)
                                         graphics.DrawString(label, font, XBrushes.Blue, New XRect(x, y, width, height), XStringFormats.TopLeft)
                                     End Using
                                     ' XGraphics measures y downward from the top, but the
                                     ' annotation rectangle uses PDF space with y upward from the
                                     ' bottom, so the drawn box is flipped: its top 25 mm above
                                     ' the bottom and its bottom 17 mm above it.
                                     Dim rectangle = New PdfRectangle(New XPoint(x, page.Height.Point - y - height), New XPoint(x + width, page.Height.Point - y))
                                     page.Annotations.Add(PdfLinkAnnotation.CreateWebLink(rectangle, url))
                                 End Sub)
        End Sub

        Public Shared Sub NormalizePageRotation(path As String, pageIndices As IEnumerable(Of Integer))
            Dim sortedIndices = NormalizeIndices(pageIndices)
            If sortedIndices.Count = 0 Then Throw New InvalidOperationException("Chưa chọn trang.")
            UpdateDocument(path, Sub(document)
                                     For Each pageIndex In sortedIndices
                                         ValidatePageIndex(document, pageIndex)
                                         Dim page = document.Pages(pageIndex)
                                         ' VB Mod keeps the sign, so -90 Mod 360 is -90 and the
                                         ' next line lifts it to 270; 450 becomes 90.
                                         Dim rotation = page.Rotate Mod 360
                                         If rotation < 0 Then rotation += 360
                                         ' The angle snaps to the nearest quarter turn with
                                         ' half-to-even rounding: 135 becomes 180, 45 becomes 0,
                                         ' and 315 rounds to 360, which Mod turns back to 0.
                                         page.Rotate = CInt(Math.Round(rotation / 90R) * 90) Mod 360
                                     Next
                                 End Sub)
        End Sub

        ''' <summary>
        ''' Nothing becomes an empty list, which most callers turn into an
        ''' InvalidOperationException.
        ''' </summary>
        Private Shared Function NormalizeIndices(pageIndices As IEnumerable(Of Integer)) As List(Of Integer)
            If pageIndices Is Nothing Then Return New List(Of Integer)
            Return pageIndices.Distinct().OrderBy(Function(value) value).ToList()
        End Function

        ''' <summary>
        ''' Each index must be exactly one more than the one before: {2, 3, 5} throws at 5. A single
        ''' index always passes.
        ''' </summary>
        Private Shared Sub EnsureContiguous(indices As List(Of Integer))
            For index = 1 To indices.Count - 1
                If indices(index) <> indices(index - 1) + 1 Then Throw New InvalidOperationException("Replace chỉ hỗ trợ các trang được chọn liền nhau.")
            Next
        End Sub

        Private Shared Sub ValidatePageIndex(document As PdfDocument, pageIndex As Integer)
            If pageIndex < 0 OrElse pageIndex >= document.PageCount Then Throw New ArgumentOutOfRangeException(NameOf(pageIndex))
        End Sub

        ''' <summary>
        ''' If the callback throws, nothing is saved and the original file is left as it was.
        ''' </summary>
        Private Shared Sub UpdateDocument(path As String, updateAction As Action(Of PdfDocument))
            Using document = PdfReader.Open(path, PdfDocumentOpenMode.Modify)
                updateAction(document)

                Dim tmpPath = path & ".layout.tmp"
                Try
                    document.Save(tmpPath)
                    ' The document is closed after saving to the temp file, before the copy that
                    ' overwrites the original.
                    document.Close()
                    File.Copy(tmpPath, path, True)
                Finally
                    ' The temp file is removed whether or not saving or copying succeeded; a
                    ' failed delete is ignored so it cannot hide the outcome of the save.
                    If File.Exists(tmpPath) Then
                        Try
                            File.Delete(tmpPath)
                        Catch
                        End Try
                    End If
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Takes over the document passed in: it is saved, closed and disposed here whether or not
        ''' saving succeeds.
        ''' </summary>
        Private Shared Sub ReplaceFile(path As String, document As PdfDocument)
            Dim tmpPath = path & ".layout.tmp"
            Try
                document.Save(tmpPath)
                document.Close()
                File.Copy(tmpPath, path, True)
            Finally
                document.Dispose()
                If File.Exists(tmpPath) Then
                    Try
                        File.Delete(tmpPath)
                    Catch
                    End Try
                End If
            End Try
        End Sub
    End Class
End Namespace
