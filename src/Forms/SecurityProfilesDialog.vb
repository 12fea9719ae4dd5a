Imports System.IO

Namespace Forms
''' <summary>
''' Lists the certificate files (.pfx/.p12) kept in %APPDATA%\DraviTec\Certificates, copies new
''' ones in and opens the folder. Needs no open document and returns nothing to the caller.
''' </summary>
Public NotInheritable Class SecurityProfilesDialog
    Inherits Form

    Private ReadOnly lstCertificates As New ListBox()

    Public Sub New()
        Text = "Quản lý cấu hình bảo mật"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Drawing.Size(560, 360)
        Font = New Drawing.Font("Segoe UI", 9.0F)

        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(20), .ColumnCount = 1, .RowCount = 3}
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))

        ' A path is not translated, so this label keeps the same text in both languages.
        Dim folderLabel As New Label() With {.Text = CertificateFolder, .AutoSize = True, .ForeColor = Drawing.Color.DimGray, .Margin = New Padding(0, 0, 0, 8)}
        root.Controls.Add(folderLabel, 0, 0)

        lstCertificates.Dock = DockStyle.Fill
        lstCertificates.IntegralHeight = False
        root.Controls.Add(lstCertificates, 0, 1)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(0, 8, 0, 0)}
        Dim btnClose As New Button() With {.Text = "Đóng", .Width = 90, .DialogResult = DialogResult.Cancel}
        Dim btnOpen As New Button() With {.Text = "Mở thư mục", .Width = 110}
        Dim btnAdd As New Button() With {.Text = "Thêm chứng thư...", .Width = 140}
        AddHandler btnOpen.Click, AddressOf OpenFolder
        AddHandler btnAdd.Click, AddressOf AddCertificate
        buttons.Controls.Add(btnClose)
        buttons.Controls.Add(btnOpen)
        buttons.Controls.Add(btnAdd)
        root.Controls.Add(buttons, 0, 2)

        Controls.Add(root)
        CancelButton = btnClose
        RefreshList()
        DraviTec.Services.BilingualUi.Apply(Me)
    End Sub

    ''' <summary>
    ''' Built like RecentFileService's storage path. The folder is created only when a
    ''' certificate is added or the folder is opened.
    ''' </summary>
    Private Shared ReadOnly Property CertificateFolder As String
        Get
            Dim root As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Return Path.Combine(Path.Combine(root, "DraviTec"), "Certificates")
        End Get
    End Property

    ''' <summary>
    ''' Shows file names only, sorted. A missing or unreadable folder gives an empty list.
    ''' </summary>
    Private Sub RefreshList()
        lstCertificates.Items.Clear()
        Try
            If Not Directory.Exists(CertificateFolder) Then Return
            Dim names = Directory.GetFiles(CertificateFolder).
                Where(Function(f) f.EndsWith(".pfx", StringComparison.OrdinalIgnoreCase) OrElse f.EndsWith(".p12", StringComparison.OrdinalIgnoreCase)).
                Select(Function(f) Path.GetFileName(f)).
                OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase)
            For Each fileName In names
                lstCertificates.Items.Add(fileName)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Copies the chosen file in under its own name. An existing file of that name is never
    ''' replaced; the user is told instead.
    ''' </summary>
    Private Sub AddCertificate(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog() With {.Filter = DraviTec.Services.BilingualUi.L("Chứng thư PKCS#12 (*.pfx;*.p12)|*.pfx;*.p12", "PKCS#12 证书 (*.pfx;*.p12)|*.pfx;*.p12"), .Title = DraviTec.Services.BilingualUi.L("Chọn chứng thư số", "选择数字证书")}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim target As String = Path.Combine(CertificateFolder, Path.GetFileName(dialog.FileName))
            Try
                If File.Exists(target) Then
                    MessageBox.Show(Me, DraviTec.Services.BilingualUi.L("Thư mục đã có file cùng tên: ", "文件夹中已有同名文件： ") & Path.GetFileName(target), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                Directory.CreateDirectory(CertificateFolder)
                File.Copy(dialog.FileName, target)
            Catch ex As Exception
                MessageBox.Show(Me, DraviTec.Services.BilingualUi.L("Không thể thêm chứng thư: ", "无法添加证书： ") & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            RefreshList()
            lstCertificates.SelectedItem = Path.GetFileName(target)
        End Using
    End Sub

    Private Sub OpenFolder(sender As Object, e As EventArgs)
        Try
            Directory.CreateDirectory(CertificateFolder)
            Process.Start(CertificateFolder)
        Catch ex As Exception
            MessageBox.Show(Me, DraviTec.Services.BilingualUi.L("Không thể mở thư mục: ", "无法打开文件夹： ") & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
End Namespace
