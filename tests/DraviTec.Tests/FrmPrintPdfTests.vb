Imports System.Reflection
Imports DraviTec.Forms
Imports DraviTec.Services
Imports PdfSharp.Pdf.IO

Public Class FrmPrintPdfTests
    Public Sub New()
        TestSupport.Init()
    End Sub

    ''' <summary>
    ''' The copies chosen in the printer's dialog (Mono's has no paper or orientation) show in the
    ''' form, which prints with them; the form's landscape choice stays.
    ''' </summary>
    <Fact>
    Public Sub PrinterPropertiesChoicesReachTheForm()
        Dim source = TestSupport.MakePdf(Path.Combine(TestSupport.NewTempFolder(), "one.pdf"), "one")
        Using document = PdfiumDocumentLoader.Load(source), form As New FrmPrintPdf(document, source, 0, Nothing), modals As New ModalAnswers()
            Dim field = Function(name As String) GetType(FrmPrintPdf).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form)
            form.Show()
            CType(field("_cmbPrinter"), ComboBox).SelectedItem = "PDF"
            CType(field("_chkLandscape"), CheckBox).Checked = True
            modals.Expect(Sub(dialog)
                              TestSupport.Descendants(dialog).OfType(Of NumericUpDown)().Single().Value = 3D
                              TestSupport.ClickButton(dialog, "OK")
                          End Sub)
            CType(field("_btnProperties"), Button).PerformClick()

            Assert.Empty(modals.Unanswered)
            Assert.Equal(3D, CType(field("_numCopies"), NumericUpDown).Value)
            Assert.True(CType(field("_chkLandscape"), CheckBox).Checked)
        End Using
    End Sub

    ''' <summary>
    ''' Prints pages 2–4 of a five-page PDF through the dialog's own Print button to the cups-pdf
    ''' printer "PDF" (setup-printer.sh), which writes the job to $HOME/PDF.
    ''' </summary>
    <Fact>
    Public Sub PrintButtonSendsThePageRangeToTheCupsPdfPrinter()
        Dim source = TestSupport.MakePdf(Path.Combine(TestSupport.NewTempFolder(), "five.pdf"), "one", "two", "three", "four", "five")
        Dim outDir = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        Dim before = If(Directory.Exists(outDir), Directory.GetFiles(outDir, "*.pdf"), New String() {})

        Using document = PdfiumDocumentLoader.Load(source), form As New FrmPrintPdf(document, source, 0, Nothing)
            Dim field = Function(name As String) GetType(FrmPrintPdf).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form)
            form.Show()
            Dim printers = CType(field("_cmbPrinter"), ComboBox)
            Assert.True(printers.Items.Contains("PDF"), "no printer named PDF: run setup-printer.sh")
            printers.SelectedItem = "PDF"
            CType(field("_radRange"), RadioButton).Checked = True
            CType(field("_numFrom"), NumericUpDown).Value = 2D
            CType(field("_numTo"), NumericUpDown).Value = 4D

            ' A message box (the print failed) would block PerformClick; this closes it.
            Using closer As New Timer() With {.Interval = 500}
                AddHandler closer.Tick, Sub()
                                            For Each open In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form AndAlso f.Modal).ToList()
                                                open.Close()
                                            Next
                                        End Sub
                closer.Start()
                CType(field("_btnPrint"), Button).PerformClick()
            End Using
        End Using

        ' cups-pdf names the file after the job title; the new file is the one not there before.
        Dim deadline = DateTime.UtcNow.AddSeconds(90)
        Dim pages = -1
        Do While pages < 0 AndAlso DateTime.UtcNow < deadline
            Threading.Thread.Sleep(1000)
            Dim printed = If(Directory.Exists(outDir), Directory.GetFiles(outDir, "*.pdf").Except(before).FirstOrDefault(), Nothing)
            If printed Is Nothing Then Continue Do
            Try
                pages = PdfReader.Open(printed, PdfDocumentOpenMode.Import).PageCount
            Catch
                ' Still being written.
            End Try
        Loop
        Assert.Equal(3, pages)
    End Sub
End Class
