' Draws user-placed text items onto the pages of an existing PDF and writes the result to a
' destination path through a temporary file. Items without text, and items whose page index is out
' of range, are skipped. Positions and widths are stored as ratios of the page size and turned
' into points here. DrawMultilineText splits each item into lines and stacks them downward from
' the item's top edge.
Imports System.IO
Imports System.Linq
Imports DraviTec.Models
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Services

    ''' <summary>
    ''' Dịch vụ xử lý việc xuất PDF với lớp text chỉnh sửa được.
    ''' </summary>
    Public NotInheritable Class PdfTextEditService

        ''' <summary>
        ''' The private constructor keeps the class static-only.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Xuất một PDF với các lớp text chỉnh sửa được.
        ''' </summary>
        ''' <param name="sourcePath">Đường dẫn PDF nguồn.</param>
        ''' <param name="destinationPath">Đường dẫn xuất PDF đích.</param>
        ''' <param name="textObjects">Các đối tượng text để vẽ lên PDF.</param>
        ''' <remarks>
        ''' Text được vẽ chồng lên nội dung gốc của trang; nội dung gốc của PDF được giữ nguyên.
        ''' </remarks>
        Public Shared Sub ExportWithEditableText(sourcePath As String, destinationPath As String, textObjects As IEnumerable(Of PdfTextObject))
            If String.IsNullOrWhiteSpace(sourcePath) Then Throw New ArgumentException("Đường dẫn PDF nguồn không hợp lệ.", NameOf(sourcePath))
            If String.IsNullOrWhiteSpace(destinationPath) Then Throw New ArgumentException("Đường dẫn PDF đích không hợp lệ.", NameOf(destinationPath))
            If Not File.Exists(sourcePath) Then Throw New FileNotFoundException("Không tìm thấy PDF nguồn.", sourcePath)

            ' A Nothing collection is treated as empty, and Nothing items and empty text are
            ' dropped, but whitespace-only text is kept and drawn.
            Dim exportedTexts = If(textObjects, Enumerable.Empty(Of PdfTextObject)()).
                           Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.Text)).
                           ToList()

            Dim destinationFolder As String = Path.GetDirectoryName(destinationPath)
            If String.IsNullOrWhiteSpace(destinationFolder) Then destinationFolder = Directory.GetCurrentDirectory()
            Directory.CreateDirectory(destinationFolder)

            Dim tempPath As String = Path.Combine(destinationFolder, "." & Path.GetFileName(destinationPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")

            Try
                Using pdfDocument As PdfDocument = PdfReader.Open(sourcePath, PdfDocumentOpenMode.Modify)
                    For Each textItem In exportedTexts
                        ' Items pointing at a page that does not exist are skipped silently
                        ' instead of failing the export.
                        If textItem.PageIndex < 0 OrElse textItem.PageIndex >= pdfDocument.PageCount Then Continue For

                        Dim targetPage As PdfPage = pdfDocument.Pages(textItem.PageIndex)

                        Dim fontStyle As XFontStyleEx = XFontStyleEx.Regular
                        If textItem.Bold Then fontStyle = fontStyle Or XFontStyleEx.Bold
                        If textItem.Italic Then fontStyle = fontStyle Or XFontStyleEx.Italic
                        If textItem.Underline Then fontStyle = fontStyle Or XFontStyleEx.Underline
                        If textItem.Strikeout Then fontStyle = fontStyle Or XFontStyleEx.Strikeout

                        ' Chọn font phù hợp với nội dung text (kể cả CJK) và dùng mã hóa Unicode.
                        Dim fontName = CjkTextSupport.ResolveFontName(textItem.Text, textItem.FontName)
                        ' The font size is raised to at least 1 point, so zero or negative sizes
                        ' still produce drawable text.
                        Dim font = New XFont(fontName, Math.Max(1.0, textItem.FontSize), fontStyle, New XPdfFontOptions(PdfFontEncoding.Unicode))
                        Dim brush As XBrush = New XSolidBrush(XColor.FromArgb(textItem.ForeColor.A, textItem.ForeColor.R, textItem.ForeColor.G, textItem.ForeColor.B))
                        ' Ratios are clamped to the range 0 to 1 before scaling. On a
                        ' 595-point-wide page, an XRatio of 0.5 gives 297.5, and a ratio of 1.2
                        ' gives 595, the right edge.
                        Dim drawX As Double = Math.Max(0, Math.Min(1, textItem.XRatio)) * targetPage.Width.Point
                        Dim drawY As Double = Math.Max(0, Math.Min(1, textItem.YRatio)) * targetPage.Height.Point

                        Using gfx = XGraphics.FromPdfPage(targetPage)
                            ' A positive WidthRatio sets the box width; otherwise the width runs
                            ' to the page edge minus 6 points. Both are at least 10: with drawX
                            ' 589 on a 595-point page, 595 − 589 − 6 = 0, which becomes 10.
                            DrawMultilineText(gfx, textItem.Text, font, brush, drawX, drawY, If(textItem.WidthRatio > 0, Math.Max(10.0, textItem.WidthRatio * targetPage.Width.Point), Math.Max(10.0, targetPage.Width.Point - drawX - 6.0)), textItem.Alignment)
                        End Using
                    Next

                    pdfDocument.Save(tempPath)
                End Using

                ' The temporary file is copied over the destination, and the Finally block below
                ' then deletes it.
                File.Copy(tempPath, destinationPath, True)
            Finally
                If File.Exists(tempPath) Then
                    Try
                        File.Delete(tempPath)
                    Catch
                        ' Ignore temp file deletion errors.
                    End Try
                End If
            End Try
        End Sub

        Private Shared Sub DrawMultilineText(gfx As XGraphics, text As String, font As XFont, brush As XBrush, x As Double, y As Double, availableWidth As Double, alignment As String)
            ' CRLF is replaced first; replacing CR on its own first would turn each CRLF into two
            ' line breaks.
            Dim lines() As String = text.Replace(Environment.NewLine, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
            ' The line step is at least 1.28 times the font size, so a 10-point font advances at
            ' least 12.8 points per line.
            Dim lineHeight As Double = Math.Max(font.Size * 1.28, font.GetHeight())
            Dim baselineY As Double = y

            For Each line In lines
                Dim stringFormat As New XStringFormat()
                stringFormat.LineAlignment = XLineAlignment.Near

                ' Only "center" and "right" are recognised, without regard to case or surrounding
                ' spaces; anything else, including Nothing, aligns left.
                Select Case (If(alignment, String.Empty)).Trim().ToLowerInvariant()
                    Case "center"
                        stringFormat.Alignment = XStringAlignment.Center
                    Case "right"
                        stringFormat.Alignment = XStringAlignment.Far
                    Case Else
                        stringFormat.Alignment = XStringAlignment.Near
                End Select

                ' With near line alignment, the text sits at the top of each box, so y is the top
                ' edge of the first line. Each box is 1.2 times the line step tall, so it overlaps
                ' the next line's box.
                gfx.DrawString(line, font, brush, New XRect(x, baselineY, availableWidth, lineHeight * 1.2), stringFormat)
                baselineY += lineHeight
            Next
        End Sub

    End Class

End Namespace
