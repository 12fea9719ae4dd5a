Imports System.Reflection
Imports DraviTec.Forms

''' <summary>
''' Drives the main window as a user does (a navigation tab, then a ribbon command) and answers
''' Mono's file dialogs and message boxes, for the tests of jobs the main window hosts.
''' </summary>
Public Module MainWindowSupport
    ''' <summary>
    ''' Points %APPDATA% (XDG_CONFIG_HOME under Mono) at a fresh folder, so recent files,
    ''' certificates and the licence state start empty, and returns it.
    ''' </summary>
    Public Function IsolateAppData() As String
        TestSupport.Init()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(TestSupport.NewTempFolder(), ".config"))
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    End Function

    ''' <summary>The main window as Program.Main starts it, shown, with the given PDFs open.</summary>
    Public Function StartMainWindow(ParamArray pdfPaths As String()) As FrmMain
        Dim form As New FrmMain(pdfPaths)
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Clicks the ribbon command with the given accessible name, first clicking its navigation tab
    ''' (by its untranslated caption) when the command is not showing; the ribbon starts folded,
    ''' so this clicks the home tab too.
    ''' </summary>
    Public Sub RunCommand(form As FrmMain, tab As String, command As String)
        Dim find = Function() TestSupport.Descendants(form).OfType(Of Button)().FirstOrDefault(Function(button) button.AccessibleName = command AndAlso button.Visible)
        If find() Is Nothing Then TestSupport.Descendants(form).OfType(Of Button)().First(Function(button) Equals(button.Tag, tab)).PerformClick()
        find().PerformClick()
    End Sub

    ''' <summary>
    ''' Answers Mono's file dialog: the common dialog behind the form (DialogForm.owner) gets the
    ''' path, then the form's accept button is clicked.
    ''' </summary>
    Public Function ChooseFile(chosen As String) As Action(Of Form)
        Return Sub(form)
                   Dim dialog = form.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
                   DirectCast(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), ComboBox).Text = chosen
                   form.AcceptButton.PerformClick()
               End Sub
    End Function

    ''' <summary>The text of Mono's message box, or Nothing for any other form.</summary>
    Public Function MessageText(form As Form) As String
        Dim field = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return If(field Is Nothing, Nothing, CStr(field.GetValue(form)))
    End Function

    ''' <summary>An answer that notes a message box's text, then closes it with the given result.</summary>
    Public Function Note(messages As List(Of String), result As DialogResult) As Action(Of Form)
        Return Sub(form)
                   messages.Add(If(MessageText(form), "(not a message box) " & form.Text))
                   form.DialogResult = result
               End Sub
    End Function

    ''' <summary>Runs a tool and returns what it printed, standard output then standard error.</summary>
    Public Function RunTool(fileName As String, arguments As String) As String
        Dim info As New ProcessStartInfo(fileName, arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using process = Diagnostics.Process.Start(info)
            Dim errors = process.StandardError.ReadToEndAsync()
            Dim output = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return output & errors.Result
        End Using
    End Function
End Module
