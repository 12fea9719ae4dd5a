Namespace Forms
''' <summary>
''' Dialog choosing one of four sensitivity levels and an optional description. Callers read
''' SensitivityLabel and Description after OK.
''' </summary>
Public NotInheritable Class SensitivityDialog
    Inherits Form

    Private ReadOnly cboLevel As New ComboBox()
    Private ReadOnly txtDescription As New TextBox()

    Public Sub New()
        Text = DraviTec.Services.BilingualUi.L("Độ nhạy cảm", "敏感度")
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Drawing.Size(460, 280)
        Font = New Drawing.Font("Segoe UI", 9.0F)

        Dim table As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(20), .ColumnCount = 2, .RowCount = 3}
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))

        AddLabel(table, 0, "Phân loại:")
        ' Apply leaves combo boxes alone, so the items are translated here. The list is fixed and
        ' something is always selected, so the label is never blank.
        cboLevel.DropDownStyle = ComboBoxStyle.DropDownList
        For Each level In New String() {"Công khai", "Nội bộ", "Mật", "Tối mật"}
            cboLevel.Items.Add(DraviTec.Services.BilingualUi.T(level))
        Next
        cboLevel.SelectedIndex = 0
        cboLevel.Dock = DockStyle.Top
        table.Controls.Add(cboLevel, 1, 0)

        AddLabel(table, 1, "Mô tả:")
        txtDescription.Multiline = True
        txtDescription.ScrollBars = ScrollBars.Vertical
        txtDescription.Dock = DockStyle.Fill
        table.Controls.Add(txtDescription, 1, 1)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(0, 8, 0, 0)}
        Dim btnOk As New Button() With {.Text = "Áp dụng...", .Width = 105, .DialogResult = DialogResult.OK}
        Dim btnCancel As New Button() With {.Text = "Hủy", .Width = 90, .DialogResult = DialogResult.Cancel}
        buttons.Controls.Add(btnOk)
        buttons.Controls.Add(btnCancel)
        table.Controls.Add(buttons, 0, 2)
        table.SetColumnSpan(buttons, 2)

        Controls.Add(table)
        ' No AcceptButton, so Enter in the multi-line description starts a new line.
        CancelButton = btnCancel
        DraviTec.Services.BilingualUi.Apply(Me)
    End Sub

    Private Shared Sub AddLabel(table As TableLayoutPanel, row As Integer, textValue As String)
        table.Controls.Add(New Label() With {.Text = DraviTec.Services.BilingualUi.T(textValue), .AutoSize = True, .Anchor = AnchorStyles.Left Or AnchorStyles.Top, .Margin = New Padding(0, 7, 5, 0)}, 0, row)
    End Sub

    ''' <summary>
    ''' The level as shown, so in Chinese mode it is the Chinese text (for example "绝密"). The
    ''' caller writes it into the PDF and into the suggested file name.
    ''' </summary>
    Public ReadOnly Property SensitivityLabel As String
        Get
            Return cboLevel.Text
        End Get
    End Property

    ''' <summary>
    ''' Raw text box contents, possibly empty.
    ''' </summary>
    Public ReadOnly Property Description As String
        Get
            Return txtDescription.Text
        End Get
    End Property
End Class
End Namespace
