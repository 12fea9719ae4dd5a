Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

''' <summary>
''' Shared setup for the tests: PDFsharp's font fallback, a private %APPDATA%, scratch folders and
''' PDFs made on the fly.
''' </summary>
Public Module TestSupport
    Private ReadOnly SyncRoot As New Object()
    Private _initialized As Boolean

    ''' <summary>
    ''' Registers the fontconfig resolver and points the per-user settings (HOME/XDG_CONFIG_HOME,
    ''' which Mono reads for %APPDATA%) at a temporary folder, once per test run.
    ''' </summary>
    Public Sub Init()
        SyncLock SyncRoot
            If _initialized Then Return
            FontconfigFonts.FontconfigFontResolver.Register()
            Dim home = NewTempFolder()
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(home, ".config"))
            _initialized = True
        End SyncLock
    End Sub

    Public Function NewTempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "DraviTecTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Writes an A4 PDF with one page per entry, each page's text drawn line by line.
    ''' </summary>
    Public Function MakePdf(path As String, ParamArray pageTexts As String()) As String
        Init()
        Using document As New PdfDocument()
            Dim font As New XFont("DejaVu Sans", 14)
            For Each pageText In pageTexts
                Dim page = document.AddPage()
                page.Width = XUnitPt.FromPoint(595)
                page.Height = XUnitPt.FromPoint(842)
                Using gfx = XGraphics.FromPdfPage(page)
                    Dim y = 72.0
                    For Each line In pageText.Split(ControlChars.Lf)
                        gfx.DrawString(line, font, XBrushes.Black, 72, y)
                        y += 24
                    Next
                End Using
            Next
            document.Save(path)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' The text of each page as poppler's pdftotext reads it, trimmed.
    ''' </summary>
    Public Function PageTexts(path As String) As String()
        Dim info As New Diagnostics.ProcessStartInfo("pdftotext", "-q -enc UTF-8 """ & path & """ -") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using process = Diagnostics.Process.Start(info)
            Dim output = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Dim pages = output.Split(ControlChars.FormFeed)
            Return pages.Take(pages.Length - 1).Select(Function(page) page.Trim()).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' A PDF in the scratch folder with one page per text.
    ''' </summary>
    Public Function NewPdf(ParamArray pageTexts As String()) As String
        Return MakePdf(Path.Combine(NewTempFolder(), "doc.pdf"), pageTexts)
    End Function

    Public Function OpenRead(path As String) As PdfDocument
        Return PdfSharp.Pdf.IO.PdfReader.Open(path, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
    End Function
End Module
