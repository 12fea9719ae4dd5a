Imports DraviTec.Services

Public Class PdfOcrServiceTests
    Public Sub New()
        TestSupport.Init()
    End Sub

    <Fact>
    Public Sub FindTessDataPathFindsTheFolderBesideTheProgram()
        ' The tessdata folder is looked up beside the test program's base directory.
        Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tessdata"), PdfOcrService.FindTessDataPath())
    End Sub

    <Fact>
    Public Sub RecognizeLinesReadsTheDrawnWords()
        Using bitmap As New Bitmap(900, 300)
            Using graphics = System.Drawing.Graphics.FromImage(bitmap)
                graphics.Clear(Color.White)
                Using font As New Font("DejaVu Sans", 40, FontStyle.Regular, GraphicsUnit.Pixel)
                    graphics.DrawString("HELLO WORLD", font, Brushes.Black, 40, 60)
                    graphics.DrawString("Quick brown fox", font, Brushes.Black, 40, 160)
                End Using
            End Using
            ' The page index given here is 3, and each recognised line must carry that value back.
            Dim lines = PdfOcrService.RecognizeLines(bitmap, 3, PdfOcrService.FindTessDataPath(), "eng")
            Dim text = String.Join(" | ", lines.Select(Function(line) line.Text))
            ' Both drawn lines are searched in one joined string, so the test holds however the
            ' engine splits or orders the lines.
            Assert.Contains("HELLO WORLD", text)
            Assert.Contains("Quick brown fox", text)
            Assert.All(lines, Sub(line) Assert.Equal(3, line.PageIndex))
        End Using
    End Sub

    <Fact>
    Public Sub RecognizeLinesWithoutTessDataIsRefused()
        Using bitmap As New Bitmap(10, 10)
            ' The "none" folder is never created, so recognition must fail with
            ' DirectoryNotFoundException before any reading starts.
            Assert.Throws(Of DirectoryNotFoundException)(Function() PdfOcrService.RecognizeLines(bitmap, 0, Path.Combine(NewTempFolder(), "none"), "eng"))
        End Using
    End Sub
End Class
