' Adds formatting commands for the selected text overlay and editing, layering, opacity, rotation
' and background-removal commands for the selected image overlay. Most text commands hand a small
' mutation to UpdateSelectedTextObject, while the edit dialog writes to the item itself after
' taking an undo point. Image commands act on _selectedImageObject, then set
' DocumentSession.IsDirty and rebuild the overlays so the page shows the change. Background
' removal loads the image file, clears the border-connected region whose colour is close to a
' chosen corner, and saves a new PNG whose path replaces the image's. RefreshEditableImageOverlays
' rebuilds the current page's image controls and orders them around the text controls by layer.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports DraviTec.Models
Imports DraviTec.Services
Imports PdfiumViewer

Namespace Controls
    Partial Public NotInheritable Class PdfDocumentView
        Inherits UserControl


        ''' <summary>
        ''' Each toggle flips one flag, so calling it twice restores the original state.
        ''' </summary>
        Public Sub ToggleSelectedTextItalic()
            UpdateSelectedTextObject(Sub(item) item.Italic = Not item.Italic)
        End Sub

        Public Sub ToggleSelectedTextUnderline()
            UpdateSelectedTextObject(Sub(item) item.Underline = Not item.Underline)
        End Sub

        Public Sub ToggleSelectedTextStrikeout()
            UpdateSelectedTextObject(Sub(item) item.Strikeout = Not item.Strikeout)
        End Sub

        ''' <summary>
        ''' Each call shrinks the font by a quarter with a floor of 6 (12 -&gt; 9 -&gt; 6.75 -&gt;
        ''' 6) and lowers YRatio by 0.004, clamped at 0. Repeated calls keep stacking, because the
        ''' prior state is not recorded.
        ''' </summary>
        Public Sub ApplySelectedTextSuperscript()
            UpdateSelectedTextObject(Sub(item)
                                         item.FontSize = Math.Max(6, item.FontSize * 0.75)
                                         item.YRatio = Math.Max(0.0, item.YRatio - 0.004)
                                     End Sub)
        End Sub

        ''' <summary>
        ''' Rotates through lower, title and upper case: "hello world" -&gt; "Hello World" -&gt;
        ''' "HELLO WORLD" -&gt; "hello world". Title case is mixed, so the call after it falls into
        ''' the upper branch.
        ''' </summary>
        Public Sub CycleSelectedTextCase()
            If _selectedTextObject Is Nothing OrElse String.IsNullOrEmpty(_selectedTextObject.Text) Then
                Return
            End If

            Dim text As String = _selectedTextObject.Text
            Dim upper As String = text.ToUpperInvariant()
            Dim lower As String = text.ToLowerInvariant()
            Dim nextText As String

            ' Text with no cased letters, such as "123", equals its own upper form and maps to an
            ' identical lower form, so it stays unchanged.
            If String.Equals(text, upper, StringComparison.Ordinal) Then
                nextText = lower
            ElseIf String.Equals(text, lower, StringComparison.Ordinal) Then
                nextText = CultureInfo.CurrentCulture.TextInfo.ToTitleCase(lower)
            Else
                nextText = upper
            End If

            UpdateSelectedTextObject(Sub(item) item.Text = nextText)
        End Sub

        ''' <summary>
        ''' Mirrors ApplySelectedTextSuperscript, with the same font shrink but moving YRatio up by
        ''' 0.004, clamped at 1.
        ''' </summary>
        Public Sub ApplySelectedTextSubscript()
            UpdateSelectedTextObject(Sub(item)
                                         item.FontSize = Math.Max(6, item.FontSize * 0.75)
                                         item.YRatio = Math.Min(1.0, item.YRatio + 0.004)
                                     End Sub)
        End Sub

        ''' <summary>
        ''' Resets font, size, style flags and colour only. Alignment and position (YRatio) are left
        ''' as they are. The font name comes from the text itself, with "Arial" passed as the
        ''' default.
        ''' </summary>
        Public Sub ClearSelectedTextFormatting()
            UpdateSelectedTextObject(Sub(item)
                                         item.FontName = CjkTextSupport.ResolveFontName(item.Text, "Arial")
                                         item.FontSize = 12
                                         item.Bold = False
                                         item.Italic = False
                                         item.Underline = False
                                         item.Strikeout = False
                                         item.ForeColor = Color.Black
                                     End Sub)
        End Sub

        Public Sub ApplySelectedTextColor(color As Color)
            UpdateSelectedTextObject(Sub(item) item.ForeColor = color)
        End Sub


        ''' <summary>
        ''' Null becomes empty and is trimmed. Anything other than left, center or right, ignoring
        ''' case, falls back to "Left". An accepted value keeps the caller's casing, so " center "
        ''' is stored as "center".
        ''' </summary>
        Public Sub ApplySelectedTextAlignment(alignment As String)
            Dim normalizedAlignment As String = If(alignment, String.Empty).Trim()
            If Not String.Equals(normalizedAlignment, "Left", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(normalizedAlignment, "Center", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(normalizedAlignment, "Right", StringComparison.OrdinalIgnoreCase) Then
                normalizedAlignment = "Left"
            End If

            UpdateSelectedTextObject(Sub(item) item.Alignment = normalizedAlignment)
        End Sub

        Public Sub BeginEditSelectedText()
            If _selectedTextObject IsNot Nothing Then
                BeginInlineTextEdit(_selectedTextObject)
            End If
        End Sub


        ''' <summary>
        ''' Builds a modal dialog that edits a copy of the item's values. Nothing is written back
        ''' unless the user confirms with non-empty text. Delete closes the dialog with Abort and
        ''' removes the item. Underline and strikeout are not on the dialog and stay unchanged.
        ''' </summary>
        Private Sub EditEditableTextObject(item As PdfTextObject)
            If item Is Nothing Then
                Return
            End If

            Using form As New Form() With {
                .Text = "Sửa văn bản",
                .StartPosition = FormStartPosition.CenterParent,
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .ShowInTaskbar = False,
                .ClientSize = New Size(470, 315),
                .Font = New Font("Segoe UI", 9.0!),
                .BackColor = Color.White
            }
                Dim textBox As New TextBox With {.Multiline = True, .AcceptsReturn = True, .AcceptsTab = True, .ScrollBars = ScrollBars.Vertical, .Text = item.Text, .Location = New Point(18, 18), .Size = New Size(434, 120)}
                Dim fontCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(18, 158), .Size = New Size(180, 28)}
                fontCombo.Items.AddRange({"Arial", "Segoe UI", "Microsoft JhengHei", "PMingLiU", "MingLiU", "Microsoft YaHei", "SimSun", "Tahoma", "Times New Roman", "Verdana"})
                ' The list is a DropDownList, which can only select existing entries, so a font
                ' outside the fixed list is appended before being selected.
                If fontCombo.Items.Contains(item.FontName) Then
                    fontCombo.SelectedItem = item.FontName
                Else
                    fontCombo.Items.Add(item.FontName)
                    fontCombo.SelectedItem = item.FontName
                End If

                ' NumericUpDown rejects a Value outside Minimum..Maximum, so the item's size is
                ' clamped to 6..96 first. For example, 120 shows as 96 and is saved as 96 if the
                ' user confirms.
                Dim sizeInput As New NumericUpDown With {.Location = New Point(210, 158), .Size = New Size(70, 28), .Minimum = 6, .Maximum = 96, .DecimalPlaces = 1, .Value = CDec(Math.Max(6.0R, Math.Min(96.0R, item.FontSize)))}
                Dim boldCheckBox As New CheckBox With {.Text = "Đậm", .AutoSize = True, .Location = New Point(18, 205), .Checked = item.Bold}
                Dim italicCheckBox As New CheckBox With {.Text = "Nghiêng", .AutoSize = True, .Location = New Point(92, 205), .Checked = item.Italic}
                Dim alignmentCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(180, 201), .Size = New Size(100, 28)}
                alignmentCombo.Items.AddRange(New Object() {BilingualUi.L("Trái", "左"), BilingualUi.L("Giữa", "居中"), BilingualUi.L("Phải", "右")})
                Select Case (If(item.Alignment, String.Empty)).Trim().ToLowerInvariant()
                    Case "center"
                        alignmentCombo.SelectedIndex = 1
                    Case "right"
                        alignmentCombo.SelectedIndex = 2
                    Case Else
                        alignmentCombo.SelectedIndex = 0
                End Select

                Dim dialogColor As Color = item.ForeColor
                Dim colorButton As New Button With {.Text = "Màu chữ", .Location = New Point(294, 157), .Size = New Size(100, 30), .BackColor = dialogColor, .ForeColor = If(dialogColor.GetBrightness() < 0.5F, Color.White, Color.Black)}
                ' The button's text turns white on dark colours (brightness below 0.5) and black
                ' otherwise, so its label stays readable on its own background colour.
                AddHandler colorButton.Click, Sub()
                                                  Using colorDialog As New ColorDialog()

                                                      colorDialog.Color = dialogColor
                                                      If colorDialog.ShowDialog() = DialogResult.OK Then
                                                          dialogColor = colorDialog.Color
                                                          colorButton.BackColor = dialogColor
                                                          colorButton.ForeColor = If(dialogColor.GetBrightness() < 0.5F, Color.White, Color.Black)
                                                      End If
                                                  End Using
                                              End Sub
                Dim deleteButton As New Button With {.Text = "Xóa", .Location = New Point(18, 262), .Size = New Size(82, 32), .ForeColor = Color.Firebrick}
                Dim okButton As New Button With {.Text = "Áp dụng", .DialogResult = DialogResult.OK, .Location = New Point(278, 262), .Size = New Size(82, 32)}
                Dim cancelButton As New Button With {.Text = "Hủy", .DialogResult = DialogResult.Cancel, .Location = New Point(370, 262), .Size = New Size(82, 32)}
                ' Abort is a result that neither the OK nor the Cancel button produces, so the
                ' caller can tell a delete request apart from both.
                AddHandler deleteButton.Click, Sub()
                                                   form.DialogResult = DialogResult.Abort
                                                   form.Close()
                                               End Sub
                form.Controls.AddRange({textBox, fontCombo, sizeInput, boldCheckBox, italicCheckBox, alignmentCombo, colorButton, deleteButton, okButton, cancelButton})
                form.AcceptButton = okButton
                form.CancelButton = cancelButton
                BilingualUi.Apply(form)
                Dim result As DialogResult = form.ShowDialog(Me)
                ' Deletion takes its own undo point inside DeleteEditableTextObject, so the edit
                ' undo point is not captured on this path.
                If result = DialogResult.Abort Then
                    DeleteEditableTextObject(item)
                    Return
                End If

                ' Cancel, closing the window, or OK with an empty text box all leave the item
                ' untouched and take no undo point.
                If result <> DialogResult.OK OrElse String.IsNullOrEmpty(textBox.Text) Then
                    Return
                End If

                ' The undo point is taken before the first assignment, so it holds the values from
                ' before the edit.
                CaptureUndoPoint("Sửa văn bản", False)
                item.Text = textBox.Text
                item.FontName = CStr(fontCombo.SelectedItem)
                item.FontSize = CDbl(sizeInput.Value)
                item.Bold = boldCheckBox.Checked
                item.Italic = italicCheckBox.Checked
                item.Alignment = If(alignmentCombo.SelectedIndex = 1, "Center",
                                    If(alignmentCombo.SelectedIndex = 2, "Right", "Left"))
                item.ForeColor = dialogColor
                item.IsModified = True
                DocumentSession.IsDirty = True
                RefreshEditableTextOverlays()
            End Using
        End Sub

        ''' <summary>
        ''' The id is dropped from _selectedObjectIds before ReconcilePrimaryObjectSelection runs,
        ''' so the reconcile step works on a selection that no longer contains the deleted item.
        ''' </summary>
        Private Sub DeleteEditableTextObject(item As PdfTextObject)
            If item Is Nothing Then
                Return
            End If

            CaptureUndoPoint("Xóa văn bản", False)
            _editableTextObjects.Remove(item)
            _selectedObjectIds.Remove(item.Id)
            ReconcilePrimaryObjectSelection()
            DocumentSession.IsDirty = True
            RefreshObjectSelectionVisuals()
        End Sub


        Public ReadOnly Property HasSelectedImage As Boolean
            Get
                Return _selectedImageObject IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' With no image selected, this reports full opacity (1.0) rather than a stored value.
        ''' </summary>
        Public ReadOnly Property SelectedImageOpacity As Double
            Get
                Return If(_selectedImageObject Is Nothing, 1.0, _selectedImageObject.Opacity)
            End Get
        End Property

        Public ReadOnly Property SelectedImageIsLocked As Boolean
            Get
                Return _selectedImageObject IsNot Nothing AndAlso _selectedImageObject.IsLocked
            End Get
        End Property

        ''' <summary>
        ''' Raises ImageSelectionChanged with True after the flip, so listeners that read
        ''' SelectedImageIsLocked see the new state.
        ''' </summary>
        Public Sub ToggleSelectedImageLock()
            CaptureUndoPoint("Khóa/mở khóa hình ảnh", False)
            If _selectedImageObject IsNot Nothing Then
                _selectedImageObject.IsLocked = Not _selectedImageObject.IsLocked
                DocumentSession.IsDirty = True
                RefreshEditableImageOverlays()
                RaiseEvent ImageSelectionChanged(Me, True)
            End If
        End Sub

        ''' <summary>
        ''' The file check runs before the undo point, so a missing file takes no undo point.
        ''' Unlocking after success leaves the replaced image free to move.
        ''' </summary>
        Public Sub RemoveSelectedImageBackground()
            If _selectedImageObject Is Nothing Then
                Return
            End If

            Dim imagePath As String = _selectedImageObject.ImagePath
            If String.IsNullOrWhiteSpace(imagePath) OrElse Not File.Exists(imagePath) Then
                ShowCenteredInfo("Không thể xóa phông ảnh.", "Không tìm thấy file hình ảnh.")
                Return
            End If

            ' On success, the image's path points at a newly saved PNG, and the image is redrawn
            ' from that file by RefreshEditableImageOverlays.
            CaptureUndoPoint("Xóa phông ảnh", False)
            Try
                Dim outputPath As String = CreateBackgroundRemovedImage(imagePath)
                _selectedImageObject.ImagePath = outputPath
                _selectedImageObject.IsLocked = False
                DocumentSession.IsDirty = True
                RefreshEditableImageOverlays()
                RaiseEvent ImageSelectionChanged(Me, True)
            Catch ex As Exception
                ShowCenteredInfo("Không thể xóa phông ảnh.", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Copies the source into a 32bpp ARGB bitmap so that every pixel has an alpha channel to
        ''' clear, and so the buffer matches the format RemoveConnectedBackground locks. A zero
        ''' dimension is raised to 1.
        ''' </summary>
        Private Function CreateBackgroundRemovedImage(sourcePath As String) As String
            Using sourceImage As Image = Image.FromFile(sourcePath)
                Using output As New Bitmap(Math.Max(1, sourceImage.Width), Math.Max(1, sourceImage.Height), Imaging.PixelFormat.Format32bppArgb)
                    Using canvas As Graphics = Graphics.FromImage(output)
                        canvas.Clear(Color.Transparent)
                        ' Drawn to the pixel size, so a source stored at another resolution than
                        ' the canvas is not scaled by its dpi.
                        canvas.DrawImage(sourceImage, New Rectangle(0, 0, output.Width, output.Height))
                    End Using

                    ' A tolerance of 62 allows a summed squared RGB distance of 62*62*3 = 11532. A
                    ' pixel 62 away on all three channels still counts as background.
                    RemoveConnectedBackground(output, 62)

                    ' A GUID file name gives each call a separate file in the working directory,
                    ' so earlier results are never overwritten.
                    Dim outputPath As String = Path.Combine(DocumentSession.WorkingDirectory, "img_nobg_" & Guid.NewGuid().ToString("N") & ".png")
                    output.Save(outputPath, Imaging.ImageFormat.Png)
                    Return outputPath
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Flood fill from the border: border pixels close to the reference colour are seeded, and
        ''' the fill spreads through 4-connected neighbours, setting alpha to 0. Background-coloured
        ''' areas fully enclosed by other content are not reached and stay opaque.
        ''' </summary>
        Private Shared Sub RemoveConnectedBackground(bitmap As Bitmap, tolerance As Integer)
            If bitmap Is Nothing OrElse bitmap.Width <= 0 OrElse bitmap.Height <= 0 Then
                Return
            End If

            Dim width As Integer = bitmap.Width
            Dim height As Integer = bitmap.Height
            Dim bounds As New Rectangle(0, 0, width, height)
            Dim data = bitmap.LockBits(bounds, Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format32bppArgb)
            Try
                Dim stride As Integer = Math.Abs(data.Stride)
                Dim bytes((stride * height) - 1) As Byte
                Marshal.Copy(data.Scan0, bytes, 0, bytes.Length)

                Dim cornerOffsets As Integer() = {
                    PixelOffset(0, 0, width, height, stride),
                    PixelOffset(width - 1, 0, width, height, stride),
                    PixelOffset(0, height - 1, width, height, stride),
                    PixelOffset(width - 1, height - 1, width, height, stride)
                }
                ' In Format32bppArgb, each pixel's bytes run blue, green, red, alpha, which is why
                ' refB, refG and refR are read at offsets 0, 1 and 2.
                Dim refOffset As Integer = ChooseBackgroundCorner(bytes, cornerOffsets)
                Dim refB As Integer = bytes(refOffset)
                Dim refG As Integer = bytes(refOffset + 1)
                Dim refR As Integer = bytes(refOffset + 2)
                ' The comparison works on squared distances, so no square root is needed. A pixel
                ' off by 107 in red alone scores 11449 and is included, while 108 scores 11664 and
                ' is not.
                Dim toleranceSquared As Integer = tolerance * tolerance * 3
                Dim visited((width * height) - 1) As Boolean
                Dim queue As New Queue(Of Integer)()

                ' Pixels are marked visited before the colour test, so each pixel is tested at
                ' most once, whether or not it turns out to be background.
                Dim tryEnqueue As Action(Of Integer, Integer) =
                    Sub(x, y)
                        If x < 0 OrElse y < 0 OrElse x >= width OrElse y >= height Then
                            Return
                        End If
                        Dim pointIndex As Integer = (y * width) + x
                        If visited(pointIndex) Then
                            Return
                        End If
                        ' A pixel that fails the test stays visited, which stops the fill from
                        ' ever crossing it.
                        visited(pointIndex) = True
                        If Not IsBackgroundPixel(bytes, (y * stride) + (x * 4), refR, refG, refB, toleranceSquared) Then
                            Return
                        End If
                        queue.Enqueue(pointIndex)
                    End Sub

                ' Seeds the top and bottom rows, then the left and right columns without their
                ' corner pixels, which the row loop already covered. The size checks keep
                ' one-pixel-high or one-pixel-wide images from seeding the same line twice.
                For x As Integer = 0 To width - 1
                    tryEnqueue(x, 0)
                    If height > 1 Then
                        tryEnqueue(x, height - 1)
                    End If
                Next
                For y As Integer = 1 To height - 2
                    tryEnqueue(0, y)
                    If width > 1 Then
                        tryEnqueue(width - 1, y)
                    End If
                Next

                ' Breadth-first processing. The linear index y*width+x is split back into x and y,
                ' and then the byte offset is recomputed from the stride.
                While queue.Count > 0
                    Dim pointIndex As Integer = queue.Dequeue()
                    Dim x As Integer = pointIndex Mod width
                    Dim y As Integer = pointIndex \ width
                    Dim offset As Integer = PixelOffset(x, y, width, height, stride)
                    ' Only alpha is cleared. The colour bytes stay in place, and IsBackgroundPixel
                    ' then treats this pixel as background.
                    bytes(offset + 3) = 0
                    tryEnqueue(x - 1, y)
                    tryEnqueue(x + 1, y)
                    tryEnqueue(x, y - 1)
                    tryEnqueue(x, y + 1)
                End While

                Marshal.Copy(bytes, 0, data.Scan0, bytes.Length)
            Finally
                bitmap.UnlockBits(data)
            End Try
        End Sub

        ''' <summary>
        ''' The height argument does not affect the result. The offset is the row start (y*stride)
        ''' plus 4 bytes per pixel.
        ''' </summary>
        Private Shared Function PixelOffset(x As Integer, y As Integer, width As Integer, height As Integer, stride As Integer) As Integer
            Return (y * stride) + (x * 4)
        End Function

        ''' <summary>
        ''' Chooses the corner whose colour is closest to the other three, measured as the summed
        ''' squared RGB distance. With three white corners and one black, each white corner scores
        ''' 3*255^2 = 195075 and the black one scores 585225, so the first white corner wins.
        ''' </summary>
        Private Shared Function ChooseBackgroundCorner(bytes As Byte(), cornerOffsets As Integer()) As Integer
            Dim bestOffset As Integer = cornerOffsets(0)
            Dim bestScore As Long = Long.MaxValue
            For i As Integer = 0 To cornerOffsets.Length - 1
                Dim score As Long = 0
                Dim offset As Integer = cornerOffsets(i)
                For j As Integer = 0 To cornerOffsets.Length - 1
                    If i = j Then
                        Continue For
                    End If
                    Dim other As Integer = cornerOffsets(j)
                    Dim dr As Integer = CInt(bytes(offset + 2)) - CInt(bytes(other + 2))
                    Dim dg As Integer = CInt(bytes(offset + 1)) - CInt(bytes(other + 1))
                    Dim db As Integer = CInt(bytes(offset)) - CInt(bytes(other))
                    score += (dr * dr) + (dg * dg) + (db * db)
                Next
                ' The comparison is strict, so on a tie the earliest corner in the list wins:
                ' top-left, then top-right, bottom-left, bottom-right.
                If score < bestScore Then
                    bestScore = score
                    bestOffset = offset
                End If
            Next
            Return bestOffset
        End Function

        Private Shared Function IsBackgroundPixel(bytes As Byte(), offset As Integer, refR As Integer, refG As Integer, refB As Integer, toleranceSquared As Integer) As Boolean
            ' Pixels that are already fully transparent always count as background, whatever their
            ' colour bytes. The fill can therefore pass through existing transparent areas.
            If bytes(offset + 3) = 0 Then
                Return True
            End If
            Dim dr As Integer = bytes(offset + 2) - refR
            Dim dg As Integer = bytes(offset + 1) - refG
            Dim db As Integer = bytes(offset) - refB
            Return (dr * dr) + (dg * dg) + (db * db) <= toleranceSquared
        End Function

        ''' <summary>
        ''' Swapping the width and height in page units, each ratio scaled by the page's aspect, keeps
        ''' the box fitted to the turned image. Adding 270 turns it a quarter anticlockwise without a
        ''' negative result, e.g. 0 -&gt; 270.
        ''' </summary>
        Public Sub RotateSelectedImage(clockwise As Boolean)
            ' A locked image is not rotated, and then no undo point is taken.
            If _selectedImageObject IsNot Nothing AndAlso Not _selectedImageObject.IsLocked Then
                CaptureUndoPoint("Xoay hình ảnh", False)
                If clockwise Then
                    _selectedImageObject.Rotation = (_selectedImageObject.Rotation + 90) Mod 360
                Else
                    _selectedImageObject.Rotation = (_selectedImageObject.Rotation + 270) Mod 360
                End If

                ' Example: on a 600x800 page, WidthRatio 0.5 and HeightRatio 0.25 describe a
                ' 300x200 box. After the swap, WidthRatio is 0.25*800/600 = 0.333 (200 units) and
                ' HeightRatio is 0.5*600/800 = 0.375 (300 units).
                Dim pageSize As SizeF = _pdfDocument.PageSizes(_selectedImageObject.PageIndex)
                Dim oldWidth As Double = _selectedImageObject.WidthRatio
                _selectedImageObject.WidthRatio = _selectedImageObject.HeightRatio * pageSize.Height / pageSize.Width
                _selectedImageObject.HeightRatio = oldWidth * pageSize.Width / pageSize.Height
                DocumentSession.IsDirty = True
                RefreshEditableImageOverlays()
            End If
        End Sub

        Public Sub SetSelectedImageAboveText()
            CaptureUndoPoint("Đưa ảnh lên trên", False)
            If _selectedImageObject IsNot Nothing Then
                _selectedImageObject.Layer = "AboveText"
                DocumentSession.IsDirty = True
                RefreshEditableTextOverlays()
                RefreshEditableImageOverlays()
            End If
        End Sub

        Public Sub SetSelectedImageBelowText()
            CaptureUndoPoint("Đưa ảnh xuống dưới", False)
            If _selectedImageObject IsNot Nothing Then
                _selectedImageObject.Layer = "BelowText"
                DocumentSession.IsDirty = True
                RefreshEditableTextOverlays()
                RefreshEditableImageOverlays()
            End If
        End Sub

        ''' <summary>
        ''' Steps through 1.0 -&gt; 0.75 -&gt; 0.5 -&gt; 0.25 -&gt; 1.0. The thresholds sit just
        ''' above each step, so a value exactly on a step moves to the next one down. A stored value
        ''' at or below 0.26 wraps back to fully opaque.
        ''' </summary>
        Public Sub CycleSelectedImageOpacity()
            CaptureUndoPoint("Đổi độ trong suốt ảnh", False)
            If _selectedImageObject IsNot Nothing Then
                Dim nextOpacity As Double = _selectedImageObject.Opacity
                If nextOpacity > 0.76 Then
                    nextOpacity = 0.75
                ElseIf nextOpacity > 0.51 Then
                    nextOpacity = 0.5
                ElseIf nextOpacity > 0.26 Then
                    nextOpacity = 0.25
                Else
                    nextOpacity = 1.0
                End If
                _selectedImageObject.Opacity = nextOpacity
                DocumentSession.IsDirty = True
                RefreshEditableImageOverlays()
            End If
        End Sub

        Public Sub DeleteSelectedImage()
            If _selectedImageObject IsNot Nothing Then
                DeleteEditableImageObject(_selectedImageObject)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds all image controls for the current page and sets their stacking order.
        ''' Below-text images are created first, then every text control is brought in front of
        ''' them, and then the remaining images are brought in front of the text.
        ''' </summary>
        Private Sub RefreshEditableImageOverlays()
            ClearEditableImageControls()
            If _pdfDocument Is Nothing OrElse _pagePicture.Image Is Nothing OrElse PageCount <= 0 Then
                Return
            End If

            ' Only images on CurrentPageIndex get controls. Images on other pages stay in
            ' _editableImageObjects without any control.
            Dim pageImages = _editableImageObjects.Where(Function(item) item.PageIndex = CurrentPageIndex).ToList()
            For Each imageItem In pageImages.Where(Function(item) String.Equals(item.Layer, "BelowText", StringComparison.OrdinalIgnoreCase))
                CreateEditableImageControl(imageItem)
            Next

            For Each entry In _textObjectControls
                entry.Value.BringToFront()
            Next

            ' Any layer other than "BelowText" (ignoring case), including a null layer, is placed
            ' above the text.
            For Each imageItem In pageImages.Where(Function(item) Not String.Equals(item.Layer, "BelowText", StringComparison.OrdinalIgnoreCase))
                CreateEditableImageControl(imageItem)
                Dim panel = GetImagePanel(imageItem)
                If panel IsNot Nothing Then
                    panel.BringToFront()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Each PictureBox image is detached before it is disposed, so the control never holds a
        ''' disposed image. A failure on one entry is ignored, so the remaining panels are still
        ''' removed and the dictionary is still cleared.
        ''' </summary>
        Private Sub ClearEditableImageControls()
            For Each entry In _imageObjectControls
                Try
                    For Each pictureBox In entry.Value.Controls.OfType(Of PictureBox)()
                        If pictureBox.Image IsNot Nothing Then
                            Dim existingImage = pictureBox.Image
                            pictureBox.Image = Nothing
                            existingImage.Dispose()
                        End If
                    Next

                    ' The panel is removed from _pagePicture before it is disposed, so the page
                    ' control does not keep a reference to a disposed child.
                    _pagePicture.Controls.Remove(entry.Value)
                    entry.Value.Dispose()
                Catch
                End Try
            Next

            _imageObjectControls.Clear()
        End Sub


    End Class
End Namespace
