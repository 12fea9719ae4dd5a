' Gathers PDF encryption settings: an open password and an owner password, each typed twice, a
' choice of AES 128-bit or 256-bit, and seven permission flags. The constructor nests a 13-row
' content table inside a three-row root table, and AddRow places one label and one control per
' row. ValidateAndAccept is the only path to an OK result. It requires matching confirmations and
' at least one non-empty password. GetOptions then maps the control states into a
' PdfPasswordOptions object, so callers read it once ShowDialog has returned OK.
Imports DraviTec.Services

Namespace Forms
Public NotInheritable Class PasswordSecurityDialog
    Inherits Form

    ''' <summary>
    ''' txtOpen and txtOwner supply the passwords to GetOptions. txtOpen2 and txtOwner2 exist only
    ''' to confirm them.
    ''' </summary>
    Private ReadOnly txtOpen As New TextBox()
    Private ReadOnly txtOwner As New TextBox()
    Private ReadOnly txtOpen2 As New TextBox()
    Private ReadOnly txtOwner2 As New TextBox()
    Private ReadOnly chkPrint As New CheckBox()
    Private ReadOnly chkModify As New CheckBox()
    Private ReadOnly chkCopy As New CheckBox()
    Private ReadOnly chkAnnotations As New CheckBox()
    Private ReadOnly chkForms As New CheckBox()
    Private ReadOnly chkAssemble As New CheckBox()
    Private ReadOnly chkHighQuality As New CheckBox()
    ''' <summary>
    ''' Item order matters: GetOptions treats index 1 as AES-256 and any other index as AES-128.
    ''' </summary>
    Private ReadOnly cboEncryption As New ComboBox()

    Public Sub New()
        Text = "Bảo mật bằng mật khẩu"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Drawing.Size(540, 520)
        Font = New Drawing.Font("Segoe UI", 9.0F)

        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(20), .ColumnCount = 1, .RowCount = 3}
        ' Root rows: the title sized to its content, the content table taking all remaining
        ' height, and 48 px for the buttons.
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))

        Dim title As New Label() With {.Text = "Bảo vệ tài liệu PDF", .AutoSize = True, .Font = New Drawing.Font("Segoe UI Semibold", 15.0F), .Margin = New Padding(0, 0, 0, 12)}
        root.Controls.Add(title, 0, 0)

        ' AutoScroll lets the 13 rows scroll if they need more height than the title and buttons
        ' leave.
        Dim content As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 13, .AutoScroll = True}
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210.0F))
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        AddRow(content, 0, "Mật khẩu mở tài liệu:", txtOpen)
        ' Masking is set after AddRow. AddRow changes only docking and margins, so the order of
        ' these two steps has no effect.
        txtOpen.UseSystemPasswordChar = True
        AddRow(content, 1, "Nhập lại mật khẩu mở:", txtOpen2)
        txtOpen2.UseSystemPasswordChar = True
        AddRow(content, 2, "Mật khẩu chủ sở hữu:", txtOwner)
        txtOwner.UseSystemPasswordChar = True
        AddRow(content, 3, "Nhập lại mật khẩu chủ sở hữu:", txtOwner2)
        txtOwner2.UseSystemPasswordChar = True

        cboEncryption.DropDownStyle = ComboBoxStyle.DropDownList
        cboEncryption.Items.AddRange(New Object() {DraviTec.Services.BilingualUi.L("AES 128-bit (tương thích cao)", "AES 128 位（高兼容性）"), DraviTec.Services.BilingualUi.L("AES 256-bit (PDF 2.0)", "AES 256 位（PDF 2.0）")})
        ' Index 0 is preselected, so an untouched combo box requests AES-128.
        cboEncryption.SelectedIndex = 0
        AddRow(content, 4, "Mã hóa:", cboEncryption)

        chkPrint.Text = "Cho phép in"
        chkModify.Text = "Cho phép chỉnh sửa"
        chkCopy.Text = "Cho phép sao chép nội dung"
        chkAnnotations.Text = "Cho phép ghi chú"
        chkForms.Text = "Cho phép điền biểu mẫu"
        chkAssemble.Text = "Cho phép chèn/xóa/sắp xếp trang"
        chkHighQuality.Text = "Cho phép in chất lượng cao"
        ' All seven permissions start checked, so an untouched dialog grants every one of them.
        For Each chk In New CheckBox() {chkPrint, chkModify, chkCopy, chkAnnotations, chkForms, chkAssemble, chkHighQuality}
            chk.Checked = True
            chk.AutoSize = True
        Next
        ' Only the first permission row carries a label. The others pass an empty string so their
        ' checkboxes line up beneath it in column 1.
        AddRow(content, 5, "Quyền người dùng:", chkPrint)
        AddRow(content, 6, String.Empty, chkModify)
        AddRow(content, 7, String.Empty, chkCopy)
        AddRow(content, 8, String.Empty, chkAnnotations)
        AddRow(content, 9, String.Empty, chkForms)
        AddRow(content, 10, String.Empty, chkAssemble)
        AddRow(content, 11, String.Empty, chkHighQuality)
        Dim note As New Label() With {.Text = "Lưu ý: mật khẩu chủ sở hữu dùng để thay đổi quyền bảo mật.", .AutoSize = True, .ForeColor = Drawing.Color.DimGray}
        AddRow(content, 12, String.Empty, note)
        root.Controls.Add(content, 0, 1)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(0, 8, 0, 0)}
        ' With DialogResult None, clicking never closes the form by itself. ValidateAndAccept sets
        ' OK only after its checks pass.
        Dim btnOk As New Button() With {.Text = "Áp dụng...", .Width = 105, .DialogResult = DialogResult.None}
        Dim btnCancel As New Button() With {.Text = "Hủy", .Width = 90, .DialogResult = DialogResult.Cancel}
        AddHandler btnOk.Click, AddressOf ValidateAndAccept
        buttons.Controls.Add(btnOk)
        buttons.Controls.Add(btnCancel)
        root.Controls.Add(buttons, 0, 2)

        Controls.Add(root)
        AcceptButton = btnOk
        CancelButton = btnCancel
        DraviTec.Services.BilingualUi.Apply(Me)
    End Sub

    ''' <summary>
    ''' Each call appends one AutoSize row style, so rows must be added in index order 0 to 12 for
    ''' each style to describe its own row. The control is docked to the top of column 1 with a
    ''' small margin.
    ''' </summary>
    Private Shared Sub AddRow(table As TableLayoutPanel, row As Integer, labelText As String, control As Control)
        table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Dim label As New Label() With {.Text = DraviTec.Services.BilingualUi.T(labelText), .AutoSize = True, .Anchor = AnchorStyles.Left, .Margin = New Padding(0, 7, 6, 7)}
        control.Dock = DockStyle.Top
        control.Margin = New Padding(0, 3, 0, 5)
        table.Controls.Add(label, 0, row)
        table.Controls.Add(control, 1, row)
    End Sub

    ''' <summary>
    ''' Checks run in order: open confirmation, owner confirmation, then at least one password.
    ''' Empty equals empty, so blank pairs pass the first two checks. Example: open 'abc' confirmed
    ''' as 'abd' stops at the first check and focuses the confirmation box. Both pairs left empty
    ''' reach the third check and are refused. Owner 'x' entered twice with no open password is
    ''' accepted.
    ''' </summary>
    Private Sub ValidateAndAccept(sender As Object, e As EventArgs)
        If txtOpen.Text <> txtOpen2.Text Then
            MessageBox.Show(Me, DraviTec.Services.BilingualUi.L("Mật khẩu mở tài liệu nhập lại không khớp.", "两次输入的打开密码不一致。"), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtOpen2.Focus()
            Return
        End If
        If txtOwner.Text <> txtOwner2.Text Then
            MessageBox.Show(Me, DraviTec.Services.BilingualUi.L("Mật khẩu chủ sở hữu nhập lại không khớp.", "两次输入的所有者密码不一致。"), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtOwner2.Focus()
            Return
        End If
        If txtOpen.Text.Length = 0 AndAlso txtOwner.Text.Length = 0 Then
            MessageBox.Show(Me, DraviTec.Services.BilingualUi.L("Hãy nhập ít nhất một mật khẩu.", "请至少输入一个密码。"), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Reads the current control states without validating them. An unused password field reaches
    ''' the options as an empty string.
    ''' </summary>
    Public Function GetOptions() As PdfPasswordOptions
        Return New PdfPasswordOptions() With {
            .UserPassword = txtOpen.Text,
            .OwnerPassword = txtOwner.Text,
            .PermitPrint = chkPrint.Checked,
            .PermitModify = chkModify.Checked,
            .PermitCopy = chkCopy.Checked,
            .PermitAnnotations = chkAnnotations.Checked,
            .PermitForms = chkForms.Checked,
            .PermitAssemble = chkAssemble.Checked,
            .PermitFullQualityPrint = chkHighQuality.Checked,
            .UseAes256 = (cboEncryption.SelectedIndex = 1)
        }
    End Function
End Class
End Namespace
