' Page-level editing commands for the PDF view and the construction of its sidebar and page
' viewer. Commands that change page structure share one sequence: capture an undo point, call
' ReleasePdfDocumentForWrite, let PdfPageService rewrite DocumentSession.WorkingPath, keep the
' overlay objects' PageIndex values in step with the new page order, mark the session dirty and
' set its current page, and finally call ReloadDocument even when the write failed. Image
' insertion is the exception: it only adds an overlay object and never rewrites the file. The
' interface builders create the docked layout and wire the page list and picture events that the
' rest of the class handles.
Imports System.IO
Imports DraviTec.Models
Imports DraviTec.Services
Imports PdfiumViewer

Namespace Controls
Partial Public NotInheritable Class PdfDocumentView
    Inherits UserControl

    ''' <summary>
    ''' Moves the current page by a relative offset, for example -1 for up and +1 for down. A target
    ''' outside 0..PageCount-1 returns before any undo point is captured, so moving the first page
    ''' up or the last page down leaves no undo entry.
    ''' </summary>
    Public Sub MoveCurrentPage(offset As Integer)
        If PageCount <= 0 Then
            Return
        End If

        Dim sourceIndex As Integer = CurrentPageIndex
        Dim targetIndex As Integer = sourceIndex + offset
        If targetIndex < 0 OrElse targetIndex >= PageCount Then
            Return
        End If

        ' The flag is True in every call here that rewrites the PDF file and False only for the
        ' image insert, which changes no pages. The undo point is captured before the file is
        ' touched, so it holds the state from before the move.
        CaptureUndoPoint("Di chuyển trang", True)
        Try
            ' Every service write in this file follows this call, and ReloadDocument in Finally
            ' reopens the working file whether or not the write succeeded.
            ReleasePdfDocumentForWrite()
            PdfPageService.MovePage(DocumentSession.WorkingPath, sourceIndex, targetIndex)

            ' Overlay indices follow the page. Example with source 1 and target 3: objects on page
            ' 1 move to 3, objects on pages 2 and 3 drop to 1 and 2, and all others stay. With
            ' source 3 and target 1: page 3 becomes 1, pages 1 and 2 become 2 and 3.
            For Each textObject In _editableTextObjects
                If textObject.PageIndex = sourceIndex Then
                    textObject.PageIndex = targetIndex
                ElseIf sourceIndex < targetIndex AndAlso textObject.PageIndex > sourceIndex AndAlso textObject.PageIndex <= targetIndex Then
                    textObject.PageIndex -= 1
                ElseIf sourceIndex > targetIndex AndAlso textObject.PageIndex >= targetIndex AndAlso textObject.PageIndex < sourceIndex Then
                    textObject.PageIndex += 1
                End If
            Next

            ' Same remapping as for text objects. The loops must stay identical or images, shapes
            ' and text drift apart.
            For Each imageObject In _editableImageObjects
                If imageObject.PageIndex = sourceIndex Then
                    imageObject.PageIndex = targetIndex
                ElseIf sourceIndex < targetIndex AndAlso imageObject.PageIndex > sourceIndex AndAlso imageObject.PageIndex <= targetIndex Then
                    imageObject.PageIndex -= 1
                ElseIf sourceIndex > targetIndex AndAlso imageObject.PageIndex >= targetIndex AndAlso imageObject.PageIndex < sourceIndex Then
                    imageObject.PageIndex += 1
                End If
            Next
            For Each shapeObject In _shapeObjects
                If shapeObject.PageIndex = sourceIndex Then
                    shapeObject.PageIndex = targetIndex
                ElseIf sourceIndex < targetIndex AndAlso shapeObject.PageIndex > sourceIndex AndAlso shapeObject.PageIndex <= targetIndex Then
                    shapeObject.PageIndex -= 1
                ElseIf sourceIndex > targetIndex AndAlso shapeObject.PageIndex >= targetIndex AndAlso shapeObject.PageIndex < sourceIndex Then
                    shapeObject.PageIndex += 1
                End If
            Next

            ' Records the moved page's new index as current, so the reload shows the page the user
            ' just moved.
            DocumentSession.IsDirty = True
            DocumentSession.CurrentPageIndex = targetIndex
        Catch ex As Exception
            ' If MovePage throws, the remapping loops never run, so the overlays keep their
            ' original indices to match the unchanged file.
            MessageBox.Show(Me, BilingualUi.L("Không thể di chuyển trang.", "无法移动页面。") & Environment.NewLine & ex.Message, "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ReloadDocument()
        End Try
    End Sub

    ''' <summary>
    ''' Adds an image overlay to the current page. Empty paths and missing files return before an
    ''' undo point is captured.
    ''' </summary>
    Public Sub InsertImageOnCurrentPage(imagePath As String)
        If _pdfDocument Is Nothing OrElse PageCount <= 0 OrElse String.IsNullOrWhiteSpace(imagePath) OrElse Not File.Exists(imagePath) Then
            Return
        End If

        CaptureUndoPoint("Thêm hình ảnh", False)
        Try
            Dim imageExt = Path.GetExtension(imagePath)
            ' The image is copied into the session's working directory under a new GUID name ("N"
            ' format, 32 hex digits with no hyphens) and keeps its extension. The overlay
            ' therefore refers to a copy owned by the session, not to the user's file.
            Dim copiedImagePath = Path.Combine(DocumentSession.WorkingDirectory, "img_" & Guid.NewGuid().ToString("N") & imageExt)
            File.Copy(imagePath, copiedImagePath, True)

            Dim imageWidth As Integer
            Dim imageHeight As Integer
            ' Image.FromFile keeps the file locked until it is disposed. The Using block reads
            ' only the pixel size and releases the copy at once.
            Using img = Image.FromFile(copiedImagePath)
                imageWidth = img.Width
                imageHeight = img.Height
            End Using

            ' The width is fixed at 30% of the page. The height ratio keeps the image's
            ' proportions on the displayed page: 0.3 × (h/w) × (pictureWidth/pictureHeight).
            ' Example: an 800×600 image on a 600×800 picture gives 0.3 × 0.75 × 0.75 = 0.16875. If
            ' any dimension is zero, the code falls back to 0.2.
            Dim targetWidthRatio As Double = 0.3
            Dim targetHeightRatio As Double
            If imageWidth <= 0 OrElse imageHeight <= 0 OrElse _pagePicture.Width <= 0 OrElse _pagePicture.Height <= 0 Then
                targetHeightRatio = 0.2
            Else
                targetHeightRatio = targetWidthRatio * (imageHeight / imageWidth) * (_pagePicture.Width / _pagePicture.Height)
            End If
            ' Clamped to 0.05..0.55. A 300×1200 image on a 600×800 picture computes 0.9 and is
            ' stored as 0.55, so the box then no longer matches the image's proportions.
            targetHeightRatio = Math.Max(0.05, Math.Min(0.55, targetHeightRatio))

            ' All geometry is stored as fractions of the page rather than pixels. The new object
            ' starts at 10% from the left and top, unrotated, fully opaque and unlocked.
            Dim imageObject As New PdfImageObject() With {
                .PageIndex = CurrentPageIndex,
                .ImagePath = copiedImagePath,
                .XRatio = 0.1,
                .YRatio = 0.1,
                .WidthRatio = targetWidthRatio,
                .HeightRatio = targetHeightRatio,
                .Rotation = 0,
                .Opacity = 1.0,
                .Layer = "AboveText",
                .IsLocked = False
            }
            ' Only the in-memory overlay list changes, so there is no release or reload here. The
            ' save path has to write the overlay into the PDF later.
            _editableImageObjects.Add(imageObject)
            SelectEditableImageObject(imageObject, False)
            DocumentSession.IsDirty = True
        Catch ex As Exception
            ' The undo point has already been captured when this reports a failure, for example an
            ' unreadable image format.
            ShowCenteredInfo("Không thể chèn ảnh", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts every page of another PDF after the current page. insertAfter is read before the
    ''' write, because ReloadDocument can change CurrentPageIndex.
    ''' </summary>
    Public Sub InsertPdfAfterCurrent(sourcePdf As String)
        If String.IsNullOrWhiteSpace(sourcePdf) OrElse Not File.Exists(sourcePdf) Then
            Return
        End If

        CaptureUndoPoint("Chèn PDF", True)
        Dim insertAfter As Integer = CurrentPageIndex
        Try
            ReleasePdfDocumentForWrite()
            PdfPageService.InsertPdf(DocumentSession.WorkingPath, insertAfter, sourcePdf)
            ' Overlays are shifted by the number of pages added, which is the source file's page
            ' count. Example: inserting a 3-page file after index 2 passes (2, 3).
            ShiftObjectsAfterPage(insertAfter, PdfPageService.GetPageCount(sourcePdf))
            DocumentSession.IsDirty = True
            ' Selects the first inserted page, which is the page just after the old current page.
            DocumentSession.CurrentPageIndex = insertAfter + 1
        Catch ex As Exception
            MessageBox.Show(Me, BilingualUi.L("Không thể chèn PDF.", "无法插入 PDF。") & Environment.NewLine & ex.Message, "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ReloadDocument()
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as InsertPdfAfterCurrent, but exactly one page is added, so overlays after
    ''' insertAfter are shifted by 1.
    ''' </summary>
    Public Sub InsertBlankPageAfterCurrent()
        If PageCount <= 0 Then
            Return
        End If

        CaptureUndoPoint("Chèn trang trắng", True)
        Dim insertAfter As Integer = CurrentPageIndex
        Try
            ReleasePdfDocumentForWrite()
            PdfPageService.InsertBlankPage(DocumentSession.WorkingPath, insertAfter)
            ShiftObjectsAfterPage(insertAfter, 1)
            DocumentSession.IsDirty = True
            DocumentSession.CurrentPageIndex = insertAfter + 1
        Catch ex As Exception
            MessageBox.Show(Me, BilingualUi.L("Không thể chèn trang trắng.", "无法插入空白页。") & Environment.NewLine & ex.Message, "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ReloadDocument()
        End Try
    End Sub

    ''' <summary>
    ''' Public entry points that the host calls. The margins command opens the crop dialog.
    ''' </summary>
    Public Sub ShowPageSizeDialog()
        SetCurrentPageSizeDialog()
    End Sub

    Public Sub ShowPageMarginsDialog()
        CropCurrentPageDialog()
    End Sub

    ''' <summary>
    ''' Applies portrait or landscape to every page returned by GetTargetPageIndices. No overlay
    ''' remapping is needed because page indices do not change. An empty target list returns before
    ''' any undo point.
    ''' </summary>
    Public Sub SetSelectedPagesOrientation(landscape As Boolean)
        If PageCount <= 0 Then
            Return
        End If

        Dim targetPages = GetTargetPageIndices()
        If targetPages.Count = 0 Then
            Return
        End If

        CaptureUndoPoint("Đổi hướng trang", True)
        ' Kept so the reload restores the same current page, not whatever the reload would
        ' otherwise select.
        Dim selectedPage As Integer = CurrentPageIndex
        Try
            ReleasePdfDocumentForWrite()
            For Each pageIndex In targetPages
                PdfPageService.SetPageOrientation(DocumentSession.WorkingPath, pageIndex, landscape)
            Next
            DocumentSession.IsDirty = True
            DocumentSession.CurrentPageIndex = selectedPage
        Catch ex As Exception
            ShowCenteredInfo("Không thể đổi hướng trang", ex.Message)
        Finally
            ReloadDocument()
        End Try
    End Sub

    ''' <summary>
    ''' Selects every thumbnail so layout commands act on the whole document. BeginUpdate and
    ''' EndUpdate batch the repaint, and the Finally block makes sure EndUpdate runs even if a
    ''' selection call throws.
    ''' </summary>
    Public Sub SelectAllPagesForLayout()
        If PageCount <= 0 Then
            Return
        End If

        _pages.BeginUpdate()
        Try
            _pages.ClearSelected()
            For index = 0 To _pages.Items.Count - 1
                _pages.SetSelected(index, True)
            Next
        Finally
            _pages.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Narrows the selection to the current page. The bounds check guards against the list having
    ''' fewer items than CurrentPageIndex implies.
    ''' </summary>
    Public Sub SelectCurrentPageForLayout()
        If PageCount <= 0 Then
            Return
        End If

        _pages.ClearSelected()
        If CurrentPageIndex >= 0 AndAlso CurrentPageIndex < _pages.Items.Count Then
            _pages.SetSelected(CurrentPageIndex, True)
        End If
    End Sub

    ''' <summary>
    ''' A size matches a preset when both the short side and the long side are within 1.5 mm. Sides
    ''' are compared after sorting, so orientation does not matter.
    ''' </summary>
    Private Shared Function IsPageSizeClose(actualShortMm As Double, actualLongMm As Double, presetShortMm As Double, presetLongMm As Double) As Boolean
        Return Math.Abs(actualShortMm - presetShortMm) <= 1.5 AndAlso
               Math.Abs(actualLongMm - presetLongMm) <= 1.5
    End Function

    ''' <summary>
    ''' Returns an index in the same order as the dialog's combo box and applyPreset: 0 A4, 1 A3, 2
    ''' A5, 3 Letter, 4 Legal, 5 custom. Example: 612×792 pt is 215.9×279.4 mm, which gives 3.
    ''' </summary>
    Private Shared Function DetectPageSizePreset(widthMm As Double, heightMm As Double) As Integer
        Dim shortSide As Double = Math.Min(widthMm, heightMm)
        Dim longSide As Double = Math.Max(widthMm, heightMm)

        If IsPageSizeClose(shortSide, longSide, 210, 297) Then Return 0
        If IsPageSizeClose(shortSide, longSide, 297, 420) Then Return 1
        If IsPageSizeClose(shortSide, longSide, 148, 210) Then Return 2
        If IsPageSizeClose(shortSide, longSide, 215.9, 279.4) Then Return 3
        If IsPageSizeClose(shortSide, longSide, 215.9, 355.6) Then Return 4
        Return 5
    End Function

    ''' <summary>
    ''' Limits values to the NumericUpDown range 20..2000. Assigning a Value outside
    ''' Minimum..Maximum throws, so every write to the inputs goes through this.
    ''' </summary>
    Private Shared Function ClampPageSizeMm(value As Double) As Decimal
        Return CType(Math.Max(20, Math.Min(2000, value)), Decimal)
    End Function

    ''' <summary>
    ''' Shows a page-size dialog prefilled from the current page and applies the chosen width and
    ''' height in mm to every target page.
    ''' </summary>
    Private Sub SetCurrentPageSizeDialog()
        If PageCount <= 0 OrElse _pdfDocument Is Nothing OrElse CurrentPageIndex < 0 OrElse CurrentPageIndex >= _pdfDocument.PageCount Then
            Return
        End If

        Dim originalSize As SizeF = _pdfDocument.PageSizes(CurrentPageIndex)
        If originalSize.Width <= 0 OrElse originalSize.Height <= 0 Then
            Return
        End If

        ' Page sizes are treated as points: dividing by 72 and multiplying by 25.4 gives mm. For
        ' example, 595 × 842 pt becomes 209.9 × 297.0 mm, which is detected as A4.
        Dim widthMm As Double = originalSize.Width / 72.0 * 25.4
        Dim heightMm As Double = originalSize.Height / 72.0 * 25.4
        Dim selectedPreset As Integer = DetectPageSizePreset(widthMm, heightMm)
        ' A square page counts as portrait.
        Dim selectedIsPortrait As Boolean = widthMm <= heightMm
        Dim sizeLabel As String
        Select Case selectedPreset
            Case 0
                sizeLabel = "A4"
            Case 1
                sizeLabel = "A3"
            Case 2
                sizeLabel = "A5"
            Case 3
                sizeLabel = "Letter"
            Case 4
                sizeLabel = "Legal"
            Case Else
                sizeLabel = BilingualUi.L("Tùy chỉnh", "自定义")
        End Select
        Dim orientationLabel As String = If(selectedIsPortrait,
                                             BilingualUi.L("Dọc", "纵向"),
                                             BilingualUi.L("Ngang", "横向"))

        Using dialog As New Form()
            ' The title shows the selection as it is when the dialog opens. The targets are
            ' fetched again after OK.
            dialog.Text = BilingualUi.L("Khổ giấy - ", "纸张大小 - ") & FormatPageSelection(GetTargetPageIndices())
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.MaximizeBox = False
            dialog.MinimizeBox = False
            dialog.ShowInTaskbar = False
            dialog.ClientSize = New Size(390, 300)
            dialog.Font = New Font("Segoe UI", 9.0F)

            Dim presetLabel As New Label() With {
                .Text = "Khổ giấy",
                .AutoSize = True,
                .Location = New Point(20, 22)
            }
            Dim presetBox As New ComboBox() With {
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .Location = New Point(120, 18),
                .Width = 235
            }
            presetBox.Items.AddRange(New Object() {"A4", "A3", "A5", "Letter", "Legal", BilingualUi.L("Tùy chỉnh", "自定义")})

            Dim orientationGroup As New GroupBox() With {
                .Text = "Hướng giấy",
                .Location = New Point(20, 54),
                .Size = New Size(335, 54)
            }
            Dim portraitButton As New RadioButton() With {
                .Text = "Dọc (Portrait)",
                .AutoSize = True,
                .Location = New Point(18, 22)
            }
            Dim landscapeButton As New RadioButton() With {
                .Text = "Ngang (Landscape)",
                .AutoSize = True,
                .Location = New Point(172, 22)
            }
            orientationGroup.Controls.AddRange(New Control() {portraitButton, landscapeButton})

            Dim widthLabel As New Label() With {
                .Text = "Rộng (mm)",
                .AutoSize = True,
                .Location = New Point(20, 128)
            }
            Dim widthInput As New NumericUpDown() With {
                .Location = New Point(120, 124),
                .Width = 110,
                .DecimalPlaces = 1,
                .Minimum = 20D,
                .Maximum = 2000D,
                .Value = ClampPageSizeMm(widthMm)
            }
            Dim heightLabel As New Label() With {
                .Text = "Cao (mm)",
                .AutoSize = True,
                .Location = New Point(20, 166)
            }
            Dim heightInput As New NumericUpDown() With {
                .Location = New Point(120, 162),
                .Width = 110,
                .DecimalPlaces = 1,
                .Minimum = 20D,
                .Maximum = 2000D,
                .Value = ClampPageSizeMm(heightMm)
            }

            Dim infoLabel As New Label() With {
                .Text = BilingualUi.L("Hiện tại", "当前") & ": " & sizeLabel & "  •  " & widthMm.ToString("0.0") & " × " & heightMm.ToString("0.0") & " mm  •  " & orientationLabel,
                .AutoSize = True,
                .Location = New Point(20, 200),
                .ForeColor = Color.DimGray
            }

            ' Shared by all the lambdas below. While True, the preset and orientation handlers
            ' ignore the change events caused by programmatic edits. Without it, restoreOriginal's
            ' preset assignment would overwrite the measured size with the preset's exact values,
            ' and setting a radio button would trigger a swap.
            Dim suppressPresetUpdates As Boolean = False

            ' Writes the selected preset's dimensions in the current orientation. For example, A4
            ' in landscape sets width 297 and height 210. Custom (index 5) returns and keeps the
            ' typed values.
            Dim applyPreset As Action =
                Sub()
                    Dim shortMm As Double
                    Dim longMm As Double
                    Select Case presetBox.SelectedIndex
                        Case 0
                            shortMm = 210
                            longMm = 297
                        Case 1
                            shortMm = 297
                            longMm = 420
                        Case 2
                            shortMm = 148
                            longMm = 210
                        Case 3
                            shortMm = 215.9
                            longMm = 279.4
                        Case 4
                            shortMm = 215.9
                            longMm = 355.6
                        Case Else
                            Return
                    End Select
                    suppressPresetUpdates = True
                    Try
                        If landscapeButton.Checked Then
                            widthInput.Value = ClampPageSizeMm(longMm)
                            heightInput.Value = ClampPageSizeMm(shortMm)
                        Else
                            widthInput.Value = ClampPageSizeMm(shortMm)
                            heightInput.Value = ClampPageSizeMm(longMm)
                        End If
                    Finally
                        suppressPresetUpdates = False
                    End Try
                End Sub

            ' Swaps width and height only when they contradict the chosen orientation. Equal sides
            ' are never swapped.
            Dim applyOrientation As Action =
                Sub()
                    Dim widthValue As Decimal = widthInput.Value
                    Dim heightValue As Decimal = heightInput.Value
                    Dim wantLandscape As Boolean = landscapeButton.Checked
                    If (wantLandscape AndAlso widthValue < heightValue) OrElse (Not wantLandscape AndAlso widthValue > heightValue) Then
                        suppressPresetUpdates = True
                        Try
                            widthInput.Value = heightValue
                            heightInput.Value = widthValue
                        Finally
                            suppressPresetUpdates = False
                        End Try
                    End If
                End Sub

            ' Resets the preset, the orientation and the exact measured size of the current page.
            ' It runs once before the dialog opens and again from the restore button.
            Dim restoreOriginal As Action =
                Sub()
                    suppressPresetUpdates = True
                    Try
                        presetBox.SelectedIndex = selectedPreset
                        If selectedIsPortrait Then
                            portraitButton.Checked = True
                        Else
                            landscapeButton.Checked = True
                        End If
                        widthInput.Value = ClampPageSizeMm(widthMm)
                        heightInput.Value = ClampPageSizeMm(heightMm)
                    Finally
                        suppressPresetUpdates = False
                    End Try
                End Sub

            AddHandler presetBox.SelectedIndexChanged,
                Sub(sender, e)
                    ' Index -1 (no selection) and index 5 (custom) leave the inputs unchanged.
                    If suppressPresetUpdates OrElse presetBox.SelectedIndex < 0 OrElse presetBox.SelectedIndex = 5 Then
                        Return
                    End If
                    applyPreset()
                End Sub
            AddHandler portraitButton.CheckedChanged,
                Sub(sender, e)
                    ' Switching orientation raises CheckedChanged on both buttons. Acting only for
                    ' the button that became checked makes the swap happen once.
                    If suppressPresetUpdates OrElse Not portraitButton.Checked Then
                        Return
                    End If
                    applyOrientation()
                End Sub
            AddHandler landscapeButton.CheckedChanged,
                Sub(sender, e)
                    If suppressPresetUpdates OrElse Not landscapeButton.Checked Then
                        Return
                    End If
                    applyOrientation()
                End Sub

            Dim originalButton As New Button() With {
                .Text = "Khổ hiện tại",
                .Location = New Point(20, 242),
                .Size = New Size(125, 30)
            }
            AddHandler originalButton.Click,
                Sub(sender, e)
                    restoreOriginal()
                End Sub

            Dim applyButton As New Button() With {
                .Text = "OK",
                .DialogResult = DialogResult.OK,
                .Location = New Point(199, 242),
                .Size = New Size(75, 30)
            }
            Dim cancelButton As New Button() With {
                .Text = "Hủy",
                .DialogResult = DialogResult.Cancel,
                .Location = New Point(280, 242),
                .Size = New Size(75, 30)
            }
            dialog.AcceptButton = applyButton
            dialog.CancelButton = cancelButton

            dialog.Controls.AddRange(New Control() {
                presetLabel, presetBox,
                orientationGroup,
                widthLabel, widthInput,
                heightLabel, heightInput,
                infoLabel,
                originalButton, applyButton, cancelButton
            })

            ' Populates the controls only after every handler is attached, with updates
            ' suppressed, so opening the dialog changes nothing.
            restoreOriginal()
            BilingualUi.Apply(dialog)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' The target pages are read again after OK, and an empty list writes nothing.
            Dim targetPages = GetTargetPageIndices()
            If targetPages.Count = 0 Then
                Return
            End If

            Dim selectedPage As Integer = CurrentPageIndex
            Try
                ' Unlike the other commands, the undo capture is inside the Try here. A failure
                ' there is shown in the message, and the document is still reloaded.
                CaptureUndoPoint("Đổi khổ trang", True)
                ReleasePdfDocumentForWrite()
                For Each pageIndex In targetPages
                    ' Every target page gets the same width and height in mm, regardless of its
                    ' previous size or orientation.
                    PdfPageService.SetPageSize(DocumentSession.WorkingPath, pageIndex, CDbl(widthInput.Value), CDbl(heightInput.Value))
                Next
                DocumentSession.IsDirty = True
                DocumentSession.CurrentPageIndex = selectedPage
            Catch ex As Exception
                ShowCenteredInfo("Không thể đổi khổ trang", ex.Message)
            Finally
                ReloadDocument()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Shows four margin inputs and crops every target page by those amounts in mm.
    ''' </summary>
    Private Sub CropCurrentPageDialog()
        If PageCount <= 0 Then
            Return
        End If

        Using dialog As New Form()
            dialog.Text = BilingualUi.L("Lề / Crop - ", "边距 / 裁剪 - ") & FormatPageSelection(GetTargetPageIndices())
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.MaximizeBox = False
            dialog.MinimizeBox = False
            dialog.ShowInTaskbar = False
            dialog.ClientSize = New Size(340, 235)
            dialog.Font = New Font("Segoe UI", 9.0F)

            Dim marginTitle As New Label() With {
                .Text = "Thiết lập lề trang (mm)",
                .Font = New Font("Segoe UI Semibold", 10.0F),
                .AutoSize = True,
                .Location = New Point(20, 18)
            }

            Dim marginLabels = New String() {"Trái", "Trên", "Phải", "Dưới"}
            Dim marginInputs As New List(Of NumericUpDown)

            ' Builds one row per margin, each 32 px below the last. The inputs accept 0..500 mm
            ' and start at 0.
            For i As Integer = 0 To 3
                Dim marginLabel As New Label() With {
                    .Text = marginLabels(i),
                    .AutoSize = True,
                    .Location = New Point(35, 60 + i * 32)
                }
                Dim input As New NumericUpDown() With {
                    .Location = New Point(120, 56 + i * 32),
                    .Width = 110,
                    .DecimalPlaces = 1,
                    .Minimum = 0D,
                    .Maximum = 500D,
                    .Increment = 1D,
                    .Value = 0D
                }
                marginInputs.Add(input)
                dialog.Controls.Add(marginLabel)
                dialog.Controls.Add(input)
            Next

            Dim applyButton As New Button() With {
                .Text = "Cắt trang",
                .DialogResult = DialogResult.OK,
                .Location = New Point(155, 192),
                .Size = New Size(85, 30)
            }
            Dim cancelButton As New Button() With {
                .Text = "Hủy",
                .DialogResult = DialogResult.Cancel,
                .Location = New Point(246, 192),
                .Size = New Size(70, 30)
            }
            dialog.AcceptButton = applyButton
            dialog.CancelButton = cancelButton

            dialog.Controls.Add(marginTitle)
            dialog.Controls.Add(applyButton)
            dialog.Controls.Add(cancelButton)

            BilingualUi.Apply(dialog)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Dim targetPages = GetTargetPageIndices()
            If targetPages.Count = 0 Then
                Return
            End If

            Dim selectedPage As Integer = CurrentPageIndex
            Try
                CaptureUndoPoint("Crop / thay đổi lề trang", True)
                ReleasePdfDocumentForWrite()
                For Each pageIndex In targetPages
                    ' Arguments are passed in marginInputs order, which is the order of
                    ' marginLabels, so reordering either array changes which edge each value
                    ' reaches.
                    PdfPageService.CropPage(DocumentSession.WorkingPath, pageIndex, CDbl(marginInputs(0).Value), CDbl(marginInputs(1).Value), CDbl(marginInputs(2).Value), CDbl(marginInputs(3).Value))
                Next
                DocumentSession.IsDirty = True
                DocumentSession.CurrentPageIndex = selectedPage
            Catch ex As Exception
                ShowCenteredInfo("Không thể cắt trang", ex.Message)
            Finally
                ReloadDocument()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The fill-docked viewport is added before the left-docked sidebar. Windows Forms lays out
    ''' docked controls from the last added to the first, so the sidebar claims the left edge and
    ''' the viewport fills what remains.
    ''' </summary>
    Private Sub BuildInterface()
        Dock = DockStyle.Fill
        BackColor = ViewerBackColor
        BuildSidebar()
        BuildSinglePageViewer()
        Controls.Add(_viewerViewport)
        Controls.Add(_sidebar)
    End Sub

    ''' <summary>
    ''' Builds the page sidebar: a header with a title and a collapse button, the owner-drawn
    ''' thumbnail list, and a 1 px right border.
    ''' </summary>
    Private Sub BuildSidebar()
        _sidebar.Dock = DockStyle.Left
        _sidebar.Width = 235
        _sidebar.MinimumSize = New Size(48, 0)
        _sidebar.BackColor = Color.White
        _sidebar.Padding = Padding.Empty

        Dim header As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 42,
            .BackColor = Color.White,
            .Padding = New Padding(12, 0, 4, 0)
        }
        ' Draws a 1 px separator along the header's bottom edge.
        AddHandler header.Paint,
            Sub(sender, e)
                Using borderPen As New Pen(Color.FromArgb(226, 232, 240))
                    e.Graphics.DrawLine(borderPen, 0, header.Height - 1, header.Width, header.Height - 1)
                End Using
            End Sub
        _pageHeader.Text = BilingualUi.T("TRANG  •  Kéo để sắp xếp")
        _pageHeader.Dock = DockStyle.Fill
        _pageHeader.TextAlign = ContentAlignment.MiddleLeft
        _pageHeader.Font = New Font("Segoe UI Semibold", 9.0F)
        _pageHeader.ForeColor = TextPrimary

        _collapseButton.Text = "‹"
        _collapseButton.Dock = DockStyle.Right
        _collapseButton.Width = 30
        _collapseButton.FlatStyle = FlatStyle.Flat
        _collapseButton.FlatAppearance.BorderSize = 0
        _collapseButton.BackColor = Color.White
        _collapseButton.ForeColor = TextSecondary
        _collapseButton.Font = New Font("Segoe UI", 12.0F)
        _collapseButton.Cursor = Cursors.Hand
        ' ToggleSidebar handles collapsing. MinimumSize keeps a 48 px strip so the button stays
        ' reachable.
        AddHandler _collapseButton.Click, AddressOf ToggleSidebar

        header.Controls.Add(_pageHeader)
        header.Controls.Add(_collapseButton)

        _pages.Dock = DockStyle.Fill
        _pages.BorderStyle = BorderStyle.None
        _pages.Font = New Font("Segoe UI", 9.0F)
        _pages.BackColor = SidebarBackColor
        _pages.ForeColor = TextPrimary
        _pages.IntegralHeight = False
        ' Rows are owner-drawn by Pages_DrawItem at a fixed 235 px, the same as the sidebar width.
        ' IntegralHeight off lets the last row show partly instead of resizing the list.
        _pages.DrawMode = DrawMode.OwnerDrawFixed
        _pages.ItemHeight = 235
        ' Mono's ListBox scrolls one row past the focused item when its handle is made while it is
        ' shorter than a row, as when FrmMain puts the view in a new tab; a one-page list then
        ' throws while painting. At least one row tall, it keeps the current page in view.
        _pages.MinimumSize = New Size(0, _pages.ItemHeight)
        ' Extended multi-selection is what lets SelectAllPagesForLayout select every row at once.
        _pages.SelectionMode = SelectionMode.MultiExtended
        ' AllowDrop is required for the DragEnter, DragOver, DragDrop and DragLeave handlers wired
        ' below to be raised.
        _pages.AllowDrop = True
        AddHandler _pages.DrawItem, AddressOf Pages_DrawItem
        AddHandler _pages.SelectedIndexChanged, AddressOf Pages_SelectedIndexChanged
        AddHandler _pages.MouseDown, AddressOf Pages_MouseDown
        AddHandler _pages.MouseMove, AddressOf Pages_MouseMove
        AddHandler _pages.MouseUp, AddressOf Pages_MouseUp
        AddHandler _pages.DragEnter, AddressOf Pages_DragEnter
        AddHandler _pages.DragOver, AddressOf Pages_DragOver
        AddHandler _pages.DragDrop, AddressOf Pages_DragDrop
        AddHandler _pages.DragLeave, AddressOf Pages_DragLeave

        Dim borderRight As New Panel() With {
            .Dock = DockStyle.Right,
            .Width = 1,
            .BackColor = Color.FromArgb(215, 220, 228)
        }

        ' As in BuildInterface, the fill control goes first, so the right border and then the
        ' header take their edges before the list fills the rest.
        _sidebar.Controls.Add(_pages)
        _sidebar.Controls.Add(header)
        _sidebar.Controls.Add(borderRight)
    End Sub

    ''' <summary>
    ''' Puts the page picture inside an auto-scrolling panel. With SizeMode Normal the picture is
    ''' not stretched, so its size comes from rendering and the panel scrolls any overflow.
    ''' </summary>
    Private Sub BuildSinglePageViewer()
        _viewerViewport.Dock = DockStyle.Fill
        _viewerViewport.AutoScroll = True
        _viewerViewport.BackColor = ViewerBackColor
        _viewerViewport.Padding = Padding.Empty
        _viewerViewport.TabStop = True

        _pagePicture.SizeMode = PictureBoxSizeMode.Normal
        _pagePicture.BackColor = Color.White
        _pagePicture.BorderStyle = BorderStyle.FixedSingle
        _pagePicture.Cursor = Cursors.Default
        _pagePicture.TabStop = False
        _viewerViewport.Controls.Add(_pagePicture)

        AddHandler _viewerViewport.Resize, AddressOf ViewerViewport_Resize
        AddHandler _viewerViewport.MouseWheel, AddressOf ViewerViewport_MouseWheel
        ' The wheel handler is attached to both controls because either may hold focus when the
        ' wheel turns.
        AddHandler _pagePicture.MouseWheel, AddressOf ViewerViewport_MouseWheel
        AddHandler _pagePicture.MouseDown, AddressOf PagePicture_MouseDown
        AddHandler _pagePicture.MouseDoubleClick, AddressOf PagePicture_MouseDoubleClick
        AddHandler _pagePicture.MouseMove, AddressOf PagePicture_MouseMove
        AddHandler _pagePicture.MouseUp, AddressOf PagePicture_MouseUp
        AddHandler _pagePicture.Paint, AddressOf PagePicture_PaintShapes
        AddHandler _pagePicture.MouseEnter,
            Sub(sender, e)
                ' Focusing the viewport on hover lets wheel scrolling and zoom reach it without a
                ' click first. An open inline editor keeps the focus.
                If _inlineTextEditor Is Nothing Then _viewerViewport.Focus()
            End Sub
    End Sub

    ''' <summary>
    ''' In manual zoom only the page position is adjusted on resize. The fit modes render the page
    ''' again at the new viewport size.
    ''' </summary>
    Private Sub ViewerViewport_Resize(sender As Object, e As EventArgs)
        If _fitMode = ViewerFitMode.ManualMode Then
            AdjustPagePosition()
            Return
        End If

        RenderCurrentPage()
    End Sub

    ''' <summary>
    ''' Only Ctrl+wheel zooms. A plain wheel returns and leaves the panel's normal scrolling in
    ''' place. A zero Delta does nothing.
    ''' </summary>
    Private Sub ViewerViewport_MouseWheel(sender As Object, e As MouseEventArgs)
        If (ModifierKeys And Keys.Control) <> Keys.Control Then
            Return
        End If

        If e.Delta > 0 Then
            ZoomInDocument()
        ElseIf e.Delta < 0 Then
            ZoomOutDocument()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the thumbnail list with one image per page in _thumbnailImages and the 1-based page
    ''' number as the item. The two lists share indices, so Pages_DrawItem can match them.
    ''' </summary>
    Private Sub PopulatePages(count As Integer, selectedPage As Integer)
        ' Set while items are cleared and the selection is assigned, so selection-change handling
        ' can tell programmatic changes apart from user ones. Finally always clears it.
        _syncingSelection = True
        Try
            ClearThumbnailImages()
            _pages.Items.Clear()
            For index = 0 To count - 1
                _thumbnailImages.Add(CreatePageThumbnail(index))
                _pages.Items.Add(index + 1)
            Next
            If count > 0 Then
                ' The requested page is clamped into range. With 5 pages, 7 becomes 4 and -1
                ' becomes 0.
                _pages.SelectedIndex = Math.Max(0, Math.Min(selectedPage, count - 1))
            End If
        Finally
            _syncingSelection = False
        End Try
    End Sub

End Class
End Namespace
