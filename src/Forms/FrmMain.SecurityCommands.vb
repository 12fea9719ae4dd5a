' Partial main-form code behind the security ribbon tab, the about/license dialog and the
' text-editing ribbon. The ribbon builders clear and refill the shared _ribbonCommands panel. The
' password, certificate and sensitivity commands all run the same way. RequireSecurityDocument
' gets the active view, then an options dialog runs, then AskSecurityOutput picks a destination
' named from the opened file. A PdfSecurityService call then reads the session's WorkingPath and
' writes the output. On success the command updates _statusLabel and shows a message; any
' exception goes to ShowError. Cancelling any dialog along the way ends the command without
' writing anything.
Imports System.IO
Imports DraviTec.Controls
Imports DraviTec.Models
Imports DraviTec.Services

Namespace Forms
Partial Public NotInheritable Class FrmMain
    Inherits Form

    Private Sub ShowSoftwareInformationDialog()

        ' ProductVersion can come back blank, so the label falls back to a fixed version string
        ' instead of showing nothing.
        Dim productVersion As String = Application.ProductVersion
        If String.IsNullOrWhiteSpace(productVersion) Then productVersion = "1.0.0.0"

        ' The dialog has a fixed client size of 520x474, and every child uses absolute
        ' coordinates, so moving or adding rows means shifting the Y positions by hand. The Using
        ' block disposes the dialog and its children once ShowDialog returns.
        Using dialog As New Form With {.Text = "Thông tin phần mềm - CALRILIO PDF Studio", .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .ShowInTaskbar = False, .ClientSize = New Size(520, 474), .BackColor = Color.White, .Font = New Font("Segoe UI", 9.5F), .Icon = Me.Icon}
            Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 88, .BackColor = Color.FromArgb(248, 249, 251)}
            Dim logo As New PictureBox With {.Image = LoadPdfCalrilioLogoImage(), .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.Transparent, .Location = New Point(22, 14), .Size = New Size(62, 62), .TabStop = False}
            Dim title As New Label With {.Text = "CALRILIO PDF Studio", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 17.0F, FontStyle.Bold), .ForeColor = TextMain, .Location = New Point(96, 16)}
            Dim subtitle As New Label With {.Text = "Phần mềm chỉnh sửa và quản lý tài liệu PDF", .AutoSize = True, .Font = New Font("Segoe UI", 9.5F), .ForeColor = TextMuted, .Location = New Point(98, 52)}
            header.Controls.Add(logo) : header.Controls.Add(title) : header.Controls.Add(subtitle)

            Dim versionLabel As New Label With {.Text = "Phiên bản:", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold), .ForeColor = TextMain, .Location = New Point(28, 116)}
            Dim versionValue As New Label With {.Text = productVersion, .AutoSize = True, .ForeColor = TextMuted, .Location = New Point(130, 116)}
            Dim runtimeLabel As New Label With {.Text = ".NET Runtime:", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold), .ForeColor = TextMain, .Location = New Point(28, 148)}
            Dim runtimeValue As New Label With {.Text = Environment.Version.ToString(), .AutoSize = True, .ForeColor = TextMuted, .Location = New Point(130, 148)}
            Dim platformLabel As New Label With {.Text = "Nền tảng:", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold), .ForeColor = TextMain, .Location = New Point(28, 180)}
            Dim platformValue As New Label With {.Text = If(Environment.Is64BitProcess, "64-bit (x64)", "32-bit (x86)"), .AutoSize = True, .ForeColor = TextMuted, .Location = New Point(130, 180)}
            Dim authorLabel As New Label With {.Text = "Tác giả:", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold), .ForeColor = TextMain, .Location = New Point(28, 212)}
            Dim authorValue As New Label With {.Text = "Nguyễn Văn An", .AutoSize = True, .ForeColor = TextMuted, .Location = New Point(130, 212)}
            Dim phoneLabel As New Label With {.Text = "Điện thoại:", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold), .ForeColor = TextMain, .Location = New Point(28, 244)}
            Dim phoneValue As New Label With {.Text = "012 345 6789", .AutoSize = True, .ForeColor = TextMuted, .Location = New Point(130, 244)}
            ' A single status snapshot drives three things: the colour of the license value, the
            ' machine code row and the text of the license button.
            Dim licenseStatus As LicenseStatus = LicenseService.GetCurrentStatus(False)
            Dim licenseLabel As New Label With {.Text = "Bản quyền:", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold), .ForeColor = TextMain, .Location = New Point(28, 276)}
            ' The summary label has a fixed 350x22 size with AutoEllipsis, so a long summary is
            ' cut with an ellipsis instead of running past the dialog edge. Its text turns green
            ' only when the status reports IsLicensed.
            Dim licenseValue As New Label With {.Text = LicenseService.GetLicenseSummary(), .AutoEllipsis = True, .ForeColor = If(licenseStatus.IsLicensed, Color.FromArgb(30, 120, 65), TextMuted), .Location = New Point(130, 276), .Size = New Size(350, 22)}
            Dim machineLabel As New Label With {.Text = "Mã máy:", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold), .ForeColor = TextMain, .Location = New Point(28, 308)}
            Dim machineValue As New Label With {.Text = licenseStatus.MachineCode, .AutoSize = True, .ForeColor = TextMuted, .Location = New Point(130, 308)}

            Dim descriptionLabel As New Label With {.Text = "Hỗ trợ xem, chỉnh sửa văn bản, OCR PDF scan, chèn hình ảnh, Stamp, Shapes, Drawing, bảo mật và quản lý trang PDF.", .ForeColor = TextMuted, .Location = New Point(28, 344), .Size = New Size(460, 48)}
            ' The button caption depends on the license state, but both captions open the same
            ' activation dialog.
            Dim licenseButton As New Button With {.Text = If(licenseStatus.IsLicensed, "Bản quyền", "Kích hoạt"), .Size = New Size(110, 34), .Location = New Point(278, 416), .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(238, 239, 242), .ForeColor = TextMain, .Cursor = Cursors.Hand}
            licenseButton.FlatAppearance.BorderColor = BorderColor
            AddHandler licenseButton.Click, AddressOf ShowLicenseActivationDialog
            ' DialogResult.OK makes a click on this button close the modal dialog without a Click
            ' handler.
            Dim closeButton As New Button With {.Text = "Đóng", .Size = New Size(92, 34), .Location = New Point(396, 416), .FlatStyle = FlatStyle.Flat, .BackColor = Accent, .ForeColor = Color.White, .Cursor = Cursors.Hand, .DialogResult = DialogResult.OK}
            closeButton.FlatAppearance.BorderSize = 0
            ' Using the same button as both AcceptButton and CancelButton means Enter and Esc both
            ' close the dialog.
            dialog.AcceptButton = closeButton
            dialog.CancelButton = closeButton
            dialog.Controls.Add(header)
            dialog.Controls.Add(versionLabel) : dialog.Controls.Add(versionValue)
            dialog.Controls.Add(runtimeLabel) : dialog.Controls.Add(runtimeValue)
            dialog.Controls.Add(platformLabel) : dialog.Controls.Add(platformValue)
            dialog.Controls.Add(authorLabel) : dialog.Controls.Add(authorValue)
            dialog.Controls.Add(phoneLabel) : dialog.Controls.Add(phoneValue)
            dialog.Controls.Add(licenseLabel) : dialog.Controls.Add(licenseValue)
            dialog.Controls.Add(machineLabel) : dialog.Controls.Add(machineValue)
            dialog.Controls.Add(descriptionLabel)
            dialog.Controls.Add(licenseButton)
            dialog.Controls.Add(closeButton)
            ' Apply runs after all controls have been added and before the dialog is shown, so it
            ' is given the finished dialog.
            BilingualUi.Apply(dialog)
            ' The main form owns the modal dialog, and this call blocks until the dialog closes.
            dialog.ShowDialog(Me)
        End Using
    End Sub

    Private Sub PopulateSecurityRibbon()
        ' This does nothing if the ribbon host has not been created yet.
        If _ribbonCommands Is Nothing Then Return
        ' Layout is suspended while the groups are cleared and re-added, so the panel does not
        ' relayout after each Add. ResumeLayout(True) then applies one layout pass at the end.
        _ribbonCommands.SuspendLayout()
        _ribbonCommands.Controls.Clear()
        ' The tab is built from three command groups. Each button's handler takes no arguments and
        ' finds the active document itself.
        _ribbonCommands.Controls.Add(CreateCommandGroup("TÀI LIỆU BẢO MẬT", New Button() {
            CreateCommandButton("🔒", "Bảo mật" & Environment.NewLine & "bằng mật khẩu", AddressOf RunPasswordSecurity, False, False),
            CreateCommandButton("▣", "Bảo mật" & Environment.NewLine & "bằng chứng thư", AddressOf RunCertificateSecurity, False, False),
            CreateCommandButton("👤", "Quản lý" & Environment.NewLine & "cấu hình", AddressOf ShowSecurityProfiles, False, False)
        }))
        _ribbonCommands.Controls.Add(CreateCommandGroup("ĐỘ NHẠY CẢM", New Button() {
            CreateCommandButton("▤", "Độ nhạy cảm", AddressOf RunSensitivity, False, False)
        }))
        _ribbonCommands.Controls.Add(CreateCommandGroup("CHỨNG THỰC TÀI LIỆU", New Button() {
            CreateCommandButton("✎", "Ký tài liệu", AddressOf RunDigitalSignature, False, False),
            CreateCommandButton("✓", "Chứng thực", AddressOf RunCertification, False, False)
        }))
        BilingualUi.Apply(_ribbonCommands)
        _ribbonCommands.ResumeLayout(True)
    End Sub


    ''' <summary>
    ''' This shows an information message and returns Nothing when no document is open, so every
    ''' caller must check for Nothing before going on.
    ''' </summary>
    Private Function RequireSecurityDocument() As PdfDocumentView
        Dim view As PdfDocumentView = ActiveDocumentView
        If view Is Nothing Then
            MessageBox.Show(Me, BilingualUi.L("Vui lòng mở một file PDF trước.", "请先打开一个 PDF 文件。"), "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Nothing
        End If
        Return view
    End Function

    Private Function AskSecurityOutput(view As PdfDocumentView, suffix As String) As String
        ' The suggested name and folder come from OriginalPath, not WorkingPath. For example,
        ' C:\Docs\report.pdf with suffix "_BaoMat" suggests report_BaoMat.pdf in C:\Docs.
        Dim baseName As String = Path.GetFileNameWithoutExtension(view.DocumentSession.OriginalPath)
        Using dialog As New SaveFileDialog With {
            .Filter = BilingualUi.L("Tài liệu PDF (*.pdf)|*.pdf", "PDF 文档 (*.pdf)|*.pdf"),
            .Title = BilingualUi.L("Lưu PDF bảo mật", "保存安全 PDF"),
            .FileName = baseName & suffix & ".pdf",
            .InitialDirectory = Path.GetDirectoryName(view.DocumentSession.OriginalPath),
            .OverwritePrompt = True
            }
            ' Cancelling returns Nothing. Callers treat that, or any blank result, as a request to
            ' stop.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            Return dialog.FileName
        End Using
    End Function


    Private Sub RunPasswordSecurity()
        Dim view As PdfDocumentView = RequireSecurityDocument()
        If view Is Nothing Then Return
        Using dialog As New PasswordSecurityDialog()
            ' The options dialog comes first, and the save location is asked for only after the
            ' user confirms it.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim outputPath As String = AskSecurityOutput(view, "_BaoMat")
            If String.IsNullOrWhiteSpace(outputPath) Then Return
            Try
                ' The source is the session's working file and the destination is the path the
                ' user chose, so the two paths given to the service are separate.
                PdfSecurityService.ProtectWithPassword(view.DocumentSession.WorkingPath, outputPath, dialog.GetOptions())
                _statusLabel.Text = BilingualUi.L("Đã tạo PDF được bảo vệ bằng mật khẩu.", "已创建密码保护的 PDF。")
                MessageBox.Show(Me, BilingualUi.L("Đã tạo file PDF bảo mật:", "已创建安全 PDF：") & Environment.NewLine & outputPath, BilingualUi.L("Bảo mật", "安全"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                ' Every failure from the service call lands here and is reported through ShowError
                ' with a fixed message.
                ShowError("Không thể bảo mật PDF bằng mật khẩu.", ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Together with the next two wrappers, this differs only in title, default reason, certify
    ''' flag and file suffix. Only RunCertification passes True for certify.
    ''' </summary>
    Private Sub RunCertificateSecurity()
        RunCertificateAction("Bảo mật bằng chứng thư", "Bảo mật tài liệu bằng chứng thư số", False, "_ChungThu")
    End Sub

    Private Sub RunDigitalSignature()
        RunCertificateAction("Ký tài liệu", "Ký tài liệu", False, "_DaKy")
    End Sub

    Private Sub RunCertification()
        RunCertificateAction("Chứng thực tài liệu", "Chứng thực tài liệu", True, "_ChungThuc")
    End Sub

    Private Sub RunCertificateAction(titleText As String, defaultReason As String, certify As Boolean, suffix As String)
        Dim view As PdfDocumentView = RequireSecurityDocument()
        If view Is Nothing Then Return
        ' The title and the default reason go through BilingualUi.T before they reach the dialog.
        Using dialog As New CertificateActionDialog(BilingualUi.T(titleText), BilingualUi.T(defaultReason))
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim outputPath As String = AskSecurityOutput(view, suffix)
            If String.IsNullOrWhiteSpace(outputPath) Then Return
            Try
                ' One service call handles both plain signing and certification; the certify flag
                ' is passed through unchanged.
                PdfSecurityService.SignWithCertificate(view.DocumentSession.WorkingPath, outputPath, dialog.CertificatePath, dialog.CertificatePassword, dialog.Reason, dialog.SignatureLocation, dialog.ContactInfo, certify)
                ' The status text is chosen by the same certify flag that was sent to the service.
                _statusLabel.Text = If(certify, BilingualUi.L("Đã chứng thực tài liệu.", "文档已认证。"), BilingualUi.L("Đã ký tài liệu bằng chứng thư số.", "已使用数字证书签署文档。"))
                MessageBox.Show(Me, BilingualUi.L("Đã tạo file:", "已创建文件：") & Environment.NewLine & outputPath, BilingualUi.T(titleText), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                ShowError("Không thể xử lý chứng thư số.", ex)
            End Try
        End Using
    End Sub


    Private Sub RunSensitivity()
        Dim view As PdfDocumentView = RequireSecurityDocument()
        If view Is Nothing Then Return
        Using dialog As New SensitivityDialog()
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Spaces in the chosen label become underscores to form the suffix. For example, a
            ' label "Top Secret" with report.pdf suggests report_Top_Secret.pdf.
            Dim outputPath As String = AskSecurityOutput(view, "_" & dialog.SensitivityLabel.Replace(" ", "_"))
            If String.IsNullOrWhiteSpace(outputPath) Then Return
            Try
                ' The label and description are passed as entered in the dialog; only the
                ' file-name suffix has its spaces replaced.
                PdfSecurityService.ApplySensitivity(view.DocumentSession.WorkingPath, outputPath, dialog.SensitivityLabel, dialog.Description)
                _statusLabel.Text = BilingualUi.L("Đã gắn nhãn độ nhạy cảm: ", "已设置敏感度标签： ") & dialog.SensitivityLabel
                MessageBox.Show(Me, BilingualUi.L("Đã gắn nhãn '", "已设置标签") & dialog.SensitivityLabel & BilingualUi.L("' và lưu thành:", "' 并另存为：") & Environment.NewLine & outputPath, BilingualUi.L("Độ nhạy cảm", "敏感度"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                ShowError("Không thể gắn nhãn độ nhạy cảm.", ex)
            End Try
        End Using
    End Sub


    ''' <summary>
    ''' Unlike the other security commands, this one needs no open document.
    ''' </summary>
    Private Sub ShowSecurityProfiles()
        Using dialog As New SecurityProfilesDialog()
            BilingualUi.Apply(dialog)
            dialog.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' This replaces whatever ribbon is showing with a "done" button group and the text-formatting
    ''' group.
    ''' </summary>
    Private Sub PopulateEditTextRibbon()
        If _ribbonCommands Is Nothing Then Return
        _ribbonCommands.SuspendLayout()
        _ribbonCommands.Controls.Clear()
        _ribbonCommands.Controls.Add(CreateCommandGroup("SỬA VĂN BẢN", New Button() {
            CreateCommandButton("←", "Xong", Sub()
                                                Dim view As PdfDocumentView = ActiveDocumentView
                                                ' No document may be open when the button is
                                                ' clicked, so edit mode is cancelled only on a view
                                                ' that exists. The context tab and the default
                                                ' ribbon are restored either way.
                                                If view IsNot Nothing Then view.CancelEditTextMode()
                                                HideEditTextContextTab()
                                                PopulateDefaultRibbon()
                                                ' The status text is reset to the ready message
                                                ' after the ribbon is rebuilt.
                                                _statusLabel.Text = BilingualUi.T("Sẵn sàng")
                                            End Sub, False, False)
        }))
        ' CreateEditTextFormattingGroup builds the formatting controls; this method only places
        ' them after the exit group.
        _ribbonCommands.Controls.Add(CreateEditTextFormattingGroup())
        BilingualUi.Apply(_ribbonCommands)
        _ribbonCommands.ResumeLayout(True)
    End Sub

End Class
End Namespace
