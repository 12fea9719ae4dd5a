' Draws the sidebar's page thumbnails, handles page selection and the page context menu, and lets
' pages be reordered by drag and drop. CreatePageThumbnail renders each page into a fixed 180x215
' bitmap. Those bitmaps are cached in _thumbnailImages, which Pages_DrawItem scales into each
' owner-drawn list item and ClearThumbnailImages disposes. A left press records a drag origin, and
' Pages_MouseMove starts a drag carrying a PageDragPayload once the pointer leaves the system drag
' rectangle. Pages_DragOver keeps _pageDropIndex current so Pages_DrawItem can paint the insertion
' line, and Pages_DragDrop hands the indices to ReorderPagesByDrag. _syncingSelection stops
' Pages_SelectedIndexChanged from navigating while the selection is changed in code.
Imports System.Drawing.Drawing2D
Imports DraviTec.Services

Namespace Controls
Partial Public NotInheritable Class PdfDocumentView
    Inherits UserControl

        ''' <summary>
        ''' Always returns a new 180x215 bitmap that the caller owns. When there is no document or
        ''' the index is out of range, it returns a plain white bitmap instead of Nothing, so
        ''' callers can store and draw the result without a null check.
        ''' </summary>
        Private Function CreatePageThumbnail(pageIndex As Integer) As Image
            Dim thumbnailBitmap As Bitmap = New Bitmap(180, 215)
            Using thumbnailGraphics As Graphics = Graphics.FromImage(thumbnailBitmap)
                thumbnailGraphics.Clear(Color.White)
                thumbnailGraphics.SmoothingMode = SmoothingMode.HighQuality
                thumbnailGraphics.InterpolationMode = InterpolationMode.HighQualityBicubic
                thumbnailGraphics.PixelOffsetMode = PixelOffsetMode.HighQuality

                ' Returning here still disposes the Graphics through the Using block, and the
                ' bitmap has already been cleared to white.
                If _pdfDocument Is Nothing OrElse pageIndex < 0 OrElse pageIndex >= _pdfDocument.PageCount Then
                    Return thumbnailBitmap
                End If

                Dim pageSize = _pdfDocument.PageSizes(pageIndex)
                Dim thumbnailWidth = 168
                Dim thumbnailHeight = 203
                ' Fits the page into a 168x203 box, which leaves a 6px margin inside the bitmap,
                ' and keeps the aspect ratio. For a 612x792 page the scale is min(0.2745, 0.2563)
                ' = 0.2563, giving 157x203 drawn at x = (180-157)\2 = 11 and y = (215-203)\2 = 6.
                Dim renderScale = Math.Min(thumbnailWidth / pageSize.Width, thumbnailHeight / pageSize.Height)
                ' Math.Max keeps each rendered dimension at least 1 pixel, so an extremely thin
                ' page still gives a valid render size.
                Dim renderWidth = Math.Max(1, CInt(pageSize.Width * renderScale))
                Dim renderHeight = Math.Max(1, CInt(pageSize.Height * renderScale))
                Dim x = (180 - renderWidth) \ 2
                Dim y = (215 - renderHeight) \ 2

                ' Renders directly at the target pixel size, so DrawImage copies pixels without
                ' rescaling. The rendered bitmap is disposed once it has been copied into the
                ' thumbnail.
                Using pageBitmap = _pdfDocument.Render(pageIndex, renderWidth, renderHeight, 96, 96, PdfiumViewer.PdfRenderFlags.Annotations)
                    thumbnailGraphics.DrawImage(pageBitmap, New Rectangle(x, y, renderWidth, renderHeight))
                End Using
            End Using
            Return thumbnailBitmap
        End Function

        ''' <summary>
        ''' Paints one owner-drawn list item from the cached _thumbnailImages and never renders a
        ''' page here. The item's height comes from _pages.ItemHeight, which SetThumbnailSize
        ''' controls.
        ''' </summary>
        Private Sub Pages_DrawItem(sender As Object, e As DrawItemEventArgs)
            If e.Index < 0 OrElse e.Index >= _pages.Items.Count Then
                Return
            End If

            Dim canvas = e.Graphics
            canvas.SmoothingMode = SmoothingMode.AntiAlias
            canvas.InterpolationMode = InterpolationMode.HighQualityBicubic
            canvas.PixelOffsetMode = PixelOffsetMode.HighQuality
            Dim isSelected = (e.State And DrawItemState.Selected) = DrawItemState.Selected

            ' The background is filled before the cache check, so an item without a cached image
            ' is still cleared to the sidebar colour.
            Using background As New SolidBrush(SidebarBackColor)
                canvas.FillRectangle(background, e.Bounds)
            End Using

            ' When the thumbnail is missing, the item stays blank: the label and the drop line are
            ' not drawn either.
            If e.Index >= _thumbnailImages.Count OrElse _thumbnailImages(e.Index) Is Nothing Then
                Return
            End If

            Dim thumbnail = _thumbnailImages(e.Index)
            Dim sideMargin = 13
            Dim topMargin = 7
            Dim labelHeight = 27
            ' Layout uses 13px side margins, a 7px top margin, a 27px label band and a 5px gap.
            ' Example: bounds 200x215 leave 174x176. For a 180x215 thumbnail the scale is
            ' min(0.967, 0.819) = 0.819, which draws the page at 147x176.
            Dim availableWidth = Math.Max(1, e.Bounds.Width - sideMargin * 2)
            Dim availableHeight = Math.Max(1, e.Bounds.Height - topMargin - labelHeight - 5)
            Dim drawScale = Math.Min(availableWidth / thumbnail.Width, availableHeight / thumbnail.Height)
            Dim drawWidth = Math.Max(1, CInt(thumbnail.Width * drawScale))
            Dim drawHeight = Math.Max(1, CInt(thumbnail.Height * drawScale))

            ' A selected page is drawn 3x4 pixels larger, capped at the available area, so it
            ' stands out without overlapping the label.
            If isSelected Then
                drawWidth = Math.Min(availableWidth, drawWidth + 3)
                drawHeight = Math.Min(availableHeight, drawHeight + 4)
            End If

            ' The page is centred horizontally and pinned to the top margin. The label rectangle
            ' below is positioned from pageRect.Bottom, so the label follows whatever height was
            ' drawn.
            Dim pageRect = New Rectangle(e.Bounds.Left + (e.Bounds.Width - drawWidth) \ 2, e.Bounds.Top + topMargin, drawWidth, drawHeight)

            ' Draws a faint translucent shadow offset 3px down and right. It is drawn before the
            ' image so the image covers the overlapping part.
            Using shadow As New SolidBrush(Color.FromArgb(18, 0, 0, 0))
                canvas.FillRectangle(shadow, pageRect.Left + 3, pageRect.Top + 3, pageRect.Width, pageRect.Height)
            End Using

            canvas.DrawImage(thumbnail, pageRect)

            Using border As New Pen(If(isSelected, Color.FromArgb(70, 145, 215), Color.FromArgb(205, 210, 218)), 1)
                ' Subtracting 1 from width and height keeps the 1px pen inside pageRect.
                canvas.DrawRectangle(border, pageRect.Left, pageRect.Top, pageRect.Width - 1, pageRect.Height - 1)
            End Using

            Dim labelRect = New Rectangle(e.Bounds.Left, pageRect.Bottom + 2, e.Bounds.Width, labelHeight)
            Using labelFont As New Font("Segoe UI", 9, If(isSelected, FontStyle.Bold, FontStyle.Regular))
                TextRenderer.DrawText(
                    canvas,
                    "Trang " & (e.Index + 1).ToString(),
                    labelFont,
                    labelRect,
                    If(isSelected, Color.FromArgb(0, 84, 153), TextPrimary),
                    TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine
                )
            End Using

            ' _pageDropIndex is a gap index from 0 to Items.Count, with -1 meaning no marker. The
            ' gap before item i is drawn at the top of item i, and the gap after the last item
            ' (Count) is drawn at the bottom of the last item.
            If _pageDragActive Then
                Dim dropLineY = -1
                If _pageDropIndex = e.Index Then
                    dropLineY = e.Bounds.Top + 1
                ElseIf _pageDropIndex = _pages.Items.Count AndAlso e.Index = _pages.Items.Count - 1 Then
                    dropLineY = e.Bounds.Bottom - 2
                End If

                If dropLineY >= 0 Then
                    Using dropPen As New Pen(AccentColor, 3)
                        canvas.DrawLine(dropPen, e.Bounds.Left + 8, dropLineY, e.Bounds.Right - 9, dropLineY)
                    End Using
                End If
            End If
        End Sub

        ''' <summary>
        ''' Invalidate repaints the selection styling of every item. Navigation is skipped while
        ''' _syncingSelection is set, because Pages_MouseDown calls ShowPage itself after changing
        ''' the selection.
        ''' </summary>
        Private Sub Pages_SelectedIndexChanged(sender As Object, e As EventArgs)
            _pages.Invalidate()

            If Not _syncingSelection AndAlso _pages.SelectedIndex >= 0 Then
                ShowPage(_pages.SelectedIndex, True)
            End If
        End Sub
        ''' <summary>
        ''' Builds a new ascending list on every call, so callers such as GetTargetPageIndices can
        ''' change it without touching the list box.
        ''' </summary>
        Public ReadOnly Property SelectedPageIndices() As List(Of Integer)
            Get
                Dim indices As New List(Of Integer)()
                For Each selectedIndex As Integer In _pages.SelectedIndices
                    indices.Add(selectedIndex)
                Next

                indices.Sort()
                Return indices
            End Get
        End Property

        ''' <summary>
        ''' Falls back to the current page when nothing is selected, so the result is empty only
        ''' when the document has no pages.
        ''' </summary>
        Private Function GetTargetPageIndices() As List(Of Integer)
            Dim indices = SelectedPageIndices
            If indices.Count = 0 AndAlso PageCount > 0 Then
                indices.Add(CurrentPageIndex)
            End If

            Return indices
        End Function

        ''' <summary>
        ''' Converts 0-based indices into sorted 1-based page numbers. For example, {4, 0, 2} gives
        ''' "3 trang (1, 3, 5)", {0} gives "Trang 1", and an empty input gives an empty string.
        ''' Duplicate indices are kept and counted.
        ''' </summary>
        Private Function FormatPageSelection(pageIndices As IEnumerable(Of Integer)) As String
            Dim displayedPages = pageIndices.Select(Function(index) index + 1).OrderBy(Function(pageNumber) pageNumber).ToList()
            If displayedPages.Count = 0 Then
                Return String.Empty
            End If

            If displayedPages.Count = 1 Then
                Return "Trang " & displayedPages(0).ToString()
            End If

            Return displayedPages.Count.ToString() & " trang (" & String.Join(", ", displayedPages.Select(Function(pageNumber) pageNumber.ToString())) & ")"
        End Function
        ''' <summary>
        ''' The list owns the bitmaps from CreatePageThumbnail, so each one is disposed before the
        ''' list is cleared. Nothing entries are skipped.
        ''' </summary>
        Private Sub ClearThumbnailImages()
            For Each thumbnail In _thumbnailImages
                If thumbnail IsNot Nothing Then
                    thumbnail.Dispose()
                End If
            Next

            _thumbnailImages.Clear()
        End Sub
    ''' <summary>
    ''' Clamps the item height to the range 120–245. The cached bitmaps are not re-rendered;
    ''' Pages_DrawItem rescales them to the new item bounds on the next paint.
    ''' </summary>
    Private Sub SetThumbnailSize(itemHeight As Integer)
        _pages.ItemHeight = Math.Max(120, Math.Min(245, itemHeight))
        _pages.Invalidate()
    End Sub

    ''' <summary>
    ''' The Vietnamese strings passed to CreateMenuItem and stored in Tag are the keys that
    ''' PageContextMenu_Opening compares through BilingualUi.Key. Renaming an entry therefore means
    ''' changing both places.
    ''' </summary>
    Private Sub BuildPageContextMenu()
        ConfigureContextMenu(_pageContextMenu)
        Dim copyItem = CreateMenuItem("Sao chép", FluentMenuIcon.Copy, Nothing)
        AddHandler copyItem.Click, Sub(sender, e)
                                       ' Copy stores only an index, not page content. Paste
                                       ' therefore duplicates whatever page sits at that index
                                       ' when paste runs, and that page can differ after other
                                       ' edits.
                                       _copiedPageIndex = CurrentPageIndex
                                   End Sub

        Dim pasteItem = CreateMenuItem("Dán", FluentMenuIcon.Paste, Nothing)
        AddHandler pasteItem.Click, Sub(sender, e)
                                        ' If the stored index no longer fits the document, for
                                        ' example after pages were deleted, paste does nothing.
                                        If _copiedPageIndex < 0 OrElse _copiedPageIndex >= PageCount Then
                                            Return
                                        End If

                                        Dim sourcePageIndex = _copiedPageIndex
                                        Dim insertIndex = CurrentPageIndex
                                        Try
                                            ' The steps run in a fixed order: record the undo
                                            ' point before the change, release the open document
                                            ' so the working file can be written, insert the copy,
                                            ' then shift the page-bound objects after insertIndex
                                            ' by one page.
                                            CaptureUndoPoint("Dán trang", True)
                                            ReleasePdfDocumentForWrite()
                                            PdfPageService.InsertPageCopy(DocumentSession.WorkingPath, sourcePageIndex, insertIndex)
                                            ShiftObjectsAfterPage(insertIndex, 1)
                                            DocumentSession.IsDirty = True
                                            DocumentSession.CurrentPageIndex = insertIndex + 1
                                        Catch ex As Exception
                                            MessageBox.Show(Me, BilingualUi.L("Không thể dán trang.", "无法粘贴页面。") & Environment.NewLine & ex.Message, "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        Finally
                                            ' ReloadDocument runs in Finally because the document
                                            ' was released before the write, so it must be
                                            ' reopened whether or not the insert failed.
                                            ReloadDocument()
                                        End Try
                                    End Sub

        Dim insertBlank = CreateMenuItem("Chèn trang trắng", FluentMenuIcon.InsertPage, Nothing)
        AddHandler insertBlank.Click, Sub(sender, e) InsertBlankPageAfterCurrent()

        Dim duplicate = CreateMenuItem("Nhân bản trang", FluentMenuIcon.Duplicate, Nothing)
        AddHandler duplicate.Click, Sub(sender, e) DuplicateCurrentPage()

        Dim sizeItem = CreateMenuItem("Đặt khổ giấy", FluentMenuIcon.PageSize, Nothing)
        AddHandler sizeItem.Click, Sub(sender, e) SetCurrentPageSizeDialog()

        Dim printItem = CreateMenuItem("In trang...", FluentMenuIcon.Print, Nothing)
        AddHandler printItem.Click, Sub(sender, e) PrintCurrentPage()

        Dim crop = CreateMenuItem("Cắt trang...", FluentMenuIcon.Crop, Nothing)
        AddHandler crop.Click, Sub(sender, e) CropCurrentPageDialog()
        ' This entry is built without an icon. Its Tag holds the key text so that BilingualUi can
        ' look it up like the other entries.
        Dim scalePageContent = New ToolStripMenuItem(BilingualUi.T("Thu gọn nội dung trang...")) With {.Tag = "Thu gọn nội dung trang..."}
        AddHandler scalePageContent.Click, Sub(sender, e) StartPageContentScaleMode()

        Dim delete = CreateMenuItem("Xóa trang...", FluentMenuIcon.Delete, Color.FromArgb(190, 42, 42))
        AddHandler delete.Click, Sub(sender, e) DeleteCurrentPage()

        Dim extract = CreateMenuItem("Trích xuất trang...", FluentMenuIcon.Extract, Nothing)
        AddHandler extract.Click, AddressOf ExtractSelectedPage
        Dim ocr = CreateMenuItem("Nhận dạng OCR trang...", FluentMenuIcon.Ocr, Nothing)
        ' The OCR entry and both redaction entries are disabled here. PageContextMenu_Opening
        ' skips their keys, so they stay disabled every time the menu opens.
        ocr.Enabled = False

        Dim rotate = CreateMenuItem("Xoay trang...", FluentMenuIcon.Rotate, Nothing)
        Dim rotateLeft = CreateMenuItem("Xoay trái 90°", FluentMenuIcon.RotateLeft, Nothing)
        Dim rotateRight = CreateMenuItem("Xoay phải 90°", FluentMenuIcon.RotateRight, Nothing)
        AddHandler rotateLeft.Click, Sub(sender, e) RotateCurrent(False)
        AddHandler rotateRight.Click, Sub(sender, e) RotateCurrent(True)
        rotate.DropDownItems.Add(rotateLeft)
        rotate.DropDownItems.Add(rotateRight)

        Dim redact = CreateMenuItem("Che nội dung trang", FluentMenuIcon.Redact, Nothing)
        redact.Enabled = False
        Dim redactRange = CreateMenuItem("Che nội dung theo phạm vi trang...", FluentMenuIcon.RedactRange, Nothing)
        redactRange.Enabled = False

        Dim thumbnails = CreateMenuItem("Hình thu nhỏ", FluentMenuIcon.Thumbnails, Nothing)
        Dim smallSize = New ToolStripMenuItem(BilingualUi.T("Nhỏ")) With {.Tag = "Nhỏ"}
        Dim mediumSize = New ToolStripMenuItem(BilingualUi.T("Vừa")) With {.Tag = "Vừa"}
        Dim largeSize = New ToolStripMenuItem(BilingualUi.T("Lớn")) With {.Tag = "Lớn"}
        ' The Small, Medium and Large choices map to item heights of 180, 215 and 245, all inside
        ' SetThumbnailSize's clamp.
        AddHandler smallSize.Click, Sub(sender, e) SetThumbnailSize(180)
        AddHandler mediumSize.Click, Sub(sender, e) SetThumbnailSize(215)
        AddHandler largeSize.Click, Sub(sender, e) SetThumbnailSize(245)
        thumbnails.DropDownItems.Add(smallSize)
        thumbnails.DropDownItems.Add(mediumSize)
        thumbnails.DropDownItems.Add(largeSize)

        _pageContextMenu.Items.Add(copyItem)
        _pageContextMenu.Items.Add(pasteItem)
        _pageContextMenu.Items.Add(New ToolStripSeparator())
        _pageContextMenu.Items.Add(insertBlank)
        _pageContextMenu.Items.Add(duplicate)
        _pageContextMenu.Items.Add(sizeItem)
        _pageContextMenu.Items.Add(New ToolStripSeparator())
        _pageContextMenu.Items.Add(printItem)
        _pageContextMenu.Items.Add(New ToolStripSeparator())
        _pageContextMenu.Items.Add(crop)
        _pageContextMenu.Items.Add(scalePageContent)
        _pageContextMenu.Items.Add(New ToolStripSeparator())
        _pageContextMenu.Items.Add(delete)
        _pageContextMenu.Items.Add(extract)
        _pageContextMenu.Items.Add(ocr)
        _pageContextMenu.Items.Add(rotate)
        _pageContextMenu.Items.Add(New ToolStripSeparator())
        _pageContextMenu.Items.Add(redact)
        _pageContextMenu.Items.Add(redactRange)
        _pageContextMenu.Items.Add(New ToolStripSeparator())
        _pageContextMenu.Items.Add(thumbnails)
        ' Apply runs only after every item has been added to the menu.
        BilingualUi.Apply(_pageContextMenu)

        AddHandler _pageContextMenu.Opening, AddressOf PageContextMenu_Opening
    End Sub
    ''' <summary>
    ''' Runs each time the menu opens. Paste is enabled only when there are pages and the copied
    ''' index is still in range. The three skipped keys keep their current state, and every other
    ''' top-level menu item follows hasPages. Only top-level items are visited; submenu entries are
    ''' not changed individually.
    ''' </summary>
    Private Sub PageContextMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim hasPages = PageCount > 0
        For Each item As ToolStripItem In _pageContextMenu.Items
            Dim menuItem = TryCast(item, ToolStripMenuItem)
            If menuItem Is Nothing Then
                Continue For
            End If

            If BilingualUi.Key(menuItem) = "Dán" Then
                menuItem.Enabled = hasPages AndAlso _copiedPageIndex >= 0 AndAlso _copiedPageIndex < PageCount
            ElseIf BilingualUi.Key(menuItem) <> "Nhận dạng OCR trang..." AndAlso BilingualUi.Key(menuItem) <> "Che nội dung trang" AndAlso BilingualUi.Key(menuItem) <> "Che nội dung theo phạm vi trang..." Then
                menuItem.Enabled = hasPages
            End If
        Next
    End Sub

        ''' <summary>
        ''' A left press only records the drag origin and resets the marker, then leaves selection
        ''' to the list box. A right press on an unselected item replaces the selection with that
        ''' item and shows its page. A right press on an already selected item keeps a
        ''' multi-selection, so the menu acts on all of it.
        ''' </summary>
        Private Sub Pages_MouseDown(sender As Object, e As MouseEventArgs)
            Dim clickedIndex = _pages.IndexFromPoint(e.Location)

            If e.Button = MouseButtons.Left Then
                _pageDragStartIndex = clickedIndex
                _pageDragStartPoint = e.Location
                _pageDropIndex = -1
                Return
            End If

            If clickedIndex >= 0 AndAlso clickedIndex < _pages.Items.Count AndAlso e.Button = MouseButtons.Right Then
                If Not _pages.SelectedIndices.Contains(clickedIndex) Then
                    ' _syncingSelection is held true while the selection changes, so
                    ' Pages_SelectedIndexChanged does not navigate. ShowPage is then called once,
                    ' explicitly, below.
                    _syncingSelection = True
                    Try
                        _pages.ClearSelected()
                        _pages.SetSelected(clickedIndex, True)
                    Finally
                        _syncingSelection = False
                    End Try
                    ShowPage(clickedIndex, True)
                End If

                _pages.Invalidate()
                _pageContextMenu.Show(_pages, e.Location)
            End If
        End Sub

        Private Sub Pages_MouseMove(sender As Object, e As MouseEventArgs)
            ' A drag can start only while the left button is held, the recorded origin is a valid
            ' item, and no drag is already running. This allows one drag per press.
            If e.Button = MouseButtons.Left AndAlso _pageDragStartIndex >= 0 AndAlso _pageDragStartIndex < _pages.Items.Count AndAlso Not _pageDragActive Then
                Dim dragSize = SystemInformation.DragSize
                ' The rectangle has the system DragSize and is centred on the press point. Small
                ' pointer jitter during an ordinary click stays inside it and does not start a
                ' drag.
                Dim dragBounds = New Rectangle(_pageDragStartPoint.X - dragSize.Width \ 2, _pageDragStartPoint.Y - dragSize.Height \ 2, dragSize.Width, dragSize.Height)

                If Not dragBounds.Contains(e.Location) Then
                    Dim sourceIndices As New List(Of Integer)()
                    For Each selectedIndex As Integer In _pages.SelectedIndices
                        sourceIndices.Add(selectedIndex)
                    Next

                    ' If the pressed item is not part of the selection, only that page is dragged;
                    ' otherwise the whole selection is dragged.
                    If Not sourceIndices.Contains(_pageDragStartIndex) Then
                        sourceIndices.Clear()
                        sourceIndices.Add(_pageDragStartIndex)
                    End If

                    If sourceIndices.Count = 0 Then
                        Return
                    End If

                    ' The insertion marker starts at the gap before the pressed item.
                    _pageDragActive = True
                    _pageDropIndex = _pageDragStartIndex
                    _pages.Invalidate()

                    Try
                        Dim payload = New PageDragPayload(sourceIndices)
                        ' DoDragDrop blocks until the drop completes or is cancelled, and the
                        ' DragOver and DragDrop handlers run inside it. Finally then resets all
                        ' drag state whatever the outcome.
                        _pages.DoDragDrop(payload, DragDropEffects.Move)
                    Finally
                        _pageDragActive = False
                        _pageDropIndex = -1
                        _pageDragStartIndex = -1
                        _pages.Invalidate()
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Releasing the left button clears the origin, so a later move cannot start a drag from a
        ''' stale press.
        ''' </summary>
        Private Sub Pages_MouseUp(sender As Object, e As MouseEventArgs)
            If e.Button = MouseButtons.Left Then
                _pageDragStartIndex = -1
                _pageDragStartPoint = Point.Empty
            End If
        End Sub

        ''' <summary>
        ''' Only a PageDragPayload is accepted, so data dragged from anywhere else shows the no-drop
        ''' effect.
        ''' </summary>
        Private Sub Pages_DragEnter(sender As Object, e As DragEventArgs)
            If e.Data IsNot Nothing AndAlso e.Data.GetDataPresent(GetType(PageDragPayload)) Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        End Sub

        ''' <summary>
        ''' Screen coordinates are converted to list coordinates. The list is repainted only when
        ''' the gap index changes, not on every mouse move.
        ''' </summary>
        Private Sub Pages_DragOver(sender As Object, e As DragEventArgs)
            If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(GetType(PageDragPayload)) Then
                e.Effect = DragDropEffects.None
                Return
            End If

            e.Effect = DragDropEffects.Move
            Dim clientPoint = _pages.PointToClient(New Point(e.X, e.Y))
            Dim dropIndex = CalculatePageDropIndex(clientPoint)
            If dropIndex <> _pageDropIndex Then
                _pageDropIndex = dropIndex
                _pages.Invalidate()
            End If

            AutoScrollPageListDuringDrag(clientPoint)
        End Sub

        ''' <summary>
        ''' The target gap is recomputed from the actual drop point rather than read from
        ''' _pageDropIndex.
        ''' </summary>
        Private Sub Pages_DragDrop(sender As Object, e As DragEventArgs)
            If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(GetType(PageDragPayload)) Then
                Return
            End If

            Dim payload = TryCast(e.Data.GetData(GetType(PageDragPayload)), PageDragPayload)
            If payload Is Nothing OrElse payload.SourceIndices Is Nothing OrElse payload.SourceIndices.Length = 0 Then
                Return
            End If

            Dim clientPoint = _pages.PointToClient(New Point(e.X, e.Y))
            Dim targetIndex = CalculatePageDropIndex(clientPoint)
            ReorderPagesByDrag(payload.SourceIndices, targetIndex)
        End Sub

        ''' <summary>
        ''' Only the marker is cleared here. _pageDragActive stays true until DoDragDrop returns in
        ''' Pages_MouseMove.
        ''' </summary>
        Private Sub Pages_DragLeave(sender As Object, e As EventArgs)
            _pageDropIndex = -1
            _pages.Invalidate()
        End Sub

        ''' <summary>
        ''' Returns a gap index from 0 to Items.Count. Over an item, the upper half means before it
        ''' and the lower half means after it. Off the items, a point at or above the top edge gives
        ''' 0 and any other point gives Count. Example: with ItemHeight 215 and TopIndex 2, a point
        ''' at y = 300 is over item 3, whose centre is 322, so the result is 3; a point at y = 330
        ''' gives 4.
        ''' </summary>
        Private Function CalculatePageDropIndex(clientPoint As Point) As Integer
            If _pages.Items.Count = 0 Then
                Return 0
            End If

            Dim hoverIndex = _pages.IndexFromPoint(clientPoint)
            If hoverIndex < 0 Then
                Return If(clientPoint.Y <= 0, 0, _pages.Items.Count)
            End If

            ' The centre is computed from the item's offset from TopIndex, which relies on every
            ' item having the same height.
            Dim itemCenterY = (hoverIndex - _pages.TopIndex) * _pages.ItemHeight + _pages.ItemHeight \ 2
            If clientPoint.Y >= itemCenterY Then
                Return Math.Min(_pages.Items.Count, hoverIndex + 1)
            End If

            Return hoverIndex
        End Function

        ''' <summary>
        ''' Scrolls one item per DragOver call while the pointer is within 32px of the top or bottom
        ''' edge. Because DragOver keeps firing while the pointer hovers there, scrolling continues
        ''' at that pace.
        ''' </summary>
        Private Sub AutoScrollPageListDuringDrag(clientPoint As Point)
            If _pages.Items.Count = 0 Then
                Return
            End If

            Dim targetTopIndex = _pages.TopIndex
            If clientPoint.Y < 32 AndAlso _pages.TopIndex > 0 Then
                targetTopIndex = _pages.TopIndex - 1
            ElseIf clientPoint.Y > _pages.ClientSize.Height - 32 Then
                ' maximumTopIndex stops scrolling once the last items fill the view. Example: a
                ' 600px-high list with 215px items shows 2 items, so with 10 pages the highest top
                ' index is 8.
                Dim visibleItems = Math.Max(1, _pages.ClientSize.Height \ Math.Max(1, _pages.ItemHeight))
                Dim maximumTopIndex = Math.Max(0, _pages.Items.Count - visibleItems)
                If _pages.TopIndex < maximumTopIndex Then
                    targetTopIndex = _pages.TopIndex + 1
                End If
            End If

            If targetTopIndex <> _pages.TopIndex Then
                _pages.TopIndex = targetTopIndex
                _pages.Invalidate()
            End If
        End Sub
    End Class
End Namespace
