' Manages the open PDF tabs of the main window: saving, inserting images and pages, closing, the
' status bar, custom tab drawing, keyboard shortcuts and the startup sequence. Each tab page keeps
' its PdfDocumentSession in Tag and hosts a PdfDocumentView, and ActiveDocumentView is the entry
' point most commands use. After an edit, commands refresh the tab caption first and then the
' status bar. Closing goes through CloseSelectedTab, which can be cancelled; the tab close button,
' Ctrl+W and form shutdown all rely on that. The shared _workspace is disposed only after every
' tab has closed.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports DraviTec.Controls
Imports DraviTec.Core
Imports DraviTec.Models
Imports DraviTec.Services

Namespace Forms
    Partial Public NotInheritable Class FrmMain
        Inherits Form

        ''' <summary>
        ''' Writes the active document to a file the user picks, defaulting to the original base
        ''' name plus "_moi.pdf" (for example "report.pdf" becomes "report_moi.pdf"). Cancelling the
        ''' dialog changes nothing.
        ''' </summary>
        Private Sub SaveActiveDocumentAs()
            Dim view = ActiveDocumentView
            If view Is Nothing Then Return

            Using dialog As New SaveFileDialog With {
                .Filter = BilingualUi.L("Tài liệu PDF (*.pdf)|*.pdf", "PDF 文档 (*.pdf)|*.pdf"),
                .FileName = IO.Path.GetFileNameWithoutExtension(view.DocumentSession.OriginalPath) & "_moi.pdf"
            }
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                Try
                    view.SaveDocumentAsWithEditableText(dialog.FileName)

                    ' The caption is refreshed after the save because the session's DisplayName
                    ' can change once the document is written to a new file.
                    UpdateTabCaption(view)
                    UpdateStatus("Đã lưu bản mới.")
                Catch ex As Exception
                    ShowError("Không thể lưu bản mới.", ex)
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Unlike the other commands, this one tells the user when no document is open instead of
        ''' returning silently.
        ''' </summary>
        Private Sub ShowInsertImageDialog()
            Dim view = ActiveDocumentView
            If view Is Nothing Then
                MessageBox.Show(Me, BilingualUi.L("Hãy mở một tài liệu PDF trước.", "请先打开 PDF 文档。"), "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Using dialog As New OpenFileDialog With {
                .Title = BilingualUi.L("Chèn ảnh vào PDF", "在 PDF 中插入图片"),
                .Filter = BilingualUi.L(
                    "Ảnh (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|Tất cả file (*.*)|*.*",
                    "图片 (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|所有文件 (*.*)|*.*"
                ),
                .Multiselect = False
            }
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                ' The image goes on the page the view currently shows, so the status is refreshed
                ' afterwards to match the view's state.
                view.InsertImageOnCurrentPage(dialog.FileName)
                UpdateTabCaption(view)
                UpdateStatus()
            End Using
        End Sub

        ''' <summary>
        ''' Builds a small modal chooser at runtime. Each button records its choice in the captured
        ''' local result and closes the form, and the choice is acted on only after ShowDialog
        ''' returns.
        ''' </summary>
        Private Sub ShowPageInsertMenu()
            Dim view = ActiveDocumentView
            If view Is Nothing Then Exit Sub

            Using dialogChoice As New Form With {
                .Text = "Insert Pages",
                .StartPosition = FormStartPosition.CenterParent,
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .ShowInTaskbar = False,
                .ClientSize = New Size(350, 145),
                .Font = New Font("Segoe UI", 9)
            }

                ' Stays 0 when the chooser is closed from the title bar or with Escape, so neither
                ' branch below runs.
                Dim result As Integer = 0

                Dim btnBlank As New Button With {
                    .Text = "Trang trắng",
                    .Location = New Point(24, 32),
                    .Size = New Size(140, 55)
                }

                Dim btnFromPdf As New Button With {
                    .Text = "Từ PDF khác",
                    .Location = New Point(184, 32),
                    .Size = New Size(140, 55)
                }

                AddHandler btnBlank.Click,
                    Sub(sender, e)
                        result = 1
                        dialogChoice.Close()
                    End Sub

                AddHandler btnFromPdf.Click,
                    Sub(sender, e)
                        result = 2
                        dialogChoice.Close()
                    End Sub

                dialogChoice.Controls.Add(btnBlank)
                dialogChoice.Controls.Add(btnFromPdf)

                ' Applied after both buttons have been added, so their captions are included.
                BilingualUi.Apply(dialogChoice)

                dialogChoice.ShowDialog(Me)

                If result = 1 Then
                    view.InsertBlankPageAfterCurrent()
                    UpdateTabCaption(view)
                    UpdateStatus("Đã chèn trang trắng.")
                ElseIf result = 2 Then
                    ' Reuses the standalone PDF insert flow, which looks up the active view again
                    ' and does its own error handling.
                    ShowInsertDialog()
                End If
            End Using
        End Sub

        Private Sub ShowInsertDialog()
            Dim view = ActiveDocumentView
            If view Is Nothing Then Exit Sub

            Using dialog As New OpenFileDialog With {
                .Filter = BilingualUi.L("Tài liệu PDF (*.pdf)|*.pdf", "PDF 文档 (*.pdf)|*.pdf"),
                .Multiselect = False,
                .Title = BilingualUi.L("Chèn các trang từ PDF khác", "从其他 PDF 插入页面")
            }
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                Try
                    view.InsertPdfAfterCurrent(dialog.FileName)
                    UpdateTabCaption(view)
                    UpdateStatus("Đã chèn PDF.")
                Catch ex As Exception
                    ShowError("Không thể chèn PDF.", ex)
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Closes the selected tab, asking to save first when the session is dirty. Cancel, or a
        ''' failed save, leaves the tab open; FrmMain_FormClosing detects this by seeing that the
        ''' tab count did not change.
        ''' </summary>
        Private Sub CloseSelectedTab()
            Dim tab As TabPage = _tabs.SelectedTab
            If tab Is Nothing Then Exit Sub

            ' Tag can be empty or hold something other than a session; in that case the tab closes
            ' without a prompt and nothing is closed in the workspace.
            Dim session = TryCast(tab.Tag, PdfDocumentSession)
            If session IsNot Nothing AndAlso session.IsDirty Then
                Dim answer = MessageBox.Show(Me, BilingualUi.L("Tài liệu có thay đổi chưa lưu. Bạn có muốn lưu trước khi đóng?", "文档有未保存的更改，关闭前是否保存？"), "CALRILIO PDF Studio",
                                             MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                If answer = DialogResult.Cancel Then Exit Sub
                If answer = DialogResult.Yes Then
                    Try
                        ' Saving through the hosted view is preferred when one exists; the session
                        ' is saved directly only as a fallback.
                        Dim view = tab.Controls.OfType(Of PdfDocumentView)().FirstOrDefault()
                        If view IsNot Nothing Then
                            view.SaveDocumentWithEditableText()
                        Else
                            session.Save()
                        End If
                    Catch ex As Exception
                        ShowError("Không thể lưu PDF.", ex)
                        ' Returning here keeps unsaved work open rather than discarding it after a
                        ' failed save.
                        Exit Sub
                    End Try
                End If
            End If

            ' The page is removed from the control before it is disposed, and the workspace
            ' releases the session afterwards, once nothing on screen still refers to it.
            _tabs.TabPages.Remove(tab)
            tab.Dispose()
            If session IsNot Nothing Then _workspace.CloseDocument(session)
            UpdateDocumentAreaVisibility()
            UpdateStatus()
        End Sub

        ''' <summary>
        ''' Runs a command against the active view, then refreshes the caption and status. Any
        ''' exception from the command or the refresh is shown in one generic error box, so callers
        ''' do not need their own try blocks.
        ''' </summary>
        Private Sub RunView(action As Action(Of PdfDocumentView))
            Dim view = ActiveDocumentView
            If view Is Nothing Then Exit Sub

            Try
                If action Is Nothing Then Exit Sub
                action(view)
                UpdateTabCaption(view)
                UpdateStatus()
            Catch ex As Exception
                ShowError("Không thể thực hiện thao tác.", ex)
            End Try
        End Sub

        Private Sub UpdateTabCaption(view As PdfDocumentView)
            Dim tab = TryCast(view.Parent, TabPage)
            If tab IsNot Nothing Then tab.Text = view.DocumentSession.DisplayName
            _tabs.Invalidate()
        End Sub

        ''' <summary>
        ''' An empty or whitespace message falls back to a default that depends on whether a
        ''' document is open. The page label is 1-based: CurrentPageIndex 0 in a 5-page document
        ''' shows "1 / 5".
        ''' </summary>
        Private Sub UpdateStatus(Optional message As String = Nothing)
            Dim view = ActiveDocumentView
            Dim value As String = message

            If String.IsNullOrWhiteSpace(value) Then
                value = If(view Is Nothing, "Sẵn sàng", "Tài liệu đã được tải")
            End If

            _statusLabel.Text = BilingualUi.T(value)

            ' With no document open, the page label is cleared so an old page count does not
            ' remain visible.
            If view Is Nothing Then
                _documentLabel.Text = BilingualUi.T("Quản lý tài liệu PDF")
                _pageLabel.Text = String.Empty
                Exit Sub
            End If

            _documentLabel.Text = IO.Path.GetFileName(view.DocumentSession.OriginalPath)
            _pageLabel.Text = BilingualUi.L("Trang ", "页面 ") & (view.CurrentPageIndex + 1).ToString() & " / " & view.PageCount.ToString()
        End Sub

        ''' <summary>
        ''' The tab control and the empty-state panel occupy the same area. Exactly one is visible,
        ''' and it is also brought to the front so it wins the z-order.
        ''' </summary>
        Private Sub UpdateDocumentAreaVisibility()
            Dim hasDocuments = _tabs.TabPages.Count > 0
            _tabs.Visible = hasDocuments
            _emptyPanel.Visible = Not hasDocuments

            If hasDocuments Then
                _tabs.BringToFront()
            Else
                _emptyPanel.BringToFront()
            End If
        End Sub

        Private Sub DocumentView_PageChanged(sender As Object, e As EventArgs)
            UpdateStatus()
        End Sub

        Private Sub Tabs_SelectedIndexChanged(sender As Object, e As EventArgs)
            UpdateStatus()
        End Sub

        ''' <summary>
        ''' Owner-draws each tab: a light grey background, or white with a 3-pixel accent strip on
        ''' top when selected, then the ellipsised title and a "×" glyph. Tabs_MouseDown hit-tests
        ''' that glyph using its own geometry.
        ''' </summary>
        Private Sub Tabs_DrawItem(sender As Object, e As DrawItemEventArgs)
            ' Guards against draw requests for indexes outside the current page collection.
            If e.Index < 0 OrElse e.Index >= _tabs.TabPages.Count Then
                Exit Sub
            End If

            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

            Dim tab = _tabs.TabPages(e.Index)
            Dim rect = _tabs.GetTabRect(e.Index)
            ' The tab rectangle shrinks by 1 pixel on each side and 2 pixels at top and bottom,
            ' and every later offset is measured from this smaller rectangle.
            rect.Inflate(-1, -2)

            Dim selected = (e.State And DrawItemState.Selected) = DrawItemState.Selected
            Using background As New SolidBrush(If(selected, Color.White, Color.FromArgb(234, 236, 240)))
                e.Graphics.FillRectangle(background, rect)
            End Using

            If selected Then
                Using accentBrush As New SolidBrush(Accent)
                    e.Graphics.FillRectangle(accentBrush, rect.Left, rect.Top, rect.Width, 3)
                End Using
            End If

            ' Taking 40 pixels off the width keeps the title clear of the close glyph drawn at the
            ' right edge.
            Dim textRect As New Rectangle(rect.Left + 11, rect.Top + 2, rect.Width - 40, rect.Height - 4)
            TextRenderer.DrawText(e.Graphics, tab.Text, Font, textRect, If(selected, TextMain, TextMuted),
                                  TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter)

            ' Relative to the raw tab rectangle, the glyph spans Right-26 to Right-8 horizontally
            ' and Top+8 to Top+26 vertically.
            Dim closeRect As New Rectangle(rect.Right - 25, rect.Top + 6, 18, 18)
            Using closeFont As New Font("Segoe UI", 10, FontStyle.Bold)
                TextRenderer.DrawText(e.Graphics, "×", closeFont, closeRect, TextMuted,
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            End Using
        End Sub

        ''' <summary>
        ''' Closes a tab when a left click falls on its close glyph. Every tab is tested, not just
        ''' the selected one, and the tab is selected first because CloseSelectedTab acts on the
        ''' selection.
        ''' </summary>
        Private Sub Tabs_MouseDown(sender As Object, e As MouseEventArgs)
            If e.Button <> MouseButtons.Left Then Exit Sub
            For index As Integer = 0 To _tabs.TabPages.Count - 1
                Dim tabRect = _tabs.GetTabRect(index)
                ' This hit area (Right-27 to Right-5, Top+4 to Top+26) fully contains the drawn
                ' glyph and adds a small margin, so a click near the edge of the "×" still counts.
                Dim closeRect As New Rectangle(tabRect.Right - 27, tabRect.Top + 4, 22, 22)
                If closeRect.Contains(e.Location) Then
                    _tabs.SelectedIndex = index
                    CloseSelectedTab()
                    Exit Sub
                End If
            Next
        End Sub

        Private Sub DrawBottomBorder(sender As Object, e As PaintEventArgs)
            Dim control = DirectCast(sender, Control)
            Using pen As New Pen(BorderColor)
                e.Graphics.DrawLine(pen, 0, control.Height - 1, control.Width, control.Height - 1)
            End Using
        End Sub

        Private Sub ShowError(title As String, ex As Exception)
            MessageBox.Show(Me, BilingualUi.T(title) & Environment.NewLine & Environment.NewLine & ex.Message,
                            "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        ''' <summary>
        ''' Shortcut order matters: Ctrl+Shift+S is tested before the plain Ctrl+S branch, which
        ''' does not check Shift and would otherwise catch it as well. Ctrl+Z and Ctrl+P require
        ''' that Shift is not held.
        ''' </summary>
        Private Sub FrmMain_KeyDown(sender As Object, e As KeyEventArgs)
            If e.Control AndAlso Not e.Shift AndAlso e.KeyCode = Keys.Z Then
                Dim view = ActiveDocumentView
                If view IsNot Nothing Then
                    Try
                        view.UndoLastAction()
                        UpdateTabCaption(view)
                        UpdateStatus()
                    Catch ex As Exception
                        ShowError("Không thể hoàn tác thao tác.", ex)
                    End Try
                End If
                ' The shortcut is consumed even when no document is open, so the key press does
                ' not reach the focused control.
                e.Handled = True
                e.SuppressKeyPress = True
            ElseIf e.Control AndAlso e.KeyCode = Keys.F1 Then
                ToggleRibbonVisibility()
                e.SuppressKeyPress = True
                Return
            ElseIf e.Control AndAlso e.KeyCode = Keys.O Then
                ShowOpenDialog()
                e.Handled = True
            ElseIf e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.S Then
                SaveActiveDocumentAs()
                e.Handled = True
            ElseIf e.Control AndAlso Not e.Shift AndAlso e.KeyCode = Keys.P Then
                Dim view = ActiveDocumentView
                If view IsNot Nothing Then view.ShowPrintDialog()
                e.Handled = True
                e.SuppressKeyPress = True
            ElseIf e.Control AndAlso e.KeyCode = Keys.S Then
                SaveActiveDocument()
                e.Handled = True
            ElseIf e.Control AndAlso e.KeyCode = Keys.W Then
                CloseSelectedTab()
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' Closes tabs one at a time, always the first, so every dirty document gets its own
        ''' prompt. If a pass leaves the count unchanged (the user cancelled or a save failed), the
        ''' form stays open.
        ''' </summary>
        Private Sub FrmMain_FormClosing(sender As Object, e As FormClosingEventArgs)
            While _tabs.TabPages.Count > 0
                Dim previousCount As Integer = _tabs.TabPages.Count
                _tabs.SelectedIndex = 0
                CloseSelectedTab()
                If _tabs.TabPages.Count = previousCount Then
                    e.Cancel = True
                    Exit Sub
                End If
            End While
            ' Reached only after every tab has closed, so the workspace is never disposed while a
            ' session is still shown.
            _workspace.Dispose()
        End Sub

        Private Sub InitializeComponent()
            SuspendLayout()
            ClientSize = New Size(284, 261)
            Name = "FrmMain"
            ResumeLayout(False)
        End Sub


        Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        End Sub

        ''' <summary>
        ''' A button drawn as an icon above a caption. The image sits in a band from y=4 about 27
        ''' pixels high, and the caption in a 26-pixel band starting at y=32. The button owns
        ''' CommandImage and disposes it along with itself.
        ''' </summary>
        Private NotInheritable Class RibbonCommandButton
            Inherits Button

            Public Sub New()
                Caption = String.Empty
            End Sub

            Public Property Caption As String

            Public Property CommandImage As Image

            Protected Overrides Sub OnPaint(e As PaintEventArgs)
                MyBase.OnPaint(e)
                Dim g = e.Graphics
                g.SmoothingMode = SmoothingMode.HighQuality
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.PixelOffsetMode = PixelOffsetMode.HighQuality

                Dim textRect As Rectangle
                Dim flags As TextFormatFlags

                If CommandImage IsNot Nothing Then
                    Dim maxSize As Integer = 26
                    Dim imageWidth As Integer = CommandImage.Width
                    Dim imageHeight As Integer = CommandImage.Height
                    Dim x As Integer
                    Dim y As Integer

                    ' Only images larger than 26 pixels are scaled, and the aspect ratio is kept.
                    ' A 52x40 image uses scale min(0.5, 0.65) = 0.5 and is drawn at 26x20; smaller
                    ' images are drawn at their own size.
                    If imageWidth > maxSize OrElse imageHeight > maxSize Then
                        Dim scale As Single = Math.Min(CSng(maxSize) / imageWidth, CSng(maxSize) / imageHeight)
                        imageWidth = Math.Max(1, CInt(imageWidth * scale))
                        imageHeight = Math.Max(1, CInt(imageHeight * scale))
                    End If

                    x = (ClientSize.Width - imageWidth) \ 2
                    ' The image is centred vertically within the icon band using integer division.
                    ' For a 20-pixel-high image, y = 4 + (27 - 20) \ 2 = 7.
                    y = 4 + (27 - imageHeight) \ 2
                    g.DrawImage(CommandImage, New Rectangle(x, y, imageWidth, imageHeight))
                End If

                ' The width is kept at least 1 pixel so a very narrow button still gives a valid
                ' rectangle. WordBreak lets a long caption wrap onto a second line within the
                ' band.
                textRect = New Rectangle(2, 32, Math.Max(1, ClientSize.Width - 4), 26)
                flags = TextFormatFlags.EndEllipsis Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding
                TextRenderer.DrawText(g, Caption, Font, textRect, ForeColor, flags)
            End Sub

            Protected Overrides Sub Dispose(disposing As Boolean)
                If disposing AndAlso CommandImage IsNot Nothing Then
                    CommandImage.Dispose()
                    CommandImage = Nothing
                End If
                MyBase.Dispose(disposing)
            End Sub
        End Class

        ''' <summary>
        ''' Runs once: the handler detaches itself before doing anything else. The queued startup
        ''' paths are de-duplicated without regard to case, the queue is cleared, and each file is
        ''' opened before the update check is awaited with True.
        ''' </summary>
        Private Async Sub FrmMain_Shown(sender As Object, e As EventArgs)
            RemoveHandler Me.Shown, AddressOf FrmMain_Shown

            If _startupPdfFiles.Count > 0 Then
                ' The array is taken before Clear so the loop does not enumerate the list while it
                ' is being emptied.
                Dim files As String() = _startupPdfFiles.Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
                _startupPdfFiles.Clear()
                For Each filePath As String In files
                    OpenDocument(filePath)
                Next
            End If

            Await UpdateService.CheckForUpdatesAsync(Me, True)
        End Sub

        ''' <summary>
        ''' Manual counterpart of the startup check. It passes False where the startup path passes
        ''' True.
        ''' </summary>
        Private Async Sub CheckForUpdatesManual()
            Await UpdateService.CheckForUpdatesAsync(Me, False)
        End Sub

    End Class
End Namespace
