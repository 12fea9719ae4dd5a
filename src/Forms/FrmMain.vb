' Builds the main window of a PDF tool as a five-row layout: header, navigation strip, collapsible
' command ribbon, document area and status bar. The constructor keeps the non-blank startup paths,
' sets the icon, builds every section and only then attaches the closing, key and shown handlers.
' Ribbon commands act on the document through ActiveDocumentView, which looks inside the selected
' tab. When the user picks a language, BilingualUi is re-applied to the form, the ribbon for the
' active navigation button is rebuilt, and _changingLanguage stops programmatic combo changes from
' triggering that refresh.
Imports DraviTec.Controls
Imports DraviTec.Core
Imports DraviTec.Services

Namespace Forms
Partial Public NotInheritable Class FrmMain
Inherits Form

    ''' <summary>
    ''' Palette shared by all instances; Accent marks the active navigation button and TextMuted the
    ''' inactive ones, as the edit-text command shows when it recolours the strip.
    ''' </summary>
    Private Shared ReadOnly Accent As Color = Color.FromArgb(198, 42, 35)
    Private Shared ReadOnly AccentHover As Color = Color.FromArgb(224, 62, 52)
    Private Shared ReadOnly TextMain As Color = Color.FromArgb(35, 39, 47)
    Private Shared ReadOnly TextMuted As Color = Color.FromArgb(103, 110, 123)
    Private Shared ReadOnly BorderColor As Color = Color.FromArgb(224, 227, 232)
    Private Shared ReadOnly WindowBack As Color = Color.FromArgb(244, 245, 248)
    Private Shared ReadOnly RibbonBack As Color = Color.FromArgb(251, 251, 252)

    Private ReadOnly _workspace As New PdfWorkspace()
    Private ReadOnly _tabs As New TabControl()
    Private ReadOnly _titleLabel As New Label()
    Private ReadOnly _documentLabel As New Label()
    Private ReadOnly _statusLabel As New Label()
    Private ReadOnly _pageLabel As New Label()
    Private ReadOnly _emptyPanel As New Panel()
    Private ReadOnly _recentFilesHost As New FlowLayoutPanel()
    Private ReadOnly _recentToolTip As New ToolTip()
    ''' <summary>
    ''' Filled in creation order; the format and edit-text buttons are picked up as the last element
    ''' right after their AddNavigationButton call, so that call must append here.
    ''' </summary>
    Private ReadOnly _navButtons As New List(Of Button)()
    Private ReadOnly _languageCombo As New ComboBox()
    ''' <summary>
    ''' Nothing means no navigation tab has been chosen, in which case a language change rebuilds
    ''' the default ribbon; otherwise its Tag decides which ribbon is rebuilt.
    ''' </summary>
    Private _activeNavButton As Button
    ''' <summary>
    ''' True only while code sets the combo's items and selection, so
    ''' LanguageCombo_SelectedIndexChanged ignores those changes.
    ''' </summary>
    Private _changingLanguage As Boolean
    Private _shell As TableLayoutPanel
    Private _ribbonHost As Control
    Private _ribbonCommands As FlowLayoutPanel
    Private _formatNavButton As Button
    Private _editTextNavButton As Button
    ''' <summary>
    ''' Starts collapsed to match the hidden ribbon host and the zero-height third layout row.
    ''' </summary>
    Private _ribbonExpanded As Boolean = False
    ''' <summary>
    ''' Holds only the non-blank paths passed to the constructor, in their given order; duplicates
    ''' are kept.
    ''' </summary>
    Private ReadOnly _startupPdfFiles As New List(Of String)()

    Public Sub New(Optional startupPdfFiles As IEnumerable(Of String) = Nothing)
        Text = "CALRILIO PDF Studio"
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1160, 720)
        Font = New Font("Segoe UI", 9.5F)
        BackColor = WindowBack
        KeyPreview = True
        DoubleBuffered = True

        ' A Nothing argument is allowed and leaves the list empty; blank or whitespace-only
        ' entries are dropped.
        If startupPdfFiles IsNot Nothing Then
            For Each filePath In startupPdfFiles
                If Not String.IsNullOrWhiteSpace(filePath) Then _startupPdfFiles.Add(filePath)
            Next
        End If

        ' The icon is set and the interface built before the handlers are attached, so those
        ' handlers never run against controls that do not exist yet.
        ApplyApplicationIcon()
        BuildInterface()
        UpdateWindowLicenseCaption()

        AddHandler FormClosing, AddressOf FrmMain_FormClosing
        AddHandler KeyDown, AddressOf FrmMain_KeyDown
        AddHandler Shown, AddressOf FrmMain_Shown
    End Sub

    ''' <summary>
    ''' Prefers the icon file in the Assets folder next to the executable and falls back to the
    ''' executable's own associated icon; any failure is swallowed and leaves the default form icon.
    ''' </summary>
    Private Sub ApplyApplicationIcon()
        Try
            Dim iconPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Assets", "pdfCALRILIO.ico")
            If IO.File.Exists(iconPath) Then
                Me.Icon = New Icon(iconPath)
            Else
                Dim executableIcon As Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
                If executableIcon IsNot Nothing Then Me.Icon = executableIcon
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads the file fully into memory and returns a new Bitmap copy, so the result depends on
    ''' neither the file nor the stream, which are both released on return. A missing or unreadable
    ''' file yields Nothing, and the header PictureBox then shows no logo.
    ''' </summary>
    Private Shared Function LoadPdfCalrilioLogoImage() As Image
        Try
            Dim logoPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Assets", "pdfCALRILIO.png")
            If Not IO.File.Exists(logoPath) Then Return Nothing
            Dim imageBytes As Byte() = IO.File.ReadAllBytes(logoPath)
            Using stream As New IO.MemoryStream(imageBytes)
                Using fileImage As Image = Image.FromStream(stream)
                    Return New Bitmap(fileImage)
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Nothing when no tab is selected or the selected tab holds no PdfDocumentView; if a tab held
    ''' several, the first in its control collection is used.
    ''' </summary>
    Private ReadOnly Property ActiveDocumentView As PdfDocumentView
        Get
            If _tabs.SelectedTab Is Nothing Then Return Nothing
            Return _tabs.SelectedTab.Controls.OfType(Of PdfDocumentView)().FirstOrDefault()
        End Get
    End Property

    ''' <summary>
    ''' Layout is suspended while the whole tree is built and resumed once at the end, so the form
    ''' lays out a single time.
    ''' </summary>
    Private Sub BuildInterface()
        SuspendLayout()

        _shell = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .BackColor = WindowBack,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        ' Rows are header 44 px, navigation 34 px, ribbon 0 px (collapsed), documents taking all
        ' remaining height, and status 27 px.
        _shell.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        _shell.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        _shell.RowStyles.Add(New RowStyle(SizeType.Absolute, 0))
        _shell.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        _shell.RowStyles.Add(New RowStyle(SizeType.Absolute, 27))

        ' Built and filled with the default commands before it is added, but hidden until the
        ' ribbon is expanded.
        _ribbonHost = BuildCommandRibbon()
        _ribbonHost.Visible = False

        _shell.Controls.Add(BuildHeader(), 0, 0)
        _shell.Controls.Add(BuildNavigation(), 0, 1)
        _shell.Controls.Add(_ribbonHost, 0, 2)
        _shell.Controls.Add(BuildDocumentArea(), 0, 3)
        _shell.Controls.Add(BuildStatusBar(), 0, 4)

        Controls.Add(_shell)
        ' Runs after every section has been added to the form.
        BilingualUi.Apply(Me)

        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Left block holds the logo, the title and the subtitle at fixed pixel positions; right block
    ''' holds the shortcut hint, the language caption and the language picker.
    ''' </summary>
    Private Function BuildHeader() As Control
        Dim header As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = New Padding(14, 0, 14, 0),
            .Margin = Padding.Empty
        }
        ' The same border painter is also used by the ribbon panel.
        AddHandler header.Paint, AddressOf DrawBottomBorder

        Dim leftHost As New Panel With {.Dock = DockStyle.Left, .Width = 520, .BackColor = Color.Transparent}

        Dim logo As New PictureBox With {
            .Image = LoadPdfCalrilioLogoImage(),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.Transparent,
            .Location = New Point(0, 4),
            .Size = New Size(36, 36),
            .TabStop = False
        }

        _titleLabel.Text = "CALRILIO PDF Studio"
        _titleLabel.AutoSize = True
        _titleLabel.Font = New Font("Segoe UI Semibold", 12.0F, FontStyle.Bold)
        _titleLabel.ForeColor = TextMain
        _titleLabel.Location = New Point(52, 4)

        _documentLabel.Text = BilingualUi.T("Quản lý tài liệu PDF")
        _documentLabel.AutoSize = True
        _documentLabel.Font = New Font("Segoe UI", 8.2F)
        _documentLabel.ForeColor = TextMuted
        _documentLabel.Location = New Point(53, 24)

        leftHost.Controls.Add(logo)
        leftHost.Controls.Add(_titleLabel)
        leftHost.Controls.Add(_documentLabel)

        Dim rightHost As New Panel With {.Dock = DockStyle.Right, .Width = 470, .BackColor = Color.Transparent}

        Dim shortcutLabel As New Label With {
            .Location = New Point(0, 0),
            .Size = New Size(250, 44),
            .Text = "Ctrl+O  Mở   •   Ctrl+S  Lưu   •   Ctrl+P  In",
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Segoe UI", 8.3F),
            .ForeColor = TextMuted,
            .BackColor = Color.Transparent
        }

        Dim languageLabel As New Label With {
            .Location = New Point(258, 0),
            .Size = New Size(82, 44),
            .Text = "Ngôn ngữ",
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Segoe UI", 8.4F),
            .ForeColor = TextMuted,
            .BackColor = Color.Transparent
        }

        _languageCombo.DropDownStyle = ComboBoxStyle.DropDownList
        _languageCombo.FlatStyle = FlatStyle.Standard
        _languageCombo.Font = New Font("Segoe UI", 9.0F)
        _languageCombo.Location = New Point(346, 9)
        _languageCombo.Size = New Size(118, 28)
        ' The items are reset and the initial selection is made under the guard, and the handler
        ' is attached only afterwards, so building the header never triggers a language refresh.
        _changingLanguage = True
        _languageCombo.Items.Clear()
        _languageCombo.Items.Add("Tiếng Việt")
        _languageCombo.Items.Add("中文")
        ' Index 1 means Chinese and index 0 means Vietnamese; LanguageCombo_SelectedIndexChanged
        ' reads the index back with the same mapping.
        _languageCombo.SelectedIndex = If(BilingualUi.CurrentLanguage = DraviTec.Services.UiLanguage.ChineseSimplified, 1, 0)
        _changingLanguage = False
        AddHandler _languageCombo.SelectedIndexChanged, AddressOf LanguageCombo_SelectedIndexChanged

        rightHost.Controls.Add(shortcutLabel)
        rightHost.Controls.Add(languageLabel)
        rightHost.Controls.Add(_languageCombo)

        header.Controls.Add(rightHost)
        header.Controls.Add(leftHost)
        Return header
    End Function


    ''' <summary>
    ''' Skips guarded or cleared selections (index -1) and refreshes the interface only when
    ''' BilingualUi.SetLanguage returns True.
    ''' </summary>
    Private Sub LanguageCombo_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _changingLanguage Then Return
        If _languageCombo.SelectedIndex < 0 Then Return
        Dim newLanguage As UiLanguage = If(_languageCombo.SelectedIndex = 1, UiLanguage.ChineseSimplified, UiLanguage.Vietnamese)
        If BilingualUi.SetLanguage(newLanguage) Then
            RefreshSelectedLanguage()
        End If
    End Sub

    ''' <summary>
    ''' The Finally block resumes layout even if a refresh step throws. The active document view is
    ''' passed to Apply on its own after the form.
    ''' </summary>
    Private Sub RefreshSelectedLanguage()
        SuspendLayout()
        Try
            BilingualUi.Apply(Me)
            RefreshCurrentRibbonLanguage()
            UpdateWindowLicenseCaption()
            UpdateStatus(Nothing)
            Dim view = ActiveDocumentView
            If view IsNot Nothing Then BilingualUi.Apply(view)
        Finally
            ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the active button's Tag after trimming and upper-casing it with invariant rules. For
    ''' example, a Tag of "Bố cục trang " becomes "BỐ CỤC TRANG" and rebuilds the page-layout
    ''' ribbon. Tags with no case of their own, such as "TRANG CHỦ" or "XEM", fall through to the
    ''' default ribbon.
    ''' </summary>
    Private Sub RefreshCurrentRibbonLanguage()
        If _activeNavButton Is Nothing Then
            PopulateDefaultRibbon()
            Return
        End If

        Select Case Convert.ToString(_activeNavButton.Tag).Trim().ToUpperInvariant()
            Case "ĐỊNH DẠNG"
                PopulateContextFormatRibbon()
            Case "SỬA VĂN BẢN"
                PopulateEditTextRibbon()
            Case "BỐ CỤC TRANG"
                PopulatePageLayoutRibbon()
            Case "CHÈN"
                PopulateInsertRibbon()
            Case "CHUYỂN ĐỔI"
                PopulateConvertRibbon()
            Case "BẢO MẬT"
                PopulateSecurityRibbon()
            Case "THÔNG TIN PHẦN MỀM"
                PopulateInformationRibbon()
            Case Else
                PopulateDefaultRibbon()
        End Select
    End Sub


    ''' <summary>
    ''' Creates nine navigation buttons in a single non-wrapping row, with only the first marked
    ''' active. A right-docked button collapses or expands the ribbon.
    ''' </summary>
    Private Function BuildNavigation() As Control
        Dim nav As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = New Padding(14, 0, 14, 0),
            .Margin = Padding.Empty
        }

        Dim buttonHost As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .BackColor = Color.Transparent,
            .Padding = Padding.Empty
        }

        AddNavigationButton(buttonHost, "TRANG CHỦ", True)
        AddNavigationButton(buttonHost, "CHÈN", False)
        AddNavigationButton(buttonHost, "CHUYỂN ĐỔI", False)
        AddNavigationButton(buttonHost, "BẢO MẬT", False)
        AddNavigationButton(buttonHost, "XEM", False)
        AddNavigationButton(buttonHost, "BỐ CỤC TRANG", False)
        AddNavigationButton(buttonHost, "ĐỊNH DẠNG", False)
        ' The format and edit-text tabs are created hidden; the edit-text tab is revealed by the
        ' Sửa văn bản ribbon command.
        _formatNavButton = _navButtons(_navButtons.Count - 1)
        _formatNavButton.Visible = False
        AddNavigationButton(buttonHost, "SỬA VĂN BẢN", False)
        _editTextNavButton = _navButtons(_navButtons.Count - 1)
        _editTextNavButton.Visible = False
        AddNavigationButton(buttonHost, "THÔNG TIN PHẦN MỀM", False)

        Dim collapseButton As New Button With {
            .Dock = DockStyle.Right,
            .Width = 42,
            .Text = "⌄",
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.White,
            .ForeColor = TextMuted,
            .Font = New Font("Segoe UI Symbol", 11.0F),
            .Cursor = Cursors.Hand,
            .TabStop = False,
            .AccessibleName = "Ẩn hoặc hiện thanh công cụ"
        }
        collapseButton.FlatAppearance.BorderSize = 0
        collapseButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(242, 243, 246)
        AddHandler collapseButton.Click, Sub(sender As Object, e As EventArgs) ToggleRibbonVisibility()

        nav.Controls.Add(collapseButton)
        nav.Controls.Add(buttonHost)

        ' Double-clicking empty space in the button strip toggles the ribbon, just as the collapse
        ' button does.
        AddHandler buttonHost.DoubleClick, Sub(sender As Object, e As EventArgs) ToggleRibbonVisibility()

        Return nav
    End Function


    ''' <summary>
    ''' The ribbon panel only wraps _ribbonCommands. Each Populate method replaces that panel's
    ''' contents, and the default set is loaded straight away.
    ''' </summary>
    Private Function BuildCommandRibbon() As Control
        Dim ribbon As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = RibbonBack,
            .Padding = New Padding(12, 4, 12, 4),
            .Margin = Padding.Empty
        }
        AddHandler ribbon.Paint, AddressOf DrawBottomBorder

        _ribbonCommands = New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = False,
            .BackColor = Color.Transparent,
            .Padding = Padding.Empty
        }
        ribbon.Controls.Add(_ribbonCommands)
        PopulateDefaultRibbon()
        Return ribbon
    End Function


    Private Sub PopulateDefaultRibbon()
        ' Returns when the command panel does not exist yet, so a language refresh before the
        ' ribbon is built does nothing.
        If _ribbonCommands Is Nothing Then Return

        _ribbonCommands.SuspendLayout()
        ' Old command groups are removed first, so repeated calls rebuild the ribbon instead of
        ' stacking duplicate groups.
        _ribbonCommands.Controls.Clear()

        _ribbonCommands.Controls.Add(CreateCommandGroup("TỆP", New Button() {
            CreateCommandButton("MỞ", "Mở PDF", AddressOf ShowOpenDialog, True, False),
            CreateCommandButton("LƯU", "Lưu", AddressOf SaveActiveDocument, False, False),
            CreateCommandButton("LƯU+", "Lưu thành", AddressOf SaveActiveDocumentAs, False, False),
            CreateCommandButton("◷", "Gần đây", AddressOf ShowRecentFilesDialog, False, False)
        }))

        ' View commands are passed to RunView as a lambda that receives the active
        ' PdfDocumentView.
        _ribbonCommands.Controls.Add(CreateCommandGroup("ĐIỀU HƯỚNG", New Button() {
            CreateCommandButton("‹", "Trang trước", Sub() RunView(Sub(v) v.GoToPreviousPage()), False, False),
            CreateCommandButton("›", "Trang sau", Sub() RunView(Sub(v) v.GoToNextPage()), False, False)
        }))

        _ribbonCommands.Controls.Add(CreateCommandGroup("HIỂN THỊ", New Button() {
            CreateCommandButton("−", "Thu nhỏ", Sub() RunView(Sub(v) v.ZoomOutDocument()), False, False),
            CreateCommandButton("+", "Phóng to", Sub() RunView(Sub(v) v.ZoomInDocument()), False, False),
            CreateCommandButton("↔", "Vừa rộng", Sub() RunView(Sub(v) v.FitWidth()), False, False),
            CreateCommandButton("□", "Vừa trang", Sub() RunView(Sub(v) v.FitPage()), False, False)
        }))

        _ribbonCommands.Controls.Add(CreateCommandGroup("CHỈNH SỬA", New Button() {
            CreateCommandButton("T", "Thêm chữ", Sub() RunView(Sub(v) v.BeginAddTextMode()), False, False),
            CreateCommandButton("Aa", "Sửa văn bản", Sub()
                                                        RunView(Sub(v) v.BeginEditTextMode())
                                                        If _editTextNavButton IsNot Nothing Then
                                                            _editTextNavButton.Visible = True
                                                            _activeNavButton = _editTextNavButton
                                                            For Each btn In _navButtons
                                                                btn.ForeColor = If(ReferenceEquals(btn, _editTextNavButton), Accent, TextMuted)
                                                                btn.Invalidate()
                                                            Next
                                                            ' This replaces the ribbon contents, including the
                                                            ' button whose click is running now, so nothing
                                                            ' after it uses that button.
                                                            PopulateEditTextRibbon()
                                                            SetRibbonExpanded(True)
                                                        End If
                                                        ' BilingualUi.L receives both the Vietnamese and the
                                                        ' Chinese wording of the hint.
                                                        _statusLabel.Text = BilingualUi.L(
                                                            "SỬA VĂN BẢN: click vào văn bản để chọn; double-click để sửa nội dung.",
                                                            "编辑文本：单击选择，双击编辑内容。")
                                                     End Sub, False, False)
        }))

        _ribbonCommands.Controls.Add(CreateCommandGroup("CHÈN", New Button() {
            CreateCommandButton("ẢNH", "Chèn ảnh", AddressOf ShowInsertImageDialog, True, False),
            CreateCommandButton("+", "Trang trắng", Sub() RunView(Sub(v) v.InsertBlankPageAfterCurrent()), False, False),
            CreateCommandButton("+P", "Chèn PDF", AddressOf ShowInsertDialog, False, False)
        }))

        _ribbonCommands.Controls.Add(CreateCommandGroup("TRANG", New Button() {
            CreateCommandButton("↶", "Xoay trái", Sub() RunView(Sub(v) v.RotateCurrent(False)), False, False),
            CreateCommandButton("↷", "Xoay phải", Sub() RunView(Sub(v) v.RotateCurrent(True)), False, False),
            CreateCommandButton("⧉", "Nhân đôi", Sub() RunView(Sub(v) v.DuplicateCurrentPage()), False, False),
            CreateCommandButton("×", "Xóa trang", Sub() RunView(Sub(v) v.DeleteCurrentPage()), False, True)
        }))

        _ribbonCommands.Controls.Add(CreateCommandGroup("SẮP XẾP", New Button() {
            CreateCommandButton("↑", "Lên", Sub() RunView(Sub(v) v.MoveCurrentPage(-1)), False, False),
            CreateCommandButton("↓", "Xuống", Sub() RunView(Sub(v) v.MoveCurrentPage(1)), False, False),
            CreateCommandButton("+P", "Chèn PDF", AddressOf ShowInsertDialog, False, False)
        }))

        ' Captions above are Vietnamese source text; Apply runs once all groups exist so the newly
        ' created buttons follow the current language before layout resumes.
        BilingualUi.Apply(_ribbonCommands)
        _ribbonCommands.ResumeLayout(True)
    End Sub

End Class
End Namespace
