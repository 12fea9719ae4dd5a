' Handles the viewer's keyboard commands: undo, arrow-key nudging of the selected image or text,
' deletion, text copy, paste and duplicate, page navigation and zoom. It also covers page
' extraction to a new file, collapsing the sidebar, and a wrapper for page layout writes. That
' wrapper captures an undo point, releases the open PDF, runs the caller's file action and then
' always reloads. Dispose frees the undo history, rendered images, context menus and the open
' document. Nested types hold dragged page indices, per-object group snapshots and the session
' state saved for each undo step.
Imports System.ComponentModel
Imports System.Drawing.Text
Imports System.Text.RegularExpressions
Imports DraviTec.Models
Imports DraviTec.Services
Imports PdfiumViewer

Namespace Controls
Partial Public NotInheritable Class PdfDocumentView
    Inherits UserControl

    Public Sub CopyDocumentPathToClipboard()
        If String.IsNullOrWhiteSpace(DocumentSession.WorkingPath) Then Return
        Try
            Clipboard.SetText(DocumentSession.OriginalPath)
            ShowCenteredInfo("Thông tin tài liệu", "Đã sao chép đường dẫn file vào Clipboard.")
        Catch exception As Exception
            ShowCenteredInfo("Không thể sao chép đường dẫn", exception.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The page index is read before anything changes so it can be restored after the reload. The
    ''' undo point is captured before the PDF is released, and the release comes before the action.
    ''' The Finally block reloads whether the action succeeds or throws, so the viewer reopens the
    ''' file after the release.
    ''' </summary>
    Private Sub ApplyPageLayoutWrite(errorTitle As String, action As Action)
        Dim selectedIndex As Integer = CurrentPageIndex
        Try
            CaptureUndoPoint(errorTitle, True)
            ReleasePdfDocumentForWrite()
            action()
            DocumentSession.IsDirty = True
            ' These two assignments run only when the action succeeds; a failed action leaves the
            ' dirty flag and saved page index untouched, but the reload still happens.
            DocumentSession.CurrentPageIndex = selectedIndex
        Catch exception As Exception
            ShowCenteredInfo(errorTitle, exception.Message)
        Finally
            ReloadDocument()
        End Try
    End Sub

    Public Sub ExtractSelectedPagesDialog()
        ExtractSelectedPage(Me, EventArgs.Empty)
    End Sub
    Private Sub ExtractSelectedPage(sender As Object, e As EventArgs)
        ' With more than one target index the suggested name is generic; otherwise it comes from
        ' the current page, so current index 4 suggests "Trang_5.pdf".
        If PageCount <= 0 Then Return
        Dim indices As List(Of Integer) = GetTargetPageIndices()
        Using dialog As New SaveFileDialog With {
            .Filter = BilingualUi.L("Tài liệu PDF (*.pdf)|*.pdf", "PDF 文档 (*.pdf)|*.pdf"),
            .FileName = If(indices.Count > 1, "Trang_da_chon.pdf", $"Trang_{CurrentPageIndex + 1}.pdf"),
            .Title = BilingualUi.L("Trích xuất trang", "提取页面")
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Pages are read from the working copy, so extraction includes edits already
                ' written there; any exception is shown to the user instead of being propagated.
                PdfPageLayoutService.ExtractPages(DocumentSession.WorkingPath, indices, dialog.FileName)
            Catch exception As Exception
                ShowCenteredInfo("Không thể trích xuất trang", exception.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A width above 60 counts as expanded (235), so the check toggles between the 235 and 42
    ''' states. Afterwards, manual fit mode only repositions the page, while other modes re-render
    ''' to fit the new space.
    ''' </summary>
    Private Sub ToggleSidebar(sender As Object, e As EventArgs)
        If _sidebar.Width > 60 Then
            _sidebar.Width = 42
            _pageHeader.Visible = False
            _pages.Visible = False
            _collapseButton.Text = "›"
        Else
            _sidebar.Width = 235
            _pageHeader.Visible = True
            _pages.Visible = True
            _collapseButton.Text = "‹"
        End If
        If _fitMode = ViewerFitMode.ManualMode Then AdjustPagePosition() Else RenderCurrentPage()
    End Sub
    ''' <summary>
    ''' Ctrl+Z is tested first so undo works even while the inline text editor is open; with the
    ''' editor open, every other key goes to the base handler.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = (Keys.Control Or Keys.Z) Then
            UndoLastAction()
            Return True
        End If
        If _inlineTextEditor IsNot Nothing Then Return MyBase.ProcessCmdKey(msg, keyData)

        Dim keyCode As Keys = keyData And Keys.KeyCode
        Select Case keyCode
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
                ' Holding Shift moves 10 pixels per press instead of 1.
                Dim stepSize As Integer = If((keyData And Keys.Shift) = Keys.Shift, 10, 1)
                If _selectedImageObject IsNot Nothing Then
                    ' A locked image still consumes the arrow key, so the press neither moves a
                    ' selected text object nor reaches the base handler.
                    If _selectedImageObject.IsLocked Then Return True
                    Dim imagePanel As Panel = GetImagePanel(_selectedImageObject)
                    If imagePanel IsNot Nothing Then
                        CaptureUndoPoint("Di chuyển hình ảnh", False)
                        MovePanelWithArrow(imagePanel, keyCode, stepSize)
                        ' The position is stored as a fraction of the page picture size, for
                        ' example Left 150 on a 600-pixel picture gives 0.25. Math.Max(1, ...)
                        ' prevents division by zero.
                        _selectedImageObject.XRatio = imagePanel.Left / Math.Max(1, _pagePicture.Width)
                        _selectedImageObject.YRatio = imagePanel.Top / Math.Max(1, _pagePicture.Height)
                        DocumentSession.IsDirty = True
                        Return True
                    End If
                End If
                ' This runs only if no image move returned above, so a selected image takes
                ' precedence over selected text.
                If _selectedTextObject IsNot Nothing Then
                    Dim textPanel As Panel = GetTextPanel(_selectedTextObject)
                    If textPanel IsNot Nothing Then
                        CaptureUndoPoint("Di chuyển văn bản", False)
                        MovePanelWithArrow(textPanel, keyCode, stepSize)
                        _selectedTextObject.XRatio = textPanel.Left / Math.Max(1, _pagePicture.Width)
                        _selectedTextObject.YRatio = textPanel.Top / Math.Max(1, _pagePicture.Height)
                        DocumentSession.IsDirty = True
                        Return True
                    End If
                End If
        End Select

        ' Only a bare Delete matches. Priority is multi-selection first, then shape, then image,
        ' then text.
        If keyData = Keys.Delete Then
            If SelectedObjectCount() > 1 Then
                DeleteSelectedObjects()
                Return True
            End If
            If _selectedShapeObject IsNot Nothing Then
                DeleteSelectedShape()
                Return True
            End If
            If _selectedImageObject IsNot Nothing Then
                DeleteSelectedImage()
                Return True
            End If
            If _selectedTextObject IsNot Nothing Then
                DeleteEditableTextObject(_selectedTextObject)
                Return True
            End If
        End If

        ' Escape also cancels an in-progress marquee drag and releases mouse capture on the page
        ' picture.
        If keyData = Keys.Escape AndAlso (SelectedObjectCount() > 0 OrElse _marqueeSelecting) Then
            _marqueeSelecting = False
            _pagePicture.Capture = False
            ClearObjectSelection(True)
            Return True
        End If

        If keyData = (Keys.Control Or Keys.C) AndAlso _selectedTextObject IsNot Nothing Then
            CopyEditableTextObject(_selectedTextObject)
            Return True
        End If
        If keyData = (Keys.Control Or Keys.V) AndAlso _copiedTextObject IsNot Nothing Then
            PasteEditableTextObject()
            Return True
        End If
        If keyData = (Keys.Control Or Keys.D) AndAlso _selectedTextObject IsNot Nothing Then
            DuplicateEditableTextObject(_selectedTextObject)
            Return True
        End If
        ' The match is on the full key data, so modifiers must match exactly. Home and End are
        ' consumed even when there are no pages, and zoom accepts both the main-row and numpad
        ' plus and minus keys.
        Select Case keyData
            Case Keys.PageDown
                GoToNextPage()
                Return True
            Case Keys.PageUp
                GoToPreviousPage()
                Return True
            Case Keys.Home
                If PageCount > 0 Then ShowPage(0, True)
                Return True
            Case Keys.End
                If PageCount > 0 Then ShowPage(PageCount - 1, True)
                Return True
            Case Keys.Control Or Keys.Oemplus, Keys.Control Or Keys.Add
                ZoomInDocument()
                Return True
            Case Keys.Control Or Keys.OemMinus, Keys.Control Or Keys.Subtract
                ZoomOutDocument()
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    ''' <summary>
    ''' Clamps the panel inside the page picture: with a 600-pixel picture and a 100-pixel panel, a
    ''' new Left of 510 becomes 500. A panel wider than the picture is pinned at 0.
    ''' </summary>
    Private Sub MovePanelWithArrow(panel As Panel, keyCode As Keys, stepSize As Integer)
        If panel Is Nothing Then Return
        Dim newLeft = panel.Left, newTop = panel.Top
        Select Case keyCode
            Case Keys.Left : newLeft -= stepSize
            Case Keys.Right : newLeft += stepSize
            Case Keys.Up : newTop -= stepSize
            Case Keys.Down : newTop += stepSize
        End Select
        newLeft = Math.Max(0, Math.Min(newLeft, Math.Max(0, _pagePicture.Width - panel.Width)))
        newTop = Math.Max(0, Math.Min(newTop, Math.Max(0, _pagePicture.Height - panel.Height)))
        panel.Location = New Point(newLeft, newTop)
    End Sub

    ''' <summary>
    ''' Managed resources are released only when disposing is True. The document field is set to
    ''' Nothing after disposal so later checks see no open document.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ClearUndoHistory()
            DisposeRenderedPage()
            ClearThumbnailImages()
            _pageContextMenu.Dispose()
            _viewerContextMenu.Dispose()
            If _pdfDocument IsNot Nothing Then
                _pdfDocument.Dispose()
                _pdfDocument = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Carries the page indices being dragged; the constructor removes duplicates and sorts
    ''' ascending, so {5, 2, 5} becomes {2, 5}. The property returns the stored array itself.
    ''' </summary>
    Private NotInheritable Class PageDragPayload
        Public Sub New(indices As IEnumerable(Of Integer))
            _sourceIndices = indices.Distinct().OrderBy(Function(index) index).ToArray()
        End Sub

        Public ReadOnly Property SourceIndices() As Integer()
            Get
                Return _sourceIndices
            End Get
        End Property
        Private ReadOnly _sourceIndices As Integer()
    End Class

    ''' <summary>
    ''' Holds one object of a group together with its bounds, text font size and shape geometry;
    ''' Kind is a string set alongside whichever object property is filled.
    ''' </summary>
    Private NotInheritable Class GroupObjectSnapshot
        Public Property Kind As String = String.Empty
        Public Property TextObject As PdfTextObject
        Public Property ImageObject As PdfImageObject
        Public Property ShapeObject As PdfShapeObject
        Public Property Bounds As RectangleF
        Public Property TextFontSize As Double
        Public Property ShapeStart As PointF
        Public Property ShapeEnd As PointF
        Public Property ShapePoints As List(Of PointF)
    End Class
    ''' <summary>
    ''' Holds the state restored by one undo step: the backup file path, the dirty flag, page index
    ''' and edit mode, object lists, header and footer settings, shape and text styling, and the
    ''' save generation. Alignments default to "Center" and stroke style to "Solid".
    ''' </summary>
    Private NotInheritable Class UndoSnapshot
        Public Property Description As String = String.Empty
        Public Property PdfBackupPath As String = String.Empty
        Public Property IsDirty As Boolean
        Public Property CurrentPageIndex As Integer
        Public Property EditTextMode As Boolean
        Public Property TextObjects As List(Of PdfTextObject)
        Public Property ImageObjects As List(Of PdfImageObject)
        Public Property ShapeObjects As List(Of PdfShapeObject)
        Public Property HeaderText As String = String.Empty
        Public Property FooterText As String = String.Empty
        Public Property HeaderAlignment As String = "Center"
        Public Property FooterAlignment As String = "Center"
        Public Property HeaderTopMm As Double
        Public Property FooterBottomMm As Double
        Public Property HeaderFooterFontSize As Double
        Public Property FooterPageNumber As Boolean
        Public Property PageNumberFormat As String = String.Empty
        Public Property CopiedPageIndex As Integer
        Public Property ShapeStrokeColor As Color
        Public Property ShapeFillColor As Color
        Public Property ShapeStrokeWidth As Double
        Public Property ShapeStrokeStyle As String = "Solid"
        Public Property TextColor As Color
        Public Property SaveGeneration As Integer
    End Class
End Class
End Namespace
