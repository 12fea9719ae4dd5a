' Builds the ribbon contents for editing text and for page layout in the main form.
' PopulateContextFormatRibbon picks a ribbon from what the active document view has selected. The
' text-format and page-layout builders clear _ribbonCommands and refill it inside one
' SuspendLayout/ResumeLayout pair, and pass it to BilingualUi.Apply before layout resumes. Each
' control sends its command through RunView as a lambda that receives the view.
' CreateEditTextFormattingGroup places the font, size and style controls at fixed pixel positions,
' and ReadDouble turns a typed size into a clamped number.
Imports DraviTec.Controls
Imports DraviTec.Services

Namespace Forms
Partial Public NotInheritable Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Returns an 80-pixel-high panel. A 61-pixel content area is docked to the top and a 17-pixel
    ''' caption to the bottom, which adds up to 78 and leaves 2 pixels spare. A 1-pixel separator
    ''' sits on the right edge. The initial font and size come from the selected text object when
    ''' there is one.
    ''' </summary>
    Private Function CreateEditTextFormattingGroup() As Control
        Dim group As New Panel With {
            .Height = 80,
            .Width = 660,
            .Margin = New Padding(0, 0, 6, 0),
            .BackColor = Color.Transparent
        }
        Dim content As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 61,
            .BackColor = Color.Transparent
        }
        Dim fontCombo As New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Location = New Point(4, 2),
            .Size = New Size(150, 25),
            .Font = New Font("Segoe UI", 8.5F)
        }

        ' Enumerating the installed font families can throw. The catch fills the combo with a
        ' fixed list instead, so it is not left empty.
        Try
            For Each family In FontFamily.Families
                fontCombo.Items.Add(family.Name)
            Next
        Catch
            fontCombo.Items.AddRange(New Object() {
                "Arial", "Calibri", "Segoe UI", "Microsoft JhengHei", "PMingLiU", "MingLiU",
                "Microsoft YaHei", "SimSun", "Tahoma", "Times New Roman", "Verdana"
            })
        End Try

        Dim view = ActiveDocumentView
        ' With no view, or no selected text object, the combo starts at Calibri.
        Dim currentFont = If(view IsNot Nothing AndAlso view.HasSelectedTextObject, view.SelectedTextFontName, "Calibri")
        ' A font that is not among the listed families is appended, so a selection whose font is
        ' not installed still shows its real name.
        If Not String.IsNullOrWhiteSpace(currentFont) AndAlso Not fontCombo.Items.Contains(currentFont) Then
            fontCombo.Items.Add(currentFont)
        End If
        ' Selection falls back in order: the current font, then Calibri, then Arial, then the
        ' first item. If the list is empty, nothing is selected.
        If Not String.IsNullOrWhiteSpace(currentFont) AndAlso fontCombo.Items.Contains(currentFont) Then
            fontCombo.SelectedItem = currentFont
        ElseIf fontCombo.Items.Contains("Calibri") Then
            fontCombo.SelectedItem = "Calibri"
        ElseIf fontCombo.Items.Contains("Arial") Then
            fontCombo.SelectedItem = "Arial"
        ElseIf fontCombo.Items.Count > 0 Then
            fontCombo.SelectedIndex = 0
        End If
        ' SelectionChangeCommitted is raised only for user choices, not for the SelectedItem
        ' assignments above. Building the ribbon therefore does not reapply the font.
        AddHandler fontCombo.SelectionChangeCommitted, Sub(sender, e) RunView(Sub(v) v.ApplySelectedTextFont(CStr(fontCombo.SelectedItem)))

        ' DropDown style lets the user type sizes that are not in the list. The "0.#" format shows
        ' at most one decimal, so 11.0 displays as "11".
        Dim sizeCombo As New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDown,
            .Location = New Point(160, 2),
            .Size = New Size(55, 25),
            .Font = New Font("Segoe UI", 8.5F),
            .Text = If(view IsNot Nothing AndAlso view.HasSelectedTextObject,
                       view.SelectedTextFontSize.ToString("0.#"),
                       "12")
        }
        sizeCombo.Items.AddRange(New Object() {"6", "8", "9", "10", "11", "12", "14", "16", "18", "20", "24", "28", "32", "36", "48", "72", "96"})
        ' Reads the text when the size is applied, not when it is built. The value is clamped to 1
        ' through 1000. For example, "2000" applies 1000, and "abc" reapplies the selection's
        ' current size through the fallback.
        Dim applySize As Action = Sub() RunView(Sub(v) v.ApplySelectedTextSize(ReadDouble(sizeCombo.Text, 1, 1000, v.SelectedTextFontSize)))
        AddHandler sizeCombo.SelectionChangeCommitted, Sub(sender, e) applySize()
        ' Enter commits a typed size. SuppressKeyPress keeps the key from being passed on to the
        ' combo box.
        AddHandler sizeCombo.KeyDown, Sub(sender, e)
                                          If e.KeyCode = Keys.Enter Then
                                              applySize()
                                              e.SuppressKeyPress = True
                                          End If
                                      End Sub

        ' Buttons sit in two rows at y=2 and y=31, each 25 pixels tall. Each button's x is the
        ' previous x plus its width plus 3, for example 221+38+3=262.
        Dim increase = CreateEditMiniButton("A↑", New Point(221, 2), 38, Sub() RunView(Sub(v) v.IncreaseSelectedTextSize()), New Font("Segoe UI Semibold", 8.5F))
        Dim decrease = CreateEditMiniButton("A↓", New Point(262, 2), 38, Sub() RunView(Sub(v) v.DecreaseSelectedTextSize()), New Font("Segoe UI Semibold", 8.5F))
        Dim cycleCase = CreateEditMiniButton("Aa⌄", New Point(303, 2), 45, Sub() RunView(Sub(v) v.CycleSelectedTextCase()), New Font("Segoe UI", 8.3F))
        Dim clearFormat = CreateEditMiniButton("A⌫", New Point(351, 2), 42, Sub() RunView(Sub(v) v.ClearSelectedTextFormatting()), New Font("Segoe UI", 8.3F))
        Dim bold = CreateEditMiniButton("B", New Point(4, 31), 32, Sub() RunView(Sub(v) v.ToggleSelectedTextBold()), New Font("Segoe UI", 9.0F, FontStyle.Bold))
        Dim italic = CreateEditMiniButton("I", New Point(39, 31), 32, Sub() RunView(Sub(v) v.ToggleSelectedTextItalic()), New Font("Segoe UI", 9.0F, FontStyle.Italic))
        Dim underline = CreateEditMiniButton("U", New Point(74, 31), 32, Sub() RunView(Sub(v) v.ToggleSelectedTextUnderline()), New Font("Segoe UI", 9.0F, FontStyle.Underline))
        Dim strikeout = CreateEditMiniButton("abc", New Point(109, 31), 44, Sub() RunView(Sub(v) v.ToggleSelectedTextStrikeout()), New Font("Segoe UI", 8.0F, FontStyle.Strikeout))
        Dim subscript = CreateEditMiniButton("x₂", New Point(156, 31), 38, Sub() RunView(Sub(v) v.ApplySelectedTextSubscript()), New Font("Segoe UI", 9.0F))
        Dim superscript = CreateEditMiniButton("x²", New Point(197, 31), 38, Sub() RunView(Sub(v) v.ApplySelectedTextSuperscript()), New Font("Segoe UI", 9.0F))
        Dim textColor = CreateEditMiniButton("A▾", New Point(238, 31), 42,
            Sub()
                ' The dialog always opens at black rather than at the selection's colour. Only OK
                ' applies a colour; Cancel leaves the text unchanged.
                Using dialog As New ColorDialog With {.FullOpen = True, .Color = Color.Black}
                    If dialog.ShowDialog(Me) = DialogResult.OK Then
                        RunView(Sub(v) v.ApplySelectedTextColor(dialog.Color))
                    End If
                End Using
            End Sub, New Font("Segoe UI Semibold", 9.0F))

        ' The hint spans x=405 to 645, which fits inside the 660-pixel group width.
        Dim editLabel As New Label With {
            .Text = BilingualUi.L("Double-click văn bản để sửa nội dung", "双击文本以编辑内容"),
            .Location = New Point(405, 5),
            .Size = New Size(240, 48),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = TextMuted,
            .Font = New Font("Segoe UI", 8.0F)
        }

        content.Controls.Add(fontCombo)
        content.Controls.Add(sizeCombo)
        content.Controls.Add(increase)
        content.Controls.Add(decrease)
        content.Controls.Add(cycleCase)
        content.Controls.Add(clearFormat)
        content.Controls.Add(bold)
        content.Controls.Add(italic)
        content.Controls.Add(underline)
        content.Controls.Add(strikeout)
        content.Controls.Add(subscript)
        content.Controls.Add(superscript)
        content.Controls.Add(textColor)
        content.Controls.Add(editLabel)

        Dim footer As New Label With {
            .Text = BilingualUi.L("PHÔNG CHỮ / SỬA VĂN BẢN", "字体 / 编辑文本"),
            .Dock = DockStyle.Bottom,
            .Height = 17,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = TextMuted,
            .Font = New Font("Segoe UI Semibold", 7.0F)
        }
        Dim separator As New Panel With {
            .Dock = DockStyle.Right,
            .Width = 1,
            .BackColor = BorderColor
        }
        group.Controls.Add(content)
        group.Controls.Add(footer)
        group.Controls.Add(separator)
        Return group
    End Function

    ''' <summary>
    ''' Every mini button is 25 pixels tall with only the width varying. The Click handler ignores
    ''' sender and event arguments and just invokes the given action. TabStop is off, so keyboard
    ''' focus does not move onto the ribbon buttons.
    ''' </summary>
    Private Function CreateEditMiniButton(caption As String, location As Point, width As Integer, action As Action, buttonFont As Font) As Button
        Dim button As New Button With {
            .Text = caption,
            .Location = location,
            .Size = New Size(width, 25),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Transparent,
            .ForeColor = TextMain,
            .Font = buttonFont,
            .Cursor = Cursors.Hand,
            .TabStop = False,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        button.FlatAppearance.BorderColor = BorderColor
        button.FlatAppearance.BorderSize = 1
        ' Fixed hover and pressed shades stand in for the transparent back colour, which gives no
        ' feedback of its own.
        button.FlatAppearance.MouseOverBackColor = Color.FromArgb(237, 239, 243)
        button.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 229, 234)
        AddHandler button.Click, Sub() action()
        Return button
    End Function

    ''' <summary>
    ''' Does nothing when the ribbon container is absent. Otherwise it rebuilds four groups: Pages,
    ''' Page Marks, Navigation and Document. Insert calls ShowPageInsertMenu directly, while every
    ''' other command goes through RunView.
    ''' </summary>
    Private Sub PopulatePageLayoutRibbon()
        If _ribbonCommands Is Nothing Then Return
        ' Suspending layout keeps the Clear and each Add from triggering a separate layout pass.
        ' ResumeLayout(True) then lays out everything once.
        _ribbonCommands.SuspendLayout()
        _ribbonCommands.Controls.Clear()
        _ribbonCommands.Controls.Add(CreateNitroCommandGroup("Pages",
            New Button() {
                CreateCommandButton("▣", "Insert", AddressOf ShowPageInsertMenu, False, False),
                CreateCommandButton("↷", "Rotate", Sub() RunView(Sub(v) v.RotateCurrent(True)), False, False),
                CreateCommandButton("♲", "Delete", Sub() RunView(Sub(v) v.DeleteCurrentPage()), False, True),
                CreateCommandButton("⌗", "Crop", Sub() RunView(Sub(v) v.ShowPageMarginsDialog()), False, False),
                CreateCommandButton("↘", "Thu nội" & Environment.NewLine & "dung", Sub() RunView(Sub(v) v.StartPageContentScaleMode()), False, False),
                CreateCommandButton("A4", "Set Page" & Environment.NewLine & "Size", Sub() RunView(Sub(v) v.ShowPageSizeDialog()), False, False)
            },
            New Button() {
                CreateNitroSmallButton("⇧", "Extract", Sub() RunView(Sub(v) v.ExtractSelectedPagesDialog())),
                CreateNitroSmallButton("⇄", "Replace", Sub() RunView(Sub(v) v.ReplaceSelectedPagesDialog())),
                CreateNitroSmallButton("✂", "Split", Sub() RunView(Sub(v) v.SplitDocumentDialog()))
            }))
        _ribbonCommands.Controls.Add(CreateNitroCommandGroup("Page Marks",
            New Button() {
                CreateCommandButton("▤", "Header &" & Environment.NewLine & "Footer", Sub() RunView(Sub(v) v.HeaderFooterDialog()), False, False),
                CreateCommandButton("A", "Dấu mờ", Sub() RunView(Sub(v) v.WatermarkDialog()), False, False),
                CreateCommandButton("1", "Bates" & Environment.NewLine & "Number", Sub() RunView(Sub(v) v.BatesNumberDialog()), False, False)
            }, Nothing))
        _ribbonCommands.Controls.Add(CreateNitroCommandGroup("Navigation",
            New Button() {
                CreateCommandButton("▯", "Bookmark", Sub() RunView(Sub(v) v.BookmarkDialog()), False, False),
                CreateCommandButton("∞", "Link", Sub() RunView(Sub(v) v.WebLinkDialog()), False, False)
            }, Nothing))
        _ribbonCommands.Controls.Add(CreateNitroCommandGroup("Document",
            New Button() {
                CreateCommandButton("◇", "Auto" & Environment.NewLine & "De-skew", Sub() RunView(Sub(v) v.AutoDeskewDialog()), False, False)
            }, Nothing))
        BilingualUi.Apply(_ribbonCommands)
        _ribbonCommands.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Order sets priority: image first, then shape or stamp, then plain text, then the default
    ''' ribbon. A stamp that is also a text object gets the shape/stamp ribbon, because that test
    ''' runs before the text test.
    ''' </summary>
    Private Sub PopulateContextFormatRibbon()
        Dim view = ActiveDocumentView
        If view Is Nothing Then
            PopulateDefaultRibbon()
            Return
        End If

        If view.HasSelectedImage Then
            PopulateImageFormatRibbon()
        ElseIf view.HasSelectedShape OrElse view.SelectedTextIsStamp Then
            PopulateShapeStampFormatRibbon()
        ElseIf view.HasSelectedTextObject Then
            PopulateTextFormatRibbon()
        Else
            PopulateDefaultRibbon()
        End If
    End Sub

    ''' <summary>
    ''' Builds the ribbon for a selected non-stamp text object: the formatting group, alignment
    ''' buttons and text-edit buttons.
    ''' </summary>
    Private Sub PopulateTextFormatRibbon()
        If _ribbonCommands Is Nothing Then Return
        Dim view = ActiveDocumentView
        ' Rechecks the selection because the alignment buttons call this method again after
        ' running their command. Stamps are excluded to match the priority in
        ' PopulateContextFormatRibbon. If the selection is gone, the default ribbon is shown
        ' instead.
        If view Is Nothing OrElse Not view.HasSelectedTextObject OrElse view.SelectedTextIsStamp Then
            PopulateDefaultRibbon()
            Return
        End If
        _ribbonCommands.SuspendLayout()
        _ribbonCommands.Controls.Clear()
        _ribbonCommands.Controls.Add(CreateEditTextFormattingGroup())
        _ribbonCommands.Controls.Add(CreateCommandGroup(BilingualUi.L("CĂN LỀ", "对齐"),
            New Button() {
                CreateCommandButton("≡", BilingualUi.L("Căn trái", "左对齐"),
                    Sub()
                        RunView(Sub(v) v.ApplySelectedTextAlignment("Left"))
                        ' Rebuilding after the alignment change creates fresh combos, which reread
                        ' the font and size from the current selection.
                        PopulateTextFormatRibbon()
                    End Sub, False, False),
                CreateCommandButton("≣", BilingualUi.L("Căn giữa", "居中"),
                    Sub()
                        RunView(Sub(v) v.ApplySelectedTextAlignment("Center"))
                        PopulateTextFormatRibbon()
                    End Sub, False, False),
                CreateCommandButton("≡", BilingualUi.L("Căn phải", "右对齐"),
                    Sub()
                        RunView(Sub(v) v.ApplySelectedTextAlignment("Right"))
                        PopulateTextFormatRibbon()
                    End Sub, False, False)
            }))
        ' The resize button changes nothing in the document. It only writes instructions to the
        ' status label, since resizing is done by dragging handles in the view.
        _ribbonCommands.Controls.Add(CreateCommandGroup(BilingualUi.L("VĂN BẢN", "文本"),
            New Button() {
                CreateCommandButton("T", BilingualUi.L("Sửa nội dung", "编辑内容"), Sub() RunView(Sub(v) v.BeginEditSelectedText()), False, False),
                CreateCommandButton("↔", BilingualUi.L("Kéo / đổi" & Environment.NewLine & "kích thước", "拖动 /" & Environment.NewLine & "调整大小"), Sub() _statusLabel.Text = BilingualUi.L("Kéo các nút vuông quanh Text để đổi kích thước; kéo giữa khung để di chuyển.", "拖动文本框周围的控制点可调整大小；拖动框内可移动。"), False, False)
            }))
        BilingualUi.Apply(_ribbonCommands)
        _ribbonCommands.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' The typed number, in the current or the invariant culture, clamped to min..max; the
    ''' fallback when it does not parse.
    ''' </summary>
    Private Shared Function ReadDouble(text As String, min As Double, max As Double, fallback As Double) As Double
        Dim value As Double
        ' Tries the current culture first and the invariant culture second. NumberStyles.Float has
        ' no thousands separator, so under a comma-decimal culture "10.5" fails the first parse
        ' and yields 10.5 from the invariant one, while "10,5" parses in the first.
        If Not Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, value) AndAlso
           Not Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then
            ' The fallback is returned as given, without clamping.
            Return fallback
        End If
        ' Clamps into min..max. For example, with 1..1000, an input of 0.5 becomes 1 and 5000
        ' becomes 1000.
        Return Math.Max(min, Math.Min(max, value))
    End Function
End Class
End Namespace
