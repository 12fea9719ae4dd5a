Imports System.Reflection
Imports DraviTec.Forms
Imports DraviTec.Services

''' <summary>
''' The recent files of the main window: the start screen's list and the "Gần đây" dialog of the
''' home ribbon, with %APPDATA% of the test's own.
''' </summary>
Public Class RecentFilesTests
    Implements IDisposable

    ''' <summary>
    ''' Scripted answers for modal dialogs; each Expect handler is used by the next dialog that
    ''' opens.
    ''' </summary>
    Private ReadOnly _modals As New ModalAnswers()
    Private _form As FrmMain

    Public Sub New()
        ' Points %APPDATA% at a folder for this test, so the saved recent list starts empty and no
        ' other run's list is touched.
        MainWindowSupport.IsolateAppData()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _modals.Dispose()
        _form?.Dispose()
        ' Runs after the form is disposed and fails the test if any expected dialog never opened.
        Assert.Empty(_modals.Unanswered)
    End Sub

    ''' <summary>The paths the start screen lists, top first.</summary>
    Private Function StartScreenList() As String()
        ' The start screen's list host is a private field, so it is read through reflection; each
        ' entry button stores its file path in Tag.
        Dim host = CType(GetType(FrmMain).GetField("_recentFilesHost", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(_form), Control)
        Return host.Controls.OfType(Of Button)().Select(Function(entry) CStr(entry.Tag)).ToArray()
    End Function

    <Fact>
    Public Sub OpenedFileComesFirstAMissingOneIsMarkedAndRemovedAndClearAllEmptiesTheList()
        Dim folder = TestSupport.NewTempFolder()
        Dim gone = TestSupport.MakePdf(Path.Combine(folder, "gone.pdf"), "gone")
        Dim kept = TestSupport.MakePdf(Path.Combine(folder, "kept.pdf"), "kept")
        ' Opening gone and then kept puts the file opened last at the top of the list.
        _form = MainWindowSupport.StartMainWindow(gone, kept)
        Assert.Equal({kept, gone}, StartScreenList())
        ' Deleting the file now, after start-up, lets the dialog show it as missing.
        File.Delete(gone)

        Dim rows As New List(Of String())()
        Dim startScreenAfterRemove As String() = Nothing
        _modals.Expect(Sub(dialog)
                           Dim list = TestSupport.Descendants(dialog).OfType(Of ListView)().Single()
                           Dim shown = Function() list.Items.Cast(Of ListViewItem)().Select(Function(row) row.Text).ToArray()
                           rows.Add(shown())
                           ' Row 1 is "gone.pdf", the entry marked as missing.
                           list.Items(1).Selected = True
                           TestSupport.ClickButton(dialog, "Xóa mục")
                           rows.Add(shown())
                           ' Read while the dialog is still open, to show that removing an entry
                           ' updates the start screen at once.
                           startScreenAfterRemove = StartScreenList()
                           TestSupport.ClickButton(dialog, "Xóa tất cả")
                           rows.Add(shown())
                           ' Cancel closes the dialog so that RunCommand returns.
                           dialog.DialogResult = DialogResult.Cancel
                       End Sub)
        MainWindowSupport.RunCommand(_form, "TRANG CHỦ", "Gần đây")

        Assert.Equal({"kept.pdf", "gone.pdf  (không còn)"}, rows(0))
        Assert.Equal({"kept.pdf"}, rows(1))
        Assert.Equal({kept}, startScreenAfterRemove)
        Assert.Empty(rows(2))
        Assert.Empty(StartScreenList())
        ' Clearing all also empties the saved list, not just what is on screen.
        Assert.Empty(RecentFileService.LoadRecentFiles())
    End Sub
End Class
