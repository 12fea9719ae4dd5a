' Builds the modal dialogs behind the header/footer, watermark, Bates number, bookmark, web link,
' de-skew and document information commands of the PDF view. They change the document in two ways.
' Header, footer and watermark settings become PdfTextObject entries in _editableTextObjects,
' which stay in memory until RefreshEditableTextOverlays redraws them. The other tools rewrite the
' file at DocumentSession.WorkingPath through a service, either with ApplyPageLayoutWrite or with
' an explicit release, write and ReloadDocument sequence. Each change takes an undo point before
' it mutates anything, then marks the session dirty.
Option Strict Off

Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports PdfiumViewer
Imports DraviTec.Models
Imports DraviTec.Services

Namespace Controls
    Partial Public NotInheritable Class PdfDocumentView
        Inherits UserControl

#Region "Header/Footer"

        Public Sub HeaderFooterDialog()
            ' Header and footer objects are made per page, so an empty document has nothing to
            ' attach them to and the dialog is never shown.
            If PageCount <= 0 Then
                Return
            End If

            Using dlg As New Form With {
                .Text = "Header & Footer - áp dụng cho mọi trang",
                .StartPosition = FormStartPosition.CenterParent,
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .ShowInTaskbar = False,
                .ClientSize = New Size(650, 405),
                .Font = New Font("Segoe UI", 9.0F),
                .BackColor = Color.White
            }
                Dim headerText As New TextBox With {.Location = New Point(20, 43), .Size = New Size(390, 27), .Text = _headerText}
                Dim headerAlignment As New ComboBox With {.Location = New Point(425, 43), .Size = New Size(105, 27), .DropDownStyle = ComboBoxStyle.DropDownList}
                headerAlignment.Items.AddRange(New Object() {BilingualUi.L("Trái", "左"), BilingualUi.L("Giữa", "居中"), BilingualUi.L("Phải", "右")})
                ' The combo order is Left, Center, Right. Any stored value other than "Left" or
                ' "Right", including Nothing, selects index 1 (Center).
                headerAlignment.SelectedIndex = If(String.Equals(_headerAlignment, "Left", StringComparison.OrdinalIgnoreCase), 0, If(String.Equals(_headerAlignment, "Right", StringComparison.OrdinalIgnoreCase), 2, 1))
                ' Setting Value outside Minimum/Maximum throws, so _headerTopMm must already lie
                ' between 0 and 50 when the dialog opens. The same holds for _footerBottomMm and
                ' for the font size range 6–36 below.
                Dim headerTop As New NumericUpDown With {.Location = New Point(545, 43), .Size = New Size(82, 27), .Minimum = 0D, .Maximum = 50D, .DecimalPlaces = 1, .Value = CDec(_headerTopMm)}
                Dim footerText As New TextBox With {.Location = New Point(20, 108), .Size = New Size(390, 27), .Text = _footerText}
                Dim footerAlignment As New ComboBox With {.Location = New Point(425, 108), .Size = New Size(105, 27), .DropDownStyle = ComboBoxStyle.DropDownList}
                footerAlignment.Items.AddRange(New Object() {BilingualUi.L("Trái", "左"), BilingualUi.L("Giữa", "居中"), BilingualUi.L("Phải", "右")})
                footerAlignment.SelectedIndex = If(String.Equals(_footerAlignment, "Left", StringComparison.OrdinalIgnoreCase), 0, If(String.Equals(_footerAlignment, "Right", StringComparison.OrdinalIgnoreCase), 2, 1))
                Dim footerBottom As New NumericUpDown With {.Location = New Point(545, 108), .Size = New Size(82, 27), .Minimum = 0D, .Maximum = 50D, .DecimalPlaces = 1, .Value = CDec(_footerBottomMm)}
                Dim fontSize As New NumericUpDown With {.Location = New Point(20, 178), .Size = New Size(82, 27), .Minimum = 6D, .Maximum = 36D, .DecimalPlaces = 1, .Value = CDec(_headerFooterFontSize)}
                Dim pageCheck As New CheckBox With {.Text = "Thêm số trang vào Footer", .Location = New Point(125, 180), .AutoSize = True, .Checked = _footerPageNumber}
                Dim pageFormatBox As New TextBox With {.Location = New Point(300, 176), .Size = New Size(210, 27), .Text = _pageNumberFormat}
                Dim pageHint As New Label With {.Text = "Dùng {page} = trang hiện tại, {pages} = tổng số trang", .Location = New Point(300, 207), .AutoSize = True, .ForeColor = TextSecondary}
                ' Sets the initial enabled state to match the stored flag. The CheckedChanged
                ' handler below only keeps it in sync after the user toggles the box.
                pageFormatBox.Enabled = pageCheck.Checked
                AddHandler pageCheck.CheckedChanged, Sub()
                                                         pageFormatBox.Enabled = pageCheck.Checked
                                                     End Sub
                Dim note As New Label With {.Text = BilingualUi.L("Header và Footer luôn áp dụng cho TẤT CẢ các trang. Sau khi thêm, nhấp đúp trực tiếp vào Header/Footer trên trang để sửa.", "页眉和页脚始终应用于所有页面。添加后，可在页面上双击页眉/页脚直接编辑。"), .Location = New Point(20, 245), .Size = New Size(607, 42), .ForeColor = Color.FromArgb(70, 78, 90)}
                Dim preview As New Label With {.Location = New Point(20, 295), .Size = New Size(607, 34), .BorderStyle = BorderStyle.FixedSingle, .TextAlign = ContentAlignment.MiddleCenter, .BackColor = Color.White}
                ' Rebuilds the one-line preview from the current control values, using the page
                ' the viewer is showing. Example: footer "Draft", page numbers on, blank format,
                ' CurrentPageIndex 2 of 10 pages gives "Draft    Page 3 / 10", shown after the
                ' header text and "  |  ".
                Dim updatePreview As EventHandler = Sub(sender As Object, e As EventArgs)
                                                        Dim footerPreview As String = footerText.Text.Trim()
                                                        If pageCheck.Checked Then
                                                            ' A blank format falls back to the same default that
                                                            ' is saved on OK, so the preview matches what
                                                            ' RebuildHeaderFooterObjects will produce.
                                                            Dim pageFormat As String = If(String.IsNullOrWhiteSpace(pageFormatBox.Text), "Page {page} / {pages}", pageFormatBox.Text)
                                                            ' The four spaces separate the footer text from the
                                                            ' page number only when both are present. A footer
                                                            ' with no text gets the page number alone.
                                                            If footerPreview.Length > 0 Then footerPreview &= "    "
                                                            footerPreview &= pageFormat.Replace("{page}", (CurrentPageIndex + 1).ToString()).Replace("{pages}", PageCount.ToString())
                                                        End If
                                                        preview.Text = headerText.Text.Trim() & "  |  " & footerPreview
                                                    End Sub
                AddHandler headerText.TextChanged, updatePreview
                AddHandler footerText.TextChanged, updatePreview
                AddHandler pageFormatBox.TextChanged, updatePreview
                ' pageCheck now has two CheckedChanged handlers. One toggles the format box and
                ' this one refreshes the preview, so the preview follows the checkbox too.
                AddHandler pageCheck.CheckedChanged, updatePreview
                ' Called once by hand so the preview is filled before any control raises a change
                ' event.
                updatePreview(Nothing, EventArgs.Empty)
                Dim okButton As New Button With {.Text = "Áp dụng", .DialogResult = DialogResult.OK, .Location = New Point(447, 350), .Size = New Size(84, 32)}
                Dim cancelButton As New Button With {.Text = "Hủy", .DialogResult = DialogResult.Cancel, .Location = New Point(543, 350), .Size = New Size(84, 32)}
                dlg.Controls.AddRange(New Control() {
                    New Label With {.Text = BilingualUi.L("Đầu trang", "页眉"), .Location = New Point(20, 18), .AutoSize = True}, headerText,
                    New Label With {.Text = "Căn", .Location = New Point(425, 18), .AutoSize = True}, headerAlignment,
                    New Label With {.Text = "Mép trên (mm)", .Location = New Point(545, 18), .AutoSize = True}, headerTop,
                    New Label With {.Text = BilingualUi.L("Chân trang", "页脚"), .Location = New Point(20, 83), .AutoSize = True}, footerText,
                    New Label With {.Text = "Căn", .Location = New Point(425, 83), .AutoSize = True}, footerAlignment,
                    New Label With {.Text = "Mép dưới (mm)", .Location = New Point(545, 83), .AutoSize = True}, footerBottom,
                    New Label With {.Text = "Cỡ chữ", .Location = New Point(20, 153), .AutoSize = True}, fontSize, pageCheck, pageFormatBox, pageHint, note, preview, okButton, cancelButton
                })
                dlg.AcceptButton = okButton
                dlg.CancelButton = cancelButton
                BilingualUi.Apply(dlg)

                ' OK and Cancel close the dialog through their DialogResult properties. Every
                ' outcome other than OK, including closing the window, discards the edits.
                If dlg.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
                ' The undo point is taken before any field changes, so the snapshot holds the
                ' previous header/footer settings and objects.
                CaptureUndoPoint("Header / Footer", False)

                ' The header and footer texts are stored untrimmed. RebuildHeaderFooterObjects
                ' trims the footer itself and skips a header that is only whitespace.
                _headerText = headerText.Text
                _footerText = footerText.Text
                ' Maps the combo index back to the strings that the opening code and the
                ' PdfTextObject Alignment expect. Index 1, or no selection, becomes "Center".
                _headerAlignment = If(headerAlignment.SelectedIndex = 0, "Left", If(headerAlignment.SelectedIndex = 2, "Right", "Center"))
                _footerAlignment = If(footerAlignment.SelectedIndex = 0, "Left", If(footerAlignment.SelectedIndex = 2, "Right", "Center"))
                _headerTopMm = Convert.ToDouble(headerTop.Value)
                _footerBottomMm = Convert.ToDouble(footerBottom.Value)
                _headerFooterFontSize = Convert.ToDouble(fontSize.Value)
                _footerPageNumber = pageCheck.Checked
                ' A blank format is saved as the default. This keeps the {page}/{pages}
                ' replacement in RebuildHeaderFooterObjects from ever producing an empty page
                ' label.
                _pageNumberFormat = If(String.IsNullOrWhiteSpace(pageFormatBox.Text), "Page {page} / {pages}", pageFormatBox.Text)

                ' Only the in-memory overlay objects are rebuilt here. The overlays are redrawn
                ' afterwards and the session is flagged as unsaved.
                RebuildHeaderFooterObjects()
                DocumentSession.IsDirty = True
                RefreshEditableTextOverlays()
            End Using
        End Sub

        ''' <summary>
        ''' Replaces all Header and Footer text objects with fresh ones built from the current
        ''' fields, one of each per page where the text is non-empty. Any change made to an
        ''' individual Header or Footer object is overwritten by the field values.
        ''' </summary>
        Private Sub RebuildHeaderFooterObjects()
            ' Iterates backwards so that RemoveAt does not shift the indices still to be visited.
            ' The role match ignores case, so "header" objects are removed as well.
            For i As Integer = _editableTextObjects.Count - 1 To 0 Step -1
                Dim role As String = _editableTextObjects(i).Role
                If String.Equals(role, "Header", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(role, "Footer", StringComparison.OrdinalIgnoreCase) Then
                    _editableTextObjects.RemoveAt(i)
                End If
            Next

            ' Converts the margin in millimetres to a fraction of page height, using 297 mm (A4
            ' height) as the reference, then clamps it to 0.005–0.15. Example: 10 mm gives 0.0337,
            ' 0 mm gives 0.005, and 50 mm gives 0.168, which is clamped to 0.15.
            Dim headerRatio As Double = Math.Max(0.005, Math.Min(0.15, _headerTopMm / 297.0))
            Dim footerRatio As Double = Math.Max(0.005, Math.Min(0.15, _footerBottomMm / 297.0))
            ' Every page receives its own objects. Page numbers differ per page, and each object
            ' carries a single PageIndex.
            For pageIndex As Integer = 0 To PageCount - 1
                ' Whitespace-only header text produces no header object on any page.
                If Not String.IsNullOrWhiteSpace(_headerText) Then
                    _editableTextObjects.Add(New PdfTextObject With {
                        .PageIndex = pageIndex,
                        .Text = _headerText,
                        .Role = "Header",
                        .XRatio = 0.04,
                        .YRatio = headerRatio,
                        .WidthRatio = 0.92,
                        .HeightRatio = 0.045,
                        .Alignment = _headerAlignment,
                        .FontName = "Arial",
                        .FontSize = _headerFooterFontSize,
                        .ForeColor = Color.Black
                    })
                End If

                ' The footer text is rebuilt for each page because the page number is appended per
                ' page.
                Dim footer As String = _footerText.Trim()
                If _footerPageNumber Then
                    ' {page} is 1-based and {pages} is the total count. For example, the default
                    ' format on index 0 of 12 pages gives "Page 1 / 12".
                    Dim pageText As String = _pageNumberFormat.Replace("{page}", (pageIndex + 1).ToString()).Replace("{pages}", PageCount.ToString())
                    If footer.Length > 0 Then footer &= "    "
                    footer &= pageText
                End If
                ' A footer is added only when it has text or a page number, so turning page
                ' numbers off with an empty footer removes all footers.
                If Not String.IsNullOrWhiteSpace(footer) Then
                    _editableTextObjects.Add(New PdfTextObject With {
                        .PageIndex = pageIndex,
                        .Text = footer,
                        .Role = "Footer",
                        .XRatio = 0.04,
                        .YRatio = Math.Max(0.82, 0.955 - footerRatio),
                        .WidthRatio = 0.92,
                        .HeightRatio = 0.04,
                        .Alignment = _footerAlignment,
                        .FontName = "Arial",
                        .FontSize = _headerFooterFontSize,
                        .ForeColor = Color.Black
                    })
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds, updates or deletes the in-memory Watermark text objects. It also offers a scan for
        ''' watermarks already stored in the PDF file. Apply and Delete close the dialog themselves,
        ''' and Close simply dismisses it.
        ''' </summary>
        Public Sub WatermarkDialog()
            If PageCount <= 0 Then
                Return
            End If

            Using dlg As New Form With {
                .Text = "Quản lý Watermark",
                .StartPosition = FormStartPosition.CenterParent,
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .ClientSize = New Size(520, 380),
                .Font = New Font("Segoe UI", 9.0F)
            }
                ' The dialog shows the first Watermark object. When one exists, Apply changes
                ' every Watermark object and Delete removes them all. The all-pages checkbox is
                ' used only when adding.
                Dim watermarks = _editableTextObjects.Where(Function(existingItem) String.Equals(existingItem.Role, "Watermark", StringComparison.OrdinalIgnoreCase)).ToList()
                ' Only the first watermark seeds the controls and serves as the later selection.
                ' The full list is what Apply and Delete act on.
                Dim existing = watermarks.FirstOrDefault()
                Dim watermarkText As New TextBox With {.Location = New Point(18, 42), .Size = New Size(484, 27), .Text = If(existing Is Nothing, "CALRILIO PDF Studio", existing.Text)}
                ' The stored size is clamped to the control's 18–150 range, because assigning an
                ' out-of-range Value would throw.
                Dim fontSize As New NumericUpDown With {.Location = New Point(18, 106), .Size = New Size(90, 27), .Minimum = 18D, .Maximum = 150D, .Value = CDec(If(existing Is Nothing, 48.0, Math.Max(18.0, Math.Min(150.0, existing.FontSize))))}
                ' Opacity is recovered from the colour's alpha channel as a percentage. Example:
                ' alpha 64 gives 64 / 255 × 100 ≈ 25.1, inside the 5–100 range.
                Dim opacity As New NumericUpDown With {.Location = New Point(132, 106), .Size = New Size(90, 27), .Minimum = 5D, .Maximum = 100D, .Value = CDec(If(existing Is Nothing, 25.0, Math.Max(5.0, Math.Min(100.0, existing.ForeColor.A / 255.0 * 100.0))))}
                ' The rotation is not clamped, so an existing watermark's Rotation must already
                ' lie within −180 to 180 for this assignment to succeed.
                Dim rotation As New NumericUpDown With {.Location = New Point(246, 106), .Size = New Size(90, 27), .Minimum = -180D, .Maximum = 180D, .Value = CDec(If(existing Is Nothing, -45.0, existing.Rotation))}
                Dim allPages As New CheckBox With {.Text = "Áp dụng cho tất cả các trang", .Location = New Point(18, 157), .AutoSize = True, .Checked = True}
                Dim note As New Label With {.Text = BilingualUi.L("Watermark tạo bằng CALRILIO PDF Studio có thể sửa hoặc xóa trước khi lưu PDF.", "CALRILIO PDF Studio 创建的水印可在保存前编辑或删除。"), .Location = New Point(18, 194), .Size = New Size(484, 38), .ForeColor = Color.DimGray}
                Dim scanButton As New Button With {.Text = "Quét / xóa Watermark có sẵn trong PDF...", .Location = New Point(18, 248), .Size = New Size(250, 34)}
                Dim applyButton As New Button With {.Text = If(existing Is Nothing, "Thêm", "Cập nhật"), .Location = New Point(210, 320), .Size = New Size(90, 34)}
                ' Delete is enabled only when at least one Watermark object existed when the
                ' dialog opened.
                Dim deleteButton As New Button With {.Text = "Xóa", .Location = New Point(306, 320), .Size = New Size(90, 34), .ForeColor = Color.Firebrick, .Enabled = existing IsNot Nothing}
                Dim closeButton As New Button With {.Text = "Đóng", .DialogResult = DialogResult.Cancel, .Location = New Point(412, 320), .Size = New Size(90, 34)}
                dlg.Controls.AddRange(New Control() {
                    New Label With {.Text = "Nội dung Watermark", .Location = New Point(18, 18), .AutoSize = True}, watermarkText,
                    New Label With {.Text = "Cỡ chữ", .Location = New Point(18, 82), .AutoSize = True}, fontSize,
                    New Label With {.Text = "Độ mờ %", .Location = New Point(132, 82), .AutoSize = True}, opacity,
                    New Label With {.Text = "Góc xoay", .Location = New Point(246, 82), .AutoSize = True}, rotation,
                    allPages, note, scanButton, applyButton, deleteButton, closeButton
                })
                dlg.CancelButton = closeButton
                BilingualUi.Apply(dlg)

                ' The scan dialog is owned by this dialog so that it stays modal on top of it.
                AddHandler scanButton.Click, Sub()
                                                 ShowExternalWatermarkRemovalDialog(dlg)
                                             End Sub
                AddHandler applyButton.Click, Sub()
                                                  ' The percentage becomes an alpha over a fixed light
                                                  ' grey. Example: 25 % gives 0.25 × 255 = 63.75,
                                                  ' which CInt rounds to 64.
                                                  Dim watermarkColor = Color.FromArgb(CInt(opacity.Value / 100.0 * 255), Color.FromArgb(190, 190, 190))
                                                  Dim targetText As String = watermarkText.Text
                                                  Dim targetFontSize As Single = CSng(fontSize.Value)
                                                  Dim targetRotation As Single = CSng(rotation.Value)
                                                  ' Pages are chosen here but used only on the add
                                                  ' path. Updates go to every existing watermark,
                                                  ' whatever the checkbox says.
                                                  Dim pages As List(Of Integer) = If(allPages.Checked, Enumerable.Range(0, PageCount).ToList(), New List(Of Integer) From {CurrentPageIndex})
                                                  ' The undo point is captured before either branch,
                                                  ' so a single undo reverts a whole add or a whole
                                                  ' update.
                                                  CaptureUndoPoint("Watermark", False)
                                                  If existing Is Nothing Then
                                                      ' Each new watermark occupies a centred box at the
                                                      ' same ratios on every chosen page, with centred
                                                      ' text.
                                                      For Each pageIndex In pages
                                                          _editableTextObjects.Add(New PdfTextObject With {
                                                              .PageIndex = pageIndex,
                                                              .Text = targetText,
                                                              .Role = "Watermark",
                                                              .XRatio = 0.13,
                                                              .YRatio = 0.28,
                                                              .WidthRatio = 0.74,
                                                              .HeightRatio = 0.18,
                                                              .FontName = "Arial",
                                                              .FontSize = targetFontSize,
                                                              .Rotation = targetRotation,
                                                              .ForeColor = watermarkColor,
                                                              .Alignment = "Center"
                                                          })
                                                      Next
                                                  Else
                                                      For Each watermarkItem In watermarks
                                                          watermarkItem.Text = targetText
                                                          watermarkItem.FontSize = targetFontSize
                                                          watermarkItem.Rotation = targetRotation
                                                          watermarkItem.ForeColor = watermarkColor
                                                          ' Passes the object's own coordinates, so the
                                                          ' position stays the same while the move routine
                                                          ' runs on the updated object.
                                                          MoveTextObject(watermarkItem, watermarkItem.XRatio, watermarkItem.YRatio)
                                                      Next
                                                      ' After an update the first watermark becomes the
                                                      ' selected text object. Nothing is selected after an
                                                      ' add.
                                                      SelectedTextObject = existing
                                                  End If
                                                  DocumentSession.IsDirty = True
                                                  RefreshEditableTextOverlays()
                                                  ' The Apply button has no DialogResult of its own,
                                                  ' so the result is set and the form is closed
                                                  ' explicitly.
                                                  dlg.DialogResult = DialogResult.OK
                                                  dlg.Close()
                                              End Sub
                AddHandler deleteButton.Click, Sub()
                                                   If existing Is Nothing Then
                                                       Return
                                                   End If
                                                   CaptureUndoPoint("Watermark", False)
                                                   ' Removes every object in the list captured when the
                                                   ' dialog opened. Watermarks added some other way
                                                   ' while it is open would stay.
                                                   _editableTextObjects.RemoveAll(AddressOf watermarks.Contains)
                                                   DocumentSession.IsDirty = True
                                                   RefreshEditableTextOverlays()
                                                   dlg.DialogResult = DialogResult.OK
                                                   dlg.Close()
                                               End Sub
                dlg.ShowDialog(Me)
            End Using
        End Sub

        ''' <summary>
        ''' Scans the working file for watermarks stored in the PDF itself and lets the user pick
        ''' which to delete. It then rewrites the file and reloads the view. This path edits the
        ''' file, unlike the overlay watermarks.
        ''' </summary>
        Private Sub ShowExternalWatermarkRemovalDialog(owner As IWin32Window)
            Dim scan As WatermarkScanResult
            ' The scan runs before any UI is built. If it fails, only an error message is shown
            ' and no dialog opens.
            Try
                scan = PdfWatermarkRemovalService.Scan(DocumentSession.WorkingPath)
            Catch ex As Exception
                ShowCenteredInfo("Quét Watermark", BilingualUi.L("Không thể phân tích Watermark có sẵn:", "无法分析现有水印：") & Environment.NewLine & ex.Message)
                Return
            End Try

            Using dlg As New Form With {
                .Text = "Phát hiện / xóa Watermark có sẵn trong PDF",
                .StartPosition = FormStartPosition.CenterParent,
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .ClientSize = New Size(680, 455),
                .Font = New Font("Segoe UI", 9.0F)
            }
                Dim note As New Label With {
                    .Text = BilingualUi.L("CALRILIO PDF Studio sẽ ưu tiên Watermark chuẩn PDF và các XObject lặp lại trên nhiều trang.", "CALRILIO PDF Studio 会优先识别标准 PDF 水印以及多页重复的 XObject。") & Environment.NewLine &
                            BilingualUi.L("Hãy chỉ chọn đối tượng bạn chắc chắn là Watermark để tránh xóa logo/nội dung lặp lại.", "请仅选择确认是水印的对象，以免误删重复的徽标或内容。"),
                    .Location = New Point(18, 18),
                    .Size = New Size(644, 48),
                    .ForeColor = Color.DimGray
                }
                ' Standard watermark annotations are preselected when any exist. With a count of
                ' zero the box is unchecked and disabled, so it can never request annotation
                ' removal.
                Dim standardCheck As New CheckBox With {
                    .Text = BilingualUi.L("Xóa Watermark chuẩn PDF (annotation): ", "删除标准 PDF 水印（注释）： ") & scan.StandardWatermarkAnnotations.ToString(),
                    .Location = New Point(18, 78),
                    .AutoSize = True,
                    .Checked = scan.StandardWatermarkAnnotations > 0,
                    .Enabled = scan.StandardWatermarkAnnotations > 0
                }
                Dim listLabel As New Label With {.Text = BilingualUi.L("Đối tượng XObject lặp lại (có thể là Watermark):", "重复 XObject（可能是水印）："), .Location = New Point(18, 116), .AutoSize = True}
                Dim objectList As New CheckedListBox With {.Location = New Point(18, 142), .Size = New Size(644, 205), .CheckOnClick = True, .FormattingEnabled = True}
                ' The candidate objects themselves are stored as items, so the delete handler can
                ' read their ResourceName. The Format handler supplies the text shown for each.
                For Each candidate In scan.Candidates
                    objectList.Items.Add(candidate, False)
                Next
                AddHandler objectList.Format, Sub(sender As Object, e As ListControlConvertEventArgs)
                                                  Dim item = TryCast(e.ListItem, WatermarkCandidate)
                                                  If item IsNot Nothing Then e.Value = item.DisplayText
                                              End Sub
                ' With no candidates, a plain string is added as a message and the list is
                ' disabled. The delete handler ignores non-candidate items anyway.
                If scan.Candidates.Count = 0 Then
                    objectList.Items.Add(BilingualUi.L("Không phát hiện XObject nào lặp lại trên ít nhất 50% số trang.", "未检测到在至少 50% 页面中重复出现的 XObject。"), False)
                    objectList.Enabled = False
                End If
                Dim warning As New Label With {.Text = BilingualUi.L("Không hỗ trợ xóa tự động khi Watermark đã bị flatten thành ảnh/nội dung nền của trang.", "水印已扁平化为图片或页面背景时不支持自动删除。"), .Location = New Point(18, 356), .Size = New Size(500, 38), .ForeColor = Color.Firebrick}
                Dim deleteButton As New Button With {.Text = "Xóa đã chọn", .Location = New Point(472, 401), .Size = New Size(92, 34)}
                Dim closeButton As New Button With {.Text = "Đóng", .DialogResult = DialogResult.Cancel, .Location = New Point(570, 401), .Size = New Size(92, 34)}
                dlg.Controls.AddRange(New Control() {note, standardCheck, listLabel, objectList, warning, deleteButton, closeButton})
                dlg.CancelButton = closeButton
                BilingualUi.Apply(dlg)

                AddHandler deleteButton.Click, Sub()
                                                   Dim selected As New List(Of WatermarkCandidate)
                                                   For Each item In objectList.CheckedItems
                                                       Dim candidate = TryCast(item, WatermarkCandidate)
                                                       If candidate IsNot Nothing Then selected.Add(candidate)
                                                   Next
                                                   ' Deletion needs at least one target, either the
                                                   ' annotation option or a checked candidate.
                                                   If Not standardCheck.Checked AndAlso selected.Count = 0 Then
                                                       MessageBox.Show(dlg, BilingualUi.L("Chưa chọn object để xóa.", "未选择可删除的对象。"), "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                       Return
                                                   End If
                                                   Dim result = MessageBox.Show(dlg, "Bạn có chắc muốn xóa Watermark đã chọn khỏi PDF?", "Xác nhận xóa Watermark", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                                                   If result <> DialogResult.Yes Then Return
                                                   Try
                                                       ' The undo point is taken before the file is
                                                       ' released and rewritten. The True argument differs
                                                       ' from the overlay-only edits above, which pass
                                                       ' False.
                                                       CaptureUndoPoint("Watermark", True)
                                                       ' The open document is released first so that the
                                                       ' service can rewrite the working file.
                                                       ReleasePdfDocumentForWrite()
                                                       Dim removalResult = PdfWatermarkRemovalService.Remove(DocumentSession.WorkingPath, selected.Select(Function(candidate) candidate.ResourceName), standardCheck.Checked)
                                                       DocumentSession.IsDirty = True
                                                       RefreshEditableTextOverlays()
                                                       dlg.DialogResult = DialogResult.OK
                                                       dlg.Close()
                                                       ' Reports annotations and draw operations together
                                                       ' as one removed-object count, next to the number of
                                                       ' changed pages.
                                                       ShowCenteredInfo("Watermark", BilingualUi.L("Đã xóa ", "已删除 ") & (removalResult.RemovedAnnotations + removalResult.RemovedDrawOperations).ToString() & BilingualUi.L(" object khỏi ", " 个对象，影响 ") & removalResult.ChangedPages.ToString() & BilingualUi.L(" trang.", " 页。"))
                                                   Catch ex As Exception
                                                       ShowCenteredInfo("Không thể xóa Watermark", ex.Message)
                                                   Finally
                                                       ' Runs on success and on failure, so the view always
                                                       ' reopens the working file after it was released.
                                                       ReloadDocument()
                                                   End Try
                                               End Sub
                BilingualUi.Apply(dlg)
                dlg.ShowDialog(owner)
            End Using
        End Sub

#End Region

#Region "Other top-menu tools"

        ''' <summary>
        ''' Collects Bates number settings and stamps them into the working file on the pages from
        ''' GetTargetPageIndices. ApplyPageLayoutWrite receives an error caption and the write
        ''' action.
        ''' </summary>
        Public Sub BatesNumberDialog()
            If PageCount <= 0 Then Return
            Using dlg As New Form With {
                .Text = "Bates Number",
                .StartPosition = FormStartPosition.CenterParent,
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .ClientSize = New Size(470, 235),
                .Font = New Font("Segoe UI", 9.0F)
            }
                Dim prefix As New TextBox With {.Location = New Point(18, 42), .Size = New Size(160, 27), .Text = "CALRILIO-"}
                ' The maximum of 999,999,999 fits in an Int32, so the CInt conversion in the write
                ' action cannot overflow.
                Dim start As New NumericUpDown With {.Location = New Point(198, 42), .Size = New Size(105, 27), .Minimum = 0D, .Maximum = 999999999D, .Value = 1D}
                Dim digits As New NumericUpDown With {.Location = New Point(18, 105), .Size = New Size(80, 27), .Minimum = 1D, .Maximum = 12D, .Value = 6D}
                Dim fontSize As New NumericUpDown With {.Location = New Point(125, 105), .Size = New Size(80, 27), .Minimum = 6D, .Maximum = 36D, .Value = 9D}
                Dim okButton As New Button With {.Text = "Áp dụng", .DialogResult = DialogResult.OK, .Location = New Point(272, 178), .Size = New Size(84, 32)}
                Dim cancelButton As New Button With {.Text = "Hủy", .DialogResult = DialogResult.Cancel, .Location = New Point(368, 178), .Size = New Size(84, 32)}
                dlg.Controls.AddRange(New Control() {
                    New Label With {.Text = "Tiền tố", .Location = New Point(18, 18), .AutoSize = True}, prefix,
                    New Label With {.Text = "Số bắt đầu", .Location = New Point(198, 18), .AutoSize = True}, start,
                    New Label With {.Text = "Số chữ số", .Location = New Point(18, 81), .AutoSize = True}, digits,
                    New Label With {.Text = "Cỡ chữ", .Location = New Point(125, 81), .AutoSize = True}, fontSize,
                    okButton, cancelButton})
                dlg.AcceptButton = okButton
                dlg.CancelButton = cancelButton
                BilingualUi.Apply(dlg)
                ' The write action reads the dialog's controls, and it is passed while the dialog
                ' is still inside its Using block.
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                ApplyPageLayoutWrite("Không thể thêm Bates Number",
                    Sub()
                        PdfPageLayoutService.AddBatesNumbers(DocumentSession.WorkingPath, GetTargetPageIndices(), prefix.Text, CInt(start.Value), CInt(digits.Value), CDbl(fontSize.Value))
                    End Sub)
            End Using
        End Sub

        ''' <summary>
        ''' Asks for a bookmark title, offering "Trang N" with the 1-based current page as the
        ''' default. It then writes a bookmark to that page of the working file.
        ''' </summary>
        Public Sub BookmarkDialog()
            If PageCount <= 0 Then Return
            Dim title As String = InputBox(BilingualUi.L("Tên Bookmark:", "书签名称："), BilingualUi.L("Bookmark", "书签"), BilingualUi.L("Trang ", "页面 ") & (CurrentPageIndex + 1).ToString())
            ' InputBox returns an empty string on Cancel, so cancelling and entering a blank title
            ' both stop here.
            If String.IsNullOrWhiteSpace(title) Then Return
            ' Bookmarks and web links go on the current page only. Bates numbers and rotation
            ' normalisation use GetTargetPageIndices instead.
            ' The page is read before the write releases the document, after which it reads as 0.
            Dim pageIndex As Integer = CurrentPageIndex
            ApplyPageLayoutWrite("Không thể thêm Bookmark", Sub() PdfPageLayoutService.AddBookmark(DocumentSession.WorkingPath, pageIndex, title))
        End Sub

        ''' <summary>
        ''' Collects a URL and display text and writes a web link onto the current page of the
        ''' working file. Both values are trimmed before they are passed on.
        ''' </summary>
        Public Sub WebLinkDialog()
            If PageCount <= 0 Then Return
            Using dlg As New Form With {
                .Text = "Web Link",
                .StartPosition = FormStartPosition.CenterParent,
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .ClientSize = New Size(470, 205),
                .Font = New Font("Segoe UI", 9.0F)
            }
                Dim url As New TextBox With {.Location = New Point(18, 42), .Size = New Size(434, 27), .Text = "https://"}
                Dim linkText As New TextBox With {.Location = New Point(18, 103), .Size = New Size(434, 27), .Text = "Mở liên kết"}
                Dim okButton As New Button With {.Text = "Áp dụng", .DialogResult = DialogResult.OK, .Location = New Point(272, 153), .Size = New Size(84, 32)}
                Dim cancelButton As New Button With {.Text = "Hủy", .DialogResult = DialogResult.Cancel, .Location = New Point(368, 153), .Size = New Size(84, 32)}
                dlg.Controls.AddRange(New Control() {New Label With {.Text = "URL", .Location = New Point(18, 18), .AutoSize = True}, url, New Label With {.Text = "Chữ hiển thị", .Location = New Point(18, 79), .AutoSize = True}, linkText, okButton, cancelButton})
                dlg.AcceptButton = okButton
                dlg.CancelButton = cancelButton
                BilingualUi.Apply(dlg)
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                ' The page is read before ApplyPageLayoutWrite, for the same reason given in
                ' BookmarkDialog.
                Dim pageIndex As Integer = CurrentPageIndex
                ApplyPageLayoutWrite("Không thể thêm Link",
                    Sub()
                        PdfPageLayoutService.AddWebLink(DocumentSession.WorkingPath, pageIndex, url.Text.Trim(), linkText.Text.Trim())
                    End Sub)
            End Using
        End Sub

        ''' <summary>
        ''' Runs straight away with no options dialog. It applies the service's rotation
        ''' normalisation to the pages from GetTargetPageIndices.
        ''' </summary>
        Public Sub AutoDeskewDialog()
            If PageCount <= 0 Then Return
            ApplyPageLayoutWrite("Không thể Auto De-skew",
                Sub()
                    PdfPageLayoutService.NormalizePageRotation(DocumentSession.WorkingPath, GetTargetPageIndices())
                End Sub)
        End Sub

#End Region
        ''' <summary>
        ''' Reads the document metadata, lets the user edit it, and writes it back into the working
        ''' file. It releases and reloads the document around the write.
        ''' </summary>
        Public Sub ShowDocumentInformationDialog()
            ' Needs an existing working file, not loaded pages. It is the only entry point here
            ' that does not check PageCount.
            If String.IsNullOrWhiteSpace(DocumentSession.WorkingPath) OrElse Not File.Exists(DocumentSession.WorkingPath) Then
                ShowCenteredInfo("Thông tin tài liệu", "Không tìm thấy file PDF đang mở.")
                Return
            End If

            Dim info As PdfDocumentInfoData = Nothing
            Try
                info = PdfDocumentInfoService.ReadInfo(DocumentSession.WorkingPath)
                ' The metadata is read from the working file, but the path shown to the user is
                ' replaced with the session's original path.
                info.FullPath = DocumentSession.OriginalPath
            Catch ex As Exception
                ShowCenteredInfo("Không thể đọc thông tin tài liệu", ex.Message)
                Return
            End Try

            Using dlg As New Forms.DocumentInfoDialog(info)
                Dim owner = FindForm()
                ' The dialog is shown with the containing form as owner when there is one, and
                ' without an owner otherwise. Any result other than OK leaves the file unchanged.
                If (If(owner Is Nothing, dlg.ShowDialog(), dlg.ShowDialog(owner))) <> DialogResult.OK Then
                    Return
                End If

                ' The current page is read before the document is released. It is written into the
                ' session after the update, so the reload has it available.
                Dim preservedPageIndex = CurrentPageIndex
                Try
                    CaptureUndoPoint("Sửa thông tin tài liệu", True)
                    ReleasePdfDocumentForWrite()
                    PdfDocumentInfoService.UpdateInfo(DocumentSession.WorkingPath, dlg.GetInfo())
                    DocumentSession.IsDirty = True
                    DocumentSession.CurrentPageIndex = preservedPageIndex
                Catch ex As Exception
                    ShowCenteredInfo("Không thể cập nhật thông tin tài liệu", ex.Message)
                Finally
                    ' The reload runs whether the update succeeded or failed, because the document
                    ' was released for writing in both cases.
                    ReloadDocument()
                End Try
            End Using
        End Sub
    End Class
End Namespace
