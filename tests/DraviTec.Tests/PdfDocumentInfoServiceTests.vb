Imports DraviTec.Services

Public Class PdfDocumentInfoServiceTests
    Public Sub New()
        ' xUnit builds a new instance of the class for each test, so TestSupport.Init runs before
        ' every test here.
        TestSupport.Init()
    End Sub

    <Fact>
    Public Sub UpdatedInfoIsReadBack()
        ' NewPdf gives a two-page file. The page count checked below must still read 2 after the
        ' info is rewritten.
        Dim path = NewPdf("a", "b")
        PdfDocumentInfoService.UpdateInfo(path, New PdfDocumentInfoData With {
            .Title = "Báo cáo", .Author = "Lan", .Subject = "Quý 3", .Keywords = "k1; k2", .Creator = "Tool", .Producer = "Maker"})
        Dim info = PdfDocumentInfoService.ReadInfo(path)
        Assert.Equal({"Báo cáo", "Lan", "Quý 3", "k1; k2", "Tool"}, {info.Title, info.Author, info.Subject, info.Keywords, info.Creator})
        ' PDFsharp puts its own name in front of the producer when it saves.
        Assert.Contains("Maker", info.Producer)
        Assert.Equal(2, info.PageCount)
        ' UpdateInfo must not leave its temporary rewrite file next to the PDF.
        Assert.False(File.Exists(path & ".rewrite.tmp"))
    End Sub
End Class
