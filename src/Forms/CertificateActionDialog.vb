' Collects what a PDF signing step needs: a PKCS#12 certificate path, its password, and reason,
' location and contact text. After the dialog closes, callers read these through read-only
' properties that return the text boxes' current contents. The constructor builds a three-column
' table. The browse button fills in the path. The inspect button passes path and password to
' PdfSecurityService.ReadCertificateSummary and shows the result in the info box. The continue
' button closes with OK only while the path names an existing file, so a caller checking for OK
' gets a path that existed at that moment.
Imports System.IO

Namespace Forms
Public NotInheritable Class CertificateActionDialog
    Inherits Form

    ''' <summary>
    ''' These boxes are fields because the public properties at the bottom read their text after the
    ''' dialog has closed.
    ''' </summary>
    Private ReadOnly txtCert As New TextBox()
    Private ReadOnly txtPassword As New TextBox()
    Private ReadOnly txtReason As New TextBox()
    Private ReadOnly txtLocation As New TextBox()
    Private ReadOnly txtContact As New TextBox()
    ''' <summary>
    ''' Starts with guidance text and is overwritten by the certificate summary when inspection
    ''' succeeds. A failed read leaves its text unchanged.
    ''' </summary>
    Private ReadOnly lblInfo As New Label()

    ''' <summary>
    ''' titleText becomes the window caption and is reused as the caption of this dialog's message
    ''' boxes. defaultReason prefills the reason box and can still be edited.
    ''' </summary>
    Public Sub New(titleText As String, defaultReason As String)
        Text = titleText
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Drawing.Size(620, 420)
        Font = New Drawing.Font("Segoe UI", 9.0F)

        ' Column 0 holds labels at 145 px, column 2 holds the two buttons at 92 px, and column 1
        ' takes the remaining width. Rows 0 to 4 are fields, row 5 is the info box and row 6 is
        ' the button bar.
        Dim table As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(20), .ColumnCount = 3, .RowCount = 8}
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92.0F))
        AddLabel(table, 0, "Chứng thư (.pfx/.p12):")
        txtCert.Dock = DockStyle.Top
        table.Controls.Add(txtCert, 1, 0)
        Dim browse As New Button() With {.Text = "Chọn...", .Dock = DockStyle.Top}
        AddHandler browse.Click, AddressOf BrowseCertificate
        table.Controls.Add(browse, 2, 0)

        AddLabel(table, 1, "Mật khẩu chứng thư:")
        txtPassword.UseSystemPasswordChar = True
        txtPassword.Dock = DockStyle.Top
        table.Controls.Add(txtPassword, 1, 1)
        Dim inspect As New Button() With {.Text = "Kiểm tra", .Dock = DockStyle.Top}
        AddHandler inspect.Click, AddressOf InspectCertificate
        table.Controls.Add(inspect, 2, 1)

        AddLabel(table, 2, "Lý do:")
        txtReason.Text = defaultReason
        txtReason.Dock = DockStyle.Top
        table.Controls.Add(txtReason, 1, 2)
        ' Rows 2 to 4 have no button, so spanning two columns lets the box use the button column's
        ' width too.
        table.SetColumnSpan(txtReason, 2)

        AddLabel(table, 3, "Địa điểm:")
        txtLocation.Dock = DockStyle.Top
        table.Controls.Add(txtLocation, 1, 3)
        table.SetColumnSpan(txtLocation, 2)
        AddLabel(table, 4, "Liên hệ:")
        txtContact.Dock = DockStyle.Top
        table.Controls.Add(txtContact, 1, 4)
        table.SetColumnSpan(txtContact, 2)

        lblInfo.AutoSize = False
        lblInfo.Dock = DockStyle.Fill
        lblInfo.BorderStyle = BorderStyle.FixedSingle
        lblInfo.Padding = New Padding(8)
        lblInfo.Text = "Chọn file chứng thư số có khóa riêng. Mật khẩu chỉ dùng trong lần ký này và không được lưu."
        table.Controls.Add(lblInfo, 0, 5)
        table.SetColumnSpan(lblInfo, 3)

        ' Row styles are added in row order: five fixed 36 px field rows, the info row at 100% so
        ' it absorbs leftover height, then 48 px for buttons. With 420 px of height minus 40 px of
        ' padding, the info row gets about 380 − 180 − 48 = 152 px.
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))

        ' RightToLeft flow puts the first-added button, the continue button, at the right edge,
        ' with Hủy placed to its left.
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(0, 8, 0, 0)}
        Dim btnOk As New Button() With {.Text = "Tiếp tục...", .Width = 105}
        Dim btnCancel As New Button() With {.Text = "Hủy", .Width = 90, .DialogResult = DialogResult.Cancel}
        ' This button carries no DialogResult of its own, so it closes the form only after this
        ' check passes. An empty, whitespace-only or nonexistent path shows a warning and keeps
        ' the dialog open.
        AddHandler btnOk.Click, Sub()
                                    If String.IsNullOrWhiteSpace(txtCert.Text) OrElse Not File.Exists(txtCert.Text) Then
                                        MessageBox.Show(Me, DraviTec.Services.BilingualUi.L("Hãy chọn file chứng thư số hợp lệ.", "请选择有效的数字证书文件。"), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                        Return
                                    End If
                                    DialogResult = DialogResult.OK
                                    Close()
                                End Sub
        buttons.Controls.Add(btnOk)
        buttons.Controls.Add(btnCancel)
        table.Controls.Add(buttons, 0, 6)
        table.SetColumnSpan(buttons, 3)

        Controls.Add(table)
        ' Enter runs the validating continue handler. Esc uses the cancel button, whose Cancel
        ' result closes the form without any check.
        AcceptButton = btnOk
        CancelButton = btnCancel
        ' Apply is called last so it receives the form with every control already in place.
        DraviTec.Services.BilingualUi.Apply(Me)
    End Sub

    ''' <summary>
    ''' Places a left-anchored label in column 0 of the given row. Its text is first passed through
    ''' BilingualUi.T, and the 7 px top margin lines it up with the docked box beside it.
    ''' </summary>
    Private Shared Sub AddLabel(table As TableLayoutPanel, row As Integer, textValue As String)
        table.Controls.Add(New Label() With {.Text = DraviTec.Services.BilingualUi.T(textValue), .AutoSize = True, .Anchor = AnchorStyles.Left, .Margin = New Padding(0, 7, 5, 0)}, 0, row)
    End Sub

    ''' <summary>
    ''' The text box changes only when the picker returns OK, so cancelling keeps any path already
    ''' typed. The filter lists .pfx/.p12 first and all files second.
    ''' </summary>
    Private Sub BrowseCertificate(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog() With {.Filter = DraviTec.Services.BilingualUi.L("Chứng thư PKCS#12 (*.pfx;*.p12)|*.pfx;*.p12|Tất cả file (*.*)|*.*", "PKCS#12 证书 (*.pfx;*.p12)|*.pfx;*.p12|所有文件 (*.*)|*.*"), .Title = DraviTec.Services.BilingualUi.L("Chọn chứng thư số", "选择数字证书")}
            If dialog.ShowDialog(Me) = DialogResult.OK Then txtCert.Text = dialog.FileName
        End Using
    End Sub

    ''' <summary>
    ''' Any failure ends in one error box showing the exception message. This includes the
    ''' missing-file exception thrown here and anything the summary reader raises, such as for a
    ''' wrong password. The info box keeps its earlier text in that case.
    ''' </summary>
    Private Sub InspectCertificate(sender As Object, e As EventArgs)
        Try
            If Not File.Exists(txtCert.Text) Then Throw New FileNotFoundException("Chưa chọn file chứng thư.")
            lblInfo.Text = DraviTec.Services.PdfSecurityService.ReadCertificateSummary(txtCert.Text, txtPassword.Text)
        Catch ex As Exception
            MessageBox.Show(Me, DraviTec.Services.BilingualUi.L("Không đọc được chứng thư: ", "无法读取证书： ") & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' These properties are meant to be read after ShowDialog returns. Of all the values, only the
    ''' path was checked, and only for existence.
    ''' </summary>
    Public ReadOnly Property CertificatePath As String
        Get
            Return txtCert.Text
        End Get
    End Property

    Public ReadOnly Property CertificatePassword As String
        Get
            Return txtPassword.Text
        End Get
    End Property

    Public ReadOnly Property Reason As String
        Get
            Return txtReason.Text
        End Get
    End Property

    Public ReadOnly Property SignatureLocation As String
        Get
            Return txtLocation.Text
        End Get
    End Property

    Public ReadOnly Property ContactInfo As String
        Get
            Return txtContact.Text
        End Get
    End Property
End Class
End Namespace
