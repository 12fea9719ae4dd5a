Imports DraviTec.Services
Imports PdfSharp.Pdf

Public Class PdfPageServiceTests
    Public Sub New()
        TestSupport.Init()
    End Sub

    <Fact>
    Public Sub RotatePageTurnsOnlyThatPageAndWrapsAround()
        Dim path = NewPdf("one", "two")
        ' Turning the other way from 0 subtracts 90 and wraps to 270.
        PdfPageService.RotatePage(path, 0, False)
        Using document = OpenRead(path)
            Assert.Equal(270, document.Pages(0).Rotate)
            ' Page 1 is checked to show that only the named page turns.
            Assert.Equal(0, document.Pages(1).Rotate)
        End Using
        ' Turning back from 270 adds 90, and 360 wraps to 0.
        PdfPageService.RotatePage(path, 0, True)
        Using document = OpenRead(path)
            Assert.Equal(0, document.Pages(0).Rotate)
        End Using
    End Sub

    <Fact>
    Public Sub DeletePageRemovesThePage()
        Dim path = NewPdf("one", "two", "three")
        PdfPageService.DeletePage(path, 1)
        Assert.Equal({"one", "three"}, PageTexts(path))
    End Sub

    <Fact>
    Public Sub DeletingTheLastPageIsRefused()
        Dim path = NewPdf("only")
        ' A one-page document would be left empty, so deleting its only page is refused and the
        ' count stays 1.
        Assert.Throws(Of InvalidOperationException)(Sub() PdfPageService.DeletePage(path, 0))
        Assert.Equal(1, PdfPageService.GetPageCount(path))
    End Sub

    <Fact>
    Public Sub BadPageIndexThrowsAndLeavesTheFileAlone()
        Dim path = NewPdf("one", "two")
        Dim before = File.ReadAllBytes(path)
        ' Index 2 is one past the last page of a two-page document.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() PdfPageService.RotatePage(path, 2, True))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() PdfPageService.MovePage(path, 0, 2))
        ' Comparing raw bytes shows that both failing calls checked their indices before anything
        ' was written.
        Assert.Equal(before, File.ReadAllBytes(path))
    End Sub

    <Fact>
    Public Sub DuplicatePagePutsTheCopyAfterTheOriginal()
        Dim path = NewPdf("a", "b")
        PdfPageService.DuplicatePage(path, 0)
        Assert.Equal({"a", "a", "b"}, PageTexts(path))
    End Sub

    <Fact>
    Public Sub MovePageShiftsThePagesInBetween()
        Dim path = NewPdf("p0", "p1", "p2", "p3", "p4")
        ' Page 1 is taken out and put back at index 3, so p2 and p3 each shift down one place.
        PdfPageService.MovePage(path, 1, 3)
        Assert.Equal({"p0", "p2", "p3", "p1", "p4"}, PageTexts(path))
        ' Moving from 3 back to 1 undoes the first move exactly.
        PdfPageService.MovePage(path, 3, 1)
        Assert.Equal({"p0", "p1", "p2", "p3", "p4"}, PageTexts(path))
    End Sub

    <Fact>
    Public Sub InsertBlankPageAddsAnEmptyPageOfTheSameSize()
        Dim path = NewPdf("a", "b")
        ' The blank page goes after index 0 and takes the A4 size of the page it follows, about
        ' 595 by 842 points.
        PdfPageService.InsertBlankPage(path, 0)
        Assert.Equal({"a", "", "b"}, PageTexts(path))
        Using document = OpenRead(path)
            Assert.Equal(595, document.Pages(1).Width.Point, 1)
            Assert.Equal(842, document.Pages(1).Height.Point, 1)
        End Using
    End Sub

    <Fact>
    Public Sub InsertPdfPutsPagesAfterTheAnchorOrAtTheEnd()
        Dim path = NewPdf("a", "b")
        Dim other = NewPdf("x", "y")
        PdfPageService.InsertPdf(path, 0, other)
        Assert.Equal({"a", "x", "y", "b"}, PageTexts(path))
        ' An anchor of -1 appends the pages at the end instead of after a page.
        PdfPageService.InsertPdf(path, -1, other)
        Assert.Equal({"a", "x", "y", "b", "x", "y"}, PageTexts(path))
    End Sub

    <Fact>
    Public Sub SetPageSizeResizesThePageAndResetsTheCrop()
        Dim path = NewPdf("a", "b")
        PdfPageService.CropPage(path, 0, 10, 10, 10, 10)
        ' Sizes are in millimetres: 148 mm × 72 / 25.4 ≈ 419.5 pt and 210 mm ≈ 595.3 pt.
        PdfPageService.SetPageSize(path, 0, 148, 210)
        Using document = OpenRead(path)
            Dim page = document.Pages(0)
            Assert.Equal(419.5, page.Width.Point, 1)
            Assert.Equal(595.3, page.Height.Point, 1)
            ' The earlier crop is dropped, so the CropBox matches the new MediaBox again.
            Assert.Equal(page.MediaBox.ToXRect(), page.CropBox.ToXRect())
            Assert.Equal(595, document.Pages(1).Width.Point, 1)
        End Using
        ' A width of zero is refused.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() PdfPageService.SetPageSize(path, 0, 0, 210))
    End Sub

    <Fact>
    Public Sub CropPageSetsTheCropBoxFromTheMargins()
        Dim path = NewPdf("a")
        ' Margins are in millimetres in the order left, top, right, bottom; 10 mm ≈ 28.35 pt, so
        ' X1 = 28.35 and X2 = 595 − 28.35 = 566.65.
        PdfPageService.CropPage(path, 0, 10, 20, 10, 0)
        Using document = OpenRead(path)
            Dim crop = document.Pages(0).CropBox
            Assert.Equal(28.35, crop.X1, 2)
            Assert.Equal(0, crop.Y1, 2)
            Assert.Equal(566.65, crop.X2, 2)
            ' The top margin of 20 mm ≈ 56.69 pt lowers the upper edge, giving 842 − 56.69 =
            ' 785.31, while the zero bottom margin leaves Y1 at 0.
            Assert.Equal(785.31, crop.Y2, 2)
            ' Cropping changes only the CropBox, so the MediaBox keeps its full width.
            Assert.Equal(595, document.Pages(0).MediaBox.Width, 1)
        End Using
    End Sub

    <Fact>
    Public Sub CropMarginsThatAreNegativeOrWiderThanThePageAreRefused()
        Dim path = NewPdf("a")
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() PdfPageService.CropPage(path, 0, -1, 0, 0, 0))
        ' Left and right margins of 110 mm add up to 220 mm, which is wider than the 210 mm page,
        ' so the crop is refused.
        Assert.Throws(Of InvalidOperationException)(Sub() PdfPageService.CropPage(path, 0, 110, 0, 110, 0))
    End Sub

    <Fact>
    Public Sub ReorderPagesFollowsTheGivenOrder()
        Dim path = NewPdf("a", "b", "c")
        ' Position i of the result takes the old page order(i), so {2, 0, 1} yields c, a, b.
        PdfPageService.ReorderPages(path, {2, 0, 1})
        Assert.Equal({"c", "a", "b"}, PageTexts(path))
    End Sub

    <Fact>
    Public Sub ReorderWithARepeatedOrMissingPageIsRefused()
        Dim path = NewPdf("a", "b", "c")
        Assert.Throws(Of ArgumentException)(Sub() PdfPageService.ReorderPages(path, {0, 0, 1}))
        ' The order must list each page exactly once; a repeat or a short list throws, and the
        ' file stays unchanged.
        Assert.Throws(Of ArgumentException)(Sub() PdfPageService.ReorderPages(path, {0, 1}))
        Assert.Equal({"a", "b", "c"}, PageTexts(path))
    End Sub
End Class
