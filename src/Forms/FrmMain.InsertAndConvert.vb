' Builds the command panels for the insert, convert and information ribbon tabs and runs the
' actions behind their buttons. Insert actions set a status hint and pass a mode switch for the
' active document view to RunView; stamp and shape choices come from a context menu placed under
' the focused ribbon button, or at the mouse when no button is found. Conversions check for an
' active view, ask for a target file, export the view to a uniquely named temporary PDF, hand that
' path to a PdfConvertService method with a progress callback that updates the status label, open
' the result, and delete the snapshot in a Finally block. After the license dialog closes, the
' window caption is rebuilt from LicenseService status.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports DraviTec.Controls
Imports DraviTec.Models
Imports DraviTec.Services

Namespace Forms
Partial Public NotInheritable Class FrmMain
    Inherits Form
    'Main form: shell orchestration, ribbon context, document coordination.

    Private Sub PopulateInsertRibbon()
        ' Without the command panel there is nothing to fill, and every later step would fail on
        ' the null reference.
        If _ribbonCommands Is Nothing Then
            Return
        End If

        ' SuspendLayout here and ResumeLayout(True) at the end stop the panel from laying out once
        ' per removed or added control; any early return added between them needs its own
        ' ResumeLayout.
        _ribbonCommands.SuspendLayout()
        ' Clearing first lets each Populate method replace the previous tab's groups completely
        ' instead of appending to them.
        _ribbonCommands.Controls.Clear()

        _ribbonCommands.Controls.Add(CreateCommandGroup("INSERT",
            CreateCommandButton("T", "Văn bản", Sub()
                                                    _statusLabel.Text = BilingualUi.L("CHÈN VĂN BẢN: click vào vị trí trên trang PDF.", "插入文本：单击 PDF 页面上的位置。")
                                                    RunView(Sub(v) v.BeginAddTextMode())
                                                End Sub, True, False),
            CreateCommandButton("▧", "Hình ảnh", AddressOf ShowInsertImageDialog, True, False),
            CreateCommandButton("STAMP", "Stamp", AddressOf ShowInsertStampMenu, False, False),
            CreateCommandButton("◇", "Shapes", AddressOf ShowInsertShapesMenu, False, False),
            CreateCommandButton("✎", "Drawing", AddressOf BeginDrawingInsert, False, False)
        ))

        ' Apply runs after every button exists so it reaches all of them; controls added after
        ' this call would not be covered.
        BilingualUi.Apply(_ribbonCommands)

        _ribbonCommands.ResumeLayout(True)
    End Sub

    Private Sub ShowInsertStampMenu()
        ' The handler is bound through AddressOf and gets no sender, so the clicked button is
        ' found by focus; if the focused control is not a Button, TryCast gives Nothing and the
        ' menu opens at the mouse instead.
        Dim ribbonButton = TryCast(FindFocusedRibbonButton(), Button)
        Dim menu As New ContextMenuStrip()
        menu.Font = New Font("Segoe UI", 9.0F)
        ' The lambda captures a literal, so whatever Apply later does to the item's caption, the
        ' text handed to the view is exactly this string.
        menu.Items.Add("ĐÃ DUYỆT", Nothing, Sub(sender, e) BeginStampAsText("ĐÃ DUYỆT"))
        menu.Items.Add("TỪ CHỐI", Nothing, Sub(sender, e) BeginStampAsText("TỪ CHỐI"))
        menu.Items.Add("BẢN NHÁP", Nothing, Sub(sender, e) BeginStampAsText("BẢN NHÁP"))
        menu.Items.Add("MẬT", Nothing, Sub(sender, e) BeginStampAsText("MẬT"))
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add("APPROVED", Nothing, Sub(sender, e) BeginStampAsText("APPROVED"))
        menu.Items.Add("REJECTED", Nothing, Sub(sender, e) BeginStampAsText("REJECTED"))
        menu.Items.Add(New ToolStripSeparator())
        ' The last entry does not start a text stamp; it opens the same image dialog as the image
        ' button.
        menu.Items.Add("Stamp từ hình ảnh...", Nothing, Sub(sender, e) ShowInsertImageDialog())
        BilingualUi.Apply(menu)

        If ribbonButton IsNot Nothing Then
            ' The point is in the button's client coordinates, so the menu's top-left corner sits
            ' on the button's bottom edge; for a 64-pixel-tall button it opens 64 pixels below the
            ' button's top.
            menu.Show(ribbonButton, New Point(0, ribbonButton.Height))
            Return
        End If

        ' Cursor.Position is in screen coordinates, which this Show overload expects.
        menu.Show(System.Windows.Forms.Cursor.Position)
    End Sub

    Private Sub BeginStampAsText(stampText As String)
        ' The stamp text is appended raw after the localized prefix, so the status shows the stamp
        ' exactly as it will be placed.
        _statusLabel.Text = BilingualUi.L("STAMP: click vị trí muốn đặt dấu '", "印章：单击要放置印章的位置 '") & stampText & "'."
        RunView(Sub(v) v.BeginStampMode(stampText))
    End Sub

    Private Sub ShowInsertShapesMenu()
        Dim ribbonButton = TryCast(FindFocusedRibbonButton(), Button)
        Dim menu As New ContextMenuStrip()
        menu.Font = New Font("Segoe UI", 9.0F)
        ' The first argument is a fixed English key for the view; the display name only feeds the
        ' status label.
        menu.Items.Add("▭  Hình chữ nhật", Nothing, Sub(sender, e) BeginShapeInsert("Rectangle", BilingualUi.T("Hình chữ nhật")))
        menu.Items.Add("○  Hình elip", Nothing, Sub(sender, e) BeginShapeInsert("Ellipse", BilingualUi.T("Hình elip")))
        menu.Items.Add("／  Đường thẳng", Nothing, Sub(sender, e) BeginShapeInsert("Line", BilingualUi.T("Đường thẳng")))
        menu.Items.Add("→  Mũi tên", Nothing, Sub(sender, e) BeginShapeInsert("Arrow", BilingualUi.T("Mũi tên")))
        BilingualUi.Apply(menu)

        If ribbonButton IsNot Nothing Then
            menu.Show(ribbonButton, New Point(0, ribbonButton.Height))
            Return
        End If

        menu.Show(System.Windows.Forms.Cursor.Position)
    End Sub

    Private Sub BeginShapeInsert(shapeType As String, displayName As String)
        _statusLabel.Text = BilingualUi.L("SHAPES: kéo chuột trên trang để vẽ ", "形状：在页面上拖动鼠标绘制 ") & displayName & "."
        RunView(Sub(v) v.BeginShapeMode(shapeType))
    End Sub

    Private Sub BeginDrawingInsert()
        _statusLabel.Text = BilingualUi.L("DRAWING: giữ chuột trái và kéo để vẽ tự do. Chọn menu khác để kết thúc.", "绘图：按住鼠标左键拖动自由绘制。选择其他菜单结束。")
        RunView(Sub(v) v.BeginDrawingMode())
    End Sub

    Private Sub ShowInsertToolNotice(toolName As String)
        ' ToUpperInvariant makes the upper-casing independent of the current culture.
        _statusLabel.Text = BilingualUi.L("CHÈN ", "插入 ") & toolName.ToUpperInvariant()
    End Sub

    ''' <summary>
    ''' Only descendants of each top-level group are tested, not the groups themselves; groups are
    ''' scanned in Controls order and the first hit wins.
    ''' </summary>
    Private Function FindFocusedRibbonButton() As Control
        If _ribbonCommands Is Nothing Then
            Return Nothing
        End If

        For Each child As Control In _ribbonCommands.Controls
            Dim focusedControl = FindFocusedControlRecursive(child)
            If focusedControl IsNot Nothing Then
                Return focusedControl
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first and pre-order: each child is checked before its own descendants, and the parent
    ''' itself is never returned.
    ''' </summary>
    Private Function FindFocusedControlRecursive(parent As Control) As Control
        If parent Is Nothing Then
            Return Nothing
        End If

        For Each child As Control In parent.Controls
            If child.Focused Then
                Return child
            End If

            Dim focusedControl = FindFocusedControlRecursive(child)
            If focusedControl IsNot Nothing Then
                Return focusedControl
            End If
        Next

        Return Nothing
    End Function

    Private Sub PopulateConvertRibbon()
        If _ribbonCommands Is Nothing Then
            Return
        End If

        _ribbonCommands.SuspendLayout()
        _ribbonCommands.Controls.Clear()

        ' Four image buttons; each icon is drawn from a letter and a colour, with a separate icon
        ' for the image target.
        _ribbonCommands.Controls.Add(CreateCommandGroup("CHUYỂN ĐỔI",
            CreateImageCommandButton(CreateConvertIcon("W", Color.FromArgb(43, 87, 154)), "Sang Word", AddressOf ConvertPdfToWord),
            CreateImageCommandButton(CreateConvertIcon("X", Color.FromArgb(33, 115, 70)), "Sang Excel", AddressOf ConvertPdfToExcel),
            CreateImageCommandButton(CreateConvertIcon("P", Color.FromArgb(210, 71, 38)), "Sang PowerPoint", AddressOf ConvertPdfToPowerPoint),
            CreateImageCommandButton(CreateImageConvertIcon(), "Sang hình ảnh", AddressOf ConvertPdfToImage)
        ))

        BilingualUi.Apply(_ribbonCommands)

        _ribbonCommands.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' When no document is open the user gets an information box and Nothing comes back; every
    ''' caller must stop on Nothing.
    ''' </summary>
    Private Function RequireConvertDocument() As PdfDocumentView
        Dim view = Me.ActiveDocumentView
        If view Is Nothing Then
            MessageBox.Show(Me, BilingualUi.L("Vui lòng mở một file PDF trước.", "请先打开一个 PDF 文件。"), "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Nothing
        End If

        Return view
    End Function

    Private Function CreateConvertSnapshot(view As PdfDocumentView) As String
        ' The "N" GUID format is 32 hex digits with no hyphens, giving a name like
        ' DraviTec_convert_<32 hex>.pdf in the temp folder so separate conversions do not share a
        ' file.
        Dim snapshotPath = Path.Combine(Path.GetTempPath(), "DraviTec_convert_" & Guid.NewGuid().ToString("N") & ".pdf")
        ' Converters read this exported file rather than OriginalPath.
        view.ExportSnapshot(snapshotPath)
        Return snapshotPath
    End Function

    Private Sub ConvertPdfToWord()
        Dim view = Me.RequireConvertDocument()
        If view Is Nothing Then
            Return
        End If

        ' The suggested name and folder follow the open document: for C:\Docs\report.pdf the
        ' dialog starts in C:\Docs with report.docx.
        Using dialog As New SaveFileDialog() With {
            .Filter = "Microsoft Word (*.docx)|*.docx",
            .Title = BilingualUi.L("Chuyển PDF sang Word", "PDF 转 Word"),
            .FileName = Path.GetFileNameWithoutExtension(view.DocumentSession.OriginalPath) & ".docx",
            .InitialDirectory = Path.GetDirectoryName(view.DocumentSession.OriginalPath),
            .OverwritePrompt = True
        }
            ' Cancelling leaves before any snapshot is written, so there is nothing to clean up.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' RunConvert runs inside the Using block and invokes the lambda synchronously, so
            ' dialog.FileName is read while the dialog is still alive.
            RunConvert(view, "Word", Sub(inputPath, progress) PdfConvertService.ConvertToWord(inputPath, dialog.FileName, progress), dialog.FileName)
        End Using
    End Sub

    Private Sub ConvertPdfToExcel()
        Dim view = Me.RequireConvertDocument()
        If view Is Nothing Then
            Return
        End If

        Using dialog As New SaveFileDialog() With {
            .Filter = "Microsoft Excel (*.xlsx)|*.xlsx",
            .Title = BilingualUi.L("Chuyển PDF sang Excel", "PDF 转 Excel"),
            .FileName = Path.GetFileNameWithoutExtension(view.DocumentSession.OriginalPath) & ".xlsx",
            .InitialDirectory = Path.GetDirectoryName(view.DocumentSession.OriginalPath),
            .OverwritePrompt = True
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' Same flow as the Word conversion, with the spreadsheet converter and .xlsx default.
            RunConvert(view, "Excel", Sub(inputPath, progress) PdfConvertService.ConvertToExcel(inputPath, dialog.FileName, progress), dialog.FileName)
        End Using
    End Sub

    Private Sub ConvertPdfToPowerPoint()
        Dim view = Me.RequireConvertDocument()
        If view Is Nothing Then
            Return
        End If

        Using dialog As New SaveFileDialog() With {
            .Filter = "Microsoft PowerPoint (*.pptx)|*.pptx",
            .Title = BilingualUi.L("Chuyển PDF sang PowerPoint", "PDF 转 PowerPoint"),
            .FileName = Path.GetFileNameWithoutExtension(view.DocumentSession.OriginalPath) & ".pptx",
            .InitialDirectory = Path.GetDirectoryName(view.DocumentSession.OriginalPath),
            .OverwritePrompt = True
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' Same flow as the Word conversion, with the presentation converter and .pptx default.
            RunConvert(view, "PowerPoint", Sub(inputPath, progress) PdfConvertService.ConvertToPowerPoint(inputPath, dialog.FileName, progress), dialog.FileName)
        End Using
    End Sub

    Private Sub ConvertPdfToImage()
        Dim view = Me.RequireConvertDocument()
        If view Is Nothing Then
            Return
        End If

        ' PNG is listed first, so the default filter and the default .png file name agree.
        Using dialog As New SaveFileDialog() With {
            .Filter = "PNG (*.png)|*.png|JPEG (*.jpg)|*.jpg",
            .Title = BilingualUi.L("Chuyển PDF sang hình ảnh", "PDF 转图片"),
            .FileName = Path.GetFileNameWithoutExtension(view.DocumentSession.OriginalPath) & ".png",
            .InitialDirectory = Path.GetDirectoryName(view.DocumentSession.OriginalPath),
            .OverwritePrompt = True
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' Starting empty makes the delete in Finally a no-op when failure happens before the
            ' snapshot exists.
            Dim snapshotPath = String.Empty
            Try
                Me.Cursor = Cursors.WaitCursor
                snapshotPath = Me.CreateConvertSnapshot(view)
                ' The result is a list of written file paths; its count feeds the status text and
                ' the completion message.
                Dim images = PdfConvertService.ConvertToImages(snapshotPath, dialog.FileName, 200.0F, AddressOf ReportConvertProgress)
                _statusLabel.Text = BilingualUi.L("Đã xuất ", "已导出 ") & images.Count.ToString() & BilingualUi.L(" ảnh.", " 张图片。")
                If images.Count > 0 Then
                    ' Only the first image is opened, not every exported page.
                    Me.OpenConvertedFile(images(0))
                End If
                ' The folder shown is the first image's, or the chosen file's folder when no image
                ' was written.
                MessageBox.Show(Me, BilingualUi.L("Chuyển đổi hoàn tất.", "转换完成。") & Environment.NewLine & BilingualUi.L("Đã xuất ", "已导出 ") & images.Count.ToString() & BilingualUi.L(" trang vào:", " 页到：") & Environment.NewLine & Path.GetDirectoryName(If(images.Count > 0, images(0), dialog.FileName)), BilingualUi.L("Chuyển đổi", "转换"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                Me.ShowError("Không thể chuyển PDF sang hình ảnh.", ex)
            Finally
                ' Finally resets the cursor and removes the snapshot on success and on error
                ' alike.
                Me.Cursor = Cursors.Default
                DeleteConvertSnapshot(snapshotPath)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The converter gets the snapshot path and a progress callback of (current, total, message);
    ''' the output path is known only to the caller, so it is passed separately for opening and for
    ''' the final message.
    ''' </summary>
    Private Sub RunConvert(view As PdfDocumentView, targetName As String, converter As Action(Of String, Action(Of Integer, Integer, String)), outputPath As String)
        Dim snapshotPath = String.Empty
        Try
            Me.Cursor = Cursors.WaitCursor
            _statusLabel.Text = BilingualUi.L("Đang chuẩn bị chuyển đổi sang ", "正在准备转换为 ") & targetName & "..."
            ' DoEvents lets the label repaint before the synchronous work blocks the UI thread; it
            ' also processes pending input, so other commands can run during this call.
            Application.DoEvents()
            snapshotPath = Me.CreateConvertSnapshot(view)
            converter.Invoke(snapshotPath, AddressOf ReportConvertProgress)
            _statusLabel.Text = BilingualUi.L("Đã chuyển PDF sang ", "PDF 已转换为 ") & targetName & "."
            ' The file is opened before the message box, so it appears while the box is still
            ' showing.
            OpenConvertedFile(outputPath)
            MessageBox.Show(Me, BilingualUi.L("Chuyển đổi hoàn tất và đã mở file mới:", "转换完成并已打开新文件：") & Environment.NewLine & outputPath, BilingualUi.L("Chuyển đổi", "转换"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ShowError(BilingualUi.L("Không thể chuyển PDF sang ", "无法将 PDF 转换为 ") & targetName & ".", ex)
        Finally
            Me.Cursor = Cursors.Default
            DeleteConvertSnapshot(snapshotPath)
        End Try
    End Sub

    Private Sub OpenConvertedFile(path As String)
        ' A missing output is skipped silently rather than reported, so the completion message
        ' still follows.
        If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then
            Return
        End If

        Try
            ' UseShellExecute True lets the shell open the file with its associated program;
            ' launch failures are ignored so a finished conversion is not reported as an error.
            Process.Start(New ProcessStartInfo() With {.FileName = path, .UseShellExecute = True})
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Current and total are not used; only the message reaches the label, and DoEvents repaints it
    ''' between steps of the synchronous conversion.
    ''' </summary>
    Private Sub ReportConvertProgress(current As Integer, total As Integer, message As String)
        _statusLabel.Text = BilingualUi.T(message)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Shared because it touches no form state; delete errors are swallowed so a locked temp file
    ''' cannot throw from the callers' Finally blocks and hide the real outcome.
    ''' </summary>
    Private Shared Sub DeleteConvertSnapshot(path As String)
        If String.IsNullOrWhiteSpace(path) Then
            Return
        End If

        Try
            If File.Exists(path) Then
                File.Delete(path)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PopulateInformationRibbon()
        If _ribbonCommands Is Nothing Then
            Return
        End If

        _ribbonCommands.SuspendLayout()
        _ribbonCommands.Controls.Clear()

        ' The first two buttons call the same handler; the software group comes before the
        ' document group in the panel.
        _ribbonCommands.Controls.Add(CreateCommandGroup("THÔNG TIN PHẦN MỀM",
            CreateCommandButton("i", "Giới thiệu" & Environment.NewLine & "phần mềm", AddressOf ShowSoftwareInformationDialog, False, False),
            CreateCommandButton("V", "Phiên bản", AddressOf ShowSoftwareInformationDialog, False, False),
            CreateCommandButton("K", "Bản quyền" & Environment.NewLine & "Kích hoạt", AddressOf ShowLicenseActivationDialog, False, False),
            CreateCommandButton("↻", "Kiểm tra" & Environment.NewLine & "cập nhật", AddressOf CheckForUpdatesManual, False, False)
        ))

        _ribbonCommands.Controls.Add(CreateCommandGroup("THÔNG TIN TÀI LIỆU",
            CreateCommandButton("▤", "Thông tin" & Environment.NewLine & "tài liệu", Sub() RunView(Sub(v) v.ShowDocumentInformationDialog()), False, False),
            CreateCommandButton("⧉", "Sao chép" & Environment.NewLine & "đường dẫn", Sub() RunView(Sub(v) v.CopyDocumentPathToClipboard()), False, False)
        ))

        BilingualUi.Apply(_ribbonCommands)

        _ribbonCommands.ResumeLayout(True)
    End Sub

    Private Sub ShowLicenseActivationDialog()
        ' Using disposes the modal dialog as soon as it closes.
        Using dialog As New LicenseActivationDialog(False)
            BilingualUi.Apply(dialog)
            dialog.ShowDialog(Me)
        End Using

        ' The caption is refreshed whatever the dialog returned, so a new activation shows at
        ' once.
        UpdateWindowLicenseCaption()
    End Sub

    Private Sub UpdateWindowLicenseCaption()
        ' Checks run in order licensed, then trial, then not activated; a trial with DaysRemaining
        ' 5 puts "5" between the localized prefix and suffix in the caption.
        Dim status = LicenseService.GetCurrentStatus(False)
        If status.IsLicensed Then
            Me.Text = "CALRILIO PDF Studio"
            Return
        End If

        If status.IsTrial Then
            Me.Text = BilingualUi.L("CALRILIO PDF Studio - Trial còn ", "CALRILIO PDF Studio - 试用剩余 ") & status.DaysRemaining.ToString() & BilingualUi.L(" ngày", " 天")
            Return
        End If

        Me.Text = BilingualUi.L("CALRILIO PDF Studio - Chưa kích hoạt", "CALRILIO PDF Studio - 未激活")
    End Sub

End Class
End Namespace
