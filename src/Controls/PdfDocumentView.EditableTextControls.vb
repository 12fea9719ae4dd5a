' Turns each editable PDF text object into a Panel on _pagePicture, placed and sized from the
' object's ratio fields, sometimes holding a Label, with a context menu and, for a sole selection,
' eight resize handles. The panel's Paint handler draws by role: a white cover with new text for
' modified OCR text, rotated watermark text, a stamp border, and a dashed outline when selected.
' Panel and label share mouse handlers and the drag fields: MouseDown selects the object and
' records start points, MouseMove turns the pixel offset back into ratios and marks the session
' dirty, and MouseUp ends the drag. Double-click or the menu opens an inline TextBox inside the
' panel, which ends through FinishInlineTextEdit on lost focus, Escape or Ctrl+Enter.
Imports System.Drawing.Drawing2D
Imports DraviTec.Models
Imports DraviTec.Services

Namespace Controls
Partial Public NotInheritable Class PdfDocumentView
    Inherits UserControl

    ''' <summary>
    ''' Every position and size is a fraction of the page picture, so a picture with no area, or no
    ''' item, returns before any control is made.
    ''' </summary>
    Private Sub CreateEditableTextControl(item As PdfTextObject)
        If item Is Nothing OrElse _pagePicture.Width <= 0 OrElse _pagePicture.Height <= 0 Then Return
        ' The point size is FontSize times the effective scale (floored at 0.1), clamped to 6..72;
        ' FontSize 12 at scale 1.5 gives 18, and at scale 10 gives 72.
        Dim size = CSng(Math.Max(6, Math.Min(72, item.FontSize * Math.Max(0.1, GetEffectiveScale()))))
        Dim style = FontStyle.Regular
        If item.Bold Then style = style Or FontStyle.Bold
        If item.Italic Then style = style Or FontStyle.Italic
        If item.Underline Then style = style Or FontStyle.Underline
        If item.Strikeout Then style = style Or FontStyle.Strikeout

        Dim font As Font
        ' If the resolved font name cannot build a Font, Arial with the same size and style is
        ' used instead.
        Try
            ' Chọn font CJK từ Windows cho text có ký tự CJK, ngược lại dùng FontName gốc
            font = New Font(CjkTextSupport.ResolveFontName(item.Text, item.FontName), size, style, GraphicsUnit.Point)
        Catch
            font = New Font("Arial", size, style, GraphicsUnit.Point)
        End Try

        Dim isWatermark = String.Equals(item.Role, "Watermark", StringComparison.OrdinalIgnoreCase)
        ' Ratios become pixels clamped inside the picture: XRatio 0.5 on an 800-pixel-wide picture
        ' gives x 400, and a ratio above 1 gives 799.
        Dim x = Math.Max(0, Math.Min(_pagePicture.Width - 1, CInt(item.XRatio * _pagePicture.Width)))
        Dim y = Math.Max(0, Math.Min(_pagePicture.Height - 1, CInt(item.YRatio * _pagePicture.Height)))
        Dim isOcrText = String.Equals(item.Role, "OcrText", StringComparison.OrdinalIgnoreCase)

        Dim width As Integer
        ' With a stored WidthRatio the width follows it, floored at 4 pixels for OCR text and 50
        ' otherwise; without one, the box takes the room to the right less 8, kept within 80..280,
        ' so x 700 on an 800-wide picture gives 92.
        If item.WidthRatio > 0 Then
            width = Math.Max(If(isOcrText, 4, 50), CInt(item.WidthRatio * _pagePicture.Width))
        Else
            width = Math.Min(280, Math.Max(80, _pagePicture.Width - x - 8))
        End If

        Dim height As Integer
        ' A stored HeightRatio is floored the same way (4 for OCR, 24 otherwise); without one the
        ' height is the font's line height plus 8, at least 28.
        If item.HeightRatio > 0 Then
            height = Math.Max(If(isOcrText, 4, 24), CInt(item.HeightRatio * _pagePicture.Height))
        Else
            height = Math.Max(28, font.Height + 8)
        End If

        ' Watermarks drop the stored box and take a fixed area: on an 800x1000 picture they start
        ' at (40,150) with size 720x700.
        If isWatermark Then
            x = Math.Max(0, CInt(_pagePicture.Width * 0.05))
            y = Math.Max(0, CInt(_pagePicture.Height * 0.15))
            width = Math.Max(120, CInt(_pagePicture.Width * 0.9))
            height = Math.Max(80, CInt(_pagePicture.Height * 0.7))
        End If

        ' Width and height are cut to the room left from the origin, but the floor still wins:
        ' non-OCR text at x 790 on an 800-wide picture gets width 50.
        width = Math.Min(width, Math.Max(If(isOcrText, 4, 50), _pagePicture.Width - x))
        height = Math.Min(height, Math.Max(If(isOcrText, 4, 24), _pagePicture.Height - y))

        ' Only modified OCR text gets a white panel, matching the white cover its Paint handler
        ' draws; other panels stay transparent over the page image.
        Dim panel As New Panel() With {
            .BackColor = If(isOcrText AndAlso item.IsModified, Color.White, Color.Transparent),
            .BorderStyle = BorderStyle.None,
            .Cursor = If(_editTextMode, Cursors.IBeam, Cursors.SizeAll),
            .Location = New Point(x, y),
            .Size = New Size(width, height),
            .Tag = item,
            .TabStop = True
        }

        Dim textAlign = ContentAlignment.TopLeft
        ' Alignment is trimmed and compared case-insensitively; null or unknown text stays
        ' top-left, and "center" means middle-center only for stamps.
        Select Case (If(item.Alignment, String.Empty)).Trim().ToLowerInvariant()
            Case "center"
                textAlign = If(String.Equals(item.Role, "Stamp", StringComparison.OrdinalIgnoreCase), ContentAlignment.MiddleCenter, ContentAlignment.TopCenter)
            Case "right"
                textAlign = ContentAlignment.TopRight
        End Select

        ' OCR Text không cần Label visual (được vẽ bằng nền trắng),
        ' chỉ cần panel transparent để bắt sự kiện và là placeholder
        Dim label As Label = Nothing

        ' Watermark and OCR text get no Label because Paint draws their text; a label for
        ' unmodified original PDF text has transparent ink, so it shows nothing yet still takes
        ' clicks.
        If Not isWatermark AndAlso Not isOcrText Then
            ' Stamp + các text object khác: tạo Label bình thường
            label = New Label() With {
                .Dock = DockStyle.Fill,
                .Text = item.Text,
                .Font = font,
                .ForeColor = If(item.IsOriginalPdfText AndAlso Not item.IsModified, Color.Transparent, item.ForeColor),
                .BackColor = Color.Transparent,
                .TextAlign = textAlign,
                .Padding = New Padding(3, 2, 3, 2),
                .Cursor = If(_editTextMode, Cursors.IBeam, Cursors.SizeAll),
                .Tag = item
            }
            ' The label fills the panel and covers it, which is why it receives the same mouse
            ' handlers and context menu as the panel below.
            panel.Controls.Add(label)
        Else
            ' Without a label the font only sized the box.
            font.Dispose()
        End If

        ' Đăng ký events cho panel (và label nếu có)
        AddHandler panel.Paint, AddressOf EditableTextPanel_Paint
        ' Panel and label share these handlers; GetTextObjectFromSender finds the item from the
        ' Tag of either one.
        AddHandler panel.MouseDown, AddressOf EditableText_MouseDown
        AddHandler panel.MouseMove, AddressOf EditableText_MouseMove
        AddHandler panel.MouseUp, AddressOf EditableText_MouseUp
        AddHandler panel.DoubleClick, AddressOf EditableText_DoubleClick
        If label IsNot Nothing Then
            AddHandler label.MouseDown, AddressOf EditableText_MouseDown
            AddHandler label.MouseMove, AddressOf EditableText_MouseMove
            AddHandler label.MouseUp, AddressOf EditableText_MouseUp
            AddHandler label.DoubleClick, AddressOf EditableText_DoubleClick
        End If

        ' Context menu
        Dim ctxMenu = New ContextMenuStrip()
        ' Each Text goes through BilingualUi.T while the Tag keeps the untranslated caption as
        ' given.
        Dim mnuEdit = New ToolStripMenuItem(BilingualUi.T("Sửa văn bản")) With {.Tag = "Sửa văn bản"}
        Dim mnuCopy = New ToolStripMenuItem(BilingualUi.T("Sao chép")) With {.Tag = "Sao chép"}
        Dim mnuDuplicate = New ToolStripMenuItem(BilingualUi.T("Nhân bản")) With {.Tag = "Nhân bản"}
        Dim mnuProperties = New ToolStripMenuItem(BilingualUi.T("Thuộc tính...")) With {.Tag = "Thuộc tính..."}
        Dim mnuDelete = New ToolStripMenuItem(BilingualUi.T("Xóa")) With {.Tag = "Xóa", .ForeColor = Color.Firebrick}
        ' Every entry acts on this item, the one right-clicked, whatever is selected.
        AddHandler mnuEdit.Click, Sub() BeginInlineTextEdit(item)
        AddHandler mnuCopy.Click, Sub() CopyEditableTextObject(item)
        AddHandler mnuDuplicate.Click, Sub() DuplicateEditableTextObject(item)
        AddHandler mnuProperties.Click, Sub() EditEditableTextObject(item)
        AddHandler mnuDelete.Click, Sub() DeleteEditableTextObject(item)
        ctxMenu.Items.Add(mnuEdit)
        ctxMenu.Items.Add(New ToolStripSeparator())
        ctxMenu.Items.Add(mnuCopy)
        ctxMenu.Items.Add(mnuDuplicate)
        ctxMenu.Items.Add(New ToolStripSeparator())
        ctxMenu.Items.Add(mnuProperties)
        ctxMenu.Items.Add(New ToolStripSeparator())
        ctxMenu.Items.Add(mnuDelete)
        ' One menu instance serves both the panel and its label.
        panel.ContextMenuStrip = ctxMenu
        If label IsNot Nothing Then label.ContextMenuStrip = ctxMenu

        ' The panel is added and brought to front before being stored under item.Id in
        ' _textObjectControls, which GetTextPanel reads; storing again under the same Id replaces
        ' the entry.
        _pagePicture.Controls.Add(panel)
        panel.BringToFront()
        _textObjectControls(item.Id) = panel
        AddResizeHandles(panel, item)
    End Sub

    Private Sub AddResizeHandles(panel As Panel, item As PdfTextObject)
        ' Handles are added only when exactly one object is selected and it is this item.
        If panel Is Nothing OrElse item Is Nothing OrElse SelectedObjectCount() <> 1 OrElse Not IsObjectSelected(item.Id) Then Return
        ' The eight codes are four corners and four edge midpoints; each handle's Tag carries its
        ' code as "resize:" plus the name.
        Dim names = New String() {"TL", "T", "TR", "R", "BR", "B", "BL", "L"}
        For Each name As String In names
            Dim handle As New Panel() With {
                .Size = New Size(7, 7),
                .BackColor = Color.White,
                .BorderStyle = BorderStyle.FixedSingle,
                .Tag = "resize:" & name
            }

            ' The cursor follows the axis a handle moves along; "R" and "L" both fall to Case
            ' Else.
            Select Case name
                Case "TL", "BR"
                    handle.Cursor = Cursors.SizeNWSE
                Case "TR", "BL"
                    handle.Cursor = Cursors.SizeNESW
                Case "T", "B"
                    handle.Cursor = Cursors.SizeNS
                Case Else
                    handle.Cursor = Cursors.SizeWE
            End Select

            ' Handles are children of the text panel, so their positions are in panel coordinates.
            PositionResizeHandle(panel, handle, name)
            AddHandler handle.MouseDown, AddressOf ResizeHandle_MouseDown
            AddHandler handle.MouseMove, AddressOf ResizeHandle_MouseMove
            AddHandler handle.MouseUp, AddressOf ResizeHandle_MouseUp
            panel.Controls.Add(handle)
            handle.BringToFront()
        Next
    End Sub

    Private Sub PositionResizeHandle(panel As Panel, handle As Panel, name As String)
        ' Corner handles sit flush in the corners and edge handles are centred using half the
        ' handle width: on a 100x40 panel with 7-pixel handles "T" lands at (47,0) and "R" at
        ' (93,17). Any code not listed, "L" included, goes to the left middle, and negative values
        ' clamp to 0 when the panel is smaller than a handle.
        Dim half = handle.Width \ 2
        Dim x As Integer
        Dim y As Integer

        Select Case name
            Case "TL"
                x = 0 : y = 0
            Case "T"
                x = panel.Width \ 2 - half : y = 0
            Case "TR"
                x = panel.Width - handle.Width : y = 0
            Case "R"
                x = panel.Width - handle.Width : y = panel.Height \ 2 - half
            Case "BR"
                x = panel.Width - handle.Width : y = panel.Height - handle.Height
            Case "B"
                x = panel.Width \ 2 - half : y = panel.Height - handle.Height
            Case "BL"
                x = 0 : y = panel.Height - handle.Height
            Case Else
                x = 0 : y = panel.Height \ 2 - half
        End Select

        handle.Location = New Point(Math.Max(0, x), Math.Max(0, y))
    End Sub

    ''' <summary>
    ''' Draws in a fixed order, OCR cover, watermark, stamp border, selection outline; the role
    ''' checks are separate, so the selection outline stacks on top of whichever role was drawn.
    ''' </summary>
    Private Sub EditableTextPanel_Paint(sender As Object, e As PaintEventArgs)
        Dim panel = TryCast(sender, Panel)
        If panel Is Nothing Then Return
        Dim item = TryCast(panel.Tag, PdfTextObject)
        If item Is Nothing Then Return

        ' OCR/SmartEdit text: vẽ nền trắng che text gốc, vẽ text mới rõ nét
        If String.Equals(item.Role, "OcrText", StringComparison.OrdinalIgnoreCase) AndAlso item.IsModified Then
            ' The whole panel is cleared to white to hide the page text below, and the new text is
            ' drawn at 5..96 points, a wider range than the label's 6..72.
            e.Graphics.Clear(Color.White)
            If Not String.IsNullOrEmpty(item.Text) Then
                Dim style = FontStyle.Regular
                If item.Bold Then style = style Or FontStyle.Bold
                If item.Italic Then style = style Or FontStyle.Italic
                If item.Underline Then style = style Or FontStyle.Underline
                If item.Strikeout Then style = style Or FontStyle.Strikeout
                Dim fSize = CSng(Math.Max(5, Math.Min(96, item.FontSize * Math.Max(0.1, GetEffectiveScale()))))
                Dim f As Font = Nothing
                Try
                    f = New Font(CjkTextSupport.ResolveFontName(item.Text, item.FontName), fSize, style, GraphicsUnit.Point)
                Catch
                    f = New Font("Arial", fSize, style, GraphicsUnit.Point)
                End Try
                Using f
                    ' Vẽ text phủ trắng bằng GDI+ — cùng grid hiển thị với TextBox editor,
                    ' và có 1px left padding giống editor để khi bấm Enter text không dịch sang phải.
                    Dim rect = New Rectangle(1, 0, Math.Max(1, panel.ClientSize.Width - 2), Math.Max(1, panel.ClientSize.Height))
                    ' One line, vertically centred, with NoPrefix so "&" prints literally and
                    ' NoPadding so only the 1-pixel inset offsets the text.
                    Dim flags = TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding
                    TextRenderer.DrawText(e.Graphics, item.Text, f, rect, Color.Black, Color.White, flags)
                End Using
            End If
        End If

        If String.Equals(item.Role, "Watermark", StringComparison.OrdinalIgnoreCase) Then
            ' Watermark text uses a 6..180 point range, the item's FontName directly, and only
            ' bold and italic.
            Dim effectiveScale = Math.Max(0.1, GetEffectiveScale())
            Dim fontSize = CSng(Math.Max(6, Math.Min(180, item.FontSize * effectiveScale)))
            Dim style = FontStyle.Regular
            If item.Bold Then style = style Or FontStyle.Bold
            If item.Italic Then style = style Or FontStyle.Italic
            Dim font As Font = Nothing
            Try
                font = New Font(item.FontName, fontSize, style, GraphicsUnit.Point)
            Catch
                font = New Font("Arial", fontSize, style, GraphicsUnit.Point)
            End Try

            Using font
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                ' Save and Restore keep the rotation from reaching the stamp border and selection
                ' outline drawn later on the same Graphics.
                Dim state = e.Graphics.Save()
                Try
                    ' The origin moves to the panel centre before rotating by Rotation degrees, so
                    ' the text turns about the centre.
                    e.Graphics.TranslateTransform(panel.ClientSize.Width / 2.0F, panel.ClientSize.Height / 2.0F)
                    e.Graphics.RotateTransform(CSng(item.Rotation))
                    Using brush As New SolidBrush(item.ForeColor)
                        Using sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter}
                            ' The text box is centred on the origin: full panel width and 2.8 font
                            ' heights tall (at least 100), so a font height of 40 spans y -56 to
                            ' +56.
                            Dim textRect As New RectangleF(-panel.ClientSize.Width / 2.0F, -Math.Max(font.Height * 1.4F, 50.0F), panel.ClientSize.Width, Math.Max(font.Height * 2.8F, 100.0F))
                            e.Graphics.DrawString(item.Text, font, brush, textRect, sf)
                        End Using
                    End Using
                Finally
                    e.Graphics.Restore(state)
                End Try
            End Using
        End If

        If String.Equals(item.Role, "Stamp", StringComparison.OrdinalIgnoreCase) Then
            ' Pen width is at least 1; BorderStyle is matched case-insensitively, and null or
            ' unknown means solid.
            Using pen As New Pen(item.BorderColor, CSng(Math.Max(1, item.BorderWidth)))
                Select Case (If(item.BorderStyle, "Solid").ToLowerInvariant())
                    Case "dash"
                        pen.DashStyle = DashStyle.Dash
                    Case "dot"
                        pen.DashStyle = DashStyle.Dot
                    Case "dashdot"
                        pen.DashStyle = DashStyle.DashDot
                    Case Else
                        pen.DashStyle = DashStyle.Solid
                End Select
                ' The border rectangle is inset by 2 and shrunk by 5 to keep the pen inside the
                ' panel; a 100x40 panel gives (2,2,95,35).
                Using path = CreateRoundedRectanglePath(New RectangleF(2, 2, Math.Max(1, panel.Width - 5), Math.Max(1, panel.Height - 5)), CSng(Math.Max(0, item.BorderRadius)))
                    e.Graphics.DrawPath(pen, path)
                End Using
            End Using
        End If

        ' Hiển thị viền selection cho object đang được chọn
        If IsObjectSelected(item.Id) Then
            ' The dashed AccentColor outline runs along the panel's outermost pixels and is drawn
            ' last, over every other layer.
            Using pen As New Pen(AccentColor, 1.0!)
                pen.DashStyle = DashStyle.Dash
                e.Graphics.DrawRectangle(pen, 0, 0, Math.Max(0, panel.Width - 1), Math.Max(0, panel.Height - 1))
            End Using
        End If
    End Sub

    Private Shared Function CreateRoundedRectanglePath(rect As RectangleF, radius As Single) As GraphicsPath
        Dim path As New GraphicsPath()
        ' The radius is clamped to half the shorter side, so 30 on a 95x35 box becomes 17.5; below
        ' 0.5 a plain rectangle is returned.
        radius = Math.Max(0, Math.Min(radius, Math.Min(rect.Width, rect.Height) / 2.0F))
        If radius < 0.5F Then
            path.AddRectangle(rect)
            path.CloseFigure()
            Return path
        End If

        ' Four quarter arcs run clockwise from the top-left (start angle 180), and CloseFigure
        ' joins them with the straight edges.
        Dim d = radius * 2.0F
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    Private Function GetTextObjectFromSender(sender As Object) As PdfTextObject
        Dim control = TryCast(sender, Control)
        If control Is Nothing Then Return Nothing
        ' The control's own Tag is tried first, then its parent's Tag one level up, which covers a
        ' label inside a text panel.
        Dim item = TryCast(control.Tag, PdfTextObject)
        If item IsNot Nothing Then Return item
        If control.Parent IsNot Nothing Then Return TryCast(control.Parent.Tag, PdfTextObject)
        Return Nothing
    End Function

    Private Function GetTextPanel(item As PdfTextObject) As Panel
        If item Is Nothing Then Return Nothing
        Dim panel As Panel = Nothing
        ' Returns Nothing when the item has no panel registered under its Id.
        If _textObjectControls.TryGetValue(item.Id, panel) Then Return panel
        Return Nothing
    End Function

    Private Sub SelectEditableTextObject(item As PdfTextObject, Optional additive As Boolean = False)
        SelectTextObject(item, additive)
    End Sub

    ''' <summary>
    ''' Setting selects the given object alone.
    ''' </summary>
    Private WriteOnly Property SelectedTextObject As PdfTextObject
        Set(value As PdfTextObject)
            ' Passes no additive flag, so the selection is not extended.
            SelectEditableTextObject(value)
        End Set
    End Property

    Private Sub MoveTextObject(item As PdfTextObject, xRatio As Double, yRatio As Double)
        ' Only the ratios and the dirty flag change; unlike a drag, the panel is not moved and
        ' IsModified is left untouched.
        item.XRatio = xRatio
        item.YRatio = yRatio
        DocumentSession.IsDirty = True
    End Sub

    Private Sub EditableText_MouseDown(sender As Object, e As MouseEventArgs)
        ' Only the left button counts, and no press starts a drag while a resize is running.
        If e.Button <> MouseButtons.Left OrElse _resizingTextObject Then Return
        Dim item = GetTextObjectFromSender(sender)
        If item Is Nothing Then Return
        ' The first click rebuilds the text controls, so the second click of a double-click lands
        ' on a new control that never raises DoubleClick. It opens the editor here instead.
        If e.Clicks >= 2 Then
            ' e.Clicks of 2 or more goes to the double-click path and skips the drag setup.
            EditableText_DoubleClick(sender, e)
            Return
        End If
        ' An open inline editor is finished with (True, True) before the selection changes.
        If _inlineTextEditor IsNot Nothing Then FinishInlineTextEdit(True, True)
        Dim panel = GetTextPanel(item)
        If panel Is Nothing Then Return
        ' Holding Ctrl or Shift makes the selection additive, and an additive click never starts a
        ' drag.
        Dim additive = (ModifierKeys And Keys.Control) = Keys.Control OrElse (ModifierKeys And Keys.Shift) = Keys.Shift
        SelectEditableTextObject(item, additive)
        ' No drag starts if, after selecting, the item is not selected.
        If additive OrElse Not IsObjectSelected(item.Id) Then Return
        ' The panel is looked up again because selecting may have replaced the control stored for
        ' this Id.
        panel = GetTextPanel(item)
        If panel Is Nothing Then Return

        ' One undo point is captured per press, before any movement.
        CaptureUndoPoint("Di chuyển văn bản", False)
        _draggingTextObject = True
        ' Start points use Cursor.Position in page-picture coordinates because e.Location is
        ' relative to whichever control, panel or label, got the press.
        _dragTextStartMouse = _pagePicture.PointToClient(Cursor.Position)
        _dragTextStartLocation = panel.Location
        panel.BringToFront()
    End Sub

    Private Sub EditableText_MouseMove(sender As Object, e As MouseEventArgs)
        ' Any move without the left button ends the drag, covering a release that MouseUp did not
        ' receive.
        If e.Button <> MouseButtons.Left Then _draggingTextObject = False
        ' The drag moves the panel of _selectedTextObject, not of the sender.
        If Not _draggingTextObject OrElse _selectedTextObject Is Nothing Then Return
        Dim panel = GetTextPanel(_selectedTextObject)
        If panel Is Nothing Then Return
        Dim current = _pagePicture.PointToClient(Cursor.Position)
        Dim x = _dragTextStartLocation.X + current.X - _dragTextStartMouse.X
        Dim y = _dragTextStartLocation.Y + current.Y - _dragTextStartMouse.Y
        ' Clamping keeps the whole panel on the page: a 120-wide panel on an 800-wide picture can
        ' have x only in 0..680.
        x = Math.Max(0, Math.Min(x, Math.Max(0, _pagePicture.Width - panel.Width)))
        y = Math.Max(0, Math.Min(y, Math.Max(0, _pagePicture.Height - panel.Height)))
        ' A move that leaves the panel where it is, such as the one that follows the press, changes
        ' nothing, so a plain click does not mark the text modified.
        If panel.Location = New Point(x, y) Then Return
        panel.Location = New Point(x, y)
        ' Ratios come from the clamped pixels, and a picture with no width or height gives 0.
        _selectedTextObject.XRatio = If(_pagePicture.Width <= 0, 0, x / _pagePicture.Width)
        _selectedTextObject.YRatio = If(_pagePicture.Height <= 0, 0, y / _pagePicture.Height)
        _selectedTextObject.IsModified = True
        DocumentSession.IsDirty = True
        _pagePicture.Invalidate()
    End Sub

    Private Sub EditableText_MouseUp(sender As Object, e As MouseEventArgs)
        ' A left-button release ends the drag; the object's ratios were already updated during the
        ' moves.
        If e.Button = MouseButtons.Left Then _draggingTextObject = False
    End Sub

    Private Sub EditableText_DoubleClick(sender As Object, e As EventArgs)
        Dim item = GetTextObjectFromSender(sender)
        If item Is Nothing Then Return
        SelectEditableTextObject(item)
        ' Header and footer text opens HeaderFooterDialog instead of the inline editor.
        If String.Equals(item.Role, "Header", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(item.Role, "Footer", StringComparison.OrdinalIgnoreCase) Then
            HeaderFooterDialog()
        Else
            BeginInlineTextEdit(item)
        End If
    End Sub

    Private Sub BeginInlineTextEdit(item As PdfTextObject)
        If item Is Nothing Then Return

        ' An editor already open on another object is finished with (True, False) before the new
        ' one is built.
        If _inlineTextEditor IsNot Nothing Then FinishInlineTextEdit(True, False)
        ' Opening the editor ends a drag that the first click of a double-click started.
        _draggingTextObject = False

        SelectEditableTextObject(item)
        Dim panel = GetTextPanel(item)
        If panel Is Nothing Then Return

        Dim style = FontStyle.Regular
        If item.Bold Then style = style Or FontStyle.Bold
        If item.Italic Then style = style Or FontStyle.Italic
        If item.Underline Then style = style Or FontStyle.Underline
        If item.Strikeout Then style = style Or FontStyle.Strikeout

        ' The editor sits 1 pixel inside the panel, is at least 20x20, and OCR text is typed in
        ' black to match the black text Paint draws on white.
        Dim editor As New TextBox() With {
            .Multiline = True,
            .AcceptsReturn = True,
            .AcceptsTab = True,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .ForeColor = If(String.Equals(item.Role, "OcrText", StringComparison.OrdinalIgnoreCase), Color.Black, item.ForeColor),
            .Text = item.Text,
            .Location = New Point(1, 1),
            .Size = New Size(Math.Max(20, panel.Width - 2), Math.Max(20, panel.Height - 2)),
            .Tag = item
        }

        Dim isOcrText = String.Equals(item.Role, "OcrText", StringComparison.OrdinalIgnoreCase)
        If isOcrText Then
            ' Text OCR: single-line tương ứng một dòng PDF (không cho chuyển dòng bằng Enter)
            editor.Multiline = True
            editor.AcceptsReturn = False
            editor.AcceptsTab = False
            editor.WordWrap = False
            editor.ScrollBars = ScrollBars.None
            editor.TextAlign = HorizontalAlignment.Left
            ' OCR text uses the same 5..96 size as the Paint cover so the typed text lines up with
            ' the drawn text; other text uses the label's 6..72, with an unscaled Arial 10 as
            ' fallback.
            Dim fSize = CSng(Math.Max(5, Math.Min(96, item.FontSize * Math.Max(0.1, GetEffectiveScale()))))
            Try
                editor.Font = New Font(CjkTextSupport.ResolveFontName(item.Text, item.FontName), fSize, style, GraphicsUnit.Point)
            Catch
                editor.Font = New Font("Arial", fSize, style, GraphicsUnit.Point)
            End Try
        Else
            Try
                editor.Font = New Font(CjkTextSupport.ResolveFontName(item.Text, item.FontName), CSng(Math.Max(6, Math.Min(72, item.FontSize * Math.Max(0.1, GetEffectiveScale())))), style, GraphicsUnit.Point)
            Catch
                editor.Font = New Font("Arial", 10, style)
            End Try
        End If

        ' Losing focus calls FinishInlineTextEdit(True, True), Escape calls it with False, and
        ' Ctrl+Enter with True; a plain Enter is left to the TextBox.
        AddHandler editor.LostFocus, Sub() FinishInlineTextEdit(True, True)
        AddHandler editor.KeyDown, Sub(sender, e)
            If e.KeyCode = Keys.Escape Then
                FinishInlineTextEdit(False)
                e.Handled = True
                e.SuppressKeyPress = True
            ElseIf e.KeyCode = Keys.Enter AndAlso (ModifierKeys And Keys.Control) = Keys.Control Then
                FinishInlineTextEdit(True)
                e.Handled = True
                e.SuppressKeyPress = True
            End If
        End Sub

        ' The editor lives inside the panel and is held in _inlineTextEditor, which MouseDown and
        ' BeginInlineTextEdit check; the caret is then placed after the last character.
        panel.Controls.Add(editor)
        editor.BringToFront()
        _inlineTextEditor = editor
        editor.Focus()
        editor.SelectionStart = editor.TextLength
    End Sub

End Class
End Namespace
