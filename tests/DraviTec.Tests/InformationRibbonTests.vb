Imports System.Globalization
Imports DraviTec.Forms
Imports DraviTec.Services

''' <summary>
''' The licence and update commands of the THÔNG TIN ribbon. ConfigurationManager reads the
''' settings once per AppDomain, so the main window runs in a second AppDomain whose config names
''' the licence server stand-in or a file:// update feed; the texts the user was shown come back
''' through the domain's data.
''' </summary>
Public Class InformationRibbonTests
    Private ReadOnly _appData As String = MainWindowSupport.IsolateAppData()

    ''' <summary>
    ''' Runs the callback in an AppDomain whose appSettings hold the given key/value pairs and
    ''' returns the texts it leaves under "seen".
    ''' </summary>
    Private Shared Function RunWithSettings(callback As CrossAppDomainDelegate, folder As String, ParamArray settings As String()) As String()
        Dim configPath = Path.Combine(TestSupport.NewTempFolder(), "run.config")
        Dim pairs = Enumerable.Range(0, settings.Length \ 2).Select(Function(index) $"<add key=""{settings(2 * index)}"" value=""{settings(2 * index + 1)}"" />")
        File.WriteAllText(configPath, "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>" & String.Concat(pairs) & "</appSettings></configuration>")
        Dim domain = AppDomain.CreateDomain("MainWindow", Nothing, New AppDomainSetup() With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = configPath})
        Try
            domain.SetData("folder", folder)
            domain.DoCallBack(callback)
            Return CType(domain.GetData("seen"), String())
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    <Fact>
    Public Sub ActivationDialogShowsTheServersRefusalAndStoresNoKey()
        Dim port = LicenseServiceTests.FreePort()
        Dim seen As String()
        Using server = LicenseServiceTests.StartStandIn(port)
            Try
                seen = RunWithSettings(AddressOf ActivateInMainWindow, Nothing, "LicenseApiBaseUrl", "http://127.0.0.1:" & port.ToString(CultureInfo.InvariantCulture))
            Finally
                If Not server.HasExited Then server.Kill()
                server.WaitForExit(5000)
            End Try
        End Using
        Assert.Contains("máy chủ thay thế từ chối mọi key", Assert.Single(seen))
        Assert.False(LicenseService.GetCurrentStatus(False).IsLicensed)
        Dim state = Path.Combine(_appData, "DraviTec", "license_state.txt")
        Assert.DoesNotContain("LicenseKey=", If(File.Exists(state), File.ReadAllText(state), String.Empty))
    End Sub

    Private Shared Sub ActivateInMainWindow()
        Dim seen As New List(Of String)()
        Using form = MainWindowSupport.StartMainWindow(), modals As New ModalAnswers()
            modals.Expect(Sub(dialog)
                              TestSupport.Descendants(dialog).OfType(Of TextBox)().Single(Function(box) Not box.ReadOnly).Text = "ANY-KEY-0000"
                              TestSupport.ClickButton(dialog, "Kích hoạt")
                              dialog.DialogResult = DialogResult.Cancel
                          End Sub,
                          MainWindowSupport.Note(seen, DialogResult.OK))
            MainWindowSupport.RunCommand(form, "THÔNG TIN PHẦN MỀM", "Bản quyền Kích hoạt")
            seen.AddRange(modals.Unanswered)
        End Using
        AppDomain.CurrentDomain.SetData("seen", seen.ToArray())
    End Sub

    <Fact>
    Public Sub UpdateCheckSaysUpToDateOffersANewerVersionAndRefusesAPackageWithAnotherHash()
        Dim folder = TestSupport.NewTempFolder()
        Dim seen = RunWithSettings(AddressOf CheckFeedsInMainWindow, folder, "UpdateFeedUrl", New Uri(Path.Combine(folder, "update.json")).AbsoluteUri)
        Dim current = GetType(FrmMain).Assembly.GetName().Version
        Assert.Equal(5, seen.Length)
        Assert.Equal("Bạn đang dùng phiên bản mới nhất: " & current.ToString(), seen(0))
        Assert.StartsWith($"Đã có CALRILIO PDF Studio {current.Major + 1}.0.0.0.", seen(1))
        Assert.Contains("SHA-256 của gói cập nhật không khớp", seen(3))
        Assert.Contains("update.json chưa có SHA-256", seen(4))
    End Sub

    ''' <summary>
    ''' Checks four times from the ribbon: a feed of the running version, then a newer one whose
    ''' package hash does not match, declined and then accepted, then a newer one with no hash.
    ''' </summary>
    Private Shared Sub CheckFeedsInMainWindow()
        Dim folder = CStr(AppDomain.CurrentDomain.GetData("folder"))
        Dim feed = Path.Combine(folder, "update.json")
        File.WriteAllText(feed, $"{{""version"":""{GetType(FrmMain).Assembly.GetName().Version}""}}")
        File.WriteAllBytes(Path.Combine(folder, "package.zip"), {&H50, &H4B, 3, 4, 0, 0, 0, 0})
        Dim seen As New List(Of String)()
        ' The download window closes by itself, so only message boxes are answered.
        Dim answer = Function(result As DialogResult) New Action(Of Form)(Sub(form) If MainWindowSupport.MessageText(form) IsNot Nothing Then MainWindowSupport.Note(seen, result)(form))
        Using form = MainWindowSupport.StartMainWindow(), modals As New ModalAnswers()
            Dim check = Sub(count As Integer)
                            MainWindowSupport.RunCommand(form, "THÔNG TIN PHẦN MỀM", "Kiểm tra cập nhật")
                            Dim deadline = DateTime.UtcNow.AddSeconds(20)
                            While seen.Count < count AndAlso DateTime.UtcNow < deadline
                                Application.DoEvents()
                                Threading.Thread.Sleep(20)
                            End While
                        End Sub
            modals.Expect(answer(DialogResult.OK))
            check(1)
            File.WriteAllText(feed, $"{{""version"":""{GetType(FrmMain).Assembly.GetName().Version.Major + 1}.0.0.0"",""url"":""package.zip"",""sha256"":""{New String("0"c, 64)}""}}")
            modals.Expect(answer(DialogResult.No))
            check(2)
            modals.Expect(answer(DialogResult.Yes), answer(DialogResult.OK), answer(DialogResult.OK))
            check(4)
            File.WriteAllText(feed, $"{{""version"":""{GetType(FrmMain).Assembly.GetName().Version.Major + 1}.0.0.0"",""url"":""package.zip""}}")
            modals.Expect(answer(DialogResult.OK))
            check(5)
            seen.AddRange(modals.Unanswered)
        End Using
        AppDomain.CurrentDomain.SetData("seen", seen.ToArray())
    End Sub
End Class
