' Supports three editing gestures on the rendered page: resizing several selected objects as a
' group, marquee (rubber-band) selection, and a page-content scale mode. For a group resize,
' mouse-down on a handle records the selection's pixel bounds, a snapshot of each selected object
' and an undo point. Each mouse-move then rebuilds every object's page ratios from those fixed
' snapshots, so successive moves never compound. Mouse-up clears the drag state and refreshes the
' selection visuals. Marquee selection keeps a start point and a current point, and on completion
' selects current-page objects whose pixel bounds intersect the dragged rectangle. The scale mode
' hides the text and image overlays, shows a lazily built toolbar and keeps a rectangle with eight
' handle squares around its edges.
Imports DraviTec.Models

Namespace Controls

    Partial Public NotInheritable Class PdfDocumentView
        Inherits UserControl

        ''' <summary>
        ''' Centres the handle panel on one of eight anchor points of the bounds by subtracting half
        ''' the panel width from both coordinates. The panel is assumed square. Any name not
        ''' matched, including "L", falls to the left-middle anchor. For example, a 10-pixel handle
        ''' named "BR" on bounds 100,50 with size 200x80 lands at 295,125.
        ''' </summary>
        Private Sub PositionGroupResizeHandle(handle As Panel, name As String, bounds As RectangleF)
            If handle Is Nothing Then Return
            Dim halfSize As Integer = handle.Width \ 2
            Dim x As Integer
            Dim y As Integer
            Select Case name
                Case "TL"
                    x = CInt(bounds.Left) - halfSize
                    y = CInt(bounds.Top) - halfSize
                Case "T"
                    x = CInt(bounds.Left + bounds.Width / 2) - halfSize
                    y = CInt(bounds.Top) - halfSize
                Case "TR"
                    x = CInt(bounds.Right) - halfSize
                    y = CInt(bounds.Top) - halfSize
                Case "R"
                    x = CInt(bounds.Right) - halfSize
                    y = CInt(bounds.Top + bounds.Height / 2) - halfSize
                Case "BR"
                    x = CInt(bounds.Right) - halfSize
                    y = CInt(bounds.Bottom) - halfSize
                Case "B"
                    x = CInt(bounds.Left + bounds.Width / 2) - halfSize
                    y = CInt(bounds.Bottom) - halfSize
                Case "BL"
                    x = CInt(bounds.Left) - halfSize
                    y = CInt(bounds.Bottom) - halfSize
                Case Else
                    x = CInt(bounds.Left) - halfSize
                    y = CInt(bounds.Top + bounds.Height / 2) - halfSize
            End Select
            handle.Location = New Point(x, y)
        End Sub

        ''' <summary>
        ''' Re-places the handles after the selection bounds change, such as on every mouse-move of
        ''' a group resize. Each handle's anchor name is read back from its Tag, with the
        ''' "groupresize:" prefix removed.
        ''' </summary>
        Private Sub PositionExistingGroupResizeHandles()
            If _groupResizeHandles.Count = 0 Then Return
            Dim selectionBounds = GetSelectedObjectBounds(False)
            If selectionBounds.IsEmpty Then Return
            For Each handlePanel In _groupResizeHandles
                ' Skips disposed or untagged panels, so stale entries left in the list are
                ' harmless here.
                If handlePanel Is Nothing OrElse handlePanel.IsDisposed OrElse handlePanel.Tag Is Nothing Then Continue For
                Dim handleName = CStr(handlePanel.Tag).Replace("groupresize:", "")
                PositionGroupResizeHandle(handlePanel, handleName, selectionBounds)
                ' Bringing each handle to the front keeps it above object overlays that were just
                ' moved or resized under it.
                handlePanel.BringToFront()
            Next
        End Sub

        ''' <summary>
        ''' Records the start state of a group resize for the current page only. Pixel bounds are
        ''' recorded for every kind, the starting font size for text, and the pixel endpoints plus
        ''' pixel copies of the freehand points for shapes. Later resizes scale from these values,
        ''' not from the live objects.
        ''' </summary>
        Private Function CaptureSelectedGroupSnapshots() As List(Of GroupObjectSnapshot)
            Dim result As New List(Of GroupObjectSnapshot)()
            For Each item In _editableTextObjects
                If item.PageIndex = CurrentPageIndex AndAlso IsObjectSelected(item.Id) Then
                    result.Add(New GroupObjectSnapshot() With {.Kind = "Text", .TextObject = item, .Bounds = GetTextPixelBounds(item), .TextFontSize = item.FontSize})
                End If
            Next
            For Each item In _editableImageObjects
                ' Locked images are left out of the snapshot even if selected, so they can never
                ' be moved by a group resize.
                If item.PageIndex = CurrentPageIndex AndAlso IsObjectSelected(item.Id) AndAlso Not item.IsLocked Then
                    result.Add(New GroupObjectSnapshot() With {.Kind = "Image", .ImageObject = item, .Bounds = GetImagePixelBounds(item)})
                End If
            Next
            For Each item In _shapeObjects
                If item.PageIndex = CurrentPageIndex AndAlso IsObjectSelected(item.Id) Then
                    ' Shape ratios are turned into pixels using the current page picture size.
                    ' This puts them in the same space as the group bounds they are later scaled
                    ' against.
                    Dim snapshot As New GroupObjectSnapshot() With {.Kind = "Shape", .ShapeObject = item, .Bounds = GetShapePixelBounds(item), .ShapeStart = New PointF(CSng(item.X1Ratio * _pagePicture.Width), CSng(item.Y1Ratio * _pagePicture.Height)), .ShapeEnd = New PointF(CSng(item.X2Ratio * _pagePicture.Width), CSng(item.Y2Ratio * _pagePicture.Height)), .ShapePoints = New List(Of PointF)()}
                    For Each shapePoint In item.Points
                        snapshot.ShapePoints.Add(New PointF(shapePoint.X * _pagePicture.Width, shapePoint.Y * _pagePicture.Height))
                    Next
                    result.Add(snapshot)
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Starts a group resize only for a left press while more than one object is selected and
        ''' no locked image is among them. It also needs non-empty bounds and at least two
        ''' snapshots; otherwise no drag state or undo point is created.
        ''' </summary>
        Private Sub GroupResizeHandle_MouseDown(sender As Object, e As MouseEventArgs)
            If e.Button <> MouseButtons.Left Then Return
            If SelectedObjectCount() <= 1 OrElse HasLockedImageInSelection() Then Return
            Dim handlePanel = TryCast(sender, Panel)
            If handlePanel Is Nothing OrElse handlePanel.Tag Is Nothing Then Return
            _groupResizeStartBounds = GetSelectedObjectBounds(False)
            If _groupResizeStartBounds.IsEmpty Then Return
            _groupResizeSnapshots = CaptureSelectedGroupSnapshots()
            If _groupResizeSnapshots Is Nothing OrElse _groupResizeSnapshots.Count <= 1 Then Return
            ' The undo point is taken before any object changes, so one undo reverts the whole
            ' drag.
            CaptureUndoPoint("Resize nhóm đối tượng", False)
            _groupResizing = True
            _groupResizeHandle = CStr(handlePanel.Tag).Replace("groupresize:", "")
            ' The start mouse position is read in page-picture coordinates rather than from
            ' e.Location. The handle panel moves during the drag, so coordinates relative to the
            ' panel would drift.
            _groupResizeStartMouse = _pagePicture.PointToClient(Cursor.Position)
            ' Capturing the mouse on the handle keeps move and up events arriving at it even after
            ' the cursor leaves the small panel.
            handlePanel.Capture = True
        End Sub

        Private Sub GroupResizeHandle_MouseMove(sender As Object, e As MouseEventArgs)
            If Not _groupResizing OrElse _groupResizeSnapshots Is Nothing Then Return
            ' This uses the same page-picture coordinate space as the recorded start point, so the
            ' delta in ResizeSelectedGroup stays consistent.
            Dim mouse = _pagePicture.PointToClient(Cursor.Position)
            ResizeSelectedGroup(mouse)
        End Sub

        ''' <summary>
        ''' Ends the drag and drops the snapshots, leaving the start bounds stale until the next
        ''' mouse-down. Objects already hold their final ratios from the last move.
        ''' </summary>
        Private Sub GroupResizeHandle_MouseUp(sender As Object, e As MouseEventArgs)
            If e.Button <> MouseButtons.Left OrElse Not _groupResizing Then Return
            Dim handlePanel = TryCast(sender, Panel)
            If handlePanel IsNot Nothing Then handlePanel.Capture = False
            _groupResizing = False
            _groupResizeHandle = String.Empty
            _groupResizeSnapshots = Nothing
            DocumentSession.IsDirty = True
            RefreshObjectSelectionVisuals()
        End Sub

        ''' <summary>
        ''' Computes the new group rectangle from the start bounds plus the total mouse delta since
        ''' mouse-down, then applies it. Each call is absolute, not incremental. Handle letters
        ''' combine, so a corner name such as "TL" runs both the left-edge and top-edge branches.
        ''' </summary>
        Private Sub ResizeSelectedGroup(mouse As Point)
            Dim groupBounds = _groupResizeStartBounds
            Dim deltaX As Single = mouse.X - _groupResizeStartMouse.X
            Dim deltaY As Single = mouse.Y - _groupResizeStartMouse.Y

            ' Moving the left edge keeps the right edge fixed and stops 20 pixels short of it.
            ' Example: with Left 100 and Right 300, a drag of +250 gives min(280, 350) = 280, so
            ' the width is 20.
            If _groupResizeHandle.Contains("L") Then
                Dim newLeft As Single = Math.Min(groupBounds.Right - 20.0F, groupBounds.Left + deltaX)
                groupBounds.Width = groupBounds.Right - newLeft
                groupBounds.X = newLeft
            End If
            ' The right and bottom edges only change the size, with the same 20-pixel minimum.
            If _groupResizeHandle.Contains("R") Then
                groupBounds.Width = Math.Max(20.0F, groupBounds.Width + deltaX)
            End If
            If _groupResizeHandle.Contains("T") Then
                Dim newTop As Single = Math.Min(groupBounds.Bottom - 20.0F, groupBounds.Top + deltaY)
                groupBounds.Height = groupBounds.Bottom - newTop
                groupBounds.Y = newTop
            End If
            If _groupResizeHandle.Contains("B") Then
                groupBounds.Height = Math.Max(20.0F, groupBounds.Height + deltaY)
            End If

            ' With Shift held on a corner handle (a two-letter name), the start aspect ratio is
            ' kept by growing the smaller dimension to match the larger relative change. Example:
            ' start 200x100 gives ratio 2; a drag to 300x120 gives 2.5, which is greater than 2,
            ' so the height becomes 150.
            If (ModifierKeys And Keys.Shift) = Keys.Shift AndAlso _groupResizeHandle.Length = 2 AndAlso _groupResizeStartBounds.Width > 0.1F AndAlso _groupResizeStartBounds.Height > 0.1F Then
                Dim ratio As Single = _groupResizeStartBounds.Width / _groupResizeStartBounds.Height
                Dim nw As Single = groupBounds.Width
                Dim nh As Single = groupBounds.Height
                If nw / Math.Max(1.0F, nh) > ratio Then
                    nh = nw / ratio
                Else
                    nw = nh * ratio
                End If
                ' When the left or top edge is the one moving, the box is re-anchored to its fixed
                ' right or bottom edge so that edge stays in place as the size changes.
                If _groupResizeHandle.Contains("L") Then groupBounds.X = groupBounds.Right - nw
                If _groupResizeHandle.Contains("T") Then groupBounds.Y = groupBounds.Bottom - nh
                groupBounds.Width = nw
                groupBounds.Height = nh
            End If

            ' Page clamping runs after the ratio step, so at the page edge the clamp wins over the
            ' locked ratio. The left and top edges stop at the page and the right and bottom
            ' edges stay.
            groupBounds = RectangleF.FromLTRB(Math.Max(0.0F, groupBounds.Left), Math.Max(0.0F, groupBounds.Top), groupBounds.Right, groupBounds.Bottom)
            ' Past the right or bottom page edge, the size is cut back to the page but never below
            ' 20 pixels. A box starting within 20 pixels of that edge can therefore still extend
            ' beyond the page.
            If groupBounds.Right > _pagePicture.Width Then groupBounds.Width = Math.Max(20.0F, _pagePicture.Width - groupBounds.X)
            If groupBounds.Bottom > _pagePicture.Height Then groupBounds.Height = Math.Max(20.0F, _pagePicture.Height - groupBounds.Y)

            ApplyGroupResize(groupBounds)
            PositionExistingGroupResizeHandles()
            _pagePicture.Invalidate()
            DocumentSession.IsDirty = True
        End Sub

        ''' <summary>
        ''' Maps a point to the same relative position inside the new bounds. Example: x = 150 in
        ''' old bounds starting at Left 100 with Width 200 is 0.25 across; for new bounds starting
        ''' at Left 50 with Width 400 it maps to 150. A degenerate old side (0.1 pixels or less)
        ''' gives ratio 0, so points snap to the new left or top edge.
        ''' </summary>
        Private Function TransformGroupPoint(point As PointF, oldBounds As RectangleF, newBounds As RectangleF) As PointF
            Dim xRatio As Single = 0.0F, yRatio As Single = 0.0F
            If oldBounds.Width > 0.1F Then xRatio = (point.X - oldBounds.Left) / oldBounds.Width
            If oldBounds.Height > 0.1F Then yRatio = (point.Y - oldBounds.Top) / oldBounds.Height
            Return New PointF(newBounds.Left + xRatio * newBounds.Width, newBounds.Top + yRatio * newBounds.Height)
        End Function

        ''' <summary>
        ''' Transforms two opposite corners and rebuilds the rectangle from their min and max, so
        ''' the result is always normalised.
        ''' </summary>
        Private Function TransformGroupBounds(objectBounds As RectangleF, oldBounds As RectangleF, newBounds As RectangleF) As RectangleF
            Dim p1 = TransformGroupPoint(objectBounds.Location, oldBounds, newBounds)
            Dim p2 = TransformGroupPoint(New PointF(objectBounds.Right, objectBounds.Bottom), oldBounds, newBounds)
            Return RectangleF.FromLTRB(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y), Math.Max(p1.X, p2.X), Math.Max(p1.Y, p2.Y))
        End Function

        ''' <summary>
        ''' Writes new page-relative ratios into each snapshotted object and resizes its overlay
        ''' panel where one exists. Every value is derived from the snapshot, never from the
        ''' object's current state. Dividing by at least 1 pixel avoids division by zero on an empty
        ''' page picture.
        ''' </summary>
        Private Sub ApplyGroupResize(newBounds As RectangleF)
            If _groupResizeSnapshots Is Nothing Then Return
            For Each item In _groupResizeSnapshots
                If item Is Nothing Then Continue For
                Select Case item.Kind
                    Case "Text"
                        If item.TextObject Is Nothing Then Continue For
                        Dim textBounds = TransformGroupBounds(item.Bounds, _groupResizeStartBounds, newBounds)
                        ' Text boxes keep at least 4 pixels in each dimension, so a heavily shrunk
                        ' group still leaves a visible box.
                        textBounds.Width = Math.Max(4.0F, textBounds.Width)
                        textBounds.Height = Math.Max(4.0F, textBounds.Height)
                        item.TextObject.XRatio = textBounds.Left / Math.Max(1.0F, _pagePicture.Width)
                        item.TextObject.YRatio = textBounds.Top / Math.Max(1.0F, _pagePicture.Height)
                        item.TextObject.WidthRatio = textBounds.Width / Math.Max(1.0F, _pagePicture.Width)
                        item.TextObject.HeightRatio = textBounds.Height / Math.Max(1.0F, _pagePicture.Height)
                        ' The font scales by the smaller of the two group scale factors, limited
                        ' to 0.1 to 10. The result is then limited to 3 to 300 points. Example: a
                        ' group going from 200x100 to 300x120 scales by min(1.5, 1.2) = 1.2, so a
                        ' 12-point font becomes 14.4.
                        Dim widthScale = If(_groupResizeStartBounds.Width > 0.1F, newBounds.Width / _groupResizeStartBounds.Width, 1.0)
                        Dim heightScale = If(_groupResizeStartBounds.Height > 0.1F, newBounds.Height / _groupResizeStartBounds.Height, 1.0)
                        Dim effectiveScale = Math.Max(0.1, Math.Min(10.0, Math.Min(Math.Abs(widthScale), Math.Abs(heightScale))))
                        item.TextObject.FontSize = Math.Max(3.0, Math.Min(300.0, item.TextFontSize * effectiveScale))
                        item.TextObject.IsModified = True
                        Dim textPanel = GetTextPanel(item.TextObject)
                        If textPanel IsNot Nothing Then textPanel.Bounds = Rectangle.Round(textBounds)
                    Case "Image"
                        ' Locked images are checked again here, although the snapshot already
                        ' leaves them out.
                        If item.ImageObject Is Nothing OrElse item.ImageObject.IsLocked Then Continue For
                        Dim imageBounds = TransformGroupBounds(item.Bounds, _groupResizeStartBounds, newBounds)
                        ' Images keep a minimum of 8 pixels per side, larger than the 4-pixel
                        ' minimum for text.
                        imageBounds.Width = Math.Max(8.0F, imageBounds.Width)
                        imageBounds.Height = Math.Max(8.0F, imageBounds.Height)
                        item.ImageObject.XRatio = imageBounds.Left / Math.Max(1.0F, _pagePicture.Width)
                        item.ImageObject.YRatio = imageBounds.Top / Math.Max(1.0F, _pagePicture.Height)
                        item.ImageObject.WidthRatio = imageBounds.Width / Math.Max(1.0F, _pagePicture.Width)
                        item.ImageObject.HeightRatio = imageBounds.Height / Math.Max(1.0F, _pagePicture.Height)
                        Dim imagePanel = GetImagePanel(item.ImageObject)
                        If imagePanel IsNot Nothing Then imagePanel.Bounds = Rectangle.Round(imageBounds)
                    Case "Shape"
                        If item.ShapeObject Is Nothing Then Continue For
                        ' Freehand drawings are rebuilt point by point from the pixel snapshot and
                        ' stored as page ratios. Continue For then skips the endpoint update, so
                        ' only the point list changes for them.
                        If String.Equals(item.ShapeObject.ShapeType, "Drawing", StringComparison.OrdinalIgnoreCase) AndAlso item.ShapePoints IsNot Nothing AndAlso item.ShapePoints.Count > 0 Then
                            item.ShapeObject.Points.Clear()
                            For Each shapePoint In item.ShapePoints
                                Dim newPoint = TransformGroupPoint(shapePoint, _groupResizeStartBounds, newBounds)
                                item.ShapeObject.Points.Add(New PointF(newPoint.X / Math.Max(1.0F, _pagePicture.Width), newPoint.Y / Math.Max(1.0F, _pagePicture.Height)))
                            Next
                            Continue For
                        End If
                        ' Other shapes are defined only by their two endpoints. Mapping both keeps
                        ' lines and arrows pointing the same way inside the scaled group.
                        Dim p1 = TransformGroupPoint(item.ShapeStart, _groupResizeStartBounds, newBounds)
                        Dim p2 = TransformGroupPoint(item.ShapeEnd, _groupResizeStartBounds, newBounds)
                        item.ShapeObject.X1Ratio = p1.X / Math.Max(1.0F, _pagePicture.Width)
                        item.ShapeObject.Y1Ratio = p1.Y / Math.Max(1.0F, _pagePicture.Height)
                        item.ShapeObject.X2Ratio = p2.X / Math.Max(1.0F, _pagePicture.Width)
                        item.ShapeObject.Y2Ratio = p2.Y / Math.Max(1.0F, _pagePicture.Height)
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Normalises the two drag points so the rectangle is valid whichever direction the user
        ''' dragged.
        ''' </summary>
        Private Function GetMarqueeRectangle() As Rectangle
            Return Rectangle.FromLTRB(Math.Min(_marqueeStart.X, _marqueeCurrent.X), Math.Min(_marqueeStart.Y, _marqueeCurrent.Y), Math.Max(_marqueeStart.X, _marqueeCurrent.X), Math.Max(_marqueeStart.Y, _marqueeCurrent.Y))
        End Function

        ''' <summary>
        ''' Capturing the page picture makes sure the release arrives even if the drag leaves the
        ''' control. The additive flag decides later whether the existing selection is kept.
        ''' </summary>
        Private Sub StartMarqueeSelection(location As Point, additive As Boolean)
            _marqueeSelecting = True
            _marqueeStart = location
            _marqueeCurrent = location
            _marqueeAdditive = additive
            _pagePicture.Capture = True
            _pagePicture.Invalidate()
        End Sub

        ''' <summary>
        ''' Loads the PDF's own text objects for the current page only when none of its original-PDF
        ''' or OCR text objects is already present. Any exception during loading is ignored, and
        ''' selection goes on with the objects already present.
        ''' </summary>
        Private Sub EnsureSelectablePdfObjectsForCurrentPage()
            If _pdfDocument Is Nothing OrElse CurrentPageIndex < 0 OrElse CurrentPageIndex >= PageCount Then Return
            Dim hasPdfText As Boolean = _editableTextObjects.Any(Function(item) item IsNot Nothing AndAlso item.PageIndex = CurrentPageIndex AndAlso (item.IsOriginalPdfText OrElse String.Equals(item.Role, "OcrText", StringComparison.OrdinalIgnoreCase)))
            If Not hasPdfText Then
                Try
                    EnsurePdfTextObjectsForPage(CurrentPageIndex)
                Catch
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Finishes the rubber band. Selection uses intersection, not containment, so touching an
        ''' object is enough to select it.
        ''' </summary>
        Private Sub CompleteMarqueeSelection()
            Dim rect = GetMarqueeRectangle()
            _marqueeSelecting = False
            _pagePicture.Capture = False
            ' A drag smaller than 4 pixels in both directions counts as a click on empty space. A
            ' non-additive click clears the selection; an additive one leaves it unchanged.
            If rect.Width < 4 AndAlso rect.Height < 4 Then
                If Not _marqueeAdditive Then ClearObjectSelection(True)
                _pagePicture.Invalidate()
                Return
            End If

            ' Rubber-band selection must be able to include real PDF text/images, not only
            ' previously edited overlays.
            EnsureSelectablePdfObjectsForCurrentPage()

            ' A non-additive marquee replaces the selection; an additive one only adds ids to what
            ' is already selected.
            If Not _marqueeAdditive Then
                _selectedObjectIds.Clear()
                ResetPrimaryObjectSelection()
            End If
            For Each item In _editableTextObjects
                If item.PageIndex = CurrentPageIndex AndAlso rect.IntersectsWith(Rectangle.Round(GetTextPixelBounds(item))) Then
                    _selectedObjectIds.Add(item.Id)
                End If
            Next
            For Each item In _editableImageObjects
                If item.PageIndex = CurrentPageIndex AndAlso rect.IntersectsWith(Rectangle.Round(GetImagePixelBounds(item))) Then
                    _selectedObjectIds.Add(item.Id)
                End If
            Next
            For Each item In _shapeObjects
                If item.PageIndex = CurrentPageIndex Then
                    Dim shapeBounds = GetShapePixelBounds(item)
                    ' Shape bounds are inflated by 5 pixels. A horizontal or vertical line has
                    ' zero height or width and would otherwise be hard to catch.
                    shapeBounds.Inflate(5.0F, 5.0F)
                    If rect.IntersectsWith(Rectangle.Round(shapeBounds)) Then _selectedObjectIds.Add(item.Id)
                End If
            Next
            ' Reconciling after the ids are added lets the primary selection be chosen from the
            ' final set.
            ReconcilePrimaryObjectSelection()
            RefreshObjectSelectionVisuals()
        End Sub

        ''' <summary>
        ''' Deletes selected objects by id across all three collections, without filtering by page,
        ''' after taking a single undo point for the whole deletion.
        ''' </summary>
        Private Sub DeleteSelectedObjects()
            If SelectedObjectCount() = 0 Then Return
            CaptureUndoPoint("Xóa nhiều đối tượng", False)
            _editableTextObjects.RemoveAll(Function(item) IsObjectSelected(item.Id))
            _editableImageObjects.RemoveAll(Function(item) IsObjectSelected(item.Id))
            _shapeObjects.RemoveAll(Function(item) IsObjectSelected(item.Id))
            DocumentSession.IsDirty = True
            ClearObjectSelection(True)
        End Sub


        ''' <summary>
        ''' Enters the scale mode only when a document with pages is shown at a non-zero size. Any
        ''' selection, insert tool and inline text edit are ended first. The scale rectangle starts
        ''' inset 3 pixels from each client edge, with at least 20 pixels per side.
        ''' </summary>
        Public Sub StartPageContentScaleMode()
            If _pdfDocument Is Nothing OrElse PageCount <= 0 Then Return
            If _pagePicture.Width <= 0 OrElse _pagePicture.Height <= 0 Then Return
            ClearObjectSelection(True)
            CancelInsertToolMode()
            FinishInlineTextEdit(True, True)
            _pageContentScaleMode = True
            _pageContentScaleDragging = False
            _pageContentScaleMoving = False
            _pageContentScaleHandle = String.Empty
            _pageContentScaleRect = New RectangleF(3.0F, 3.0F, Math.Max(20.0F, _pagePicture.ClientSize.Width - 6.0F), Math.Max(20.0F, _pagePicture.ClientSize.Height - 6.0F))
            ' Object overlays are hidden while the mode is active, so the scale rectangle and its
            ' handles can be dragged over them.
            SetEditableObjectOverlaysVisible(False)
            EnsurePageContentScaleToolbar()
            PositionPageContentScaleToolbar()
            _pagePicture.Cursor = Cursors.SizeAll
            _pagePicture.Invalidate()
        End Sub

        ''' <summary>
        ''' Builds the toolbar once and then only shows it again on later calls. As a result, the
        ''' "keep ratio" check box keeps its last state between sessions of the mode.
        ''' </summary>
        Private Sub EnsurePageContentScaleToolbar()
            If _pageContentScaleToolbar IsNot Nothing Then
                _pageContentScaleToolbar.Visible = True
                Return
            End If

            Dim bar As New Panel() With {
                .Size = New Size(360, 38),
                .BackColor = Color.FromArgb(245, 247, 250),
                .BorderStyle = BorderStyle.FixedSingle
            }
            Dim hintLabel As New Label() With {
                .Text = "Kéo góc/cạnh để thu nội dung",
                .AutoSize = False,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Location = New Point(8, 6),
                .Size = New Size(151, 25),
                .ForeColor = TextPrimary,
                .Font = New Font("Segoe UI", 8.5F)
            }
            Dim keepRatioCheck As New CheckBox() With {
                .Text = "Giữ tỷ lệ",
                .Checked = True,
                .AutoSize = True,
                .Location = New Point(159, 10),
                .Font = New Font("Segoe UI", 8.5F)
            }
            Dim apply As New Button() With {
                .Text = "Áp dụng",
                .Location = New Point(244, 5),
                .Size = New Size(62, 27),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = AccentColor,
                .ForeColor = Color.White,
                .Cursor = Cursors.Hand
            }
            apply.FlatAppearance.BorderSize = 0
            Dim cancel As New Button() With {
                .Text = "Hủy",
                .Location = New Point(311, 5),
                .Size = New Size(42, 27),
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.White,
                .ForeColor = TextPrimary,
                .Cursor = Cursors.Hand
            }
            cancel.FlatAppearance.BorderColor = Color.FromArgb(190, 195, 205)

            ' Apply and cancel are wired once with the toolbar; cancel leaves the mode and
            ' restores the hidden overlays.
            AddHandler apply.Click, Sub(sender, e) ApplyPageContentScale()
            AddHandler cancel.Click, Sub(sender, e) ExitPageContentScaleMode(True)

            bar.Controls.Add(hintLabel)
            bar.Controls.Add(keepRatioCheck)
            bar.Controls.Add(apply)
            bar.Controls.Add(cancel)
            ' The check box reference is kept in a field so its Checked state can be read outside
            ' this method.
            _pageContentKeepRatio = keepRatioCheck
            _pageContentScaleToolbar = bar
            _pagePicture.Controls.Add(_pageContentScaleToolbar)
            _pageContentScaleToolbar.BringToFront()
        End Sub

        Private Sub PositionPageContentScaleToolbar()
            If _pageContentScaleToolbar Is Nothing Then Return
            ' Centres the toolbar horizontally, 8 pixels from the top, and keeps it at least 4
            ' pixels from the left when the page is narrower than the bar.
            Dim x As Integer = Math.Max(4, (_pagePicture.ClientSize.Width - _pageContentScaleToolbar.Width) \ 2)
            Dim y As Integer = 8
            _pageContentScaleToolbar.Location = New Point(x, y)
            _pageContentScaleToolbar.BringToFront()
        End Sub

        ''' <summary>
        ''' Resets every scale-mode flag and releases mouse capture so a drag interrupted by leaving
        ''' the mode stops cleanly. Callers can pass False to keep overlays hidden.
        ''' </summary>
        Private Sub ExitPageContentScaleMode(Optional restoreObjectOverlays As Boolean = True)
            _pageContentScaleMode = False
            _pageContentScaleDragging = False
            _pageContentScaleMoving = False
            _pageContentScaleHandle = String.Empty
            _pagePicture.Capture = False
            _pagePicture.Cursor = Cursors.Default
            If _pageContentScaleToolbar IsNot Nothing Then _pageContentScaleToolbar.Visible = False
            If restoreObjectOverlays Then SetEditableObjectOverlaysVisible(True)
            _pagePicture.Invalidate()
        End Sub

        ''' <summary>
        ''' Only text and image overlays are toggled; shapes have no controls in these dictionaries.
        ''' </summary>
        Private Sub SetEditableObjectOverlaysVisible(visible As Boolean)
            For Each overlay In _textObjectControls.Values
                overlay.Visible = visible
            Next
            For Each overlay In _imageObjectControls.Values
                overlay.Visible = visible
            Next
        End Sub

        ''' <summary>
        ''' Returns a 10x10 square centred on one of eight anchor points of the scale rectangle, or
        ''' an empty rectangle for an unknown name. Unlike the group handles, "L" is matched
        ''' explicitly here.
        ''' </summary>
        Private Function GetPageContentScaleHandleRect(name As String) As Rectangle
            Dim halfSize As Integer = 5
            Dim rect = _pageContentScaleRect
            Dim x As Single
            Dim y As Single
            Select Case name
                Case "TL"
                    x = rect.Left : y = rect.Top
                Case "T"
                    x = rect.Left + rect.Width / 2.0F : y = rect.Top
                Case "TR"
                    x = rect.Right : y = rect.Top
                Case "R"
                    x = rect.Right : y = rect.Top + rect.Height / 2.0F
                Case "BR"
                    x = rect.Right : y = rect.Bottom
                Case "B"
                    x = rect.Left + rect.Width / 2.0F : y = rect.Bottom
                Case "BL"
                    x = rect.Left : y = rect.Bottom
                Case "L"
                    x = rect.Left : y = rect.Top + rect.Height / 2.0F
                Case Else
                    Return Rectangle.Empty
            End Select
            Return New Rectangle(CInt(x) - halfSize, CInt(y) - halfSize, 10, 10)
        End Function

    End Class

End Namespace
