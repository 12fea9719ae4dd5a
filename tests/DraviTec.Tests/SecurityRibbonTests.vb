Imports DraviTec.Forms

''' <summary>
''' The jobs of the BẢO MẬT ribbon, run from the main window with %APPDATA% of the test's own;
''' the written PDFs are read back with poppler (pdfinfo, pdfsig) and PDFsharp.
''' </summary>
Public Class SecurityRibbonTests
    Implements IDisposable

    ''' <summary>
    ''' The third test reads the copied certificate from under this folder, so each test gets its
    ''' own %APPDATA% and nothing leaks between tests.
    ''' </summary>
    Private ReadOnly _appData As String = MainWindowSupport.IsolateAppData()
    Private ReadOnly _folder As String = TestSupport.NewTempFolder()
    Private ReadOnly _modals As New ModalAnswers()
    Private _form As FrmMain

    ''' <summary>
    ''' The answers stop before the form is disposed, and the assertion runs last, so cleanup still
    ''' happens when a modal went unanswered and the test then fails on it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _modals.Dispose()
        _form?.Dispose()
        Assert.Empty(_modals.Unanswered)
    End Sub

    ''' <summary>
    ''' A self-signed certificate with its key in a .pfx (password "pw"), encrypted with 3DES,
    ''' which Mono can read (it cannot read OpenSSL 3's default AES-256 encryption).
    ''' </summary>
    Private Function MakePfx() As String
        Dim key = Path.Combine(_folder, "key.pem")
        Dim cert = Path.Combine(_folder, "cert.pem")
        Dim pfx = Path.Combine(_folder, "signer.pfx")
        ' -nodes writes key.pem without a passphrase so the export step can read it, and the CN is
        ' the name pdfsig must report in the certification test.
        MainWindowSupport.RunTool("openssl", $"req -x509 -newkey rsa:2048 -nodes -keyout ""{key}"" -out ""{cert}"" -days 30 -subj ""/CN=DraviTec Test""")
        MainWindowSupport.RunTool("openssl", $"pkcs12 -export -inkey ""{key}"" -in ""{cert}"" -out ""{pfx}"" -passout pass:pw -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        Return pfx
    End Function

    <Fact>
    Public Sub PasswordProtectedCopyOpensOnlyWithItsPasswordAndRefusesTheUntickedPermission()
        _form = MainWindowSupport.StartMainWindow(TestSupport.NewPdf("secret page"))
        Dim output = Path.Combine(_folder, "locked.pdf")
        ' The answers are used in queue order: the first fills the password dialog, the second
        ' picks the output file, and the third closes the next modal with OK. Boxes 0–1 both take
        ' the user password and boxes 2–3 both take the owner password.
        _modals.Expect(Sub(dialog)
                           Dim boxes = TestSupport.Descendants(dialog).OfType(Of TextBox)().ToList()
                           boxes(0).Text = "u1"
                           boxes(1).Text = "u1"
                           boxes(2).Text = "o1"
                           boxes(3).Text = "o1"
                           ' Unticking printing is what the "print:no" check below expects; the
                           ' other permissions stay ticked, hence "copy:yes".
                           TestSupport.Descendants(dialog).OfType(Of CheckBox)().Single(Function(box) box.Text = "Cho phép in").Checked = False
                           TestSupport.ClickButton(dialog, "Áp dụng...")
                       End Sub,
                       MainWindowSupport.ChooseFile(output),
                       ModalAnswers.Reply(DialogResult.OK))
        MainWindowSupport.RunCommand(_form, "BẢO MẬT", "Bảo mật bằng mật khẩu")

        ' Without -upw, pdfinfo cannot open the file at all, which shows that the user password is
        ' required, not only the permissions.
        Assert.Contains("Incorrect password", MainWindowSupport.RunTool("pdfinfo", $"""{output}"""))
        Dim info = MainWindowSupport.RunTool("pdfinfo", $"-upw u1 ""{output}""")
        Assert.Contains("print:no copy:yes", info)
        ' Reading the text back with the user password shows the page content survived encryption
        ' unchanged.
        Assert.Equal("secret page", MainWindowSupport.RunTool("pdftotext", $"-upw u1 ""{output}"" -").Trim())
    End Sub

    <Fact>
    Public Sub CertifiedCopyCarriesTheSignature()
        _form = MainWindowSupport.StartMainWindow(TestSupport.NewPdf("contract"))
        Dim pfx = MakePfx()
        Dim output = Path.Combine(_folder, "certified.pdf")
        ' The first box takes the .pfx path and the second its password, which must match the
        ' -passout value in MakePfx.
        _modals.Expect(Sub(dialog)
                           Dim boxes = TestSupport.Descendants(dialog).OfType(Of TextBox)().ToList()
                           boxes(0).Text = pfx
                           boxes(1).Text = "pw"
                           TestSupport.ClickButton(dialog, "Tiếp tục...")
                       End Sub,
                       MainWindowSupport.ChooseFile(output),
                       ModalAnswers.Reply(DialogResult.OK))
        MainWindowSupport.RunCommand(_form, "BẢO MẬT", "Chứng thực")

        Dim signatures = MainWindowSupport.RunTool("pdfsig", $"""{output}""")
        Assert.Contains("Signer Certificate Common Name: DraviTec Test", signatures)
        Assert.Contains("Signature Validation: Signature is Valid.", signatures)
        Using document = TestSupport.OpenRead(output)
            ' PDFsharp's Import mode is enough to read the document info dictionary, where the
            ' certification marker is stored.
            Assert.Equal("Certified", document.Info.Elements.GetString("/CALRILIOCertification"))
        End Using
    End Sub

    <Fact>
    Public Sub AddedCertificateIsCopiedInAndListedAndTheSameNameIsRefused()
        ' No PDF is opened because managing certificates does not need a document.
        _form = MainWindowSupport.StartMainWindow()
        Dim pfx = MakePfx()
        Dim listed As String() = Nothing
        Dim warnings As New List(Of String)()
        ' One answer clicks "Add" twice. Each click opens a file chooser that takes the next
        ' queued ChooseFile, and the second add's warning is caught by Note. The list is read
        ' between the clicks, so it shows the state after the first add.
        _modals.Expect(Sub(dialog)
                           TestSupport.ClickButton(dialog, "Thêm chứng thư...")
                           listed = TestSupport.Descendants(dialog).OfType(Of ListBox)().Single().Items.Cast(Of String)().ToArray()
                           TestSupport.ClickButton(dialog, "Thêm chứng thư...")
                           dialog.DialogResult = DialogResult.Cancel
                       End Sub,
                       MainWindowSupport.ChooseFile(pfx),
                       MainWindowSupport.ChooseFile(pfx),
                       MainWindowSupport.Note(warnings, DialogResult.OK))
        MainWindowSupport.RunCommand(_form, "BẢO MẬT", "Quản lý cấu hình")

        ' Exactly one entry shows the second add of the same name was not listed again.
        Assert.Equal({"signer.pfx"}, listed)
        ' Byte equality shows the .pfx was copied into the Certificates folder under the isolated
        ' %APPDATA%.
        Assert.Equal(File.ReadAllBytes(pfx), File.ReadAllBytes(Path.Combine(_appData, "DraviTec", "Certificates", "signer.pfx")))
        Assert.Equal({"Thư mục đã có file cùng tên: signer.pfx"}, warnings)
    End Sub
End Class
