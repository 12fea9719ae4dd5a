' Builds the main form's ribbon artwork and buttons, opens and saves PDF documents, and switches
' the context ribbon tabs as selections change in a document view. Icons are drawn as vector
' glyphs onto new bitmaps, and the caller owns each returned bitmap. OpenDocument creates a
' PdfDocumentView per tab and subscribes the selection handlers below. Those handlers share the
' nav-button state: _activeNavButton, _formatNavButton, _editTextNavButton and _navButtons.
' Switching tabs follows one pattern: set the active button, colour it Accent and the others
' TextMuted, refill the ribbon, then expand it.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports DraviTec.Controls
Imports DraviTec.Core
Imports DraviTec.Services

Namespace Forms
Partial Public NotInheritable Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Glyphs are laid out in a 28x28 design grid and scaled to the requested size. The caption
    ''' alone selects the drawing. Branches are tested in order, and the first match wins, so a
    ''' caption holding two keywords gets the earlier icon. Short words such as "lưu", "lên",
    ''' "xuống", "insert", "rotate", "delete", "link" and "xong" are compared for equality, not
    ''' containment, so they do not fire inside longer captions. A caption that matches nothing
    ''' falls through to a generic lined-page icon.
    ''' </summary>
    Friend Shared Function CreateRibbonMenuIcon(caption As String, glyph As String, iconColor As Color, size As Integer) As Bitmap
        Dim bitmap As New Bitmap(size, size)
        ' Fixing 96 DPI keeps the bitmap's pixel size and logical size the same wherever it is
        ' drawn.
        bitmap.SetResolution(96, 96)
        Using canvas = Graphics.FromImage(bitmap)
            canvas.SmoothingMode = SmoothingMode.AntiAlias
            canvas.PixelOffsetMode = PixelOffsetMode.HighQuality
            canvas.Clear(Color.Transparent)
            ' The key is normalised so that multi-line captions match single-line keywords. For
            ' example, "Lưu" + NewLine + "Thành" becomes "lưu thành". ToLowerInvariant keeps the
            ' Vietnamese diacritics, which the keywords also contain.
            Dim key = caption.Replace(Environment.NewLine, " ").Trim().ToLowerInvariant()
            ' Every coordinate below is in 28-unit space. With size 56 the scale is 2, so the
            ' rectangle at (3,8) sized 22x15 covers pixels (6,16) to (50,46). With size 28 nothing
            ' is scaled.
            Dim scale = size / 28.0F
            canvas.ScaleTransform(scale, scale)

            Using pen As New Pen(iconColor, 1.8F)
                pen.StartCap = LineCap.Round
                pen.EndCap = LineCap.Round
                pen.LineJoin = LineJoin.Round

                ' The solid brush is used only by the glyphs that draw text (watermark and bates).
                ' Every other branch ignores it.
                Dim brush As New SolidBrush(iconColor)
                ' Open: a folder outline with a raised tab along its top-left edge.
                If key.Contains("mở") Then
                    canvas.DrawRectangle(pen, 3, 8, 22, 15)
                    canvas.DrawLine(pen, 4, 8, 10, 8)
                    canvas.DrawLine(pen, 10, 8, 12, 5)
                    canvas.DrawLine(pen, 12, 5, 19, 5)
                ElseIf key.Contains("lưu thành") Then
                    canvas.DrawRectangle(pen, 5, 3, 18, 21)
                    canvas.DrawRectangle(pen, 9, 4, 9, 6)
                    canvas.DrawRectangle(pen, 9, 15, 10, 7)
                    canvas.DrawLine(pen, 20, 11, 25, 11)
                    canvas.DrawLine(pen, 23, 9, 25, 11)
                    canvas.DrawLine(pen, 23, 13, 25, 11)
                ElseIf key = "lưu" Then
                    canvas.DrawRectangle(pen, 5, 3, 18, 21)
                    canvas.DrawRectangle(pen, 9, 4, 9, 6)
                    canvas.DrawRectangle(pen, 9, 15, 10, 7)
                ElseIf key.Contains("trang trước") OrElse key = "lên" Then
                    canvas.DrawLine(pen, 18, 5, 10, 14)
                    canvas.DrawLine(pen, 10, 14, 18, 23)
                ElseIf key.Contains("trang sau") OrElse key = "xuống" Then
                    canvas.DrawLine(pen, 10, 5, 18, 14)
                    canvas.DrawLine(pen, 18, 14, 10, 23)
                ElseIf key.Contains("thu nhỏ") Then
                    canvas.DrawEllipse(pen, 4, 4, 15, 15)
                    canvas.DrawLine(pen, 17, 17, 24, 24)
                    canvas.DrawLine(pen, 8, 11.5F, 15, 11.5F)
                ElseIf key.Contains("phóng to") Then
                    canvas.DrawEllipse(pen, 4, 4, 15, 15)
                    canvas.DrawLine(pen, 17, 17, 24, 24)
                    canvas.DrawLine(pen, 8, 11.5F, 15, 11.5F)
                    canvas.DrawLine(pen, 11.5F, 8, 11.5F, 15)
                ElseIf key.Contains("vừa rộng") Then
                    canvas.DrawRectangle(pen, 4, 6, 20, 16)
                    canvas.DrawLine(pen, 7, 14, 21, 14)
                    canvas.DrawLine(pen, 7, 14, 10, 11)
                    canvas.DrawLine(pen, 7, 14, 10, 17)
                    canvas.DrawLine(pen, 21, 14, 18, 11)
                    canvas.DrawLine(pen, 21, 14, 18, 17)
                ElseIf key.Contains("vừa trang") OrElse key.Contains("set page") Then
                    canvas.DrawRectangle(pen, 6, 3, 16, 22)
                    canvas.DrawLine(pen, 9, 7, 19, 7)
                    canvas.DrawLine(pen, 9, 11, 19, 11)
                ElseIf key.Contains("văn bản") OrElse key.Contains("thêm chữ") Then
                    canvas.DrawLine(pen, 6, 5, 22, 5)
                    canvas.DrawLine(pen, 14, 5, 14, 23)
                    canvas.DrawLine(pen, 10, 23, 18, 23)
                ElseIf key.Contains("hình ảnh") OrElse key.Contains("chèn ảnh") Then
                    canvas.DrawRectangle(pen, 4, 5, 20, 18)
                    canvas.DrawEllipse(pen, 8, 8, 4, 4)
                    canvas.DrawLines(pen, New PointF() {
                        New PointF(6, 21), New PointF(12, 15), New PointF(16, 19), New PointF(20, 14), New PointF(23, 18)
                    })
                ElseIf key.Contains("stamp") Then
                    canvas.DrawEllipse(pen, 8, 3, 12, 10)
                    canvas.DrawLine(pen, 10, 12, 7, 20)
                    canvas.DrawLine(pen, 18, 12, 21, 20)
                    canvas.DrawRectangle(pen, 5, 20, 18, 4)
                ElseIf key.Contains("shape") Then
                    canvas.DrawRectangle(pen, 4, 6, 10, 10)
                    canvas.DrawEllipse(pen, 13, 11, 10, 10)
                ElseIf key.Contains("drawing") Then
                    canvas.DrawBezier(pen, 4, 21, 8, 7, 14, 24, 23, 6)
                    canvas.DrawLine(pen, 21, 5, 24, 8)
                ElseIf key.Contains("trang trắng") OrElse key.Contains("chèn pdf") OrElse key = "insert" Then
                    canvas.DrawRectangle(pen, 5, 3, 15, 21)
                    canvas.DrawLine(pen, 18, 17, 25, 17)
                    canvas.DrawLine(pen, 21.5F, 13.5F, 21.5F, 20.5F)
                ElseIf key.Contains("xoay") OrElse key = "rotate" Then
                    ' The arc starts at 210 degrees and sweeps 260 degrees. This leaves a gap near
                    ' the top right, where the two lines add an arrowhead.
                    canvas.DrawArc(pen, 5, 5, 18, 18, 210, 260)
                    canvas.DrawLine(pen, 21, 5, 24, 5)
                    canvas.DrawLine(pen, 24, 5, 24, 9)
                ElseIf key.Contains("nhân đôi") Then
                    canvas.DrawRectangle(pen, 8, 4, 14, 17)
                    canvas.DrawRectangle(pen, 4, 8, 14, 16)
                ElseIf key.Contains("xóa") OrElse key = "delete" Then
                    canvas.DrawLine(pen, 7, 7, 21, 7)
                    canvas.DrawLine(pen, 10, 4, 18, 4)
                    canvas.DrawRectangle(pen, 9, 8, 10, 15)
                    canvas.DrawLine(pen, 12, 11, 12, 20)
                    canvas.DrawLine(pen, 16, 11, 16, 20)
                ElseIf key.Contains("crop") Then
                    canvas.DrawLine(pen, 7, 3, 7, 20)
                    canvas.DrawLine(pen, 7, 20, 24, 20)
                    canvas.DrawLine(pen, 3, 8, 20, 8)
                    canvas.DrawLine(pen, 20, 8, 20, 25)
                ElseIf key.Contains("extract") Then
                    canvas.DrawRectangle(pen, 4, 3, 14, 21)
                    canvas.DrawLine(pen, 14, 14, 25, 14)
                    canvas.DrawLine(pen, 21, 10, 25, 14)
                    canvas.DrawLine(pen, 21, 18, 25, 14)
                ElseIf key.Contains("replace") Then
                    ' Two 145-degree arcs on the same circle leave two gaps. Together with the
                    ' arrowhead this reads as a cycling exchange symbol.
                    canvas.DrawArc(pen, 5, 5, 17, 17, 30, 145)
                    canvas.DrawArc(pen, 5, 5, 17, 17, 210, 145)
                    canvas.DrawLine(pen, 20, 5, 24, 6)
                    canvas.DrawLine(pen, 24, 6, 22, 10)
                ElseIf key.Contains("split") Then
                    canvas.DrawLine(pen, 5, 4, 23, 22)
                    canvas.DrawLine(pen, 23, 4, 5, 22)
                    canvas.DrawEllipse(pen, 3, 2, 6, 6)
                    canvas.DrawEllipse(pen, 19, 2, 6, 6)
                ElseIf key.Contains("header") Then
                    canvas.DrawRectangle(pen, 5, 3, 18, 22)
                    canvas.DrawLine(pen, 7, 8, 21, 8)
                    canvas.DrawLine(pen, 7, 20, 21, 20)
                ElseIf key.Contains("watermark") Then
                    canvas.DrawRectangle(pen, 5, 3, 18, 22)
                    ' Pixel units make the font size a design-grid size, so the letter scales with
                    ' the transform like the strokes do.
                    Using font As New Font("Segoe UI", 12, FontStyle.Bold, GraphicsUnit.Pixel)
                        canvas.DrawString("A", font, brush, 9, 8)
                    End Using
                ElseIf key.Contains("bates") Then
                    canvas.DrawRectangle(pen, 5, 3, 18, 22)
                    Using font As New Font("Segoe UI", 9, FontStyle.Bold, GraphicsUnit.Pixel)
                        canvas.DrawString("123", font, brush, 6, 10)
                    End Using
                ElseIf key.Contains("bookmark") Then
                    canvas.DrawLines(pen, New PointF() {
                        New PointF(8, 3), New PointF(20, 3), New PointF(20, 24), New PointF(14, 19), New PointF(8, 24), New PointF(8, 3)
                    })
                ElseIf key = "link" Then
                    canvas.DrawArc(pen, 3, 8, 13, 10, 120, 240)
                    canvas.DrawArc(pen, 12, 8, 13, 10, -60, 240)
                    canvas.DrawLine(pen, 10, 14, 18, 14)
                ElseIf key.Contains("skew") Then
                    canvas.DrawRectangle(pen, 6, 5, 16, 18)
                    canvas.DrawLine(pen, 3, 24, 25, 20)
                    canvas.DrawLine(pen, 18, 3, 24, 3)
                    canvas.DrawLine(pen, 24, 3, 24, 9)
                ElseIf key = "xong" Then
                    canvas.DrawLine(pen, 5, 14, 11, 20)
                    canvas.DrawLine(pen, 11, 20, 23, 7)
                Else
                    canvas.DrawRectangle(pen, 5, 3, 18, 22)
                    canvas.DrawLine(pen, 9, 9, 19, 9)
                    canvas.DrawLine(pen, 9, 14, 19, 14)
                    canvas.DrawLine(pen, 9, 19, 16, 19)
                End If
                brush.Dispose()
            End Using
        End Using

        Return bitmap
    End Function

    ''' <summary>
    ''' Wraps a RibbonCommandButton sized 88x60. The caption is shown as a stacked bilingual label.
    ''' The accessible name is the translated caption flattened to one line, so screen readers get a
    ''' single phrase. The button is flat, transparent and not a tab stop, so only the hover and
    ''' pressed colours set below give it a visible state.
    ''' </summary>
    Private Function CreateImageCommandButton(icon As Image, caption As String, action As Action) As Button
        Dim button = New RibbonCommandButton With {
            .Caption = BilingualUi.TStacked(caption),
            .CommandImage = icon,
            .AccessibleName = BilingualUi.T(caption).Replace(Environment.NewLine, " "),
            .Size = New Size(88, 60),
            .Margin = New Padding(1),
            .Padding = Padding.Empty,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Transparent,
            .ForeColor = TextMain,
            .Font = New Font("Segoe UI", 8),
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        button.FlatAppearance.BorderSize = 0
        button.FlatAppearance.MouseOverBackColor = Color.FromArgb(237, 239, 243)
        button.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 229, 234)
        ' The lambda invokes the action on every click. If the action is Nothing, invoking it
        ' throws NullReferenceException on click, not at creation.
        AddHandler button.Click, Sub() action()
        Return button
    End Function


    ''' <summary>
    ''' Draws a 32x30 conversion icon. A white page with a folded top-right corner sits behind, and
    ''' a coloured square tile overlaps its left side. The tile carries a white letter centred
    ''' inside it.
    ''' </summary>
    Private Function CreateConvertIcon(letter As String, tileColor As Color) As Bitmap
        Dim bitmap As New Bitmap(32, 30)
        bitmap.SetResolution(96, 96)
        Using canvas = Graphics.FromImage(bitmap)
            canvas.SmoothingMode = SmoothingMode.AntiAlias
            canvas.Clear(Color.Transparent)
            Using pageBrush As New SolidBrush(Color.White)
                Using outlinePen As New Pen(Color.FromArgb(178, 184, 194), 1)
                    canvas.FillRectangle(pageBrush, 8, 2, 19, 25)
                    canvas.DrawRectangle(outlinePen, 8, 2, 19, 25)
                    ' These three lines form the dog-ear fold. The diagonal runs from (21,2) to
                    ' (27,8), and the two short lines close the folded triangle.
                    canvas.DrawLine(outlinePen, 21, 2, 27, 8)
                    canvas.DrawLine(outlinePen, 21, 2, 21, 8)
                    canvas.DrawLine(outlinePen, 21, 8, 27, 8)
                End Using
            End Using
            ' The tile is painted after the page, so it covers the page's left edge.
            Using tileBrush As New SolidBrush(tileColor)
                canvas.FillRectangle(tileBrush, 2, 7, 18, 18)
            End Using
            Using font As New Font("Segoe UI", 11, FontStyle.Bold, GraphicsUnit.Pixel)
                Using textBrush As New SolidBrush(Color.White)
                    Dim format = New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    ' The letter is laid out in the same rectangle as the tile, centred both ways,
                    ' so it stays centred whatever its width.
                    canvas.DrawString(letter, font, textBrush, New RectangleF(2, 7, 18, 18), format)
                    format.Dispose()
                End Using
            End Using
        End Using
        Return bitmap
    End Function

    ''' <summary>
    ''' Same 32x30 page-with-fold layout as CreateConvertIcon, but with no tile. It draws a picture
    ''' glyph instead: a small sun circle and a mountain outline.
    ''' </summary>
    Private Function CreateImageConvertIcon() As Bitmap
        Dim bitmap As New Bitmap(32, 30)
        bitmap.SetResolution(96, 96)
        Using canvas = Graphics.FromImage(bitmap)
            canvas.SmoothingMode = SmoothingMode.AntiAlias
            canvas.Clear(Color.Transparent)
            Using pageBrush As New SolidBrush(Color.White)
                Using pen As New Pen(Color.FromArgb(62, 69, 80), 1.4F)
                    canvas.FillRectangle(pageBrush, 5, 2, 22, 25)
                    canvas.DrawRectangle(pen, 5, 2, 22, 25)
                    canvas.DrawLine(pen, 21, 2, 27, 8)
                    canvas.DrawLine(pen, 21, 2, 21, 8)
                    canvas.DrawLine(pen, 21, 8, 27, 8)
                    canvas.DrawEllipse(pen, 9, 8, 4, 4)
                    ' The polyline rises and falls through five points, giving two peaks at y=16
                    ' above a base line at y=23.
                    Dim mountain = {New Point(8, 23), New Point(14, 16), New Point(18, 20), New Point(21, 16), New Point(25, 23)}
                    canvas.DrawLines(pen, mountain)
                End Using
            End Using
        End Using
        Return bitmap
    End Function

    ''' <summary>
    ''' Creates a fixed 72x34 header button. Text shows the stacked translation, and Tag keeps the
    ''' untranslated caption. Primary buttons are filled with Accent and white text, with
    ''' AccentHover on mouse-over. Others are white with TextMain text and a BorderColor outline.
    ''' </summary>
    Private Function CreateHeaderButton(caption As String, action As Action, Optional primary As Boolean = False) As Button
        Dim button = New Button With {
            .Text = BilingualUi.TStacked(caption),
            .Tag = caption,
            .AutoSize = False,
            .Size = New Size(72, 34),
            .Margin = New Padding(4, 0, 0, 0),
            .FlatStyle = FlatStyle.Flat
        }
        button.BackColor = If(primary, Accent, Color.White)
        button.ForeColor = If(primary, Color.White, TextMain)
        button.Font = New Font("Segoe UI Semibold", 8.7F)
        button.Cursor = Cursors.Hand
        button.TabStop = False
        button.FlatAppearance.BorderColor = If(primary, Accent, BorderColor)
        button.FlatAppearance.BorderSize = 1
        button.FlatAppearance.MouseOverBackColor = If(primary, AccentHover, Color.FromArgb(245, 246, 248))
        AddHandler button.Click, Sub() action()
        Return button
    End Function

    ''' <summary>
    ''' Opens every selected file in selection order. Cancelling the dialog opens nothing.
    ''' OpenDocument catches its own errors, so one unreadable file shows an error and the loop
    ''' moves on to the next file.
    ''' </summary>
    Private Sub ShowOpenDialog()
        Using dialog As New OpenFileDialog() With {
            .Filter = BilingualUi.L("Tài liệu PDF (*.pdf)|*.pdf", "PDF 文档 (*.pdf)|*.pdf"),
            .Multiselect = True,
            .Title = BilingualUi.L("Mở tài liệu PDF", "打开 PDF 文档")
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            For Each filePath In dialog.FileNames
                OpenDocument(filePath)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Asks the workspace for a session, then reuses or creates a tab for it. The tab's Tag holds
    ''' the session, and both the duplicate check and the failure cleanup look tabs up by that Tag.
    ''' </summary>
    Private Sub OpenDocument(filePath As String)
        Dim document As Models.PdfDocumentSession = Nothing
        Try
            document = _workspace.OpenDocument(filePath)
            ' A matching tab exists when the workspace hands back a session already attached to a
            ' tab. Shared Equals tolerates tabs whose Tag is Nothing or is not a session.
            Dim existingTab = _tabs.TabPages.Cast(Of TabPage)().FirstOrDefault(Function(tab) Equals(TryCast(tab.Tag, Models.PdfDocumentSession), document))

            ' The recent list records the file only once it is shown: an open tab when it is
            ' selected again, a new file once its view has loaded it. If opening throws, the
            ' recent list is not touched and ShowError reports the failure.
            If existingTab IsNot Nothing Then
                RecentFileService.AddFile(filePath)
                RefreshRecentFilesUI()
                _tabs.SelectedTab = existingTab
                Return
            End If

            ' The view fills its tab page, so resizing the tab resizes the rendered document.
            Dim view = New PdfDocumentView(document) With {.Dock = DockStyle.Fill}
            RecentFileService.AddFile(filePath)
            RefreshRecentFilesUI()
            ' These four subscriptions are what drive the context-tab handlers below whenever the
            ' user selects or deselects content in this view.
            AddHandler view.PageChanged, AddressOf DocumentView_PageChanged
            AddHandler view.ImageSelectionChanged, AddressOf DocumentView_ImageSelectionChanged
            AddHandler view.TextSelectionChanged, AddressOf DocumentView_TextSelectionChanged
            AddHandler view.ShapeSelectionChanged, AddressOf DocumentView_ShapeSelectionChanged

            ' The tab caption is the session's DisplayName. BackColor and zero padding make the
            ' view sit flush with the window background.
            Dim page = New TabPage(document.DisplayName) With {
                .Tag = document,
                .BackColor = WindowBack,
                .Padding = New Padding(0)
            }
            page.Controls.Add(view)
            _tabs.TabPages.Add(page)
            _tabs.SelectedTab = page
            ' The visibility update runs after the tab is added, so the document area reflects the
            ' new tab count.
            UpdateDocumentAreaVisibility()

            UpdateStatus("Đã mở tài liệu.")
        Catch ex As Exception
            ' A session that no tab holds was opened by this call only; closing it drops its
            ' working copy, so the next open of the path reads the file again.
            If Not _tabs.TabPages.Cast(Of TabPage)().Any(Function(tab) Equals(tab.Tag, document)) Then _workspace.CloseDocument(document)
            ShowError("Không thể mở PDF.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a priority order on each image selection change: selected image, then selected
    ''' shape, then stamp text, then a selected text object outside edit mode. The first that holds
    ''' picks the ribbon. For example, with hasSelection False and a shape still selected, the
    ''' shape/stamp format ribbon is shown. A stamp only reveals the Format tab without switching to
    ''' it.
    ''' </summary>
    Private Sub DocumentView_ImageSelectionChanged(sender As Object, hasSelection As Boolean)
        ' Show/hide the Edit Image context tab based on selection
        If _formatNavButton Is Nothing Then Return
        Dim view = TryCast(sender, PdfDocumentView)
        If view Is Nothing Then Return

        ' This decides Format-tab visibility up front. The branches below decide which ribbon, if
        ' any, is shown.
        Dim showTab = hasSelection OrElse view.HasSelectedShape OrElse
            view.SelectedTextIsStamp OrElse
            (view.HasSelectedTextObject AndAlso Not view.IsEditTextMode)
        _formatNavButton.Visible = showTab

        If hasSelection Then
            ' Switch to Edit Image tab
            _activeNavButton = _formatNavButton
            For Each button In _navButtons
                button.ForeColor = If(ReferenceEquals(button, _formatNavButton), Accent, TextMuted)
                button.Invalidate()
            Next
            PopulateImageFormatRibbon()
            SetRibbonExpanded(True)
        ElseIf view.HasSelectedShape Then
            _formatNavButton.Visible = True
            _activeNavButton = _formatNavButton
            For Each button In _navButtons
                button.ForeColor = If(ReferenceEquals(button, _formatNavButton), Accent, TextMuted)
                button.Invalidate()
            Next
            PopulateShapeStampFormatRibbon()
            SetRibbonExpanded(True)
        ElseIf view.SelectedTextIsStamp Then
            _formatNavButton.Visible = True
        ElseIf view.HasSelectedTextObject AndAlso Not view.IsEditTextMode Then
            _formatNavButton.Visible = True
            _activeNavButton = _formatNavButton
            For Each button In _navButtons
                button.ForeColor = If(ReferenceEquals(button, _formatNavButton), Accent, TextMuted)
                button.Invalidate()
            Next
            PopulateTextFormatRibbon()
            SetRibbonExpanded(True)
        ElseIf ReferenceEquals(_activeNavButton, _formatNavButton) Then
            _formatNavButton.Visible = False
            ' Home is found by its untranslated caption in Tag, compared without regard to case.
            ' Unlike HideEditTextContextTab, there is no first-button fallback here.
            Dim homeButton = _navButtons.FirstOrDefault(Function(button) String.Equals(CStr(button.Tag), "TRANG CHỦ", StringComparison.OrdinalIgnoreCase))
            If homeButton IsNot Nothing Then
                _activeNavButton = homeButton
                For Each button In _navButtons
                    button.ForeColor = If(ReferenceEquals(button, homeButton), Accent, TextMuted)
                    button.Invalidate()
                Next
            End If
            PopulateDefaultRibbon()
        End If
    End Sub

    ''' <summary>
    ''' A new shape selection always takes over the Format tab and ribbon. On deselection the tab
    ''' stays visible while an image, stamp, or text object outside edit mode is still selected.
    ''' Deselection hides the tab but does not move the active tab or refill the ribbon. If the
    ''' sender is not a view, nothing is hidden.
    ''' </summary>
    Private Sub DocumentView_ShapeSelectionChanged(sender As Object, hasSelection As Boolean)
        If _formatNavButton Is Nothing Then Return

        If hasSelection Then
            _formatNavButton.Visible = True
            _activeNavButton = _formatNavButton
            For Each button In _navButtons
                button.ForeColor = If(ReferenceEquals(button, _formatNavButton), Accent, TextMuted)
                button.Invalidate()
            Next
            PopulateShapeStampFormatRibbon()
            SetRibbonExpanded(True)
            _statusLabel.Text = BilingualUi.L("ĐỊNH DẠNG: màu viền/nền, độ dày, kiểu nét, kích thước, kiểu dáng và góc xoay Shape/Drawing.", "格式：可修改 Shape/Drawing 的边框/填充颜色、线宽、线型、尺寸、形状和旋转角度。")
            Return
        End If

        Dim view = TryCast(sender, PdfDocumentView)
        If view IsNot Nothing Then
            If view.HasSelectedImage OrElse view.SelectedTextIsStamp OrElse
                    (view.HasSelectedTextObject AndAlso Not view.IsEditTextMode) Then
                Return
            End If
            _formatNavButton.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Applies a priority order. A selected stamp comes first and wins even in edit-text mode.
    ''' Edit-text mode comes next. A selected text object comes after that. In every other case the
    ''' Edit Text tab is hidden. The stamp and text-object branches do nothing if the Format button
    ''' was never created.
    ''' </summary>
    Private Sub DocumentView_TextSelectionChanged(sender As Object, hasSelection As Boolean)
        Dim view = TryCast(sender, PdfDocumentView)
        If view Is Nothing OrElse _editTextNavButton Is Nothing Then Return

        If hasSelection AndAlso view.SelectedTextIsStamp Then
            If _formatNavButton IsNot Nothing Then
                _formatNavButton.Visible = True
                _activeNavButton = _formatNavButton
                For Each button In _navButtons
                    button.ForeColor = If(ReferenceEquals(button, _formatNavButton), Accent, TextMuted)
                    button.Invalidate()
                Next
                PopulateShapeStampFormatRibbon()
                SetRibbonExpanded(True)
                _statusLabel.Text = BilingualUi.L("ĐỊNH DẠNG STAMP: đổi màu, độ dày và kiểu khung.", "印章格式：修改颜色、线宽和边框样式。")
            End If
        ElseIf view.IsEditTextMode Then
            ' Text editing mode: show the Edit Text tab.
            _editTextNavButton.Visible = True
            _activeNavButton = _editTextNavButton
            For Each button In _navButtons
                button.ForeColor = If(ReferenceEquals(button, _editTextNavButton), Accent, TextMuted)
                button.Invalidate()
            Next
            PopulateEditTextRibbon()
            SetRibbonExpanded(True)
            ' In edit mode the ribbon stays on Edit Text either way. Only the status hint changes,
            ' depending on whether something is selected.
            If hasSelection Then
                _statusLabel.Text = BilingualUi.L("SỬA VĂN BẢN: định dạng văn bản đã chọn. Double-click để sửa nội dung.", "编辑文本：设置所选文本格式；双击编辑。")
            Else
                _statusLabel.Text = BilingualUi.L("SỬA VĂN BẢN: click vào văn bản để chọn; double-click để sửa nội dung.", "编辑文本：单击选择，双击编辑内容。")
            End If
        ElseIf hasSelection AndAlso view.HasSelectedTextObject Then
            ' Switch to the Format tab when a text object is selected
            HideEditTextContextTab()
            If _formatNavButton IsNot Nothing Then
                _formatNavButton.Visible = True
                _activeNavButton = _formatNavButton
                For Each button In _navButtons
                    button.ForeColor = If(ReferenceEquals(button, _formatNavButton), Accent, TextMuted)
                    button.Invalidate()
                Next
                PopulateTextFormatRibbon()
                SetRibbonExpanded(True)
                _statusLabel.Text = BilingualUi.L("ĐỊNH DẠNG TEXT: font, cỡ chữ, màu, đậm/nghiêng/gạch chân và căn lề.", "文本格式：字体、字号、颜色、粗体/斜体/下划线和对齐方式。")
            End If
        Else
            HideEditTextContextTab()
        End If
    End Sub

    ''' <summary>
    ''' Only touches the ribbon when Edit Text was the active tab. Home is found by its untranslated
    ''' Tag caption, falling back to the first nav button. With no nav buttons at all, the active
    ''' button is left unchanged, but the default ribbon is still populated.
    ''' </summary>
    Private Sub HideEditTextContextTab()
        If _editTextNavButton Is Nothing Then Return
        Dim wasActive = ReferenceEquals(_activeNavButton, _editTextNavButton)
        _editTextNavButton.Visible = False
        If wasActive Then
            ' If Edit Text tab was active, switch to Home tab
            Dim homeButton = _navButtons.FirstOrDefault(
                Function(button) String.Equals(CStr(button.Tag), "TRANG CHỦ", StringComparison.OrdinalIgnoreCase))
            If homeButton Is Nothing Then homeButton = _navButtons.FirstOrDefault()
            If homeButton IsNot Nothing Then
                _activeNavButton = homeButton
                For Each button In _navButtons
                    button.ForeColor = If(ReferenceEquals(button, homeButton), Accent, TextMuted)
                    button.Invalidate()
                Next
            End If
            PopulateDefaultRibbon()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no document tab is active. The tab caption is refreshed only after a
    ''' successful save. A failed save leaves the caption as it was and reports the exception.
    ''' </summary>
    Private Sub SaveActiveDocument()
        Dim view = ActiveDocumentView
        If view Is Nothing Then Return

        Try
            view.SaveDocumentWithEditableText()
            UpdateTabCaption(view)
            UpdateStatus("Đã lưu tài liệu.")
        Catch ex As Exception
            ShowError("Không thể lưu PDF.", ex)
        End Try
    End Sub
End Class
End Namespace
