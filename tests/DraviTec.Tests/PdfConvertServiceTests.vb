Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Validation
Imports DraviTec.Services
Imports P = DocumentFormat.OpenXml.Presentation
Imports S = DocumentFormat.OpenXml.Spreadsheet
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public Class PdfConvertServiceTests
    Private ReadOnly _folder As String
    Private ReadOnly _pdf As String

    Public Sub New()
        TestSupport.Init()
        _folder = TestSupport.NewTempFolder()
        ' Two pages, each with two lines separated by vbLf, so every converter must keep both page
        ' order and line order.
        _pdf = TestSupport.MakePdf(Path.Combine(_folder, "in.pdf"), "alpha first" & vbLf & "alpha second", "beta first" & vbLf & "beta second")
    End Sub

    <Fact>
    Public Sub WordHoldsBothPagesInOrder()
        Dim output = Path.Combine(_folder, "out.docx")
        ' The third argument, for progress, is Nothing here.
        PdfConvertService.ConvertToWord(_pdf, output, Nothing)
        Using doc = WordprocessingDocument.Open(output, False)
            ' Empty paragraphs are dropped before joining, so only the four text lines in page
            ' order are compared.
            Dim text = String.Join(vbLf, doc.MainDocumentPart.Document.Body.Descendants(Of W.Paragraph)().Select(Function(p) p.InnerText).Where(Function(t) t.Length > 0))
            Assert.Equal("alpha first" & vbLf & "alpha second" & vbLf & "beta first" & vbLf & "beta second", text)
            ' The OpenXmlValidator reports no schema errors for the whole package.
            Assert.Empty(New OpenXmlValidator().Validate(doc))
        End Using
    End Sub

    <Fact>
    Public Sub ExcelHasASheetPerPageWithLinesInRows()
        Dim output = Path.Combine(_folder, "out.xlsx")
        PdfConvertService.ConvertToExcel(_pdf, output, Nothing)
        Using doc = SpreadsheetDocument.Open(output, False)
            Dim workbookPart = doc.WorkbookPart
            ' Each sheet, in workbook order, is resolved through its relationship Id to its
            ' WorksheetPart. Each row's InnerText becomes one array element, giving one array per
            ' sheet.
            Dim rows = workbookPart.Workbook.Descendants(Of S.Sheet)().Select(Function(sheet) CType(workbookPart.GetPartById(sheet.Id), WorksheetPart).Worksheet.Descendants(Of S.Row)().Select(Function(r) r.InnerText).ToArray()).ToArray()
            Assert.Equal(2, rows.Length)
            Assert.Equal({"alpha first", "alpha second"}, rows(0))
            Assert.Equal({"beta first", "beta second"}, rows(1))
            Assert.Empty(New OpenXmlValidator().Validate(doc))
        End Using
    End Sub

    <Fact>
    Public Sub PowerPointHasTwoSlidesEachWithAPicture()
        Dim output = Path.Combine(_folder, "out.pptx")
        PdfConvertService.ConvertToPowerPoint(_pdf, output, Nothing)
        Using doc = PresentationDocument.Open(output, False)
            Dim part = doc.PresentationPart
            ' Slides are taken in SlideIdList order and resolved through their relationship Ids.
            Dim slides = part.Presentation.SlideIdList.Elements(Of P.SlideId)().Select(Function(id) CType(part.GetPartById(id.RelationshipId), SlidePart)).ToList()
            Assert.Equal(2, slides.Count)
            ' Each slide must hold exactly one picture element and exactly one image part.
            Assert.All(slides, Sub(slide) Assert.Single(slide.Slide.Descendants(Of P.Picture)()))
            Assert.All(slides, Sub(slide) Assert.Single(slide.ImageParts))
            Assert.Empty(New OpenXmlValidator().Validate(doc))
        End Using
    End Sub

    <Fact>
    Public Sub ImagesAreOneFilePerPageWithThePageAspect()
        Dim messages As New List(Of String)()
        ' The base name "out.png" becomes out_1.png and out_2.png, one per page. The callback runs
        ' once per page, giving two messages.
        Dim images = PdfConvertService.ConvertToImages(_pdf, Path.Combine(_folder, "out.png"), 72.0F, Sub(current, total, message) messages.Add(message))
        Assert.Equal({Path.Combine(_folder, "out_1.png"), Path.Combine(_folder, "out_2.png")}, images)
        Assert.Equal(2, messages.Count)
        For Each file In images
            Using image = System.Drawing.Image.FromFile(file)
                ' 842/595 is about 1.415. Both ratios are rounded to two decimals (1.42) before
                ' comparing, so small differences in pixel rounding still pass.
                Assert.Equal(842.0 / 595.0, image.Height / image.Width, 2)
            End Using
        Next
    End Sub
End Class
