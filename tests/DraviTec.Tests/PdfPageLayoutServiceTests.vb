Imports DraviTec.Services
Imports PdfSharp.Pdf

Public Class PdfPageLayoutServiceTests
    Public Sub New()
        TestSupport.Init()
    End Sub

    <Fact>
    Public Sub ExtractPagesWritesTheChosenPagesInPageOrder()
        Dim path = NewPdf("a", "b", "c")
        Dim output = System.IO.Path.Combine(NewTempFolder(), "out.pdf")
        ' In {2, 0, 2}, the repeated index 2 is written once, and pages come out in document order
        ' (a, c), not in the order given.
        PdfPageLayoutService.ExtractPages(path, {2, 0, 2}, output)
        Assert.Equal({"a", "c"}, PageTexts(output))
        ' The source keeps all three pages, so extraction writes a new file and leaves the input
        ' alone.
        Assert.Equal(3, PdfPageService.GetPageCount(path))
    End Sub

    <Fact>
    Public Sub SplitEveryPageWritesOneNumberedFilePerPage()
        Dim path = NewPdf("a", "b")
        Dim folder = NewTempFolder()
        PdfPageLayoutService.SplitEveryPage(path, folder, "Doc")
        ' Files are named prefix, "_Trang_", then the page number padded to three digits and
        ' starting at 1.
        Assert.Equal({"Doc_Trang_001.pdf", "Doc_Trang_002.pdf"}, Directory.GetFiles(folder).Select(AddressOf System.IO.Path.GetFileName).OrderBy(Function(name) name))
        Assert.Equal({"b"}, PageTexts(System.IO.Path.Combine(folder, "Doc_Trang_002.pdf")))
    End Sub

    <Fact>
    Public Sub ReplacePagesPutsTheReplacementInPlaceOfTheRun()
        Dim path = NewPdf("a", "b", "c", "d")
        ' Indices {2, 1} name the run of pages b and c in any order, and the one replacement page
        ' takes the place of both.
        PdfPageLayoutService.ReplacePages(path, {2, 1}, NewPdf("x"))
        Assert.Equal({"a", "x", "d"}, PageTexts(path))
    End Sub

    <Fact>
    Public Sub ReplacingPagesThatAreNotContiguousIsRefused()
        Dim path = NewPdf("a", "b", "c")
        ' Pages 0 and 2 have a gap between them, so the call is refused and the file must still
        ' hold all three pages.
        Assert.Throws(Of InvalidOperationException)(Sub() PdfPageLayoutService.ReplacePages(path, {0, 2}, NewPdf("x")))
        Assert.Equal({"a", "b", "c"}, PageTexts(path))
    End Sub

    <Fact>
    Public Sub BatesNumbersRunOverTheChosenPages()
        Dim path = NewPdf("a", "b", "c")
        ' Prefix "DT", start 7 and 4 digits give "DT0007"; numbers follow page order, so page 0
        ' gets 7 and page 2 gets 8, while page 1 is skipped.
        PdfPageLayoutService.AddBatesNumbers(path, {2, 0}, "DT", 7, 4, 10)
        Dim texts = PageTexts(path)
        Assert.Contains("DT0007", texts(0))
        Assert.DoesNotContain("DT", texts(1))
        Assert.Contains("DT0008", texts(2))
    End Sub

    <Fact>
    Public Sub HeaderFooterAndWatermarkAppearOnTheChosenPages()
        Dim path = NewPdf("a", "b")
        ' Header and footer go only on page 0, and the watermark only on page 1; the checks below
        ' confirm neither leaks onto the other page.
        PdfPageLayoutService.AddHeaderFooter(path, {0}, "HEAD", "FOOT", 10, "left", "right", 10, 10, True, True, 1, "dash", 50)
        PdfPageLayoutService.AddWatermark(path, {1}, "SECRET", 40, 0.3, 0)
        Dim texts = PageTexts(path)
        Assert.Contains("HEAD", texts(0))
        Assert.Contains("FOOT", texts(0))
        Assert.DoesNotContain("SECRET", texts(0))
        Assert.Contains("SECRET", texts(1))
        Assert.DoesNotContain("HEAD", texts(1))
    End Sub

    <Fact>
    Public Sub BookmarkPointsAtTheChosenPage()
        Dim path = NewPdf("a", "b")
        PdfPageLayoutService.AddBookmark(path, 1, "Chapter")
        Using document = OpenRead(path)
            Dim outline = Assert.Single(document.Outlines)
            Assert.Equal("Chapter", outline.Title)
            ' Assert.Same checks that the outline resolves to the same page object as page index
            ' 1.
            Assert.Same(document.Pages(1), outline.DestinationPage)
        End Using
    End Sub

    <Fact>
    Public Sub WebLinkAddsAUriLinkOnTheChosenPage()
        Dim path = NewPdf("a", "b")
        PdfPageLayoutService.AddWebLink(path, 1, "https://example.com/x", "Site")
        Using document = OpenRead(path)
            ' Page 0 must have no /Annots array at all, not just an empty one.
            Assert.Null(document.Pages(0).Elements.GetArray("/Annots"))
            Dim link = Assert.Single(document.Pages(1).Annotations.Cast(Of Annotations.PdfAnnotation)())
            Assert.Equal("/Link", link.Elements.GetName("/Subtype"))
            ' The link carries a URI action dictionary under /A, and its /URI holds the address
            ' unchanged.
            Assert.Equal("https://example.com/x", link.Elements.GetDictionary("/A").Elements.GetString("/URI"))
        End Using
        ' Besides the annotation, the label "Site" is drawn as text on the page.
        Assert.Contains("Site", PageTexts(path)(1))
    End Sub

    <Fact>
    Public Sub NormalizePageRotationFoldsRotationIntoZeroTo270()
        Dim path = NewPdf("a", "b", "c")
        Using document = PdfSharp.Pdf.IO.PdfReader.Open(path, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)
            document.Pages(0).Rotate = -90
            document.Pages(1).Rotate = 450
            document.Pages(2).Rotate = -90
            document.Save(path)
        End Using
        ' -90 becomes 270 and 450 becomes 90; page 2 is not listed, so it keeps -90.
        PdfPageLayoutService.NormalizePageRotation(path, {0, 1})
        Using document = OpenRead(path)
            Assert.Equal({270, 90, -90}, document.Pages.Cast(Of PdfPage)().Select(Function(page) page.Rotate))
        End Using
    End Sub
End Class
