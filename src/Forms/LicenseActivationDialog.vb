' Shows this machine's licensing state and lets the user paste a license key to activate. The
' constructor sets window properties, tries to load an icon, builds absolutely positioned
' controls, then fills them from LicenseService.GetCurrentStatus. BuildUi has to run before
' RefreshStatus, because RefreshStatus writes into those controls and may relabel the close
' button. Activation goes through LicenseService.ActivateLicense, which returns a Boolean and is
' handed a string that is shown on failure. In required mode, a licensed state turns the close
' button into a continue button returning OK, so the caller can tell continuing apart from
' exiting.
Imports DraviTec.Services

Namespace Forms
Public NotInheritable Class LicenseActivationDialog
    Inherits Form

    ''' <summary>
    ''' Set once in the constructor. It decides the close button's first caption and whether a
    ''' licensed state switches that button to an OK result.
    ''' </summary>
    Private ReadOnly _requireActivation As Boolean
    Private ReadOnly _statusLabel As New Label()
    Private ReadOnly _machineCode As New TextBox()
    Private ReadOnly _licenseKey As New TextBox()
    Private ReadOnly _activateButton As New Button()
    Private ReadOnly _closeButton As New Button()

    ''' <summary>
    ''' With the default False, the close button keeps the caption Đóng and always returns Cancel.
    ''' </summary>
    Public Sub New(Optional requireActivation As Boolean = False)
        _requireActivation = requireActivation
        Text = "Bản quyền - CALRILIO PDF Studio"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(590, 430)
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.5!)

        ' A missing icon file is skipped by the existence check, and any load error is swallowed,
        ' so the dialog opens either way.
        Try
            Dim iconPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Assets", "pdfCALRILIO.ico")
            If IO.File.Exists(iconPath) Then Me.Icon = New Icon(iconPath)
        Catch
        End Try

        BuildUi()
        RefreshStatus()
        DraviTec.Services.BilingualUi.Apply(Me)
    End Sub

    Private Sub BuildUi()
        ' Controls use fixed pixel positions inside the 590×430 client area rather than a layout
        ' panel. Moving one control means adjusting its neighbours' coordinates by hand.
        Dim title As New Label() With {.Text = "KÍCH HOẠT BẢN QUYỀN CALRILIO PDF STUDIO", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 15.0!, FontStyle.Bold), .ForeColor = Color.FromArgb(35, 39, 47), .Location = New Point(24, 22)}
        _statusLabel.Location = New Point(26, 62)
        _statusLabel.Size = New Size(535, 50)
        _statusLabel.ForeColor = Color.FromArgb(92, 98, 110)

        Dim machineLabel As New Label() With {.Text = "Mã máy:", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 9.5!, FontStyle.Bold), .Location = New Point(26, 125)}
        _machineCode.Location = New Point(26, 148)
        _machineCode.Size = New Size(400, 26)
        ' Read-only, so the code can be selected and copied but not edited. RefreshStatus fills it
        ' from the status object.
        _machineCode.ReadOnly = True
        _machineCode.BackColor = Color.FromArgb(248, 249, 251)
        Dim copyButton As New Button() With {.Text = "Sao chép mã máy", .Location = New Point(436, 146), .Size = New Size(128, 30), .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        AddHandler copyButton.Click, AddressOf CopyMachineCode

        Dim keyLabel As New Label() With {.Text = "License Key:", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 9.5!, FontStyle.Bold), .Location = New Point(26, 194)}
        _licenseKey.Location = New Point(26, 218)
        _licenseKey.Size = New Size(538, 110)
        ' Multiline with a vertical scrollbar, so a long pasted key fits in the 110 px tall box.
        ' It is shown in monospaced Consolas.
        _licenseKey.Multiline = True
        _licenseKey.ScrollBars = ScrollBars.Vertical
        _licenseKey.Font = New Font("Consolas", 9.0!)

        ' Which message appears depends on LicenseServerService.IsConfigured, evaluated once when
        ' the form is built. One message describes server-managed keys; the other asks the user to
        ' send the machine code.
        Dim hint As New Label() With {
            .Text = If(LicenseServerService.IsConfigured(), DraviTec.Services.BilingualUi.L("License Key được cấp và quản lý trên máy chủ. Liên hệ Trần Minh Khoa - 090 000 0000.", "License Key 由服务器发放和管理。请联系 Trần Minh Khoa - 090 000 0000。"), DraviTec.Services.BilingualUi.L("Gửi Mã máy cho tác giả Trần Minh Khoa - 090 000 0000 để nhận License Key.", "请将机器码发送给作者 Trần Minh Khoa - 090 000 0000 以获取 License Key。")),
            .Location = New Point(26, 338),
            .Size = New Size(538, 34),
            .ForeColor = Color.FromArgb(92, 98, 110)
        }

        _activateButton.Text = "Kích hoạt"
        _activateButton.Location = New Point(352, 382)
        _activateButton.Size = New Size(102, 34)
        _activateButton.FlatStyle = FlatStyle.Flat
        _activateButton.BackColor = Color.FromArgb(198, 42, 35)
        _activateButton.ForeColor = Color.White
        _activateButton.Cursor = Cursors.Hand
        _activateButton.FlatAppearance.BorderSize = 0
        AddHandler _activateButton.Click, AddressOf ActivateClicked

        ' Starts as Thoát in required mode. RefreshStatus may replace this right away if a license
        ' is already present.
        _closeButton.Text = If(_requireActivation, "Thoát", "Đóng")
        _closeButton.Location = New Point(462, 382)
        _closeButton.Size = New Size(102, 34)
        _closeButton.FlatStyle = FlatStyle.Flat
        _closeButton.Cursor = Cursors.Hand
        ' Cancel makes a click close the form with Cancel, unless RefreshStatus has switched the
        ' button to OK.
        _closeButton.DialogResult = DialogResult.Cancel

        Controls.Add(title)
        Controls.Add(_statusLabel)
        Controls.Add(machineLabel)
        Controls.Add(_machineCode)
        Controls.Add(copyButton)
        Controls.Add(keyLabel)
        Controls.Add(_licenseKey)
        Controls.Add(hint)
        Controls.Add(_activateButton)
        Controls.Add(_closeButton)
        ' Enter triggers activation. Esc triggers the close button with whatever DialogResult it
        ' carries at that moment.
        AcceptButton = _activateButton
        CancelButton = _closeButton
    End Sub

    ''' <summary>
    ''' GetCurrentStatus is called with False, and the machine code is filled in both branches.
    ''' Licensed: green text, plus the customer name when it is not blank, and activation disabled.
    ''' Unlicensed: summary and status message on two lines, red when IsBlocked and grey otherwise.
    ''' </summary>
    Private Sub RefreshStatus()
        Dim status = LicenseService.GetCurrentStatus(False)
        _machineCode.Text = status.MachineCode
        If status.IsLicensed Then
            _statusLabel.Text = DraviTec.Services.BilingualUi.L("Trạng thái: ĐÃ KÍCH HOẠT", "状态：已激活") & If(String.IsNullOrWhiteSpace(status.CustomerName), String.Empty, " - " & status.CustomerName)
            _statusLabel.ForeColor = Color.FromArgb(30, 120, 65)
            _activateButton.Enabled = False
            ' Only in required mode does the close button become Tiếp tục with an OK result, so a
            ' caller waiting for OK can go on without activating again.
            If _requireActivation Then
                _closeButton.Text = DraviTec.Services.BilingualUi.T("Tiếp tục")
                _closeButton.DialogResult = DialogResult.OK
            End If
        Else
            _statusLabel.Text = DraviTec.Services.BilingualUi.L("Trạng thái: ", "状态： ") & LicenseService.GetLicenseSummary() & Environment.NewLine & status.Message
            If status.IsBlocked Then
                _statusLabel.ForeColor = Color.FromArgb(198, 42, 35)
            Else
                _statusLabel.ForeColor = Color.FromArgb(92, 98, 110)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A blank machine code copies nothing and shows no message.
    ''' </summary>
    Private Sub CopyMachineCode(sender As Object, e As EventArgs)
        If Not String.IsNullOrWhiteSpace(_machineCode.Text) Then
            Clipboard.SetText(_machineCode.Text)
            MessageBox.Show(Me, DraviTec.Services.BilingualUi.L("Đã sao chép mã máy.", "已复制机器码。"), DraviTec.Services.BilingualUi.L("Bản quyền", "许可证"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' On success the status is refreshed before the form closes with OK. On failure the dialog
    ''' stays open so the key can be corrected, and the text left in errorMessage is shown.
    ''' </summary>
    Private Sub ActivateClicked(sender As Object, e As EventArgs)
        Dim errorMessage = String.Empty
        If LicenseService.ActivateLicense(_licenseKey.Text, errorMessage) Then
            MessageBox.Show(Me, DraviTec.Services.BilingualUi.L("Kích hoạt CALRILIO PDF Studio thành công.", "CALRILIO PDF Studio 激活成功。"), DraviTec.Services.BilingualUi.L("Bản quyền", "许可证"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            RefreshStatus()
            DialogResult = DialogResult.OK
            Close()
        Else
            MessageBox.Show(Me, errorMessage, DraviTec.Services.BilingualUi.L("Không thể kích hoạt", "无法激活"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

End Class
End Namespace
