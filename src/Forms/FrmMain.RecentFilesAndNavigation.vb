' Builds and drives the main form's recent-files list, its modal recent-files dialog, the top
' navigation tabs that swap ribbon contents, and the factories for ribbon groups and buttons.
' Recent paths come from RecentFileService on every refresh and become buttons or list rows that
' carry the full path in Tag. Every open goes through OpenRecentFile, which checks the file still
' exists before calling OpenDocument. Navigation state lives in _navButtons, _activeNavButton and
' _ribbonExpanded: SelectNavigationButton updates them, repaints the tabs, refills the ribbon by
' the tab's Tag, then expands the ribbon or collapses it.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports PdfiumViewer
Imports DraviTec.Models
Imports DraviTec.Services

Namespace Forms
Partial Public NotInheritable Class FrmMain
    Inherits Form

#Region "Recent files & navigation"

    ''' <summary>
    ''' Rebuilds the recent-files panel from the service's current list, so any change to the list
    ''' (removal, clearing) only shows after this is called again. Returns at once if the host panel
    ''' has not been created yet.
    ''' </summary>
    Private Sub RefreshRecentFilesUI()
        If _recentFilesHost Is Nothing Then Return

        ' Layout is suspended while the children are cleared and re-added, and ResumeLayout(True)
        ' then lays out the whole new set in one pass.
        _recentFilesHost.SuspendLayout()
        _recentFilesHost.Controls.Clear()

        Dim recentFiles = RecentFileService.LoadRecentFiles()

        ' An empty list shows a single muted label instead of buttons, so the panel is never left
        ' blank.
        If recentFiles.Count = 0 Then
            Dim emptyLabel As New Label() With {
                .Text = "Chưa có file nào trong danh sách gần đây.",
                .AutoSize = False,
                .Size = New Size(395, 58),
                .ForeColor = TextMuted,
                .Font = New Font("Segoe UI", 9.2F),
                .TextAlign = ContentAlignment.MiddleLeft
            }
            _recentFilesHost.Controls.Add(emptyLabel)
        Else
            ' Missing files are still listed, only with muted text and an extra tooltip line;
            ' existence is checked again at click time in OpenRecentFile.
            For Each filePath In recentFiles
                Dim exists = File.Exists(filePath)
                Dim fileName = Path.GetFileName(filePath)
                Dim folderPath = Path.GetDirectoryName(filePath)

                ' Two-line caption: file name over folder, e.g. C:\Docs\a.pdf shows "a.pdf" over
                ' "C:\Docs". For a root path GetDirectoryName returns Nothing, so the full path is
                ' shown instead. UseMnemonic is off so an "&" in a file name is drawn literally
                ' rather than treated as an access key.
                Dim itemButton As New Button() With {
                    .Text = fileName & Environment.NewLine & If(String.IsNullOrWhiteSpace(folderPath), filePath, folderPath),
                    .Tag = filePath,
                    .Size = New Size(398, 52),
                    .Margin = New Padding(0, 0, 0, 5),
                    .FlatStyle = FlatStyle.Flat,
                    .BackColor = Color.White,
                    .ForeColor = If(exists, TextMain, TextMuted),
                    .Font = New Font("Segoe UI", 8.8F),
                    .TextAlign = ContentAlignment.MiddleLeft,
                    .Padding = New Padding(10, 2, 8, 2),
                    .Cursor = Cursors.Hand,
                    .UseMnemonic = False,
                    .AutoEllipsis = True
                }
                itemButton.FlatAppearance.BorderColor = BorderColor
                itemButton.FlatAppearance.BorderSize = 1
                itemButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(247, 248, 250)
                _recentToolTip.SetToolTip(itemButton,
                    If(exists, filePath, filePath & Environment.NewLine & BilingualUi.L("File không còn tồn tại tại đường dẫn này.", "文件在此路径已不存在。")))

                ' The handler reads the path back from Tag rather than from the loop variable, so
                ' each button opens its own file.
                AddHandler itemButton.Click,
                    Sub(sender, e)
                        OpenRecentFile(CStr(DirectCast(sender, Button).Tag))
                    End Sub

                _recentFilesHost.Controls.Add(itemButton)
            Next
        End If

        _recentFilesHost.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Single entry point for opening a recent file from the panel or the dialog. Null or blank
    ''' paths are ignored.
    ''' </summary>
    Private Sub OpenRecentFile(filePath As String)
        If String.IsNullOrWhiteSpace(filePath) Then Return

        ' When the file has gone missing, the user is asked whether to drop it from the list
        ' instead; nothing is opened in either case.
        If Not File.Exists(filePath) Then
            Dim result = MessageBox.Show(Me,
                BilingualUi.L("File này không còn tồn tại tại đường dẫn:", "文件已不存在于此路径：") & Environment.NewLine & Environment.NewLine &
                filePath & Environment.NewLine & Environment.NewLine &
                BilingualUi.L("Bạn có muốn xóa khỏi danh sách gần đây không?", "是否从最近列表中删除？"),
                "CALRILIO PDF Studio",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Warning)

            ' Removal is followed by a panel rebuild so the stale button disappears right away.
            If result = DialogResult.Yes Then
                RecentFileService.RemoveFile(filePath)
                RefreshRecentFilesUI()
            End If

            Return
        End If

        OpenDocument(filePath)
    End Sub

    ''' <summary>
    ''' Shows a modal list of the same recent files, with open, remove-one and clear-all actions.
    ''' Every action writes through RecentFileService and rebuilds the main panel, so both views
    ''' stay in step.
    ''' </summary>
    Private Sub ShowRecentFilesDialog()
        Dim recentFiles = RecentFileService.LoadRecentFiles()

        Using dialog As New Form() With {
            .Text = "File mở gần đây - CALRILIO PDF Studio",
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(780, 470),
            .MinimumSize = New Size(680, 390),
            .BackColor = WindowBack,
            .Font = New Font("Segoe UI", 9.2F),
            .ShowInTaskbar = False
        }
            Dim fileListView As New ListView() With {
                .Dock = DockStyle.Fill,
                .View = View.Details,
                .FullRowSelect = True,
                .HideSelection = False,
                .MultiSelect = False,
                .BorderStyle = BorderStyle.FixedSingle
            }
            fileListView.Columns.Add("Tên file", 260)
            fileListView.Columns.Add("Thư mục", 430)

            ' Rows store the full path in Tag; the second column falls back to an empty string
            ' when there is no directory part.
            For Each filePath In recentFiles
                Dim item As New ListViewItem(Path.GetFileName(filePath)) With {.Tag = filePath}
                item.SubItems.Add(If(Path.GetDirectoryName(filePath), String.Empty))
                If Not File.Exists(filePath) Then
                    item.Text &= BilingualUi.L("  (không còn)", "  （已不存在）")
                    item.ForeColor = TextMuted
                End If
                fileListView.Items.Add(item)
            Next

            ' Sets DialogResult first, which closes the modal dialog once control returns to its
            ' message loop; OpenRecentFile therefore runs, including any missing-file prompt owned
            ' by the main form, before the dialog disappears.
            Dim openSelectedItem As Action =
                Sub()
                    If fileListView.SelectedItems.Count = 0 Then Return
                    Dim selectedPath = fileListView.SelectedItems(0).Tag.ToString()
                    dialog.DialogResult = DialogResult.OK
                    OpenRecentFile(selectedPath)
                End Sub

            ' The path is read before the row is removed, because removing it clears the
            ' selection. The service entry goes first, then the main panel, then the dialog row.
            Dim removeSelectedItem As Action =
                Sub()
                    If fileListView.SelectedItems.Count = 0 Then Return
                    Dim selectedPath = fileListView.SelectedItems(0).Tag.ToString()
                    RecentFileService.RemoveFile(selectedPath)
                    RefreshRecentFilesUI()
                    fileListView.Items.Remove(fileListView.SelectedItems(0))
                End Sub

            ' Clears storage, the main panel and the dialog list together; the dialog stays open
            ' afterwards.
            Dim clearAll As Action =
                Sub()
                    RecentFileService.Clear()
                    RefreshRecentFilesUI()
                    fileListView.Items.Clear()
                End Sub

            Dim actionPanel As New Panel() With {
                .Dock = DockStyle.Bottom,
                .Height = 56,
                .BackColor = Color.White,
                .Padding = New Padding(10)
            }
            ' Only the open button is styled as primary, and it is also made the dialog's
            ' AcceptButton below, so Enter opens the selection.
            Dim openButton = CreateHeaderButton("Mở file", openSelectedItem, True)
            openButton.Dock = DockStyle.Right
            openButton.Width = 100
            Dim removeButton = CreateHeaderButton("Xóa mục", removeSelectedItem, False)
            removeButton.Dock = DockStyle.Left
            removeButton.Width = 100
            Dim clearButton = CreateHeaderButton("Xóa tất cả", clearAll, False)
            clearButton.Dock = DockStyle.Left
            clearButton.Width = 110
            clearButton.Margin = New Padding(8, 0, 0, 0)

            AddHandler fileListView.DoubleClick, Sub(sender, e) openSelectedItem()

            ' Docked controls are laid out starting from the last one added, so the remove button
            ' takes the far left, clear-all sits to its right, and open takes the right edge.
            actionPanel.Controls.Add(openButton)
            actionPanel.Controls.Add(clearButton)
            actionPanel.Controls.Add(removeButton)

            ' Adding the action panel last lets it claim the bottom strip before the list view
            ' fills what is left.
            dialog.Controls.Add(fileListView)
            dialog.Controls.Add(actionPanel)
            dialog.AcceptButton = openButton

            BilingualUi.Apply(dialog)
            dialog.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Adds one tab to the navigation bar. Tag keeps the untranslated caption, which
    ''' SelectNavigationButton matches on, while Text holds the bilingual stacked form. The
    ''' information tab gets 156 px, every other tab 112 px. When several tabs are added as
    ''' selected, the last one becomes active.
    ''' </summary>
    Private Sub AddNavigationButton(host As FlowLayoutPanel, caption As String, selected As Boolean)
        Dim buttonWidth = If(String.Equals(caption, "THÔNG TIN PHẦN MỀM", StringComparison.OrdinalIgnoreCase), 156, 112)
        Dim navButton As New Button() With {
            .Text = BilingualUi.TStacked(caption),
            .Tag = caption,
            .AutoSize = False,
            .Size = New Size(buttonWidth, 34),
            .Margin = New Padding(0, 0, 4, 0),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.White,
            .ForeColor = If(selected, Accent, TextMuted),
            .Font = New Font("Segoe UI Semibold", 7.7F),
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        navButton.FlatAppearance.BorderSize = 0

        ' The active tab's underline is drawn by the shared Paint handler, which compares each
        ' button with _activeNavButton.
        AddHandler navButton.Paint, AddressOf NavigationButton_Paint
        AddHandler navButton.Click, Sub(sender, e) SelectNavigationButton(DirectCast(sender, Button))

        host.Controls.Add(navButton)
        _navButtons.Add(navButton)
        If selected Then _activeNavButton = navButton
    End Sub

    ''' <summary>
    ''' Handles a tab click. Any pending insert-tool mode on the view is cancelled first, so a
    ''' half-finished insert does not outlive the ribbon it came from.
    ''' </summary>
    Private Sub SelectNavigationButton(selectedButton As Button)
        RunView(Sub(v) v.CancelInsertToolMode())
        ' Compared before _activeNavButton is replaced; clicking the tab that is already active is
        ' what collapses the ribbon.
        Dim clickedActiveTab = ReferenceEquals(_activeNavButton, selectedButton)
        _activeNavButton = selectedButton

        ' Every tab is recoloured and invalidated so the Paint handler moves the underline to the
        ' new active tab.
        For Each navButton In _navButtons
            navButton.ForeColor = If(ReferenceEquals(navButton, selectedButton), Accent, TextMuted)
            navButton.Invalidate()
        Next

        ' Dispatches on the trimmed, upper-cased Tag; the case labels are already upper case, so
        ' captions are matched whatever their casing.
        Select Case Convert.ToString(selectedButton.Tag).Trim().ToUpperInvariant()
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
            ' Any unmatched tab, including the home tab, first leaves edit-text mode and hides the
            ' edit-text tab if it is showing, then loads the default ribbon.
            Case Else
                If _editTextNavButton IsNot Nothing AndAlso _editTextNavButton.Visible Then
                    Dim activeView = ActiveDocumentView
                    If activeView IsNot Nothing AndAlso activeView.IsEditTextMode Then activeView.CancelEditTextMode()
                    _editTextNavButton.Visible = False
                End If
                PopulateDefaultRibbon()
        End Select

        ' Re-clicking the active tab toggles the ribbon; switching to another tab always expands
        ' it.
        If clickedActiveTab Then
            ToggleRibbonVisibility()
        Else
            SetRibbonExpanded(True)
        End If
    End Sub

    Private Sub ToggleRibbonVisibility()
        SetRibbonExpanded(Not _ribbonExpanded)
    End Sub

    ''' <summary>
    ''' Shows or hides the ribbon by setting shell row 2 to 88 px or 0 px and forcing a layout. If
    ''' the shell or ribbon host is missing it returns without touching _ribbonExpanded, so a later
    ''' toggle still works from the old value.
    ''' </summary>
    Private Sub SetRibbonExpanded(expanded As Boolean)
        If _shell Is Nothing OrElse _ribbonHost Is Nothing Then Return
        _ribbonExpanded = expanded
        _ribbonHost.Visible = expanded
        _shell.RowStyles(2).Height = If(expanded, 88.0F, 0.0F)
        _shell.PerformLayout()
    End Sub

    ''' <summary>
    ''' Only the active tab is painted over: a 3 px accent bar inset 12 px on each side. For a
    ''' 112x34 tab that is x 12, y 31, width 88.
    ''' </summary>
    Private Sub NavigationButton_Paint(sender As Object, e As PaintEventArgs)
        Dim navButton = DirectCast(sender, Button)
        If Not ReferenceEquals(navButton, _activeNavButton) Then Return

        Using underlineBrush As New SolidBrush(Accent)
            e.Graphics.FillRectangle(underlineBrush, 12, navButton.Height - 3, navButton.Width - 24, 3)
        End Using
    End Sub

#End Region

#Region "Ribbon group builders"

    ''' <summary>
    ''' Builds a ribbon group of large buttons placed left to right, with an optional fixed-width
    ''' column of small buttons after them. Width is the sum of each large button's width plus 2,
    ''' plus 14, plus 131 when small buttons exist. Two 82 px buttons give 168 + 14 = 182, or 313
    ''' with a small column. Null or empty arrays are allowed.
    ''' </summary>
    Private Function CreateNitroCommandGroup(title As String, largeButtons() As Button, smallButtons() As Button) As Control
        Dim hasSmallButtons = smallButtons IsNot Nothing AndAlso smallButtons.Length > 0
        Dim largeWidth = 0
        If largeButtons IsNot Nothing Then
            For Each largeButton In largeButtons
                largeWidth += largeButton.Width + 2
            Next
        End If

        Dim groupWidth = largeWidth + 14
        If hasSmallButtons Then
            groupWidth += 131
        End If

        Dim groupPanel As New Panel() With {
            .Height = 80,
            .Width = groupWidth,
            .Margin = New Padding(0, 0, 6, 0),
            .BackColor = Color.Transparent
        }

        Dim contentPanel As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 61,
            .BackColor = Color.Transparent
        }

        ' Large buttons start 2 px in with 2 px gaps; with two 82 px buttons they sit at x 2 and x
        ' 86, leaving nextLeft at 170, so the small column starts at 172.
        Dim nextLeft As Integer = 2
        If largeButtons IsNot Nothing Then
            For Each largeButton In largeButtons
                largeButton.Location = New Point(nextLeft, 1)
                contentPanel.Controls.Add(largeButton)
                nextLeft += largeButton.Width + 2
            Next
        End If

        If hasSmallButtons Then
            ' Small buttons stack top-down without wrapping in a 58 px tall column; each takes 20
            ' px (19 px height plus 1 px bottom margin).
            Dim smallColumn As New FlowLayoutPanel() With {
                .Location = New Point(nextLeft + 2, 1),
                .Size = New Size(127, 58),
                .FlowDirection = FlowDirection.TopDown,
                .WrapContents = False,
                .Padding = Padding.Empty,
                .Margin = Padding.Empty,
                .BackColor = Color.Transparent
            }

            For Each smallButton In smallButtons
                smallColumn.Controls.Add(smallButton)
            Next

            contentPanel.Controls.Add(smallColumn)
        End If

        Dim titleLabel As New Label() With {
            .Text = BilingualUi.T(title),
            .Dock = DockStyle.Bottom,
            .Height = 17,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = TextMuted,
            .Font = New Font("Segoe UI Semibold", 7.0F)
        }

        Dim separator As New Panel() With {
            .Dock = DockStyle.Right,
            .Width = 1,
            .BackColor = BorderColor
        }

        ' Docking runs from the last-added control, so the 1 px separator takes the full right
        ' edge, the title takes the bottom 17 px, and the content panel docks to the top of what
        ' remains.
        groupPanel.Controls.Add(contentPanel)
        groupPanel.Controls.Add(titleLabel)
        groupPanel.Controls.Add(separator)

        Return groupPanel
    End Function

    ''' <summary>
    ''' Compact 125x19 ribbon button with a 15 px icon, meant for the small column of
    ''' CreateNitroCommandGroup. The click simply invokes the given action.
    ''' </summary>
    Private Function CreateNitroSmallButton(glyph As String, caption As String, action As Action) As Button
        Dim smallButton As New Button() With {
            .Text = BilingualUi.T(caption),
            .Image = CreateRibbonMenuIcon(caption, glyph, Color.FromArgb(55, 64, 78), 15),
            .ImageAlign = ContentAlignment.MiddleLeft,
            .TextAlign = ContentAlignment.MiddleLeft,
            .TextImageRelation = TextImageRelation.ImageBeforeText,
            .Size = New Size(125, 19),
            .Margin = New Padding(0, 0, 0, 1),
            .Padding = New Padding(2, 0, 0, 0),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Transparent,
            .ForeColor = TextMain,
            .Font = New Font("Segoe UI", 7.2F),
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        smallButton.FlatAppearance.BorderSize = 0
        smallButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(237, 239, 243)
        smallButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 229, 234)
        AddHandler smallButton.Click, Sub(sender, e) action()

        Return smallButton
    End Function

    ''' <summary>
    ''' Shows an information box made of a bilingual prefix, the given feature name and a bilingual
    ''' suffix; nothing else happens.
    ''' </summary>
    Private Sub ShowPageLayoutFeature(featureName As String)
        MessageBox.Show(Me,
            BilingualUi.L("Chức năng ", "功能 ") & featureName &
            BilingualUi.L(" sẽ được xây dựng ở bước tiếp theo.", "将在下一步开发。"),
            "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Builds a group whose buttons flow left to right without wrapping. Width is each button's
    ''' width plus its horizontal margin, plus 14: three default 82 px command buttons with 1 px
    ''' margins give 3 × 84 + 14 = 266. With no buttons the group is 14 px wide.
    ''' </summary>
    Private Function CreateCommandGroup(title As String, ParamArray buttons() As Button) As Control
        Dim groupPanel As New Panel() With {
            .Height = 82,
            .Width = buttons.Sum(Function(b) b.Width + b.Margin.Horizontal) + 14,
            .Margin = New Padding(0, 0, 6, 0),
            .BackColor = Color.Transparent
        }

        Dim contentPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 63,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(2, 0, 2, 0),
            .BackColor = Color.Transparent
        }

        For Each groupButton In buttons
            contentPanel.Controls.Add(groupButton)
        Next

        Dim titleLabel As New Label() With {
            .Text = BilingualUi.T(title),
            .Dock = DockStyle.Bottom,
            .Height = 17,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = TextMuted,
            .Font = New Font("Segoe UI Semibold", 7.0F)
        }

        Dim separator As New Panel() With {
            .Dock = DockStyle.Right,
            .Width = 1,
            .BackColor = BorderColor
        }

        ' Same add order as in CreateNitroCommandGroup, so the separator spans the full height and
        ' the title sits under the content.
        groupPanel.Controls.Add(contentPanel)
        groupPanel.Controls.Add(titleLabel)
        groupPanel.Controls.Add(separator)

        Return groupPanel
    End Function

    ''' <summary>
    ''' Creates a large 82x60 ribbon button. The primary style wins over danger: primary gets a
    ''' white icon on an accent background, danger gets an accent icon and text, and anything else
    ''' gets a dark grey icon.
    ''' </summary>
    Private Function CreateCommandButton(glyph As String, caption As String, action As Action, Optional primary As Boolean = False, Optional danger As Boolean = False) As Button
        Dim iconColor = If(primary, Color.White, If(danger, Accent, Color.FromArgb(55, 64, 78)))

        ' AccessibleName uses the single-line translation with line breaks replaced by spaces,
        ' while the visible caption uses the stacked form.
        Dim commandButton As New RibbonCommandButton() With {
            .Caption = BilingualUi.TStacked(caption),
            .CommandImage = CreateRibbonMenuIcon(caption, glyph, iconColor, 26),
            .AccessibleName = BilingualUi.T(caption).Replace(Environment.NewLine, " "),
            .Size = New Size(82, 60),
            .Margin = New Padding(1),
            .Padding = Padding.Empty,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = If(primary, Accent, Color.Transparent),
            .ForeColor = If(primary, Color.White, If(danger, Accent, TextMain)),
            .Font = New Font("Segoe UI", 7.8F),
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        commandButton.FlatAppearance.BorderSize = 0
        commandButton.FlatAppearance.MouseOverBackColor = If(primary, AccentHover, Color.FromArgb(237, 239, 243))
        commandButton.FlatAppearance.MouseDownBackColor = If(primary, Color.FromArgb(165, 31, 27), Color.FromArgb(226, 229, 234))
        AddHandler commandButton.Click, Sub(sender, e) action()

        Return commandButton
    End Function

#End Region

End Class
End Namespace
