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
End Module
