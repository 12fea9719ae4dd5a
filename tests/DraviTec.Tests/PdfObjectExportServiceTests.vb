Imports DraviTec.Models
Imports DraviTec.Services
Imports PdfSharp.Pdf

''' <summary>
''' Checks that exporting overlays draws added text, an image and a shape onto page index 1 of a new
''' copy, while page index 0 and the source file stay as they were.
''' </summary>
Public Class PdfObjectExportServiceTests
    Public Sub New()
        TestSupport.Init()
    End Sub

    <Fact>
    Public Sub ExportDrawsTextImageAndShapeIntoTheCopy()
        Dim source = NewPdf("page one", "page two")
        Dim imagePath = Path.Combine(NewTempFolder(), "dot.png")
        Using bitmap As New Bitmap(8, 8)
            Using graphics = System.Drawing.Graphics.FromImage(bitmap)
                graphics.Clear(Color.Blue)
            End Using
            bitmap.Save(imagePath, Imaging.ImageFormat.Png)
        End Using
        ' The "sub" folder does not exist yet, so the export only succeeds if it creates the
        ' destination folder itself.
        Dim destination = Path.Combine(NewTempFolder(), "sub", "out.pdf")
        Dim texts = {
            New PdfTextObject With {.PageIndex = 1, .Text = "Added note", .XRatio = 0.1, .YRatio = 0.5},
            New PdfTextObject With {.PageIndex = 1, .Text = "Untouched", .XRatio = 0.1, .YRatio = 0.7, .IsOriginalPdfText = True, .IsModified = False}}
        Dim images = {New PdfImageObject With {.PageIndex = 1, .ImagePath = imagePath, .XRatio = 0.5, .YRatio = 0.1, .WidthRatio = 0.2, .HeightRatio = 0.1}}
        Dim shapes = {New PdfShapeObject With {.PageIndex = 1, .X1Ratio = 0.1, .Y1Ratio = 0.8, .X2Ratio = 0.4, .Y2Ratio = 0.9}}

        PdfObjectExportService.ExportDocument(source, destination, texts, images, shapes)

        Dim pages = PageTexts(destination)
        Assert.Equal("page one", pages(0))
        Assert.Contains("Added note", pages(1))
        Assert.DoesNotContain("Untouched", pages(1))
        Assert.Equal({"page one", "page two"}, PageTexts(source))
        Using document = OpenRead(destination)
            Dim xObjects = document.Pages(1).Resources.Elements.GetDictionary("/XObject")
            ' Each /XObject entry is an indirect reference, so it is resolved to its dictionary
            ' before /Subtype is read.
            Assert.Contains(xObjects.Elements.Values, Function(item) CType(CType(item, PdfSharp.Pdf.Advanced.PdfReference).Value, PdfDictionary).Elements.GetName("/Subtype") = "/Image")
            ' Page index 0 got no overlays, so no image resource should have been added to it.
            Assert.Null(document.Pages(0).Resources.Elements.GetDictionary("/XObject"))
            ' The content streams are unfiltered (decompressed) so that the drawing operators can
            ' be searched as plain ASCII.
            Dim content = String.Join(vbLf, document.Pages(1).Contents.Elements.Select(Function(item) Text.Encoding.ASCII.GetString(CType(CType(item, PdfSharp.Pdf.Advanced.PdfReference).Value, PdfDictionary).Stream.UnfilteredValue)))
            ' "1 0 0 RG" is the PDF operator that sets an RGB stroke colour of pure red, which
            ' here comes from the drawn shape.
            Assert.Contains("1 0 0 RG", content)
        End Using
    End Sub
End Class
