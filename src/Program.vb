' Runs application startup in a fixed order: font resolver registration, removal of an old
' updater, writing runtime info files, a licence check, gathering PDF paths from the command line,
' and then the main form. The licence check can end Main before any window opens. The cleanup and
' info-file steps swallow every exception, so a locked or read-only folder never stops startup.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports DraviTec.Forms
Imports DraviTec.Services

Friend Module Program
    <STAThread()>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' PDFsharp finds no fonts outside Windows on its own; fontconfig supplies them there.
        FontconfigFonts.FontconfigFontResolver.Register()

        ' The cleanup and info-writing steps run before the licence check, so they happen even
        ' when the user later quits at the activation dialog.
        CleanupLegacyUpdaterEverywhere()
        WriteRuntimeUpdateInfo()

        Dim licenseStatus = LicenseService.GetCurrentStatus(True)
        If licenseStatus.IsBlocked Then
            Using dialog As New LicenseActivationDialog(True)
                ' Closing the dialog without OK ends Main, so the application never starts.
                If dialog.ShowDialog() <> DialogResult.OK Then Return
            End Using

            ' The status is read again instead of trusting the dialog result, and even an OK exits
            ' unless the new status reports IsLicensed.
            licenseStatus = LicenseService.GetCurrentStatus(False)
            If Not licenseStatus.IsLicensed Then Return
        ElseIf licenseStatus.IsFirstRun Then
            If MessageBox.Show(BilingualUi.L("CALRILIO PDF Studio đã được kích hoạt chế độ dùng thử 30 ngày.",  "CALRILIO PDF Studio 已启用 30 天试用。") & Environment.NewLine & Environment.NewLine & BilingualUi.L("Mã máy: ",  "机器码： ") & licenseStatus.MachineCode & Environment.NewLine & BilingualUi.L("Còn lại: ",  "剩余： ") & licenseStatus.DaysRemaining.ToString() & BilingualUi.L(" ngày.",  " 天。") & Environment.NewLine & Environment.NewLine & BilingualUi.L("Bạn có muốn nhập License Key ngay bây giờ không?",  "是否现在输入 License Key？"), BilingualUi.L("CALRILIO PDF Studio - Trial 30 ngày",  "CALRILIO PDF Studio - 30 天试用"), MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                Using dialog As New LicenseActivationDialog(False)
                    dialog.ShowDialog()
                End Using
            End If
        End If


        Dim requestedFiles As New List(Of String)()
        Dim args = Environment.GetCommandLineArgs()
        ' This loop starts at 1 because element 0 of GetCommandLineArgs is the program itself.
        For i = 1 To args.Length - 1
            Dim item = args(i)
            If String.IsNullOrWhiteSpace(item) Then Continue For
            ' Surrounding whitespace is removed first, then quote characters, so `"D:\a.pdf"`
            ' becomes D:\a.pdf.
            item = item.Trim().Trim(""""c)
            Try
                ' Only existing files ending in .pdf are kept, in any letter case, so Report.PDF
                ' passes. A path with invalid characters throws and is skipped. Duplicates are not
                ' removed.
                If File.Exists(item) AndAlso String.Equals(Path.GetExtension(item), ".pdf", StringComparison.OrdinalIgnoreCase) Then
                    requestedFiles.Add(Path.GetFullPath(item))
                End If
            Catch
            End Try
        Next

        ' The list may be empty when no valid PDF paths were passed.
        Application.Run(New FrmMain(requestedFiles))

    End Sub

    ''' <summary>
    ''' Both files go in one Try block, so if writing to the base directory fails, the temp-folder
    ''' file is never written.
    ''' </summary>
    Private Sub WriteRuntimeUpdateInfo()
        Try
            Dim exePath = Assembly.GetExecutingAssembly().Location
            Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
            Dim version = Assembly.GetExecutingAssembly().GetName().Version.ToString()
            Dim runtimeInfoPath = Path.Combine(baseDir, "CALRILIO_RUNTIME_INFO.txt")
            File.WriteAllLines(runtimeInfoPath, New String() {"ExePath=" & exePath, "Version=" & version, "UpdateEngine=CmdV9-DirectTemp-VerifiedRuntime", "BaseDir=" & baseDir, "StartedAt=" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")}, New UTF8Encoding(False))

            Dim tempDir = Path.Combine(Path.GetTempPath(), "DraviTecUpdate")
            Directory.CreateDirectory(tempDir)
            Dim tempPath = Path.Combine(tempDir, "DraviTec_RUNNING_ENGINE.txt")
            File.WriteAllLines(tempPath, New String() {"ExePath=" & exePath, "Version=" & version, "UpdateEngine=CmdV9-DirectTemp-VerifiedRuntime", "ProcessId=" & Process.GetCurrentProcess().Id.ToString(), "StartedAt=" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")}, New UTF8Encoding(False))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each matching process gets up to 3000 ms to exit after Kill, which gives its executable time
    ''' to be released before the deletions that follow.
    ''' </summary>
    Private Sub CleanupLegacyUpdaterEverywhere()
        Try
            Try
                Dim updaterProcesses = Process.GetProcessesByName("CALRILIOPdfUpdater")
                For i = 0 To updaterProcesses.Length - 1
                    Dim p = updaterProcesses(i)
                    Try
                        p.Kill()
                        p.WaitForExit(3000)
                    Catch
                    Finally
                        ' Dispose sits in Finally, so it runs even when Kill or WaitForExit
                        ' throws.
                        p.Dispose()
                    End Try
                Next
            Catch
            End Try

            Dim dirs As New List(Of String)()
            AddUniqueDirectory(dirs, AppDomain.CurrentDomain.BaseDirectory)
            AddUniqueDirectory(dirs, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Programs", "CALRILIO PDF Studio"))
            AddUniqueDirectory(dirs, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CALRILIO PDF Studio"))
            AddUniqueDirectory(dirs, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CALRILIO PDF Studio"))
            AddUniqueDirectory(dirs, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "CALRILIO PDF Studio"))
            AddUniqueDirectory(dirs, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "CALRILIO PDF Studio"))

            For Each dir As String In dirs
                DeleteLegacyUpdaterFromDirectory(dir)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Trailing separators are trimmed before the case-insensitive comparison, so C:\App\ and
    ''' c:\app count as one entry. A bare root such as "\" trims to empty and is skipped.
    ''' </summary>
    Private Sub AddUniqueDirectory(ByVal items As List(Of String), ByVal directoryPath As String)
        If String.IsNullOrWhiteSpace(directoryPath) Then Exit Sub
        Dim normalized = directoryPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        If normalized.Length = 0 Then Exit Sub
        For Each existing In items
            If String.Equals(existing, normalized, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        Next
        items.Add(normalized)
    End Sub

    ''' <summary>
    ''' If the delete fails, the file is renamed to the .legacy.disabled name, replacing any older
    ''' copy. The last step then tries to delete that renamed file. If it is still locked, a later
    ''' start gets another try.
    ''' </summary>
    Private Sub DeleteLegacyUpdaterFromDirectory(ByVal directoryPath As String)
        If String.IsNullOrWhiteSpace(directoryPath) Then Exit Sub
        Try
            Dim legacyPath = Path.Combine(directoryPath, "CALRILIOPdfUpdater.exe")
            Dim disabledPath = legacyPath & ".legacy.disabled"
            If File.Exists(legacyPath) Then
                Try
                    File.Delete(legacyPath)
                Catch
                    Try
                        If File.Exists(disabledPath) Then File.Delete(disabledPath)
                        File.Move(legacyPath, disabledPath)
                    Catch
                    End Try
                End Try
            End If
            Try
                If File.Exists(disabledPath) Then File.Delete(disabledPath)
            Catch
            End Try
        Catch
        End Try
    End Sub


End Module
