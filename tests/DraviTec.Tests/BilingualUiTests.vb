Imports DraviTec.Services

''' <summary>
''' Checks the bilingual interface layer end to end. A language chosen with SetLanguage is stored so
''' that a fresh AppDomain, acting as the next program start, reads it back. L and T return the
''' string for the current language, and running Apply twice over a form leaves text typed into a
''' ToolStrip box alone.
''' </summary>
Public Class BilingualUiTests
    Public Sub New()
        ' xUnit builds a new instance for each test, so this setup runs before every test.
        TestSupport.Init()
    End Sub

    <Fact>
    Public Sub ChosenLanguageIsTheOneTheNextStartReads()
        Try
            ' The choice must already be persisted when SetLanguage returns, since
            ' LanguageReadAtStart reads it in another AppDomain.
            Assert.True(BilingualUi.SetLanguage(UiLanguage.ChineseSimplified))
            Assert.Equal(UiLanguage.ChineseSimplified, LanguageReadAtStart())
            Assert.Equal("打开", BilingualUi.L("Mở", "打开"))
            Assert.Equal("首页", BilingualUi.T("TRANG CHỦ"))
        Finally
            ' Restored in Finally so that a failed assertion does not leave Chinese as the stored
            ' language for later tests.
            BilingualUi.SetLanguage(UiLanguage.Vietnamese)
        End Try
        Assert.Equal(UiLanguage.Vietnamese, LanguageReadAtStart())
        ' T also maps a Chinese string back to Vietnamese, not only the other way.
        Assert.Equal("TRANG CHỦ", BilingualUi.T("首页"))
    End Sub

    <Fact>
    Public Sub ApplyAgainKeepsWhatIsTypedInAToolStripBox()
        Dim box As New ToolStripTextBox() With {.Text = "Mở"}
        Using form As New Form(), strip As New ToolStrip()
            strip.Items.Add(box)
            form.Controls.Add(strip)
            BilingualUi.Apply(form)
            ' Typed after the first Apply; the second Apply must leave it unchanged.
            box.Text = "report.pdf"
            BilingualUi.Apply(form)
        End Using
        Assert.Equal("report.pdf", box.Text)
    End Sub

    ''' <summary>
    ''' The language a fresh start of the program loads: BilingualUi is first touched in a new
    ''' AppDomain, which runs its type initializer on the settings file again.
    ''' </summary>
    Private Shared Function LanguageReadAtStart() As UiLanguage
        ' Uses the same setup information as the running domain, so the new domain can load the
        ' test's assemblies. Unloading in Finally discards that domain's copy of BilingualUi.
        Dim domain = AppDomain.CreateDomain("fresh", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf StoreCurrentLanguage)
            Return CType(domain.GetData("language"), UiLanguage)
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Shared Sub StoreCurrentLanguage()
        AppDomain.CurrentDomain.SetData("language", BilingualUi.CurrentLanguage)
    End Sub
End Class
