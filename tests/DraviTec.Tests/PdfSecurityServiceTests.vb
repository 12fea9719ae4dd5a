Imports DraviTec.Services
Imports PdfSharp.Pdf.IO

Public Class PdfSecurityServiceTests
    Public Sub New()
        TestSupport.Init()
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ProtectedOutputOpensOnlyWithItsPassword(aes256 As Boolean)
        Dim source = NewPdf("a", "b")
        Dim output = IO.Path.Combine(NewTempFolder(), "locked.pdf")
        PdfSecurityService.ProtectWithPassword(source, output, New PdfPasswordOptions With {.UserPassword = "u1", .OwnerPassword = "o1", .UseAes256 = aes256})
        ' Opening with no password and then with a wrong one must both fail, whatever exception
        ' type the reader throws.
        Assert.ThrowsAny(Of Exception)(Function() PdfReader.Open(output, PdfDocumentOpenMode.Import))
        Assert.ThrowsAny(Of Exception)(Function() PdfReader.Open(output, "wrong", PdfDocumentOpenMode.Import))
        Using document = PdfReader.Open(output, "u1", PdfDocumentOpenMode.Import)
            Assert.Equal(2, document.PageCount)
        End Using
        ' Protection writes to a separate output, so the source must still open without a password
        ' and keep its pages.
        Assert.Equal({"a", "b"}, PageTexts(source))
    End Sub

    <Fact>
    Public Sub ProtectingWithoutAnyPasswordIsRefused()
        Dim source = NewPdf("a")
        Dim output = IO.Path.Combine(NewTempFolder(), "locked.pdf")
        Assert.Throws(Of InvalidOperationException)(Sub() PdfSecurityService.ProtectWithPassword(source, output, New PdfPasswordOptions()))
        ' The refusal has to happen before anything is written, so no output file is left behind.
        Assert.False(File.Exists(output))
    End Sub

    <Fact>
    Public Sub SensitivityLandsInTheInfoDictionaryAndRelabelKeepsKeywords()
        Dim path = NewPdf("a")
        ' Writing back to the same path changes the file in place, and the label is trimmed of its
        ' spaces.
        PdfSecurityService.ApplySensitivity(path, path, " Internal ", "staff only")
        PdfSecurityService.ApplySensitivity(path, path, "Secret", "board only")
        Using document = OpenRead(path)
            ' The custom info entries hold the latest label and description from the second call.
            Assert.Equal("Secret", document.Info.Elements.GetString("/CALRILIOSensitivity"))
            Assert.Equal("board only", document.Info.Elements.GetString("/CALRILIOSensitivityDescription"))
            ' The keywords keep the trimmed first label; relabelling with "Secret" does not
            ' overwrite them.
            Assert.Equal("Sensitivity:Internal", document.Info.Keywords)
        End Using
    End Sub
End Class
