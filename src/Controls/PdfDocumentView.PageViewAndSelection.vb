' Keeps the on-screen PDF page, the page list and the editable-object selection in step with the
' working file in DocumentSession. UndoLastAction copies a snapshot's PDF backup over the working
' file, restores the object lists and settings, and then calls ReloadDocument, which reopens the
' file and hands off to ShowPage. ShowPage clamps the index, clears per-page state, syncs the
' thumbnail list and calls RenderCurrentPage; that method sizes the page from the fit mode, places
' it with AdjustPagePosition and refreshes the overlays. Selection is a set of object ids across
' text, image and shape objects, plus at most one primary object. Group resize handles are rebuilt
' from that set on each render and each selection change.
Imports System.IO
Imports DraviTec.Models
Imports DraviTec.Services
Imports PdfiumViewer

Namespace Controls
Partial Public NotInheritable Class PdfDocumentView
    Inherits UserControl

    ''' <summary>
    ''' Returns True when an open inline text edit was closed or a snapshot was applied, and False
    ''' only when the history is empty. An open inline editor counts as the whole undo step and
    ''' leaves the history untouched.
    ''' </summary>
    Public Function UndoLastAction() As Boolean
        If _inlineTextEditor IsNot Nothing Then
            FinishInlineTextEdit(False, False)
            Return True
        End If

        If _undoHistory.Count = 0 Then
            Return False
        End If

        ' The last entry is the most recent one. It is removed before restoring, so it is gone
        ' from the history even if the restore throws.
        Dim snapshot As UndoSnapshot = _undoHistory(_undoHistory.Count - 1)
        _undoHistory.RemoveAt(_undoHistory.Count - 1)
        ' Raised only while the restore runs, and cleared in Finally even if the file copy or the
        ' reload throws.
        _restoringUndo = True
        Try
            ' Without a usable backup path the working PDF is left as it is, and only the object
            ' lists and settings below are restored.
            If Not String.IsNullOrWhiteSpace(snapshot.PdfBackupPath) AndAlso File.Exists(snapshot.PdfBackupPath) Then
                ' Disposes the rendered page and the loaded document before the working file is
                ' overwritten; ReloadDocument opens the file again further down.
                ReleasePdfDocumentForWrite()
                File.Copy(snapshot.PdfBackupPath, DocumentSession.WorkingPath, True)
            End If

            ' Passing False skips the overlay refresh but still raises the selection events,
            ' because the object lists are replaced right after.
            ClearObjectSelection(False)
            _editableTextObjects.Clear()
            _editableTextObjects.AddRange(snapshot.TextObjects.Select(Function(item) CloneTextObject(item)))
            _editableImageObjects.Clear()
            _editableImageObjects.AddRange(snapshot.ImageObjects.Select(Function(item) CloneImageObject(item)))
            _shapeObjects.Clear()
            _shapeObjects.AddRange(snapshot.ShapeObjects.Select(Function(item) CloneShapeObject(item)))

            _headerText = snapshot.HeaderText
            _footerText = snapshot.FooterText
            _headerAlignment = snapshot.HeaderAlignment
            _footerAlignment = snapshot.FooterAlignment
            _headerTopMm = snapshot.HeaderTopMm
            _footerBottomMm = snapshot.FooterBottomMm
            _headerFooterFontSize = snapshot.HeaderFooterFontSize
            _footerPageNumber = snapshot.FooterPageNumber
            _pageNumberFormat = snapshot.PageNumberFormat
            _copiedPageIndex = snapshot.CopiedPageIndex
            _shapeStrokeColor = snapshot.ShapeStrokeColor
            _shapeFillColor = snapshot.ShapeFillColor
            _shapeStrokeWidth = snapshot.ShapeStrokeWidth
            _shapeStrokeStyle = snapshot.ShapeStrokeStyle
            _textColor = snapshot.TextColor
            _editTextMode = snapshot.EditTextMode

            ' The snapshot's dirty flag is kept only if the save generation has not changed since
            ' it was taken. Otherwise the restored content differs from what was last saved, so it
            ' is marked dirty.
            DocumentSession.IsDirty = If(snapshot.SaveGeneration = _saveGeneration, snapshot.IsDirty, True)
            DocumentSession.CurrentPageIndex = snapshot.CurrentPageIndex
            ' Reopens the restored file on the saved page. It also resets the view to fit-page at
            ' manual scale 1.0.
            ReloadDocument()

            If _editTextMode Then
                _pagePicture.Cursor = Cursors.IBeam
                _viewerViewport.Cursor = Cursors.IBeam
            Else
                _pagePicture.Cursor = Cursors.Default
                _viewerViewport.Cursor = Cursors.Default
            End If

            Return True
        Finally
            _restoringUndo = False
            ' Runs after every restore attempt. The snapshot has already been taken out of the
            ' history, so its backup file has no further use.
            DeleteUndoBackup(snapshot)
        End Try
    End Function

    ''' <summary>
    ''' Reopens DocumentSession.WorkingPath and shows the session's page, clamped to the new page
    ''' count. For example, a saved index of 9 in a 5-page file shows index 4. A file with no pages
    ''' clears the list and the image, sets the index to 0 and raises no PageChanged.
    ''' </summary>
    Public Sub ReloadDocument()
        Dim targetPage As Integer = Math.Max(0, DocumentSession.CurrentPageIndex)

        If _pageContentScaleMode Then
            ExitPageContentScaleMode(False)
        End If

        ' The old bitmap and document are released before the new document replaces them in the
        ' same field.
        DisposeRenderedPage()
        If _pdfDocument IsNot Nothing Then
            _pdfDocument.Dispose()
            _pdfDocument = Nothing
        End If

        _pdfDocument = PdfiumDocumentLoader.Load(DocumentSession.WorkingPath)

        If _pdfDocument.PageCount <= 0 Then
            _currentPageIndex = 0
            ClearThumbnailImages()
            _pages.Items.Clear()
            _pagePicture.Image = Nothing
            Return
        End If

        _currentPageIndex = Math.Min(targetPage, _pdfDocument.PageCount - 1)
        PopulatePages(_pdfDocument.PageCount, _currentPageIndex)
        _fitMode = ViewerFitMode.FitPageMode
        _manualScale = 1.0
        ShowPage(_currentPageIndex, True)
    End Sub

    ''' <summary>
    ''' Clamps pageIndex into the document, so callers may pass out-of-range values. The checks
    ''' against the old _currentPageIndex must run before it is overwritten. Content scale mode is
    ''' left and the selection is cleared only when the page really changes, because selection and
    ''' overlays are filtered by the current page.
    ''' </summary>
    Private Sub ShowPage(pageIndex As Integer, resetScroll As Boolean)
        If _pdfDocument Is Nothing OrElse _pdfDocument.PageCount = 0 Then
            Return
        End If

        pageIndex = Math.Max(0, Math.Min(pageIndex, _pdfDocument.PageCount - 1))

        If pageIndex <> _currentPageIndex AndAlso _pageContentScaleMode Then
            ExitPageContentScaleMode(True)
        End If

        If pageIndex <> _currentPageIndex AndAlso SelectedObjectCount() > 0 Then
            ClearObjectSelection(False)
        End If

        _currentPageIndex = pageIndex
        ' Mirrors the index into the session so that ReloadDocument and undo snapshots return to
        ' this page.
        DocumentSession.CurrentPageIndex = pageIndex
        SyncThumbnailSelection(pageIndex)

        If resetScroll Then
            _viewerViewport.AutoScrollPosition = New Point(0, 0)
        End If

        RenderCurrentPage()
        RaiseEvent PageChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Selects only the given thumbnail and scrolls the list so that one thumbnail above it stays
    ''' visible. TopIndex is floored at 0 for the first page.
    ''' </summary>
    Private Sub SyncThumbnailSelection(pageIndex As Integer)
        If _pages.Items.Count = 0 Then
            Return
        End If

        ' Held only while the list selection is changed from code, and cleared in Finally.
        _syncingSelection = True
        Try
            If Not _pages.SelectedIndices.Contains(pageIndex) Then
                _pages.ClearSelected()
                _pages.SetSelected(pageIndex, True)
            End If
            _pages.TopIndex = Math.Max(0, pageIndex - 1)
            _pages.Invalidate()
        Finally
            _syncingSelection = False
        End Try
    End Sub

    ''' <summary>
    ''' Renders the current page as a new bitmap sized to the fit mode. It then resizes and places
    ''' the picture box and rebuilds the overlays and handles for that size.
    ''' </summary>
    Private Sub RenderCurrentPage()
        If _pdfDocument Is Nothing OrElse _currentPageIndex < 0 OrElse _currentPageIndex >= _pdfDocument.PageCount Then
            Return
        End If

        Dim pageSize As SizeF = _pdfDocument.PageSizes(_currentPageIndex)
        If pageSize.Width <= 0.0F OrElse pageSize.Height <= 0.0F Then
            Return
        End If

        ' PDF sizes are in points (72 per inch), converted to 96-dpi pixels. For example, a
        ' 612x792 pt page becomes 816x1056 px.
        Dim pageWidthPx As Double = pageSize.Width * 96.0 / 72.0
        Dim pageHeightPx As Double = pageSize.Height * 96.0 / 72.0
        ' Leaves a 40 px margin, with a floor of 100 px for tiny viewports.
        Dim availableWidth As Integer = Math.Max(100, _viewerViewport.ClientSize.Width - 40)
        Dim availableHeight As Integer = Math.Max(100, _viewerViewport.ClientSize.Height - 40)

        Dim scale As Double
        Select Case _fitMode
            Case ViewerFitMode.FitWidthMode
                scale = availableWidth / pageWidthPx
            Case ViewerFitMode.ManualMode
                scale = _manualScale
            ' Fit-page uses the smaller ratio. In a 900x700 viewport the available area is
            ' 860x660, so scale = min(860/816, 660/1056) = 0.625 and the page renders at 510x660.
            Case Else
                scale = Math.Min(availableWidth / pageWidthPx, availableHeight / pageHeightPx)
        End Select

        scale = Math.Max(0.1, Math.Min(5.0, scale))
        Dim renderWidth As Integer = Math.Max(1, CInt(pageWidthPx * scale))
        Dim renderHeight As Integer = Math.Max(1, CInt(pageHeightPx * scale))

        ' Caps the larger side at 7000 px and keeps the aspect ratio. For example, 13333x20000
        ' gives factor min(0.525, 0.35) = 0.35, so the page renders at 4667x7000.
        If renderWidth > 7000 OrElse renderHeight > 7000 Then
            Dim limitFactor As Double = Math.Min(7000.0 / renderWidth, 7000.0 / renderHeight)
            renderWidth = Math.Max(1, CInt(renderWidth * limitFactor))
            renderHeight = Math.Max(1, CInt(renderHeight * limitFactor))
        End If

        Using pageImage As Image = _pdfDocument.Render(_currentPageIndex, renderWidth, renderHeight, 96.0F, 96.0F, PdfRenderFlags.Annotations)
            ' The rendered image is disposed by the Using block, so a copy is kept. The previous
            ' bitmap is disposed only after the copy exists and just before it is replaced.
            Dim pageBitmap As New Bitmap(pageImage)
            DisposeRenderedPage()
            _renderedPage = pageBitmap
            _pagePicture.Image = _renderedPage
        End Using

        ' Overlay and handle positions are derived from the picture size, so the size must be set
        ' before the refresh calls below.
        _pagePicture.Size = New Size(renderWidth, renderHeight)
        AdjustPagePosition()
        RefreshEditableTextOverlays()
        RefreshEditableImageOverlays()
        UpdateGroupResizeHandles()

        If _pageContentScaleMode Then
            ' Sets the content scale frame 3 px inside the page on each side, at least 20 px wide
            ' and high.
            _pageContentScaleRect = New RectangleF(3.0F, 3.0F, Math.Max(20.0F, renderWidth - 6.0F), Math.Max(20.0F, renderHeight - 6.0F))
            SetEditableObjectOverlaysVisible(False)
            PositionPageContentScaleToolbar()
        End If

        _pagePicture.Invalidate()
    End Sub

    ''' <summary>
    ''' Centres the page on any axis where the page plus a 48 px margin fits the viewport. Otherwise
    ''' the page sits 24 px from the content edge, and the scroll size includes the same 24 px on
    ''' the far side.
    ''' </summary>
    Private Sub AdjustPagePosition()
        If _pagePicture.Image Is Nothing Then
            Return
        End If

        Dim scrollWidth As Integer = _pagePicture.Width + 48
        Dim scrollHeight As Integer = _pagePicture.Height + 48
        _viewerViewport.AutoScrollMinSize = New Size(scrollWidth, scrollHeight)

        Dim x As Integer
        If _pagePicture.Width + 48 < _viewerViewport.ClientSize.Width Then
            x = (_viewerViewport.ClientSize.Width - _pagePicture.Width) \ 2
        Else
            x = 24
        End If

        Dim y As Integer
        If _pagePicture.Height + 48 < _viewerViewport.ClientSize.Height Then
            y = (_viewerViewport.ClientSize.Height - _pagePicture.Height) \ 2
        Else
            y = 24
        End If

        ' A child's location is in the viewport's visible area, so the scroll offset (negative)
        ' is added to keep the page at its place in the scrolled content.
        _pagePicture.Location = New Point(x + _viewerViewport.AutoScrollPosition.X, y + _viewerViewport.AutoScrollPosition.Y)
    End Sub

    Private Sub DisposeRenderedPage()
        ' The image is detached before the bitmap is disposed, so the picture box never holds a
        ' disposed bitmap.
        _pagePicture.Image = Nothing
        If _renderedPage IsNot Nothing Then
            _renderedPage.Dispose()
            _renderedPage = Nothing
        End If
    End Sub

    Private Sub ReleasePdfDocumentForWrite()
        DisposeRenderedPage()
        If _pdfDocument IsNot Nothing Then
            _pdfDocument.Dispose()
            _pdfDocument = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Does nothing on the first page. Page changes always reset the scroll to the top left.
    ''' </summary>
    Public Sub GoToPreviousPage()
        If CurrentPageIndex > 0 Then
            ShowPage(CurrentPageIndex - 1, True)
        End If
    End Sub

    Public Sub GoToNextPage()
        If CurrentPageIndex < PageCount - 1 Then
            ShowPage(CurrentPageIndex + 1, True)
        End If
    End Sub

    ''' <summary>
    ''' Each step multiplies the displayed scale by 1.15 (zoom out divides by it). For example,
    ''' 0.625 becomes about 0.719.
    ''' </summary>
    Public Sub ZoomInDocument()
        If PageCount > 0 Then
            SwitchToManualZoom(1.15)
        End If
    End Sub

    Public Sub ZoomOutDocument()
        If PageCount > 0 Then
            SwitchToManualZoom(1.0 / 1.15)
        End If
    End Sub

    ''' <summary>
    ''' Starts from the scale actually on screen, so zooming out of a fit mode continues from what
    ''' is displayed. The manual scale is kept within 0.15–5.0, and RenderCurrentPage clamps again
    ''' to 0.1–5.0.
    ''' </summary>
    Private Sub SwitchToManualZoom(multiplier As Double)
        Dim currentScale As Double = GetEffectiveScale()
        _fitMode = ViewerFitMode.ManualMode
        _manualScale = Math.Max(0.15, Math.Min(5.0, currentScale * multiplier))
        RenderCurrentPage()
    End Sub

    ''' <summary>
    ''' Measures the displayed picture width against the page width in pixels. After the 7000 px cap
    ''' this is smaller than the requested scale. Falls back to 1.0 when there is no page or width,
    ''' and to _manualScale before the picture has a width.
    ''' </summary>
    Private Function GetEffectiveScale() As Double
        If _pdfDocument Is Nothing OrElse PageCount <= 0 Then
            Return 1.0
        End If

        Dim pageSize As SizeF = _pdfDocument.PageSizes(CurrentPageIndex)
        Dim pageWidthPx As Double = pageSize.Width * 96.0 / 72.0
        If pageWidthPx <= 0.0 Then
            Return 1.0
        End If

        If _pagePicture.Width > 0 Then
            Return _pagePicture.Width / pageWidthPx
        End If

        Return _manualScale
    End Function

    ''' <summary>
    ''' The fit modes leave _manualScale untouched. It is used again only when zoom sets ManualMode
    ''' from the effective scale.
    ''' </summary>
    Public Sub FitWidth()
        _fitMode = ViewerFitMode.FitWidthMode
        RenderCurrentPage()
    End Sub

    Public Sub FitPage()
        _fitMode = ViewerFitMode.FitPageMode
        RenderCurrentPage()
    End Sub

    ''' <summary>
    ''' Drops any pending text overlay and puts both the page and the viewport into the cross
    ''' cursor. Like the other tool modes, it does nothing without a loaded page.
    ''' </summary>
    Public Sub BeginAddTextMode()
        If _pdfDocument Is Nothing OrElse PageCount <= 0 Then
            Return
        End If

        CancelTextOverlay()
        _addTextMode = True
        _pagePicture.Cursor = Cursors.Cross
        _viewerViewport.Cursor = Cursors.Cross
    End Sub

    Public Sub CancelAddTextMode()
        _addTextMode = False
        _pagePicture.Cursor = Cursors.Default
        _viewerViewport.Cursor = Cursors.Default
        CancelTextOverlay()
    End Sub

    Public Sub BeginStampMode(stampText As String)
        If _pdfDocument Is Nothing OrElse PageCount <= 0 Then
            Return
        End If

        ' Leaves add-text mode first, so that only the stamp tool is active. Null stamp text is
        ' stored as empty.
        CancelAddTextMode()
        _insertToolMode = "Stamp"
        _pendingStampText = If(stampText, String.Empty)
        _pagePicture.Cursor = Cursors.Cross
        _viewerViewport.Cursor = Cursors.Cross
    End Sub

    Public Sub BeginShapeMode(shapeType As String)
        If _pdfDocument Is Nothing OrElse PageCount <= 0 Then
            Return
        End If

        CancelAddTextMode()
        ' The mode string is the shape type itself, such as "Drawing" from BeginDrawingMode. A
        ' null type falls back to "Rectangle".
        _insertToolMode = If(shapeType, "Rectangle")
        _pendingStampText = String.Empty
        _shapeDragging = False
        _pagePicture.Cursor = Cursors.Cross
        _viewerViewport.Cursor = Cursors.Cross
    End Sub

    Public Sub BeginDrawingMode()
        BeginShapeMode("Drawing")
    End Sub

    ''' <summary>
    ''' Also drops any shape drag or freehand drawing in progress, and repaints so its preview
    ''' disappears.
    ''' </summary>
    Public Sub CancelInsertToolMode()
        _insertToolMode = String.Empty
        _pendingStampText = String.Empty
        _shapeDragging = False
        _drawingObject = Nothing
        _pagePicture.Cursor = Cursors.Default
        _viewerViewport.Cursor = Cursors.Default
        _pagePicture.Invalidate()
    End Sub

    ''' <summary>
    ''' Maps a picture-box pixel to 0..1 page ratios, clamped to that range. Max(1, …) avoids
    ''' division by zero before the first render. For example, (255, 330) on a 510x660 page gives
    ''' (0.5, 0.5).
    ''' </summary>
    Private Function NormalizePoint(p As Point) As PointF
        Return New PointF(CSng(Math.Max(0.0, Math.Min(1.0, p.X / Math.Max(1, _pagePicture.Width)))),
                          CSng(Math.Max(0.0, Math.Min(1.0, p.Y / Math.Max(1, _pagePicture.Height)))))
    End Function

    Private Function SelectedObjectCount() As Integer
        Return _selectedObjectIds.Count
    End Function

    Private Function IsObjectSelected(objectId As String) As Boolean
        If String.IsNullOrWhiteSpace(objectId) Then
            Return False
        End If
        Return _selectedObjectIds.Contains(objectId)
    End Function

    Private Sub ResetPrimaryObjectSelection()
        _selectedTextObject = Nothing
        _selectedImageObject = Nothing
        _selectedShapeObject = Nothing
    End Sub

    ''' <summary>
    ''' Picks a new primary object after an id is removed. Only objects on the current page are
    ''' considered, text first, then images, then shapes. All three stay Nothing if nothing selected
    ''' remains.
    ''' </summary>
    Private Sub ReconcilePrimaryObjectSelection()
        ResetPrimaryObjectSelection()

        Dim textItem As PdfTextObject = _editableTextObjects.FirstOrDefault(Function(item) item.PageIndex = CurrentPageIndex AndAlso IsObjectSelected(item.Id))
        If textItem IsNot Nothing Then
            _selectedTextObject = textItem
            Return
        End If

        Dim imageItem As PdfImageObject = _editableImageObjects.FirstOrDefault(Function(item) item.PageIndex = CurrentPageIndex AndAlso IsObjectSelected(item.Id))
        If imageItem IsNot Nothing Then
            _selectedImageObject = imageItem
            Return
        End If

        Dim shapeItem As PdfShapeObject = _shapeObjects.FirstOrDefault(Function(item) item.PageIndex = CurrentPageIndex AndAlso IsObjectSelected(item.Id))
        If shapeItem IsNot Nothing Then
            _selectedShapeObject = shapeItem
        End If
    End Sub

    ''' <summary>
    ''' Raised on every selection change, one event per kind. At most one of the three flags is
    ''' True.
    ''' </summary>
    Private Sub RaiseObjectSelectionEvents()
        RaiseEvent ShapeSelectionChanged(Me, _selectedShapeObject IsNot Nothing)
        RaiseEvent ImageSelectionChanged(Me, _selectedImageObject IsNot Nothing)
        RaiseEvent TextSelectionChanged(Me, _selectedTextObject IsNot Nothing)
    End Sub

    ''' <summary>
    ''' Either branch raises the selection events exactly once, through
    ''' RefreshObjectSelectionVisuals or directly.
    ''' </summary>
    Private Sub ClearObjectSelection(Optional refreshVisuals As Boolean = True)
        _selectedObjectIds.Clear()
        ResetPrimaryObjectSelection()
        ClearGroupResizeHandles()

        If refreshVisuals Then
            RefreshObjectSelectionVisuals()
            Return
        End If

        RaiseObjectSelectionEvents()
    End Sub

    Private Sub RefreshObjectSelectionVisuals()
        RefreshEditableTextOverlays()
        RefreshEditableImageOverlays()
        UpdateGroupResizeHandles()
        _pagePicture.Invalidate()
        RaiseObjectSelectionEvents()
    End Sub

    ''' <summary>
    ''' A plain click replaces the selection with this item. An additive click toggles it: an item
    ''' already selected is removed and the primary object is recomputed, and otherwise it is added
    ''' and becomes the primary object. The image and shape versions below follow the same rules.
    ''' </summary>
    Private Sub SelectTextObject(item As PdfTextObject, additive As Boolean)
        If item Is Nothing Then
            Return
        End If

        If Not additive Then
            _selectedObjectIds.Clear()
        End If

        If additive AndAlso IsObjectSelected(item.Id) Then
            _selectedObjectIds.Remove(item.Id)
            ReconcilePrimaryObjectSelection()
        Else
            _selectedObjectIds.Add(item.Id)
            ResetPrimaryObjectSelection()
            _selectedTextObject = item
        End If

        RefreshObjectSelectionVisuals()
    End Sub

    Private Sub SelectImageObject(item As PdfImageObject, additive As Boolean)
        If item Is Nothing Then
            Return
        End If

        If Not additive Then
            _selectedObjectIds.Clear()
        End If

        If additive AndAlso IsObjectSelected(item.Id) Then
            _selectedObjectIds.Remove(item.Id)
            ReconcilePrimaryObjectSelection()
        Else
            _selectedObjectIds.Add(item.Id)
            ResetPrimaryObjectSelection()
            _selectedImageObject = item
        End If

        RefreshObjectSelectionVisuals()
    End Sub

    Private Sub SelectShapeObject(item As PdfShapeObject, additive As Boolean)
        If item Is Nothing Then
            Return
        End If

        If Not additive Then
            _selectedObjectIds.Clear()
        End If

        If additive AndAlso IsObjectSelected(item.Id) Then
            _selectedObjectIds.Remove(item.Id)
            ReconcilePrimaryObjectSelection()
        Else
            _selectedObjectIds.Add(item.Id)
            ResetPrimaryObjectSelection()
            _selectedShapeObject = item
        End If

        RefreshObjectSelectionVisuals()
    End Sub

    ''' <summary>
    ''' Uses the overlay panel's bounds when one exists. Otherwise it scales the stored ratios by
    ''' the picture size, with at least 1 px per side. For example, XRatio 0.1 on a 510 px page
    ''' gives x = 51.
    ''' </summary>
    Private Function GetTextPixelBounds(item As PdfTextObject) As RectangleF
        If item Is Nothing Then
            Return RectangleF.Empty
        End If

        Dim panel As Panel = GetTextPanel(item)
        If panel IsNot Nothing Then
            Return panel.Bounds
        End If

        Dim x As Single = CSng(item.XRatio * _pagePicture.Width)
        Dim y As Single = CSng(item.YRatio * _pagePicture.Height)
        Dim w As Single = CSng(item.WidthRatio * _pagePicture.Width)
        Dim h As Single = CSng(item.HeightRatio * _pagePicture.Height)
        Return New RectangleF(x, y, Math.Max(1.0F, w), Math.Max(1.0F, h))
    End Function

    Private Function GetImagePixelBounds(item As PdfImageObject) As RectangleF
        If item Is Nothing Then
            Return RectangleF.Empty
        End If

        Dim panel As Panel = GetImagePanel(item)
        If panel IsNot Nothing Then
            Return panel.Bounds
        End If

        Dim x As Single = CSng(item.XRatio * _pagePicture.Width)
        Dim y As Single = CSng(item.YRatio * _pagePicture.Height)
        Dim w As Single = CSng(item.WidthRatio * _pagePicture.Width)
        Dim h As Single = CSng(item.HeightRatio * _pagePicture.Height)
        Return New RectangleF(x, y, Math.Max(1.0F, w), Math.Max(1.0F, h))
    End Function

    ''' <summary>
    ''' Returns the union of the pixel bounds of all selected objects on the current page, or Empty
    ''' when none are selected. resizableOnly leaves out only locked images; text and shapes always
    ''' count.
    ''' </summary>
    Private Function GetSelectedObjectBounds(Optional resizableOnly As Boolean = False) As RectangleF
        Dim bounds As RectangleF = RectangleF.Empty
        Dim hasBounds As Boolean = False

        For Each textItem As PdfTextObject In _editableTextObjects
            If textItem.PageIndex = CurrentPageIndex AndAlso IsObjectSelected(textItem.Id) Then
                Dim textBounds As RectangleF = GetTextPixelBounds(textItem)
                If Not hasBounds Then
                    bounds = textBounds
                    hasBounds = True
                Else
                    bounds = RectangleF.Union(bounds, textBounds)
                End If
            End If
        Next

        For Each imageItem As PdfImageObject In _editableImageObjects
            If imageItem.PageIndex = CurrentPageIndex AndAlso IsObjectSelected(imageItem.Id) Then
                If Not resizableOnly OrElse Not imageItem.IsLocked Then
                    Dim imageBounds As RectangleF = GetImagePixelBounds(imageItem)
                    If Not hasBounds Then
                        bounds = imageBounds
                        hasBounds = True
                    Else
                        bounds = RectangleF.Union(bounds, imageBounds)
                    End If
                End If
            End If
        Next

        For Each shapeItem As PdfShapeObject In _shapeObjects
            If shapeItem.PageIndex = CurrentPageIndex AndAlso IsObjectSelected(shapeItem.Id) Then
                Dim shapeBounds As RectangleF = GetShapePixelBounds(shapeItem)
                If Not hasBounds Then
                    bounds = shapeBounds
                    hasBounds = True
                Else
                    bounds = RectangleF.Union(bounds, shapeBounds)
                End If
            End If
        Next

        If Not hasBounds Then
            Return RectangleF.Empty
        End If

        Return bounds
    End Function

    Private Function HasLockedImageInSelection() As Boolean
        Return _editableImageObjects.Any(Function(item) item.PageIndex = CurrentPageIndex AndAlso item.IsLocked AndAlso IsObjectSelected(item.Id))
    End Function

    Private Sub ClearGroupResizeHandles()
        ' Removes and disposes each handle panel. An exception on one handle is caught, so the
        ' rest are still removed before the list is cleared.
        For Each handlePanel As Panel In _groupResizeHandles.ToList()
            Try
                _pagePicture.Controls.Remove(handlePanel)
                handlePanel.Dispose()
            Catch ex As Exception
            End Try
        Next
        _groupResizeHandles.Clear()
    End Sub

    Private Sub UpdateGroupResizeHandles()
        ClearGroupResizeHandles()

        ' Handles appear only when two or more objects are selected and no locked image is among
        ' those on the current page. A single object has no group handles.
        If SelectedObjectCount() <= 1 OrElse HasLockedImageInSelection() Then
            Return
        End If

        Dim bounds As RectangleF = GetSelectedObjectBounds(False)
        If bounds.IsEmpty OrElse bounds.Width < 1.0F OrElse bounds.Height < 1.0F Then
            Return
        End If

        Dim handleNames As String() = {"TL", "T", "TR", "R", "BR", "B", "BL", "L"}
        For Each handleName As String In handleNames
            ' The tag's "groupresize:" prefix plus a position name lets the shared mouse handlers
            ' tell which edge or corner is being dragged.
            Dim handlePanel As New Panel() With {
                .Size = New Size(9, 9),
                .BackColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle,
                .Tag = "groupresize:" & handleName
            }

            Select Case handleName
                Case "TL", "BR"
                    handlePanel.Cursor = Cursors.SizeNWSE
                Case "TR", "BL"
                    handlePanel.Cursor = Cursors.SizeNESW
                Case "T", "B"
                    handlePanel.Cursor = Cursors.SizeNS
                Case Else
                    handlePanel.Cursor = Cursors.SizeWE
            End Select

            AddHandler handlePanel.MouseDown, AddressOf GroupResizeHandle_MouseDown
            AddHandler handlePanel.MouseMove, AddressOf GroupResizeHandle_MouseMove
            AddHandler handlePanel.MouseUp, AddressOf GroupResizeHandle_MouseUp

            ' The handles are children of the picture box, so they share the pixel coordinates of
            ' the bounds. BringToFront keeps each one above the object overlays.
            _pagePicture.Controls.Add(handlePanel)
            _groupResizeHandles.Add(handlePanel)
            PositionGroupResizeHandle(handlePanel, handleName, bounds)
            handlePanel.BringToFront()
        Next
    End Sub

End Class
End Namespace
