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
    ''' A plain red 200 x 100 PNG in the folder.
    ''' </summary>
    Public Function MakeRedPng(folder As String) As String
        Dim png = Path.Combine(folder, "red.png")
        Using bitmap As New Bitmap(200, 100)
            Using g = Graphics.FromImage(bitmap)
                g.Clear(Color.Red)
            End Using
            bitmap.Save(png, Imaging.ImageFormat.Png)
        End Using
        Return png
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

    ''' <summary>The control's children and everything inside them, depth first.</summary>
    Public Function Descendants(root As Control) As IEnumerable(Of Control)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(child) {child}.Concat(Descendants(child))).ToList()
    End Function

    ''' <summary>Clicks the button inside root that shows the given text.</summary>
    Public Sub ClickButton(root As Control, text As String)
        Descendants(root).OfType(Of Button)().First(Function(button) button.Text = text).PerformClick()
    End Sub
End Module

''' <summary>
''' Answers modal forms (dialogs, Mono's MessageBox and InputBox) from the test thread. A WinForms
''' timer, which keeps ticking inside a modal loop, hands the newest modal form not yet answered to
''' the next queued answer, so a dialog opened from inside an answer gets the next one in the
''' queue. A modal form with no answer left is closed with Cancel after about five seconds and
''' listed in Unanswered, so an unexpected message fails the test instead of hanging it. Create
''' it on the thread that shows the dialogs.
''' </summary>
Public NotInheritable Class ModalAnswers
    Implements IDisposable

    Private ReadOnly _pending As New Queue(Of Action(Of Form))()
    Private ReadOnly _answered As New HashSet(Of Form)()
    Private ReadOnly _timer As New Timer With {.Interval = 50}
    Private _idleTicks As Integer

    Public ReadOnly Property Unanswered As New List(Of String)()

    Public Sub New()
        AddHandler _timer.Tick, AddressOf Tick
        _timer.Start()
    End Sub

    Public Sub Expect(ParamArray answers As Action(Of Form)())
        For Each answer In answers
            _pending.Enqueue(answer)
        Next
    End Sub

    ''' <summary>An answer that closes the form with the given result.</summary>
    Public Shared Function Reply(result As DialogResult) As Action(Of Form)
        Return Sub(form) form.DialogResult = result
    End Function

    Private Sub Tick(sender As Object, e As EventArgs)
        Dim modal = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(form) form.Modal AndAlso form.Visible AndAlso Not _answered.Contains(form))
        If modal Is Nothing Then
            _idleTicks = 0
            Return
        End If
        If _pending.Count = 0 Then
            _idleTicks += 1
            If _idleTicks < 100 Then Return
            Unanswered.Add(modal.Text & ": " & String.Join(" ", TestSupport.Descendants(modal).OfType(Of Label)().Select(Function(label) label.Text)))
            _answered.Add(modal)
            modal.DialogResult = DialogResult.Cancel
            Return
        End If
        _idleTicks = 0
        _answered.Add(modal)
        ' Mono does not raise Tick again while a handler runs, so an answer that opens a nested
        ' dialog runs after this handler returns.
        Dim answer = _pending.Dequeue()
        modal.BeginInvoke(New Action(Sub() RunAnswer(modal, answer)))
    End Sub

    Private Sub RunAnswer(modal As Form, answer As Action(Of Form))
        Try
            answer(modal)
        Catch ex As Exception
            Unanswered.Add(modal.Text & ": " & ex.ToString())
            modal.DialogResult = DialogResult.Cancel
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub
End Class
