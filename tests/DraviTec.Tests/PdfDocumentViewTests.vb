Imports System.Reflection
Imports DraviTec.Controls
Imports DraviTec.Models
Imports DraviTec.Services
Imports PdfSharp.Pdf.IO

''' <summary>
''' One test per job of the document view, driven through the view as FrmMain joins it: a
''' workspace opens the session and the view fills a shown form. Dialogs are answered by
''' ModalAnswers; mouse input is raised on the page picture.
''' </summary>
Public Class PdfDocumentViewTests
    Implements IDisposable

    Private ReadOnly _folder As String = TestSupport.NewTempFolder()
    Private ReadOnly _workspace As New Core.PdfWorkspace()
    Private ReadOnly _modals As New ModalAnswers()
    Private ReadOnly _form As New Form With {.ClientSize = New Size(1200, 900)}
    Private _view As PdfDocumentView
    Private _path As String

    Public Sub New()
        TestSupport.Init()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _modals.Dispose()
        _form.Dispose()
        _workspace.Dispose()
        Assert.Empty(_modals.Unanswered)
    End Sub

#Region "Helpers"

    Private Sub Open(ParamArray pageTexts As String())
        _path = TestSupport.MakePdf(Path.Combine(_folder, "doc.pdf"), pageTexts)
        ShowView()
    End Sub

    Private Sub ShowView()
        _view = New PdfDocumentView(_workspace.OpenDocument(_path)) With {.Dock = DockStyle.Fill}
        _form.Controls.Add(_view)
        _form.Show()
        Application.DoEvents()
    End Sub

    Private ReadOnly Property Working As String
        Get
            Return _view.DocumentSession.WorkingPath
        End Get
    End Property

    Private Function Field(Of T)(name As String) As T
        Return CType(GetType(PdfDocumentView).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_view), T)
    End Function

    Private ReadOnly Property Picture As PictureBox
        Get
            Return Field(Of PictureBox)("_pagePicture")
        End Get
    End Property

    ''' <summary>Raises MouseDown, MouseMove or MouseUp on the page picture at fractions of its size.</summary>
    Private Sub Mouse(eventName As String, xRatio As Double, yRatio As Double, Optional clicks As Integer = 1)
        Dim args As New MouseEventArgs(MouseButtons.Left, clicks, CInt(Picture.Width * xRatio), CInt(Picture.Height * yRatio), 0)
        GetType(Control).GetMethod("On" & eventName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Picture, {args})
    End Sub

    Private Shared Function PageTexts(pdfPath As String) As String()
        Using document = PdfiumDocumentLoader.Load(pdfPath)
            Return Enumerable.Range(0, document.PageCount).Select(Function(index) document.GetPdfText(index).Trim()).ToArray()
        End Using
    End Function

    Private Shared Function OpenPdf(pdfPath As String) As PdfSharp.Pdf.PdfDocument
        Return PdfReader.Open(pdfPath, PdfDocumentOpenMode.Import)
    End Function

#End Region

#Region "Viewing"

    <Fact>
    Public Sub PagesRenderAndNavigateByCommandAndThumbnail()
        Open("one", "two", "three")
        Assert.NotNull(Picture.Image)
        Assert.Equal(3, Field(Of List(Of Image))("_thumbnailImages").Count)

        _view.GoToNextPage()
        _view.GoToNextPage()
        _view.GoToNextPage()
        Assert.Equal(2, _view.CurrentPageIndex)
        _view.GoToPreviousPage()
        Assert.Equal(1, _view.CurrentPageIndex)

        Dim thumbnails = Field(Of ListBox)("_pages")
        thumbnails.ClearSelected()
        thumbnails.SetSelected(0, True)
        Assert.Equal(0, _view.CurrentPageIndex)
    End Sub

#End Region

#Region "Objects"

    <Fact>
    Public Sub AddedTextIsInTheSavedOriginal()
        Open("one")
        _view.BeginAddTextMode()
        Mouse("MouseDown", 0.2, 0.3)
        Field(Of TextBox)("_textEditor").Text = "Added words"
        TestSupport.ClickButton(Field(Of Panel)("_textOverlay"), "Áp dụng")

        _view.SaveDocumentWithEditableText()

        Assert.Contains("Added words", PageTexts(_path)(0))
        Assert.False(_view.DocumentSession.IsDirty)
    End Sub

#End Region

#Region "Pages"

    <Fact>
    Public Sub RotateCurrentTurnsOnlyTheShownPage()
        Open("one", "two")
        _view.GoToNextPage()
        _view.RotateCurrent(True)
        Using document = OpenPdf(Working)
            Assert.Equal({0, 90}, document.Pages.Cast(Of PdfSharp.Pdf.PdfPage)().Select(Function(page) page.Rotate).ToArray())
        End Using
        Assert.Equal(1, _view.CurrentPageIndex)
    End Sub

    <Fact>
    Public Sub DeleteCurrentPageAsksThenShowsTheNextPage()
        Open("one", "two", "three")
        _view.GoToNextPage()
        _modals.Expect(ModalAnswers.Reply(DialogResult.Yes), ModalAnswers.Reply(DialogResult.Yes))
        _view.DeleteCurrentPage()
        Assert.Equal({"one", "three"}, PageTexts(Working))
        Assert.Equal(1, _view.CurrentPageIndex)

        _view.DeleteCurrentPage()
        Assert.Equal({"one"}, PageTexts(Working))
        Assert.Equal(0, _view.CurrentPageIndex)
    End Sub

    <Fact>
    Public Sub DuplicateCurrentPageShowsTheCopy()
        Open("one", "two")
        _view.DuplicateCurrentPage()
        Assert.Equal({"one", "one", "two"}, PageTexts(Working))
        Assert.Equal(1, _view.CurrentPageIndex)
    End Sub

    <Fact>
    Public Sub MoveCurrentPageFollowsThePage()
        Open("one", "two", "three")
        _view.MoveCurrentPage(1)
        Assert.Equal({"two", "one", "three"}, PageTexts(Working))
        Assert.Equal(1, _view.CurrentPageIndex)
    End Sub

    <Fact>
    Public Sub InsertBlankPageAfterCurrentShowsIt()
        Open("one", "two")
        _view.InsertBlankPageAfterCurrent()
        Assert.Equal({"one", "", "two"}, PageTexts(Working))
        Assert.Equal(1, _view.CurrentPageIndex)
    End Sub

    <Fact>
    Public Sub UndoRestoresTheStateBeforeTheLastAction()
        Open("one", "two")
        _view.DuplicateCurrentPage()
        _view.RotateCurrent(True)

        Assert.True(_view.UndoLastAction())

        Using document = OpenPdf(Working)
            Assert.Equal({0, 0, 0}, document.Pages.Cast(Of PdfSharp.Pdf.PdfPage)().Select(Function(page) page.Rotate).ToArray())
        End Using
        Assert.Equal(1, _view.CurrentPageIndex)
    End Sub

#End Region

#Region "Bookmarks and links"

    <Fact>
    Public Sub BookmarkPointsAtTheShownPage()
        Open("one", "two")
        _view.GoToNextPage()
        _modals.Expect(ModalAnswers.Reply(DialogResult.OK))
        _view.BookmarkDialog()
        Using document = OpenPdf(Working)
            Dim outline = document.Outlines.Single()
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
                           dialog.DialogResult = DialogResult.OK
                       End Sub)
        _view.WebLinkDialog()
        Using document = OpenPdf(Working)
            Assert.Equal(0, document.Pages(0).Annotations.Count)
            Dim link = document.Pages(1).Annotations(0)
            Assert.Equal("https://example.com/x", link.Elements.GetDictionary("/A").Elements.GetString("/URI"))
        End Using
    End Sub

#End Region

End Class
