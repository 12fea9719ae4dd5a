' Handles the viewer's page editing, context menu, printing and small dialogs, working on the
' session's working PDF file. Every action that changes pages follows the same order: capture an
' undo point, release the open document so the working file can be rewritten, call a page service
' on DocumentSession.WorkingPath, and move the PageIndex of the editable text, image and shape
' objects to match. The session is then marked dirty and the document is reloaded in a Finally
' block, so the viewer reopens the file even after a failure. Menu items keep their source text in
' Tag, and the Opening handler sets their enabled state by matching BilingualUi.Key against those
' source strings.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports DraviTec.Models
Imports DraviTec.Services
Imports PdfiumViewer

Namespace Controls
Partial Public NotInheritable Class PdfDocumentView
    Inherits UserControl

    ''' <summary>
    ''' Moves the given pages as one block to the drop position, keeping their relative order. For
    ''' example, with 5 pages, sources {1,3} and dropIndex 4, the remaining order is [0,2,4] and two
    ''' moved pages sit before the drop point. The target is 4-2=2, so the new order is [0,2,1,3,4]
    ''' and the new selection is {2,3}.
    ''' </summary>
    Private Sub ReorderPagesByDrag(ByVal sourceIndices As IEnumerable(Of Integer), ByVal dropIndex As Integer)
        ' A document with zero or one page has no order to change.
        If PageCount <= 1 Then Return

        ' Duplicates and out-of-range indexes are dropped, and sorting keeps the moved block in
        ' its original order.
        Dim normalizedSources As List(Of Integer) = sourceIndices.Distinct().
            Where(Function(index) index >= 0 AndAlso index < PageCount).
            OrderBy(Function(index) index).
            ToList()
        ' Nothing valid to move, so the method returns before any undo point or file write.
        If normalizedSources.Count = 0 Then Return

        ' Clamped to 0..PageCount, where PageCount means after the last page.
        Dim insertionIndex As Integer = Math.Max(0, Math.Min(dropIndex, PageCount))
        Dim originalOrder As List(Of Integer) = Enumerable.Range(0, PageCount).ToList()
        Dim remainingOrder As List(Of Integer) = originalOrder.Where(Function(index) Not normalizedSources.Contains(index)).ToList()
        ' Each moved page that sits before the drop point is removed from ahead of the slot, which
        ' shifts the insertion slot left by one.
        Dim removedBeforeInsert As Integer = normalizedSources.Where(Function(index) index < dropIndex).Count()
        Dim targetIndex As Integer = Math.Max(0, Math.Min(insertionIndex - removedBeforeInsert, remainingOrder.Count))
        Dim newOrder As New List(Of Integer)(remainingOrder)
        newOrder.InsertRange(targetIndex, normalizedSources)
        ' A drop that leaves the order unchanged, such as dropping a page onto its own position,
        ' touches neither the undo history nor the file.
        If newOrder.SequenceEqual(originalOrder) Then Return

        CaptureUndoPoint("Sắp xếp lại trang", True)
        Dim oldCurrentIndex As Integer = CurrentPageIndex
        ' Inverts newOrder so it maps each old page index to its new position. In the example
        ' above, old page 1 goes to 2 and old page 2 goes to 1.
        Dim sourceToDestination(0 To PageCount - 1) As Integer
        For targetPosition As Integer = 0 To newOrder.Count - 1
            sourceToDestination(newOrder(targetPosition)) = targetPosition
        Next
        ' The new selection is worked out before the reload so that it follows the moved pages
        ' rather than their old slots.
        Dim newSelectedIndices As List(Of Integer) = normalizedSources.Select(Function(index) sourceToDestination(index)).OrderBy(Function(index) index).ToList()
        Dim reorderSucceeded As Boolean = False

        Try
            ' The loaded document is released first so the working file can be rewritten in place.
            ReleasePdfDocumentForWrite()
            PdfPageService.ReorderPages(DocumentSession.WorkingPath, newOrder)

            ' Objects are remapped so each one stays with the page content it was placed on.
            ' Indexes outside the old page range are left untouched.
            For Each textObject As PdfTextObject In _editableTextObjects
                If textObject.PageIndex >= 0 AndAlso textObject.PageIndex < sourceToDestination.Length Then
                    textObject.PageIndex = sourceToDestination(textObject.PageIndex)
                End If
            Next

            For Each imageObject As PdfImageObject In _editableImageObjects
                If imageObject.PageIndex >= 0 AndAlso imageObject.PageIndex < sourceToDestination.Length Then
                    imageObject.PageIndex = sourceToDestination(imageObject.PageIndex)
                End If
            Next

            For Each shapeObject As PdfShapeObject In _shapeObjects
                If shapeObject.PageIndex >= 0 AndAlso shapeObject.PageIndex < sourceToDestination.Length Then
                    shapeObject.PageIndex = sourceToDestination(shapeObject.PageIndex)
                End If
            Next

            If _copiedPageIndex >= 0 AndAlso _copiedPageIndex < sourceToDestination.Length Then
                _copiedPageIndex = sourceToDestination(_copiedPageIndex)
            End If

            ' The viewer stays on the same page content, now at its new position.
            DocumentSession.CurrentPageIndex = sourceToDestination(oldCurrentIndex)
            DocumentSession.IsDirty = True
            reorderSucceeded = True
        Catch ex As Exception
            MessageBox.Show(Me, BilingualUi.L("Không thể thay đổi vị trí trang.", "无法更改页面位置。") & Environment.NewLine & ex.Message, "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The reload runs on both success and failure, so the view always matches the file on
            ' disk.
            ReloadDocument()
        End Try

        If reorderSucceeded Then
            ' The flag is raised while the list selection is changed in code, and cleared in
            ' Finally so it cannot stay set if SetSelected throws.
            _syncingSelection = True
            Try
                _pages.ClearSelected()
                For Each itemIndex As Integer In newSelectedIndices
                    ' The reloaded list may hold fewer items, so each index is checked before it
                    ' is selected.
                    If itemIndex >= 0 AndAlso itemIndex < _pages.Items.Count Then
                        _pages.SetSelected(itemIndex, True)
                    End If
                Next
            Finally
                _syncingSelection = False
            End Try
            SyncThumbnailSelection(DocumentSession.CurrentPageIndex)
            _pages.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Paste, note and bookmark are created disabled and get no Click handler.
    ''' ShortcutKeyDisplayString only shows the key text in the menu and does not bind the keys.
    ''' </summary>
    Private Sub BuildViewerContextMenu()
        ConfigureContextMenu(_viewerContextMenu)

        Dim zoomInItem As ToolStripMenuItem = CreateMenuItem("Phóng to", FluentMenuIcon.ZoomIn)
        zoomInItem.ShortcutKeyDisplayString = "Ctrl+J"
        AddHandler zoomInItem.Click, Sub(sender, e) ZoomInDocument()
        Dim zoomOutItem As ToolStripMenuItem = CreateMenuItem("Thu nhỏ", FluentMenuIcon.ZoomOut)
        zoomOutItem.ShortcutKeyDisplayString = "Ctrl+K"
        AddHandler zoomOutItem.Click, Sub(sender, e) ZoomOutDocument()
        Dim nextPageItem As ToolStripMenuItem = CreateMenuItem("Trang sau", FluentMenuIcon.NextPage)
        AddHandler nextPageItem.Click, Sub(sender, e) GoToNextPage()
        Dim previousPageItem As ToolStripMenuItem = CreateMenuItem("Trang trước", FluentMenuIcon.PreviousPage)
        AddHandler previousPageItem.Click, Sub(sender, e) GoToPreviousPage()
        Dim copyItem As ToolStripMenuItem = CreateMenuItem("Sao chép ảnh trang", FluentMenuIcon.Copy)
        copyItem.ShortcutKeyDisplayString = "Ctrl+C"
        AddHandler copyItem.Click, Sub(sender, e) CopyCurrentPageImage()
        Dim pasteItem As ToolStripMenuItem = CreateMenuItem("Dán", FluentMenuIcon.Paste)
        pasteItem.ShortcutKeyDisplayString = "Ctrl+V"
        pasteItem.Enabled = False
        Dim noteItem As ToolStripMenuItem = CreateMenuItem("Thêm ghi chú", FluentMenuIcon.Note)
        noteItem.Enabled = False
        Dim bookmarkItem As ToolStripMenuItem = CreateMenuItem("Thêm dấu trang", FluentMenuIcon.Bookmark)
        bookmarkItem.Enabled = False
        Dim textItem As ToolStripMenuItem = CreateMenuItem("Thêm văn bản", FluentMenuIcon.Note)
        AddHandler textItem.Click, Sub(sender, e) BeginAddTextMode()
        Dim printItem As ToolStripMenuItem = CreateMenuItem("In", FluentMenuIcon.Print)
        printItem.ShortcutKeyDisplayString = "Ctrl+P"
        AddHandler printItem.Click, Sub(sender, e) PrintCurrentPage()
        Dim propertiesItem As ToolStripMenuItem = CreateMenuItem("Thuộc tính tài liệu...", FluentMenuIcon.Properties)
        propertiesItem.ShortcutKeyDisplayString = "Ctrl+D"
        AddHandler propertiesItem.Click, Sub(sender, e) ShowDocumentProperties()

        _viewerContextMenu.Items.Add(zoomInItem)
        _viewerContextMenu.Items.Add(zoomOutItem)
        _viewerContextMenu.Items.Add(New ToolStripSeparator())
        _viewerContextMenu.Items.Add(nextPageItem)
        _viewerContextMenu.Items.Add(previousPageItem)
        _viewerContextMenu.Items.Add(New ToolStripSeparator())
        _viewerContextMenu.Items.Add(copyItem)
        _viewerContextMenu.Items.Add(pasteItem)
        _viewerContextMenu.Items.Add(New ToolStripSeparator())
        _viewerContextMenu.Items.Add(noteItem)
        _viewerContextMenu.Items.Add(bookmarkItem)
        _viewerContextMenu.Items.Add(textItem)
        _viewerContextMenu.Items.Add(New ToolStripSeparator())
        _viewerContextMenu.Items.Add(printItem)
        _viewerContextMenu.Items.Add(propertiesItem)

        ' Translation is applied once all items exist. The same menu instance is shared by the
        ' viewport and the page picture.
        BilingualUi.Apply(_viewerContextMenu)
        _viewerViewport.ContextMenuStrip = _viewerContextMenu
        _pagePicture.ContextMenuStrip = _viewerContextMenu
        ' The enabled state is recomputed each time the menu opens, not fixed when the menu is
        ' built.
        AddHandler _viewerContextMenu.Opening, AddressOf ViewerContextMenu_Opening
    End Sub

    Private Sub ViewerContextMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Items whose key matches no Case, such as the disabled placeholders, keep their current
        ' Enabled value. For example, on page index 2 of 3, "Trang sau" is disabled and "Trang
        ' trước" is enabled.
        For Each item As ToolStripMenuItem In _viewerContextMenu.Items.OfType(Of ToolStripMenuItem)()
            Select Case BilingualUi.Key(item)
                Case "Trang sau"
                    item.Enabled = PageCount > 0 AndAlso CurrentPageIndex < PageCount - 1
                Case "Trang trước"
                    item.Enabled = PageCount > 0 AndAlso CurrentPageIndex > 0
                Case "Phóng to", "Thu nhỏ", "Sao chép ảnh trang", "Thêm văn bản", "In", "Thuộc tính tài liệu..."
                    item.Enabled = PageCount > 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Clearing first means a rebuild replaces the items instead of adding them a second time.
    ''' </summary>
    Private Sub ConfigureContextMenu(ByVal menu As ContextMenuStrip)
        menu.Items.Clear()
        menu.Font = New Font("Segoe UI", 9.0F)
        menu.ShowImageMargin = True
        menu.ShowCheckMargin = False
        menu.BackColor = Color.White
        menu.ForeColor = TextPrimary
        menu.Renderer = New FluentContextMenuRenderer()
        menu.Padding = New Padding(2)
    End Sub

    ''' <summary>
    ''' The displayed text is translated, while Tag keeps the untranslated text as the lookup key.
    ''' Leaving out foreColor passes Color.Empty, so the item keeps the menu's colour.
    ''' </summary>
    Private Function CreateMenuItem(ByVal text As String, ByVal iconKind As FluentMenuIcon, Optional ByVal foreColor As Color = Nothing) As ToolStripMenuItem
        Dim item As New ToolStripMenuItem(BilingualUi.T(text))
        item.Tag = text
        ' Icons are drawn at 16 px, and ImageScaling None keeps them from being resized.
        item.Image = FluentMenuIconFactory.Create(iconKind, 16)
        item.ImageScaling = ToolStripItemImageScaling.None
        item.Padding = New Padding(2, 3, 4, 3)
        item.Margin = New Padding(0, 1, 0, 1)
        If Not foreColor.IsEmpty Then item.ForeColor = foreColor
        Return item
    End Function

    Private Sub CopyCurrentPageImage()
        If _renderedPage Is Nothing Then Return
        Try
            ' The copy is disposed once SetImage returns.
            Using image As New Bitmap(_renderedPage)
                Clipboard.SetImage(image)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, BilingualUi.L("Không thể sao chép hình trang.", "无法复制页面图像。") & Environment.NewLine & ex.Message, "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Sub ShowPrintDialog()
        PrintCurrentPage()
    End Sub

    Private Sub PrintCurrentPage()
        If _pdfDocument Is Nothing OrElse PageCount <= 0 Then Return
        ' A GUID in "N" format gives a unique name, so concurrent prints do not collide.
        Dim tempPath As String = Path.Combine(Path.GetTempPath(), "DraviTec_print_" & Guid.NewGuid().ToString("N") & ".pdf")
        Try
            ' The export merges the editable objects into the working file, so the printout
            ' includes edits that have not been saved.
            PdfObjectExportService.ExportDocument(
                DocumentSession.WorkingPath,
                tempPath,
                _editableTextObjects,
                _editableImageObjects,
                _shapeObjects)

            Using exportDocument As PdfDocument = PdfiumDocumentLoader.Load(tempPath)
                ' The print form receives the current page and the selected pages along with the
                ' exported document.
                Using printForm As New DraviTec.Forms.FrmPrintPdf(exportDocument, tempPath, CurrentPageIndex, SelectedPageIndices)
                    Dim owner As Form = FindForm()
                    If owner IsNot Nothing Then
                        printForm.ShowDialog(owner)
                    Else
                        printForm.ShowDialog()
                    End If
                End Using
            End Using
        Catch ex As Exception
            ShowCenteredInfo("Không thể mở cửa sổ in", ex.Message)
        Finally
            ' Deletion runs even after a failure. A failed delete is ignored so it cannot replace
            ' the original error.
            Try
                If File.Exists(tempPath) Then File.Delete(tempPath)
            Catch
            End Try
        End Try
    End Sub

    Private Sub ShowDocumentProperties()
        If _pdfDocument Is Nothing OrElse PageCount <= 0 Then Return
        Dim pageSize As SizeF = _pdfDocument.PageSizes(CurrentPageIndex)
        ' PDF sizes are in points, 72 per inch, and an inch is 25.4 mm. For example, 595 × 842 pt
        ' shows as 209.9 × 297.0 mm.
        Dim widthMm As Double = pageSize.Width / 72.0R * 25.4R
        Dim heightMm As Double = pageSize.Height / 72.0R * 25.4R
        Dim message As String =
            BilingualUi.L("Tệp: ", "文件： ") & Path.GetFileName(DocumentSession.OriginalPath) & Environment.NewLine &
            BilingualUi.L("Đường dẫn: ", "路径： ") & DocumentSession.OriginalPath & Environment.NewLine &
            BilingualUi.L("Số trang: ", "页数： ") & PageCount.ToString() & Environment.NewLine &
            BilingualUi.L("Trang hiện tại: ", "当前页： ") & (CurrentPageIndex + 1).ToString() & Environment.NewLine &
            BilingualUi.L("Kích thước trang: ", "页面大小： ") & widthMm.ToString("0.0") & " × " & heightMm.ToString("0.0") & " mm"
        ShowCenteredInfo("Document Properties", message)
    End Sub

    ''' <summary>
    ''' Shows a modal Yes/No question and returns the button pressed, where Enter answers Yes and
    ''' Esc answers No. CenterParent needs an owner, so without a containing form the dialog is
    ''' centred on the screen instead. The Using block still disposes the dialog when Return exits
    ''' early.
    ''' </summary>
    Private Function ShowCenteredQuestion(ByVal title As String, ByVal message As String) As DialogResult
        Using dialog As New Form()
            dialog.Text = title
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.MinimizeBox = False
            dialog.MaximizeBox = False
            dialog.ShowInTaskbar = False
            dialog.Font = New Font("Segoe UI", 9.0F)
            dialog.BackColor = Color.White
            dialog.ClientSize = New Size(420, 155)

            Dim icon As New PictureBox() With {.Location = New Point(22, 31), .Size = New Size(36, 36), .SizeMode = PictureBoxSizeMode.CenterImage, .Image = SystemIcons.Question.ToBitmap()}
            Dim label As New Label() With {.Location = New Point(74, 24), .Size = New Size(320, 58), .Text = message, .ForeColor = TextPrimary, .BackColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft}
            Dim buttonPanel As New Panel() With {.Dock = DockStyle.Bottom, .Height = 52, .BackColor = Color.FromArgb(247, 247, 247)}
            Dim yesButton As New Button() With {.Text = "Có", .DialogResult = DialogResult.Yes, .Size = New Size(82, 30), .Location = New Point(238, 11)}
            Dim noButton As New Button() With {.Text = "Không", .DialogResult = DialogResult.No, .Size = New Size(82, 30), .Location = New Point(326, 11)}
            buttonPanel.Controls.Add(yesButton)
            buttonPanel.Controls.Add(noButton)
            dialog.Controls.Add(icon)
            dialog.Controls.Add(label)
            dialog.Controls.Add(buttonPanel)
            dialog.AcceptButton = yesButton
            dialog.CancelButton = noButton
            BilingualUi.Apply(dialog)
            Dim owner As Form = FindForm()
            If owner IsNot Nothing Then Return dialog.ShowDialog(owner)
            dialog.StartPosition = FormStartPosition.CenterScreen
            Return dialog.ShowDialog()
        End Using
    End Function

    Private Sub ShowCenteredInfo(ByVal title As String, ByVal message As String)
        Using dialog As New Form()
            dialog.Text = title
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.MinimizeBox = False
            dialog.MaximizeBox = False
            dialog.ShowInTaskbar = False
            dialog.Font = New Font("Segoe UI", 9.0F)
            dialog.BackColor = Color.White
            dialog.ClientSize = New Size(520, 210)

            Dim icon As New PictureBox() With {.Location = New Point(22, 33), .Size = New Size(36, 36), .SizeMode = PictureBoxSizeMode.CenterImage, .Image = SystemIcons.Information.ToBitmap()}
            ' AutoEllipsis cuts off messages longer than the 420×125 label can show.
            Dim label As New Label() With {.Location = New Point(74, 24), .Size = New Size(420, 125), .Text = message, .AutoEllipsis = True, .ForeColor = TextPrimary, .BackColor = Color.White}
            Dim buttonPanel As New Panel() With {.Dock = DockStyle.Bottom, .Height = 52, .BackColor = Color.FromArgb(247, 247, 247)}
            ' The button is placed 100 px from the right edge of the 520 px client area, at x=420,
            ' and anchored right.
            Dim okButton As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Size = New Size(82, 30), .Location = New Point(dialog.ClientSize.Width - 100, 11), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
            dialog.Controls.Add(icon)
            dialog.Controls.Add(label)
            dialog.Controls.Add(buttonPanel)
            buttonPanel.Controls.Add(okButton)
            dialog.AcceptButton = okButton
            BilingualUi.Apply(dialog)
            Dim owner As Form = FindForm()
            If owner IsNot Nothing Then
                dialog.ShowDialog(owner)
            Else
                dialog.StartPosition = FormStartPosition.CenterScreen
                dialog.ShowDialog()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the target pages with every page of a chosen PDF. Objects whose page lies between
    ''' the lowest and highest target index are removed, and objects on later pages shift by the
    ''' change in page count. For example, with target {2,3} and a 5-page file, an object on page 6
    ''' moves to 9.
    ''' </summary>
    Public Sub ReplaceSelectedPagesDialog()
        If PageCount <= 0 Then Return
        Dim target As List(Of Integer) = GetTargetPageIndices()
        Using dialog As New OpenFileDialog() With {.Title = BilingualUi.L("Chọn PDF thay thế", "选择替换 PDF"), .Filter = BilingualUi.L("Tài liệu PDF (*.pdf)|*.pdf", "PDF 文档 (*.pdf)|*.pdf"), .Multiselect = False}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The undo point is captured only after a file is chosen, so cancelling the dialog
            ' adds no undo entry.
            CaptureUndoPoint("Thay thế trang", True)
            Try
                ' The chosen file's page count is read before the working file is rewritten.
                Dim replacementPageCount As Integer = PdfPageService.GetPageCount(dialog.FileName)
                Dim minPage As Integer = target.Min()
                Dim maxPage As Integer = target.Max()
                Dim replacedCount As Integer = target.Count
                ReleasePdfDocumentForWrite()
                PdfPageLayoutService.ReplacePages(DocumentSession.WorkingPath, target, dialog.FileName)

                ' Iterating from the end lets RemoveAt run without skipping the item that slides
                ' into the removed slot.
                For i As Integer = _editableTextObjects.Count - 1 To 0 Step -1
                    Dim textObject As PdfTextObject = _editableTextObjects(i)
                    If textObject.PageIndex >= minPage AndAlso textObject.PageIndex <= maxPage Then
                        _editableTextObjects.RemoveAt(i)
                    ElseIf textObject.PageIndex > maxPage Then
                        textObject.PageIndex += replacementPageCount - replacedCount
                    End If
                Next

                For i As Integer = _editableImageObjects.Count - 1 To 0 Step -1
                    Dim imageObject As PdfImageObject = _editableImageObjects(i)
                    If imageObject.PageIndex >= minPage AndAlso imageObject.PageIndex <= maxPage Then
                        _editableImageObjects.RemoveAt(i)
                    ElseIf imageObject.PageIndex > maxPage Then
                        imageObject.PageIndex += replacementPageCount - replacedCount
                    End If
                Next

                For i As Integer = _shapeObjects.Count - 1 To 0 Step -1
                    Dim shapeObject As PdfShapeObject = _shapeObjects(i)
                    If shapeObject.PageIndex >= minPage AndAlso shapeObject.PageIndex <= maxPage Then
                        _shapeObjects.RemoveAt(i)
                    ElseIf shapeObject.PageIndex > maxPage Then
                        shapeObject.PageIndex += replacementPageCount - replacedCount
                    End If
                Next

                DocumentSession.IsDirty = True
                ' The view jumps to the first replaced page.
                DocumentSession.CurrentPageIndex = minPage
            Catch ex As Exception
                ShowCenteredInfo("Không thể thay thế trang", ex.Message)
            Finally
                ReloadDocument()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Writes each page of the working file to the chosen folder, naming the files from the
    ''' original file's base name. The confirmation count comes from the currently loaded PageCount.
    ''' </summary>
    Public Sub SplitDocumentDialog()
        If PageCount <= 0 Then Return
        Using dialog As New FolderBrowserDialog() With {.Description = "Chọn thư mục lưu các trang đã tách"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                PdfPageLayoutService.SplitEveryPage(DocumentSession.WorkingPath, dialog.SelectedPath, Path.GetFileNameWithoutExtension(DocumentSession.OriginalPath))
                ShowCenteredInfo("Tách PDF hoàn tất", PageCount.ToString() & BilingualUi.L(" trang đã được lưu tại:", " 页已保存到：") & Environment.NewLine & dialog.SelectedPath)
            Catch ex As Exception
                ShowCenteredInfo("Không thể tách PDF", ex.Message)
            End Try
        End Using
    End Sub
End Class
End Namespace
