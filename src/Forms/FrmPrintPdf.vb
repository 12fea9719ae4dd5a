' Runs a print dialog for an open PdfiumViewer document. A settings column on the left picks the
' printer, copies, page range, odd/even filter, paper and orientation. A preview column on the
' right shows each page that would print, framed on the chosen paper. Every range change goes
' through GetPrintPages into RefreshPreviewPages, which rebuilds the list of zero-based page
' indices, renders one bitmap for the current preview position, and refreshes the navigation
' labels and Print button. Paper and orientation changes only repaint, because they affect the
' frame around the cached bitmap and not the bitmap itself. Printing builds a fresh PrintDocument
' from a copy of the printer settings and the form's controls, then renders each listed page at
' printer resolution inside the PrintPage callback.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports PdfiumViewer

Namespace Forms
    Partial Public NotInheritable Class FrmPrintPdf
        Inherits Form

        ''' <summary>
        ''' The document is only read here, to get page counts and sizes and to render pages; this
        ''' form never disposes it.
        ''' </summary>
        Private ReadOnly _document As PdfDocument
        Private ReadOnly _filePath As String
        ''' <summary>
        ''' Zero-based index of the page shown as "current", clamped in the constructor to a valid
        ''' page.
        ''' </summary>
        Private ReadOnly _currentPageIndex As Integer
        ''' <summary>
        ''' Zero-based indices of the caller's selected pages, already filtered to the document's
        ''' range, de-duplicated and sorted ascending.
        ''' </summary>
        Private ReadOnly _selectedPageIndices As List(Of Integer)

        ''' <summary>
        ''' Zero-based page indices the current options would print, in print order;
        ''' _previewPosition is an index into this list, not a page index.
        ''' </summary>
        Private _previewPages As New List(Of Integer)()
        Private _previewPosition As Integer
        ''' <summary>
        ''' Bitmap of the page at _previewPosition. The form owns it: it is disposed before every
        ''' re-render and when the form closes.
        ''' </summary>
        Private _previewImage As Image
        ''' <summary>
        ''' Replaced wholesale whenever the printer changes or the properties dialog is confirmed;
        ''' both printing and the properties dialog start from a copy of it.
        ''' </summary>
        Private _printerSettings As New PrinterSettings()

        Private Shared ReadOnly Accent As Color = Color.FromArgb(0, 120, 215)
        Private Shared ReadOnly BorderColor As Color = Color.FromArgb(220, 224, 230)
        Private Shared ReadOnly PanelBack As Color = Color.FromArgb(248, 249, 251)
        Private Shared ReadOnly ViewerBack As Color = Color.FromArgb(57, 61, 68)

        ''' <summary>
        ''' selectedPageIndices may be Nothing, which is treated as an empty selection. The page
        ''' indices passed in are zero-based.
        ''' </summary>
        Public Sub New(document As PdfDocument, filePath As String, currentPageIndex As Integer, selectedPageIndices As IEnumerable(Of Integer))
            If document Is Nothing Then
                Throw New ArgumentNullException(NameOf(document))
            End If

            _document = document
            _filePath = filePath
            ' Clamps into 0 to PageCount-1. For a 10-page document, 15 becomes 9 and -3 becomes 0.
            ' With zero pages, Min gives -1 and Max lifts it back to 0.
            _currentPageIndex = Math.Max(0, Math.Min(currentPageIndex, document.PageCount - 1))
            ' Out-of-range and repeated indices are dropped and the rest sorted, so {7, 2, 7, 40}
            ' on a 10-page document becomes {2, 7}.
            _selectedPageIndices = If(selectedPageIndices, Enumerable.Empty(Of Integer)()).
                Where(Function(i) i >= 0 AndAlso i < document.PageCount).
                Distinct().
                OrderBy(Function(i) i).
                ToList()

            Text = "In PDF"
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.Sizable
            MinimumSize = New Size(1000, 650)
            Size = New Size(1180, 760)
            BackColor = Color.White
            Font = New Font("Segoe UI", 9.0!)
            ShowIcon = False

            ' The controls must be built before LoadPrinters, because selecting a printer raises
            ' PrinterChanged. That handler fills the paper list and refreshes the preview.
            BuildInterface()
            LoadPrinters()
            UpdateRangeEnabled()
            ' Called explicitly because LoadPrinters returns without selecting anything when no
            ' printer is installed, and then PrinterChanged never runs.
            RefreshPreviewPages()
            Services.BilingualUi.Apply(Me)

            ' Releases the preview bitmap when the dialog goes away, whether through Cancel, after
            ' a successful print, or through the window's close box.
            AddHandler FormClosed, AddressOf FrmPrintPdf_FormClosed
        End Sub

        ''' <summary>
        ''' Two columns: a settings column fixed at 365 pixels wide, and a preview that takes all
        ''' the remaining width.
        ''' </summary>
        Private Sub BuildInterface()
            Dim main As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .RowCount = 1,
                .BackColor = Color.White,
                .Padding = Padding.Empty
            }
            main.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 365.0!))
            main.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))

            main.Controls.Add(BuildSettingsPanel(), 0, 0)
            main.Controls.Add(BuildPreviewArea(), 1, 0)
            Controls.Add(main)
        End Sub

        ''' <summary>
        ''' Lays out the settings column by hand: y is a running vertical cursor inside the
        ''' scrollable panel, and each block advances it by its own height plus spacing.
        ''' </summary>
        Private Function BuildSettingsPanel() As Control
            Dim host As New Panel() With {
                .Dock = DockStyle.Fill,
                .BackColor = Color.White,
                .Padding = New Padding(20, 18, 18, 16)
            }
            ' Draws a one-pixel divider down the right edge, separating the settings column from
            ' the preview.
            AddHandler host.Paint, Sub(sender, e)
                                      Using pen As New Pen(BorderColor)
                                          e.Graphics.DrawLine(pen, host.Width - 1, 0, host.Width - 1, host.Height)
                                      End Using
                                  End Sub

            Dim title As New Label() With {
                .Text = "THIẾT LẬP IN",
                .Dock = DockStyle.Top,
                .Height = 38,
                .Font = New Font("Segoe UI Semibold", 15.0!, FontStyle.Bold),
                .ForeColor = Color.FromArgb(32, 38, 48)
            }
            host.Controls.Add(title)

            Dim scroll As New Panel() With {
                .Dock = DockStyle.Fill,
                .AutoScroll = True,
                .BackColor = Color.White,
                .Padding = New Padding(0, 6, 6, 0)
            }
            host.Controls.Add(scroll)
            scroll.BringToFront()

            Dim y As Integer = 4
            AddSectionTitle(scroll, "Máy in", y)
            y += 27
            ' DropDownList restricts the choice to installed printers, so the selected item is
            ' always a name taken from InstalledPrinters.
            _cmbPrinter.DropDownStyle = ComboBoxStyle.DropDownList
            _cmbPrinter.SetBounds(0, y, 310, 28)
            ' Attached before LoadPrinters fills the list, so the first selection there already
            ' runs PrinterChanged.
            AddHandler _cmbPrinter.SelectedIndexChanged, AddressOf PrinterChanged
            scroll.Controls.Add(_cmbPrinter)
            y += 36
            _btnProperties.Text = "Thuộc tính máy in..."
            StyleSecondaryButton(_btnProperties)
            _btnProperties.SetBounds(0, y, 150, 31)
            AddHandler _btnProperties.Click, AddressOf ShowPrinterProperties
            scroll.Controls.Add(_btnProperties)
            y += 48

            AddSeparator(scroll, y)
            y += 18
            AddFieldLabel(scroll, "Số bản", 0, y + 4)
            ' Copies are limited to 1 to 999; a copy count coming back from the properties dialog
            ' is clamped into this range too.
            _numCopies.Minimum = 1D
            _numCopies.Maximum = 999D
            _numCopies.Value = 1D
            _numCopies.SetBounds(180, y, 130, 26)
            scroll.Controls.Add(_numCopies)
            y += 42

            AddSectionTitle(scroll, "Phạm vi", y)
            y += 28
            _radAll.Text = "Tất cả các trang"
            _radAll.Checked = True
            _radAll.SetBounds(0, y, 250, 24)
            scroll.Controls.Add(_radAll)
            y += 29
            ' The page number shown to the user is one-based, so index 0 is labelled as page 1.
            _radCurrent.Text = Services.BilingualUi.L("Trang hiện tại (", "当前页") & (_currentPageIndex + 1).ToString() & ")"
            _radCurrent.SetBounds(0, y, 250, 24)
            scroll.Controls.Add(_radCurrent)
            y += 29
            _radSelected.Text = "Các trang đang chọn"
            ' Disabled when the caller selected no valid pages. GetPrintPages also guards against
            ' this case and falls back to all pages.
            _radSelected.Enabled = _selectedPageIndices.Count > 0
            _radSelected.SetBounds(0, y, 250, 24)
            scroll.Controls.Add(_radSelected)
            y += 29
            _radRange.Text = "Từ trang"
            _radRange.SetBounds(0, y, 88, 24)
            scroll.Controls.Add(_radRange)
            _numFrom.Minimum = 1D
            ' The Max with 1 keeps the spinner's range valid even for a zero-page document, where
            ' Maximum would otherwise drop below Minimum.
            _numFrom.Maximum = Math.Max(1D, CDec(_document.PageCount))
            _numFrom.Value = 1D
            _numFrom.SetBounds(92, y - 1, 62, 26)
            scroll.Controls.Add(_numFrom)
            Dim lblTo As New Label() With {
                .Text = "đến",
                .AutoSize = True,
                .Location = New Point(162, y + 4)
            }
            scroll.Controls.Add(lblTo)
            _numTo.Minimum = 1D
            _numTo.Maximum = Math.Max(1D, CDec(_document.PageCount))
            ' The range starts out covering the whole document, from 1 to PageCount.
            _numTo.Value = Math.Max(1D, CDec(_document.PageCount))
            _numTo.SetBounds(200, y - 1, 62, 26)
            scroll.Controls.Add(_numTo)
            y += 40

            AddFieldLabel(scroll, "Trang", 0, y + 4)
            _cmbParity.DropDownStyle = ComboBoxStyle.DropDownList
            ' Item order matters: GetPrintPages reads SelectedIndex 0 as all pages, 1 as odd page
            ' numbers and 2 as even page numbers.
            _cmbParity.Items.AddRange(New Object() {Services.BilingualUi.L("Tất cả", "全部"), Services.BilingualUi.L("Chỉ trang lẻ", "仅奇数页"), Services.BilingualUi.L("Chỉ trang chẵn", "仅偶数页")})
            _cmbParity.SelectedIndex = 0
            _cmbParity.SetBounds(105, y, 205, 27)
            scroll.Controls.Add(_cmbParity)
            y += 44

            AddSeparator(scroll, y)
            y += 18
            AddSectionTitle(scroll, "Giấy", y)
            y += 28
            AddFieldLabel(scroll, "Khổ giấy", 0, y + 4)
            _cmbPaper.DropDownStyle = ComboBoxStyle.DropDownList
            _cmbPaper.SetBounds(105, y, 205, 27)
            scroll.Controls.Add(_cmbPaper)
            y += 36
            _chkLandscape.Text = "In ngang (Landscape)"
            _chkLandscape.AutoSize = True
            _chkLandscape.Location = New Point(105, y)
            scroll.Controls.Add(_chkLandscape)
            y += 43

            _lblSummary.ForeColor = Color.FromArgb(90, 97, 109)
            _lblSummary.Font = New Font("Segoe UI", 8.5!)
            _lblSummary.SetBounds(0, y, 310, 42)
            scroll.Controls.Add(_lblSummary)

            ' Handlers are attached only after every control has its starting value, so those
            ' initial assignments do not trigger refreshes halfway through construction.
            AddHandler _radAll.CheckedChanged, AddressOf PrintOptionChanged
            AddHandler _radCurrent.CheckedChanged, AddressOf PrintOptionChanged
            AddHandler _radSelected.CheckedChanged, AddressOf PrintOptionChanged
            AddHandler _radRange.CheckedChanged, AddressOf PrintOptionChanged
            AddHandler _numFrom.ValueChanged, AddressOf PrintOptionChanged
            AddHandler _numTo.ValueChanged, AddressOf PrintOptionChanged
            AddHandler _cmbParity.SelectedIndexChanged, AddressOf PrintOptionChanged
            ' Paper and orientation only change how the cached page is framed, so they trigger a
            ' repaint and not a new render.
            AddHandler _cmbPaper.SelectedIndexChanged, AddressOf PreviewSettingChanged
            AddHandler _chkLandscape.CheckedChanged, AddressOf PreviewSettingChanged

            Dim footer As New Panel() With {
                .Dock = DockStyle.Bottom,
                .Height = 58,
                .BackColor = Color.White
            }
            AddHandler footer.Paint, Sub(sender, e)
                                         Using pen As New Pen(BorderColor)
                                             e.Graphics.DrawLine(pen, 0, 0, footer.Width, 0)
                                         End Using
                                     End Sub
            _btnPrint.Text = "In"
            _btnPrint.Size = New Size(92, 34)
            _btnPrint.BackColor = Accent
            _btnPrint.ForeColor = Color.White
            _btnPrint.FlatStyle = FlatStyle.Flat
            _btnPrint.FlatAppearance.BorderSize = 0
            _btnPrint.Font = New Font("Segoe UI Semibold", 9.0!)
            _btnPrint.Cursor = Cursors.Hand
            _btnCancel.Text = "Hủy"
            _btnCancel.Size = New Size(92, 34)
            StyleSecondaryButton(_btnCancel)
            footer.Controls.Add(_btnCancel)
            footer.Controls.Add(_btnPrint)
            ' Keeps the buttons right-aligned as the footer resizes. For a footer 345 wide, Print
            ' goes to x=235 and Cancel to x=135, with an 8-pixel gap between them.
            AddHandler footer.Resize, Sub(sender, e)
                                          Dim margin As Integer = 18
                                          Dim gap As Integer = 8
                                          _btnPrint.Location = New Point(footer.ClientSize.Width - _btnPrint.Width - margin, 12)
                                          _btnCancel.Location = New Point(_btnPrint.Left - _btnCancel.Width - gap, 12)
                                      End Sub
            AddHandler _btnPrint.Click, AddressOf StartPrint
            AddHandler _btnCancel.Click, Sub(sender, e) Close()
            footer.Controls.Add(_btnCancel)
            footer.Controls.Add(_btnPrint)
            host.Controls.Add(footer)
            footer.BringToFront()

            Return host
        End Function

        ''' <summary>
        ''' Builds the right-hand column: a toolbar for stepping through the pages to be printed,
        ''' above a panel that paints the preview.
        ''' </summary>
        Private Function BuildPreviewArea() As Control
            Dim host As New Panel() With {
                .Dock = DockStyle.Fill,
                .BackColor = ViewerBack,
                .Padding = New Padding(0)
            }

            Dim toolbar As New Panel() With {
                .Dock = DockStyle.Top,
                .Height = 48,
                .BackColor = Color.FromArgb(246, 247, 249)
            }
            AddHandler toolbar.Paint, Sub(sender, e)
                                          Using pen As New Pen(BorderColor)
                                              e.Graphics.DrawLine(pen, 0, toolbar.Height - 1, toolbar.Width, toolbar.Height - 1)
                                          End Using
                                      End Sub

            _btnPrev.Text = "◀  Trang trước"
            _btnPrev.SetBounds(16, 9, 115, 30)
            StyleSecondaryButton(_btnPrev)
            AddHandler _btnPrev.Click, AddressOf PreviewPrevious

            _btnNext.Text = "Trang sau  ▶"
            _btnNext.SetBounds(137, 9, 115, 30)
            StyleSecondaryButton(_btnNext)
            AddHandler _btnNext.Click, AddressOf PreviewNext

            _lblPreviewPage.AutoSize = False
            _lblPreviewPage.TextAlign = ContentAlignment.MiddleCenter
            _lblPreviewPage.Font = New Font("Segoe UI Semibold", 9.0!)
            _lblPreviewPage.ForeColor = Color.FromArgb(45, 50, 58)
            ' Anchored only to the top, so the page label keeps its position relative to the
            ' toolbar's horizontal centre as the toolbar resizes.
            _lblPreviewPage.Anchor = AnchorStyles.Top
            _lblPreviewPage.SetBounds(260, 9, 180, 30)

            toolbar.Controls.Add(_btnPrev)
            toolbar.Controls.Add(_btnNext)
            toolbar.Controls.Add(_lblPreviewPage)

            _previewPanel.Dock = DockStyle.Fill
            _previewPanel.BackColor = ViewerBack
            _previewPanel.Padding = New Padding(28)
            AddHandler _previewPanel.Paint, AddressOf PreviewPanelPaint
            ' The paint routine fits the paper to the panel's current size, so a resize has to
            ' repaint.
            AddHandler _previewPanel.Resize, Sub(sender, e) _previewPanel.Invalidate()

            host.Controls.Add(_previewPanel)
            host.Controls.Add(toolbar)
            Return host
        End Function

        ''' <summary>
        ''' Fills the printer list and tries to preselect the system default printer. A fresh
        ''' PrinterSettings, which _printerSettings is at this point, carries the default printer's
        ''' name.
        ''' </summary>
        Private Sub LoadPrinters()
            _cmbPrinter.Items.Clear()
            For Each printer As String In PrinterSettings.InstalledPrinters
                _cmbPrinter.Items.Add(printer)
            Next
            ' With no printers installed, the form cannot print or open printer properties. The
            ' preview still works for choosing pages.
            If _cmbPrinter.Items.Count = 0 Then
                _btnPrint.Enabled = False
                _btnProperties.Enabled = False
                Return
            End If

            Dim defaultPrinter As String = _printerSettings.PrinterName
            Dim selectedIndex As Integer = -1
            For i As Integer = 0 To _cmbPrinter.Items.Count - 1
                ' The match ignores case. If the default name is not in the list, the first
                ' printer is selected.
                If String.Equals(CStr(_cmbPrinter.Items(i)), defaultPrinter, StringComparison.OrdinalIgnoreCase) Then
                    selectedIndex = i
                    Exit For
                End If
            Next
            _cmbPrinter.SelectedIndex = If(selectedIndex >= 0, selectedIndex, 0)
        End Sub

        ''' <summary>
        ''' Runs on every printer selection, including the first one made by LoadPrinters. Each
        ''' selection gets freshly built settings for that printer, so values from the previous
        ''' printer are not carried over.
        ''' </summary>
        Private Sub PrinterChanged(sender As Object, e As EventArgs)
            If _cmbPrinter.SelectedItem Is Nothing Then
                Return
            End If
            _printerSettings = New PrinterSettings() With {.PrinterName = CStr(_cmbPrinter.SelectedItem)}
            PopulatePaperSizes()
            ' Refreshing the pages also re-evaluates whether Print can be enabled, since that
            ' depends on the new settings being valid.
            RefreshPreviewPages()
        End Sub

        ''' <summary>
        ''' Rebuilds the paper list for the current printer and preselects one entry. An invalid
        ''' printer leaves the list empty, and the preview then falls back to the page's own shape.
        ''' </summary>
        Private Sub PopulatePaperSizes()
            _cmbPaper.Items.Clear()
            If Not _printerSettings.IsValid Then
                Return
            End If
            Dim defaultPaper As String = String.Empty
            Try
                ' Any failure while reading the default paper is ignored, and the search continues
                ' on the A4 name test alone.
                defaultPaper = _printerSettings.DefaultPageSettings.PaperSize.PaperName
            Catch
            End Try

            Dim selectedIndex As Integer = -1
            For Each paper As PaperSize In _printerSettings.PaperSizes
                Dim choice As New PaperChoice(paper)
                _cmbPaper.Items.Add(choice)
                ' The first entry that either contains "A4" or matches the default paper's name
                ' wins. So a Letter default listed before any A4 entry gets chosen, while an A4
                ' entry listed earlier beats a later default.
                If selectedIndex < 0 Then
                    If paper.PaperName.IndexOf("A4", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                       String.Equals(paper.PaperName, defaultPaper, StringComparison.OrdinalIgnoreCase) Then
                        selectedIndex = _cmbPaper.Items.Count - 1
                    End If
                End If
            Next
            If _cmbPaper.Items.Count > 0 Then
                _cmbPaper.SelectedIndex = If(selectedIndex >= 0, selectedIndex, 0)
            End If
        End Sub

        ''' <summary>
        ''' Range, parity and selection changes alter which pages print, so both the spinner state
        ''' and the preview list are refreshed.
        ''' </summary>
        Private Sub PrintOptionChanged(sender As Object, e As EventArgs)
            UpdateRangeEnabled()
            RefreshPreviewPages()
        End Sub

        Private Sub PreviewSettingChanged(sender As Object, e As EventArgs)
            _previewPanel.Invalidate()
        End Sub

        ''' <summary>
        ''' The From and To spinners are editable only while the range option is checked. Their
        ''' values are still kept when they are disabled.
        ''' </summary>
        Private Sub UpdateRangeEnabled()
            Dim enabled As Boolean = _radRange.Checked
            _numFrom.Enabled = enabled
            _numTo.Enabled = enabled
        End Sub

        ''' <summary>
        ''' Builds the zero-based page indices to print from the range option, then applies the
        ''' odd/even filter. The spinners and the parity choice use one-based page numbers.
        ''' </summary>
        Private Function GetPrintPages() As List(Of Integer)
            Dim pages As New List(Of Integer)()
            If _radCurrent.Checked Then
                pages.Add(_currentPageIndex)
            ElseIf _radSelected.Checked AndAlso _selectedPageIndices.Count > 0 Then
                pages.AddRange(_selectedPageIndices)
            ElseIf _radRange.Checked Then
                ' Reversed bounds are accepted: From 5, To 2 still yields pages 2 to 5, which are
                ' indices 1 to 4.
                Dim fromPage As Integer = Math.Min(Convert.ToInt32(_numFrom.Value), Convert.ToInt32(_numTo.Value))
                Dim toPage As Integer = Math.Max(Convert.ToInt32(_numFrom.Value), Convert.ToInt32(_numTo.Value))
                For page As Integer = fromPage To toPage
                    If page >= 1 AndAlso page <= _document.PageCount Then
                        pages.Add(page - 1)
                    End If
                Next
            Else
                For page As Integer = 0 To _document.PageCount - 1
                    pages.Add(page)
                Next
            End If

            ' Parity is judged on page numbers, not indices. Odd-only on a 6-page document keeps
            ' indices 0, 2 and 4, which are pages 1, 3 and 5.
            If _cmbParity.SelectedIndex = 1 Then
                pages = pages.Where(Function(i) (i + 1) Mod 2 = 1).ToList()
            ElseIf _cmbParity.SelectedIndex = 2 Then
                pages = pages.Where(Function(i) (i + 1) Mod 2 = 0).ToList()
            End If

            ' A final de-duplicate and sort, so the list is always ascending with no repeats,
            ' whatever the branch produced.
            Return pages.Distinct().OrderBy(Function(i) i).ToList()
        End Function

        ''' <summary>
        ''' Recomputes the page list while trying to keep the same page in view. Previewing index 4
        ''' of all pages and switching to odd-only gives [0,2,4,...], so the position becomes 2.
        ''' Switching to even-only drops index 4, so the view resets to the first page.
        ''' </summary>
        Private Sub RefreshPreviewPages()
            Dim oldPage As Integer = -1
            If _previewPages.Count > 0 AndAlso _previewPosition >= 0 AndAlso _previewPosition < _previewPages.Count Then
                oldPage = _previewPages(_previewPosition)
            End If
            _previewPages = GetPrintPages()
            ' An empty list still sets position 0. Every reader checks the count first, so
            ' position 0 is never used to index an empty list.
            If _previewPages.Count = 0 Then
                _previewPosition = 0
            ElseIf oldPage >= 0 AndAlso _previewPages.Contains(oldPage) Then
                _previewPosition = _previewPages.IndexOf(oldPage)
            Else
                _previewPosition = 0
            End If
            DisposePreviewImage()
            RenderPreviewImage()
            UpdatePreviewNavigation()
        End Sub

        ''' <summary>
        ''' Renders the page at the current position once, at a fixed preview resolution. Painting
        ''' then scales this bitmap, so a resize needs no re-render.
        ''' </summary>
        Private Sub RenderPreviewImage()
            DisposePreviewImage()
            If _previewPages.Count = 0 Then
                _previewPanel.Invalidate()
                Return
            End If
            Dim pageIndex As Integer = _previewPages(_previewPosition)
            Dim pageSize As SizeF = _document.PageSizes(pageIndex)
            Dim maxWidth As Integer = 1000
            Dim maxHeight As Integer = 1300
            ' Fits the page inside 1000 by 1300 pixels while keeping its shape. A 595 by 842 page
            ' gives a scale of about 1.544, which produces a 919 by 1300 bitmap.
            Dim scale As Double = Math.Min(CDbl(maxWidth) / CDbl(pageSize.Width), CDbl(maxHeight) / CDbl(pageSize.Height))
            Dim width As Integer = Math.Max(1, CInt(pageSize.Width * scale))
            Dim height As Integer = Math.Max(1, CInt(pageSize.Height * scale))
            ' Rendered at 96 DPI with annotations included, matching what RenderPrintPage draws on
            ' paper.
            _previewImage = _document.Render(pageIndex, width, height, 96.0F, 96.0F, PdfRenderFlags.Annotations)
            _previewPanel.Invalidate()
        End Sub

        ''' <summary>
        ''' Paints a sheet with the chosen paper's proportions, with a drop shadow and a border,
        ''' then fits the rendered page inside it with a small margin. The frame shows how the page
        ''' sits on the paper, not the exact printed placement.
        ''' </summary>
        Private Sub PreviewPanelPaint(sender As Object, e As PaintEventArgs)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            e.Graphics.Clear(ViewerBack)

            If _previewPages.Count = 0 OrElse _previewImage Is Nothing Then
                Dim message As String = Services.BilingualUi.L("Không có trang nào phù hợp để in.", "没有可打印的页面。")
                TextRenderer.DrawText(e.Graphics, message, Font, _previewPanel.ClientRectangle, Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                Return
            End If

            Dim paperRatio As Double = GetSelectedPaperAspectRatio()
            ' Forces the sheet's ratio to match the orientation checkbox: landscape makes
            ' width/height at least 1, portrait at most 1. An A4 ratio of 0.707 becomes 1.414 when
            ' landscape is checked.
            If _chkLandscape.Checked AndAlso paperRatio < 1.0 Then
                paperRatio = 1.0 / paperRatio
            End If
            If Not _chkLandscape.Checked AndAlso paperRatio > 1.0 Then
                paperRatio = 1.0 / paperRatio
            End If

            Dim availableArea As Rectangle = _previewPanel.ClientRectangle
            ' Leaves 48 pixels on each side and 34 above and below, so the shadow and border stay
            ' visible. Very small panels draw nothing more than the background.
            availableArea.Inflate(-48, -34)
            If availableArea.Width <= 10 OrElse availableArea.Height <= 10 Then
                Return
            End If

            ' Fits the sheet to the area. For a 604 by 532 area and A4 portrait (0.707), full
            ' width would need 854 height, so the height caps at 532 and the width becomes 376.
            ' The left edge is then 48 + (604-376)\2 = 162.
            Dim paperWidth As Integer = availableArea.Width
            Dim paperHeight As Integer = CInt(paperWidth / paperRatio)
            If paperHeight > availableArea.Height Then
                paperHeight = availableArea.Height
                paperWidth = CInt(paperHeight * paperRatio)
            End If

            Dim paperBounds As New Rectangle(
                availableArea.Left + (availableArea.Width - paperWidth) \ 2,
                availableArea.Top + (availableArea.Height - paperHeight) \ 2,
                paperWidth,
                paperHeight)

            Using shadow As New SolidBrush(Color.FromArgb(70, 0, 0, 0))
                e.Graphics.FillRectangle(shadow, paperBounds.Left + 7, paperBounds.Top + 7, paperBounds.Width, paperBounds.Height)
            End Using
            Using paper As New SolidBrush(Color.White)
                e.Graphics.FillRectangle(paper, paperBounds)
            End Using

            ' The margin is a twenty-fifth of the sheet's shorter side, but never under 10 pixels.
            ' A 376 by 532 sheet gets 15 pixels.
            Dim margin As Integer = Math.Max(10, Math.Min(paperBounds.Width, paperBounds.Height) \ 25)
            Dim usableBounds As Rectangle = paperBounds
            usableBounds.Inflate(-margin, -margin)

            ' The page is fitted with its own proportions, not the paper's. A portrait page on a
            ' landscape sheet is therefore centred with blank space at the sides.
            Dim pageRatio As Double = _previewImage.Width / _previewImage.Height
            Dim targetWidth As Integer = usableBounds.Width
            Dim targetHeight As Integer = CInt(targetWidth / pageRatio)
            If targetHeight > usableBounds.Height Then
                targetHeight = usableBounds.Height
                targetWidth = CInt(targetHeight * pageRatio)
            End If

            Dim targetBounds As New Rectangle(
                usableBounds.Left + (usableBounds.Width - targetWidth) \ 2,
                usableBounds.Top + (usableBounds.Height - targetHeight) \ 2,
                targetWidth,
                targetHeight)

            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            e.Graphics.DrawImage(_previewImage, targetBounds)
            Using border As New Pen(Color.FromArgb(190, 195, 202))
                e.Graphics.DrawRectangle(border, paperBounds.Left, paperBounds.Top, paperBounds.Width - 1, paperBounds.Height - 1)
            End Using
        End Sub

        ''' <summary>
        ''' Returns the selected paper's width/height. Without a usable paper, it falls back to the
        ''' proportions of the previewed page, or of the current page when nothing is previewed.
        ''' </summary>
        Private Function GetSelectedPaperAspectRatio() As Double
            Dim choice As PaperChoice = TryCast(_cmbPaper.SelectedItem, PaperChoice)
            If choice IsNot Nothing AndAlso choice.Size.Width > 0 AndAlso choice.Size.Height > 0 Then
                Return choice.Size.Width / choice.Size.Height
            End If

            Dim pageSize As SizeF = _document.PageSizes(If(_previewPages.Count > 0, _previewPages(_previewPosition), _currentPageIndex))
            Return CDbl(pageSize.Width) / CDbl(pageSize.Height)
        End Function

        ''' <summary>
        ''' Keeps the label, the Prev/Next buttons, the summary and the Print button consistent with
        ''' the page list. It must run after every change to the list or the position.
        ''' </summary>
        Private Sub UpdatePreviewNavigation()
            If _previewPages.Count = 0 Then
                _lblPreviewPage.Text = Services.BilingualUi.L("0 trang", "0 页")
                _btnPrev.Enabled = False
                _btnNext.Enabled = False
                _lblSummary.Text = Services.BilingualUi.L("Không có trang phù hợp.", "没有符合条件的页面。")
                _btnPrint.Enabled = False
                Return
            End If

            Dim pageNumber As Integer = _previewPages(_previewPosition) + 1
            ' Shows the page number and the position in the list. For example, "Trang 5 • 3/4"
            ' means page 5 is the third of four pages to print.
            _lblPreviewPage.Text = Services.BilingualUi.L("Trang ", "页面 ") & pageNumber.ToString() & "  •  " & (_previewPosition + 1).ToString() & "/" & _previewPages.Count.ToString()
            _btnPrev.Enabled = _previewPosition > 0
            _btnNext.Enabled = _previewPosition < _previewPages.Count - 1
            _lblSummary.Text = _previewPages.Count.ToString() & Services.BilingualUi.L(" trang sẽ được in", " 页将被打印")
            ' Print needs at least one page, a selected printer and valid settings for that
            ' printer.
            _btnPrint.Enabled = (_cmbPrinter.SelectedItem IsNot Nothing) AndAlso _printerSettings.IsValid
        End Sub

        ''' <summary>
        ''' Moving between pages re-renders only the bitmap; the page list stays the same.
        ''' </summary>
        Private Sub PreviewPrevious(sender As Object, e As EventArgs)
            If _previewPosition > 0 Then
                _previewPosition -= 1
                RenderPreviewImage()
                UpdatePreviewNavigation()
            End If
        End Sub

        Private Sub PreviewNext(sender As Object, e As EventArgs)
            If _previewPosition < _previewPages.Count - 1 Then
                _previewPosition += 1
                RenderPreviewImage()
                UpdatePreviewNavigation()
            End If
        End Sub

        ''' <summary>
        ''' Opens the system print dialog to edit printer properties. Page choice is left out of
        ''' that dialog, because the page options stay on this form.
        ''' </summary>
        Private Sub ShowPrinterProperties(sender As Object, e As EventArgs)
            If _cmbPrinter.SelectedItem Is Nothing Then
                Return
            End If

            Using document As New PrintDocument()
                ' The dialog edits a clone, so cancelling leaves _printerSettings untouched.
                ' ClonePrinterSettings carries over only the printer name, copies, collate and
                ' duplex. The dialog starts from the form's paper, copies and orientation.
                document.PrinterSettings = ClonePrinterSettings(_printerSettings)
                document.PrinterSettings.Copies = Convert.ToInt16(_numCopies.Value)
                document.DefaultPageSettings.Landscape = _chkLandscape.Checked
                ApplySelectedPaper(document)

                Using dialog As New PrintDialog() With {
                    .Document = document,
                    .UseEXDialog = True,
                    .AllowSomePages = False,
                    .AllowSelection = False,
                    .PrintToFile = False
                }
                    If dialog.ShowDialog(Me) = DialogResult.OK Then
                        ' After OK, the combo is moved to the printer picked in the dialog, which
                        ' gives it fresh settings; the dialog's settings then replace them, the
                        ' paper list is rebuilt for that printer and the form shows the dialog's
                        ' paper, copies and orientation, which printing reads.
                        Dim printerName As String = document.PrinterSettings.PrinterName
                        For i As Integer = 0 To _cmbPrinter.Items.Count - 1
                            If String.Equals(CStr(_cmbPrinter.Items(i)), printerName, StringComparison.OrdinalIgnoreCase) Then
                                _cmbPrinter.SelectedIndex = i
                                Exit For
                            End If
                        Next
                        _printerSettings = ClonePrinterSettings(document.PrinterSettings)
                        PopulatePaperSizes()
                        ' Reselects the paper the dialog chose by matching names in the rebuilt
                        ' list. If nothing matches, the entry picked by PopulatePaperSizes stays
                        ' selected.
                        _cmbPaper.SelectedItem = If(_cmbPaper.Items.OfType(Of PaperChoice)().FirstOrDefault(Function(choice) String.Equals(choice.Size.PaperName, document.DefaultPageSettings.PaperSize.PaperName, StringComparison.OrdinalIgnoreCase)), _cmbPaper.SelectedItem)
                        ' The dialog may return a copy count outside 1 to 999, which the spinner
                        ' would reject, so it is clamped first.
                        _numCopies.Value = Math.Max(_numCopies.Minimum, Math.Min(_numCopies.Maximum, document.PrinterSettings.Copies))
                        _chkLandscape.Checked = document.DefaultPageSettings.Landscape
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Prints the pages GetPrintPages returns now, not the preview list. Both come from the
        ''' same options, so they match unless something changed in between.
        ''' </summary>
        Private Sub StartPrint(sender As Object, e As EventArgs)
            Dim pages As List(Of Integer) = GetPrintPages()
            If pages.Count = 0 Then
                MessageBox.Show(Me, Services.BilingualUi.L("Không có trang nào phù hợp để in.", "没有可打印的页面。"), "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If _cmbPrinter.SelectedItem Is Nothing Then
                Return
            End If

            ' A counter shared with the PrintPage handler, which runs once per sheet. It walks
            ' through pages in order and tells the document to stop after the last one.
            Dim selectedPageOrder As Integer = 0
            Using document As New PrintDocument()
                document.DocumentName = Path.GetFileName(_filePath)
                ' Starts from a copy, so the per-job copies, collation, margins, orientation and
                ' paper set below leave _printerSettings unchanged.
                document.PrinterSettings = ClonePrinterSettings(_printerSettings)
                document.PrinterSettings.Copies = Convert.ToInt16(_numCopies.Value)
                document.PrinterSettings.Collate = True
                ' Margins are in hundredths of an inch, so 25 gives a quarter inch on every side.
                ' RenderPrintPage fits each page inside these margins.
                document.DefaultPageSettings.Margins = New Margins(25, 25, 25, 25)
                document.DefaultPageSettings.Landscape = _chkLandscape.Checked
                ApplySelectedPaper(document)

                AddHandler document.PrintPage, Sub(printSender, args)
                                                   Dim pageIndex As Integer = pages(selectedPageOrder)
                                                   RenderPrintPage(pageIndex, args)
                                                   selectedPageOrder += 1
                                                   args.HasMorePages = selectedPageOrder < pages.Count
                                               End Sub

                Try
                    ' Print runs the whole job, including every PrintPage call, before it returns.
                    ' The form closes only after it succeeds. On an exception the form stays open
                    ' with the error shown.
                    document.Print()
                    Close()
                Catch ex As Exception
                    MessageBox.Show(Me, Services.BilingualUi.L("Không thể in PDF.", "无法打印 PDF。") & Environment.NewLine & Environment.NewLine & ex.Message, "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Scales the page to fit the margin area, keeping its shape, and centres it. It then
        ''' renders a bitmap sized for the printer's resolution and draws it into that rectangle.
        ''' </summary>
        Private Sub RenderPrintPage(pageIndex As Integer, e As PrintPageEventArgs)
            Dim pageSize As SizeF = _document.PageSizes(pageIndex)
            Dim bounds As Rectangle = e.MarginBounds
            ' For A4 paper (827 by 1169 hundredths of an inch) minus the margins, the area is 777
            ' by 1119. A 595 by 842 page gets a scale of about 1.306, drawing 777 wide by about
            ' 1100 tall, centred about 35 hundredths below the top margin.
            Dim scale As Double = Math.Min(CDbl(bounds.Width) / CDbl(pageSize.Width), CDbl(bounds.Height) / CDbl(pageSize.Height))
            Dim drawWidth As Single = CSng(pageSize.Width * scale)
            Dim drawHeight As Single = CSng(pageSize.Height * scale)
            Dim drawX As Single = bounds.Left + (bounds.Width - drawWidth) / 2.0F
            Dim drawY As Single = bounds.Top + (bounds.Height - drawHeight) / 2.0F
            ' Draw sizes are in hundredths of an inch, so dividing by 100 and multiplying by DPI
            ' gives device pixels. At 300 DPI, 777 by 1100 becomes about 2331 by 3299 pixels.
            Dim renderWidth As Integer = Math.Max(1, CInt(drawWidth / 100.0 * e.Graphics.DpiX))
            Dim renderHeight As Integer = Math.Max(1, CInt(drawHeight / 100.0 * e.Graphics.DpiY))
            ' Each side is capped at 6000 pixels to limit the size of the bitmap rendered for one
            ' page.
            renderWidth = Math.Min(renderWidth, 6000)
            renderHeight = Math.Min(renderHeight, 6000)

            Using image As Image = _document.Render(pageIndex, renderWidth, renderHeight, e.Graphics.DpiX, e.Graphics.DpiY, PdfRenderFlags.Annotations)
                e.Graphics.DrawImage(image, New RectangleF(drawX, drawY, drawWidth, drawHeight))
            End Using
        End Sub

        ''' <summary>
        ''' Applies the chosen paper to a PrintDocument, preferring the matching entry from that
        ''' document's own printer, matched by kind and name. If no entry matches, a custom size
        ''' with the chosen name and dimensions is used.
        ''' </summary>
        Private Sub ApplySelectedPaper(document As PrintDocument)
            Dim choice As PaperChoice = TryCast(_cmbPaper.SelectedItem, PaperChoice)
            If choice IsNot Nothing Then
                For Each paper As PaperSize In document.PrinterSettings.PaperSizes
                    If paper.RawKind = choice.Size.RawKind AndAlso String.Equals(paper.PaperName, choice.Size.PaperName, StringComparison.OrdinalIgnoreCase) Then
                        document.DefaultPageSettings.PaperSize = paper
                        Return
                    End If
                Next
                document.DefaultPageSettings.PaperSize = New PaperSize(choice.Size.PaperName, choice.Size.Width, choice.Size.Height)
            End If
        End Sub

        ''' <summary>
        ''' Copies only the printer name, copies, collate and duplex into fresh settings. A missing
        ''' or invalid source yields fresh settings, which name the system default printer.
        ''' </summary>
        Private Shared Function ClonePrinterSettings(source As PrinterSettings) As PrinterSettings
            Dim result As New PrinterSettings()
            If source IsNot Nothing AndAlso source.IsValid Then
                result.PrinterName = source.PrinterName
                result.Copies = source.Copies
                result.Collate = source.Collate
                result.Duplex = source.Duplex
            End If
            Return result
        End Function

        ''' <summary>
        ''' Safe to call repeatedly: the field is cleared after disposal, so a second call does
        ''' nothing.
        ''' </summary>
        Private Sub DisposePreviewImage()
            If _previewImage IsNot Nothing Then
                _previewImage.Dispose()
                _previewImage = Nothing
            End If
        End Sub

        Private Sub FrmPrintPdf_FormClosed(sender As Object, e As FormClosedEventArgs)
            DisposePreviewImage()
        End Sub

        ''' <summary>
        ''' The text passed in is run through Services.BilingualUi.T before it is shown. The label
        ''' sits at the left edge, at the given y.
        ''' </summary>
        Private Shared Sub AddSectionTitle(host As Control, text As String, y As Integer)
            Dim lbl As New Label() With {
                .Text = Services.BilingualUi.T(text),
                .AutoSize = True,
                .Location = New Point(0, y),
                .Font = New Font("Segoe UI Semibold", 9.5!, FontStyle.Bold),
                .ForeColor = Color.FromArgb(36, 41, 49)
            }
            host.Controls.Add(lbl)
        End Sub

        Private Shared Sub AddFieldLabel(host As Control, text As String, x As Integer, y As Integer)
            Dim lbl As New Label() With {
                .Text = Services.BilingualUi.T(text),
                .AutoSize = True,
                .Location = New Point(x, y),
                .ForeColor = Color.FromArgb(58, 64, 74)
            }
            host.Controls.Add(lbl)
        End Sub

        ''' <summary>
        ''' A one-pixel line matching the 310-pixel width of the settings controls.
        ''' </summary>
        Private Shared Sub AddSeparator(host As Control, y As Integer)
            Dim line As New Panel() With {
                .BackColor = BorderColor,
                .Location = New Point(0, y),
                .Size = New Size(310, 1)
            }
            host.Controls.Add(line)
        End Sub

        Private Shared Sub StyleSecondaryButton(button As Button)
            button.FlatStyle = FlatStyle.Flat
            button.FlatAppearance.BorderColor = BorderColor
            button.FlatAppearance.BorderSize = 1
            button.BackColor = Color.White
            button.ForeColor = Color.FromArgb(45, 50, 58)
            button.Cursor = Cursors.Hand
        End Sub

        ''' <summary>
        ''' Wraps a PaperSize for the paper combo box, so that the list shows a readable label while
        ''' the original PaperSize is kept for printing.
        ''' </summary>
        Private NotInheritable Class PaperChoice
            Public ReadOnly Property Size As PaperSize

            Public Sub New(size As PaperSize)
                Me.Size = size
            End Sub

            Public Overrides Function ToString() As String
                ' PaperSize dimensions are in hundredths of an inch. Multiplying by 25.4/100
                ' converts to millimetres, so 827 by 1169 shows as "210 × 297 mm".
                Dim widthMm As Double = Size.Width * 25.4 / 100.0
                Dim heightMm As Double = Size.Height * 25.4 / 100.0
                Return Size.PaperName & "  (" & widthMm.ToString("0") & " × " & heightMm.ToString("0") & " mm)"
            End Function
        End Class
    End Class
End Namespace
