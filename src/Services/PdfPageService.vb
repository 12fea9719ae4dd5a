' Edits the pages of a PDF file on disk with PDFsharp, taking a path on each call instead of
' keeping a document open between calls. Edits that only change page attributes (rotation, size,
' orientation, crop, deletion) run as lambdas inside UpdateDocument, which opens the file for
' modification and writes it back. Edits that change page order or add pages open the file in
' import mode, copy pages into a new PdfDocument in the wanted order and pass it to ReplaceFile,
' which saves it over the original and disposes it. Page indices are zero-based, and wherever an
' index is checked, the check runs before anything is written.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports Microsoft.VisualBasic
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Services
    ''' <summary>
    ''' Thao tác trang PDF nhưng vẫn giữ nguyên nội dung vector gốc bằng PDFsharp.
    ''' </summary>
    Public NotInheritable Class PdfPageService
        ''' <summary>
        ''' The constructor is private and every member is Shared, so the class is used only through
        ''' its static operations.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Opens the file in import mode only to read its page count; the document is disposed on
        ''' return and the file is not written.
        ''' </summary>
        Public Shared Function GetPageCount(path As String) As Integer
            Using document As PdfDocument = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                Return document.PageCount
            End Using
        End Function

        ''' <summary>
        ''' Turns one page a quarter turn by changing its /Rotate value, leaving its content as it
        ''' is. Example: a page at 0 turned counterclockwise gives -90, which NormalizeRotation maps
        ''' to 270; turned clockwise from 270 it gives 360, which becomes 0.
        ''' </summary>
        Public Shared Sub RotatePage(path As String, pageIndex As Integer, clockwise As Boolean)
            UpdateDocument(path, Sub(document As PdfDocument)
                                     ValidatePageIndex(document, pageIndex)
                                     Dim page As PdfPage = document.Pages(pageIndex)
                                     Dim [step] As Integer = If(clockwise, 90, -90)
                                     page.Rotate = NormalizeRotation(page.Rotate + [step])
                                 End Sub)
        End Sub

        ''' <summary>
        ''' Removes one page in place; the PageCount check stops the document from being left with
        ''' no pages and throws before anything is saved.
        ''' </summary>
        Public Shared Sub DeletePage(path As String, pageIndex As Integer)
            UpdateDocument(path, Sub(document As PdfDocument)
                                     ValidatePageIndex(document, pageIndex)
                                     If document.PageCount <= 1 Then
                                         Throw New InvalidOperationException("PDF phải còn ít nhất một trang.")
                                     End If

                                     document.Pages.RemoveAt(pageIndex)
                                 End Sub)
        End Sub

        ''' <summary>
        ''' Moves one page to a new zero-based position and shifts the pages between the two
        ''' positions by one to close the gap. Equal indices return at once without opening the
        ''' file.
        ''' </summary>
        Public Shared Sub MovePage(path As String, pageIndex As Integer, newIndex As Integer)
            If pageIndex = newIndex Then
                Return
            End If

            Using source As PdfDocument = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                ValidatePageIndex(source, pageIndex)
                ' newIndex is checked against the same range as pageIndex, because the result has
                ' the same page count.
                If newIndex < 0 OrElse newIndex >= source.PageCount Then
                    Throw New ArgumentOutOfRangeException(NameOf(newIndex))
                End If

                Dim destination As New PdfDocument()
                ' Each destination slot picks the source page that makes the moved page land at
                ' newIndex. Example with five pages, moving 1 to 3: slots 0..4 take sources 0, 2,
                ' 3, 1, 4; moving 3 to 1 gives 0, 3, 1, 2, 4.
                For destinationIndex As Integer = 0 To source.PageCount - 1
                    Dim sourceIndex As Integer
                    If destinationIndex = newIndex Then
                        sourceIndex = pageIndex
                    ElseIf pageIndex < newIndex AndAlso destinationIndex >= pageIndex AndAlso destinationIndex < newIndex Then
                        sourceIndex = destinationIndex + 1
                    ElseIf pageIndex > newIndex AndAlso destinationIndex > newIndex AndAlso destinationIndex <= pageIndex Then
                        sourceIndex = destinationIndex - 1
                    Else
                        sourceIndex = destinationIndex
                    End If

                    destination.AddPage(source.Pages(sourceIndex))
                Next

                ReplaceFile(path, destination)
            End Using
        End Sub

        ''' <summary>
        ''' Rebuilds the file with its pages in the given order, where each entry is the zero-based
        ''' source index for that output position.
        ''' </summary>
        Public Shared Sub ReorderPages(path As String, orderedSourceIndices As IList(Of Integer))
            If orderedSourceIndices Is Nothing Then
                Throw New ArgumentNullException(NameOf(orderedSourceIndices))
            End If

            Using source As PdfDocument = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                If orderedSourceIndices.Count <> source.PageCount Then
                    Throw New ArgumentException("Danh sách thứ tự trang không khớp số trang PDF.", NameOf(orderedSourceIndices))
                End If

                ' Together with the count check, the range and duplicate checks make the list a
                ' permutation of 0..PageCount-1, so no page is lost or repeated. Every entry is
                ' checked before the new document is built, so a bad list leaves the file
                ' unchanged.
                Dim used As New HashSet(Of Integer)()
                For Each sourceIndex As Integer In orderedSourceIndices
                    ValidatePageIndex(source, sourceIndex)
                    If Not used.Add(sourceIndex) Then
                        Throw New ArgumentException("Danh sách thứ tự trang có trang bị lặp.", NameOf(orderedSourceIndices))
                    End If
                Next

                Dim destination As New PdfDocument()
                For Each sourceIndex As Integer In orderedSourceIndices
                    destination.AddPage(source.Pages(sourceIndex))
                Next

                ReplaceFile(path, destination)
            End Using
        End Sub

        ''' <summary>
        ''' Rebuilds the file with a second copy of the chosen page placed right after it, importing
        ''' the same source page twice.
        ''' </summary>
        Public Shared Sub DuplicatePage(path As String, pageIndex As Integer)
            Using source As PdfDocument = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                ValidatePageIndex(source, pageIndex)
                Dim destination As New PdfDocument()
                For index As Integer = 0 To source.PageCount - 1
                    destination.AddPage(source.Pages(index))
                    If index = pageIndex Then
                        destination.AddPage(source.Pages(index))
                    End If
                Next

                ReplaceFile(path, destination)
            End Using
        End Sub

        ''' <summary>
        ''' Inserts every page of another PDF after the page at insertAfterIndex. The index is not
        ''' validated: if it matches no page, for instance -1 or a value past the last page, the
        ''' flag stays False and the pages are appended at the end.
        ''' </summary>
        Public Shared Sub InsertPdf(path As String, insertAfterIndex As Integer, sourcePdf As String)
            Using destinationSource As PdfDocument = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                Using sourcePdfDocument As PdfDocument = PdfReader.Open(sourcePdf, PdfDocumentOpenMode.Import)
                    Dim destination As New PdfDocument()
                    Dim inserted As Boolean = False
                    For index As Integer = 0 To destinationSource.PageCount - 1
                        destination.AddPage(destinationSource.Pages(index))
                        If index = insertAfterIndex Then
                            For pageIndex As Integer = 0 To sourcePdfDocument.PageCount - 1
                                destination.AddPage(sourcePdfDocument.Pages(pageIndex))
                            Next

                            inserted = True
                        End If
                    Next

                    If Not inserted Then
                        For pageIndex As Integer = 0 To sourcePdfDocument.PageCount - 1
                            destination.AddPage(sourcePdfDocument.Pages(pageIndex))
                        Next
                    End If

                    ReplaceFile(path, destination)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Sets one page's size in millimetres, converted to points by XUnit, and resets the crop
        ''' box to the whole new page from the origin, so an earlier crop does not survive. The page
        ''' dimensions and crop box change, but the content is not scaled.
        ''' </summary>
        Public Shared Sub SetPageSize(path As String, pageIndex As Integer, widthMm As Double, heightMm As Double)
            ' Zero and negative sizes are rejected before the file is opened.
            If widthMm <= 0R Then
                Throw New ArgumentOutOfRangeException(NameOf(widthMm))
            End If
            If heightMm <= 0R Then
                Throw New ArgumentOutOfRangeException(NameOf(heightMm))
            End If

            UpdateDocument(path, Sub(document As PdfDocument)
                                     ValidatePageIndex(document, pageIndex)
                                     Dim page As PdfPage = document.Pages(pageIndex)
                                     page.Width = XUnit.FromMillimeter(widthMm)
                                     page.Height = XUnit.FromMillimeter(heightMm)
                                     page.CropBox = New PdfRectangle(New XPoint(0R, 0R), New XPoint(page.Width.Point, page.Height.Point))
                                 End Sub)
        End Sub

        ''' <summary>
        ''' Swaps width and height only when the page's current shape disagrees with the requested
        ''' orientation. Example: a 595 x 842 pt page with landscape True becomes 842 x 595. A page
        ''' that is already landscape, or a square page, keeps its size and is only saved again.
        ''' </summary>
        Public Shared Sub SetPageOrientation(path As String, pageIndex As Integer, landscape As Boolean)
            UpdateDocument(path, Sub(document As PdfDocument)
                                     ValidatePageIndex(document, pageIndex)
                                     Dim page As PdfPage = document.Pages(pageIndex)
                                     Dim width As Double = page.Width.Point
                                     Dim height As Double = page.Height.Point
                                     If (landscape AndAlso width < height) OrElse (Not landscape AndAlso width > height) Then
                                         page.Width = XUnit.FromPoint(height)
                                         page.Height = XUnit.FromPoint(width)
                                         ' The crop box is rebuilt to match the swapped
                                         ' dimensions.
                                         page.CropBox = New PdfRectangle(New XPoint(0R, 0R), New XPoint(page.Width.Point, page.Height.Point))
                                     End If
                                 End Sub)
        End Sub

        ''' <summary>
        ''' Crops one page by setting its crop box from margins given in millimetres. Only the crop
        ''' box changes; the page content is kept.
        ''' </summary>
        Public Shared Sub CropPage(path As String, pageIndex As Integer, leftMm As Double, topMm As Double, rightMm As Double, bottomMm As Double)
            If leftMm < 0R OrElse topMm < 0R OrElse rightMm < 0R OrElse bottomMm < 0R Then
                Throw New ArgumentOutOfRangeException("crop", "Lề cắt không được âm.")
            End If

            UpdateDocument(path, Sub(document As PdfDocument)
                                     ValidatePageIndex(document, pageIndex)
                                     Dim page As PdfPage = document.Pages(pageIndex)
                                     Dim pageWidth As Double = page.Width.Point
                                     Dim pageHeight As Double = page.Height.Point
                                     Dim leftPoints As Double = XUnit.FromMillimeter(leftMm).Point
                                     Dim rightPoints As Double = XUnit.FromMillimeter(rightMm).Point
                                     Dim topPoints As Double = XUnit.FromMillimeter(topMm).Point
                                     Dim bottomPoints As Double = XUnit.FromMillimeter(bottomMm).Point
                                     ' The margins must leave a positive width and height; equal
                                     ' or larger sums throw before anything is saved.
                                     If leftPoints + rightPoints >= pageWidth OrElse topPoints + bottomPoints >= pageHeight Then
                                         Throw New InvalidOperationException("Lề cắt lớn hơn kích thước trang.")
                                     End If

                                     ' PDF page coordinates start at the bottom-left, so the left
                                     ' and bottom margins give the lower corner, and the right and
                                     ' top margins are subtracted from the full size. Example: 10
                                     ' mm (about 28.35 pt) on each side of a 595 x 842 pt page
                                     ' gives a box from (28.35, 28.35) to (566.65, 813.65).
                                     Dim rectangle As New PdfRectangle(New XPoint(leftPoints, bottomPoints),
                                                                       New XPoint(pageWidth - rightPoints,
                                                                                  pageHeight - topPoints))
                                     page.CropBox = rectangle
                                 End Sub)
        End Sub

        ''' <summary>
        ''' Ratios are fractions of the page width and height; each selected page is redrawn, shrunk
        ''' into that frame, on a fresh unturned page of the size it is shown at.
        ''' </summary>
        Public Shared Sub ScalePageContent(path As String, pageIndices As IEnumerable(Of Integer), leftRatio As Double, topRatio As Double, widthRatio As Double, heightRatio As Double)
            If pageIndices Is Nothing Then
                Throw New ArgumentNullException(NameOf(pageIndices))
            End If
            If leftRatio < 0R OrElse topRatio < 0R Then
                Throw New ArgumentOutOfRangeException("offset", "Vị trí nội dung không được âm.")
            End If
            ' Each side of the frame must be more than 2 percent of the page.
            If widthRatio <= 0.02R OrElse heightRatio <= 0.02R Then
                Throw New ArgumentOutOfRangeException("scale", "Kích thước nội dung quá nhỏ.")
            End If
            ' The small tolerance above 1 lets a frame that reaches the page edge pass even when
            ' rounding makes its ratios add up to slightly more than 1.
            If leftRatio + widthRatio > 1.000001R OrElse topRatio + heightRatio > 1.000001R Then
                Throw New ArgumentOutOfRangeException("bounds", "Khung nội dung phải nằm trong trang PDF.")
            End If

            ' Duplicate indices collapse into one entry, and an empty selection returns without
            ' opening or rewriting the file.
            Dim selectedPages As New HashSet(Of Integer)(pageIndices.Distinct())
            If selectedPages.Count = 0 Then
                Return
            End If

            Using document As PdfDocument = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                ' The same file is also read as an XPdfForm so that a selected page can be drawn
                ' as a vector form onto a new page, while document supplies the unselected pages
                ' unchanged.
                Using form As XPdfForm = XPdfForm.FromFile(path)
                    ' Every selected index is checked before any page is built, so one bad index
                    ' throws with the file untouched.
                    For Each pageIndex As Integer In selectedPages
                        ValidatePageIndex(document, pageIndex)
                    Next

                    Dim destination As New PdfDocument()
                    Try
                        For pageIndex As Integer = 0 To document.PageCount - 1
                            ' Unselected pages are imported as they are, keeping their own size
                            ' and rotation.
                            If Not selectedPages.Contains(pageIndex) Then
                                destination.AddPage(document.Pages(pageIndex))
                                Continue For
                            End If

                            Dim sourcePage As PdfPage = document.Pages(pageIndex)
                            Dim page As PdfPage = destination.AddPage()
                            ' The form below is drawn already turned by the source page's
                            ' /Rotate, so the new page takes the turned size and no rotation.
                            Dim turned As Boolean = sourcePage.Rotate Mod 180 <> 0
                            page.Width = If(turned, sourcePage.Height, sourcePage.Width)
                            page.Height = If(turned, sourcePage.Width, sourcePage.Height)

                            ' PageNumber is one-based while pageIndex is zero-based, hence the
                            ' added one.
                            form.PageNumber = pageIndex + 1
                            Using graphics As XGraphics = XGraphics.FromPdfPage(page)
                                Dim pageWidth As Double = page.Width.Point
                                Dim pageHeight As Double = page.Height.Point
                                ' XGraphics measures from the top-left, so topRatio is the
                                ' distance from the top edge. Example: ratios 0.1, 0.1, 0.8, 0.8
                                ' on a 595 x 842 pt page give a frame at (59.5, 84.2) sized 476 x
                                ' 673.6. The form is scaled by its unturned size and its turned
                                ' content sits at its bottom, so a turned page passes a frame
                                ' with the unturned sides ending at the frame's bottom.
                                Dim contentRect As New XRect(leftRatio * pageWidth,
                                                            (topRatio + heightRatio) * pageHeight - heightRatio * form.PointHeight,
                                                            widthRatio * form.PointWidth,
                                                            heightRatio * form.PointHeight)
                                graphics.DrawImage(form, contentRect)
                            End Using
                        Next

                        ReplaceFile(path, destination)
                    Catch
                        destination.Dispose()
                        Throw
                    End Try
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Inserts an empty page with the size and orientation of the page it follows. The position
        ''' is clamped instead of validated: with three pages, -5 becomes 0 and 99 becomes 2, so the
        ''' blank page goes after the first or the last page.
        ''' </summary>
        Public Shared Sub InsertBlankPage(path As String, insertAfterIndex As Integer)
            Using source As PdfDocument = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                ' An empty document has no page to take the size from, so it is rejected.
                If source.PageCount = 0 Then
                    Throw New InvalidOperationException("PDF không có trang.")
                End If

                Dim sourceIndex As Integer = Math.Max(0, Math.Min(insertAfterIndex, source.PageCount - 1))
                Dim templatePage As PdfPage = source.Pages(sourceIndex)
                Dim destination As New PdfDocument()
                For index As Integer = 0 To source.PageCount - 1
                    destination.AddPage(source.Pages(index))
                    If index = sourceIndex Then
                        Dim blankPage As PdfPage = destination.AddPage()
                        blankPage.Width = templatePage.Width
                        blankPage.Height = templatePage.Height
                        blankPage.Orientation = templatePage.Orientation
                    End If
                Next

                ReplaceFile(path, destination)
            End Using
        End Sub

        ''' <summary>
        ''' Places an extra copy of one page after another, and both indices must be in range.
        ''' Example: with pages A, B, C, copying index 0 after index 2 gives A, B, C, A.
        ''' </summary>
        Public Shared Sub InsertPageCopy(path As String, sourcePageIndex As Integer, insertAfterIndex As Integer)
            Using source As PdfDocument = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                ValidatePageIndex(source, sourcePageIndex)
                ValidatePageIndex(source, insertAfterIndex)
                Dim destination As New PdfDocument()
                For index As Integer = 0 To source.PageCount - 1
                    destination.AddPage(source.Pages(index))
                    If index = insertAfterIndex Then
                        destination.AddPage(source.Pages(sourcePageIndex))
                    End If
                Next

                ReplaceFile(path, destination)
            End Using
        End Sub

        ''' <summary>
        ''' Writes a one-page PDF holding the chosen page to outputPath; the source file is only
        ''' read and is not changed.
        ''' </summary>
        Public Shared Sub ExtractPage(path As String, pageIndex As Integer, outputPath As String)
            Using source As PdfDocument = PdfReader.Open(path, PdfDocumentOpenMode.Import)
                ValidatePageIndex(source, pageIndex)
                Using destination As New PdfDocument()
                    destination.AddPage(source.Pages(pageIndex))
                    destination.Save(outputPath)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Opens the file for modification, runs the edit and writes the result back. If the action
        ''' throws, nothing has been saved, so the file keeps its old content. The result is saved
        ''' to a temporary file beside the original and only then copied over it, so the original is
        ''' overwritten only after a complete save.
        ''' </summary>
        Private Shared Sub UpdateDocument(path As String, updateAction As Action(Of PdfDocument))
            Using document As PdfDocument = PdfReader.Open(path, PdfDocumentOpenMode.Modify)
                updateAction(document)
                Dim temp As String = path & ".rewrite.tmp"
                document.Save(temp)
                document.Close()
                File.Copy(temp, path, True)
                File.Delete(temp)
            End Using
        End Sub

        ''' <summary>
        ''' Saves a newly built document over path and takes ownership of it. The document is
        ''' disposed in every case, and the temporary file is deleted even when saving or copying
        ''' fails. Saving to the temporary file first keeps the original intact until the new
        ''' content has been fully written.
        ''' </summary>
        Private Shared Sub ReplaceFile(path As String, document As PdfDocument)
            Dim temp As String = path & ".rewrite.tmp"
            Try
                document.Save(temp)
                document.Close()
                File.Copy(temp, path, True)
            Finally
                document.Dispose()
                If File.Exists(temp) Then
                    File.Delete(temp)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' The valid range is 0 through PageCount - 1, so any index into an empty document throws.
        ''' </summary>
        Private Shared Sub ValidatePageIndex(document As PdfDocument, pageIndex As Integer)
            If pageIndex < 0 OrElse pageIndex >= document.PageCount Then
                Throw New ArgumentOutOfRangeException(NameOf(pageIndex))
            End If
        End Sub

        ''' <summary>
        ''' VB's Mod keeps the sign of the dividend, so a negative angle stays negative and is
        ''' shifted by 360 into 0..359. Example: -90 gives 270, and 450 gives 90.
        ''' </summary>
        Private Shared Function NormalizeRotation(value As Integer) As Integer
            Dim normalized As Integer = value Mod 360
            If normalized < 0 Then
                normalized += 360
            End If

            Return normalized
        End Function
    End Class
End Namespace
