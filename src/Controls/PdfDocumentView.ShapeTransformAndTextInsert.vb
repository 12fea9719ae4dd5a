' Gives the page view two interactive features. The first is selecting, moving, resizing and
' rotating shapes whose geometry is stored as fractions of the page picture's size. The second is
' a floating panel for typing text and inserting it as editable text objects on one or more pages.
' The drag methods read start values stored in fields when the mouse was pressed, such as the
' start mouse position, bounds, corner ratios, points and angle. Each mouse move recomputes from
' those values, so offsets do not build up. ShowTextOverlay builds the panel and keeps its
' controls in fields, dragging keeps _textInsertPoint in step with the panel, ApplyTextOverlay
' turns the input into PdfTextObject items, and CancelTextOverlay disposes the panel and resets
' those fields. The save and export methods hand the text, image and shape lists to
' PdfObjectExportService.ExportDocument.
Imports DraviTec.Models
Imports DraviTec.Services
Imports PdfiumViewer

Namespace Controls
Partial Public NotInheritable Class PdfDocumentView
    Inherits UserControl

    ' ─── Shape handles for Rectangle/Ellipse selection ───────────────────────
    Private Function GetShapePixelBounds(item As PdfShapeObject) As RectangleF
        ' Ratios are converted to pixels of the current picture size. For example, an X1Ratio of
        ' 0.25 on an 800 px wide picture gives x1 = 200.
        Dim x1 = CSng(item.X1Ratio * _pagePicture.Width)
        Dim y1 = CSng(item.Y1Ratio * _pagePicture.Height)
        Dim x2 = CSng(item.X2Ratio * _pagePicture.Width)
        Dim y2 = CSng(item.Y2Ratio * _pagePicture.Height)

        ' For freehand drawings, the box is the min/max of the stored points rather than the two
        ' corner ratios. A drawing with no points falls back to the corner ratios.
        If String.Equals(item.ShapeType, "Drawing", StringComparison.OrdinalIgnoreCase) AndAlso item.Points.Count > 0 Then
            x1 = item.Points.Min(Function(pt) pt.X) * _pagePicture.Width
            y1 = item.Points.Min(Function(pt) pt.Y) * _pagePicture.Height
            x2 = item.Points.Max(Function(pt) pt.X) * _pagePicture.Width
            y2 = item.Points.Max(Function(pt) pt.Y) * _pagePicture.Height
        End If

        ' The corners may be stored in either order. Taking min/max means that X2 < X1 still
        ' yields a box with a positive width.
        Return RectangleF.FromLTRB(Math.Min(x1, x2), Math.Min(y1, y2), Math.Max(x1, x2), Math.Max(y1, y2))
    End Function

    ''' <summary>
    ''' Returns eight 8x8 squares centred on the corners and edge midpoints, listed clockwise from
    ''' top-left. This order must match handleNames in HitTestShapeResizeHandle. s is half the
    ''' square size, which is what centres each square on its point.
    ''' </summary>
    Private Shared Function GetShapeHandleRects(r As RectangleF) As List(Of RectangleF)
        Dim s As Single = 4
        Return New List(Of RectangleF) From {
            New RectangleF(r.Left - s, r.Top - s, 8, 8),
            New RectangleF(r.Left + r.Width / 2 - s, r.Top - s, 8, 8),
            New RectangleF(r.Right - s, r.Top - s, 8, 8),
            New RectangleF(r.Right - s, r.Top + r.Height / 2 - s, 8, 8),
            New RectangleF(r.Right - s, r.Bottom - s, 8, 8),
            New RectangleF(r.Left + r.Width / 2 - s, r.Bottom - s, 8, 8),
            New RectangleF(r.Left - s, r.Bottom - s, 8, 8),
            New RectangleF(r.Left - s, r.Top + r.Height / 2 - s, 8, 8)
        }
    End Function

    ''' <summary>
    ''' Returns a handle code, or an empty string when no handle is under the point. The codes are
    ''' built from the letters T, B, L and R so ResizeSelectedShape can test each edge with
    ''' Contains.
    ''' </summary>
    Private Function HitTestShapeResizeHandle(p As Point, item As PdfShapeObject) As String
        Dim handleNames = New String() {"TL", "T", "TR", "R", "BR", "B", "BL", "L"}
        Dim rects = GetShapeHandleRects(GetShapePixelBounds(item))
        ' The first match wins, so on very small shapes, where squares overlap, the handle earlier
        ' in the clockwise list takes priority.
        For i = 0 To rects.Count - 1
            If rects(i).Contains(p) Then
                Return handleNames(i)
            End If
        Next
        Return String.Empty
    End Function

    Private Shared Function GetShapeRotateHandleCenter(r As RectangleF) As PointF
        ' The rotate knob sits 24 px above the middle of the top edge, outside the resize handles.
        Return New PointF(r.Left + r.Width / 2, r.Top - 24)
    End Function

    Private Function HitTestShapeRotateHandle(p As Point, item As PdfShapeObject) As Boolean
        Dim c = GetShapeRotateHandleCenter(GetShapePixelBounds(item))
        Dim dx As Double = p.X - c.X
        Dim dy As Double = p.Y - c.Y
        ' Hit if within 10 px of the knob centre. 100 is 10 squared, which avoids a square root.
        Return dx * dx + dy * dy <= 100
    End Function

    ''' <summary>
    ''' Applies the mouse offset since the press to the bounds saved at the press. The result is
    ''' clamped so that box stays fully on the picture. Example: picture 800 wide, start X 700 and
    ''' width 80, deltaX +50, gives newLeft = min(720, 750) = 720.
    ''' </summary>
    Private Sub MoveSelectedShape(mouse As Point)
        If _selectedShapeObject Is Nothing Then Return
        Dim deltaX As Single = mouse.X - _moveShapeStartMouse.X
        Dim deltaY As Single = mouse.Y - _moveShapeStartMouse.Y
        Dim startBounds = _moveShapeStartBounds
        Dim newLeft = Math.Max(0.0F, Math.Min(_pagePicture.Width - startBounds.Width, startBounds.X + deltaX))
        Dim newTop = Math.Max(0.0F, Math.Min(_pagePicture.Height - startBounds.Height, startBounds.Y + deltaY))
        ' The delta is recomputed after clamping so both branches below shift by the clamped
        ' amount. In the example above, deltaX becomes 20.
        deltaX = newLeft - startBounds.X
        deltaY = newTop - startBounds.Y

        ' A drawing moves each point from its saved start position. If no start points were saved,
        ' the corner-ratio branch is used instead.
        If String.Equals(_selectedShapeObject.ShapeType, "Drawing", StringComparison.OrdinalIgnoreCase) AndAlso _moveShapeStartPoints IsNot Nothing Then
            For i = 0 To Math.Min(_selectedShapeObject.Points.Count, _moveShapeStartPoints.Count) - 1
                Dim p = _moveShapeStartPoints(i)
                ' Each point is converted from ratio to pixels, shifted, and converted back.
                ' Math.Max(1, ...) avoids dividing by zero when the picture has no size.
                _selectedShapeObject.Points(i) = New PointF(
                    (p.X * _pagePicture.Width + deltaX) / Math.Max(1, _pagePicture.Width),
                    (p.Y * _pagePicture.Height + deltaY) / Math.Max(1, _pagePicture.Height))
            Next
        Else
            ' The corner ratios are shifted by the delta as a fraction of the picture size,
            ' starting from the values saved at the press.
            _selectedShapeObject.X1Ratio = _moveShapeStartX1 + deltaX / Math.Max(1, _pagePicture.Width)
            _selectedShapeObject.Y1Ratio = _moveShapeStartY1 + deltaY / Math.Max(1, _pagePicture.Height)
            _selectedShapeObject.X2Ratio = _moveShapeStartX2 + deltaX / Math.Max(1, _pagePicture.Width)
            _selectedShapeObject.Y2Ratio = _moveShapeStartY2 + deltaY / Math.Max(1, _pagePicture.Height)
        End If

        DocumentSession.IsDirty = True
        _pagePicture.Invalidate()
    End Sub

    Private Sub RotateSelectedShapeFromMouse(mouse As Point)
        If _selectedShapeObject Is Nothing Then Return
        ' Takes the mouse angle around _rotateShapeCenter in degrees. The rotation changes only by
        ' how far that angle has moved since the press, so grabbing the knob does not make the
        ' shape jump. Example: start rotation 10, start angle -90, current angle -45 gives 55.
        Dim mouseAngle = Math.Atan2(mouse.Y - _rotateShapeCenter.Y, mouse.X - _rotateShapeCenter.X) * 180 / Math.PI
        Dim newRotation = _rotateShapeStartRotation + (mouseAngle - _rotateShapeStartMouseAngle)
        ' Shift snaps to 15° steps, so 55 becomes Round(3.67)*15 = 60. Math.Round's default rounds
        ' exact halves to even, so 7.5° becomes 0°.
        If (ModifierKeys And Keys.Shift) = Keys.Shift Then
            newRotation = Math.Round(newRotation / 15) * 15
        End If
        ' Wraps the angle into (-180, 180]. For example, 190 becomes -170, and -180 becomes 180.
        Do While newRotation > 180
            newRotation -= 360
        Loop
        Do While newRotation <= -180
            newRotation += 360
        Loop

        _selectedShapeObject.Rotation = newRotation
        DocumentSession.IsDirty = True
        _pagePicture.Invalidate()
    End Sub

    Public ReadOnly Property SelectedShapeRotation As Double
        Get
            ' Reads as 0 when no shape is selected.
            Return If(_selectedShapeObject Is Nothing, 0.0, _selectedShapeObject.Rotation)
        End Get
    End Property

    Public Sub ApplySelectedShapeRotation(value As Double)
        ' Sets the angle exactly as given, without the wrapping into (-180, 180] that the mouse
        ' path applies, after recording an undo point.
        CaptureUndoPoint("Xoay Shape", False)
        If _selectedShapeObject Is Nothing Then Return
        _selectedShapeObject.Rotation = value
        DocumentSession.IsDirty = True
        _pagePicture.Invalidate()
    End Sub

    ''' <summary>
    ''' The undo point is taken by ApplySelectedShapeRotation, so a step undoes in one.
    ''' </summary>
    Public Sub RotateSelectedShape(delta As Double)
        If _selectedShapeObject Is Nothing Then Return
        ' The step is added to the current angle, so repeated calls accumulate.
        ApplySelectedShapeRotation(_selectedShapeObject.Rotation + delta)
    End Sub

    ''' <summary>
    ''' Resizes from the bounds and mouse position saved at the press. A moved left or top edge
    ''' keeps the opposite edge fixed, and every edge keeps at least 10 px of size. Example: handle
    ''' TL, bounds (100,100,50,50), delta (45,0) gives X = min(140,145) = 140 and width 10.
    ''' </summary>
    Private Sub ResizeSelectedShape(mouse As Point)
        If _selectedShapeObject Is Nothing Then Return
        Dim bounds = _resizeShapeStartBounds
        Dim deltaX As Single = mouse.X - _resizeShapeStartMouse.X
        Dim deltaY As Single = mouse.Y - _resizeShapeStartMouse.Y
        ' Multi-letter codes match several branches, so TL runs both the L and T blocks, while T
        ' runs only the T block.
        If _resizeShapeHandle.Contains("L") Then
            Dim right = bounds.Right
            bounds.X = Math.Min(right - 10, bounds.X + deltaX)
            bounds.Width = right - bounds.X
        End If
        If _resizeShapeHandle.Contains("R") Then
            bounds.Width = Math.Max(10, bounds.Width + deltaX)
        End If
        If _resizeShapeHandle.Contains("T") Then
            Dim bottom = bounds.Bottom
            bounds.Y = Math.Min(bottom - 10, bounds.Y + deltaY)
            bounds.Height = bottom - bounds.Y
        End If
        If _resizeShapeHandle.Contains("B") Then
            bounds.Height = Math.Max(10, bounds.Height + deltaY)
        End If
        ' Shift squares only rectangles, ellipses and ovals, using the larger side. The top-left
        ' corner stays put and the square grows to the right and down.
        If (ModifierKeys And Keys.Shift) = Keys.Shift Then
            If String.Equals(_selectedShapeObject.ShapeType, "Rectangle", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(_selectedShapeObject.ShapeType, "Ellipse", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(_selectedShapeObject.ShapeType, "Oval", StringComparison.OrdinalIgnoreCase) Then
                Dim side = Math.Max(bounds.Width, bounds.Height)
                bounds.Width = side
                bounds.Height = side
            End If
        End If
        ' The final clamp keeps the shape on the picture with at least 10 px of room. It can trim
        ' a Shift-squared shape back to a non-square at the page edge. A left or top edge past
        ' the page stops at it while the opposite edge stays.
        bounds = RectangleF.FromLTRB(Math.Max(0.0F, bounds.Left), Math.Max(0.0F, bounds.Top), bounds.Right, bounds.Bottom)
        bounds.X = Math.Max(0, Math.Min(bounds.X, _pagePicture.Width - 10))
        bounds.Y = Math.Max(0, Math.Min(bounds.Y, _pagePicture.Height - 10))
        bounds.Width = Math.Min(bounds.Width, _pagePicture.Width - bounds.X)
        bounds.Height = Math.Min(bounds.Height, _pagePicture.Height - bounds.Y)
        If String.Equals(_selectedShapeObject.ShapeType, "Drawing", StringComparison.OrdinalIgnoreCase) AndAlso _selectedShapeObject.Points.Count > 0 Then
            ' Points are mapped from the ones held at the press, so each move starts from the
            ' start bounds and moves do not add up.
            Dim old = _resizeShapeStartBounds
            For i = 0 To _selectedShapeObject.Points.Count - 1
                Dim pointX = _moveShapeStartPoints(i).X * _pagePicture.Width
                Dim pointY = _moveShapeStartPoints(i).Y * _pagePicture.Height
                ' Each point keeps its relative position inside the box. Example: old X 100 and
                ' width 200, with a point at 150, gives xr = 0.25. New X 50 and width 400 then
                ' puts the point at 150. A box narrower than 0.1 px collapses its points onto the
                ' left or top edge.
                Dim xr = If(old.Width < 0.1F, 0.0F, (pointX - old.X) / old.Width)
                Dim yr = If(old.Height < 0.1F, 0.0F, (pointY - old.Y) / old.Height)
                _selectedShapeObject.Points(i) = New PointF((bounds.X + xr * bounds.Width) / Math.Max(1, _pagePicture.Width), (bounds.Y + yr * bounds.Height) / Math.Max(1, _pagePicture.Height))
            Next
        Else
            ' The corners are written back normalised, with X1/Y1 at the top-left and X2/Y2 at the
            ' bottom-right, so any reversed corner order is replaced.
            _selectedShapeObject.X1Ratio = bounds.Left / Math.Max(1, _pagePicture.Width)
            _selectedShapeObject.Y1Ratio = bounds.Top / Math.Max(1, _pagePicture.Height)
            _selectedShapeObject.X2Ratio = bounds.Right / Math.Max(1, _pagePicture.Width)
            _selectedShapeObject.Y2Ratio = bounds.Bottom / Math.Max(1, _pagePicture.Height)
        End If
        DocumentSession.IsDirty = True
        _pagePicture.Invalidate()
    End Sub

    ' Hiển thị overlay chèn văn bản ngay đúng vị trí người dùng bấm trên trang PDF.
    Private Sub ShowTextOverlay()
        ' Removing any open panel first means only one text panel exists at a time.
        CancelTextOverlay()

        Dim overlay As New Panel With {
            .Size = New Size(430, 232),
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle
        }

        ' _textInsertPoint is relative to the picture. Adding the picture's location converts it
        ' to viewport client coordinates, where the panel lives.
        Dim desiredLeft = _pagePicture.Left + _textInsertPoint.X
        Dim desiredTop = _pagePicture.Top + _textInsertPoint.Y
        ' Keeps an 8 px margin inside the viewport. The inner Max(8, ...) pins the panel at 8 when
        ' the viewport is smaller than the panel. Example: viewport width 600 and panel 430 give a
        ' maximum left of 162.
        desiredLeft = Math.Max(8, Math.Min(desiredLeft, Math.Max(8, _viewerViewport.ClientSize.Width - overlay.Width - 8)))
        desiredTop = Math.Max(8, Math.Min(desiredTop, Math.Max(8, _viewerViewport.ClientSize.Height - overlay.Height - 8)))
        overlay.Location = New Point(desiredLeft, desiredTop)

        Dim dragHandle As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .BackColor = Color.FromArgb(243, 245, 248),
            .Cursor = Cursors.SizeAll
        }
        Dim dragLabel As New Label With {
            .Text = "↕  Kéo để di chuyển vị trí văn bản",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(8, 0, 0, 0),
            .ForeColor = TextPrimary,
            .Font = New Font("Segoe UI Semibold", 8.5F),
            .Cursor = Cursors.SizeAll
        }
        dragHandle.Controls.Add(dragLabel)
        ' The label fills the strip and receives its mouse events, so both the strip and the label
        ' get the same drag handlers.
        AddHandler dragHandle.MouseDown, AddressOf TextOverlayDrag_MouseDown
        AddHandler dragHandle.MouseMove, AddressOf TextOverlayDrag_MouseMove
        AddHandler dragHandle.MouseUp, AddressOf TextOverlayDrag_MouseUp
        AddHandler dragLabel.MouseDown, AddressOf TextOverlayDrag_MouseDown
        AddHandler dragLabel.MouseMove, AddressOf TextOverlayDrag_MouseMove
        AddHandler dragLabel.MouseUp, AddressOf TextOverlayDrag_MouseUp

        Dim editor As New TextBox With {
            .Multiline = True,
            .AcceptsReturn = True,
            .AcceptsTab = True,
            .ScrollBars = ScrollBars.Vertical,
            .Location = New Point(10, 38),
            .Size = New Size(408, 86),
            .Font = New Font("Segoe UI", 10.0F)
        }

        ' DropDownList restricts the choice to the listed fonts. Index 0, Arial, is the default.
        Dim fontCombo As New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Location = New Point(10, 134),
            .Size = New Size(145, 27)
        }
        fontCombo.Items.AddRange(New Object() {"Arial", "Segoe UI", "Tahoma", "Times New Roman", "Verdana"})
        fontCombo.SelectedIndex = 0

        ' Font size is limited to 6 to 96, defaulting to 12.
        Dim sizeBox As New NumericUpDown With {
            .Location = New Point(163, 134),
            .Size = New Size(58, 27),
            .Minimum = 6,
            .Maximum = 96,
            .Value = 12
        }

        Dim boldBox As New CheckBox With {
            .Text = "B",
            .Appearance = Appearance.Button,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .Location = New Point(229, 133),
            .Size = New Size(34, 28)
        }

        Dim italicBox As New CheckBox With {
            .Text = "I",
            .Appearance = Appearance.Button,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Italic),
            .Location = New Point(268, 133),
            .Size = New Size(34, 28)
        }

        Dim colorButton As New Button With {
            .Text = "Màu",
            .Location = New Point(309, 133),
            .Size = New Size(55, 28),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = _textColor
        }
        ' The label colour follows the brightness of the chosen colour, so it stays readable:
        ' white on dark colours, black on light ones.
        colorButton.ForeColor = If(_textColor.GetBrightness() < 0.5F, Color.White, Color.Black)
        ' The picked colour is stored in the _textColor field, so it carries over to the next
        ' panel and to the objects ApplyTextOverlay creates.
        AddHandler colorButton.Click, Sub()
                                          Using dialog As New ColorDialog With {.Color = _textColor}
                                              If dialog.ShowDialog(Me) = DialogResult.OK Then
                                                  _textColor = dialog.Color
                                                  colorButton.BackColor = _textColor
                                                  colorButton.ForeColor = If(_textColor.GetBrightness() < 0.5F, Color.White, Color.Black)
                                              End If
                                          End Using
                                      End Sub

        ' This box is enabled only when more than one page is selected.
        Dim applySelectedBox As New CheckBox With {
            .Text = "Áp dụng các trang đang chọn",
            .AutoSize = True,
            .Location = New Point(10, 174),
            .Enabled = (SelectedPageIndices.Count > 1),
            .Checked = False
        }

        Dim applyButton As New Button With {
            .Text = "Áp dụng",
            .Location = New Point(244, 190),
            .Size = New Size(82, 31),
            .BackColor = AccentColor,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        applyButton.FlatAppearance.BorderSize = 0

        Dim cancelButton As New Button With {
            .Text = "Hủy",
            .Location = New Point(334, 190),
            .Size = New Size(82, 31),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.White
        }

        AddHandler applyButton.Click, AddressOf ApplyTextOverlay
        AddHandler cancelButton.Click, Sub() CancelAddTextMode()

        overlay.Controls.Add(dragHandle)
        overlay.Controls.Add(editor)
        overlay.Controls.Add(fontCombo)
        overlay.Controls.Add(sizeBox)
        overlay.Controls.Add(boldBox)
        overlay.Controls.Add(italicBox)
        overlay.Controls.Add(colorButton)
        overlay.Controls.Add(applySelectedBox)
        overlay.Controls.Add(applyButton)
        overlay.Controls.Add(cancelButton)

        _viewerViewport.Controls.Add(overlay)
        overlay.BringToFront()

        ' The controls are kept in fields so ApplyTextOverlay can read the input and
        ' CancelTextOverlay can reset them all together.
        _textOverlay = overlay
        _textEditor = editor
        _textFontCombo = fontCombo
        _textSizeBox = sizeBox
        _textBoldBox = boldBox
        _textItalicBox = italicBox
        _textApplySelectedBox = applySelectedBox
        _textColorButton = colorButton

        ' The insert point follows the panel's clamped top-left corner, which may differ from the
        ' clicked point when the panel was pushed away from an edge.
        UpdateTextInsertPointFromOverlay()
        editor.Focus()
    End Sub

    Private Sub TextOverlayDrag_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse _textOverlay Is Nothing Then Return
        _textOverlayDragging = True
        ' The mouse is read from Cursor.Position in viewport coordinates, not from e.Location,
        ' because e is relative to whichever of the strip or label raised the event.
        _textOverlayDragStartMouse = _viewerViewport.PointToClient(Cursor.Position)
        _textOverlayDragStartLocation = _textOverlay.Location
    End Sub

    Private Sub TextOverlayDrag_MouseMove(sender As Object, e As MouseEventArgs)
        If Not _textOverlayDragging OrElse _textOverlay Is Nothing Then Return
        Dim mousePos = _viewerViewport.PointToClient(Cursor.Position)
        Dim deltaX = mousePos.X - _textOverlayDragStartMouse.X
        Dim deltaY = mousePos.Y - _textOverlayDragStartMouse.Y
        Dim newLeft = _textOverlayDragStartLocation.X + deltaX
        Dim newTop = _textOverlayDragStartLocation.Y + deltaY
        ' While dragging, the panel is kept fully inside the viewport, without the 8 px margin
        ' used when it opens.
        newLeft = Math.Max(0, Math.Min(newLeft, Math.Max(0, _viewerViewport.ClientSize.Width - _textOverlay.Width)))
        newTop = Math.Max(0, Math.Min(newTop, Math.Max(0, _viewerViewport.ClientSize.Height - _textOverlay.Height)))
        _textOverlay.Location = New Point(newLeft, newTop)
        _textOverlay.BringToFront()
        UpdateTextInsertPointFromOverlay()
    End Sub

    Private Sub TextOverlayDrag_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            _textOverlayDragging = False
            UpdateTextInsertPointFromOverlay()
        End If
    End Sub

    ''' <summary>
    ''' Does the inverse of the conversion in ShowTextOverlay. Example: panel at (300,120), picture
    ''' at (50,20), size 600x800 gives (250,100). The result is clamped to 0..size-1.
    ''' </summary>
    Private Sub UpdateTextInsertPointFromOverlay()
        If _textOverlay Is Nothing OrElse _pagePicture.Width <= 0 OrElse _pagePicture.Height <= 0 Then Return
        Dim newX = _textOverlay.Left - _pagePicture.Left
        Dim newY = _textOverlay.Top - _pagePicture.Top
        newX = Math.Max(0, Math.Min(newX, _pagePicture.Width - 1))
        newY = Math.Max(0, Math.Min(newY, _pagePicture.Height - 1))
        _textInsertPoint = New Point(newX, newY)
    End Sub

    ' Chuyển nội dung trong hộp thoại chèn văn bản thành 1 đối tượng text có thể sửa/di chuyển.
    Private Sub ApplyTextOverlay(sender As Object, e As EventArgs)
        ' An undo point is recorded, then empty input leaves add-text mode without adding
        ' anything.
        CaptureUndoPoint("Thêm văn bản", False)

        If _textEditor Is Nothing Then Return

        Dim inputText = _textEditor.Text
        If String.IsNullOrEmpty(inputText) Then
            CancelAddTextMode()
            Return
        End If

        If _pagePicture.Width <= 0 OrElse _pagePicture.Height <= 0 Then Return

        UpdateTextInsertPointFromOverlay()

        ' The position is stored as a fraction of the picture size, for example 250/600 ≈ 0.417.
        ' Since the insert point is at most size-1, the ratio stays below 1.
        Dim xRatio = Math.Max(0.0R, Math.Min(1.0R, _textInsertPoint.X / _pagePicture.Width))
        Dim yRatio = Math.Max(0.0R, Math.Min(1.0R, _textInsertPoint.Y / _pagePicture.Height))

        Dim targetPageIndices As New List(Of Integer)
        ' With the box ticked and pages selected, one identical object is created per selected
        ' page. Otherwise only the current page gets one.
        If _textApplySelectedBox IsNot Nothing AndAlso _textApplySelectedBox.Checked AndAlso SelectedPageIndices.Count > 0 Then
            targetPageIndices.AddRange(SelectedPageIndices)
        Else
            targetPageIndices.Add(CurrentPageIndex)
        End If

        Dim selectedTextObject As PdfTextObject = Nothing
        For Each pageIndex In targetPageIndices
            ' New boxes start at 24% of the page width and 6% of its height, anchored at the
            ' insert point.
            Dim textObject As New PdfTextObject With {
                .PageIndex = pageIndex,
                .Text = inputText,
                .XRatio = xRatio,
                .YRatio = yRatio,
                .WidthRatio = 0.24,
                .HeightRatio = 0.06,
                .Alignment = "Left",
                .FontName = If(_textFontCombo Is Nothing, "Arial", CStr(_textFontCombo.SelectedItem)),
                .FontSize = If(_textSizeBox Is Nothing, 12.0, CDbl(_textSizeBox.Value)),
                .Bold = _textBoldBox IsNot Nothing AndAlso _textBoldBox.Checked,
                .Italic = _textItalicBox IsNot Nothing AndAlso _textItalicBox.Checked,
                .ForeColor = _textColor
            }
            _editableTextObjects.Add(textObject)
            ' Only the object on the current page becomes selected. If the current page is not
            ' among the targets, nothing is selected and the page's text controls are rebuilt
            ' instead.
            If pageIndex = CurrentPageIndex AndAlso selectedTextObject Is Nothing Then
                selectedTextObject = textObject
            End If
        Next

        DocumentSession.IsDirty = True

        CancelTextOverlay()
        _addTextMode = False
        _pagePicture.Cursor = Cursors.Default
        _viewerViewport.Cursor = Cursors.Default

        If selectedTextObject IsNot Nothing Then
            ' The new object replaces any existing selection.
            _selectedObjectIds.Clear()
            _selectedObjectIds.Add(selectedTextObject.Id)
            ResetPrimaryObjectSelection()
            _selectedTextObject = selectedTextObject
            RefreshObjectSelectionVisuals()
        Else
            RefreshEditableTextOverlays()
        End If
    End Sub
    ''' <summary>
    ''' Removal or disposal errors are ignored, and the fields are reset regardless, so later code
    ''' sees no open panel. With no panel open, only the fields are reset.
    ''' </summary>
    Private Sub CancelTextOverlay()
        If _textOverlay IsNot Nothing Then
            Try
                _viewerViewport.Controls.Remove(_textOverlay)
                _textOverlay.Dispose()
            Catch
            End Try
        End If

        _textOverlay = Nothing
        _textEditor = Nothing
        _textFontCombo = Nothing
        _textSizeBox = Nothing
        _textBoldBox = Nothing
        _textItalicBox = Nothing
        _textApplySelectedBox = Nothing
        _textColorButton = Nothing
        _textOverlayDragging = False
    End Sub

    ' Ghi các text mới chèn vào file PDF để không mất khi mở lại hoặc xuất PDF.
    Public Sub SaveDocumentWithEditableText()
        ' Exports the working copy plus all text, image and shape lists to the original path. Only
        ' after the export returns are _saveGeneration advanced and the dirty flag cleared, so a
        ' throwing export leaves both unchanged.
        PdfObjectExportService.ExportDocument(DocumentSession.WorkingPath, DocumentSession.OriginalPath, _editableTextObjects, _editableImageObjects, _shapeObjects)
        _saveGeneration += 1
        DocumentSession.IsDirty = False
    End Sub

    ' Ghi text/image/shape đã chỉnh sửa ra đường dẫn được chọn.
    Public Sub SaveDocumentAsWithEditableText(destinationPath As String)
        ' Same as saving, but writes to the chosen destination.
        PdfObjectExportService.ExportDocument(DocumentSession.WorkingPath, destinationPath, _editableTextObjects, _editableImageObjects, _shapeObjects)
        _saveGeneration += 1
        DocumentSession.IsDirty = False
    End Sub

    Public Sub ExportSnapshot(destinationPath As String)
        ' A blank path is rejected. This export does not touch _saveGeneration or IsDirty, so it
        ' does not count as a save.
        If String.IsNullOrWhiteSpace(destinationPath) Then Throw New ArgumentException("Đường dẫn xuất tạm không hợp lệ.", NameOf(destinationPath))
        PdfObjectExportService.ExportDocument(DocumentSession.WorkingPath, destinationPath, _editableTextObjects, _editableImageObjects, _shapeObjects)
    End Sub

    ' Tạo lại vùng đối tượng chữ cho trang hiện tại khi render lại PDF.
    Private Sub RefreshEditableTextOverlays()
        ' Rebuilds the controls for the current page only. With no document or no rendered image,
        ' the page is left without text controls.
        ClearEditableTextControls()

        If _pdfDocument Is Nothing OrElse _pagePicture.Image Is Nothing Then Return

        For Each item In _editableTextObjects
            If item.PageIndex = CurrentPageIndex Then
                CreateEditableTextControl(item)
            End If
        Next
    End Sub

    ' Xóa control chữ tạm trên trang trước khi tạo lại hoặc đóng tài liệu.
    Private Sub ClearEditableTextControls()
        ' Each control is removed from the picture and disposed, ignoring errors. The dictionary
        ' is then cleared so no stale references remain.
        For Each textControl In _textObjectControls.Values
            Try
                _pagePicture.Controls.Remove(textControl)
                textControl.Dispose()
            Catch
            End Try
        Next

        _textObjectControls.Clear()
    End Sub

End Class
End Namespace
