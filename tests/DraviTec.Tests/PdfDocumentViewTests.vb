Imports System.Reflection
Imports DraviTec.Controls
Imports DraviTec.Models
Imports DraviTec.Services
Imports PdfSharp.Pdf.IO

''' <summary>
''' One test per job of the document view, driven through the view as FrmMain joins it: a
''' workspace opens the session and the view is put into a form that is already shown. Dialogs
''' are answered by ModalAnswers; mouse input is raised on the page picture; an exception on the
''' UI thread (painting, layout) fails the test.
''' </summary>
Public Class PdfDocumentViewTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder, because xUnit creates a new instance of the class per test.
    ''' Every Open in a test writes doc.pdf into it.
    ''' </summary>
    Private ReadOnly _folder As String = TestSupport.NewTempFolder()
    ''' <summary>
    ''' Opens the document sessions the views show. Dispose disposes it after the form.
    ''' </summary>
    Private ReadOnly _workspace As New Core.PdfWorkspace()
    ''' <summary>
    ''' Holds the answers queued with Expect for modal dialogs. Dispose checks that every queued
    ''' answer was used, so a dialog that a test expects but never sees fails the test.
    ''' </summary>
    Private ReadOnly _modals As New ModalAnswers()
    ''' <summary>
    ''' The client size fixes the viewport that the fit-page, fit-width and zoom tests measure
    ''' against.
    ''' </summary>
    Private ReadOnly _form As New Form With {.ClientSize = New Size(1200, 900)}
    Private ReadOnly _uiErrors As New List(Of String)()
    ''' <summary>
    ''' Kept in a field so that RemoveHandler in Dispose gets the same delegate. A new lambda there
    ''' would not match, and the handler would stay on Application.ThreadException.
    ''' </summary>
    Private ReadOnly _onUiError As Threading.ThreadExceptionEventHandler = Sub(sender, e) _uiErrors.Add(e.Exception.ToString())
    Private _view As PdfDocumentView
    Private _path As String

    Public Sub New()
        TestSupport.Init()
        AddHandler Application.ThreadException, _onUiError
        ' The form is shown and pumped once before any view is added, so each view joins a form
        ' that is already on screen.
        _form.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' All cleanup runs before the asserts, so a failed assert still leaves the form and
        ' workspace disposed and the handler removed.
        _modals.Dispose()
        _form.Dispose()
        _workspace.Dispose()
        RemoveHandler Application.ThreadException, _onUiError
        Assert.Empty(_modals.Unanswered)
        ' Errors are checked only here, after the test body, so a UI exception fails the test even
        ' when the test's own asserts passed.
        Assert.Empty(_uiErrors)
    End Sub

#Region "Helpers"

    Private Sub Open(ParamArray pageTexts As String())
        ' MakePdf writes one page per text. The path is kept so that tests can read the original
        ' file after saving.
        _path = TestSupport.MakePdf(Path.Combine(_folder, "doc.pdf"), pageTexts)
        ShowView()
    End Sub

    Private Sub ShowView()
        ' DoEvents lets the docked view lay out and draw its first page before a test reads sizes
        ' or pixels.
        _view = New PdfDocumentView(_workspace.OpenDocument(_path)) With {.Dock = DockStyle.Fill}
        _form.Controls.Add(_view)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' This is the session's working copy. Page tools change it at once, so their tests read it,
    ''' while tests of objects on the page read _path after SaveDocumentWithEditableText.
    ''' </summary>
    Private ReadOnly Property Working As String
        Get
            Return _view.DocumentSession.WorkingPath
        End Get
    End Property

    Private Function Field(Of T)(name As String) As T
        ' GetField returns Nothing for a name the view does not have, so a renamed field shows up
        ' here as a NullReferenceException.
        Return CType(GetType(PdfDocumentView).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_view), T)
    End Function

    Private ReadOnly Property Picture As PictureBox
        Get
            Return Field(Of PictureBox)("_pagePicture")
        End Get
    End Property

    ''' <summary>Raises MouseDown, MouseMove or MouseUp on the page picture at fractions of its size.</summary>
    Private Sub Mouse(eventName As String, xRatio As Double, yRatio As Double)
        ' Fractions follow the picture's current size: at 0.2 on a picture 500 px wide, x is 100.
        MouseAt(eventName, CInt(Picture.Width * xRatio), CInt(Picture.Height * yRatio))
    End Sub

    Private Sub MouseAt(eventName As String, x As Integer, y As Integer)
        ' Left button, one click, no wheel delta.
        Dim args As New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
        ' The protected On… method is called by reflection, so the handlers run at once without
        ' the message loop. eventName must be MouseDown, MouseMove or MouseUp.
        GetType(Control).GetMethod("On" & eventName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Picture, {args})
    End Sub

    ''' <summary>
    ''' Answers Mono's file or folder dialog: the common dialog behind the form (DialogForm.owner)
    ''' gets the path, then the form's accept button is clicked.
    ''' </summary>
    Private Shared Function ChoosePath(chosen As String) As Action(Of Form)
        Return Sub(form)
                   ' The form shown for the dialog keeps the dialog component in its private owner
                   ' field.
                   Dim dialog = form.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
                   If TypeOf dialog Is FolderBrowserDialog Then
                       DirectCast(dialog, FolderBrowserDialog).SelectedPath = chosen
                   Else
                       ' File dialogs take the path from FileDialog's private file name combo box,
                       ' which the accept button then reads.
                       DirectCast(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), ComboBox).Text = chosen
                   End If
                   form.AcceptButton.PerformClick()
               End Sub
    End Function

    ''' <summary>An answer that sets the dialog's first text box, then clicks a button.</summary>
    Private Shared Function FillAndClick(text As String, button As String) As Action(Of Form)
        Return Sub(form)
                   ' Only the first text box in descendant order is filled; the dialog's other
                   ' boxes keep their values.
                   TestSupport.Descendants(form).OfType(Of TextBox)().First().Text = text
                   TestSupport.ClickButton(form, button)
               End Sub
    End Function

    Private Shared Function WidthsAndHeights(pdfPath As String) As SizeF()
        Using document = PdfiumDocumentLoader.Load(pdfPath)
            ' ToArray copies the sizes before the document is disposed. Sizes are in points, 595
            ' by 842 for the pages these tests make.
            Return document.PageSizes.ToArray()
        End Using
    End Function

    Private Shared Function PageTexts(pdfPath As String) As String()
        Using document = PdfiumDocumentLoader.Load(pdfPath)
            ' Trim drops surrounding whitespace, so a blank page reads as an empty string and a
            ' page made from "one" reads as "one".
            Return Enumerable.Range(0, document.PageCount).Select(Function(index) document.GetPdfText(index).Trim()).ToArray()
        End Using
    End Function

    ''' <summary>Where a piece of a page's text lies, in points from the top left.</summary>
    Private Shared Function WordBounds(pdfPath As String, pageIndex As Integer, word As String) As PdfiumViewer.PdfTextBounds
        Using document = PdfiumDocumentLoader.Load(pdfPath)
            ' IndexOf finds only the first occurrence. The bounds are the first rectangle of that
            ' span, so a word that wrapped would give just its first piece.
            Dim start = document.GetPdfText(pageIndex).IndexOf(word)
            Assert.True(start >= 0, word & " is not on the page")
            Return document.GetPdfTextBounds(pageIndex, start, word.Length)(0)
        End Using
    End Function

    Private Shared Function OpenPdf(pdfPath As String) As PdfSharp.Pdf.PdfDocument
        ' Opened in import mode. Callers only read pages, rotation, outlines, annotations and
        ' resources from the result.
        Return PdfReader.Open(pdfPath, PdfDocumentOpenMode.Import)
    End Function

    ''' <summary>Renders a page of a PDF file at 72 dpi, one pixel per point.</summary>
    Private Shared Function Render(pdfPath As String, pageIndex As Integer) As Bitmap
        Using document = PdfiumDocumentLoader.Load(pdfPath)
            Dim size = document.PageSizes(pageIndex)
            ' Width and height in points at 72 dpi make one pixel per point, so fractions and
            ' point bounds map straight to pixels. Annotations are drawn too.
            Using image = document.Render(pageIndex, CInt(size.Width), CInt(size.Height), 72, 72, PdfiumViewer.PdfRenderFlags.Annotations)
                ' The copy outlives the disposed render and document.
                Return New Bitmap(image)
            End Using
        End Using
    End Function

    ''' <summary>Counts dark pixels in an area given as fractions of the image.</summary>
    Private Shared Function Ink(image As Bitmap, left As Double, top As Double, width As Double, height As Double) As Integer
        Dim count = 0
        ' Both loop bounds are inclusive, so the area is one pixel wider and taller than its
        ' fractions, and a height of 0 still checks one row. For example, left 0.1 and width 0.1
        ' on a 595 px page scan x from 60 to 119.
        For x = CInt(image.Width * left) To CInt(image.Width * (left + width))
            For y = CInt(image.Height * top) To CInt(image.Height * (top + height))
                ' Brightness under 0.5 counts as ink; white and light colours do not.
                If image.GetPixel(x, y).GetBrightness() < 0.5F Then count += 1
            Next
        Next
        Return count
    End Function

    Private Function TextObjects(role As String) As List(Of PdfTextObject)
        ' Role tells the kinds of text object apart. Added text has an empty role, page lines have
        ' PdfOriginalText, OCR results have OcrText, and stamps and watermarks have Stamp and
        ' Watermark.
        Return Field(Of List(Of PdfTextObject))("_editableTextObjects").Where(Function(item) item.Role = role).ToList()
    End Function

#End Region

#Region "Viewing"

    <Fact>
    Public Sub PagesRenderAndNavigateByCommandAndThumbnail()
        ' The three leading line feeds push the last page's text down into the band the ink probe
        ' below looks at. The first line of the other pages sits above that band, about 55 to 72
        ' points down a page of 842, as the edit-mode test checks.
        Open("one", "two", vbLf & vbLf & vbLf & "three")
        Dim thumbnails = Field(Of ListBox)("_pages")
        ' One thumbnail image per page.
        Assert.Equal(3, Field(Of List(Of Image))("_thumbnailImages").Count)
        Assert.Equal(0, thumbnails.TopIndex)

        ' Three steps from the first of three pages end on the last page, so the third step stays
        ' at index 2.
        _view.GoToNextPage()
        _view.GoToNextPage()
        _view.GoToNextPage()
        Assert.Equal(2, _view.CurrentPageIndex)
        ' The probe covers 0.1 to 0.2 of the width and 0.15 to 0.19 of the height of the shown
        ' page image.
        Assert.True(Ink(CType(Picture.Image, Bitmap), 0.1, 0.15, 0.1, 0.04) > 0)
        _view.GoToPreviousPage()
        Assert.Equal(1, _view.CurrentPageIndex)

        thumbnails.ClearSelected()
        ' Selecting a thumbnail in the list changes the shown page, as a click on it would.
        thumbnails.SetSelected(0, True)
        Assert.Equal(0, _view.CurrentPageIndex)
        ' The first page has no ink in that band, so the picture really changed back.
        Assert.Equal(0, Ink(CType(Picture.Image, Bitmap), 0.1, 0.15, 0.1, 0.04))
    End Sub

    <Fact>
    Public Sub ZoomStepsAndFitModesSizeThePage()
        Open("one")
        Dim viewport = Field(Of Panel)("_viewerViewport")
        Dim fitted = Picture.Width
        ' The opened view shows the page at fit-page size, with the page height about 40 px less
        ' than the viewport height.
        Assert.InRange(Picture.Height, viewport.ClientSize.Height - 41, viewport.ClientSize.Height - 39)

        _view.ZoomInDocument()
        ' One zoom step scales the width by 1.15, within 2 px of rounding. Zooming out returns to
        ' the fitted width.
        Assert.InRange(Picture.Width, fitted * 1.15 - 2, fitted * 1.15 + 2)
        _view.ZoomOutDocument()
        Assert.InRange(Picture.Width, fitted - 2, fitted + 2)

        _view.FitWidth()
        ' FitWidth leaves about 40 px of the viewport width beside the page, as fit-page does in
        ' height.
        Assert.InRange(Picture.Width, viewport.ClientSize.Width - 41, viewport.ClientSize.Width - 39)
        _view.FitPage()
        ' FitPage gives back exactly the width the view opened with.
        Assert.Equal(fitted, Picture.Width)

        ' A zoom while the view is scrolled down keeps the page at its place in the scrolled
        ' content: scrolled back up, its top is 24 px down, with no gap above it.
        For count = 1 To 4
            ' Four steps make the page larger than the viewport, so it can scroll.
            _view.ZoomInDocument()
        Next
        viewport.AutoScrollPosition = New Point(0, 100000)
        _view.ZoomInDocument()
        viewport.AutoScrollPosition = Point.Empty
        Assert.Equal(24, Picture.Top)
    End Sub

#End Region

#Region "Objects"

    <Fact>
    Public Sub AddedTextIsInTheSavedOriginal()
        Open("one")
        ' In add-text mode, a press on the page opens the overlay editor at that point. Its text
        ' goes in with the overlay's Áp dụng button.
        _view.BeginAddTextMode()
        Mouse("MouseDown", 0.2, 0.3)
        Field(Of TextBox)("_textEditor").Text = "Added words"
        TestSupport.ClickButton(Field(Of Panel)("_textOverlay"), "Áp dụng")

        ' Saving writes the edits into the original file at _path, which the bounds below are read
        ' from.
        _view.SaveDocumentWithEditableText()

        Dim added = WordBounds(_path, 0, "Added words")
        ' On a 595 by 842 point page, 0.2 and 0.3 put the click at x 119 and y about 252.6. The
        ' text may start up to 5 points left or 10 points right of it, and up to 20 points below.
        Assert.InRange(added.Left, 0.2 * 595 - 5, 0.2 * 595 + 10)
        Assert.InRange(added.Top, 0.3 * 842, 0.3 * 842 + 20)
        ' A save leaves the session clean.
        Assert.False(_view.DocumentSession.IsDirty)
    End Sub

    <Fact>
    Public Sub InlineEditOfATextObjectIsSaved()
        Open("one")
        _view.BeginAddTextMode()
        Mouse("MouseDown", 0.2, 0.3)
        Field(Of TextBox)("_textEditor").Text = "Before edit"
        TestSupport.ClickButton(Field(Of Panel)("_textOverlay"), "Áp dụng")

        ' A press and release at (0.8, 0.8), away from the new text, comes before the double click
        ' on it.
        Mouse("MouseDown", 0.8, 0.8)
        Mouse("MouseUp", 0.8, 0.8)
        ' Single also checks that the apply step made exactly one added text object.
        Dim item = TextObjects("").Single()
        DoubleClickText(item)
        ShownEditor(item).Text = "After edit"
        ' A press on the page away from the editor ends the inline edit, so the save sees the new
        ' text.
        Mouse("MouseDown", 0.8, 0.8)
        _view.SaveDocumentWithEditableText()

        ' Both checks are needed: the new text must be there, and the old text must be gone rather
        ' than kept beside it.
        Dim text = PageTexts(_path)(0)
        Assert.Contains("After edit", text)
        Assert.DoesNotContain("Before edit", text)
    End Sub

    <Fact>
    Public Sub ClickedTextStaysWhereItIsOnceTheButtonIsUp()
        Open("one")
        _view.BeginAddTextMode()
        Mouse("MouseDown", 0.2, 0.3)
        Field(Of TextBox)("_textEditor").Text = "Clicked"
        TestSupport.ClickButton(Field(Of Panel)("_textOverlay"), "Áp dụng")
        Dim item = TextObjects("").Single()

        ' The press starts a possible drag. The release is not raised, as under Mono (see
        ' ClickText).
        ClickText(item, 1)
        ' The pointer moves 40 px and MouseMove reports no button held, so the text must not
        ' follow it.
        Cursor.Position = Cursor.Position + New Size(40, 40)
        GetType(Control).GetMethod("OnMouseMove", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(TextPanel(item), {New MouseEventArgs(MouseButtons.None, 0, 5, 5, 0)})

        ' The text keeps the fractions of the point where it was added.
        Assert.Equal({0.2, 0.3}, {Math.Round(item.XRatio, 2), Math.Round(item.YRatio, 2)})
    End Sub

    <Fact>
    Public Sub PlainClickOnALineOfThePageLeavesTheSavedPageAsItWas()
        Open("alpha beta" & vbLf & "gamma delta")
        ' The page rendered before any edit is the reference for the pixel comparison.
        Dim before = Render(_path, 0)
        _view.BeginEditTextMode()
        ' Index 1 is the second line, "gamma delta".
        Dim line = TextObjects("PdfOriginalText")(1)

        ' A single press, a move of zero and a press elsewhere edit nothing, so the save must not
        ' change the page.
        ClickText(line, 1)
        MoveOverText(line, Size.Empty)
        Mouse("MouseDown", 0.8, 0.8)
        _view.SaveDocumentWithEditableText()

        ' A cover box or a second copy of the line would change the rendered page.
        Using after = Render(_path, 0)
            ' Counts every pixel that differs between the two renders; any difference fails the
            ' test.
            Assert.Equal(0, Enumerable.Range(0, after.Width).Sum(Function(x) Enumerable.Range(0, after.Height).Count(Function(y) after.GetPixel(x, y) <> before.GetPixel(x, y))))
        End Using
    End Sub

    <Fact>
    Public Sub InlineEditOfALineOfThePageIsSaved()
        Open("alpha beta" & vbLf & "gamma delta")
        ' Both bounds come from the original before editing. lineStart gives where the new text
        ' must begin, and oldWord gives where no old ink may remain.
        Dim lineStart = WordBounds(_path, 0, "gamma")
        Dim oldWord = WordBounds(_path, 0, "delta")
        _view.BeginEditTextMode()
        Dim line = TextObjects("PdfOriginalText")(1)

        DoubleClickText(line)
        ' The pointer moves on once the editor is open; the line stays at its place.
        MoveOverText(line, New Size(-20, 30))
        ' The shown editor must still be in the line's own panel on the page after the pointer
        ' moved.
        ShownEditor(line).Text = "new"
        Mouse("MouseDown", 0.8, 0.8)
        _view.SaveDocumentWithEditableText()

        AssertLineReplaced("new", oldWord)
        Dim newWord = WordBounds(_path, 0, "new")
        ' The new text must start within 3 points of where the line started, in both directions.
        Assert.InRange(newWord.Left, lineStart.Left - 3, lineStart.Left + 3)
        Assert.InRange(newWord.Top, lineStart.Top - 3, lineStart.Top + 3)
    End Sub

    <Fact>
    Public Sub PropertiesDialogEditOfALineOfThePageIsSaved()
        Open("alpha beta" & vbLf & "gamma delta")
        Dim oldWord = WordBounds(_path, 0, "delta")
        _view.BeginEditTextMode()
        Dim line = TextObjects("PdfOriginalText")(1)

        ClickText(line, 1)
        ' The answer is queued before the menu click, because the properties dialog is shown
        ' modally during PerformClick and answered there.
        _modals.Expect(FillAndClick("new", "Áp dụng"))
        ' Menu entries are found by their Tag, not their Text.
        TextPanel(line).ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(entry) CStr(entry.Tag) = "Thuộc tính...").PerformClick()
        _view.SaveDocumentWithEditableText()

        AssertLineReplaced("new", oldWord)
    End Sub

    <Fact>
    Public Sub ContextMenuDeleteRemovesTheTextRightClicked()
        Open("one")
        ' Two added texts: "first" at 0.3 and "second" at 0.5 of the height.
        For Each top In {0.3, 0.5}
            _view.BeginAddTextMode()
            Mouse("MouseDown", 0.2, top)
            Field(Of TextBox)("_textEditor").Text = If(top < 0.4, "first", "second")
            TestSupport.ClickButton(Field(Of Panel)("_textOverlay"), "Áp dụng")
        Next
        Dim texts = TextObjects("")
        ' The first text is selected and then the second is right-clicked, so deletion must take
        ' the right-clicked text, not the selected one.
        ClickText(texts(0), 1)

        Dim target As Control = TextPanel(texts(1)).Controls.OfType(Of Label)().Single()
        ' A right-button press on the second text's label, as a right click raises before its menu
        ' opens.
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)})
        target.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(entry) CStr(entry.Tag) = "Xóa").PerformClick()

        ' Only "first" is left.
        Assert.Equal({"first"}, TextObjects("").Select(Function(item) item.Text).ToArray())
    End Sub

    <Fact>
    Public Sub TextFormatRibbonBoldAndColourAreSaved()
        ' This test goes through FrmMain so that its ribbon buttons act on the view. _view is set
        ' to the view inside FrmMain so the field helpers and Mouse work on it.
        _path = TestSupport.MakePdf(Path.Combine(_folder, "doc.pdf"), "one")
        Using main As New Forms.FrmMain({_path})
            main.Show()
            Application.DoEvents()
            _view = TestSupport.Descendants(main).OfType(Of PdfDocumentView)().Single()
            _view.BeginAddTextMode()
            Mouse("MouseDown", 0.2, 0.3)
            Field(Of TextBox)("_textEditor").Text = "Styled words"
            TestSupport.ClickButton(Field(Of Panel)("_textOverlay"), "Áp dụng")

            ' B is the bold button on the main form.
            TestSupport.ClickButton(main, "B")
            ' The colour dialog opens when A▾ is clicked. Its answer sets red on the ColorDialog
            ' held in the Mono form's owner field, then confirms with OK.
            _modals.Expect(Sub(form)
                               DirectCast(form.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), ColorDialog).Color = Color.Red
                               TestSupport.ClickButton(form, "OK")
                           End Sub)
            TestSupport.ClickButton(main, "A▾")
            ' Saved inside the Using block, before FrmMain and its view are disposed.
            _view.SaveDocumentWithEditableText()
        End Using

        Dim fonts = OpenPdf(_path).Pages(0).Resources.Elements.GetDictionary("/Font")
        ' Each font resource is read through its reference, and at least one base font name must
        ' contain Bold.
        Assert.Contains(fonts.Elements.Values.Select(Function(font) CType(CType(font, PdfSharp.Pdf.Advanced.PdfReference).Value, PdfSharp.Pdf.PdfDictionary).Elements.GetName("/BaseFont")), Function(name) name.Contains("Bold"))
        Using page = Render(_path, 0)
            ' Counts columns in a 100 by 20 point area starting at the text's click point that
            ' hold a red pixel (R over 200, G under 80). More than 20 such columns means the text
            ' was drawn in red.
            Dim red = Enumerable.Range(CInt(page.Width * 0.2), 100).Count(Function(x) Enumerable.Range(CInt(page.Height * 0.3), 20).Any(Function(y) page.GetPixel(x, y).R > 200 AndAlso page.GetPixel(x, y).G < 80))
            Assert.True(red > 20, red.ToString())
        End Using
    End Sub

    Private Function TextPanel(item As PdfTextObject) As Panel
        ' Panels are kept by object Id, so an Id with no panel throws KeyNotFoundException.
        Return Field(Of Dictionary(Of String, Panel))("_textObjectControls")(item.Id)
    End Function

    ''' <summary>
    ''' Presses the left button on the control that shows a text object now (its label, else its
    ''' panel), as the n-th click of a series. The release is not raised: under Mono it never
    ''' arrives once the press has rebuilt the text controls.
    ''' </summary>
    Private Sub ClickText(item As PdfTextObject, clicks As Integer)
        ' The label takes the press when the text shows one; otherwise the panel does.
        Dim target As Control = If(CType(TextPanel(item).Controls.OfType(Of Label)().FirstOrDefault(), Control), TextPanel(item))
        ' The clicks count lets the handler tell a single press from the second press of a double
        ' click.
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {New MouseEventArgs(MouseButtons.Left, clicks, 5, 5, 0)})
    End Sub

    Private Sub DoubleClickText(item As PdfTextObject)
        ' Two presses with counts 1 and 2 and no release, as ClickText explains.
        ClickText(item, 1)
        ClickText(item, 2)
    End Sub

    ''' <summary>
    ''' Moves the pointer by the offset and raises MouseMove on the text's panel with the left
    ''' button, as Mono reports the moves that follow a press whose release never arrived.
    ''' </summary>
    Private Sub MoveOverText(item As PdfTextObject, offset As Size)
        ' The event coordinates stay at (5, 5), so any movement the view sees must come from
        ' Cursor.Position.
        Cursor.Position = Cursor.Position + offset
        GetType(Control).GetMethod("OnMouseMove", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(TextPanel(item), {New MouseEventArgs(MouseButtons.Left, 0, 5, 5, 0)})
    End Sub

    ''' <summary>The inline editor, checked to be shown in the text's current panel on the page.</summary>
    Private Function ShownEditor(item As PdfTextObject) As TextBox
        Dim editor = Field(Of TextBox)("_inlineTextEditor")
        ' The editor field must hold a visible editor.
        Assert.True(editor IsNot Nothing AndAlso editor.Visible, "no inline editor is shown")
        ' The editor must sit in the text's current panel, and that panel must lie on the page
        ' picture.
        Assert.Same(TextPanel(item), editor.Parent)
        Assert.Same(Picture, editor.Parent.Parent)
        Return editor
    End Function

    ''' <summary>
    ''' The saved original reads the new text (pdftotext) and shows no ink where a word of the old
    ''' line was: the old text stays in the content under a white cover.
    ''' </summary>
    Private Sub AssertLineReplaced(newText As String, oldWord As PdfiumViewer.PdfTextBounds)
        ' TestSupport.PageTexts is used here, not this class's Pdfium-based PageTexts.
        Assert.Contains(newText, TestSupport.PageTexts(_path)(0))
        Using page = Render(_path, 0)
            ' The old word's point bounds become fractions of the 72 dpi render; for example, a
            ' word at left 100 on a 595 px page gives 100/595.
            Assert.Equal(0, Ink(page, oldWord.Left / page.Width, oldWord.Top / page.Height, (oldWord.Right - oldWord.Left) / page.Width, (oldWord.Bottom - oldWord.Top) / page.Height))
        End Using
    End Sub

    <Fact>
    Public Sub EditTextModeTurnsThePageTextIntoObjects()
        Open("first line" & vbLf & "second line")
        _view.BeginEditTextMode()

        Dim lines = TextObjects("PdfOriginalText")
        ' Each line of the page becomes one object, in page order.
        Assert.Equal({"first line", "second line"}, lines.Select(Function(item) item.Text).ToArray())
        ' The first line starts 70 to 74 points from the left and 55 to 72 points from the top of
        ' the 595 by 842 page, stored as fractions.
        Assert.InRange(lines(0).XRatio, 70 / 595.0, 74 / 595.0)
        Assert.InRange(lines(0).YRatio, 55 / 842.0, 72 / 842.0)
        ' The second line lies lower on the page.
        Assert.True(lines(1).YRatio > lines(0).YRatio)
    End Sub

    <Fact>
    Public Sub EditTextModeReadsAPicturePageByOcr()
        Dim png = Path.Combine(_folder, "scan.png")
        ' The page holds only a picture of text and no text layer, so its words can only come from
        ' OCR.
        Using bitmap As New Bitmap(1400, 300)
            Using g = Graphics.FromImage(bitmap)
                g.Clear(Color.White)
                g.DrawString("SCANNED PAGE", New Font("DejaVu Sans", 60), Brushes.Black, 20, 80)
            End Using
            bitmap.Save(png, Imaging.ImageFormat.Png)
        End Using
        _path = Path.Combine(_folder, "scan.pdf")
        Using document As New PdfSharp.Pdf.PdfDocument()
            Dim page = document.AddPage()
            Using gfx = PdfSharp.Drawing.XGraphics.FromPdfPage(page), image = PdfSharp.Drawing.XImage.FromFile(png)
                ' 500 by 107 points keeps the bitmap's 1400:300 shape, about 4.67 to 1.
                gfx.DrawImage(image, 40, 60, 500, 107)
            End Using
            document.Save(_path)
        End Using
        ShowView()

        _view.BeginEditTextMode()

        ' The OCR objects are joined so the check holds however OCR splits the words into objects.
        Assert.Contains("SCANNED", String.Join(" ", TextObjects("OcrText").Select(Function(item) item.Text)))
    End Sub

    <Fact>
    Public Sub InsertedImageIsInTheSavedOriginal()
        Open("one")
        ' Inserting puts the picture on the shown page; it is not in the original file until the
        ' save.
        _view.InsertImageOnCurrentPage(TestSupport.MakeRedPng(_folder))
        _view.SaveDocumentWithEditableText()

        Using page = Render(_path, 0)
            ' The test expects the inserted red picture to cover the point at a quarter of the
            ' width and 15% of the height.
            Dim pixel = page.GetPixel(CInt(page.Width * 0.25), CInt(page.Height * 0.15))
            Assert.True(pixel.R > 200 AndAlso pixel.G < 80 AndAlso pixel.B < 80, pixel.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ShapeDrawnWithTheMouseIsInTheSavedOriginal()
        Open("one")
        _view.BeginShapeMode("Rectangle")
        ' The press at (0.2, 0.5) and the release at (0.6, 0.7) span the rectangle; the move
        ' between them is a drag step.
        Mouse("MouseDown", 0.2, 0.5)
        Mouse("MouseMove", 0.4, 0.6)
        Mouse("MouseUp", 0.6, 0.7)
        ' The new shape is selected once it is drawn.
        Assert.True(_view.HasSelectedShape)

        _view.SaveDocumentWithEditableText()

        Using page = Render(_path, 0)
            ' Thin strips across the left and right sides, at x 0.19 to 0.21 and 0.59 to 0.61,
            ' must hold ink.
            Assert.True(Ink(page, 0.19, 0.55, 0.02, 0.1) > 0)
            Assert.True(Ink(page, 0.59, 0.55, 0.02, 0.1) > 0)
            ' The inside between the sides must be empty, so the rectangle is drawn as an outline.
            Assert.Equal(0, Ink(page, 0.3, 0.55, 0.2, 0.1))
        End Using
    End Sub

    <Fact>
    Public Sub RotatedImageKeepsItsAspect()
        Open("one")
        _view.InsertImageOnCurrentPage(TestSupport.MakeRedPng(_folder))
        ' Turns the inserted picture, which RotateSelectedImage finds selected after the insert.
        _view.RotateSelectedImage(True)
        _view.SaveDocumentWithEditableText()

        Using page = Render(_path, 0)
            ' Collects red pixels (R over 200, G under 80) in the top-left quarter of the page.
            Dim red = (From x In Enumerable.Range(0, page.Width \ 2) From y In Enumerable.Range(0, page.Height \ 2)
                       Let c = page.GetPixel(x, y) Where c.R > 200 AndAlso c.G < 80 Select New Point(x, y)).ToList()
            ' The red area's box, taken from its extreme pixels, inclusive.
            Dim width = red.Max(Function(p) p.X) - red.Min(Function(p) p.X) + 1
            Dim height = red.Max(Function(p) p.Y) - red.Min(Function(p) p.Y) + 1
            ' Width over height must be close to 0.5.
            Assert.InRange(width / height, 0.47, 0.53)
        End Using
    End Sub

    <Fact>
    Public Sub ShapeBorderColourAndWidthReachTheSavedPdf()
        Open("one")
        _view.BeginShapeMode("Rectangle")
        Mouse("MouseDown", 0.2, 0.5)
        Mouse("MouseUp", 0.6, 0.7)
        ' Colour and width go to the selected shape, which is the rectangle just drawn.
        _view.ApplySelectedFormatColor(Color.Blue)
        _view.ApplySelectedFormatWidth(10)
        _view.SaveDocumentWithEditableText()

        Using page = Render(_path, 0)
            Dim row = CInt(page.Height * 0.6)
            ' Row 0.6 crosses the rectangle's left side at 0.2. The scan from 0.15 to 0.25 of the
            ' width counts the blue pixels on that row.
            Dim blue = Enumerable.Range(CInt(page.Width * 0.15), CInt(page.Width * 0.1)).Count(Function(x) page.GetPixel(x, row).B > 200 AndAlso page.GetPixel(x, row).R < 80)
            ' At one pixel per point, a 10 point border gives about 10 blue pixels.
            Assert.InRange(blue, 9, 11)
        End Using
    End Sub

    <Fact>
    Public Sub RotatedDrawingKeepsItsCentre()
        Open("one")
        _view.BeginDrawingMode()
        ' A horizontal stroke from x 0.3 to 0.5 at y 0.5, centred at (0.4, 0.5).
        Mouse("MouseDown", 0.3, 0.5)
        Mouse("MouseMove", 0.5, 0.5)
        Mouse("MouseUp", 0.5, 0.5)
        ' A 90 degree turn about the centre makes the stroke vertical through x 0.4.
        _view.ApplySelectedShapeRotation(90)
        _view.SaveDocumentWithEditableText()

        Using shown As New Bitmap(Picture.Width, Picture.Height)
            Picture.DrawToBitmap(shown, New Rectangle(Point.Empty, shown.Size))
            ' On screen there must be ink just above the centre (x 0.39 to 0.41, y 0.45 to 0.47)
            ' and none at the old left end near x 0.31.
            Assert.True(Ink(shown, 0.39, 0.45, 0.02, 0.02) > 0)
            Assert.Equal(0, Ink(shown, 0.31, 0.5, 0.02, 0))
        End Using
        Using page = Render(_path, 0)
            ' The saved page must show the same, so the turn was kept in the file.
            Assert.True(Ink(page, 0.39, 0.45, 0.02, 0.02) > 0)
            Assert.Equal(0, Ink(page, 0.31, 0.49, 0.02, 0.02))
        End Using
    End Sub

    <Fact>
    Public Sub DrawingResizedByItsHandlesFollowsThePointer()
        Open("one")
        _view.BeginDrawingMode()
        Mouse("MouseDown", 0.3, 0.5)
        Mouse("MouseMove", 0.4, 0.55)
        Mouse("MouseMove", 0.5, 0.6)
        Mouse("MouseUp", 0.5, 0.6)
        ' The list is read once; the checks below rely on the view changing this same list.
        Dim points = Field(Of List(Of PdfShapeObject))("_shapeObjects").Single().Points
        ' The stroke's far end in picture pixels, where its corner handle lies.
        Dim right = CInt(Picture.Width * 0.5)
        Dim bottom = CInt(Picture.Height * 0.6)

        ' The corner handle is dragged in two moves; the far end lands under the pointer.
        MouseAt("MouseDown", right, bottom)
        MouseAt("MouseMove", right + 20, bottom + 20)
        MouseAt("MouseMove", right + 40, bottom + 40)
        MouseAt("MouseUp", right + 40, bottom + 40)
        ' The end point's fractions times the picture size must be within 1 px of where the
        ' pointer stopped.
        Assert.InRange(points.Last().X * Picture.Width, right + 39, right + 41)
        Assert.InRange(points.Last().Y * Picture.Height, bottom + 39, bottom + 41)

        ' The left handle dragged past the page stops the left end at the page edge; the right
        ' end stays.
        Dim left = CInt(Picture.Width * 0.3)
        ' Halfway between the stroke's top at 0.5 of the height and its new bottom, which is where
        ' the left handle sits.
        Dim middle = (CInt(Picture.Height * 0.5) + bottom + 40) \ 2
        MouseAt("MouseDown", left, middle)
        ' -30 is left of the picture, past the page edge.
        MouseAt("MouseMove", -30, middle)
        MouseAt("MouseUp", -30, middle)
        Assert.Equal(0, points.First().X)
        Assert.InRange(points.Last().X * Picture.Width, right + 39, right + 41)
    End Sub

    <Fact>
    Public Sub MarqueeOverTwoObjectsThenDeleteRemovesBoth()
        Open("one")
        For Each top In {0.4, 0.7}
            _view.BeginShapeMode("Rectangle")
            Mouse("MouseDown", 0.3, top)
            Mouse("MouseUp", 0.6, top + 0.1)
        Next
        ' The marquee from (0.1, 0.3) to (0.9, 0.9) encloses both rectangles, which span x 0.3 to
        ' 0.6 at heights 0.4 to 0.5 and 0.7 to 0.8.
        Mouse("MouseDown", 0.1, 0.3)
        Mouse("MouseMove", 0.5, 0.6)
        Mouse("MouseUp", 0.9, 0.9)
        ' ProcessCmdKey is the view's own key path. Delete with an empty message removes the
        ' selection.
        GetType(PdfDocumentView).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_view, {New Message(), Keys.Delete})
        _view.SaveDocumentWithEditableText()

        Using page = Render(_path, 0)
            ' There must be no ink where either rectangle was.
            Assert.Equal(0, Ink(page, 0.25, 0.35, 0.4, 0.6))
        End Using
        ' The page's own text is left, so only the selected objects were removed.
        Assert.Equal("one", PageTexts(_path)(0))
    End Sub

    ''' <summary>
    ''' The left handle of an image, a text and a group, each dragged past the page's left edge:
    ''' the left side stops at the edge and the right side stays where it was.
    ''' </summary>
    <Fact>
    Public Sub LeftHandlesDraggedPastThePageKeepTheRightEdge()
        Open("one")
        ' dragPastThePage presses a resize handle found by its Tag, moves the pointer 40 px left
        ' of the picture at the handle's height, and releases.
        Dim dragPastThePage = Sub(tag As String)
                                  ' Single requires that exactly one visible handle carries that
                                  ' tag at a time.
                                  Dim handle = TestSupport.Descendants(Picture).Single(Function(control) Equals(control.Tag, tag) AndAlso control.Visible)
                                  Dim raise = Sub(eventName As String) GetType(Control).GetMethod("On" & eventName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(handle, {New MouseEventArgs(MouseButtons.Left, 1, 3, 3, 0)})
                                  ' The pointer is put on the handle's own (3, 3) before the
                                  ' press, since the drag is measured from Cursor.Position.
                                  Cursor.Position = handle.PointToScreen(New Point(3, 3))
                                  raise("MouseDown")
                                  Cursor.Position = Picture.PointToScreen(New Point(-40, handle.Top))
                                  raise("MouseMove")
                                  raise("MouseUp")
                              End Sub

        _view.InsertImageOnCurrentPage(TestSupport.MakeRedPng(_folder))
        Dim image = Field(Of List(Of PdfImageObject))("_editableImageObjects").Single()
        ' The right edge before the drag, as a fraction of the page width.
        Dim imageRight = image.XRatio + image.WidthRatio
        dragPastThePage("imgresize:L")
        Assert.Equal(0, image.XRatio)
        ' The right edge must move by less than 0.002 of the page width.
        Assert.InRange(image.XRatio + image.WidthRatio, imageRight - 0.002, imageRight + 0.002)

        _view.BeginAddTextMode()
        Mouse("MouseDown", 0.2, 0.6)
        Field(Of TextBox)("_textEditor").Text = "Resized"
        TestSupport.ClickButton(Field(Of Panel)("_textOverlay"), "Áp dụng")
        Dim text = TextObjects("").Single()
        Dim textRight = text.XRatio + text.WidthRatio
        dragPastThePage("resize:L")
        Assert.Equal(0, text.XRatio)
        Assert.InRange(text.XRatio + text.WidthRatio, textRight - 0.002, textRight + 0.002)

        For Each top In {0.75, 0.85}
            _view.BeginShapeMode("Rectangle")
            Mouse("MouseDown", 0.3, top)
            Mouse("MouseUp", 0.6, top + 0.05)
        Next
        ' The marquee around both rectangles makes the group whose left handle is dragged.
        Mouse("MouseDown", 0.1, 0.72)
        Mouse("MouseMove", 0.5, 0.8)
        Mouse("MouseUp", 0.9, 0.95)
        dragPastThePage("groupresize:L")
        For Each shape In Field(Of List(Of PdfShapeObject))("_shapeObjects")
            Assert.Equal(0, shape.X1Ratio)
            ' Each rectangle ran from 0.3 to 0.6; after the drag each starts at 0 and still ends
            ' at 0.6.
            Assert.InRange(shape.X2Ratio, 0.598, 0.602)
        Next
    End Sub

    <Fact>
    Public Sub StampIsPlacedWhereThePageIsClicked()
        Open("one")
        ' The stamp text is given when the mode starts, and the next press places the stamp.
        _view.BeginStampMode("CHECKED")
        Mouse("MouseDown", 0.5, 0.5)

        Dim stamp = TextObjects("Stamp").Single()
        Assert.Equal("CHECKED", stamp.Text)
        ' The stamp must be centred on the click within 0.02 of the page size.
        Assert.InRange(stamp.XRatio + stamp.WidthRatio / 2, 0.48, 0.52)
        Assert.InRange(stamp.YRatio + stamp.HeightRatio / 2, 0.48, 0.52)
        _view.SaveDocumentWithEditableText()
        ' The saved stamp keeps its text in the page.
        Assert.Contains("CHECKED", PageTexts(_path)(0))
    End Sub

    <Fact>
    Public Sub ImageBackgroundAndOpacityKeepTheirTransparencyInAPdf13File()
        _path = TestSupport.NewPdf("one")
        Using document = PdfReader.Open(_path, PdfDocumentOpenMode.Modify)
            ' Version 13 marks the file as PDF 1.3 before the view opens it.
            document.Version = 13
            document.Save(_path)
        End Using
        ShowView()
        Dim png = Path.Combine(_folder, "dot.png")
        Using bitmap As New Bitmap(200, 200)
            Using g = Graphics.FromImage(bitmap)
                g.Clear(Color.White)
                ' A blue disc on a white square, so background removal has a white area to clear.
                g.FillEllipse(Brushes.Blue, 50, 50, 100, 100)
            End Using
            bitmap.Save(png, Imaging.ImageFormat.Png)
        End Using

        _view.InsertImageOnCurrentPage(png)
        _view.RemoveSelectedImageBackground()
        ' Opacity is changed as well, so both transparency steps must survive the save.
        _view.CycleSelectedImageOpacity()
        _view.SaveDocumentWithEditableText()

        ' pdfimages -list prints a row per image with its type; a " smask " row shows that a soft
        ' mask was written.
        Assert.Contains(" smask ", MainWindowSupport.RunTool("pdfimages", "-list """ & _path & """"))
    End Sub

#End Region

#Region "Pages"

    ''' <summary>
    ''' Draws a rectangle with the mouse on the page after the shown one and comes back, so a page
    ''' tool can be checked to carry the drawn object with its page.
    ''' </summary>
    Private Sub DrawOnTheNextPage()
        ' The shape lands on the next page, whose index is recorded in the shape's PageIndex.
        _view.GoToNextPage()
        _view.BeginShapeMode("Rectangle")
        Mouse("MouseDown", 0.2, 0.5)
        Mouse("MouseUp", 0.6, 0.7)
        ' The view returns to the page before the one with the shape, so the page tool acts there.
        _view.GoToPreviousPage()
    End Sub

    Private Function ShapePages() As Integer()
        ' The page index of each shape, in list order.
        Return Field(Of List(Of PdfShapeObject))("_shapeObjects").Select(Function(item) item.PageIndex).ToArray()
    End Function

    <Fact>
    Public Sub RotateCurrentTurnsOnlyTheShownPage()
        Open("one", "two")
        _view.GoToNextPage()
        _view.RotateCurrent(True)
        Using document = OpenPdf(Working)
            ' Only the second page turns: the rotations are 0 and 90.
            Assert.Equal({0, 90}, document.Pages.Cast(Of PdfSharp.Pdf.PdfPage)().Select(Function(page) page.Rotate).ToArray())
        End Using
        ' The shown page stays the same.
        Assert.Equal(1, _view.CurrentPageIndex)
    End Sub

    <Fact>
    Public Sub DeleteCurrentPageAsksThenShowsTheNextPage()
        Open("one", "two", "three")
        _view.GoToNextPage()
        ' Starting from page index 1, the shape goes on index 2, and then the view returns to
        ' index 1.
        DrawOnTheNextPage()
        ' One Yes per delete; Dispose fails if either answer is left unused.
        _modals.Expect(ModalAnswers.Reply(DialogResult.Yes), ModalAnswers.Reply(DialogResult.Yes))
        _view.DeleteCurrentPage()
        ' The page at index 1 is deleted. The next page moves into index 1 and is shown, and the
        ' shape follows it from 2 to 1.
        Assert.Equal({"one", "three"}, PageTexts(Working))
        Assert.Equal(1, _view.CurrentPageIndex)
        Assert.Equal({1}, ShapePages())

        ' Deleting the last page goes back to the page before it, and the shape on the deleted
        ' page is removed with it.
        _view.DeleteCurrentPage()
        Assert.Equal({"one"}, PageTexts(Working))
        Assert.Equal(0, _view.CurrentPageIndex)
        Assert.Empty(ShapePages())
    End Sub

    <Fact>
    Public Sub DuplicateCurrentPageShowsTheCopy()
        Open("one", "two")
        DrawOnTheNextPage()
        ' The copy of the first page goes in at index 1 and is shown, and the shape's page moves
        ' from 1 to 2.
        _view.DuplicateCurrentPage()
        Assert.Equal({"one", "one", "two"}, PageTexts(Working))
        Assert.Equal(1, _view.CurrentPageIndex)
        Assert.Equal({2}, ShapePages())
    End Sub

    <Fact>
    Public Sub PastedPageGoesAfterTheShownPage()
        Open("one", "two")
        DrawOnTheNextPage()
        Dim menu = Field(Of ContextMenuStrip)("_pageContextMenu")
        ' Here menu entries are found by their Text: Sao chép, then Dán, with the first page
        ' shown.
        menu.Items.Cast(Of ToolStripItem)().First(Function(entry) entry.Text = "Sao chép").PerformClick()
        menu.Items.Cast(Of ToolStripItem)().First(Function(entry) entry.Text = "Dán").PerformClick()
        Assert.Equal({"one", "one", "two"}, PageTexts(Working))
        Assert.Equal(1, _view.CurrentPageIndex)
        Assert.Equal({2}, ShapePages())
    End Sub

    <Fact>
    Public Sub MoveCurrentPageFollowsThePage()
        Open("one", "two", "three")
        DrawOnTheNextPage()
        ' 1 moves the shown page one place later. one and two swap, the view follows the page to
        ' index 1, and the shape on two moves to 0.
        _view.MoveCurrentPage(1)
        Assert.Equal({"two", "one", "three"}, PageTexts(Working))
        Assert.Equal(1, _view.CurrentPageIndex)
        Assert.Equal({0}, ShapePages())
    End Sub

    <Fact>
    Public Sub InsertBlankPageAfterCurrentShowsIt()
        Open("one", "two")
        DrawOnTheNextPage()
        _view.InsertBlankPageAfterCurrent()
        ' The blank page reads as an empty string, and the shape's page moves from 1 to 2.
        Assert.Equal({"one", "", "two"}, PageTexts(Working))
        Assert.Equal(1, _view.CurrentPageIndex)
        Assert.Equal({2}, ShapePages())
    End Sub

    <Fact>
    Public Sub InsertedPdfGoesAfterTheShownPage()
        Open("one", "two")
        DrawOnTheNextPage()
        _view.InsertPdfAfterCurrent(TestSupport.MakePdf(Path.Combine(_folder, "add.pdf"), "add A", "add B"))
        ' Both inserted pages go in after the first page, and two, with the shape, moves from 1 to
        ' 3.
        Assert.Equal({"one", "add A", "add B", "two"}, PageTexts(Working))
        Assert.Equal(1, _view.CurrentPageIndex)
        Assert.Equal({3}, ShapePages())
    End Sub

    <Fact>
    Public Sub DraggingAPageReordersThem()
        Open("one", "two", "three")
        ' Page indices {0} dropped at position 3, past the last of three pages, move the first
        ' page to the end.
        GetType(PdfDocumentView).GetMethod("ReorderPagesByDrag", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_view, {New List(Of Integer) From {0}, 3})
        Assert.Equal({"two", "three", "one"}, PageTexts(Working))
        Assert.Equal(2, _view.CurrentPageIndex)
        ' Both the shown page and the selection follow the moved page to index 2.
        Assert.Equal({2}, _view.SelectedPageIndices.ToArray())
    End Sub

    <Fact>
    Public Sub UndoRestoresTheStateBeforeTheLastAction()
        Open("one", "two")
        _view.DuplicateCurrentPage()
        _view.RotateCurrent(True)

        ' One undo reverses only the turn: three pages remain, none rotated, and the shown page
        ' stays at 1.
        Assert.True(_view.UndoLastAction())

        Using document = OpenPdf(Working)
            Assert.Equal({0, 0, 0}, document.Pages.Cast(Of PdfSharp.Pdf.PdfPage)().Select(Function(page) page.Rotate).ToArray())
        End Using
        Assert.Equal(1, _view.CurrentPageIndex)
    End Sub

#End Region

#Region "Page layout"

    <Fact>
    Public Sub PageSizeDialogSetsAPreset()
        Open("one", "two")
        _modals.Expect(Sub(dialog)
                           ' Index 2 of the size list. The asserts expect about 420 by 595 points,
                           ' the A5 size.
                           TestSupport.Descendants(dialog).OfType(Of ComboBox)().First().SelectedIndex = 2
                           TestSupport.ClickButton(dialog, "OK")
                       End Sub)
        _view.ShowPageSizeDialog()
        Dim sizes = WidthsAndHeights(Working)
        Assert.InRange(sizes(0).Width, 419, 420)
        Assert.InRange(sizes(0).Height, 595, 596)
        ' The second page keeps its width of 595, so the preset went on the shown page only.
        Assert.Equal(595, sizes(1).Width)
    End Sub

    <Fact>
    Public Sub CropDialogCutsTheMargins()
        Open("one")
        _modals.Expect(Sub(dialog)
                           Dim margins = TestSupport.Descendants(dialog).OfType(Of NumericUpDown)().ToList()
                           ' The first two margin boxes get 10 and 20.
                           margins(0).Value = 10
                           margins(1).Value = 20
                           TestSupport.ClickButton(dialog, "Cắt trang")
                       End Sub)
        _view.ShowPageMarginsDialog()
        Dim size = WidthsAndHeights(Working)(0)
        ' The asserts fit the values read as millimetres: 10 mm is about 28.3 points, and 595 −
        ' 28.3 ≈ 566.7; 20 mm is about 56.7 points, and 842 − 56.7 ≈ 785.3.
        Assert.InRange(size.Width, 566, 567)
        Assert.InRange(size.Height, 785, 786)
    End Sub

    <Fact>
    Public Sub ContentScaleShrinksThePageContent()
        Open("one")
        _view.StartPageContentScaleMode()
        ' The drag goes from 3 px inside the bottom-right corner to the middle of the picture,
        ' which halves the content.
        MouseAt("MouseDown", Picture.Width - 3, Picture.Height - 3)
        MouseAt("MouseMove", Picture.Width \ 2, Picture.Height \ 2)
        MouseAt("MouseUp", Picture.Width \ 2, Picture.Height \ 2)
        TestSupport.ClickButton(Field(Of Panel)("_pageContentScaleToolbar"), "Áp dụng")

        Dim bounds = WordBounds(Working, 0, "one")
        ' Scaled by half toward the top left, the word that began near 72 points starts near 36,
        ' and its bottom lands 36 to 42 points from the top.
        Assert.InRange(bounds.Left, 36, 42)
        Assert.InRange(bounds.Bottom, 36, 42)
    End Sub

    <Fact>
    Public Sub ContentScaleKeepsTheTextOfATurnedPage()
        Open("one" & vbLf & "two" & vbLf & "three")
        _view.RotateCurrent(True)
        _view.StartPageContentScaleMode()
        MouseAt("MouseDown", Picture.Width - 3, Picture.Height - 3)
        MouseAt("MouseMove", Picture.Width \ 2, Picture.Height \ 2)
        MouseAt("MouseUp", Picture.Width \ 2, Picture.Height \ 2)
        TestSupport.ClickButton(Field(Of Panel)("_pageContentScaleToolbar"), "Áp dụng")

        ' The turned page reads as 842 by 595 after the scale.
        Assert.Equal(New SizeF(842, 595), WidthsAndHeights(Working)(0))
        ' The three lines survive, in order.
        Assert.Equal("one" & vbLf & "two" & vbLf & "three", TestSupport.PageTexts(Working)(0))
        Dim bounds = WordBounds(Working, 0, "one")
        Assert.InRange(bounds.Left, 380, 421)
        Assert.InRange(bounds.Top, 0, 60)
    End Sub

    <Fact>
    Public Sub ExtractWritesTheShownPageToTheChosenFile()
        Open("one", "two")
        _view.GoToNextPage()
        Dim output = Path.Combine(_folder, "extract.pdf")
        _modals.Expect(ChoosePath(output))
        ' With nothing else selected, the shown second page is the one written.
        _view.ExtractSelectedPagesDialog()
        Assert.Equal({"two"}, PageTexts(output))
    End Sub

    <Fact>
    Public Sub SplitWritesAFilePerPage()
        Open("one", "two")
        Dim output = Path.Combine(_folder, "split")
        Directory.CreateDirectory(output)
        ' First the folder dialog, then an OK for the message that follows.
        _modals.Expect(ChoosePath(output), ModalAnswers.Reply(DialogResult.OK))
        _view.SplitDocumentDialog()
        ' Files are named from the source name doc, Trang and a three-digit page number.
        Assert.Equal({"one"}, PageTexts(Path.Combine(output, "doc_Trang_001.pdf")))
        Assert.Equal({"two"}, PageTexts(Path.Combine(output, "doc_Trang_002.pdf")))
    End Sub

    <Fact>
    Public Sub ReplacePutsTheChosenPdfInPlaceOfTheShownPage()
        Open("one", "two", "three")
        Dim replacement = TestSupport.MakePdf(Path.Combine(_folder, "new.pdf"), "new A", "new B")
        ' A rectangle on the replaced page goes with it; one on the page after it follows that page.
        For count = 1 To 2
            _view.GoToNextPage()
            _view.BeginShapeMode("Rectangle")
            Mouse("MouseDown", 0.2, 0.5)
            Mouse("MouseUp", 0.6, 0.7)
        Next
        ' Back to index 1, the page that is replaced.
        _view.GoToPreviousPage()
        _modals.Expect(ChoosePath(replacement))
        _view.ReplaceSelectedPagesDialog()
        ' The two new pages take the place of two.
        Assert.Equal({"one", "new A", "new B", "three"}, PageTexts(Working))
        Assert.Equal(1, _view.CurrentPageIndex)

        _view.SaveDocumentWithEditableText()
        For Each index In {1, 2, 3}
            Using page = Render(_path, index)
                ' After saving, only three (now at index 3) keeps a rectangle. The rectangle on
                ' the replaced page is gone, and none lands on the new pages.
                Assert.Equal(index = 3, Ink(page, 0.19, 0.55, 0.02, 0.1) > 0)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub HeaderAndFooterGoOnEveryPage()
        Open("one", "two")
        _modals.Expect(Sub(dialog)
                           ' Direct children of the dialog: the first box is for the header and
                           ' the second for the footer.
                           Dim boxes = dialog.Controls.OfType(Of TextBox)().ToList()
                           boxes(0).Text = "Report head"
                           boxes(1).Text = "Foot note"
                           TestSupport.ClickButton(dialog, "Áp dụng")
                       End Sub)
        _view.HeaderFooterDialog()
        _view.SaveDocumentWithEditableText()
        Dim texts = PageTexts(_path)
        For Each page In {0, 1}
            Assert.Contains("Report head", texts(page))
            Assert.Contains("Foot note", texts(page))
            ' Each page also carries its number out of the total, for example Page 2 / 2.
            Assert.Contains($"Page {page + 1} / 2", texts(page))
        Next
    End Sub

    <Fact>
    Public Sub WatermarkIsAddedUpdatedAndDeleted()
        Open("one", "two")
        ' Thêm adds one Watermark text object per page.
        _modals.Expect(FillAndClick("DRAFT", "Thêm"))
        _view.WatermarkDialog()
        Assert.Equal({"DRAFT", "DRAFT"}, TextObjects("Watermark").Select(Function(item) item.Text).ToArray())
        _view.SaveDocumentWithEditableText()
        Assert.Contains("DRAFT", PageTexts(_path)(1))

        ' Cập nhật changes the text on every page.
        _modals.Expect(FillAndClick("FINAL", "Cập nhật"))
        _view.WatermarkDialog()
        Assert.Equal({"FINAL", "FINAL"}, TextObjects("Watermark").Select(Function(item) item.Text).ToArray())

        ' Xóa removes all watermark objects.
        _modals.Expect(Sub(dialog) TestSupport.ClickButton(dialog, "Xóa"))
        _view.WatermarkDialog()
        Assert.Empty(TextObjects("Watermark"))
    End Sub

    <Fact>
    Public Sub WatermarkScanRemovesARepeatedPicture()
        Dim png = Path.Combine(_folder, "logo.png")
        Using bitmap As New Bitmap(100, 100)
            Using g = Graphics.FromImage(bitmap)
                g.Clear(Color.Red)
            End Using
            bitmap.Save(png, Imaging.ImageFormat.Png)
        End Using
        _path = Path.Combine(_folder, "marked.pdf")
        ' The same image drawn at the same spot on both pages is what the scan reports as a
        ' repeated picture.
        Using document As New PdfSharp.Pdf.PdfDocument(), image = PdfSharp.Drawing.XImage.FromFile(png)
            For index = 1 To 2
                Using gfx = PdfSharp.Drawing.XGraphics.FromPdfPage(document.AddPage())
                    gfx.DrawImage(image, 200, 300, 100, 100)
                End Using
            Next
            document.Save(_path)
        End Using
        ShowView()

        ' Four dialogs are answered in order. In the watermark dialog the scan button opens the
        ' scan dialog; in the scan dialog the first candidate is checked and removed; then a Yes
        ' confirms, and an OK closes the message after.
        _modals.Expect(Sub(dialog)
                           TestSupport.ClickButton(dialog, "Quét / xóa Watermark có sẵn trong PDF...")
                           ' Setting DialogResult closes the first dialog once the scan has run.
                           dialog.DialogResult = DialogResult.Cancel
                       End Sub,
                       Sub(dialog)
                           TestSupport.Descendants(dialog).OfType(Of CheckedListBox)().Single().SetItemChecked(0, True)
                           TestSupport.ClickButton(dialog, "Xóa đã chọn")
                       End Sub,
                       ModalAnswers.Reply(DialogResult.Yes),
                       ModalAnswers.Reply(DialogResult.OK))
        _view.WatermarkDialog()

        Assert.Empty(PdfWatermarkRemovalService.Scan(Working).Candidates)
        Using page = Render(Working, 1)
            ' The picture covered 200 to 300 by 300 to 400 points. Its centre, at 250 by 350 with
            ' one pixel per point, must now be white.
            Assert.Equal(Color.White.ToArgb(), page.GetPixel(250, 350).ToArgb())
        End Using
        ' Undo brings the picture back, so the scan finds it again.
        Assert.True(_view.UndoLastAction())
        Assert.Single(PdfWatermarkRemovalService.Scan(Working).Candidates)
    End Sub

    <Fact>
    Public Sub WatermarkScanLeavesAPictureOfEachPageOwn()
        _path = Path.Combine(_folder, "scans.pdf")
        Using document As New PdfSharp.Pdf.PdfDocument()
            ' A different picture on each page, so nothing repeats.
            For Each colour In {Color.Red, Color.Blue}
                Dim png = Path.Combine(_folder, colour.Name & ".png")
                Using bitmap As New Bitmap(100, 100)
                    Using g = Graphics.FromImage(bitmap)
                        g.Clear(colour)
                    End Using
                    bitmap.Save(png, Imaging.ImageFormat.Png)
                End Using
                Using gfx = PdfSharp.Drawing.XGraphics.FromPdfPage(document.AddPage()), image = PdfSharp.Drawing.XImage.FromFile(png)
                    gfx.DrawImage(image, 200, 300, 100, 100)
                End Using
            Next
            document.Save(_path)
        End Using
        ShowView()

        _modals.Expect(Sub(dialog)
                           TestSupport.ClickButton(dialog, "Quét / xóa Watermark có sẵn trong PDF...")
                           dialog.DialogResult = DialogResult.Cancel
                       End Sub,
                       Sub(dialog)
                           ' With no repeated picture, the candidate list is disabled.
                           Assert.False(TestSupport.Descendants(dialog).OfType(Of CheckedListBox)().Single().Enabled)
                           dialog.DialogResult = DialogResult.Cancel
                       End Sub)
        _view.WatermarkDialog()
    End Sub

    <Fact>
    Public Sub BatesNumberGoesOnTheShownPage()
        Open("one", "two")
        _view.GoToNextPage()
        ' CASE- is the prefix, and the number is added after it.
        _modals.Expect(FillAndClick("CASE-", "Áp dụng"))
        _view.BatesNumberDialog()
        Dim texts = PageTexts(Working)
        Assert.DoesNotContain("CASE-", texts(0))
        ' Only the shown page gets a number, starting at 000001.
        Assert.Contains("CASE-000001", texts(1))
    End Sub

#End Region

#Region "Bookmarks and links"

    <Fact>
    Public Sub BookmarkPointsAtTheShownPage()
        Open("one", "two")
        _view.GoToNextPage()
        ' OK accepts the dialog as it opened.
        _modals.Expect(ModalAnswers.Reply(DialogResult.OK))
        _view.BookmarkDialog()
        Using document = OpenPdf(Working)
            Dim outline = document.Outlines.Single()
            ' The outline gets the title Trang 2 and points at the shown second page.
            Assert.Equal("Trang 2", outline.Title)
            Assert.Same(document.Pages(1), outline.DestinationPage)
        End Using
        Assert.Equal(1, _view.CurrentPageIndex)
    End Sub

    <Fact>
    Public Sub WebLinkGoesOnTheShownPage()
        Open("one", "two")
        _view.GoToNextPage()
        _modals.Expect(Sub(dialog)
                           TestSupport.Descendants(dialog).OfType(Of TextBox)().First(Function(box) box.Text = "https://").Text = "https://example.com/x"
                           ' Setting DialogResult closes the dialog as if it were confirmed.
                           dialog.DialogResult = DialogResult.OK
                       End Sub)
        _view.WebLinkDialog()
        Using document = OpenPdf(Working)
            ' The first page gets no annotation; on the second page, the link's action dictionary
            ' holds the URI.
            Assert.Equal(0, document.Pages(0).Annotations.Count)
            Dim link = document.Pages(1).Annotations(0)
            Assert.Equal("https://example.com/x", link.Elements.GetDictionary("/A").Elements.GetString("/URI"))
        End Using
    End Sub

#End Region

End Class
