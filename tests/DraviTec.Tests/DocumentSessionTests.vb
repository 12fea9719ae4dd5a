Imports DraviTec.Core
Imports DraviTec.Services

''' <summary>
''' PdfWorkspace and PdfDocumentSession together.
''' </summary>
Public Class DocumentSessionTests
    Public Sub New()
        TestSupport.Init()
    End Sub

    <Fact>
    Public Sub SessionWorksOnACopyAndSaveWritesTheOriginal()
        Dim path = NewPdf("a", "b")
        Using workspace As New PdfWorkspace()
            Dim session = workspace.OpenDocument(path)
            ' OpenDocument works on a copy, which has a different path but byte-for-byte the same
            ' content.
            Assert.NotEqual(session.OriginalPath, session.WorkingPath)
            Assert.Equal(File.ReadAllBytes(path), File.ReadAllBytes(session.WorkingPath))

            ' The edit touches only the working copy, so the original keeps both pages until Save
            ' writes it back and clears IsDirty.
            PdfPageService.DeletePage(session.WorkingPath, 0)
            session.IsDirty = True
            Assert.Equal(2, PdfPageService.GetPageCount(path))
            session.Save()
            Assert.Equal({"b"}, PageTexts(path))
            Assert.False(session.IsDirty)
        End Using
    End Sub

    <Fact>
    Public Sub OpeningTheSamePathTwiceGivesTheSameSession()
        Dim path = NewPdf("a")
        Using workspace As New PdfWorkspace()
            Dim first = workspace.OpenDocument(path)
            ' The same file reached through a "." segment must give back the existing session, so
            ' the workspace has to treat both spellings of the path as one document.
            Dim again = workspace.OpenDocument(IO.Path.Combine(IO.Path.GetDirectoryName(path), ".", IO.Path.GetFileName(path)))
            Assert.Same(first, again)
            Assert.Single(workspace.Documents)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingASessionRemovesItsWorkingDirectory()
        Using workspace As New PdfWorkspace()
            Dim session = workspace.OpenDocument(NewPdf("a"))
            ' Each session owns a working directory that exists while it is open. CloseDocument
            ' deletes that directory and drops the session from Documents.
            Assert.True(Directory.Exists(session.WorkingDirectory))
            workspace.CloseDocument(session)
            Assert.False(Directory.Exists(session.WorkingDirectory))
            Assert.Empty(workspace.Documents)
        End Using
    End Sub
End Class
