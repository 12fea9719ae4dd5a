' Puts image objects on the page as movable, resizable WinForms panels, and carries out the
' rotate, delete and duplicate page commands. CreateEditableImageControl builds a panel that holds
' a PictureBox showing the bitmap from BuildDisplayImage, wires the mouse handlers and a context
' menu, and registers the panel in _imageObjectControls by the item's Id. Dragging and resizing
' keep their state in the _dragImage* and _resizeImage* fields from MouseDown through MouseMove to
' MouseUp. Each move writes the new position and size back to the item as fractions of the page
' picture's size. Every edit first records an undo point. The page commands release the open PDF,
' rewrite the working file, renumber the text, image and shape objects so they stay on their
' pages, and reload the document in a Finally block.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports DraviTec.Models
Imports DraviTec.Services

Namespace Controls
    Partial Public NotInheritable Class PdfDocumentView
        Inherits UserControl

        ''' <summary>
        ''' Builds the on-page control for one image object. An item whose image file is missing
        ''' gets no control, and neither does any item while the page picture has no area yet.
        ''' </summary>
        Private Sub CreateEditableImageControl(item As PdfImageObject)
            If item Is Nothing OrElse Not File.Exists(item.ImagePath) Then
                Return
            End If

            If _pagePicture.Width <= 0 OrElse _pagePicture.Height <= 0 Then
                Return
            End If

            ' Ratios are fractions of the page picture, so XRatio 0.25 on an 800 px wide page puts
            ' the left edge at 200. The clamp keeps the top-left corner inside the page.
            Dim imageLeft As Integer = Math.Max(0, Math.Min(_pagePicture.Width - 1, CInt(Math.Round(item.XRatio * _pagePicture.Width))))
            Dim imageTop As Integer = Math.Max(0, Math.Min(_pagePicture.Height - 1, CInt(Math.Round(item.YRatio * _pagePicture.Height))))
            ' The size never drops below 40 by 30 pixels, so the panel stays grabbable. WidthRatio
            ' 0.02 on 800 px gives 16, which is raised to 40.
            Dim imageWidth As Integer = Math.Max(40, CInt(Math.Round(item.WidthRatio * _pagePicture.Width)))
            Dim imageHeight As Integer = Math.Max(30, CInt(Math.Round(item.HeightRatio * _pagePicture.Height)))
            ' The size is cut to the room left of the corner, but the 40 and 30 floors apply after
            ' the cut, so with 10 px of room the width is still 40.
            imageWidth = Math.Min(imageWidth, Math.Max(40, _pagePicture.Width - imageLeft))
            imageHeight = Math.Min(imageHeight, Math.Max(30, _pagePicture.Height - imageTop))

            ' Panel dùng để vẽ viền đứt khi được chọn và chứa ảnh bên trong.
            Dim panel As New Panel() With {
                .BackColor = Color.Transparent,
                .BorderStyle = BorderStyle.None,
                .Location = New Point(imageLeft, imageTop),
                .Size = New Size(imageWidth, imageHeight),
                .Cursor = If(item.IsLocked, Cursors.No, Cursors.SizeAll),
                .Tag = item
            }

            ' The PictureBox fills the panel and stretches the bitmap, so resizing the panel
            ' rescales the image without rebuilding it. It carries the same Tag, so the mouse
            ' handlers on either control find the item.
            Dim pictureBox As New PictureBox() With {
                .Dock = DockStyle.Fill,
                .BackColor = Color.Transparent,
                .SizeMode = PictureBoxSizeMode.StretchImage,
                .Cursor = If(item.IsLocked, Cursors.No, Cursors.SizeAll),
                .Tag = item
            }
            ' Dùng bản đã áp Opacity thành pixel alpha
            pictureBox.Image = BuildDisplayImage(item)

            panel.Controls.Add(pictureBox)

            ' Paint draws the selection border on the panel. The mouse events are wired on both
            ' controls because the docked PictureBox covers the panel.
            AddHandler panel.Paint, AddressOf EditableImagePanel_Paint
            AddHandler panel.MouseDown, AddressOf EditableImage_MouseDown
            AddHandler panel.MouseMove, AddressOf EditableImage_MouseMove
            AddHandler panel.MouseUp, AddressOf EditableImage_MouseUp

            AddHandler pictureBox.MouseDown, AddressOf EditableImage_MouseDown
            AddHandler pictureBox.MouseMove, AddressOf EditableImage_MouseMove
            AddHandler pictureBox.MouseUp, AddressOf EditableImage_MouseUp

            ' Each image gets its own menu, and its lambdas capture this item, so a command
            ' reaches the image that was right-clicked even when another image was selected.
            Dim menu As New ContextMenuStrip()
            Dim rotateLeftItem As New ToolStripMenuItem(BilingualUi.T("Xoay trái"))
            Dim rotateRightItem As New ToolStripMenuItem(BilingualUi.T("Xoay phải"))
            Dim deleteBackgroundItem As New ToolStripMenuItem(BilingualUi.T("Xóa phông"))
            Dim bringToTextItem As New ToolStripMenuItem(BilingualUi.T("Trên chữ"))
            Dim sendUnderTextItem As New ToolStripMenuItem(BilingualUi.T("Dưới chữ"))
            ' The opacity label is computed once, when the menu is built; Opacity 0.75 shows as
            ' 75%.
            Dim opacityItem As New ToolStripMenuItem(BilingualUi.L("Độ mờ ", "透明度 ") & CInt(Math.Round(item.Opacity * 100.0)).ToString() & "%")
            Dim deleteItem As New ToolStripMenuItem(BilingualUi.T("Xóa ảnh")) With {
                .ForeColor = Color.Firebrick
            }

            ' These commands act on the selected image, so RunOnImageObject selects this item
            ' before calling them. Delete takes the item directly.
            AddHandler rotateLeftItem.Click, Sub() RunOnImageObject(item, Sub() RotateSelectedImage(False))
            AddHandler rotateRightItem.Click, Sub() RunOnImageObject(item, Sub() RotateSelectedImage(True))
            AddHandler deleteBackgroundItem.Click, Sub() RunOnImageObject(item, AddressOf RemoveSelectedImageBackground)
            AddHandler bringToTextItem.Click, Sub() RunOnImageObject(item, AddressOf SetSelectedImageAboveText)
            AddHandler sendUnderTextItem.Click, Sub() RunOnImageObject(item, AddressOf SetSelectedImageBelowText)
            AddHandler opacityItem.Click, Sub() RunOnImageObject(item, AddressOf CycleSelectedImageOpacity)
            AddHandler deleteItem.Click, Sub() DeleteEditableImageObject(item)

            menu.Items.Add(deleteBackgroundItem)
            menu.Items.Add(New ToolStripSeparator())
            menu.Items.Add(rotateLeftItem)
            menu.Items.Add(rotateRightItem)
            menu.Items.Add(New ToolStripSeparator())
            menu.Items.Add(bringToTextItem)
            menu.Items.Add(sendUnderTextItem)
            menu.Items.Add(New ToolStripSeparator())
            menu.Items.Add(opacityItem)
            menu.Items.Add(New ToolStripSeparator())
            menu.Items.Add(deleteItem)
            BilingualUi.Apply(menu)
            panel.ContextMenuStrip = menu
            pictureBox.ContextMenuStrip = menu

            ' GetImagePanel finds the panel later through this entry keyed by item.Id.
            _pagePicture.Controls.Add(panel)
            _imageObjectControls(item.Id) = panel

            ' Only the "AboveText" layer, matched without regard to case, moves to the front of
            ' the page picture's z-order. Other layers keep the place that Controls.Add gave them.
            If String.Equals(item.Layer, "AboveText", StringComparison.OrdinalIgnoreCase) Then
                panel.BringToFront()
            End If

            ' The handles are added last, so they sit inside the panel above the PictureBox.
            AddImageResizeHandles(panel, item)
        End Sub

        ''' <summary>
        ''' Returns a new 32-bit ARGB bitmap that the caller owns: the file image, copied, turned by
        ''' the item's rotation and faded by its opacity.
        ''' </summary>
        Private Function BuildDisplayImage(item As PdfImageObject) As Bitmap
            ' Copying into a new Bitmap lets the file image be disposed at End Using, so the
            ' displayed image does not keep the file on disk open.
            Using original = Image.FromFile(item.ImagePath)
                Dim rotated As New Bitmap(original)

                ' Brings any whole-degree rotation into 0 to 359, so -90 becomes ((-90 Mod 360) +
                ' 360) Mod 360 = 270. Any result other than 90, 180 or 270 leaves the image
                ' unturned.
                Dim normalizedRotation As Integer = ((item.Rotation Mod 360) + 360) Mod 360
                Select Case normalizedRotation
                    Case 90
                        rotated.RotateFlip(RotateFlipType.Rotate90FlipNone)
                    Case 180
                        rotated.RotateFlip(RotateFlipType.Rotate180FlipNone)
                    Case 270
                        rotated.RotateFlip(RotateFlipType.Rotate270FlipNone)
                End Select

                ' Drawing onto a cleared transparent ARGB canvas keeps the alpha channel, so the
                ' faded pixels show what lies beneath.
                Dim result As New Bitmap(rotated.Width, rotated.Height, PixelFormat.Format32bppArgb)
                Using canvas = Graphics.FromImage(result)
                    canvas.Clear(Color.Transparent)
                    ' A new ColorMatrix is the identity, and Matrix33 scales only alpha. Opacity
                    ' is first clamped to 0..1; at 0.5 a pixel with alpha 255 ends near 128.
                    Dim matrix As New ColorMatrix()
                    matrix.Matrix33 = CSng(Math.Max(0.0, Math.Min(1.0, item.Opacity)))

                    Using imageAttributes As New ImageAttributes()
                        imageAttributes.SetColorMatrix(matrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
                        canvas.DrawImage(rotated, New Rectangle(0, 0, result.Width, result.Height), 0, 0, rotated.Width, rotated.Height, GraphicsUnit.Pixel, imageAttributes)
                    End Using
                End Using

                ' rotated is a working copy and is freed here; only result leaves the method.
                rotated.Dispose()
                Return result
            End Using
        End Function

        Private Sub EditableImagePanel_Paint(sender As Object, e As PaintEventArgs)
            Dim panel = TryCast(sender, Panel)
            If panel Is Nothing Then Return

            Dim item = TryCast(panel.Tag, PdfImageObject)
            If item IsNot Nothing AndAlso IsObjectSelected(item.Id) Then
                Using pen As New Pen(If(item.IsLocked, Color.DarkOrange, AccentColor), 1.0F)
                    pen.DashStyle = DashStyle.Dash
                    ' The rectangle is one pixel smaller than the panel because DrawRectangle
                    ' covers width plus one pixel. At full size the right and bottom edges would
                    ' fall outside the panel and not show.
                    e.Graphics.DrawRectangle(pen, 0, 0, Math.Max(0, panel.Width - 1), Math.Max(0, panel.Height - 1))
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Finds the image object behind a mouse event: from the sender's own Tag, otherwise from
        ''' its parent's Tag, otherwise Nothing.
        ''' </summary>
        Private Function GetImageObjectFromSender(sender As Object) As PdfImageObject
            Dim senderControl = TryCast(sender, Control)
            If senderControl Is Nothing Then Return Nothing

            Dim item = TryCast(senderControl.Tag, PdfImageObject)
            If item IsNot Nothing Then
                Return item
            End If

            If senderControl.Parent IsNot Nothing Then
                Return TryCast(senderControl.Parent.Tag, PdfImageObject)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Looks up the registered panel by Id. Returns Nothing for a null item or for one that has
        ''' no panel.
        ''' </summary>
        Private Function GetImagePanel(item As PdfImageObject) As Panel
            If item Is Nothing Then Return Nothing

            Dim panel As Panel = Nothing
            If _imageObjectControls.TryGetValue(item.Id, panel) Then
                Return panel
            End If

            Return Nothing
        End Function

        Private Sub SelectEditableImageObject(item As PdfImageObject, Optional additive As Boolean = False)
            SelectImageObject(item, additive)
        End Sub

        ''' <summary>
        ''' An image's context menu selects its own image, then runs the selected-image command.
        ''' </summary>
        Private Sub RunOnImageObject(item As PdfImageObject, command As Action)
            SelectEditableImageObject(item)
            command()
        End Sub

        ''' <summary>
        ''' A left press selects the image, then starts a drag only for a plain click on a selected,
        ''' unlocked image.
        ''' </summary>
        Private Sub EditableImage_MouseDown(sender As Object, e As MouseEventArgs)
            If e.Button <> MouseButtons.Left Then Return

            Dim item = GetImageObjectFromSender(sender)
            If item Is Nothing Then Return

            ' Ctrl or Shift makes the click add to the selection, and such a click never starts a
            ' drag.
            Dim additive As Boolean = ((Control.ModifierKeys And Keys.Control) = Keys.Control OrElse (Control.ModifierKeys And Keys.Shift) = Keys.Shift)
            SelectEditableImageObject(item, additive)

            If additive OrElse Not (IsObjectSelected(item.Id) AndAlso Not item.IsLocked) Then
                Return
            End If

            Dim panel = GetImagePanel(item)
            If panel Is Nothing Then Return

            ' The undo point is taken before any movement, so undo restores the position from the
            ' start of the drag.
            CaptureUndoPoint("Di chuyển hình ảnh", False)
            _draggingImageObject = True
            ' The start point comes from Cursor.Position mapped into page-picture coordinates
            ' instead of e.Location. The sender may be the panel or the PictureBox, and the panel
            ' itself moves during the drag.
            _dragImageStartMouse = _pagePicture.PointToClient(Cursor.Position)
            _dragImageStartLocation = panel.Location
            panel.BringToFront()
        End Sub

        ''' <summary>
        ''' Moves the selected image by the cursor's total offset from where the drag began, not by
        ''' per-event steps, so rounding does not build up.
        ''' </summary>
        Private Sub EditableImage_MouseMove(sender As Object, e As MouseEventArgs)
            If Not _draggingImageObject OrElse _selectedImageObject Is Nothing OrElse _selectedImageObject.IsLocked Then Return

            Dim panel = GetImagePanel(_selectedImageObject)
            If panel Is Nothing Then Return

            Dim currentMouse As Point = _pagePicture.PointToClient(Cursor.Position)
            Dim newLeft As Integer = _dragImageStartLocation.X + currentMouse.X - _dragImageStartMouse.X
            Dim newTop As Integer = _dragImageStartLocation.Y + currentMouse.Y - _dragImageStartMouse.Y

            ' Keeps the panel wholly on the page. With page width 800 and panel width 100, a start
            ' of 650 plus a 100 px move gives 750, which is held to 700.
            newLeft = Math.Max(0, Math.Min(newLeft, Math.Max(0, _pagePicture.Width - panel.Width)))
            newTop = Math.Max(0, Math.Min(newTop, Math.Max(0, _pagePicture.Height - panel.Height)))

            panel.Location = New Point(newLeft, newTop)
            ' In Visual Basic, / on integers yields a Double, so 700 / 800 stores 0.875.
            ' Math.Max(1, ...) prevents division by zero on an empty page picture.
            _selectedImageObject.XRatio = newLeft / Math.Max(1, _pagePicture.Width)
            _selectedImageObject.YRatio = newTop / Math.Max(1, _pagePicture.Height)
            DocumentSession.IsDirty = True
        End Sub

        ''' <summary>
        ''' Ends a drag only on the left button, the same button that started it.
        ''' </summary>
        Private Sub EditableImage_MouseUp(sender As Object, e As MouseEventArgs)
            If e.Button = MouseButtons.Left Then
                _draggingImageObject = False
            End If
        End Sub

        ''' <summary>
        ''' Handles appear only when this image is the single selected object and is unlocked.
        ''' </summary>
        Private Sub AddImageResizeHandles(panel As Panel, item As PdfImageObject)
            If panel Is Nothing OrElse item Is Nothing OrElse item.IsLocked OrElse SelectedObjectCount() <> 1 OrElse Not IsObjectSelected(item.Id) Then
                Return
            End If

            Dim names As String() = {"TL", "T", "TR", "R", "BR", "B", "BL", "L"}
            For Each handleName In names
                ' The "imgresize:" prefix on the Tag lets the resize handlers recover the handle
                ' name and pick the handles out of the panel's child controls.
                Dim handlePanel As New Panel() With {
                    .Size = New Size(7, 7),
                    .BackColor = Color.White,
                    .BorderStyle = BorderStyle.FixedSingle,
                    .Tag = "imgresize:" & handleName
                }

                Select Case handleName
                    Case "TL", "BR"
                        handlePanel.Cursor = Cursors.SizeNWSE
                    Case "TR", "BL"
                        handlePanel.Cursor = Cursors.SizeNESW
                    Case "T", "B"
                        handlePanel.Cursor = Cursors.SizeNS
                    Case Else
                        handlePanel.Cursor = Cursors.SizeWE
                End Select

                PositionImageResizeHandle(panel, handlePanel, handleName)
                AddHandler handlePanel.MouseDown, AddressOf ImageResizeHandle_MouseDown
                AddHandler handlePanel.MouseMove, AddressOf ImageResizeHandle_MouseMove
                AddHandler handlePanel.MouseUp, AddressOf ImageResizeHandle_MouseUp
                panel.Controls.Add(handlePanel)
                handlePanel.BringToFront()
            Next
        End Sub

        ''' <summary>
        ''' Places a 7 px handle at a corner or at an edge midpoint of the panel. For an 80 by 40
        ''' panel, T lands at (37, 0) and R at (73, 17).
        ''' </summary>
        Private Sub PositionImageResizeHandle(panel As Panel, handlePanel As Panel, handleName As String)
            Dim half As Integer = handlePanel.Width \ 2
            Dim x As Integer
            Dim y As Integer

            Select Case handleName
                Case "TL"
                    x = 0 : y = 0
                Case "T"
                    x = panel.Width \ 2 - half : y = 0
                Case "TR"
                    x = panel.Width - handlePanel.Width : y = 0
                Case "R"
                    x = panel.Width - handlePanel.Width : y = panel.Height \ 2 - half
                Case "BR"
                    x = panel.Width - handlePanel.Width : y = panel.Height - handlePanel.Height
                Case "B"
                    x = panel.Width \ 2 - half : y = panel.Height - handlePanel.Height
                Case "BL"
                    x = 0 : y = panel.Height - handlePanel.Height
                Case Else
                    x = 0 : y = panel.Height \ 2 - half
            End Select

            ' Negative positions, which occur when the panel is smaller than a handle, are pulled
            ' to 0 so the handles stay inside the panel.
            handlePanel.Location = New Point(Math.Max(0, x), Math.Max(0, y))
        End Sub

        ''' <summary>
        ''' Starts a resize under the same conditions that let the handles exist. It records the
        ''' bounds of the handle's parent, the image panel, as the base for every later move.
        ''' </summary>
        Private Sub ImageResizeHandle_MouseDown(sender As Object, e As MouseEventArgs)
            If e.Button <> MouseButtons.Left OrElse _selectedImageObject Is Nothing OrElse _selectedImageObject.IsLocked OrElse SelectedObjectCount() <> 1 Then Return

            Dim handleControl = TryCast(sender, Control)
            If handleControl Is Nothing OrElse handleControl.Parent Is Nothing Then Return

            CaptureUndoPoint("Resize hình ảnh", False)
            _resizingImageObject = True
            ' Stripping the prefix leaves a name such as "BR", and its letters choose which edges
            ' move.
            _resizeImageHandle = CStr(handleControl.Tag).Replace("imgresize:", "")
            _resizeImageStartMouse = _pagePicture.PointToClient(Cursor.Position)
            _resizeImageStartBounds = handleControl.Parent.Bounds
        End Sub

        Private Sub ImageResizeHandle_MouseMove(sender As Object, e As MouseEventArgs)
            If Not _resizingImageObject OrElse _selectedImageObject Is Nothing OrElse _selectedImageObject.IsLocked Then Return

            Dim panel = GetImagePanel(_selectedImageObject)
            If panel Is Nothing Then Return

            Dim currentMouse As Point = _pagePicture.PointToClient(Cursor.Position)
            Dim delta As New Point(currentMouse.X - _resizeImageStartMouse.X, currentMouse.Y - _resizeImageStartMouse.Y)
            ' Each move rebuilds the bounds from the start rectangle plus the total cursor offset.
            ' Names combine letters, so "TL" moves the top and left edges and "BR" moves the
            ' bottom and right.
            Dim newBounds = _resizeImageStartBounds

            If _resizeImageHandle.Contains("L") Then
                ' The left edge may come no closer than 40 px to the fixed right edge. With start
                ' X 100, width 200 and the cursor at +180, newX = Min(260, 280) = 260 and the
                ' width becomes 40.
                Dim newX As Integer = Math.Min(newBounds.Right - 40, newBounds.Left + delta.X)
                newBounds.Width = newBounds.Right - newX
                newBounds.X = newX
            End If

            If _resizeImageHandle.Contains("R") Then
                ' The right and bottom handles change only the size, with the same 40 and 30
                ' floors.
                newBounds.Width = Math.Max(40, newBounds.Width + delta.X)
            End If

            If _resizeImageHandle.Contains("T") Then
                Dim newY As Integer = Math.Min(newBounds.Bottom - 30, newBounds.Top + delta.Y)
                newBounds.Height = newBounds.Bottom - newY
                newBounds.Y = newY
            End If

            If _resizeImageHandle.Contains("B") Then
                newBounds.Height = Math.Max(30, newBounds.Height + delta.Y)
            End If

            ' A left or top edge past the page stops at it while the opposite edge stays.
            newBounds = Rectangle.FromLTRB(Math.Max(0, newBounds.Left), Math.Max(0, newBounds.Top), newBounds.Right, newBounds.Bottom)
            ' A right or bottom edge past the page is pulled back to it, unless that would make
            ' the image smaller than the floor.
            If newBounds.Right > _pagePicture.Width Then newBounds.Width = Math.Max(40, _pagePicture.Width - newBounds.X)
            If newBounds.Bottom > _pagePicture.Height Then newBounds.Height = Math.Max(30, _pagePicture.Height - newBounds.Y)

            panel.Bounds = newBounds
            ' All four ratios are stored, so the item keeps the same place and size at any page
            ' scale.
            _selectedImageObject.XRatio = newBounds.X / Math.Max(1, _pagePicture.Width)
            _selectedImageObject.YRatio = newBounds.Y / Math.Max(1, _pagePicture.Height)
            _selectedImageObject.WidthRatio = newBounds.Width / Math.Max(1, _pagePicture.Width)
            _selectedImageObject.HeightRatio = newBounds.Height / Math.Max(1, _pagePicture.Height)

            ' The panel has changed size, so each handle, found by its Tag prefix, is placed again
            ' on the new edges.
            For Each ctrl As Control In panel.Controls
                If TypeOf ctrl Is Panel AndAlso ctrl.Tag IsNot Nothing AndAlso CStr(ctrl.Tag).StartsWith("imgresize:", StringComparison.OrdinalIgnoreCase) Then
                    PositionImageResizeHandle(panel, CType(ctrl, Panel), CStr(ctrl.Tag).Replace("imgresize:", ""))
                End If
            Next

            DocumentSession.IsDirty = True
        End Sub

        Private Sub ImageResizeHandle_MouseUp(sender As Object, e As MouseEventArgs)
            If e.Button = MouseButtons.Left Then
                _resizingImageObject = False
                _resizeImageHandle = String.Empty
                ' The handle name is cleared and the image overlays are refreshed once the resize
                ' ends.
                RefreshEditableImageOverlays()
            End If
        End Sub

        ''' <summary>
        ''' Removes the image from the object list and from the selection, then settles which object
        ''' is primary. Only the model lists change here; this method removes no control.
        ''' </summary>
        Private Sub DeleteEditableImageObject(item As PdfImageObject)
            If item Is Nothing Then Return

            CaptureUndoPoint("Xóa hình ảnh", False)
            _editableImageObjects.Remove(item)
            _selectedObjectIds.Remove(item.Id)
            ReconcilePrimaryObjectSelection()
            DocumentSession.IsDirty = True
            RefreshObjectSelectionVisuals()
        End Sub

        ''' <summary>
        ''' Rotates every target page in the working file, then reloads the document whether or not
        ''' the rotation succeeded.
        ''' </summary>
        Public Sub RotateCurrent(clockwise As Boolean)
            Dim targets = GetTargetPageIndices()
            If targets.Count = 0 Then
                Return
            End If

            CaptureUndoPoint("Xoay trang", True)
            ' The page index is read before the file changes and is written back to the session
            ' after the rotation.
            Dim currentIndex As Integer = CurrentPageIndex
            Try
                ' The open PDF is released first, so the page service can write to the working
                ' path.
                ReleasePdfDocumentForWrite()
                For Each pageIndex In targets
                    PdfPageService.RotatePage(DocumentSession.WorkingPath, pageIndex, clockwise)
                Next
                DocumentSession.IsDirty = True
                DocumentSession.CurrentPageIndex = currentIndex
            Catch ex As Exception
                ShowCenteredInfo("Không thể xoay trang", ex.Message)
            Finally
                ' Finally reloads even after a failure, so the view shows what the file now holds.
                ReloadDocument()
            End Try
        End Sub

        ''' <summary>
        ''' Deletes the target pages after a confirmation, then drops or renumbers the objects of
        ''' the pages that remain.
        ''' </summary>
        Public Sub DeleteCurrentPage()
            Dim targets = GetTargetPageIndices()
            If targets.Count = 0 Then
                Return
            End If

            ' At least one page must remain. With 3 pages and 3 targets, 3 - 3 = 0, so the command
            ' stops here before any change.
            If PageCount - targets.Count < 1 Then
                ShowCenteredInfo("Xóa trang", "PDF phải còn ít nhất một trang.")
                Return
            End If

            Dim selectionLabel As String = FormatPageSelection(targets)
            Dim result = ShowCenteredQuestion("Xóa trang", BilingualUi.L("Bạn có chắc muốn xóa ", "确定要删除 ") & selectionLabel & "?")
            If result <> DialogResult.Yes Then
                Return
            End If

            CaptureUndoPoint("Xóa trang", True)
            ' The lowest target is read before the list is sorted and reversed below.
            Dim currentIndex As Integer = targets.Min()
            Dim pageCountBefore As Integer = PageCount
            Try
                ReleasePdfDocumentForWrite()
                ' Pages are deleted from the highest index down, so each deletion leaves the lower
                ' indices unchanged. With targets 2 and 5, deleting 2 first would move old page 5
                ' to 4.
                targets.Sort()
                targets.Reverse()
                For Each pageIndex In targets
                    PdfPageService.DeletePage(DocumentSession.WorkingPath, pageIndex)
                Next

                Dim sortedTargets = targets.OrderBy(Function(i) i).ToList()
                ' The loops run backward, so RemoveAt does not skip the next entry. An object on a
                ' deleted page is dropped. Any other object moves down by the number of deleted
                ' pages before its own, so with 2 and 5 deleted, page 7 becomes 5.
                For i = _editableTextObjects.Count - 1 To 0 Step -1
                    Dim t = _editableTextObjects(i)
                    If sortedTargets.Contains(t.PageIndex) Then
                        _editableTextObjects.RemoveAt(i)
                    Else
                        t.PageIndex -= sortedTargets.Where(Function(ti) ti < t.PageIndex).Count()
                    End If
                Next
                For i = _editableImageObjects.Count - 1 To 0 Step -1
                    Dim im = _editableImageObjects(i)
                    If sortedTargets.Contains(im.PageIndex) Then
                        _editableImageObjects.RemoveAt(i)
                    Else
                        im.PageIndex -= sortedTargets.Where(Function(ti) ti < im.PageIndex).Count()
                    End If
                Next
                For i = _shapeObjects.Count - 1 To 0 Step -1
                    Dim sh = _shapeObjects(i)
                    If sortedTargets.Contains(sh.PageIndex) Then
                        _shapeObjects.RemoveAt(i)
                    Else
                        sh.PageIndex -= sortedTargets.Where(Function(ti) ti < sh.PageIndex).Count()
                    End If
                Next

                DocumentSession.IsDirty = True
                ' The page count is the one before deletion. With 10 pages and 3 deleted,
                ' the new current index is at most 6. The first deleted index is kept when it
                ' still exists, so the page that followed it is shown.
                DocumentSession.CurrentPageIndex = Math.Max(0, Math.Min(currentIndex, pageCountBefore - targets.Count - 1))
            Catch ex As Exception
                ShowCenteredInfo("Không thể xóa trang", ex.Message)
            Finally
                ReloadDocument()
            End Try
        End Sub

        ''' <summary>
        ''' Duplicates the current page, moves the objects of later pages one page on, and shows the
        ''' copy.
        ''' </summary>
        Public Sub DuplicateCurrentPage()
            If PageCount <= 0 Then
                Return
            End If

            CaptureUndoPoint("Nhân bản trang", True)
            Dim pageIndex As Integer = CurrentPageIndex
            Try
                ReleasePdfDocumentForWrite()
                PdfPageService.DuplicatePage(DocumentSession.WorkingPath, pageIndex)
                ' Only objects after the source page shift. Objects on the source page stay with
                ' it, and none are copied onto the new page.
                ShiftObjectsAfterPage(pageIndex, 1)
                DocumentSession.IsDirty = True
                ' The view moves to index pageIndex + 1, the page after the source.
                DocumentSession.CurrentPageIndex = pageIndex + 1
            Catch ex As Exception
                MessageBox.Show(Me, BilingualUi.L("Không thể nhân đôi trang.", "无法复制页面。") & Environment.NewLine & ex.Message, "CALRILIO PDF Studio", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ReloadDocument()
            End Try
        End Sub

        ''' <summary>
        ''' Pages put in after pageIndex push the objects of the later pages on by their count, so
        ''' they stay with their pages.
        ''' </summary>
        Private Sub ShiftObjectsAfterPage(pageIndex As Integer, count As Integer)
            ' The test is strictly greater, so objects on pageIndex itself stay. With pageIndex 3
            ' and count 1, an object on page 4 moves to 5.
            For Each textObject In _editableTextObjects.Where(Function(item) item.PageIndex > pageIndex)
                textObject.PageIndex += count
            Next
            For Each imageObject In _editableImageObjects.Where(Function(item) item.PageIndex > pageIndex)
                imageObject.PageIndex += count
            Next
            For Each shapeObject In _shapeObjects.Where(Function(item) item.PageIndex > pageIndex)
                shapeObject.PageIndex += count
            Next
        End Sub

    End Class
End Namespace
