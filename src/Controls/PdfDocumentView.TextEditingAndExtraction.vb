' Manages editable text objects laid over rendered PDF pages. It builds them from a page's
' embedded text, or from OCR when no usable text comes back, then lets the user select, resize,
' restyle, copy, paste and edit them inline. Position and size are stored as ratios of the page
' (0..1), so one object maps onto the page picture at any zoom, and the mouse handlers turn pixel
' movement back into those ratios. Edits capture an undo point first, then set IsModified, mark
' the document session dirty and redraw. Extraction runs only for a page that has no objects yet.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Linq
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports DraviTec.Models
Imports DraviTec.Services
Imports PdfiumViewer

Namespace Controls
    Partial Public NotInheritable Class PdfDocumentView
        Inherits UserControl


        ''' <summary>
        ''' Ends the inline editor. When commitChanges is True, the text and the editor font's bold,
        ''' italic, underline and strikeout flags are written back to the tagged PdfTextObject. It
        ''' then removes and disposes the editor, and can drop the item from the multi-selection.
        ''' </summary>
        Private Sub FinishInlineTextEdit(commitChanges As Boolean, Optional clearSelection As Boolean = False)
            Dim editor = _inlineTextEditor
            If editor Is Nothing Then Return
            ' The field is cleared before the editor is removed and disposed, so any nested call
            ' made while that happens returns at the Nothing check above instead of finishing the
            ' same editor twice.
            _inlineTextEditor = Nothing

            Dim item = TryCast(editor.Tag, PdfTextObject)
            If commitChanges AndAlso item IsNot Nothing Then
                Dim newText = editor.Text
                ' An OCR item is committed even when its text is unchanged. Opening it in the
                ' editor is enough to take its style, mark it modified and turn its colour black.
                Dim wasOcrText = String.Equals(item.Role, "OcrText", StringComparison.OrdinalIgnoreCase)
                Dim changed = Not String.Equals(item.Text, newText, StringComparison.Ordinal)

                ' The undo point is captured before any property is written, so undo restores the
                ' item as it was before the edit.
                If changed OrElse wasOcrText Then CaptureUndoPoint("Sửa nội dung văn bản", False)

                If changed Then
                    item.Text = newText
                End If

                If changed OrElse wasOcrText Then
                    If editor.Font IsNot Nothing Then
                        item.Bold = editor.Font.Bold
                        item.Italic = editor.Font.Italic
                        item.Underline = editor.Font.Underline
                        item.Strikeout = editor.Font.Strikeout
                    End If
                    item.IsModified = True
                    If wasOcrText Then item.ForeColor = Color.Black
                    DocumentSession.IsDirty = True
                End If
            End If

            ' A focused editor hands the focus to the viewport, so keys such as Ctrl+S still reach
            ' the window once it is gone.
            If editor.Focused Then _viewerViewport.Focus()
            ' Errors while detaching or disposing the editor are swallowed. The selection visuals
            ' below are refreshed either way.
            Try
                If editor.Parent IsNot Nothing Then editor.Parent.Controls.Remove(editor)
                editor.Dispose()
            Catch
            End Try

            ' Removing the id alone could leave the primary selection pointing at this item, so
            ' the primary selection is reconciled after it.
            If clearSelection Then
                If item IsNot Nothing Then _selectedObjectIds.Remove(item.Id)
                ReconcilePrimaryObjectSelection()
            End If
            RefreshObjectSelectionVisuals()
        End Sub

        ''' <summary>
        ''' Starts a resize drag on one of the eight handles. It works only with the left button and
        ''' with exactly one selected text object. It records the start mouse position, the text
        ''' panel's bounds and the font size, and MouseMove measures everything from these.
        ''' </summary>
        Private Sub ResizeHandle_MouseDown(sender As Object, e As MouseEventArgs)
            If e.Button <> MouseButtons.Left OrElse _selectedTextObject Is Nothing OrElse SelectedObjectCount() <> 1 Then Return
            Dim handle = TryCast(sender, Control)
            If handle Is Nothing OrElse handle.Parent Is Nothing Then Return

            CaptureUndoPoint("Resize văn bản", False)
            _resizingTextObject = True
            ' The handle tag has the form "resize:XY". Removing the prefix leaves a code such as
            ' "L", "R", "T", "B" or a two-letter corner that MouseMove tests letter by letter.
            _resizeTextHandle = CStr(handle.Tag).Replace("resize:", "")
            ' The cursor position is converted to page-picture coordinates, so the deltas in
            ' MouseMove use the same space as the panel bounds.
            _resizeTextStartMouse = _pagePicture.PointToClient(Cursor.Position)
            _resizeTextStartBounds = handle.Parent.Bounds
            _resizeTextStartFontSize = _selectedTextObject.FontSize
        End Sub

        ''' <summary>
        ''' Recomputes the panel bounds from the total movement since MouseDown, not from the last
        ''' move event. It then stores the result as page ratios and scales the font by how much the
        ''' box grew or shrank.
        ''' </summary>
        Private Sub ResizeHandle_MouseMove(sender As Object, e As MouseEventArgs)
            If Not _resizingTextObject OrElse _selectedTextObject Is Nothing Then Return
            Dim panel = GetTextPanel(_selectedTextObject)
            If panel Is Nothing Then Return

            Dim currentMouse = _pagePicture.PointToClient(Cursor.Position)
            Dim deltaX = currentMouse.X - _resizeTextStartMouse.X
            Dim deltaY = currentMouse.Y - _resizeTextStartMouse.Y
            Dim bounds = _resizeTextStartBounds

            ' A left drag moves the left edge, but never closer than 45 px to the fixed right
            ' edge. Example: bounds 100..200 dragged right by 80 gives newLeft = min(155, 180) =
            ' 155, width 45.
            If _resizeTextHandle.Contains("L") Then
                Dim newLeft = Math.Min(bounds.Right - 45, bounds.Left + deltaX)
                bounds.Width = bounds.Right - newLeft
                bounds.X = newLeft
            End If
            If _resizeTextHandle.Contains("R") Then
                bounds.Width = Math.Max(45, bounds.Width + deltaX)
            End If
            ' A top drag works the same way with a 22 px minimum height, keeping the bottom edge
            ' fixed.
            If _resizeTextHandle.Contains("T") Then
                Dim newTop = Math.Min(bounds.Bottom - 22, bounds.Top + deltaY)
                bounds.Height = bounds.Bottom - newTop
                bounds.Y = newTop
            End If
            If _resizeTextHandle.Contains("B") Then
                bounds.Height = Math.Max(22, bounds.Height + deltaY)
            End If

            ' The box is kept inside the page picture: a left or top edge past it stops at it while
            ' the opposite edge stays. The width and height are clamped again but never below
            ' 45 x 22.
            bounds = Rectangle.FromLTRB(Math.Max(0, bounds.Left), Math.Max(0, bounds.Top), bounds.Right, bounds.Bottom)
            If bounds.Right > _pagePicture.Width Then bounds.Width = Math.Max(45, _pagePicture.Width - bounds.X)
            If bounds.Bottom > _pagePicture.Height Then bounds.Height = Math.Max(22, _pagePicture.Height - bounds.Y)

            panel.Bounds = bounds
            ' Math.Max(1, ...) keeps a zero-size page picture from causing a division by zero. The
            ' ratios are what later redraws use, not the panel bounds.
            _selectedTextObject.XRatio = bounds.X / Math.Max(1, _pagePicture.Width)
            _selectedTextObject.YRatio = bounds.Y / Math.Max(1, _pagePicture.Height)
            _selectedTextObject.WidthRatio = bounds.Width / Math.Max(1, _pagePicture.Width)
            _selectedTextObject.HeightRatio = bounds.Height / Math.Max(1, _pagePicture.Height)

            ' Corner handles (two letters) scale by the smaller of the horizontal and vertical
            ' factors. Side handles scale by their own axis only. Example: start box 100 x 40 at
            ' 12 pt, dragged with "R" to 150 wide gives scale 1.5 and 18 pt.
            Dim scale As Double = 1.0
            Dim rawScaleX As Double = If(_resizeTextStartBounds.Width > 0, bounds.Width / _resizeTextStartBounds.Width, 1.0)
            Dim rawScaleY As Double = If(_resizeTextStartBounds.Height > 0, bounds.Height / _resizeTextStartBounds.Height, 1.0)
            If _resizeTextHandle.Length = 2 Then
                scale = Math.Min(Math.Abs(rawScaleX), Math.Abs(rawScaleY))
            ElseIf _resizeTextHandle = "L" OrElse _resizeTextHandle = "R" Then
                scale = Math.Abs(rawScaleX)
            ElseIf _resizeTextHandle = "T" OrElse _resizeTextHandle = "B" Then
                scale = Math.Abs(rawScaleY)
            End If
            ' The factor is limited to 0.1..10 and the resulting size to 3..300 pt, measured from
            ' the font size at MouseDown, so repeated moves don't compound.
            _selectedTextObject.FontSize = Math.Max(3.0, Math.Min(300.0, _resizeTextStartFontSize * Math.Max(0.1, Math.Min(10.0, scale))))

            ' The handles are children of the resized panel, so each one is placed again to follow
            ' the new edges.
            For Each child As Control In panel.Controls
                If TypeOf child Is Panel AndAlso child.Tag IsNot Nothing AndAlso CStr(child.Tag).StartsWith("resize:", StringComparison.OrdinalIgnoreCase) Then
                    PositionResizeHandle(panel, CType(child, Panel), CStr(child.Tag).Replace("resize:", ""))
                End If
            Next
            _selectedTextObject.IsModified = True
            DocumentSession.IsDirty = True
            _pagePicture.Invalidate()
        End Sub

        ''' <summary>
        ''' Ends the drag and rebuilds all overlays from the stored ratios and font size. The undo
        ''' point was already captured at MouseDown.
        ''' </summary>
        Private Sub ResizeHandle_MouseUp(sender As Object, e As MouseEventArgs)
            If e.Button <> MouseButtons.Left Then Return
            _resizingTextObject = False
            _resizeTextHandle = String.Empty
            RefreshEditableTextOverlays()
        End Sub

        ''' <summary>
        ''' Keeps a new PdfTextObject holding the item's page, text, geometry and style in the
        ''' control's clipboard field. Role, Id and the source fields are not carried over.
        ''' </summary>
        Private Sub CopyEditableTextObject(item As PdfTextObject)
            If item Is Nothing Then Return
            _copiedTextObject = New PdfTextObject With {
                .PageIndex = item.PageIndex,
                .Text = item.Text,
                .XRatio = item.XRatio,
                .YRatio = item.YRatio,
                .WidthRatio = item.WidthRatio,
                .HeightRatio = item.HeightRatio,
                .Alignment = item.Alignment,
                .FontName = item.FontName,
                .FontSize = item.FontSize,
                .Bold = item.Bold,
                .Italic = item.Italic,
                .Underline = item.Underline,
                .Strikeout = item.Strikeout,
                .ForeColor = item.ForeColor
            }
        End Sub

        ''' <summary>
        ''' Adds a new object built from the copied one to the current page, not to the page it was
        ''' copied from. The new object becomes the only selection.
        ''' </summary>
        Private Sub PasteEditableTextObject()
            If _copiedTextObject Is Nothing OrElse PageCount <= 0 Then Return
            CaptureUndoPoint("Dán văn bản", False)
            Dim pasted = New PdfTextObject With {
                .PageIndex = CurrentPageIndex,
                .Text = _copiedTextObject.Text,
                .XRatio = Math.Min(0.95, _copiedTextObject.XRatio + 0.02),
                .YRatio = Math.Min(0.95, _copiedTextObject.YRatio + 0.02),
                .WidthRatio = _copiedTextObject.WidthRatio,
                .HeightRatio = _copiedTextObject.HeightRatio,
                .Alignment = _copiedTextObject.Alignment,
                .FontName = _copiedTextObject.FontName,
                .FontSize = _copiedTextObject.FontSize,
                .Bold = _copiedTextObject.Bold,
                .Italic = _copiedTextObject.Italic,
                .Underline = _copiedTextObject.Underline,
                .Strikeout = _copiedTextObject.Strikeout,
                .ForeColor = _copiedTextObject.ForeColor
            }
            _editableTextObjects.Add(pasted)
            _selectedObjectIds.Clear()
            _selectedObjectIds.Add(pasted.Id)
            ' The primary selection is reset before _selectedTextObject is set, so the pasted item
            ' becomes the one the formatting commands act on.
            ResetPrimaryObjectSelection()
            _selectedTextObject = pasted
            DocumentSession.IsDirty = True
            RefreshObjectSelectionVisuals()
        End Sub

        ''' <summary>
        ''' A duplicate is a copy and then a paste, so it also replaces the clipboard field with
        ''' this item.
        ''' </summary>
        Private Sub DuplicateEditableTextObject(item As PdfTextObject)
            CopyEditableTextObject(item)
            PasteEditableTextObject()
        End Sub

        Public ReadOnly Property HasSelectedTextObject As Boolean
            Get
                Return _selectedTextObject IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' With nothing selected, the font and size properties report "Arial" and 12.
        ''' SelectedTextAlignment reports "Left" when nothing is selected or the alignment is blank.
        ''' </summary>
        Public ReadOnly Property SelectedTextFontName As String
            Get
                If _selectedTextObject IsNot Nothing Then Return _selectedTextObject.FontName
                Return "Arial"
            End Get
        End Property

        Public ReadOnly Property SelectedTextFontSize As Double
            Get
                If _selectedTextObject IsNot Nothing Then Return _selectedTextObject.FontSize
                Return 12
            End Get
        End Property

        Public ReadOnly Property SelectedTextAlignment As String
            Get
                If _selectedTextObject Is Nothing OrElse String.IsNullOrWhiteSpace(_selectedTextObject.Alignment) Then Return "Left"
                Return _selectedTextObject.Alignment
            End Get
        End Property

        ''' <summary>
        ''' Creates one PdfTextObject for each non-blank line of the page's embedded text,
        ''' positioned from PDFium character boxes. If no line gives a usable box, or any step
        ''' throws, it falls back to OCR with the raw page text as a language hint.
        ''' </summary>
        Private Sub EnsurePdfTextObjectsForPage(pageIndex As Integer)
            If _pdfDocument Is Nothing OrElse pageIndex < 0 OrElse pageIndex >= PageCount Then Return
            ' Any object already on the page stops extraction, including pasted or OCR ones. This
            ' makes the call cheap to repeat, and pages are processed at most once while they have
            ' objects.
            If _editableTextObjects.Any(Function(x) x IsNot Nothing AndAlso x.PageIndex = pageIndex) Then Return

            Dim extractedCount As Integer = 0
            Dim pageText As String = String.Empty

            Try
                ' Lấy chữ thật của PDF qua reflection, giữ tương thích với PdfiumViewer hiện tại.
                Dim pdfDocType = _pdfDocument.GetType()
                ' GetPdfText(Integer) is looked up by reflection. If the loaded PdfiumViewer build
                ' has no such method, the count stays 0 and the page goes to OCR.
                Dim getPdfTextMethod = pdfDocType.GetMethod("GetPdfText", New Type() {GetType(Integer)})
                If getPdfTextMethod IsNot Nothing Then
                    Dim textObj = TryCast(getPdfTextMethod.Invoke(_pdfDocument, New Object() {pageIndex}), String)
                    pageText = If(textObj, String.Empty)
                    If Not String.IsNullOrWhiteSpace(textObj) Then
                        Dim pageSize = _pdfDocument.PageSizes(pageIndex)
                        If pageSize.Width > 0 AndAlso pageSize.Height > 0 Then
                            ' CRLF and lone CR are both turned into LF before splitting, so every
                            ' line break counts as one character when the cursor steps forward.
                            Dim normalized = textObj.Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(13), ChrW(10))
                            Dim sourceCursor As Integer = 0
                            Dim rawLines = normalized.Split(ChrW(10))
                            For Each rawLine In rawLines
                                Dim lineText = rawLine.Trim()
                                ' Each line is searched for in the text as PDFium gave it, so the
                                ' offsets are PDFium's character indices, from the end of the
                                ' previous line, which keeps repeated lines mapped to their own
                                ' offsets. The +1 skips the line break. Example: for "ab\r\n  cd",
                                ' the second line is found at 4 and its two leading spaces give
                                ' trimmedIndex 6.
                                Dim sourceIndex = textObj.IndexOf(rawLine, sourceCursor, StringComparison.Ordinal)
                                If sourceIndex < 0 Then sourceIndex = sourceCursor
                                sourceCursor = Math.Min(textObj.Length, sourceIndex + rawLine.Length + 1)

                                If String.IsNullOrWhiteSpace(lineText) Then Continue For

                                Dim leadingSpaces = rawLine.Length - rawLine.TrimStart().Length
                                Dim trimmedIndex = sourceIndex + leadingSpaces

                                Dim lineCharRects = GetPdfTextRectsReflective(pageIndex, trimmedIndex, lineText.Length)
                                Dim lineRectF = UnionPdfTextRects(lineCharRects)
                                ' Lines with no measurable box, such as characters with no glyph
                                ' bounds, are skipped and produce no object.
                                If lineRectF.Width <= 0.5F OrElse lineRectF.Height <= 0.5F Then Continue For

                                ' Giữ toạ độ gốc thật của từng ký tự (in PDF units -> relative 0..1).
                                Dim sourceXRatio = Math.Max(0.0, Math.Min(1.0, lineRectF.X / pageSize.Width))
                                Dim sourceYRatio = Math.Max(0.0, Math.Min(1.0, lineRectF.Y / pageSize.Height))
                                Dim sourceWidthRatio = Math.Max(0.005, Math.Min(1.0, lineRectF.Width / pageSize.Width))
                                Dim sourceHeightRatio = Math.Max(0.005, Math.Min(1.0, lineRectF.Height / pageSize.Height))

                                Dim item = New PdfTextObject With {
                                    .PageIndex = pageIndex,
                                    .Text = lineText,
                                    .XRatio = Math.Max(0.0, Math.Min(1.0, lineRectF.X / pageSize.Width)),
                                    .YRatio = Math.Max(0.0, Math.Min(1.0, lineRectF.Y / pageSize.Height)),
                                    .WidthRatio = Math.Max(0.005, Math.Min(1.0, lineRectF.Width / pageSize.Width)),
                                    .HeightRatio = Math.Max(0.005, Math.Min(1.0, lineRectF.Height / pageSize.Height)),
                                    .FontName = DraviTec.Services.CjkTextSupport.ResolveFontName(lineText, "Arial"),
                                    .FontSize = Math.Max(6.0, Math.Min(72.0, lineRectF.Height * 0.78)),
                                    .ForeColor = Color.Black,
                                    .Role = "PdfOriginalText",
                                    .IsOriginalPdfText = True,
                                    .IsModified = False,
                                    .HasSourceBounds = True,
                                    .SourceXRatio = sourceXRatio,
                                    .SourceYRatio = sourceYRatio,
                                    .SourceWidthRatio = sourceWidthRatio,
                                    .SourceHeightRatio = sourceHeightRatio,
                                    .SourceEraseRects = NormalizePdfTextRects(lineCharRects, pageSize)
                                }
                                _editableTextObjects.Add(item)
                                extractedCount += 1
                            Next
                        End If
                    End If
                End If
            Catch
                ' Objects added before the exception stay in the list. The OCR call then returns
                ' at once because the page is no longer empty.
                extractedCount = 0
            End Try

            If extractedCount = 0 Then
                EnsureOcrTextObjectsForPage(pageIndex, pageText)
            Else
                RefreshEditableTextOverlays()
            End If
        End Sub


        ''' <summary>
        ''' Renders the page to a bitmap and runs line recognition on it. It adds the resulting
        ''' objects, or shows a message when the OCR data, a language or any recognized text is
        ''' missing.
        ''' </summary>
        Private Sub EnsureOcrTextObjectsForPage(pageIndex As Integer, Optional textHint As String = Nothing)
            If _pdfDocument Is Nothing OrElse pageIndex < 0 OrElse pageIndex >= PageCount Then Return
            If _editableTextObjects.Any(Function(x) x IsNot Nothing AndAlso x.PageIndex = pageIndex) Then Return

            Dim tessDataPath = PdfOcrService.FindTessDataPath()
            If String.IsNullOrWhiteSpace(tessDataPath) Then
                ShowCenteredInfo("OCR cho PDF scan", "Không tìm thấy dữ liệu OCR. Hãy tạo thư mục 'tessdata' cạnh DraviTec.exe và đặt các file vie.traineddata, eng.traineddata, chi_sim.traineddata, chi_tra.traineddata vào đó.")
                Return
            End If

            Dim sourceName = String.Empty
            Try
                If DocumentSession IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(DocumentSession.OriginalPath) Then sourceName = IO.Path.GetFileName(DocumentSession.OriginalPath)
            Catch
                sourceName = String.Empty
            End Try
            ' The language is chosen from the hint text joined with the document's file name. An
            ' empty result means no usable trained data was found.
            Dim availableLanguage = PdfOcrService.GetAvailableLanguages(tessDataPath, (If(textHint, String.Empty)) & " " & sourceName)
            If String.IsNullOrWhiteSpace(availableLanguage) Then
                ShowCenteredInfo("OCR cho PDF scan", "Thư mục tessdata chưa có file *.traineddata.")
                Return
            End If

            Dim previousCursor As Cursor = Cursor.Current
            Cursor.Current = Cursors.WaitCursor
            _pagePicture.Cursor = Cursors.WaitCursor
            Try
                Dim pageSize = _pdfDocument.PageSizes(pageIndex)
                ' The page is rendered at 180 DPI (points × 180 / 72). Example: a 595 x 842 pt
                ' page gives about 1487 x 2105 px.
                Dim renderWidth As Integer = Math.Max(1, CInt(pageSize.Width * 180.0F / 72.0F))
                Dim renderHeight As Integer = Math.Max(1, CInt(pageSize.Height * 180.0F / 72.0F))
                ' Both sides shrink by the same factor so that neither exceeds 4500 px, keeping
                ' the aspect ratio. Example: 5000 x 2000 px becomes 4500 x 1800.
                If renderWidth > 4500 OrElse renderHeight > 4500 Then
                    Dim scaleFix As Double = Math.Min(4500.0 / renderWidth, 4500.0 / renderHeight)
                    renderWidth = Math.Max(1, CInt(renderWidth * scaleFix))
                    renderHeight = Math.Max(1, CInt(renderHeight * scaleFix))
                End If

                Using rendered As Image = _pdfDocument.Render(pageIndex, renderWidth, renderHeight, 180.0F, 180.0F, PdfRenderFlags.Annotations)
                    ' The rendered image is copied into a Bitmap because the recognizer takes a
                    ' Bitmap. The same 180 DPI is passed on so the recognizer receives the render
                    ' resolution.
                    Using renderedBitmap As New Bitmap(rendered)
                        Dim ocrItems As List(Of PdfTextObject) = PdfOcrService.RecognizeLines(renderedBitmap, pageIndex, tessDataPath, availableLanguage, 180.0F)
                        If ocrItems.Count = 0 Then
                            ShowCenteredInfo("OCR cho PDF scan", "Không nhận diện được văn bản trên trang này.")
                            ' Returning inside the Using blocks still disposes both images and
                            ' runs the Finally that restores the cursor.
                            Return
                        End If
                        _editableTextObjects.AddRange(ocrItems)
                    End Using
                End Using

                RefreshEditableTextOverlays()
            Catch ex As SEHException
                ShowCenteredInfo("OCR cho PDF scan", BilingualUi.L("Tesseract native gặp lỗi khi OCR trang này. Chương trình đã chặn lỗi để không bị đóng.", "Tesseract 原生组件在 OCR 此页面时出错，程序已拦截该错误以避免退出。") & Environment.NewLine & BilingualUi.L("Hãy thử lại hoặc dùng OCR với ngôn ngữ phù hợp.", "请重试或选择合适的 OCR 语言。"))
            Catch ex As Exception
                ShowCenteredInfo("OCR cho PDF scan", "Không thể nhận dạng trang scan." & Environment.NewLine & ex.Message)
            Finally
                Cursor.Current = previousCursor
                ' The picture always goes back to the I-beam cursor, the cursor of edit-text mode
                ' that leads here.
                _pagePicture.Cursor = Cursors.IBeam
            End Try
        End Sub

        ''' <summary>
        ''' Unions the character boxes of a text range into one rectangle. The pageSize argument is
        ''' not used.
        ''' </summary>
        Private Function GetPdfTextBoundsReflective(pageIndex As Integer, startIndex As Integer, length As Integer, pageSize As SizeF) As RectangleF
            Return UnionPdfTextRects(GetPdfTextRectsReflective(pageIndex, startIndex, length))
        End Function

        ''' <summary>
        ''' Asks the PDF document for the boxes of a character range by reflection. It accepts
        ''' either a GetPdfTextBounds(Integer, Integer, Integer) overload or a single-parameter
        ''' overload whose parameter type has a constructor taking three Integers. Any failure gives
        ''' an empty list.
        ''' </summary>
        Private Function GetPdfTextRectsReflective(pageIndex As Integer, startIndex As Integer, length As Integer) As List(Of RectangleF)
            Dim rects As New List(Of RectangleF)()
            Try
                Dim pdfDocType = _pdfDocument.GetType()
                Dim boundsObj As Object = Nothing

                ' Methods are scanned in reflection order, and the first overload matching either
                ' shape is invoked.
                For Each method In pdfDocType.GetMethods()
                    If Not String.Equals(method.Name, "GetPdfTextBounds", StringComparison.Ordinal) Then Continue For
                    Dim parameters = method.GetParameters()
                    If parameters.Length = 3 AndAlso parameters(0).ParameterType Is GetType(Integer) AndAlso parameters(1).ParameterType Is GetType(Integer) AndAlso parameters(2).ParameterType Is GetType(Integer) Then
                        boundsObj = method.Invoke(_pdfDocument, New Object() {pageIndex, startIndex, length})
                        Exit For
                    ElseIf parameters.Length = 1 Then
                        Dim rangeCtor = parameters(0).ParameterType.GetConstructor(New Type() {GetType(Integer), GetType(Integer), GetType(Integer)})
                        If rangeCtor IsNot Nothing Then
                            Dim rangeObj = rangeCtor.Invoke(New Object() {pageIndex, startIndex, length})
                            boundsObj = method.Invoke(_pdfDocument, New Object() {rangeObj})
                            Exit For
                        End If
                    End If
                Next

                Dim boundsEnumerable = TryCast(boundsObj, IEnumerable)
                If boundsEnumerable Is Nothing Then Return rects

                For Each boundItem In boundsEnumerable
                    If boundItem Is Nothing Then Continue For
                    Dim itemType = boundItem.GetType()
                    ' Each box is read through Left/Top/Right/Bottom, falling back to X/Y and
                    ' Width/Height. This works whether the item type exposes edges or origin and
                    ' size.
                    Dim left = ReadDoubleProperty(boundItem, itemType, "Left", ReadDoubleProperty(boundItem, itemType, "X", 0.0))
                    Dim top = ReadDoubleProperty(boundItem, itemType, "Top", ReadDoubleProperty(boundItem, itemType, "Y", 0.0))
                    Dim right = ReadDoubleProperty(boundItem, itemType, "Right", left + ReadDoubleProperty(boundItem, itemType, "Width", 0.0))
                    Dim bottom = ReadDoubleProperty(boundItem, itemType, "Bottom", top + ReadDoubleProperty(boundItem, itemType, "Height", 0.0))
                    ' The edges are swapped when inverted, such as a bottom-up y axis where Bottom
                    ' < Top, so every stored rectangle has positive width and height.
                    If right < left Then
                        Dim temp = left
                        left = right
                        right = temp
                    End If
                    If bottom < top Then
                        Dim temp = top
                        top = bottom
                        bottom = temp
                    End If
                    Dim w = right - left
                    Dim h = bottom - top
                    ' Boxes 0.1 units or smaller in either direction are dropped, so spaces and
                    ' zero-width characters don't stretch a line's union.
                    If w > 0.1 AndAlso h > 0.1 Then rects.Add(New RectangleF(CSng(left), CSng(top), CSng(w), CSng(h)))
                Next
            Catch
                rects.Clear()
            End Try
            Return rects
        End Function

        ''' <summary>
        ''' Returns the smallest rectangle covering all boxes larger than 0.1 in both directions, or
        ''' RectangleF.Empty when none qualifies or the input is Nothing.
        ''' </summary>
        Private Shared Function UnionPdfTextRects(rectangles As IEnumerable(Of RectangleF)) As RectangleF
            If rectangles Is Nothing Then Return RectangleF.Empty
            Dim first = True
            Dim unionRect = RectangleF.Empty
            For Each rect In rectangles
                If rect.Width <= 0.1F OrElse rect.Height <= 0.1F Then Continue For
                If first Then
                    unionRect = rect
                    first = False
                Else
                    unionRect = RectangleF.Union(unionRect, rect)
                End If
            Next
            Return If(first, RectangleF.Empty, unionRect)
        End Function


        ''' <summary>
        ''' Turns PDF-unit rectangles into page ratios. Positions are clamped to 0..1 and sizes to
        ''' 0.0001..1, so a tiny box keeps a non-zero size. An invalid page size gives an empty
        ''' list.
        ''' </summary>
        Private Shared Function NormalizePdfTextRects(rectangles As IEnumerable(Of RectangleF), pageSize As SizeF) As List(Of RectangleF)
            Dim normalized As New List(Of RectangleF)()
            If rectangles Is Nothing OrElse pageSize.Width <= 0 OrElse pageSize.Height <= 0 Then Return normalized
            For Each rect In rectangles
                If rect.Width <= 0.1F OrElse rect.Height <= 0.1F Then Continue For
                Dim xRatio = CSng(Math.Max(0.0, Math.Min(1.0, CDbl(rect.X) / CDbl(pageSize.Width))))
                Dim yRatio = CSng(Math.Max(0.0, Math.Min(1.0, CDbl(rect.Y) / CDbl(pageSize.Height))))
                Dim widthRatio = CSng(Math.Max(0.0001, Math.Min(1.0, CDbl(rect.Width) / CDbl(pageSize.Width))))
                Dim heightRatio = CSng(Math.Max(0.0001, Math.Min(1.0, CDbl(rect.Height) / CDbl(pageSize.Height))))
                normalized.Add(New RectangleF(xRatio, yRatio, widthRatio, heightRatio))
            Next
            Return normalized
        End Function

        ''' <summary>
        ''' Returns the named public property converted to Double. When the property is missing or
        ''' can't be converted, it returns the fallback, which the caller has already computed
        ''' before the call.
        ''' </summary>
        Private Shared Function ReadDoubleProperty(instance As Object, instanceType As Type, propertyName As String, fallback As Double) As Double
            Try
                Dim prop = instanceType.GetProperty(propertyName)
                If prop Is Nothing Then Return fallback
                Return Convert.ToDouble(prop.GetValue(instance, Nothing))
            Catch
                Return fallback
            End Try
        End Function


        ''' <summary>
        ''' Returns the topmost text object on the current page under a picture point, ignoring
        ''' watermarks. The list is walked from the end, so the last-added object wins where objects
        ''' overlap.
        ''' </summary>
        Private Function HitTestEditableText(location As Point) As PdfTextObject
            If _pagePicture Is Nothing OrElse _pagePicture.Width <= 0 OrElse _pagePicture.Height <= 0 Then Return Nothing
            For i = _editableTextObjects.Count - 1 To 0 Step -1
                Dim item = _editableTextObjects(i)
                If item Is Nothing OrElse item.PageIndex <> CurrentPageIndex OrElse String.Equals(item.Role, "Watermark", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim x = CInt(item.XRatio * _pagePicture.Width)
                Dim y = CInt(item.YRatio * _pagePicture.Height)
                ' Hit boxes are at least 12 px on each side and padded by 3 px all round, so thin
                ' lines are still easy to hit. Example: a 0.01 x 0.005 object on an 800 x 1000
                ' picture is hit-tested as 18 x 18 px.
                Dim w = Math.Max(12, CInt(item.WidthRatio * _pagePicture.Width))
                Dim h = Math.Max(12, CInt(item.HeightRatio * _pagePicture.Height))
                Dim hit = New Rectangle(x - 3, y - 3, w + 6, h + 6)
                If hit.Contains(location) Then Return item
            Next
            Return Nothing
        End Function


        ''' <summary>
        ''' Double-clicking text in edit-text mode selects that object alone and opens the inline
        ''' editor on it.
        ''' </summary>
        Private Sub PagePicture_MouseDoubleClick(sender As Object, e As MouseEventArgs)
            If Not _editTextMode OrElse e.Button <> MouseButtons.Left Then Return
            Dim hit = HitTestEditableText(e.Location)
            If hit IsNot Nothing Then
                SelectEditableTextObject(hit, False)
                BeginInlineTextEdit(hit)
            End If
        End Sub


        ''' <summary>
        ''' Text is extracted, or OCR'd, for the current page before the selection is cleared, so
        ''' the overlays exist as soon as the mode starts.
        ''' </summary>
        Public Sub BeginEditTextMode()
            _editTextMode = True
            EnsurePdfTextObjectsForPage(CurrentPageIndex)
            ClearObjectSelection(True)
            _pagePicture.Cursor = Cursors.IBeam
            _viewerViewport.Cursor = Cursors.IBeam
        End Sub

        Public Sub CancelEditTextMode()
            _editTextMode = False
            ' An open inline editor is committed, not discarded, when the mode ends.
            If _inlineTextEditor IsNot Nothing Then FinishInlineTextEdit(True, False)
            ClearObjectSelection(True)
            _pagePicture.Cursor = Cursors.Default
            _viewerViewport.Cursor = Cursors.Default
        End Sub

        Public ReadOnly Property IsEditTextMode As Boolean
            Get
                Return _editTextMode
            End Get
        End Property

        ''' <summary>
        ''' Common path for formatting commands. It does nothing without a selection, captures one
        ''' undo point before the change, then marks the item and document modified and redraws the
        ''' overlays.
        ''' </summary>
        Private Sub UpdateSelectedTextObject(action As Action(Of PdfTextObject))
            If _selectedTextObject Is Nothing OrElse action Is Nothing Then Return
            CaptureUndoPoint("Định dạng văn bản", False)
            action(_selectedTextObject)
            _selectedTextObject.IsModified = True
            DocumentSession.IsDirty = True
            RefreshEditableTextOverlays()
        End Sub

        Public Sub ApplySelectedTextFont(fontName As String)
            If String.IsNullOrWhiteSpace(fontName) Then Return
            UpdateSelectedTextObject(Sub(item) item.FontName = fontName)
        End Sub

        Public Sub ApplySelectedTextSize(fontSize As Double)
            ' Sizes set through these commands are limited to 6..96 pt. Example: increasing a 96
            ' pt object leaves it at 96, and a 200 pt object made by resizing drops to 96 when
            ' changed here.
            Dim normalized = Math.Max(6.0, Math.Min(96.0, fontSize))
            UpdateSelectedTextObject(Sub(item) item.FontSize = normalized)
        End Sub

        Public Sub IncreaseSelectedTextSize()
            If _selectedTextObject Is Nothing Then Return
            ApplySelectedTextSize(_selectedTextObject.FontSize + 1)
        End Sub

        Public Sub DecreaseSelectedTextSize()
            If _selectedTextObject Is Nothing Then Return
            ApplySelectedTextSize(_selectedTextObject.FontSize - 1)
        End Sub

        Public Sub ToggleSelectedTextBold()
            UpdateSelectedTextObject(Sub(item) item.Bold = Not item.Bold)
        End Sub


    End Class

End Namespace
