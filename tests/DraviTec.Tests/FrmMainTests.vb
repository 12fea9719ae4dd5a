Imports System.Reflection
Imports DraviTec.Controls
Imports DraviTec.Forms
Imports DraviTec.Models
Imports DraviTec.Services

''' <summary>
''' The main window as Program.Main starts it: PDFs from the command line, tabs, language,
''' recent files and the typed-number rule of the ribbon boxes.
''' </summary>
Public Class FrmMainTests
    Implements IDisposable

    ''' <summary>
    ''' Instance, static and non-public are all included, so Field and Invoke reach FrmMain's
    ''' private fields and handlers whatever kind they are. A misspelt name gives Nothing from
    ''' GetField or GetMethod, and the following call then throws NullReferenceException.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic
    Private ReadOnly _alpha As String
    Private ReadOnly _beta As String
    Private ReadOnly _form As FrmMain

    ''' <summary>
    ''' xUnit builds a new instance for every test. Each test therefore gets its own temp folder,
    ''' with alpha.pdf (two pages) and beta.pdf (one page), opened as command-line arguments would
    ''' be. Every test starts with two tabs and beta selected.
    ''' </summary>
    Public Sub New()
        TestSupport.Init()
        Dim folder = TestSupport.NewTempFolder()
        _alpha = TestSupport.MakePdf(Path.Combine(folder, "alpha.pdf"), "alpha one", "alpha two")
        _beta = TestSupport.MakePdf(Path.Combine(folder, "beta.pdf"), "beta one")
        _form = New FrmMain(New String() {_alpha, _beta})
        ' DoEvents runs the queued window messages after Show, so the tabs and controls the tests
        ' read through reflection are already built.
        _form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' BilingualUi's language is shared state that LanguageChoiceIsKeptAndHomeIsFoundInChinese
    ''' changes. Setting Vietnamese back keeps later tests working, since they find buttons by
    ''' Vietnamese captions and accessible names.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        BilingualUi.SetLanguage(UiLanguage.Vietnamese)
        _form.Dispose()
    End Sub

    ''' <summary>
    ''' Reads a private field of the form and casts it to T.
    ''' </summary>
    Private Function Field(Of T)(name As String) As T
        Return CType(GetType(FrmMain).GetField(name, Flags).GetValue(_form), T)
    End Function

    ''' <summary>
    ''' Calls a non-public FrmMain method by name, passing the arguments as one object array.
    ''' GetMethod with only a name throws AmbiguousMatchException if that name is overloaded.
    ''' </summary>
    Private Function Invoke(name As String, ParamArray args As Object()) As Object
        Return GetType(FrmMain).GetMethod(name, Flags).Invoke(_form, args)
    End Function

    ''' <summary>
    ''' Looked up again on every access, so it always reads the form's current _tabs.
    ''' </summary>
    Private ReadOnly Property Tabs As TabControl
        Get
            Return Field(Of TabControl)("_tabs")
        End Get
    End Property

    <Fact>
    Public Sub CommandLinePdfsOpenInTabsAndReopeningSelectsTheOpenTab()
        Assert.Equal(2, Tabs.TabPages.Count)
        ' Each tab's Tag is its PdfDocumentSession. OriginalPath is the user's file, not the
        ' working copy checked later through WorkingPath.
        Assert.Equal({_alpha, _beta}, Tabs.TabPages.Cast(Of TabPage)().Select(Function(tab) CType(tab.Tag, PdfDocumentSession).OriginalPath).ToArray())
        ' The last path on the command line ends up selected.
        Assert.Equal(1, Tabs.SelectedIndex)

        ' Opening a path that already has a tab selects that tab (index 0) instead of adding a
        ' third one.
        Invoke("OpenDocument", _alpha)
        Assert.Equal(2, Tabs.TabPages.Count)
        Assert.Equal(0, Tabs.SelectedIndex)
        ' The two newest recent entries are sorted, so the check does not depend on which file is
        ' listed first.
        Assert.Equal({_alpha, _beta}, RecentFileService.LoadRecentFiles().Take(2).OrderBy(Function(p) p).ToArray())
    End Sub

    <Fact>
    Public Sub AFileThatIsNoPdfShowsTheErrorAndOpensOnceItHoldsAPdf()
        Dim broken = Path.Combine(Path.GetDirectoryName(_alpha), "broken.pdf")
        File.WriteAllText(broken, "not a pdf")
        Dim caption = ""
        ' The single expected handler records the caption of the error box and closes it with OK.
        Using modals As New ModalAnswers()
            modals.Expect(Sub(box)
                              caption = box.Text
                              box.DialogResult = DialogResult.OK
                          End Sub)
            Invoke("OpenDocument", broken)
            Assert.Equal("CALRILIO PDF Studio", caption)
            ' A failed open adds no tab and leaves the path out of the recent files.
            Assert.Equal(2, Tabs.TabPages.Count)
            Assert.DoesNotContain(broken, RecentFileService.LoadRecentFiles())

            ' The same path is rewritten as a real one-page PDF, and the next open succeeds with
            ' no error box.
            TestSupport.MakePdf(broken, "now a pdf")
            Invoke("OpenDocument", broken)
            Assert.Empty(modals.Unanswered)
        End Using
        Assert.Equal(3, Tabs.TabPages.Count)
        ' The new third tab is selected, and its working copy holds the new content.
        Assert.Equal({"now a pdf"}, TestSupport.PageTexts(CType(Tabs.SelectedTab.Tag, PdfDocumentSession).WorkingPath))
        Assert.Equal(broken, RecentFileService.LoadRecentFiles().First())
    End Sub

    <Fact>
    Public Sub ClosingAnUnchangedTabReleasesItsWorkingCopy()
        ' The session is taken before closing, because the tab and its Tag are gone afterwards.
        ' Beta is the selected tab and has no edits.
        Dim session = CType(Tabs.SelectedTab.Tag, PdfDocumentSession)
        Invoke("CloseSelectedTab")
        Assert.Equal(1, Tabs.TabPages.Count)
        ' After an unchanged tab closes, its session's WorkingDirectory no longer exists on disk.
        Assert.False(Directory.Exists(session.WorkingDirectory))
    End Sub

    <Fact>
    Public Sub LanguageChoiceIsKeptAndHomeIsFoundInChinese()
        ' Index 1 of the language combo maps to ChineseSimplified. The choice is written as
        ' "zh-CN" to ui_language.txt under ApplicationData\DraviTec.
        Field(Of ComboBox)("_languageCombo").SelectedIndex = 1
        Assert.Equal(UiLanguage.ChineseSimplified, BilingualUi.CurrentLanguage)
        Dim settings = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DraviTec", "ui_language.txt")
        Assert.Equal("zh-CN", File.ReadAllText(settings).Trim())

        ' With the format tab active and nothing selected any more, the window goes back to Home,
        ' found by its untranslated caption although its text is Chinese now.
        Dim formatButton = Field(Of Button)("_formatNavButton")
        ' Sets the field directly, so the handler sees the format tab as active without any click.
        GetType(FrmMain).GetField("_activeNavButton", Flags).SetValue(_form, formatButton)
        ' The sender is the selected tab's only PdfDocumentView, and False means no image is
        ' selected.
        Invoke("DocumentView_ImageSelectionChanged", Tabs.SelectedTab.Controls.OfType(Of PdfDocumentView)().Single(), False)
        Dim active = Field(Of Button)("_activeNavButton")
        ' Tag keeps the untranslated caption while Text has been translated, so Home is found by
        ' Tag even in Chinese.
        Assert.Equal("TRANG CHỦ", CStr(active.Tag))
        Assert.NotEqual("TRANG CHỦ", active.Text)
    End Sub

    <Fact>
    Public Sub DocumentInformationAndCopyPathGiveTheUsersFile()
        Dim infoTab = Field(Of List(Of Button))("_navButtons").Single(Function(button) CStr(button.Tag) = "THÔNG TIN PHẦN MỀM")
        infoTab.PerformClick()
        ' Searches the whole control tree of the form by AccessibleName. Single throws if no
        ' button or more than one button matches.
        Dim command = Function(name As String) TestSupport.Descendants(_form).OfType(Of Button)().Single(Function(button) button.AccessibleName = name)
        Dim summary = ""
        Using modals As New ModalAnswers()
            ' The two handlers are given in the order the two commands below open their windows:
            ' first the document information dialog, then the box shown after copying.
            modals.Expect(Sub(dialog)
                              summary = String.Join(" ", TestSupport.Descendants(dialog).OfType(Of Label)().Select(Function(label) label.Text))
                              dialog.DialogResult = DialogResult.Cancel
                          End Sub,
                          Sub(box)
                              ' The info box's OK button lies inside its panel, where the user sees it.
                              Dim ok = TestSupport.Descendants(box).OfType(Of Button)().Single()
                              ' Bounds are in the parent's client coordinates, so Contains checks
                              ' that the button lies fully inside its panel. The bounds text is
                              ' shown if the check fails.
                              Assert.True(ok.Parent.ClientRectangle.Contains(ok.Bounds), ok.Bounds.ToString())
                              ok.PerformClick()
                          End Sub)
            command("Thông tin tài liệu").PerformClick()
            command("Sao chép đường dẫn").PerformClick()
            Assert.Empty(modals.Unanswered)
        End Using
        ' Beta is the selected tab, so both the information text and the clipboard must carry
        ' beta's original path.
        Assert.Contains("Đường dẫn: " & _beta, summary)
        Assert.Equal(_beta, Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub ImageLockedFromTheRibbonDoesNotMoveWhenDragged()
        Dim view = Tabs.SelectedTab.Controls.OfType(Of PdfDocumentView)().Single()
        ' Puts a red PNG image on the current page of the selected tab's view.
        view.InsertImageOnCurrentPage(TestSupport.MakeRedPng(TestSupport.NewTempFolder()))
        ' The search is limited to the _ribbonCommands panel, so buttons with the same name
        ' elsewhere in the form are not matched.
        Dim ribbonButton = Function(caption As String) TestSupport.Descendants(Field(Of FlowLayoutPanel)("_ribbonCommands")).OfType(Of Button)().Single(Function(button) button.AccessibleName = caption)
        ribbonButton("Khóa").PerformClick()
        ' After the click the ribbon offers the opposite command, which shows the lock took
        ' effect.
        Assert.NotNull(ribbonButton("Mở khóa"))

        ' The view rebuilds the image's panel when the image is selected, so it is looked up anew.
        Dim imagePanel = Function() TestSupport.Descendants(view).OfType(Of Panel)().First(Function(control) TypeOf control.Tag Is PdfImageObject)
        Dim start = imagePanel().Location
        ' The grip point is (20,20) inside the image panel, turned into screen coordinates.
        Dim grip = imagePanel().PointToScreen(New Point(20, 20))
        ' Simulates a drag: the cursor sits on the grip for MouseDown, then 80,60 further for
        ' MouseMove and MouseUp. Only Cursor.Position changes between steps; the event arguments
        ' stay at (20,20).
        For Each [step] In {"MouseDown", "MouseMove", "MouseUp"}
            Cursor.Position = If([step] = "MouseDown", grip, grip + New Size(80, 60))
            ' The protected On* handlers are called through reflection on Control. The panel is
            ' looked up again for each step.
            GetType(Control).GetMethod("On" & [step], Flags).Invoke(imagePanel(), {New MouseEventArgs(MouseButtons.Left, 1, 20, 20, 0)})
        Next
        Assert.Equal(start, imagePanel().Location)
    End Sub

    <Fact>
    Public Sub TypedNumbersAreClampedAndBadTextFallsBack()
        ' The arguments are text, minimum 1, maximum 1000 and fallback 12.
        Dim readDouble = Function(text As String) CDbl(Invoke("ReadDouble", text, 1.0, 1000.0, 12.0))
        ' "10.5" lies inside 1–1000 and is kept. "5000" is clamped down to 1000, "-3" is raised to
        ' 1, and "abc" cannot be parsed, so it returns the fallback 12.
        Assert.Equal(10.5, readDouble("10.5"))
        Assert.Equal(1000.0, readDouble("5000"))
        Assert.Equal(1.0, readDouble("-3"))
        Assert.Equal(12.0, readDouble("abc"))
    End Sub
End Class
