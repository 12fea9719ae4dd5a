' A user control that displays and edits a PDF held by a PdfDocumentSession, with page thumbnails
' and editable text, image and shape objects. The fields below hold the state of each mouse
' gesture (page drag, object move, resize, rotate, marquee, group resize, page-content scale) plus
' the header, footer and default tool settings. The constructor checks the session, turns on
' double buffering, builds the interface and both context menus, then loads the document. Undo
' works by snapshots: CaptureUndoPoint deep-copies every object list and setting with the Clone
' helpers, can also copy the working PDF file, and keeps a bounded oldest-first list.
Imports System.IO
Imports PdfiumViewer
Imports DraviTec.Models

Namespace Controls
    Partial Public NotInheritable Class PdfDocumentView
        Inherits UserControl

        Public Event PageChanged As EventHandler
        Public Event ImageSelectionChanged As ImageSelectionChangedEventHandler
        Public Event TextSelectionChanged As TextSelectionChangedEventHandler
        Public Event ShapeSelectionChanged As ShapeSelectionChangedEventHandler

        ''' <summary>
        ''' Colours are Shared ReadOnly, so every instance uses one palette that is set once when
        ''' the type is first used.
        ''' </summary>
        Private Shared ReadOnly AccentColor As Color =
            Color.FromArgb(0, 120, 215)
        Private Shared ReadOnly TextPrimary As Color =
            Color.FromArgb(40, 44, 52)
        Private Shared ReadOnly TextSecondary As Color =
            Color.FromArgb(103, 112, 126)
        Private Shared ReadOnly SidebarBackColor As Color =
            Color.FromArgb(248, 249, 251)
        Private Shared ReadOnly ViewerBackColor As Color =
            Color.FromArgb(57, 61, 68)

        Private ReadOnly _sidebar As New Panel
        Private ReadOnly _pageHeader As New Label
        Private ReadOnly _collapseButton As New Button
        Private ReadOnly _pages As New ListBox
        Private ReadOnly _thumbnailImages As New List(Of Image)
        ''' <summary>
        ''' These start at -1, below any valid ListBox index, so no page counts as a drag source or
        ''' drop target until one is set.
        ''' </summary>
        Private _pageDragStartIndex As Integer = -1
        Private _pageDragStartPoint As Point = Point.Empty
        Private _pageDropIndex As Integer = -1
        Private _pageDragActive As Boolean

        ''' <summary>
        ''' Ordered oldest first; CaptureUndoPoint appends at the end and trims from index 0 once
        ''' the count passes MaxUndoHistory.
        ''' </summary>
        Private ReadOnly _undoHistory As New List(Of UndoSnapshot)()
        Private Const MaxUndoHistory As Integer = 40
        ''' <summary>
        ''' While True, CaptureUndoPoint returns at once, so work done while restoring a snapshot
        ''' does not push new undo entries.
        ''' </summary>
        Private _restoringUndo As Boolean
        ''' <summary>
        ''' Copied into every snapshot as SaveGeneration, so each undo entry records the save
        ''' generation current when it was taken.
        ''' </summary>
        Private _saveGeneration As Integer
        Private ReadOnly _viewerViewport As New Panel
        Private ReadOnly _pagePicture As New PictureBox
        Private ReadOnly _pageContextMenu As New ContextMenuStrip
        Private ReadOnly _viewerContextMenu As New ContextMenuStrip
        Private _pdfDocument As PdfDocument
        Private _renderedPage As Bitmap
        Private _currentPageIndex As Integer
        Private _syncingSelection As Boolean
        ''' <summary>
        ''' Starts at -1, meaning no page copied yet; the value is saved in undo snapshots along
        ''' with the other settings.
        ''' </summary>
        Private _copiedPageIndex As Integer = -1
        Private _fitMode As ViewerFitMode = ViewerFitMode.FitPageMode
        Private _manualScale As Double = 1.0
        Private _addTextMode As Boolean
        Private _textInsertPoint As Point
        Private _textOverlay As Panel
        Private _textEditor As TextBox
        Private _textFontCombo As ComboBox
        Private _textSizeBox As NumericUpDown
        Private _textBoldBox As CheckBox
        Private _textItalicBox As CheckBox
        Private _textApplySelectedBox As CheckBox
        Private _textColorButton As Button
        Private _textColor As Color = Color.Black

        Private _textOverlayDragging As Boolean
        Private _textOverlayDragStartMouse As Point
        Private _textOverlayDragStartLocation As Point

        Private ReadOnly _editableTextObjects As New List(Of PdfTextObject)
        ''' <summary>
        ''' Keyed by object Id, ignoring case, so ids that differ only in letter case map to the
        ''' same panel.
        ''' </summary>
        Private ReadOnly _textObjectControls As New Dictionary(Of String, Panel)(StringComparer.OrdinalIgnoreCase)
        Private _selectedTextObject As PdfTextObject

        Private _draggingTextObject As Boolean
        Private _dragTextStartMouse As Point
        Private _dragTextStartLocation As Point

        Private _resizingTextObject As Boolean
        Private _resizeTextHandle As String = String.Empty
        Private _resizeTextStartMouse As Point
        Private _resizeTextStartBounds As Rectangle
        Private _resizeTextStartFontSize As Double

        Private _copiedTextObject As PdfTextObject
        Private _inlineTextEditor As TextBox
        Private _editTextMode As Boolean

        Private _headerText As String = String.Empty
        Private _footerText As String = String.Empty
        Private _headerAlignment As String = "Center"
        Private _footerAlignment As String = "Center"
        Private _headerTopMm As Double = 5.0
        Private _footerBottomMm As Double = 5.0
        Private _headerFooterFontSize As Double = 9.0
        Private _footerPageNumber As Boolean = True
        ''' <summary>
        ''' {page} and {pages} are placeholders in this format string; the default gives e.g. "Page
        ''' 3 / 12".
        ''' </summary>
        Private _pageNumberFormat As String = "Page {page} / {pages}"

        Private ReadOnly _editableImageObjects As New List(Of PdfImageObject)
        Private ReadOnly _imageObjectControls As New Dictionary(Of String, Panel)(StringComparer.OrdinalIgnoreCase)
        Private _selectedImageObject As PdfImageObject

        Private _draggingImageObject As Boolean
        Private _dragImageStartMouse As Point
        Private _dragImageStartLocation As Point

        Private _resizingImageObject As Boolean
        Private _resizeImageHandle As String = String.Empty
        Private _resizeImageStartMouse As Point
        Private _resizeImageStartBounds As Rectangle

        Private ReadOnly _shapeObjects As New List(Of PdfShapeObject)
        Private _insertToolMode As String = String.Empty
        Private _pendingStampText As String = String.Empty
        Private _shapeStartPoint As Point
        Private _shapeCurrentPoint As Point
        Private _shapeDragging As Boolean
        Private _drawingObject As PdfShapeObject
        Private _selectedShapeObject As PdfShapeObject
        ''' <summary>
        ''' Default stroke is a dark blue with alpha 220, so it is slightly see-through; the default
        ''' fill is fully transparent.
        ''' </summary>
        Private _shapeStrokeColor As Color = Color.FromArgb(220, 25, 55, 90)
        Private _shapeFillColor As Color = Color.Transparent
        Private _shapeStrokeWidth As Double = 2.0
        Private _shapeStrokeStyle As String = "Solid"
        Private _resizingShapeObject As Boolean
        Private _resizeShapeHandle As String = String.Empty
        Private _resizeShapeStartMouse As Point
        Private _resizeShapeStartBounds As RectangleF
        Private _movingShapeObject As Boolean
        Private _moveShapeStartMouse As Point
        Private _moveShapeStartBounds As RectangleF
        Private _moveShapeStartX1 As Double
        Private _moveShapeStartY1 As Double
        Private _moveShapeStartX2 As Double
        Private _moveShapeStartY2 As Double
        Private _moveShapeStartPoints As List(Of PointF)
        Private _rotatingShapeObject As Boolean
        Private _rotateShapeCenter As PointF
        Private _rotateShapeStartMouseAngle As Double
        Private _rotateShapeStartRotation As Double

        ''' <summary>
        ''' Uses the same case-insensitive comparer as the control dictionaries, so ids match the
        ''' same way in both.
        ''' </summary>
        Private ReadOnly _selectedObjectIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private _marqueeSelecting As Boolean
        Private _marqueeStart As Point
        Private _marqueeCurrent As Point
        Private _marqueeAdditive As Boolean
        Private ReadOnly _groupResizeHandles As New List(Of Panel)
        Private _groupResizing As Boolean
        Private _groupResizeHandle As String = String.Empty
        Private _groupResizeStartMouse As Point
        Private _groupResizeStartBounds As RectangleF
        Private _groupResizeSnapshots As List(Of GroupObjectSnapshot)

        Private _pageContentScaleMode As Boolean
        Private _pageContentScaleRect As RectangleF
        Private _pageContentScaleStartRect As RectangleF
        Private _pageContentScaleDragging As Boolean
        Private _pageContentScaleMoving As Boolean
        Private _pageContentScaleHandle As String = String.Empty
        Private _pageContentScaleStartMouse As Point
        Private _pageContentScaleToolbar As Panel
        Private _pageContentKeepRatio As CheckBox

        Private _DocumentSession As PdfDocumentSession


        ''' <summary>
        ''' Throws before any state is set if session is Nothing. The styles are set first so that
        ''' the interface built next paints with double buffering. ReloadDocument runs last because
        ''' the menus and panels it may touch must already exist.
        ''' </summary>
        Public Sub New(session As PdfDocumentSession)
            If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
            _DocumentSession = session
            DoubleBuffered = True
            ' AllPaintingInWmPaint with UserPaint and OptimizedDoubleBuffer makes the control
            ' paint in one buffered pass, which reduces flicker while redrawing.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
            BuildInterface()
            BuildPageContextMenu()
            BuildViewerContextMenu()
            ReloadDocument()
        End Sub

        Public ReadOnly Property DocumentSession() As PdfDocumentSession
            Get
                Return _DocumentSession
            End Get
        End Property
        Public ReadOnly Property CurrentPageIndex As Integer
            Get
                ' With no document PageCount is 0, so the index is 0 rather than a value out of
                ' range.
                If PageCount <= 0 Then Return 0
                ' Clamps the stored index to 0..PageCount-1: with 5 pages a stored 7 returns 4,
                ' and a stored -2 returns 0.
                Return Math.Max(0, Math.Min(_currentPageIndex, PageCount - 1))
            End Get
        End Property
        Public ReadOnly Property PageCount As Integer
            Get
                ' Gives 0 when no PdfDocument is loaded, so callers can test for an empty view
                ' without a null check.
                Return If(_pdfDocument Is Nothing, 0, _pdfDocument.PageCount)
            End Get
        End Property

        ''' <summary>
        ''' Copies each property one by one; Nothing in gives Nothing out. SourceEraseRects is the
        ''' one list copied into a new List, so erase rects changed on the clone leave the source
        ''' untouched. A Nothing list becomes an empty list.
        ''' </summary>
        Private Shared Function CloneTextObject(source As PdfTextObject) As PdfTextObject
            If source Is Nothing Then Return Nothing
            Return New PdfTextObject With {
                .Id = source.Id,
                .PageIndex = source.PageIndex,
                .Text = source.Text,
                .XRatio = source.XRatio,
                .YRatio = source.YRatio,
                .WidthRatio = source.WidthRatio,
                .HeightRatio = source.HeightRatio,
                .Alignment = source.Alignment,
                .FontName = source.FontName,
                .FontSize = source.FontSize,
                .Bold = source.Bold,
                .Italic = source.Italic,
                .Underline = source.Underline,
                .Strikeout = source.Strikeout,
                .ForeColor = source.ForeColor,
                .Role = source.Role,
                .Rotation = source.Rotation,
                .IsOriginalPdfText = source.IsOriginalPdfText,
                .IsModified = source.IsModified,
                .HasSourceBounds = source.HasSourceBounds,
                .SourceXRatio = source.SourceXRatio,
                .SourceYRatio = source.SourceYRatio,
                .SourceWidthRatio = source.SourceWidthRatio,
                .SourceHeightRatio = source.SourceHeightRatio,
                .SourceEraseRects = If(source.SourceEraseRects Is Nothing, New List(Of RectangleF)(), New List(Of RectangleF)(source.SourceEraseRects)),
                .BorderColor = source.BorderColor,
                .BorderWidth = source.BorderWidth,
                .BorderStyle = source.BorderStyle,
                .BorderRadius = source.BorderRadius
            }
        End Function

        ''' <summary>
        ''' Copies ImagePath rather than any image data, so the clone and the source name the same
        ''' file on disk.
        ''' </summary>
        Private Shared Function CloneImageObject(source As PdfImageObject) As PdfImageObject
            If source Is Nothing Then Return Nothing
            Return New PdfImageObject With {
                .Id = source.Id,
                .PageIndex = source.PageIndex,
                .ImagePath = source.ImagePath,
                .XRatio = source.XRatio,
                .YRatio = source.YRatio,
                .WidthRatio = source.WidthRatio,
                .HeightRatio = source.HeightRatio,
                .Rotation = source.Rotation,
                .Opacity = source.Opacity,
                .Layer = source.Layer,
                .IsLocked = source.IsLocked
            }
        End Function

        ''' <summary>
        ''' Scalar properties are copied in the initializer. Points are then appended one at a time
        ''' to the clone's own collection, so the two objects never share that collection. This loop
        ''' needs source.Points to be non-null and the new object's Points to exist already.
        ''' </summary>
        Private Shared Function CloneShapeObject(source As PdfShapeObject) As PdfShapeObject
            If source Is Nothing Then Return Nothing
            Dim clone As New PdfShapeObject With {
                .Id = source.Id,
                .PageIndex = source.PageIndex,
                .ShapeType = source.ShapeType,
                .X1Ratio = source.X1Ratio,
                .Y1Ratio = source.Y1Ratio,
                .X2Ratio = source.X2Ratio,
                .Y2Ratio = source.Y2Ratio,
                .StrokeColor = source.StrokeColor,
                .StrokeWidth = source.StrokeWidth,
                .StrokeStyle = source.StrokeStyle,
                .FillColor = source.FillColor,
                .CornerRadius = source.CornerRadius,
                .Rotation = source.Rotation
            }
            For Each p In source.Points
                clone.Points.Add(p)
            Next
            Return clone
        End Function

        ''' <summary>
        ''' Keeps list order, so a restored snapshot rebuilds the objects in the same sequence.
        ''' </summary>
        Private Function CloneTextObjects() As List(Of PdfTextObject)
            Return _editableTextObjects.Select(Function(item) CloneTextObject(item)).ToList()
        End Function

        Private Function CloneImageObjects() As List(Of PdfImageObject)
            Return _editableImageObjects.Select(Function(item) CloneImageObject(item)).ToList()
        End Function

        Private Function CloneShapeObjects() As List(Of PdfShapeObject)
            Return _shapeObjects.Select(Function(item) CloneShapeObject(item)).ToList()
        End Function

        ''' <summary>
        ''' Records a full copy of editor state before a change. A Nothing description is stored as
        ''' an empty string. With includePdf the working PDF is also copied, which lets page-level
        ''' edits be undone. Example: the 41st capture raises the count to 41, which is above 40, so
        ''' entry 0 and its backup file are dropped.
        ''' </summary>
        Private Sub CaptureUndoPoint(description As String, Optional includePdf As Boolean = False)
            If _restoringUndo Then Return
            Dim snapshot As New UndoSnapshot With {
                .Description = If(description, String.Empty),
                .IsDirty = DocumentSession.IsDirty,
                .CurrentPageIndex = CurrentPageIndex,
                .EditTextMode = _editTextMode,
                .TextObjects = CloneTextObjects(),
                .ImageObjects = CloneImageObjects(),
                .ShapeObjects = CloneShapeObjects(),
                .HeaderText = _headerText,
                .FooterText = _footerText,
                .HeaderAlignment = _headerAlignment,
                .FooterAlignment = _footerAlignment,
                .HeaderTopMm = _headerTopMm,
                .FooterBottomMm = _footerBottomMm,
                .HeaderFooterFontSize = _headerFooterFontSize,
                .FooterPageNumber = _footerPageNumber,
                .PageNumberFormat = _pageNumberFormat,
                .CopiedPageIndex = _copiedPageIndex,
                .ShapeStrokeColor = _shapeStrokeColor,
                .ShapeFillColor = _shapeFillColor,
                .ShapeStrokeWidth = _shapeStrokeWidth,
                .ShapeStrokeStyle = _shapeStrokeStyle,
                .TextColor = _textColor,
                .SaveGeneration = _saveGeneration
            }
            ' No backup is made when the working file is missing; PdfBackupPath then stays unset
            ' and DeleteUndoBackup skips the entry later.
            If includePdf AndAlso File.Exists(DocumentSession.WorkingPath) Then
                Dim undoDir As String = Path.Combine(DocumentSession.WorkingDirectory, "undo")
                Directory.CreateDirectory(undoDir)
                ' A GUID in "N" format (32 hex digits, no hyphens) gives each backup its own name,
                ' so snapshots never overwrite each other.
                snapshot.PdfBackupPath = Path.Combine(undoDir, Guid.NewGuid().ToString("N") & ".pdf")
                File.Copy(DocumentSession.WorkingPath, snapshot.PdfBackupPath, True)
            End If
            _undoHistory.Add(snapshot)
            ' A loop rather than a single removal, so the list is trimmed back to the cap from any
            ' size.
            While _undoHistory.Count > MaxUndoHistory
                DeleteUndoBackup(_undoHistory(0))
                _undoHistory.RemoveAt(0)
            End While
        End Sub

        ''' <summary>
        ''' Skips snapshots with no backup path. Any exception from the delete is caught and
        ''' ignored, so trimming or clearing the history goes on even when a file cannot be removed.
        ''' </summary>
        Private Shared Sub DeleteUndoBackup(snapshot As UndoSnapshot)
            If snapshot Is Nothing OrElse String.IsNullOrWhiteSpace(snapshot.PdfBackupPath) Then Return
            Try
                If File.Exists(snapshot.PdfBackupPath) Then File.Delete(snapshot.PdfBackupPath)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Deletes each snapshot's backup file before emptying the list, so the undo folder does
        ''' not keep files that no entry refers to.
        ''' </summary>
        Private Sub ClearUndoHistory()
            For Each snapshot In _undoHistory
                DeleteUndoBackup(snapshot)
            Next
            _undoHistory.Clear()
        End Sub

        Public ReadOnly Property CanUndo As Boolean
            Get
                ' True while an inline text editor is open, even with an empty history, so undo
                ' stays available during an inline edit.
                Return _inlineTextEditor IsNot Nothing OrElse _undoHistory.Count > 0
            End Get
        End Property

    End Class
End Namespace
