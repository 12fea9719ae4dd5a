' Builds the contextual ribbon for formatting a selected shape, stamp or image in the active
' PdfDocumentView, and lays out the tabbed document area, the status bar and the empty-state start
' card. Each ribbon builder clears _ribbonCommands and refills it with command groups. When
' nothing suitable is selected, it falls back to PopulateDefaultRibbon. Buttons, popup menus and
' dialogs apply their change through RunView and then rebuild the ribbon, so captions such as line
' width, rotation, lock state and opacity show current values. BuildDocumentArea builds the empty
' state before hosting it, and BuildEmptyState ends by filling the recent-files list.
Imports System.Drawing.Drawing2D
Imports PdfiumViewer
Imports DraviTec.Controls
Imports DraviTec.Services

Namespace Forms

Partial Public NotInheritable Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Rebuilds the ribbon for the current selection and is re-run after every format action so
    ''' captions stay current. A stamp gets one fixed four-button group. A shape gets four groups
    ''' whose buttons depend on the view's capability flags.
    ''' </summary>
    Private Sub PopulateShapeStampFormatRibbon()
        ' Until the ribbon container exists there is nothing to fill.
        If _ribbonCommands Is Nothing Then Return
        Dim view As PdfDocumentView = Me.ActiveDocumentView
        ' With neither a shape nor a stamp selected, the default ribbon is shown instead, so
        ' calling this after a deselect is harmless.
        If view Is Nothing OrElse (Not view.HasSelectedShape AndAlso Not view.SelectedTextIsStamp) Then
            Me.PopulateDefaultRibbon()
            Return
        End If

        ' Paired with ResumeLayout(True) at the end, which both branches reach, so the whole
        ' rebuild lays out once.
        _ribbonCommands.SuspendLayout()
        _ribbonCommands.Controls.Clear()
        ' The stamp test comes first: a stamp gets border colour, width, style and corner radius,
        ' but no fill, type, size or rotation buttons.
        If view.SelectedTextIsStamp Then
            _ribbonCommands.Controls.Add(CreateCommandGroup(BilingualUi.L("STAMP", "印章"), New Button() {
                CreateCommandButton("■", BilingualUi.L("Màu viền", "边框颜色"), AddressOf ShowSelectedShapeBorderColorDialog, False, False),
                CreateCommandButton("↕", BilingualUi.L("Độ dày", "线宽"), AddressOf ShowSelectedLineWidthMenu, False, False),
                CreateCommandButton("┄", BilingualUi.L("Kiểu nét", "线型"), AddressOf ShowSelectedLineStyleMenu, False, False),
                CreateCommandButton("⌒", BilingualUi.L("Bo góc", "圆角"), AddressOf ShowSelectedCornerRadiusMenu, False, False)
            }))
        Else
            ' Border colour is always offered; fill colour and clearing the fill are added only
            ' when the shape can take a fill.
            Dim colorButtons As New List(Of Button) From {
                CreateCommandButton("□", BilingualUi.L("Màu viền", "边框颜色"), AddressOf ShowSelectedShapeBorderColorDialog, False, False)
            }
            If view.SelectedShapeCanFill Then
                colorButtons.Add(CreateCommandButton("■", BilingualUi.L("Màu nền", "填充颜色"), AddressOf ShowSelectedShapeFillColorDialog, False, False))
                ' Clearing the fill rebuilds the ribbon afterwards, like every other shape action
                ' here.
                colorButtons.Add(CreateCommandButton("×", BilingualUi.L("Không nền", "无填充"), Sub()
                                                                                                Me.RunView(Sub(v) v.ClearSelectedFillColor())
                                                                                                PopulateShapeStampFormatRibbon()
                                                                                            End Sub, False, False))
            End If
            _ribbonCommands.Controls.Add(CreateCommandGroup(BilingualUi.L("MÀU SẮC", "颜色"), colorButtons.ToArray()))

            ' The width caption uses the "0.#" format, so a width of 2 reads "2 pt" and 1.5 reads
            ' "1.5 pt".
            Dim borderButtons As New List(Of Button) From {
                CreateCommandButton("↕", view.SelectedFormatWidth.ToString("0.#") & " pt" & Environment.NewLine & BilingualUi.L("Độ dày", "线宽"), AddressOf ShowSelectedLineWidthMenu, False, False),
                CreateCommandButton("┄", BilingualUi.L("Kiểu nét", "线型"), AddressOf ShowSelectedLineStyleMenu, False, False)
            }
            ' Corner radius is offered only when the shape type is "Rectangle", compared without
            ' regard to case.
            If String.Equals(view.SelectedShapeType, "Rectangle", StringComparison.OrdinalIgnoreCase) Then
                borderButtons.Add(CreateCommandButton("⌒", BilingualUi.L("Bo góc", "圆角"), AddressOf ShowSelectedCornerRadiusMenu, False, False))
            End If
            _ribbonCommands.Controls.Add(CreateCommandGroup(BilingualUi.L("VIỀN / NÉT", "边框 / 线条"), borderButtons.ToArray()))

            ' The type button depends on SelectedShapeCanChangeType, but the size button is always
            ' added, so this group is never empty.
            Dim shapeButtons As New List(Of Button)
            If view.SelectedShapeCanChangeType Then
                shapeButtons.Add(CreateCommandButton("◇", BilingualUi.L("Kiểu dáng", "形状"), AddressOf ShowSelectedShapeTypeMenu, False, False))
            End If
            shapeButtons.Add(CreateCommandButton("↔", BilingualUi.L("Kích thước", "尺寸"), AddressOf ShowSelectedShapeSizeDialog, False, False))
            _ribbonCommands.Controls.Add(CreateCommandGroup(BilingualUi.L("KIỂU / KÍCH THƯỚC", "形状 / 尺寸"), shapeButtons.ToArray()))

            ' The arrow buttons rotate by 15 degrees relative to the current angle. The middle
            ' button's caption is the rotation rounded by CInt, so 37.6 shows "38°". Deleting
            ' switches to the default ribbon rather than rebuilding, because no selection remains.
            _ribbonCommands.Controls.Add(CreateCommandGroup(BilingualUi.L("XOAY / ĐỐI TƯỢNG", "旋转 / 对象"), New Button() {
                CreateCommandButton("↶", BilingualUi.L("Xoay trái", "向左旋转"), Sub()
                                                                               Me.RunView(Sub(v) v.RotateSelectedShape(-15))
                                                                               PopulateShapeStampFormatRibbon()
                                                                           End Sub, False, False),
                CreateCommandButton("↷", BilingualUi.L("Xoay phải", "向右旋转"), Sub()
                                                                               Me.RunView(Sub(v) v.RotateSelectedShape(15))
                                                                               PopulateShapeStampFormatRibbon()
                                                                           End Sub, False, False),
                CreateCommandButton(CInt(view.SelectedShapeRotation).ToString() & "°", BilingualUi.L("Góc xoay", "旋转角度"), AddressOf ShowSelectedShapeRotationMenu, False, False),
                CreateCommandButton("🗑", BilingualUi.L("Xóa", "删除"), Sub()
                                                                      Me.RunView(Sub(v) v.DeleteSelectedShape())
                                                                      Me.PopulateDefaultRibbon()
                                                                  End Sub, False, False)
            }))
        End If
        ' Applied once to the whole container after every group has been added.
        BilingualUi.Apply(_ribbonCommands)
        _ribbonCommands.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Opens on the selection's border colour; for a stamp the text takes the colour too.
    ''' </summary>
    Private Sub ShowSelectedShapeBorderColorDialog()
        Dim view As PdfDocumentView = Me.ActiveDocumentView
        ' Same guard as the ribbon: a shape or a stamp must be selected.
        If view Is Nothing OrElse Not (view.HasSelectedShape OrElse view.SelectedTextIsStamp) Then Return
        Using picker As New ColorDialog()
            picker.FullOpen = True
            ' The picker opens on the selection's current format colour.
            picker.Color = view.SelectedFormatColor
            ' Cancelling returns from inside the Using block: the dialog is still disposed, but
            ' nothing is applied and the ribbon is not rebuilt.
            If picker.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The colour is copied into a local so the lambda handed to RunView uses the chosen
            ' value.
            Dim selectedColor As Color = picker.Color
            Me.RunView(Sub(v) v.ApplySelectedFormatColor(selectedColor))
        End Using
        ' The rebuild runs after the Using block, once the dialog is disposed.
        PopulateShapeStampFormatRibbon()
    End Sub

    Private Sub ShowSelectedShapeFillColorDialog()
        Dim view As PdfDocumentView = Me.ActiveDocumentView
        ' Fill also requires a selected shape that can take a fill; stamps are excluded.
        If view Is Nothing OrElse Not view.HasSelectedShape OrElse Not view.SelectedShapeCanFill Then Return
        Using picker As New ColorDialog()
            picker.FullOpen = True
            ' A fill with alpha 0, such as one left by "no fill", opens the picker on white
            ' instead.
            picker.Color = If(view.SelectedFillColor.A = 0, Color.White, view.SelectedFillColor)
            If picker.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim selectedColor As Color = picker.Color
            Me.RunView(Sub(v) v.ApplySelectedFillColor(selectedColor))
        End Using
        PopulateShapeStampFormatRibbon()
    End Sub

    ''' <summary>
    ''' Lists the four shape types in a popup, ticks the current one, and applies the clicked type.
    ''' </summary>
    Private Sub ShowSelectedShapeTypeMenu()
        Dim view As PdfDocumentView = Me.ActiveDocumentView
        If view Is Nothing OrElse Not view.HasSelectedShape OrElse Not view.SelectedShapeCanChangeType Then Return
        Dim popup As New ContextMenuStrip()
        ' Keys are the type names passed to ApplySelectedShapeType and compared with
        ' SelectedShapeType; values are the menu captions.
        Dim shapeTypes As New Dictionary(Of String, String) From {
            {"Rectangle", "▭  Hình chữ nhật"},
            {"Ellipse", "○  Hình elip"},
            {"Line", "／  Đường thẳng"},
            {"Arrow", "→  Mũi tên"}
        }
        For Each item As KeyValuePair(Of String, String) In shapeTypes
            ' Items.Add with text creates a menu item, cast here so Tag and Checked can be set.
            Dim menuItem As ToolStripMenuItem = CType(popup.Items.Add(item.Value), ToolStripMenuItem)
            ' The key travels in Tag, so the shared click handler reads the type from the sender.
            menuItem.Tag = item.Key
            ' The current type is ticked with a case-insensitive match.
            menuItem.Checked = String.Equals(view.SelectedShapeType, item.Key, StringComparison.OrdinalIgnoreCase)
            AddHandler menuItem.Click, Sub(sender, e)
                                           Dim selected As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
                                           If selected Is Nothing Then Return
                                           Dim selectedType As String = Convert.ToString(selected.Tag)
                                           Me.RunView(Sub(v) v.ApplySelectedShapeType(selectedType))
                                           PopulateShapeStampFormatRibbon()
                                       End Sub
        Next
        BilingualUi.Apply(popup)
        ' The popup appears at the mouse position.
        popup.Show(Cursor.Position)
    End Sub

    ''' <summary>
    ''' Shows a modal dialog for the shape's width and height in millimetres, with an optional
    ''' keep-ratio flag, and applies the values on OK.
    ''' </summary>
    Private Sub ShowSelectedShapeSizeDialog()
        Dim view As PdfDocumentView = Me.ActiveDocumentView
        If view Is Nothing OrElse Not view.HasSelectedShape Then Return
        Using dialog As New Form()
            dialog.Text = BilingualUi.L("Kích thước Shape / Drawing", "Shape / Drawing 尺寸")
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.MaximizeBox = False
            dialog.MinimizeBox = False
            dialog.ShowInTaskbar = False
            dialog.ClientSize = New Size(390, 205)
            dialog.Font = Me.Font

            Dim widthLabel As New Label() With {.Text = BilingualUi.L("Chiều rộng (mm):", "宽度 (mm)："), .Location = New Point(24, 27), .AutoSize = True}
            ' Both inputs accept 0.1 to 5000 mm with one decimal place and a step of 1.
            Dim widthInput As New NumericUpDown() With {.Location = New Point(185, 23), .Width = 165, .DecimalPlaces = 1, .Minimum = 0.1D, .Maximum = 5000D, .Increment = 1D}
            Dim heightLabel As New Label() With {.Text = BilingualUi.L("Chiều cao (mm):", "高度 (mm)："), .Location = New Point(24, 68), .AutoSize = True}
            Dim heightInput As New NumericUpDown() With {.Location = New Point(185, 64), .Width = 165, .DecimalPlaces = 1, .Minimum = 0.1D, .Maximum = 5000D, .Increment = 1D}
            Dim keepRatio As New CheckBox() With {.Text = BilingualUi.L("Giữ tỷ lệ", "保持比例"), .Location = New Point(185, 104), .AutoSize = True}
            Dim noteLabel As New Label() With {.Text = BilingualUi.L("Kích thước được tính theo trang PDF, không phụ thuộc mức Zoom.", "尺寸按 PDF 页面计算，不受缩放比例影响。"), .Location = New Point(24, 133), .Size = New Size(335, 34), .ForeColor = TextMuted}

            ' Values are clamped into the inputs' range first, because NumericUpDown.Value throws
            ' when given a value outside Minimum–Maximum. For example, a 0.02 mm width shows as
            ' 0.1, and 6000 shows as 5000.
            Dim safeWidth As Decimal = CDec(Math.Max(0.1, Math.Min(5000.0, view.SelectedShapeWidthMm)))
            Dim safeHeight As Decimal = CDec(Math.Max(0.1, Math.Min(5000.0, view.SelectedShapeHeightMm)))
            widthInput.Value = safeWidth
            heightInput.Value = safeHeight

            Dim applyButton As New Button() With {.Text = BilingualUi.L("Áp dụng", "应用"), .DialogResult = DialogResult.OK, .Size = New Size(92, 31), .Location = New Point(168, 166)}
            Dim cancelDialogButton As New Button() With {.Text = BilingualUi.L("Hủy", "取消"), .DialogResult = DialogResult.Cancel, .Size = New Size(92, 31), .Location = New Point(266, 166)}
            ' The Accept and Cancel buttons below let Enter and Esc close the dialog with the
            ' matching result.
            dialog.Controls.AddRange(New Control() {widthLabel, widthInput, heightLabel, heightInput, keepRatio, noteLabel, applyButton, cancelDialogButton})
            dialog.AcceptButton = applyButton
            dialog.CancelButton = cancelDialogButton

            ' Any result other than OK leaves the shape unchanged and skips the rebuild.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Values are read into locals while the controls still exist, before the Using block
            ' disposes the dialog.
            Dim targetWidth As Double = CDbl(widthInput.Value)
            Dim targetHeight As Double = CDbl(heightInput.Value)
            Dim preserveRatio As Boolean = keepRatio.Checked
            Me.RunView(Sub(v) v.ApplySelectedShapeSizeMm(targetWidth, targetHeight, preserveRatio))
        End Using
        PopulateShapeStampFormatRibbon()
    End Sub


    ''' <summary>
    ''' Offers preset absolute angles from -180 to 180. Unlike the ±15 ribbon buttons, which rotate
    ''' relative to the current angle, these set the angle directly.
    ''' </summary>
    Private Sub ShowSelectedShapeRotationMenu()
        Dim popup As New ContextMenuStrip()
        For Each angle As Double In {-180, -90, -45, -30, -15, 0, 15, 30, 45, 90, 180}
            ' Each menu handler keeps its own copy of the angle.
            Dim capturedAngle As Double = angle
            ' Captions use the "0" format, so 45 reads "45°".
            popup.Items.Add(capturedAngle.ToString("0") & "°", Nothing, Sub()
                                                                            Me.RunView(Sub(view) view.ApplySelectedShapeRotation(capturedAngle))
                                                                            PopulateShapeStampFormatRibbon()
                                                                        End Sub)
        Next
        BilingualUi.Apply(popup)
        popup.Show(Cursor.Position)
    End Sub

    ''' <summary>
    ''' Offers twelve preset line widths from 0.5 to 20 pt. Each item applies its width and rebuilds
    ''' the ribbon so the width caption updates.
    ''' </summary>
    Private Sub ShowSelectedLineWidthMenu()
        Dim popup As New ContextMenuStrip()
        For Each lineWidth As Double In {0.5, 1, 1.5, 2, 3, 4, 6, 8, 10, 12, 16, 20}
            Dim capturedWidth As Double = lineWidth
            ' The "0.#" format makes 0.5 read "0.5 pt" and 3 read "3 pt".
            popup.Items.Add(capturedWidth.ToString("0.#") & " pt", Nothing, Sub()
                                                                                Me.RunView(Sub(view) view.ApplySelectedFormatWidth(capturedWidth))
                                                                                PopulateShapeStampFormatRibbon()
                                                                            End Sub)
        Next
        BilingualUi.Apply(popup)
        popup.Show(Cursor.Position)
    End Sub

    ''' <summary>
    ''' Offers preset corner radii. A radius of 0 is captioned as no rounding; the others are shown
    ''' in px.
    ''' </summary>
    Private Sub ShowSelectedCornerRadiusMenu()
        Dim popup As New ContextMenuStrip()
        For Each radius As Double In {0, 4, 8, 12, 18, 24, 36}
            Dim capturedRadius As Double = radius
            ' The test uses <= 0, so only the 0 entry in this list gets the no-rounding caption.
            Dim caption As String = If(capturedRadius <= 0, "Không bo góc", capturedRadius.ToString("0") & " px")
            popup.Items.Add(caption, Nothing, Sub()
                                                  Me.RunView(Sub(view) view.ApplySelectedCornerRadius(capturedRadius))
                                                  PopulateShapeStampFormatRibbon()
                                              End Sub)
        Next
        BilingualUi.Apply(popup)
        popup.Show(Cursor.Position)
    End Sub

    ''' <summary>
    ''' Offers four line styles by name. Unlike the other menus, the items do not rebuild the ribbon
    ''' themselves; the Closed handler does.
    ''' </summary>
    Private Sub ShowSelectedLineStyleMenu()
        Dim popup As New ContextMenuStrip()
        ' The strings passed to ApplySelectedFormatStyle are the style names Solid, Dash, Dot and
        ' DashDot.
        popup.Items.Add("────  Liền", Nothing, Sub() Me.RunView(Sub(view) view.ApplySelectedFormatStyle("Solid")))
        popup.Items.Add("- - -  Đứt", Nothing, Sub() Me.RunView(Sub(view) view.ApplySelectedFormatStyle("Dash")))
        popup.Items.Add("·····  Chấm", Nothing, Sub() Me.RunView(Sub(view) view.ApplySelectedFormatStyle("Dot")))
        popup.Items.Add("-·-·-  Gạch chấm", Nothing, Sub() Me.RunView(Sub(view) view.ApplySelectedFormatStyle("DashDot")))
        ' Closed fires however the popup is dismissed, so the ribbon is rebuilt and the view
        ' refocused even when no style was chosen.
        AddHandler popup.Closed, Sub()
                                     PopulateShapeStampFormatRibbon()
                                     ' The active view is checked again because it may be gone by
                                     ' the time the popup closes.
                                     If Me.ActiveDocumentView IsNot Nothing Then
                                         Me.ActiveDocumentView.Focus()
                                     End If
                                 End Sub
        BilingualUi.Apply(popup)
        popup.Show(Cursor.Position)
    End Sub


    ''' <summary>
    ''' Builds a four-group ribbon for a selected image, or falls back to the default ribbon when no
    ''' image is selected. Only the actions that change a caption or the image state (background
    ''' removal, lock toggle, opacity) rebuild the ribbon afterwards.
    ''' </summary>
    Private Sub PopulateImageFormatRibbon()
        If _ribbonCommands Is Nothing Then Return
        Dim view As PdfDocumentView = Me.ActiveDocumentView
        If view Is Nothing OrElse Not view.HasSelectedImage Then
            Me.PopulateDefaultRibbon()
            Return
        End If
        ' The same SuspendLayout/ResumeLayout pairing as the shape ribbon batches this rebuild.
        _ribbonCommands.SuspendLayout()
        _ribbonCommands.Controls.Clear()

        ' The lock button's icon and caption come from SelectedImageIsLocked, and the toggle
        ' rebuilds the ribbon so the button flips to the opposite action.
        _ribbonCommands.Controls.Add(CreateCommandGroup("ẢNH", New Button() {
            CreateCommandButton("BG×", "Xóa phông", Sub()
                                                       Me.RunView(Sub(v) v.RemoveSelectedImageBackground())
                                                       PopulateImageFormatRibbon()
                                                   End Sub, False, False),
            CreateCommandButton("↶", "Xoay trái", Sub() Me.RunView(Sub(v) v.RotateSelectedImage(False)), False, False),
            CreateCommandButton("↷", "Xoay phải", Sub() Me.RunView(Sub(v) v.RotateSelectedImage(True)), False, False),
            CreateCommandButton(If(view.SelectedImageIsLocked, "🔓", "🔒"), If(view.SelectedImageIsLocked, "Mở khóa", "Khóa"), Sub()
                                                                                                                         Me.RunView(Sub(v) v.ToggleSelectedImageLock())
                                                                                                                         PopulateImageFormatRibbon()
                                                                                                                     End Sub, False, False)
        }))
        ' The layering group places the image above or below the page text.
        _ribbonCommands.Controls.Add(CreateCommandGroup("SẮP LỚP", New Button() {
            CreateCommandButton("↑T", "Trên chữ", Sub() Me.RunView(Sub(v) v.SetSelectedImageAboveText()), False, False),
            CreateCommandButton("↓T", "Dưới chữ", Sub() Me.RunView(Sub(v) v.SetSelectedImageBelowText()), False, False)
        }))
        ' Opacity is shown as a percentage, so 0.75 reads "75%". Each click cycles the value and
        ' rebuilds the ribbon to refresh the caption.
        _ribbonCommands.Controls.Add(CreateCommandGroup("HIỂN THỊ", New Button() {
            CreateCommandButton(CInt(view.SelectedImageOpacity * 100R).ToString() & "%", "Độ mờ", Sub()
                                                                                                       Me.RunView(Sub(v) v.CycleSelectedImageOpacity())
                                                                                                       PopulateImageFormatRibbon()
                                                                                                   End Sub, False, False)
        }))
        ' This is the only button here created with True as the last argument, and deleting does
        ' not rebuild the ribbon from this handler.
        _ribbonCommands.Controls.Add(CreateCommandGroup("XÓA", New Button() {
            CreateCommandButton("×", "Xóa ảnh", Sub() Me.RunView(Sub(v) v.DeleteSelectedImage()), False, True)
        }))
        BilingualUi.Apply(_ribbonCommands)
        _ribbonCommands.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Hosts the document tabs and the empty-state panel in one padded, fill-docked panel.
    ''' </summary>
    Private Function BuildDocumentArea() As Control
        Dim documentHost As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = WindowBack,
            .Padding = New Padding(8, 7, 8, 7)
        }

        _tabs.Dock = DockStyle.Fill
        ' With OwnerDrawFixed, the tab headers are painted by Tabs_DrawItem at a fixed size of 230
        ' by 32.
        _tabs.DrawMode = TabDrawMode.OwnerDrawFixed
        _tabs.ItemSize = New Size(230, 32)
        _tabs.SizeMode = TabSizeMode.Fixed
        _tabs.Padding = New Point(10, 4)
        _tabs.Font = New Font("Segoe UI", 8.9F)
        AddHandler _tabs.DrawItem, AddressOf Tabs_DrawItem
        AddHandler _tabs.MouseDown, AddressOf Tabs_MouseDown
        AddHandler _tabs.SelectedIndexChanged, AddressOf Tabs_SelectedIndexChanged

        ' The empty state must be built before _emptyPanel is added. UpdateDocumentAreaVisibility
        ' then runs once both children are in place.
        BuildEmptyState()
        documentHost.Controls.Add(_tabs)
        documentHost.Controls.Add(_emptyPanel)
        UpdateDocumentAreaVisibility()
        Return documentHost
    End Function

    ''' <summary>
    ''' Lays out the status text on the left and the page indicator on the right.
    ''' </summary>
    Private Function BuildStatusBar() As Control
        Dim bar As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = New Padding(12, 0, 12, 0)
        }
        AddHandler bar.Paint, Sub(sender, e)
                              End Sub
        _statusLabel.Text = BilingualUi.T("Sẵn sàng")
        _statusLabel.Dock = DockStyle.Fill
        _statusLabel.TextAlign = ContentAlignment.MiddleLeft
        _statusLabel.ForeColor = TextMuted
        _statusLabel.Font = New Font("Segoe UI", 8.7F)

        _pageLabel.Text = String.Empty
        _pageLabel.Dock = DockStyle.Right
        _pageLabel.Width = 150
        _pageLabel.TextAlign = ContentAlignment.MiddleRight
        _pageLabel.ForeColor = TextMain
        _pageLabel.Font = New Font("Segoe UI Semibold", 8.7F)

        ' Adding the fill-docked label first lets the right-docked page label claim its 150 px
        ' before the status label fills what is left.
        bar.Controls.Add(_statusLabel)
        bar.Controls.Add(_pageLabel)
        Return bar
    End Function

    ''' <summary>
    ''' Builds the start card with open and recent-file buttons and the recent-files list, and keeps
    ''' the card centred in _emptyPanel.
    ''' </summary>
    Private Sub BuildEmptyState()
        _emptyPanel.Dock = DockStyle.Fill
        _emptyPanel.BackColor = WindowBack

        Dim cardHost As New Panel() With {
            .Size = New Size(830, 430),
            .BackColor = Color.White,
            .Anchor = AnchorStyles.None
        }
        AddHandler cardHost.Paint, Sub(sender, e)
                                   End Sub
        ' Re-centres the card on every resize. Math.Max keeps it at 0 when the panel is smaller
        ' than the card; a 1000 by 600 panel places it at (85, 85).
        AddHandler _emptyPanel.Resize, Sub(sender, e)
                                           cardHost.Location = New Point(Math.Max(0, (_emptyPanel.ClientSize.Width - cardHost.Width) \ 2), Math.Max(0, (_emptyPanel.ClientSize.Height - cardHost.Height) \ 2))
                                       End Sub

        Dim pdfBadge As New Label() With {.Text = "PDF", .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI Semibold", 17.0F, FontStyle.Bold), .ForeColor = Color.White,
            .BackColor = Accent, .Location = New Point(135, 52), .Size = New Size(80, 64)}
        Dim title As New Label() With {.Text = "Làm việc với tài liệu PDF", .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI Semibold", 16.0F, FontStyle.Bold), .ForeColor = TextMain,
            .Location = New Point(28, 135), .Size = New Size(294, 38)}
        Dim description As New Label() With {.Text = "Mở một hoặc nhiều tài liệu để xem, sắp xếp và quản lý trang.", .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 9.5F), .ForeColor = TextMuted, .Location = New Point(32, 178), .Size = New Size(286, 48)}
        Dim openButton As Button = Me.CreateHeaderButton("Mở tài liệu PDF", AddressOf Me.ShowOpenDialog, True)
        openButton.Size = New Size(164, 40)
        openButton.Location = New Point(93, 247)
        openButton.Anchor = AnchorStyles.None
        Dim recentButton As Button = Me.CreateHeaderButton("Danh sách file gần đây", AddressOf Me.ShowRecentFilesDialog, False)
        recentButton.Size = New Size(180, 36)
        recentButton.Location = New Point(85, 298)
        recentButton.Anchor = AnchorStyles.None

        Dim recentTitle As New Label() With {.Text = "FILE MỞ GẦN ĐÂY", .Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold),
            .ForeColor = TextMain, .Location = New Point(376, 29), .Size = New Size(220, 26), .TextAlign = ContentAlignment.MiddleLeft}
        Dim clearRecent As New LinkLabel() With {.Text = "Xóa danh sách", .Font = New Font("Segoe UI", 8.7F), .LinkColor = Accent,
            .ActiveLinkColor = AccentHover, .Location = New Point(700, 31), .Size = New Size(100, 24), .TextAlign = ContentAlignment.MiddleRight}
        AddHandler clearRecent.LinkClicked, Sub(sender, e)
                                                ' Clearing is skipped when the list is already
                                                ' empty, and otherwise happens only after a Yes
                                                ' confirmation.
                                                If RecentFileService.LoadRecentFiles().Count = 0 Then Return
                                                If MessageBox.Show(Me, BilingualUi.L("Xóa toàn bộ danh sách file đã mở gần đây?", "是否清空最近打开的文件列表？"), "CALRILIO PDF Studio", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                                    RecentFileService.Clear()
                                                    RefreshRecentFilesUI()
                                                End If
                                            End Sub

        ' A top-down, non-wrapping, auto-scrolling list, so long histories scroll inside the 424
        ' by 338 area.
        _recentFilesHost.Location = New Point(376, 64)
        _recentFilesHost.Size = New Size(424, 338)
        _recentFilesHost.FlowDirection = FlowDirection.TopDown
        _recentFilesHost.WrapContents = False
        _recentFilesHost.AutoScroll = True
        _recentFilesHost.BackColor = Color.White
        _recentFilesHost.Padding = New Padding(0)

        cardHost.Controls.Add(pdfBadge)
        cardHost.Controls.Add(title)
        cardHost.Controls.Add(description)
        cardHost.Controls.Add(openButton)
        cardHost.Controls.Add(recentButton)
        cardHost.Controls.Add(recentTitle)
        cardHost.Controls.Add(clearRecent)
        cardHost.Controls.Add(_recentFilesHost)

        _emptyPanel.Controls.Add(cardHost)
        ' Fills the recent-files list once the card is assembled.
        RefreshRecentFilesUI()
    End Sub

End Class

End Namespace
