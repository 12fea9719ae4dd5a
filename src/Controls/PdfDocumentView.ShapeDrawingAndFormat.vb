' Renders and edits the shapes and format settings of a PDF page view, and paints white masks over
' original PDF text that has been edited. All geometry is stored as fractions of the page picture
' and converted to pixels by multiplying by `_pagePicture` Width or Height each time it is drawn,
' hit-tested or resized. The `Selected*` properties read format values with a fixed precedence:
' the selected shape first, then a selected stamp text object, then the view-wide defaults. The
' matching `Apply*` methods first capture an undo point, then update that state, mark
' `DocumentSession` dirty and invalidate `_pagePicture` so the paint code redraws. Sizes in
' millimetres are derived from the PDF page size in points through the factor 25.4/72.
Imports DraviTec.Models
Imports System.Drawing.Drawing2D

Namespace Controls
Partial Public NotInheritable Class PdfDocumentView
    Inherits UserControl

    ''' <summary>
    ''' Paints white rectangles over the source area of each modified original PDF text item on the
    ''' current page, so the old rendering is hidden in the page image. Nothing is drawn until the
    ''' picture has a positive size, because every rectangle is scaled from that size.
    ''' </summary>
    Private Sub DrawModifiedOriginalTextErasePreview(g As Graphics)
        If g Is Nothing OrElse _pagePicture.Width <= 0 OrElse _pagePicture.Height <= 0 Then Return

        ' Unmodified items, items on other pages, and text not taken from the PDF are skipped, so
        ' only edited original text is masked.
        For Each textItem In _editableTextObjects
            If textItem Is Nothing OrElse
               textItem.PageIndex <> CurrentPageIndex OrElse
               Not textItem.IsOriginalPdfText OrElse
               Not textItem.IsModified Then
                Continue For
            End If

            Dim rects As New List(Of RectangleF)()
            ' Explicit erase rectangles take priority over the item's bounds. Any rectangle of 0.2
            ' px or less on either side is dropped as invisible.
            If textItem.SourceEraseRects IsNot Nothing AndAlso textItem.SourceEraseRects.Count > 0 Then
                For Each sourceRect In textItem.SourceEraseRects
                    Dim px As New RectangleF(
                        CSng(sourceRect.X * _pagePicture.Width),
                        CSng(sourceRect.Y * _pagePicture.Height),
                        CSng(sourceRect.Width * _pagePicture.Width),
                        CSng(sourceRect.Height * _pagePicture.Height))
                    If px.Width > 0.2F AndAlso px.Height > 0.2F Then
                        rects.Add(px)
                    End If
                Next
            Else
                ' Without erase rectangles, the text's original source bounds are used if it has
                ' them; otherwise its current bounds are used. Width and height are floored at
                ' 0.001 of the page, so a zero-size item still gets a small mask.
                Dim sx = If(textItem.HasSourceBounds, textItem.SourceXRatio, textItem.XRatio)
                Dim sy = If(textItem.HasSourceBounds, textItem.SourceYRatio, textItem.YRatio)
                Dim sw = If(textItem.HasSourceBounds, textItem.SourceWidthRatio, textItem.WidthRatio)
                Dim sh = If(textItem.HasSourceBounds, textItem.SourceHeightRatio, textItem.HeightRatio)
                rects.Add(New RectangleF(
                    CSng(sx * _pagePicture.Width),
                    CSng(sy * _pagePicture.Height),
                    CSng(Math.Max(0.001, sw) * _pagePicture.Width),
                    CSng(Math.Max(0.001, sh) * _pagePicture.Height)))
            End If

            ' Padding grows with the font size times the view scale, with the scale floored at
            ' 0.1, and is clamped to 0.35–1.0 px. For example, size 12 at scale 1 gives 0.216,
            ' which is raised to 0.35; size 40 at scale 2 gives 1.44, which is capped at 1.0.
            Dim erasePadding = CSng(Math.Max(0.35, Math.Min(1.0, textItem.FontSize * Math.Max(0.1, GetEffectiveScale()) * 0.018)))

            Using fillBrush As New SolidBrush(Color.White)
                For Each rect In rects
                    ' `rect` is a copy of the list element, so padding and clipping here change
                    ' only what is painted, not the stored list. Clipping to the picture keeps the
                    ' padded mask inside the page image.
                    rect.Inflate(erasePadding, erasePadding)
                    rect.Intersect(New RectangleF(0, 0, _pagePicture.Width, _pagePicture.Height))
                    If rect.Width > 0.2F AndAlso rect.Height > 0.2F Then
                        g.FillRectangle(fillBrush, rect)
                    End If
                Next
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Draws one shape in pixel space with its stroke, optional fill and rotation. The `Graphics`
    ''' state is saved and restored around the drawing, so the rotation transform does not leak into
    ''' later drawing on the same `g`.
    ''' </summary>
    Private Sub DrawShapePreview(g As Graphics, item As PdfShapeObject)
        ' The pen is at least 1 px wide even when the stored stroke width is smaller, for example
        ' the 0.5 minimum allowed by `ApplySelectedFormatWidth`.
        Using strokePen As New Pen(item.StrokeColor, CSng(Math.Max(1.0, item.StrokeWidth)))
            strokePen.StartCap = LineCap.Round
            strokePen.EndCap = LineCap.Round

            ' Style names match case-insensitively. A null style and any unknown name both fall
            ' back to a solid line.
            Select Case (If(item.StrokeStyle, "Solid")).ToLowerInvariant()
                Case "dash"
                    strokePen.DashStyle = Drawing2D.DashStyle.Dash
                Case "dot"
                    strokePen.DashStyle = Drawing2D.DashStyle.Dot
                Case "dashdot"
                    strokePen.DashStyle = Drawing2D.DashStyle.DashDot
                Case Else
                    strokePen.DashStyle = Drawing2D.DashStyle.Solid
            End Select

            ' The raw endpoints are used only by line, arrow and unknown types. Rectangles and
            ' ellipses use `shapeBounds`, and drawings use their own points.
            Dim x1 = CSng(item.X1Ratio * _pagePicture.Width)
            Dim y1 = CSng(item.Y1Ratio * _pagePicture.Height)
            Dim x2 = CSng(item.X2Ratio * _pagePicture.Width)
            Dim y2 = CSng(item.Y2Ratio * _pagePicture.Height)
            ' A drawing's bounds come from its points, so it turns about their centre.
            Dim shapeBounds As RectangleF = GetShapePixelBounds(item)

            Dim savedState = g.Save()

            ' A rotation is applied only above 0.01 degrees. Translating to the centre, rotating
            ' and translating back makes the shape turn about its own centre instead of the
            ' picture origin.
            If Math.Abs(item.Rotation) > 0.01 Then
                Dim cx As Single = shapeBounds.Left + shapeBounds.Width / 2.0F
                Dim cy As Single = shapeBounds.Top + shapeBounds.Height / 2.0F
                g.TranslateTransform(cx, cy)
                g.RotateTransform(CSng(item.Rotation))
                g.TranslateTransform(-cx, -cy)
            End If

            Select Case (If(item.ShapeType, String.Empty)).ToLowerInvariant()
                Case "rectangle"
                    Dim r As RectangleF = shapeBounds

                    ' A positive corner radius switches to a path from
                    ' `CreateRoundedRectanglePath`. The radius is passed in the same pixel units
                    ' as the rectangle.
                    If item.CornerRadius > 0 Then
                        Using roundedPath As GraphicsPath = CreateRoundedRectanglePath(r, CSng(item.CornerRadius))
                            ' Fill is skipped when the fill colour's alpha is zero, which is the
                            ' state `ClearSelectedFillColor` and type changes leave behind.
                            If item.FillColor.A > 0 Then
                                Using shapeBrush As New SolidBrush(item.FillColor)
                                    g.FillPath(shapeBrush, roundedPath)
                                End Using
                            End If

                            g.DrawPath(strokePen, roundedPath)
                        End Using
                    Else
                        If item.FillColor.A > 0 Then
                            Using shapeBrush As New SolidBrush(item.FillColor)
                                g.FillRectangle(shapeBrush, r)
                            End Using
                        End If

                        g.DrawRectangle(strokePen, r.X, r.Y, r.Width, r.Height)
                    End If

                Case "ellipse", "oval"
                    Dim oval As RectangleF = shapeBounds
                    If item.FillColor.A > 0 Then
                        Using shapeBrush As New SolidBrush(item.FillColor)
                            g.FillEllipse(shapeBrush, oval)
                        End Using
                    End If
                    g.DrawEllipse(strokePen, oval)

                Case "arrow"
                    ' The arrow head sits at (x2, y2). Its size is in multiples of the pen width.
                    ' The pen keeps its own copy of the cap, so this one is disposed at once.
                    Using arrowCap As New AdjustableArrowCap(5, 6, True)
                        strokePen.CustomEndCap = arrowCap
                    End Using
                    g.DrawLine(strokePen, x1, y1, x2, y2)

                Case "drawing"
                    ' Consecutive points are joined by straight segments. A drawing with fewer
                    ' than two points paints nothing.
                    If item.Points.Count > 1 Then
                        For pointIndex As Integer = 1 To item.Points.Count - 1
                            Dim p1 As PointF = item.Points(pointIndex - 1)
                            Dim p2 As PointF = item.Points(pointIndex)
                            g.DrawLine(strokePen, CSng(p1.X * _pagePicture.Width), CSng(p1.Y * _pagePicture.Height), CSng(p2.X * _pagePicture.Width), CSng(p2.Y * _pagePicture.Height))
                        Next
                    End If

                ' Any type not listed here, including "Line", is drawn as a plain segment from
                ' point 1 to point 2.
                Case Else
                    g.DrawLine(strokePen, x1, y1, x2, y2)
            End Select

            g.Restore(savedState)
        End Using
    End Sub

    ''' <summary>
    ''' True when a shape is the primary selection. Most shape-only editing below depends on this.
    ''' </summary>
    Public ReadOnly Property HasSelectedShape As Boolean
        Get
            Return _selectedShapeObject IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' A text object counts as a stamp when its `Role` is "Stamp" in any letter case. Stamps share
    ''' the stroke controls through their border properties.
    ''' </summary>
    Public ReadOnly Property SelectedTextIsStamp As Boolean
        Get
            Return _selectedTextObject IsNot Nothing AndAlso
                   String.Equals(_selectedTextObject.Role, "Stamp", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Resolves with the precedence shape, then stamp border, then the default stroke colour, so
    ''' the UI can show a value even when nothing is selected.
    ''' </summary>
    Public ReadOnly Property SelectedFormatColor As Color
        Get
            If _selectedShapeObject IsNot Nothing Then Return _selectedShapeObject.StrokeColor
            If SelectedTextIsStamp Then Return _selectedTextObject.BorderColor
            Return _shapeStrokeColor
        End Get
    End Property

    Public ReadOnly Property SelectedFormatWidth As Double
        Get
            If _selectedShapeObject IsNot Nothing Then Return _selectedShapeObject.StrokeWidth
            If SelectedTextIsStamp Then Return _selectedTextObject.BorderWidth
            Return _shapeStrokeWidth
        End Get
    End Property

    Public ReadOnly Property SelectedFormatStyle As String
        Get
            If _selectedShapeObject IsNot Nothing Then Return _selectedShapeObject.StrokeStyle
            If SelectedTextIsStamp Then Return _selectedTextObject.BorderStyle
            Return _shapeStrokeStyle
        End Get
    End Property

    ''' <summary>
    ''' Stamps are not consulted here, so with only a stamp selected this returns the default fill
    ''' colour.
    ''' </summary>
    Public ReadOnly Property SelectedFillColor As Color
        Get
            If _selectedShapeObject IsNot Nothing Then Return _selectedShapeObject.FillColor
            Return _shapeFillColor
        End Get
    End Property

    Public ReadOnly Property SelectedShapeType As String
        Get
            If _selectedShapeObject Is Nothing Then Return String.Empty
            Return If(_selectedShapeObject.ShapeType, String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Only rectangles and ellipses (including "oval") can be filled. `ApplySelectedShapeType`
    ''' relies on this to drop fill after a change to a line or arrow.
    ''' </summary>
    Public ReadOnly Property SelectedShapeCanFill As Boolean
        Get
            If _selectedShapeObject Is Nothing Then Return False
            Select Case (If(_selectedShapeObject.ShapeType, String.Empty)).ToLowerInvariant()
                Case "rectangle", "ellipse", "oval"
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Free-hand drawings cannot change type, because their geometry is a point list instead of two
    ''' endpoints.
    ''' </summary>
    Public ReadOnly Property SelectedShapeCanChangeType As Boolean
        Get
            Return _selectedShapeObject IsNot Nothing AndAlso
                   Not String.Equals(_selectedShapeObject.ShapeType, "Drawing", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Also stores the colour as the default fill, which `SelectedFillColor` returns when no shape
    ''' is selected. Unfillable or missing shapes return before any undo point is taken.
    ''' </summary>
    Public Sub ApplySelectedFillColor(value As Color)
        If _selectedShapeObject Is Nothing OrElse Not SelectedShapeCanFill Then Return
        CaptureUndoPoint("Đổi màu nền Shape", False)
        _shapeFillColor = value
        _selectedShapeObject.FillColor = value
        DocumentSession.IsDirty = True
        _pagePicture.Invalidate()
    End Sub

    ''' <summary>
    ''' Clearing means a fully transparent fill, which the preview treats as no fill.
    ''' </summary>
    Public Sub ClearSelectedFillColor()
        ApplySelectedFillColor(Color.Transparent)
    End Sub

    Public Sub ApplySelectedShapeType(value As String)
        If _selectedShapeObject Is Nothing OrElse Not SelectedShapeCanChangeType Then Return
        ' The input is trimmed and mapped case-insensitively to a canonical name. For example, "
        ' oval " becomes "Ellipse". Anything else returns before an undo point is captured, so
        ' unsupported values leave no undo entry.
        Dim nextType As String = (If(value, String.Empty)).Trim()
        Select Case nextType.ToLowerInvariant()
            Case "rectangle"
                nextType = "Rectangle"
            Case "ellipse", "oval"
                nextType = "Ellipse"
            Case "line"
                nextType = "Line"
            Case "arrow"
                nextType = "Arrow"
            Case Else
                Return
        End Select

        CaptureUndoPoint("Đổi kiểu Shape", False)
        _selectedShapeObject.ShapeType = nextType
        ' `SelectedShapeCanFill` now reflects the new type, so a change to Line or Arrow makes the
        ' fill transparent.
        If Not SelectedShapeCanFill Then
            _selectedShapeObject.FillColor = Color.Transparent
        End If
        ' Only rectangles use a corner radius, so it is reset to 0 for every other type.
        If Not String.Equals(nextType, "Rectangle", StringComparison.OrdinalIgnoreCase) Then
            _selectedShapeObject.CornerRadius = 0
        End If
        DocumentSession.IsDirty = True
        _pagePicture.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns the current page's size in PDF points. It returns `SizeF.Empty` when no document is
    ''' loaded or it has no pages, which callers treat as "no size available".
    ''' </summary>
    Private Function CurrentPdfPageSizePoints() As SizeF
        If _pdfDocument Is Nothing OrElse PageCount <= 0 Then Return SizeF.Empty
        Return _pdfDocument.PageSizes(CurrentPageIndex)
    End Function

    ''' <summary>
    ''' The pixel width is converted to a fraction of the picture and then to page millimetres. For
    ''' example, a 200 px shape in an 800 px picture of a 595 pt page gives 0.25 × 595 × 25.4 / 72 ≈
    ''' 52.5 mm. The divisor is floored at 1 to avoid dividing by zero.
    ''' </summary>
    Public ReadOnly Property SelectedShapeWidthMm As Double
        Get
            If _selectedShapeObject Is Nothing Then Return 0
            Dim pageSizePoints As SizeF = CurrentPdfPageSizePoints()
            If pageSizePoints.Width <= 0 Then Return 0
            Dim pixelBounds = GetShapePixelBounds(_selectedShapeObject)
            Return CDbl(pixelBounds.Width) / CDbl(Math.Max(1, _pagePicture.Width)) * pageSizePoints.Width * 25.4 / 72.0
        End Get
    End Property

    Public ReadOnly Property SelectedShapeHeightMm As Double
        Get
            If _selectedShapeObject Is Nothing Then Return 0
            Dim pageSizePoints As SizeF = CurrentPdfPageSizePoints()
            If pageSizePoints.Height <= 0 Then Return 0
            Dim pixelBounds = GetShapePixelBounds(_selectedShapeObject)
            Return CDbl(pixelBounds.Height) / CDbl(Math.Max(1, _pagePicture.Height)) * pageSizePoints.Height * 25.4 / 72.0
        End Get
    End Property

    ''' <summary>
    ''' Resizes the selected shape to a size in millimetres. The top-left corner is kept where
    ''' possible, and the shape is shifted left or up only when it would run past the page edge.
    ''' </summary>
    Public Sub ApplySelectedShapeSizeMm(widthMm As Double, heightMm As Double, keepRatio As Boolean)
        If _selectedShapeObject Is Nothing Then Return
        Dim pageSizePoints As SizeF = CurrentPdfPageSizePoints()
        If pageSizePoints.Width <= 0 OrElse pageSizePoints.Height <= 0 Then Return

        Dim pageWidthMm As Double = pageSizePoints.Width * 25.4 / 72.0
        Dim pageHeightMm As Double = pageSizePoints.Height * 25.4 / 72.0
        ' Each target is clamped between 0.1 mm and the page's own dimension. The current size is
        ' floored at 0.000001 so the ratio division below cannot divide by zero.
        Dim targetWidthMm As Double = Math.Max(0.1, Math.Min(pageWidthMm, widthMm))
        Dim targetHeightMm As Double = Math.Max(0.1, Math.Min(pageHeightMm, heightMm))
        Dim currentWidthMm As Double = Math.Max(0.000001, SelectedShapeWidthMm)
        Dim currentHeightMm As Double = Math.Max(0.000001, SelectedShapeHeightMm)

        ' With `keepRatio`, the smaller of the two scale factors wins. For example, a 40×20 mm
        ' shape asked to be 60×60 scales by min(1.5, 3) = 1.5 and becomes 60×30.
        If keepRatio Then
            Dim scaleByWidth As Double = targetWidthMm / currentWidthMm
            Dim scaleByHeight As Double = targetHeightMm / currentHeightMm
            Dim uniformScale As Double = Math.Min(scaleByWidth, scaleByHeight)
            targetWidthMm = Math.Max(0.1, Math.Min(pageWidthMm, currentWidthMm * uniformScale))
            targetHeightMm = Math.Max(0.1, Math.Min(pageHeightMm, currentHeightMm * uniformScale))
        End If

        ' Target sizes become fractions of the page, matching the ratio units that the shape
        ' coordinates are stored in.
        Dim widthRatio As Double = targetWidthMm / pageWidthMm
        Dim heightRatio As Double = targetHeightMm / pageHeightMm

        ' The undo point is captured only after every early return, so a rejected resize leaves no
        ' undo entry.
        CaptureUndoPoint("Đổi kích thước Shape", False)

        ' Each drawing point is re-expressed as a 0–1 position inside the old bounding box and
        ' then placed in the new box. A zero-size box is floored at 0.000001 to avoid division by
        ' zero.
        If String.Equals(_selectedShapeObject.ShapeType, "Drawing", StringComparison.OrdinalIgnoreCase) AndAlso _selectedShapeObject.Points.Count > 0 Then
            Dim minX As Double = _selectedShapeObject.Points.Min(Function(pt) CDbl(pt.X))
            Dim minY As Double = _selectedShapeObject.Points.Min(Function(pt) CDbl(pt.Y))
            Dim maxX As Double = _selectedShapeObject.Points.Max(Function(pt) CDbl(pt.X))
            Dim maxY As Double = _selectedShapeObject.Points.Max(Function(pt) CDbl(pt.Y))
            Dim oldWidth As Double = Math.Max(0.000001, maxX - minX)
            Dim oldHeight As Double = Math.Max(0.000001, maxY - minY)
            Dim maxMinX As Double = Math.Max(0.0, 1.0 - widthRatio)
            Dim maxMinY As Double = Math.Max(0.0, 1.0 - heightRatio)
            ' The left edge keeps its position unless the new width would overflow. For example,
            ' minX 0.8 with a width of 0.3 gives min(0.8, 0.7) = 0.7.
            Dim newMinX As Double = Math.Min(minX, maxMinX)
            Dim newMinY As Double = Math.Min(minY, maxMinY)

            For pointIndex As Integer = 0 To _selectedShapeObject.Points.Count - 1
                Dim oldPoint = _selectedShapeObject.Points(pointIndex)
                Dim xRatio As Double = (CDbl(oldPoint.X) - minX) / oldWidth
                Dim yRatio As Double = (CDbl(oldPoint.Y) - minY) / oldHeight
                _selectedShapeObject.Points(pointIndex) = New PointF(
                    CSng(newMinX + xRatio * widthRatio),
                    CSng(newMinY + yRatio * heightRatio))
            Next
        Else
            Dim minX As Double = Math.Min(_selectedShapeObject.X1Ratio, _selectedShapeObject.X2Ratio)
            Dim minY As Double = Math.Min(_selectedShapeObject.Y1Ratio, _selectedShapeObject.Y2Ratio)
            Dim oldWidth As Double = Math.Abs(_selectedShapeObject.X2Ratio - _selectedShapeObject.X1Ratio)
            Dim oldHeight As Double = Math.Abs(_selectedShapeObject.Y2Ratio - _selectedShapeObject.Y1Ratio)
            Dim newMinX As Double = Math.Min(minX, Math.Max(0.0, 1.0 - widthRatio))
            Dim newMinY As Double = Math.Min(minY, Math.Max(0.0, 1.0 - heightRatio))
            ' The endpoint order is preserved through the 0–1 positions, so a shape drawn
            ' right-to-left stays reversed. On a zero-extent axis, point 1 maps to the low edge
            ' and point 2 to the high edge, so that axis gains the full target extent.
            Dim x1Ratio As Double = If(oldWidth > 0.000001, (_selectedShapeObject.X1Ratio - minX) / oldWidth, 0.0)
            Dim x2Ratio As Double = If(oldWidth > 0.000001, (_selectedShapeObject.X2Ratio - minX) / oldWidth, 1.0)
            Dim y1Ratio As Double = If(oldHeight > 0.000001, (_selectedShapeObject.Y1Ratio - minY) / oldHeight, 0.0)
            Dim y2Ratio As Double = If(oldHeight > 0.000001, (_selectedShapeObject.Y2Ratio - minY) / oldHeight, 1.0)

            _selectedShapeObject.X1Ratio = newMinX + x1Ratio * widthRatio
            _selectedShapeObject.X2Ratio = newMinX + x2Ratio * widthRatio
            _selectedShapeObject.Y1Ratio = newMinY + y1Ratio * heightRatio
            _selectedShapeObject.Y2Ratio = newMinY + y2Ratio * heightRatio
        End If

        DocumentSession.IsDirty = True
        _pagePicture.Invalidate()
    End Sub

    ''' <summary>
    ''' The value is always stored as the default stroke colour and then copied to whatever is
    ''' selected. For a stamp, both its border and its text colour follow the value.
    ''' </summary>
    Public Sub ApplySelectedFormatColor(value As Color)
        CaptureUndoPoint("Đổi màu Shape", False)
        _shapeStrokeColor = value
        If _selectedShapeObject IsNot Nothing Then
            _selectedShapeObject.StrokeColor = value
        End If

        If SelectedTextIsStamp Then
            _selectedTextObject.BorderColor = value
            _selectedTextObject.ForeColor = value
            ' The text overlays are rebuilt so the stamp's new look appears, in addition to
            ' repainting the page picture.
            RefreshEditableTextOverlays()
        End If

        DocumentSession.IsDirty = True
        _pagePicture.Invalidate()
    End Sub

    Public Sub ApplySelectedFormatWidth(value As Double)
        CaptureUndoPoint("Đổi độ dày Shape", False)
        ' Widths are clamped to 0.5–20 before being stored anywhere, so the default, the shape and
        ' the stamp border all share the same limits.
        Dim strokeWidth As Double = Math.Max(0.5, Math.Min(20, value))
        _shapeStrokeWidth = strokeWidth
        If _selectedShapeObject IsNot Nothing Then
            _selectedShapeObject.StrokeWidth = strokeWidth
        End If
        If SelectedTextIsStamp Then
            _selectedTextObject.BorderWidth = strokeWidth
            RefreshEditableTextOverlays()
        End If
        DocumentSession.IsDirty = True
        _pagePicture.Invalidate()
    End Sub

    Public Sub ApplySelectedFormatStyle(value As String)
        CaptureUndoPoint("Đổi kiểu nét Shape", False)
        ' A null or whitespace style is stored as "Solid". Other strings are stored as given, and
        ' the preview draws unrecognised names as solid.
        Dim style As String = If(String.IsNullOrWhiteSpace(value), "Solid", value)
        _shapeStrokeStyle = style
        If _selectedShapeObject IsNot Nothing Then
            _selectedShapeObject.StrokeStyle = style
        End If
        If SelectedTextIsStamp Then
            _selectedTextObject.BorderStyle = style
            RefreshEditableTextOverlays()
        End If
        DocumentSession.IsDirty = True
        _pagePicture.Invalidate()
    End Sub

    ''' <summary>
    ''' The corner radius follows the same shape, then stamp precedence as the stroke properties. It
    ''' returns 0 when neither is selected.
    ''' </summary>
    Public ReadOnly Property SelectedCornerRadius As Double
        Get
            If _selectedShapeObject IsNot Nothing Then Return _selectedShapeObject.CornerRadius
            If SelectedTextIsStamp Then Return _selectedTextObject.BorderRadius
            Return 0.0
        End Get
    End Property

    Public Sub ApplySelectedCornerRadius(value As Double)
        CaptureUndoPoint("Bo góc Shape", False)
        ' The radius is clamped to 0–60 and applied only to rectangle shapes and stamps. Overlays
        ' are refreshed unconditionally, even when only a shape changed.
        Dim radius As Double = Math.Max(0, Math.Min(60, value))
        If _selectedShapeObject IsNot Nothing AndAlso String.Equals(_selectedShapeObject.ShapeType, "Rectangle", StringComparison.OrdinalIgnoreCase) Then
            _selectedShapeObject.CornerRadius = radius
        End If
        If SelectedTextIsStamp Then
            _selectedTextObject.BorderRadius = radius
        End If
        DocumentSession.IsDirty = True
        RefreshEditableTextOverlays()
        _pagePicture.Invalidate()
    End Sub

    ''' <summary>
    ''' Removes the shape from both the shape list and the multi-selection id set.
    ''' `ReconcilePrimaryObjectSelection` then brings the primary selection in line with what
    ''' remains before the visuals refresh.
    ''' </summary>
    Public Sub DeleteSelectedShape()
        If _selectedShapeObject Is Nothing Then Return
        CaptureUndoPoint("Xóa Shape", False)
        Dim deletedId As String = _selectedShapeObject.Id
        _shapeObjects.Remove(_selectedShapeObject)
        _selectedObjectIds.Remove(deletedId)
        ReconcilePrimaryObjectSelection()
        DocumentSession.IsDirty = True
        RefreshObjectSelectionVisuals()
    End Sub

    ''' <summary>
    ''' Returns the shape under a pixel location, or `Nothing`. Shapes are searched from the end of
    ''' the list, so the last matching entry wins.
    ''' </summary>
    Private Function HitTestShape(hitLocation As Point) As PdfShapeObject
        ' Shapes are hit within this 8 px tolerance, both around boxes and along segments.
        Dim hitRadius As Single = 8.0F

        For index As Integer = _shapeObjects.Count - 1 To 0 Step -1
            Dim item = _shapeObjects(index)
            If item.PageIndex <> CurrentPageIndex Then Continue For

            Dim x1 = CSng(item.X1Ratio * _pagePicture.Width)
            Dim y1 = CSng(item.Y1Ratio * _pagePicture.Height)
            Dim x2 = CSng(item.X2Ratio * _pagePicture.Width)
            Dim y2 = CSng(item.Y2Ratio * _pagePicture.Height)

            Select Case (If(item.ShapeType, String.Empty)).ToLowerInvariant()
                ' Rectangles and ellipses are hit anywhere inside their bounding box grown by the
                ' tolerance, including the interior and the box corners outside an ellipse.
                Case "rectangle", "ellipse", "oval"
                    Dim rect = RectangleF.FromLTRB(Math.Min(x1, x2) - hitRadius, Math.Min(y1, y2) - hitRadius, Math.Max(x1, x2) + hitRadius, Math.Max(y1, y2) + hitRadius)
                    If rect.Contains(hitLocation) Then Return item

                ' A drawing is hit near any of its segments. A drawing with fewer than two points
                ' is never hit.
                Case "drawing"
                    For pointIndex As Integer = 1 To item.Points.Count - 1
                        Dim p1 = New PointF(item.Points(pointIndex - 1).X * _pagePicture.Width, item.Points(pointIndex - 1).Y * _pagePicture.Height)
                        Dim p2 = New PointF(item.Points(pointIndex).X * _pagePicture.Width, item.Points(pointIndex).Y * _pagePicture.Height)
                        If DistanceToSegment(hitLocation, p1, p2) <= hitRadius Then
                            Return item
                        End If
                    Next

                Case Else
                    If DistanceToSegment(hitLocation, New PointF(x1, y1), New PointF(x2, y2)) <= hitRadius Then
                        Return item
                    End If
            End Select
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the distance from `p` to the closest point on segment a–b. The projection parameter
    ''' `t` is clamped to 0–1, so points beyond an end measure to that end. For example, a=(0,0),
    ''' b=(10,0), p=(15,3) gives t=1.5, clamped to 1, and a distance of √34 ≈ 5.83.
    ''' </summary>
    Private Shared Function DistanceToSegment(p As PointF, a As PointF, b As PointF) As Single
        Dim dx As Single = b.X - a.X
        Dim dy As Single = b.Y - a.Y

        ' A near-zero-length segment would divide by almost zero below, so its distance is
        ' measured to point a directly.
        If Math.Abs(dx) < 0.001F AndAlso Math.Abs(dy) < 0.001F Then
            Return CSng(Math.Sqrt((p.X - a.X) ^ 2 + (p.Y - a.Y) ^ 2))
        End If

        Dim t As Single = ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / (dx * dx + dy * dy)
        t = Math.Max(0.0F, Math.Min(1.0F, t))

        Dim px As Single = a.X + t * dx
        Dim py As Single = a.Y + t * dy

        Return CSng(Math.Sqrt((p.X - px) ^ 2 + (p.Y - py) ^ 2))
    End Function

    ''' <summary>
    ''' Draws a dashed box 4 px outside the shape and, when `showHandles` is true, the resize
    ''' handles and the rotate handle. The box is drawn unrotated, whatever the shape's rotation.
    ''' </summary>
    Private Sub DrawShapeSelection(g As Graphics, item As PdfShapeObject, Optional showHandles As Boolean = True)
        Dim x1 = CSng(item.X1Ratio * _pagePicture.Width)
        Dim y1 = CSng(item.Y1Ratio * _pagePicture.Height)
        Dim x2 = CSng(item.X2Ratio * _pagePicture.Width)
        Dim y2 = CSng(item.Y2Ratio * _pagePicture.Height)

        ' Drawings take their box from the extremes of their point list instead of the two
        ' endpoints.
        If String.Equals(item.ShapeType, "Drawing", StringComparison.OrdinalIgnoreCase) AndAlso item.Points.Count > 0 Then
            x1 = item.Points.Min(Function(pt) pt.X) * _pagePicture.Width
            y1 = item.Points.Min(Function(pt) pt.Y) * _pagePicture.Height
            x2 = item.Points.Max(Function(pt) pt.X) * _pagePicture.Width
            y2 = item.Points.Max(Function(pt) pt.Y) * _pagePicture.Height
        End If

        Dim selectionRect As RectangleF = RectangleF.FromLTRB(Math.Min(x1, x2) - 4.0F, Math.Min(y1, y2) - 4.0F, Math.Max(x1, x2) + 4.0F, Math.Max(y1, y2) + 4.0F)

        Using outlinePen As New Pen(AccentColor, 1.0F)
            outlinePen.DashStyle = Drawing2D.DashStyle.Dash
            ' Width and height are floored at 1 px so a degenerate box still shows an outline.
            g.DrawRectangle(outlinePen, selectionRect.X, selectionRect.Y, Math.Max(1.0F, selectionRect.Width), Math.Max(1.0F, selectionRect.Height))
        End Using

        If showHandles Then
            For Each handleRect In GetShapeHandleRects(selectionRect)
                g.FillRectangle(Brushes.White, handleRect)
                g.DrawRectangle(Pens.DodgerBlue, handleRect.X, handleRect.Y, handleRect.Width, handleRect.Height)
            Next

            ' The connector runs from the top centre of the box to 5 px below the rotate handle's
            ' centre, inside its 12 px circle. The circle is painted afterwards, so it covers the
            ' end of the connector.
            Dim center As PointF = GetShapeRotateHandleCenter(selectionRect)
            Using connectorPen As New Pen(Color.DodgerBlue, 1.0F)
                g.DrawLine(connectorPen, selectionRect.Left + selectionRect.Width / 2.0F, selectionRect.Top, center.X, center.Y + 5.0F)
            End Using
            g.FillEllipse(Brushes.White, center.X - 6.0F, center.Y - 6.0F, 12.0F, 12.0F)
            g.DrawEllipse(Pens.DodgerBlue, center.X - 6.0F, center.Y - 6.0F, 12.0F, 12.0F)
        End If
    End Sub

End Class
End Namespace
