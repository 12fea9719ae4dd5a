' Handles mouse input and painting on the page picture for two jobs: a content-scale mode, and
' placing and editing overlay shapes, stamps and selections. In content-scale mode the user drags
' or resizes a frame in picture pixels (_pageContentScaleRect) using eight handles;
' ApplyPageContentScale then turns that frame into page-relative ratios, rewrites the PDF through
' PdfPageService.ScalePageContent and remaps overlay objects the same way. Outside that mode,
' MouseDown picks exactly one action in a fixed priority order and sets a flag such as
' _shapeDragging, _movingShapeObject or _marqueeSelecting. MouseMove and MouseUp read those flags
' to continue or finish the action. PagePicture_PaintShapes draws whichever state is active.
Imports System.Runtime.InteropServices
Imports DraviTec.Models
Imports DraviTec.Services
Imports PdfiumViewer

Namespace Controls
    Partial Public NotInheritable Class PdfDocumentView
        Inherits UserControl

        ''' <summary>
        ''' Returns the first handle whose rectangle, grown by 4 pixels on every side, contains the
        ''' point, or String.Empty when none does. Where inflated handles overlap on a small frame,
        ''' the array order decides the winner, so corners are tested before the edges that follow
        ''' them.
        ''' </summary>
        Private Function HitTestPageContentScaleHandle(location As Point) As String
            Dim handleNames = New String() {"TL", "T", "TR", "R", "BR", "B", "BL", "L"}

            For Each handleName In handleNames
                Dim hitRect = GetPageContentScaleHandleRect(handleName)
                hitRect.Inflate(4, 4)
                If hitRect.Contains(location) Then Return handleName
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Maps a handle name to a resize cursor; a corner and its opposite corner share a diagonal
        ''' cursor. Any other name, including "MOVE" or an empty string, gets SizeAll.
        ''' </summary>
        Private Function PageContentScaleCursor(handleName As String) As System.Windows.Forms.Cursor
            Select Case handleName
                Case "TL", "BR" : Return Cursors.SizeNWSE
                Case "TR", "BL" : Return Cursors.SizeNESW
                Case "T", "B" : Return Cursors.SizeNS
                Case "L", "R" : Return Cursors.SizeWE
                Case Else : Return Cursors.SizeAll
            End Select
        End Function

        ''' <summary>
        ''' Records the mouse position and a copy of the frame before anything else, so
        ''' UpdatePageContentScaleDrag can measure deltas from a fixed origin instead of adding up
        ''' small moves. A handle hit takes priority over a hit inside the frame. A click outside
        ''' both leaves the flags unchanged and does not capture the mouse.
        ''' </summary>
        Private Sub StartPageContentScaleDrag(location As Point)
            Dim hitHandle = HitTestPageContentScaleHandle(location)
            _pageContentScaleStartMouse = location
            _pageContentScaleStartRect = _pageContentScaleRect

            If Not String.IsNullOrWhiteSpace(hitHandle) Then
                _pageContentScaleDragging = True
                _pageContentScaleMoving = False
                _pageContentScaleHandle = hitHandle
                _pagePicture.Cursor = PageContentScaleCursor(hitHandle)
                ' Capturing the mouse keeps MouseMove and MouseUp coming to the picture while the
                ' pointer is outside it.
                _pagePicture.Capture = True
                Return
            End If

            If _pageContentScaleRect.Contains(location) Then
                _pageContentScaleMoving = True
                _pageContentScaleDragging = False
                _pageContentScaleHandle = "MOVE"
                _pagePicture.Cursor = Cursors.SizeAll
                _pagePicture.Capture = True
            End If
        End Sub

        Private Sub UpdatePageContentScaleDrag(location As Point)
            ' With no drag in progress this only updates the hover cursor. MouseMove forwards
            ' every move in scale mode, even when no button is pressed.
            If Not _pageContentScaleDragging AndAlso Not _pageContentScaleMoving Then
                Dim hitHandle = HitTestPageContentScaleHandle(location)
                If Not String.IsNullOrWhiteSpace(hitHandle) Then
                    _pagePicture.Cursor = PageContentScaleCursor(hitHandle)
                ElseIf _pageContentScaleRect.Contains(location) Then
                    _pagePicture.Cursor = Cursors.SizeAll
                Else
                    _pagePicture.Cursor = Cursors.Default
                End If
                Return
            End If

            Dim deltaX As Single = location.X - _pageContentScaleStartMouse.X
            Dim deltaY As Single = location.Y - _pageContentScaleStartMouse.Y
            ' Bounds are the picture's client size, at least 1 so the clamps below always have a
            ' positive limit.
            Dim maxWidth As Single = Math.Max(1, _pagePicture.ClientSize.Width)
            Dim maxHeight As Single = Math.Max(1, _pagePicture.ClientSize.Height)

            If _pageContentScaleMoving Then
                Dim moved = _pageContentScaleStartRect
                ' Keeps the whole frame inside the picture while its size stays fixed. Example:
                ' start X=100, Width=200, client width 500, deltaX=250 gives Min(300, 350)=300, so
                ' X=300 and the right edge lands exactly on 500.
                moved.X = Math.Max(0.0F, Math.Min(maxWidth - moved.Width, moved.X + deltaX))
                moved.Y = Math.Max(0.0F, Math.Min(maxHeight - moved.Height, moved.Y + deltaY))
                _pageContentScaleRect = moved
                _pagePicture.Invalidate()
                Return
            End If

            Dim rect = _pageContentScaleStartRect
            Dim handle = _pageContentScaleHandle

            ' Each handle name holds at most one of L/R and one of T/B, so a corner handle changes
            ' one horizontal and one vertical edge, and an edge handle changes one. Width and
            ' height never drop below 40 pixels.
            If handle.Contains("L") Then
                ' Moving the left edge keeps the right edge fixed. Example: Left=100, Right=300,
                ' deltaX=+180 gives newLeft=Min(260, 280)=260, so Width=40, the minimum.
                Dim newLeft = Math.Max(0.0F, Math.Min(rect.Right - 40.0F, rect.Left + deltaX))
                rect.Width = rect.Right - newLeft
                rect.X = newLeft
            ElseIf handle.Contains("R") Then
                ' Moving the right edge keeps Left fixed. The width is limited so the right edge
                ' stays at or before maxWidth.
                rect.Width = Math.Max(40.0F, Math.Min(maxWidth - rect.Left, rect.Width + deltaX))
            End If

            If handle.Contains("T") Then
                Dim newTop = Math.Max(0.0F, Math.Min(rect.Bottom - 40.0F, rect.Top + deltaY))
                rect.Height = rect.Bottom - newTop
                rect.Y = newTop
            ElseIf handle.Contains("B") Then
                rect.Height = Math.Max(40.0F, Math.Min(maxHeight - rect.Top, rect.Height + deltaY))
            End If

            ' Keeping the ratio applies only to the two-letter corner handles. The ratio comes
            ' from the frame as it was when the drag started, not from the frame after the resize
            ' above.
            If _pageContentKeepRatio IsNot Nothing AndAlso _pageContentKeepRatio.Checked AndAlso handle.Length = 2 Then
                Dim ratio As Single = _pageContentScaleStartRect.Width / Math.Max(1.0F, _pageContentScaleStartRect.Height)
                Dim widthFromHeight As Single = rect.Height * ratio
                Dim heightFromWidth As Single = rect.Width / ratio

                ' The axis the mouse moved further along leads, and the other dimension is
                ' recomputed from the ratio. Example: start 200x100 (ratio 2), BR handle dragged
                ' dx=40, dy=10 gives 240x110; since |dx|>=|dy|, height becomes 240/2=120. Only the
                ' recomputed dimension is clamped.
                If Math.Abs(deltaX) >= Math.Abs(deltaY) Then
                    rect.Height = Math.Max(40.0F, Math.Min(maxHeight, heightFromWidth))
                Else
                    rect.Width = Math.Max(40.0F, Math.Min(maxWidth, widthFromHeight))
                End If

                ' For left or top handles, the recomputed size is re-anchored to the start frame's
                ' opposite edge so that edge stays put.
                If handle.Contains("L") Then rect.X = _pageContentScaleStartRect.Right - rect.Width
                If handle.Contains("T") Then rect.Y = _pageContentScaleStartRect.Bottom - rect.Height

                ' Overflow is fixed here by shifting the frame's position, not by shrinking it
                ' again.
                If rect.X < 0 Then rect.X = 0
                If rect.Y < 0 Then rect.Y = 0
                If rect.Right > maxWidth Then rect.X = maxWidth - rect.Width
                If rect.Bottom > maxHeight Then rect.Y = maxHeight - rect.Height
            End If

            _pageContentScaleRect = rect
            _pagePicture.Invalidate()
        End Sub

        ''' <summary>
        ''' Clears every drag flag and releases capture. The cursor is left at SizeAll until the
        ''' next MouseMove recomputes it from the hover position.
        ''' </summary>
        Private Sub FinishPageContentScaleDrag()
            _pageContentScaleDragging = False
            _pageContentScaleMoving = False
            _pageContentScaleHandle = String.Empty
            _pagePicture.Capture = False
            _pagePicture.Cursor = Cursors.SizeAll
            _pagePicture.Invalidate()
        End Sub

        ''' <summary>
        ''' Does nothing outside scale mode. The picture is cleared to white and the rendered page
        ''' image is stretched into the frame, so any area between the frame and the picture edges
        ''' shows as white margin in the preview.
        ''' </summary>
        Private Sub DrawPageContentScalePreview(g As Graphics)
            If Not _pageContentScaleMode Then Return

            If _renderedPage IsNot Nothing Then
                g.Clear(Color.White)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                g.DrawImage(_renderedPage, _pageContentScaleRect)
            End If

            Using framePen As New Pen(AccentColor, 1.6F)
                framePen.DashStyle = Drawing2D.DashStyle.Dash
                g.DrawRectangle(framePen, _pageContentScaleRect.X, _pageContentScaleRect.Y, _pageContentScaleRect.Width, _pageContentScaleRect.Height)
            End Using

            ' Handles are drawn in the same order and from the same rectangles that
            ' HitTestPageContentScaleHandle tests, so what is drawn matches what can be grabbed.
            Dim handleNames = New String() {"TL", "T", "TR", "R", "BR", "B", "BL", "L"}
            For Each handleName In handleNames
                Dim r = GetPageContentScaleHandleRect(handleName)
                Using handleBrush As New SolidBrush(Color.White)
                    g.FillRectangle(handleBrush, r)
                End Using
                Using handlePen As New Pen(AccentColor, 1.4F)
                    g.DrawRectangle(handlePen, r)
                End Using
            Next

            Using hintBrush As New SolidBrush(Color.FromArgb(225, 255, 255, 255))
                ' The hint bar sits 31 pixels above the bottom but never higher than Y=48. Its
                ' width is the picture width minus 16, kept between 100 and 330. Example: a
                ' 400x600 picture gives a bar at Y=569 that is 330 wide; a picture 200 wide gives
                ' a bar 184 wide.
                Dim hintRect = New Rectangle(8, Math.Max(48, _pagePicture.Height - 31), Math.Min(330, Math.Max(100, _pagePicture.Width - 16)), 23)
                g.FillRectangle(hintBrush, hintRect)
                Using hintPen As New Pen(Color.FromArgb(210, 215, 222), 1.0F)
                    g.DrawRectangle(hintPen, hintRect)
                End Using
                Using hintFont As New Font("Segoe UI", 8.0F)
                    g.DrawString(BilingualUi.L("Kéo khung vào trong để tạo lề trắng. Kéo bên trong khung để di chuyển.", "向内拖动边框以创建白色页边距；拖动框内区域可移动内容。"), hintFont, Brushes.DimGray, New PointF(hintRect.X + 5, hintRect.Y + 4))
                End Using
            End Using
        End Sub

        Private Sub ApplyPageContentScale()
            ' The frame is stored in picture pixels and is converted to fractions of the picture
            ' size. Example: a 800x1000 picture with frame (80,100,640,800) gives left 0.1, top
            ' 0.1, width 0.8 and height 0.8.
            If Not _pageContentScaleMode OrElse _pagePicture.Width <= 0 OrElse _pagePicture.Height <= 0 Then Return

            Dim leftRatio = Math.Max(0.0, Math.Min(1.0, _pageContentScaleRect.Left / Math.Max(1.0F, _pagePicture.Width)))
            Dim topRatio = Math.Max(0.0, Math.Min(1.0, _pageContentScaleRect.Top / Math.Max(1.0F, _pagePicture.Height)))
            ' Width and height ratios are capped so the frame cannot reach past the right or
            ' bottom page edge, and have a floor of 0.02.
            Dim widthRatio = Math.Max(0.02, Math.Min(1.0 - leftRatio, _pageContentScaleRect.Width / Math.Max(1.0F, _pagePicture.Width)))
            Dim heightRatio = Math.Max(0.02, Math.Min(1.0 - topRatio, _pageContentScaleRect.Height / Math.Max(1.0F, _pagePicture.Height)))

            Dim targetPages = GetTargetPageIndices()
            ' When GetTargetPageIndices returns no pages, only the current page is scaled. The
            ' page index is saved before the reload so it can be restored afterwards.
            If targetPages.Count = 0 Then targetPages.Add(CurrentPageIndex)
            Dim pageToShow = CurrentPageIndex

            Try
                CaptureUndoPoint("Thu/phóng nội dung trang", True)
                ' ReleasePdfDocumentForWrite is called before PdfPageService.ScalePageContent
                ' writes to DocumentSession.WorkingPath. The overlay objects are remapped only
                ' after that write succeeds.
                ReleasePdfDocumentForWrite()
                PdfPageService.ScalePageContent(DocumentSession.WorkingPath, targetPages, leftRatio, topRatio, widthRatio, heightRatio)

                For Each pageIndex In targetPages
                    TransformOverlayObjectsForPageScale(pageIndex, leftRatio, topRatio, widthRatio, heightRatio)
                Next

                DocumentSession.IsDirty = True
                DocumentSession.CurrentPageIndex = pageToShow
                ExitPageContentScaleMode(False)
            Catch ex As Exception
                ShowCenteredInfo("Không thể thu gọn nội dung", ex.Message)
            Finally
                ReloadDocument()
            End Try
        End Sub

        ''' <summary>
        ''' Maps each overlay coordinate on the page from the full page into the scaled frame: new =
        ''' left + old × size. Example: with left 0.1 and width 0.8, x=0 becomes 0.1, x=0.5 stays
        ''' 0.5 and x=1 becomes 0.9. Sizes are multiplied by the matching ratio.
        ''' </summary>
        Private Sub TransformOverlayObjectsForPageScale(pageIndex As Integer, leftRatio As Double, topRatio As Double, widthRatio As Double, heightRatio As Double)
            For Each textObj In _editableTextObjects.Where(Function(item) item.PageIndex = pageIndex)
                textObj.XRatio = leftRatio + textObj.XRatio * widthRatio
                textObj.YRatio = topRatio + textObj.YRatio * heightRatio
                textObj.WidthRatio *= widthRatio
                textObj.HeightRatio *= heightRatio
                ' Font size is scaled by the smaller of the two ratios so text still fits both
                ' axes, and it never drops below 4.
                textObj.FontSize = Math.Max(4.0, textObj.FontSize * Math.Min(widthRatio, heightRatio))
            Next

            For Each imageObj In _editableImageObjects.Where(Function(item) item.PageIndex = pageIndex)
                imageObj.XRatio = leftRatio + imageObj.XRatio * widthRatio
                imageObj.YRatio = topRatio + imageObj.YRatio * heightRatio
                imageObj.WidthRatio *= widthRatio
                imageObj.HeightRatio *= heightRatio
            Next

            ' Both anchor points of a shape are remapped, and freehand points are rewritten in
            ' place by index. Shape rotation values are not changed.
            For Each shapeObj In _shapeObjects.Where(Function(item) item.PageIndex = pageIndex)
                shapeObj.X1Ratio = leftRatio + shapeObj.X1Ratio * widthRatio
                shapeObj.Y1Ratio = topRatio + shapeObj.Y1Ratio * heightRatio
                shapeObj.X2Ratio = leftRatio + shapeObj.X2Ratio * widthRatio
                shapeObj.Y2Ratio = topRatio + shapeObj.Y2Ratio * heightRatio

                If shapeObj.Points IsNot Nothing AndAlso shapeObj.Points.Count > 0 Then
                    For index = 0 To shapeObj.Points.Count - 1
                        Dim oldPoint = shapeObj.Points(index)
                        shapeObj.Points(index) = New PointF(CSng(leftRatio + oldPoint.X * widthRatio), CSng(topRatio + oldPoint.Y * heightRatio))
                    Next
                End If
            Next
        End Sub

        Private Sub InsertStampAt(location As Point)
            CaptureUndoPoint("Thêm Stamp", False)
            ' The stamp is a third of the picture width, kept between 120 and 220 pixels; integer
            ' division is used. Example: a 900-pixel-wide picture gives 300, which is capped to
            ' 220.
            Dim stampWidth = Math.Min(220, Math.Max(120, _pagePicture.Width \ 3))
            Dim stampHeight = 52
            ' The stamp is centred on the click and then pushed back inside the picture. The inner
            ' Max(0, …) keeps the limit non-negative when the picture is narrower than the stamp.
            Dim stampLeft = Math.Max(0, Math.Min(location.X - stampWidth \ 2, Math.Max(0, _pagePicture.Width - stampWidth)))
            Dim stampTop = Math.Max(0, Math.Min(location.Y - stampHeight \ 2, Math.Max(0, _pagePicture.Height - stampHeight)))
            Dim stampObj = New PdfTextObject() With {
                .PageIndex = CurrentPageIndex,
                .Text = If(String.IsNullOrWhiteSpace(_pendingStampText), "APPROVED", _pendingStampText),
                .XRatio = stampLeft / Math.Max(1, _pagePicture.Width),
                .YRatio = stampTop / Math.Max(1, _pagePicture.Height),
                .WidthRatio = stampWidth / Math.Max(1, _pagePicture.Width),
                .HeightRatio = stampHeight / Math.Max(1, _pagePicture.Height),
                .Alignment = "Center",
                .FontName = "Arial",
                .FontSize = 18,
                .Bold = True,
                .ForeColor = Color.FromArgb(220, 190, 25, 25),
                .Role = "Stamp",
                .BorderColor = Color.FromArgb(220, 190, 25, 25),
                .BorderWidth = 3,
                .BorderStyle = "Solid",
                .BorderRadius = 12
            }

            _editableTextObjects.Add(stampObj)
            ' The new stamp replaces any existing selection. CancelInsertToolMode is called last,
            ' so each click in stamp mode places exactly one stamp.
            _selectedObjectIds.Clear()
            _selectedObjectIds.Add(stampObj.Id)
            ResetPrimaryObjectSelection()
            _selectedTextObject = stampObj
            DocumentSession.IsDirty = True
            RefreshObjectSelectionVisuals()
            CancelInsertToolMode()
        End Sub

        Private Sub PagePicture_MouseDown(sender As Object, e As MouseEventArgs)
            ' Only the left button is handled. An open inline text editor is finished first. After
            ' that exactly one action is started, in this priority order: scale frame, insert
            ' tool, add text, editable text, handles of a single selected shape, shape body, and
            ' finally marquee selection.
            If e.Button <> MouseButtons.Left Then Return

            If _inlineTextEditor IsNot Nothing Then
                FinishInlineTextEdit(True, True)
            End If

            If _pageContentScaleMode Then
                StartPageContentScaleDrag(e.Location)
                Return
            End If

            If Not String.IsNullOrWhiteSpace(_insertToolMode) Then
                If String.Equals(_insertToolMode, "Stamp", StringComparison.OrdinalIgnoreCase) Then
                    InsertStampAt(e.Location)
                    Return
                End If

                ' For shape and drawing tools, the start and current points are set to the click.
                ' Freehand drawing also begins its point list with the click point, normalized by
                ' NormalizePoint.
                CaptureUndoPoint("Thêm Shape/Drawing", False)
                _shapeStartPoint = e.Location
                _shapeCurrentPoint = e.Location
                _shapeDragging = True

                If String.Equals(_insertToolMode, "Drawing", StringComparison.OrdinalIgnoreCase) Then
                    _drawingObject = New PdfShapeObject() With {
                        .PageIndex = CurrentPageIndex,
                        .ShapeType = "Drawing",
                        .StrokeColor = _shapeStrokeColor,
                        .FillColor = Color.Transparent,
                        .StrokeWidth = _shapeStrokeWidth,
                        .StrokeStyle = _shapeStrokeStyle
                    }
                    _drawingObject.Points.Add(NormalizePoint(e.Location))
                End If

                _pagePicture.Capture = True
                _pagePicture.Invalidate()
                Return
            End If

            If _addTextMode Then
                If _pdfDocument IsNot Nothing AndAlso PageCount > 0 Then
                    _textInsertPoint = e.Location
                    ShowTextOverlay()
                End If
                Return
            End If

            ' Holding either Ctrl or Shift extends the selection instead of replacing it.
            Dim extendSelection = ((Control.ModifierKeys And Keys.Control) = Keys.Control OrElse (Control.ModifierKeys And Keys.Shift) = Keys.Shift)
            Dim editableHit = HitTestEditableText(e.Location)
            If editableHit IsNot Nothing Then
                SelectEditableTextObject(editableHit, extendSelection)

                ' A double-click starts inline editing only in edit-text mode and only when no
                ' modifier key is held.
                If _editTextMode AndAlso Not extendSelection AndAlso e.Clicks >= 2 Then
                    BeginInlineTextEdit(editableHit)
                End If

                Return
            End If

            ' Rotate and resize handles are tested only when exactly one shape is selected. The
            ' rotate handle is tested before the resize handles.
            If SelectedObjectCount() = 1 AndAlso _selectedShapeObject IsNot Nothing Then
                If HitTestShapeRotateHandle(e.Location, _selectedShapeObject) Then
                    Dim selectedBounds = GetShapePixelBounds(_selectedShapeObject)
                    CaptureUndoPoint("Xoay Shape", False)
                    _rotatingShapeObject = True
                    _rotateShapeCenter = New PointF(selectedBounds.Left + selectedBounds.Width / 2.0F, selectedBounds.Top + selectedBounds.Height / 2.0F)
                    ' The starting mouse angle is measured in degrees around the centre of the
                    ' shape's pixel bounds. The shape's rotation at that moment is kept alongside
                    ' it.
                    _rotateShapeStartMouseAngle = Math.Atan2(e.Y - _rotateShapeCenter.Y, e.X - _rotateShapeCenter.X) * 180.0 / Math.PI
                    _rotateShapeStartRotation = _selectedShapeObject.Rotation
                    _pagePicture.Capture = True
                    Return
                End If

                Dim shapeHandle = HitTestShapeResizeHandle(e.Location, _selectedShapeObject)
                If Not String.IsNullOrWhiteSpace(shapeHandle) Then
                    CaptureUndoPoint("Resize Shape", False)
                    _resizingShapeObject = True
                    _resizeShapeHandle = shapeHandle
                    _resizeShapeStartMouse = e.Location
                    _resizeShapeStartBounds = GetShapePixelBounds(_selectedShapeObject)
                    ' ToList takes a separate list of the points at the start of the resize, so
                    ' later changes to the shape's points do not alter this starting snapshot.
                    _moveShapeStartPoints = _selectedShapeObject.Points.ToList()
                    _pagePicture.Capture = True
                    Return
                End If
            End If

            Dim shapeHit = HitTestShape(e.Location)
            If shapeHit IsNot Nothing Then
                SelectShapeObject(shapeHit, extendSelection)

                ' A move starts only when the click does not extend the selection and the shape is
                ' still selected afterwards. Both ratio endpoints and a copy of the points are
                ' saved as the start state for the move.
                If Not extendSelection AndAlso IsObjectSelected(shapeHit.Id) Then
                    CaptureUndoPoint("Di chuyển Shape", False)
                    _movingShapeObject = True
                    _moveShapeStartMouse = e.Location
                    _moveShapeStartBounds = GetShapePixelBounds(shapeHit)
                    _moveShapeStartX1 = shapeHit.X1Ratio
                    _moveShapeStartY1 = shapeHit.Y1Ratio
                    _moveShapeStartX2 = shapeHit.X2Ratio
                    _moveShapeStartY2 = shapeHit.Y2Ratio
                    _moveShapeStartPoints = shapeHit.Points.ToList()
                    _pagePicture.Capture = True
                    _pagePicture.Invalidate()
                End If

                Return
            End If

            StartMarqueeSelection(e.Location, extendSelection)
        End Sub

        Private Sub PagePicture_MouseMove(sender As Object, e As MouseEventArgs)
            ' Scale mode takes every move event. The other branches follow the order rotate, move,
            ' resize, marquee, then shape drag, and at most one of them runs.
            If _pageContentScaleMode Then
                UpdatePageContentScaleDrag(e.Location)
                Return
            End If

            If _rotatingShapeObject AndAlso _selectedShapeObject IsNot Nothing Then
                RotateSelectedShapeFromMouse(e.Location)
                Return
            End If

            If _movingShapeObject AndAlso _selectedShapeObject IsNot Nothing Then
                MoveSelectedShape(e.Location)
                Return
            End If

            If _resizingShapeObject AndAlso _selectedShapeObject IsNot Nothing Then
                ResizeSelectedShape(e.Location)
                Return
            End If

            If _marqueeSelecting Then
                _marqueeCurrent = e.Location
                _pagePicture.Invalidate()
                Return
            End If

            If _shapeDragging AndAlso Not String.IsNullOrWhiteSpace(_insertToolMode) Then
                Dim currentDrawPoint = e.Location
                Dim constrainShape = ((Control.ModifierKeys And Keys.Shift) = Keys.Shift)

                ' With Shift held, the current point is snapped by ConstrainShapePoint before it
                ' is stored.
                If constrainShape Then
                    currentDrawPoint = ConstrainShapePoint(_shapeStartPoint, currentDrawPoint, _insertToolMode)
                End If

                _shapeCurrentPoint = currentDrawPoint

                If String.Equals(_insertToolMode, "Drawing", StringComparison.OrdinalIgnoreCase) AndAlso _drawingObject IsNot Nothing Then
                    ' A Shift-constrained freehand stroke is replaced by a straight two-point line
                    ' from the start point.
                    If constrainShape Then
                        _drawingObject.Points.Clear()
                        _drawingObject.Points.Add(NormalizePoint(_shapeStartPoint))
                        _drawingObject.Points.Add(NormalizePoint(currentDrawPoint))
                    Else
                        Dim newPoint = NormalizePoint(currentDrawPoint)
                        ' A new freehand point is added only when it differs from the last point
                        ' by more than 0.001 in normalized units on either axis. This stops
                        ' repeated move events from piling up duplicate points.
                        If _drawingObject.Points.Count = 0 OrElse Math.Abs(_drawingObject.Points(_drawingObject.Points.Count - 1).X - newPoint.X) > 0.001F OrElse Math.Abs(_drawingObject.Points(_drawingObject.Points.Count - 1).Y - newPoint.Y) > 0.001F Then
                            _drawingObject.Points.Add(newPoint)
                        End If
                    End If
                End If

                _pagePicture.Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Rectangles, ellipses and ovals become squares whose side is the larger delta, keeping
        ''' the drag direction. Example: start (10,10) and current (40,20) give size 30, so the
        ''' point is (40,40). The shape name is compared in lowercase, and a Nothing name is treated
        ''' as empty.
        ''' </summary>
        Private Function ConstrainShapePoint(startPoint As Point, currentPoint As Point, shapeType As String) As Point
            Dim deltaX = currentPoint.X - startPoint.X
            Dim deltaY = currentPoint.Y - startPoint.Y
            Dim kind = If(shapeType, String.Empty).ToLowerInvariant()

            If kind = "rectangle" OrElse kind = "ellipse" OrElse kind = "oval" Then
                Dim size = Math.Max(Math.Abs(deltaX), Math.Abs(deltaY))
                Return New Point(startPoint.X + If(deltaX < 0, -size, size), startPoint.Y + If(deltaY < 0, -size, size))
            End If

            ' Every other shape keeps its length and has its angle snapped to the nearest multiple
            ' of 45°. Example: delta (30,10) has an angle of about 0.32 rad, which is 0.41 steps
            ' and rounds to 0, so the point is (start.X+32, start.Y). Integer deltas give zero
            ' distance only when the points are equal, and then the point is returned unchanged.
            Dim distance = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
            If distance < 0.1 Then Return currentPoint

            Dim angle = Math.Atan2(deltaY, deltaX)
            Dim snapAngle = Math.PI / 4.0
            Dim snappedAngle = Math.Round(angle / snapAngle) * snapAngle
            Return New Point(startPoint.X + CInt(Math.Cos(snappedAngle) * distance), startPoint.Y + CInt(Math.Sin(snappedAngle) * distance))
        End Function

        Private Sub PagePicture_MouseUp(sender As Object, e As MouseEventArgs)
            ' Scale mode ends its drag on any left-button release, whether or not a drag had
            ' started.
            If _pageContentScaleMode AndAlso e.Button = MouseButtons.Left Then
                FinishPageContentScaleDrag()
                Return
            End If

            If e.Button = MouseButtons.Left AndAlso _marqueeSelecting Then
                _marqueeCurrent = e.Location
                CompleteMarqueeSelection()
                Return
            End If

            ' Ending a rotate or move marks the document dirty even when the mouse never moved.
            If e.Button = MouseButtons.Left AndAlso (_rotatingShapeObject OrElse _movingShapeObject) Then
                _rotatingShapeObject = False
                _movingShapeObject = False
                _pagePicture.Capture = False
                DocumentSession.IsDirty = True
                _pagePicture.Invalidate()
                Return
            End If

            If e.Button = MouseButtons.Left AndAlso _resizingShapeObject Then
                _resizingShapeObject = False
                _resizeShapeHandle = String.Empty
                _pagePicture.Capture = False
                DocumentSession.IsDirty = True
                _pagePicture.Invalidate()
                Return
            End If

            If e.Button = MouseButtons.Left AndAlso _shapeDragging AndAlso Not String.IsNullOrWhiteSpace(_insertToolMode) Then
                _shapeDragging = False
                _pagePicture.Capture = False

                ' A freehand stroke is kept only if it has at least two points. The drawing tool
                ' is cancelled either way, so each tool activation produces at most one stroke.
                If String.Equals(_insertToolMode, "Drawing", StringComparison.OrdinalIgnoreCase) Then
                    If _drawingObject IsNot Nothing AndAlso _drawingObject.Points.Count > 1 Then
                        _shapeObjects.Add(_drawingObject)
                        SelectShapeObject(_drawingObject, False)
                        DocumentSession.IsDirty = True
                    End If

                    _drawingObject = Nothing
                    CancelInsertToolMode()
                Else
                    Dim endPoint = e.Location
                    ' Shift is checked again on release because the last MouseMove may not have
                    ' seen the final position or key state.
                    If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                        endPoint = ConstrainShapePoint(_shapeStartPoint, endPoint, _insertToolMode)
                    End If

                    Dim normalizedStart = NormalizePoint(_shapeStartPoint)
                    Dim normalizedEnd = NormalizePoint(endPoint)
                    Dim deltaX = Math.Abs(endPoint.X - _shapeStartPoint.X)
                    Dim deltaY = Math.Abs(endPoint.Y - _shapeStartPoint.Y)

                    ' A shape is created only if the drag spans at least 3 pixels on either axis,
                    ' which keeps a plain click from making a zero-size shape. The tool is
                    ' cancelled whether or not a shape was made.
                    If deltaX >= 3 OrElse deltaY >= 3 Then
                        Dim shapeObj = New PdfShapeObject() With {
                            .PageIndex = CurrentPageIndex,
                            .ShapeType = _insertToolMode,
                            .X1Ratio = normalizedStart.X,
                            .Y1Ratio = normalizedStart.Y,
                            .X2Ratio = normalizedEnd.X,
                            .Y2Ratio = normalizedEnd.Y,
                            .StrokeColor = _shapeStrokeColor,
                            .FillColor = _shapeFillColor,
                            .StrokeWidth = _shapeStrokeWidth,
                            .StrokeStyle = _shapeStrokeStyle
                        }

                        _shapeObjects.Add(shapeObj)
                        SelectShapeObject(shapeObj, False)
                        DocumentSession.IsDirty = True
                    End If

                    CancelInsertToolMode()
                End If

                _pagePicture.Invalidate()
            End If
        End Sub

        Private Sub PagePicture_PaintShapes(sender As Object, e As PaintEventArgs)
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' In scale mode only the scale preview is painted; shapes, selections and the marquee
            ' are skipped.
            If _pageContentScaleMode Then
                DrawPageContentScalePreview(e.Graphics)
                Return
            End If

            DrawModifiedOriginalTextErasePreview(e.Graphics)

            ' Only shapes on the current page are drawn. Selection handles are requested only when
            ' exactly one object is selected, so a multi-selection shows only the shared dashed
            ' bounds drawn below.
            For Each shapeObj In _shapeObjects.Where(Function(item) item.PageIndex = CurrentPageIndex)
                DrawShapePreview(e.Graphics, shapeObj)

                If IsObjectSelected(shapeObj.Id) Then
                    DrawShapeSelection(e.Graphics, shapeObj, SelectedObjectCount() = 1)
                End If
            Next

            If _shapeDragging Then
                If String.Equals(_insertToolMode, "Drawing", StringComparison.OrdinalIgnoreCase) Then
                    If _drawingObject IsNot Nothing Then DrawShapePreview(e.Graphics, _drawingObject)
                ElseIf Not String.IsNullOrWhiteSpace(_insertToolMode) Then
                    Dim normalizedStart = NormalizePoint(_shapeStartPoint)
                    Dim normalizedEnd = NormalizePoint(_shapeCurrentPoint)
                    ' The preview shape is built again on every paint from the start point and the
                    ' current drag point, and it is never added to _shapeObjects.
                    Dim previewShape = New PdfShapeObject() With {
                        .ShapeType = _insertToolMode,
                        .X1Ratio = normalizedStart.X,
                        .Y1Ratio = normalizedStart.Y,
                        .X2Ratio = normalizedEnd.X,
                        .Y2Ratio = normalizedEnd.Y,
                        .StrokeColor = _shapeStrokeColor,
                        .FillColor = _shapeFillColor,
                        .StrokeWidth = _shapeStrokeWidth,
                        .StrokeStyle = _shapeStrokeStyle
                    }
                    DrawShapePreview(e.Graphics, previewShape)
                End If
            End If

            If SelectedObjectCount() > 1 Then
                Dim selectionBounds = GetSelectedObjectBounds(False)
                If Not selectionBounds.IsEmpty Then
                    Using selectionPen As New Pen(AccentColor, 1.2F)
                        selectionPen.DashStyle = Drawing2D.DashStyle.Dash
                        e.Graphics.DrawRectangle(selectionPen, selectionBounds.X, selectionBounds.Y, selectionBounds.Width, selectionBounds.Height)
                    End Using
                End If
            End If

            If _marqueeSelecting Then
                Dim marqueeRect = GetMarqueeRectangle()
                ' The marquee is filled with the accent colour at alpha 30 under a dashed outline.
                Using selectionBrush As New SolidBrush(Color.FromArgb(30, AccentColor))
                    e.Graphics.FillRectangle(selectionBrush, marqueeRect)
                End Using
                Using selectionPen As New Pen(AccentColor, 1.0F)
                    selectionPen.DashStyle = Drawing2D.DashStyle.Dash
                    e.Graphics.DrawRectangle(selectionPen, marqueeRect)
                End Using
            End If
        End Sub

    End Class
End Namespace
