Imports DraviTec.Services

Public Class PdfPageServiceTests
    Public Sub New()
        TestSupport.Init()
    End Sub

    <Fact>
    Public Sub DeletePageRemovesThePage()
        Dim path = TestSupport.MakePdf(System.IO.Path.Combine(TestSupport.NewTempFolder(), "a.pdf"), "one", "two", "three")
        PdfPageService.DeletePage(path, 1)
        Assert.Equal(2, PdfPageService.GetPageCount(path))
    End Sub
End Class
