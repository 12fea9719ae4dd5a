Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Configuration

Namespace Services
''' <summary>
''' Static-only class that runs the whole self-update. It reads the app settings, fetches and parses
''' the JSON manifest, compares versions and asks the user. It then downloads, verifies and extracts
''' the package into a staging folder, writes a batch script that swaps the files after this process
''' exits, and ends the running process once that script reports it is ready.
''' </summary>
Public NotInheritable Class UpdateService

    ''' <summary>
    ''' Label that appears in the failure dialog and in the success marker file the batch script
    ''' leaves in the install folder, so either one can be tied to this update path.
    ''' </summary>
    Private Const UpdateEngineName As String = "CmdV9-DirectTemp-VerifiedRuntime"

    ''' <summary>
    ''' The private constructor prevents instantiation; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Entry point. silentWhenNoUpdate True suppresses the "disabled", "not configured", "up to
    ''' date" and error dialogs, so a background check stays quiet. The confirmation prompts for an
    ''' available update appear in both modes. Every exception from download, parsing or install is
    ''' caught below.
    ''' </summary>
    Public Shared Async Function CheckForUpdatesAsync(owner As IWin32Window, Optional silentWhenNoUpdate As Boolean = True) As Task
        Dim feedUrl = GetSetting("UpdateFeedUrl")

        ' Only the text "false" (any case) disables updates. GetSetting returns an empty string
        ' for a missing key, so an absent setting leaves updates on.
        If String.Equals(GetSetting("AutoUpdateEnabled"), "false", StringComparison.OrdinalIgnoreCase) Then
            If Not silentWhenNoUpdate Then
                MessageBox.Show(owner, BilingualUi.L("Tự động cập nhật đang bị tắt trong DraviTec.exe.config.", "DraviTec.exe.config 中已关闭自动更新。"), BilingualUi.L("Cập nhật phần mềm", "软件更新"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return
        End If

        ' A feed URL that contains the text YOUR-DOMAIN is treated as not configured, exactly like
        ' an empty one.
        If String.IsNullOrWhiteSpace(feedUrl) OrElse feedUrl.IndexOf("YOUR-DOMAIN", StringComparison.OrdinalIgnoreCase) >= 0 Then
            If Not silentWhenNoUpdate Then
                MessageBox.Show(owner, BilingualUi.L("Chưa cấu hình địa chỉ UpdateFeedUrl.", "尚未配置 UpdateFeedUrl。") & Environment.NewLine & BilingualUi.L("Hãy đặt URL của update.json trong DraviTec.exe.config hoặc khi chạy script đóng gói.", "请在 DraviTec.exe.config 或打包脚本中设置 update.json 的 URL。"), BilingualUi.L("Cập nhật phần mềm", "软件更新"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return
        End If

        ' stage is reassigned before each risky step so the catch block can report which step
        ' failed.
        Dim stage = BilingualUi.L("Khởi tạo", "初始化")
        Try
            ' Sets TLS 1.2 for all later WebClient requests in the process; the assignment
            ' replaces the protocol set rather than adding to it.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            stage = BilingualUi.L("Tải update.json", "下载 update.json")
            Dim manifest = Await DownloadManifestAsync(feedUrl)
            If manifest Is Nothing Then Throw New InvalidDataException(BilingualUi.L("Nội dung update.json không hợp lệ.", "update.json 内容无效。"))

            Dim currentVersion = GetCurrentVersion()
            Dim availableVersion As Version = Nothing
            ' Version.TryParse needs two to four numeric parts, so "1" or "v1.2" fails here. The
            ' resulting InvalidDataException ends up in the catch block.
            If String.IsNullOrWhiteSpace(manifest.Version) OrElse Not Version.TryParse(manifest.Version.Trim(), availableVersion) Then
                Throw New InvalidDataException(BilingualUi.L("Trường version trong update.json không hợp lệ.", "update.json 中的 version 字段无效。"))
            End If

            If availableVersion.CompareTo(currentVersion) <= 0 Then
                If Not silentWhenNoUpdate Then
                    MessageBox.Show(owner, BilingualUi.L("Bạn đang dùng phiên bản mới nhất: ", "您正在使用最新版本： ") & currentVersion.ToString(), BilingualUi.L("Cập nhật phần mềm", "软件更新"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Return
            End If

            ' The URL and hash are both required before the user is prompted, so a manifest
            ' missing either never leads to a download.
            If String.IsNullOrWhiteSpace(manifest.Url) Then
                Throw New InvalidDataException(BilingualUi.L("update.json chưa có URL tải gói cập nhật.", "update.json 中缺少更新包下载 URL。"))
            End If
            ' A relative package URL is resolved against the feed URL, so the manifest can name a
            ' file that sits next to it.
            manifest.Url = ResolvePackageUrl(feedUrl, manifest.Url)
            If String.IsNullOrWhiteSpace(manifest.Sha256) Then
                Throw New InvalidDataException(BilingualUi.L("update.json chưa có SHA-256 của gói cập nhật.", "update.json 中缺少更新包的 SHA-256。"))
            End If

            Dim message = BilingualUi.L("Đã có CALRILIO PDF Studio ", "CALRILIO PDF Studio 新版本: ") & availableVersion.ToString() & "." & Environment.NewLine _
                & BilingualUi.L("Phiên bản hiện tại: ", "当前版本： ") & currentVersion.ToString() & Environment.NewLine & Environment.NewLine

            If Not String.IsNullOrWhiteSpace(manifest.Notes) Then
                message &= manifest.Notes.Trim() & Environment.NewLine & Environment.NewLine
            End If

            ' Mandatory updates ask OK/Cancel and optional ones ask Yes/No. Any answer other than
            ' the positive one returns without installing.
            If manifest.Mandatory Then
                message &= BilingualUi.L("Đây là bản cập nhật bắt buộc. Hãy LƯU tài liệu đang chỉnh sửa trước khi chọn OK. Chương trình sẽ tự đóng để cài đặt.", "这是强制更新。选择 OK 前请先保存正在编辑的文档，程序将自动关闭并安装更新。")

                Dim mandatoryResult = MessageBox.Show(owner, message, BilingualUi.L("Có bản cập nhật mới", "有新版本"), MessageBoxButtons.OKCancel, MessageBoxIcon.Information)
                If mandatoryResult <> DialogResult.OK Then Return
            Else
                message &= BilingualUi.L("Bạn có muốn tải và cài đặt ngay không?" & Environment.NewLine & Environment.NewLine &
                 "Hãy LƯU tài liệu đang chỉnh sửa trước khi chọn Có. Chương trình sẽ tự đóng và có thể buộc kết thúc process cũ nếu cần để hoàn tất cập nhật.",
                 "是否立即下载并安装？" & Environment.NewLine & Environment.NewLine &
                 "选择「是」前请先保存正在编辑的文档。程序将自动关闭；如有必要，会结束旧进程以完成更新。")

                Dim result = MessageBox.Show(owner, message, BilingualUi.L("Có bản cập nhật mới", "有新版本"), MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                If result <> DialogResult.Yes Then Return
            End If

            stage = BilingualUi.L("Tải, tự cài đặt và khởi động lại", "下载、自动安装并重新启动")
            ' On success this call never returns, because it ends the process with
            ' Environment.Exit. It returns normally only if the download dialog closes without OK
            ' and without a stored error.
            Await DownloadAndStartUpdaterAsync(owner, manifest, availableVersion)
        Catch ex As Exception
            ' In silent mode a failure is swallowed with no trace.
            If Not silentWhenNoUpdate Then
                Dim exePath = String.Empty
                ' Location is read inside its own Try so a failure there cannot replace the
                ' original exception in the dialog.
                Try
                    exePath = Assembly.GetExecutingAssembly().Location
                Catch
                End Try
                MessageBox.Show(owner,
                  BilingualUi.L("Không thể kiểm tra/cài đặt bản cập nhật.", "无法检查或安装更新。") & Environment.NewLine &
                  BilingualUi.L("Bước: ", "阶段：") & stage & Environment.NewLine &
                  "Engine: " & UpdateEngineName & Environment.NewLine &
                  BilingualUi.L("Phiên bản: ", "版本：") & GetCurrentVersion().ToString() & Environment.NewLine &
                  "EXE: " & exePath & Environment.NewLine & Environment.NewLine &
                  ex.Message,
                  BilingualUi.L("Cập nhật phần mềm", "软件更新"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Downloads the manifest with caching disabled and a fixed user agent, then parses it. A blank
    ''' body gives Nothing, which the caller turns into an error. Network failures propagate as
    ''' exceptions.
    ''' </summary>
    Private Shared Async Function DownloadManifestAsync(feedUrl As String) As Task(Of UpdateManifest)
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.CacheControl) = "no-cache"
            client.Headers(HttpRequestHeader.UserAgent) = "DraviTec-Updater"
            Dim json = Await client.DownloadStringTaskAsync(New Uri(feedUrl))
            Return ParseManifest(json)
        End Using
    End Function

    ''' <summary>
    ''' Downloads the package under a modal progress dialog, then checks it: size, ZIP signature,
    ''' SHA-256, an exe at the archive root, and an exe file version equal to the manifest version.
    ''' It then writes and launches the batch script, elevated if the install folder is not
    ''' writable, waits for the script's ready file and ends the process. Each failed check throws
    ''' before the installed files are touched.
    ''' </summary>
    Private Shared Async Function DownloadAndStartUpdaterAsync(owner As IWin32Window, manifest As UpdateManifest, availableVersion As Version) As Task
        Dim updateDir = Path.Combine(Path.GetTempPath(), "DraviTecUpdate")
        Directory.CreateDirectory(updateDir)
        Dim zipPath = Path.Combine(updateDir, "DraviTec_" & availableVersion.ToString() & ".zip")
        ' A leftover zip from an earlier attempt is removed first; a failed delete is ignored.
        If File.Exists(zipPath) Then
            Try : File.Delete(zipPath) : Catch : End Try
        End If

        ' The download starts from the dialog's Shown event, so it runs only once the modal loop
        ' is pumping messages. The handler then sets DialogResult and closes the form, which makes
        ' ShowDialog below return OK or Abort.
        Using progressWindow As New UpdateDownloadDialog(availableVersion.ToString())
            progressWindow.StartPosition = If(TypeOf owner Is Form, FormStartPosition.CenterParent, FormStartPosition.CenterScreen)
            AddHandler progressWindow.Shown,
              Async Sub(sender, e)
                  Try
                      Using client As New WebClient()
                          client.Headers(HttpRequestHeader.CacheControl) = "no-cache"
                          client.Headers(HttpRequestHeader.UserAgent) = "DraviTec-Updater"
                          ' TotalBytesToReceive is -1 when the server sends no length; FormatBytes
                          ' shows that as "?".
                          AddHandler client.DownloadProgressChanged,
                            Sub(s, args)
                                progressWindow.SetProgress(args.ProgressPercentage,
                                       BilingualUi.L("Đang tải bản cập nhật... ", "正在下载更新 ") & FormatBytes(args.BytesReceived) & " / " & FormatBytes(args.TotalBytesToReceive))
                            End Sub

                          Await client.DownloadFileTaskAsync(New Uri(manifest.Url), zipPath)
                      End Using

                      progressWindow.DialogResult = DialogResult.OK
                  Catch ex As Exception
                      progressWindow.DownloadError = ex
                      progressWindow.DialogResult = DialogResult.Abort
                  Finally
                      progressWindow.Close()
                  End Try
              End Sub

            ' ShowDialog blocks here, still pumping messages, until the Shown handler closes the
            ' form. With a Form owner the dialog is modal to it and centered on it.
            Dim downloadResult = If(TypeOf owner Is Form,
                            progressWindow.ShowDialog(DirectCast(owner, Form)),
                            progressWindow.ShowDialog())
            ' A non-OK result with no stored error returns quietly and nothing is installed.
            If downloadResult <> DialogResult.OK Then
                If progressWindow.DownloadError IsNot Nothing Then
                    Throw progressWindow.DownloadError
                End If
                Return
            End If
        End Using

        If Not File.Exists(zipPath) Then
            Throw New FileNotFoundException(BilingualUi.L("Không tìm thấy file ZIP sau khi tải.", "下载后找不到 ZIP 文件。"), zipPath)
        End If

        Dim zipInfo As New FileInfo(zipPath)
        ' A file under 4 bytes cannot be an archive, so it fails before the signature check.
        If zipInfo.Length < 4 Then
            Throw New InvalidDataException(BilingualUi.L("Gói cập nhật tải về rỗng hoặc không hợp lệ.", "下载的更新包为空或无效。"))
        End If

        Using zipStream = File.OpenRead(zipPath)
            Dim magic(3) As Byte
            Dim bytesRead = zipStream.Read(magic, 0, magic.Length)
            ' The first two bytes must be the ZIP signature. An HTML error page served at the
            ' package URL is rejected here with a hint to check the URL.
            If bytesRead < 2 OrElse magic(0) <> &H50 OrElse magic(1) <> &H4B Then
                Throw New InvalidDataException(BilingualUi.L("File tải về không phải ZIP hợp lệ. Hãy kiểm tra URL trong update.json.", "下载的文件不是有效 ZIP，请检查 update.json 中的 URL。"))
            End If
        End Using

        ' ComputeSha256 yields 64 lowercase hex digits with no separators. NormalizeHash strips
        ' dashes and spaces from the manifest value, so "AB-CD ..." matches "abcd...". The
        ' comparison also ignores case.
        If Not String.IsNullOrWhiteSpace(manifest.Sha256) Then
            Dim actualHash = ComputeSha256(zipPath)
            Dim expectedHash = NormalizeHash(manifest.Sha256)
            If Not String.Equals(actualHash, expectedHash, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException(BilingualUi.L("SHA-256 của gói cập nhật không khớp. Gói tải về đã bị hỏng hoặc không đúng phiên bản.", "更新包 SHA-256 不匹配，下载文件可能已损坏或版本不正确。"))
            End If
        End If

        ' BaseDirectory normally ends with a separator. It is trimmed so the script can append a
        ' backslash and the exe name to build the exe path. A drive root such as C:\ is left
        ' alone, because trimming it would give C:, which means the current directory on that
        ' drive.
        Dim currentDir = AppDomain.CurrentDomain.BaseDirectory
        Dim pathRoot = Path.GetPathRoot(currentDir)
        If Not String.Equals(currentDir, pathRoot, StringComparison.OrdinalIgnoreCase) Then
            currentDir = currentDir.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        End If

        ' The staged exe must have the running file's name, so an install under a different exe
        ' name is updated under that name. The fallback name is used only when Location is empty.
        Dim exeName = Path.GetFileName(Assembly.GetExecutingAssembly().Location)
        If String.IsNullOrWhiteSpace(exeName) Then exeName = "DraviTec.exe"
        ' Updater không bắt buộc nữa. CMD file tạm chép file và tự restart.
        ' File cũ CALRILIOPdfUpdater.exe sẽ bị xóa sau khi update thành công.
        Dim processId = Process.GetCurrentProcess().Id
        ' The GUID makes each staging folder unique, so a retry never collides with a folder an
        ' earlier script may still use.
        Dim stagingDir = Path.Combine(updateDir, "staging_v9_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(stagingDir)

        Try
            ' Extracting before the app exits lets a corrupt archive be reported while the user
            ' can still see it. On failure the partial staging folder is removed before throwing.
            ZipFile.ExtractToDirectory(zipPath, stagingDir)
        Catch ex As Exception
            Try
                If Directory.Exists(stagingDir) Then Directory.Delete(stagingDir, True)
            Catch
            End Try
            Throw New InvalidDataException(BilingualUi.L("Không thể giải nén gói cập nhật trước khi cài đặt.", "安装前无法解压更新包。"), ex)
        End Try

        ' The exe must sit at the archive root, not in a subfolder.
        Dim stagedExe = Path.Combine(stagingDir, exeName)
        If Not File.Exists(stagedExe) Then
            Throw New InvalidDataException(BilingualUi.L("Gói cập nhật không chứa DraviTec.exe ở thư mục gốc.", "更新包根目录不包含 DraviTec.exe。"))
        End If

        ' The package is checked against its Win32 file version, while the running app compares
        ' against its assembly version. Both should carry the same number, or the next check will
        ' keep offering the same update.
        Dim packageVersionText = FileVersionInfo.GetVersionInfo(stagedExe).FileVersion
        Dim packageVersion As Version = Nothing
        If String.IsNullOrWhiteSpace(packageVersionText) OrElse Not Version.TryParse(packageVersionText, packageVersion) Then
            Throw New InvalidDataException(BilingualUi.L("Không đọc được phiên bản DraviTec.exe trong gói cập nhật.", "无法读取更新包中 DraviTec.exe 的版本。"))
        End If

        If packageVersion.CompareTo(availableVersion) <> 0 Then
            Throw New InvalidDataException(BilingualUi.L("Phiên bản EXE trong ZIP không đúng. Yêu cầu: ", "ZIP 中 EXE 的版本不正确。要求：") & availableVersion.ToString() & BilingualUi.L(", thực tế: ", "，实际：") & packageVersion.ToString())
        End If

        ' The script, ready marker and log keep fixed names across runs, so leftovers are deleted
        ' first. A stale ready file would otherwise end the wait loop below at once, before the
        ' new script has run.
        Dim updateScriptPath = Path.Combine(updateDir, "DraviTec_Update_V9.cmd")
        Dim readyFile = Path.Combine(updateDir, "DraviTec_Update_V9.ready")
        Dim logFile = Path.Combine(updateDir, "DraviTec_UpdateEngineV9.log")
        ' The backup folder gets a fresh GUID name, so the script's remove-and-recreate step
        ' normally starts from nothing.
        Dim backupDir = Path.Combine(updateDir, "backup_v9_" & Guid.NewGuid().ToString("N"))
        Try
            If File.Exists(updateScriptPath) Then File.Delete(updateScriptPath)
        Catch
        End Try
        Try
            If File.Exists(readyFile) Then File.Delete(readyFile)
        Catch
        End Try
        Try
            If File.Exists(logFile) Then File.Delete(logFile)
        Catch
        End Try

        ' The script is written as UTF-8 without a BOM. cmd would read a BOM as part of the first
        ' command, and the script switches the console to code page 65001 so non-ASCII paths read
        ' correctly.
        File.WriteAllText(updateScriptPath,
                BuildCmdUpdaterScript(stagingDir, backupDir, currentDir, exeName, processId, availableVersion.ToString(), readyFile, logFile),
                                New UTF8Encoding(False))

        ' Writability is tested with a real probe file. A False result makes the launch below
        ' request elevation.
        Dim canDirectCopy = CanWriteDirectory(currentDir)
        ' Falls back to cmd.exe in the system folder when ComSpec is unset.
        Dim cmdPath = Environment.GetEnvironmentVariable("ComSpec")
        If String.IsNullOrWhiteSpace(cmdPath) Then
            cmdPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "cmd.exe")
        End If

        ' UseShellExecute True is needed for the runas verb. /d skips registry AutoRun commands,
        ' /c ends cmd when the script finishes, and Quote wraps the script path in quotes.
        Dim startInfo As New ProcessStartInfo() With {
            .FileName = cmdPath,
            .Arguments = "/d /c call " & Quote(updateScriptPath),
            .UseShellExecute = True,
            .WorkingDirectory = updateDir,
            .WindowStyle = ProcessWindowStyle.Hidden
        }
        ' runas raises a UAC prompt, so the script can write into a protected install folder.
        If Not canDirectCopy Then
            startInfo.Verb = "runas"
        End If

        Dim updaterProcess As Process = Nothing
        Try
            updaterProcess = Process.Start(startInfo)
        Catch ex As ComponentModel.Win32Exception
            If Not canDirectCopy Then
                Throw New InvalidOperationException(BilingualUi.L("Cập nhật cần quyền Administrator nhưng yêu cầu UAC đã bị hủy hoặc không thể khởi chạy.", "更新需要管理员权限，但 UAC 请求被取消或无法启动。"), ex)
            End If
            Throw
        End Try

        ' With shell execute, Process.Start can return Nothing; that is treated as a launch
        ' failure.
        If updaterProcess Is Nothing Then
            Throw New InvalidOperationException(BilingualUi.L("Không thể khởi chạy bộ tự cập nhật V9.", "无法启动 V9 自动更新程序。"))
        End If

        ' Chỉ đóng CHƯƠNG TRÌNH sau khi CMD trong TEMP đã chạy và ghi file .ready.
        ' CMD sẽ chờ app đóng rồi cập nhật thư mục app.
        Dim readyDeadline = DateTime.UtcNow.AddSeconds(60)
        ' Polls every 200 ms for up to 60 seconds for the ready file. The script writes it only
        ' after its sanity checks, so a script that never starts, or fails those checks, leaves
        ' the app running with an error.
        Dim readyConfirmed = False
        While DateTime.UtcNow < readyDeadline
            If File.Exists(readyFile) Then
                readyConfirmed = True
                Exit While
            End If
            Await Task.Delay(200)
        End While

        If Not readyConfirmed Then
            ' The last log lines are added to the message, so an ERROR line from the script's
            ' early checks reaches the user.
            Dim tail = ReadUpdateLogTail(logFile)
            Dim readyMessage = BilingualUi.L("Updater V9 không xác nhận sẵn sàng nên CALRILIO PDF Studio sẽ KHÔNG tự đóng.", "V9 更新程序未确认就绪，因此 CALRILIO PDF Studio 不会自动关闭。")
            If Not String.IsNullOrWhiteSpace(tail) Then
                readyMessage &= Environment.NewLine & Environment.NewLine & tail
            End If
            Throw New InvalidOperationException(readyMessage)
        End If

        Try
            ' May also exit the owning UI thread; environment exit below is the hard guarantee.
            Application.ExitThread()
        Catch
        End Try

        ' The process must be gone for the script's wait loop to pass. If it is still alive after
        ' about three seconds, the script kills it.
        Environment.Exit(0)
    End Function

    ''' <summary>
    ''' Strips a leading U+FEFF character, which would break JSON parsing. Input that is not a JSON
    ''' object makes Deserialize throw, and the caller reports that; a literal null yields Nothing.
    ''' Missing fields become empty strings and Mandatory becomes False.
    ''' </summary>
    Private Shared Function ParseManifest(json As String) As UpdateManifest
        If String.IsNullOrWhiteSpace(json) Then Return Nothing
        json = json.TrimStart(ChrW(&HFEFF))

        Dim serializer As New JavaScriptSerializer()
        Dim values = serializer.Deserialize(Of Dictionary(Of String, Object))(json)
        If values Is Nothing Then Return Nothing

        Return New UpdateManifest() With {
            .Version = ReadString(values, "version"),
            .Url = ReadString(values, "url"),
            .Sha256 = ReadString(values, "sha256"),
            .Notes = ReadString(values, "notes"),
            .Mandatory = ReadBoolean(values, "mandatory")
        }
    End Function

    ''' <summary>
    ''' An absolute URL is returned in normalized form. A relative one resolves against the feed:
    ''' with a feed at .../app/update.json, files/pkg.zip becomes .../app/files/pkg.zip and /pkg.zip
    ''' resolves from the host root.
    ''' </summary>
    Private Shared Function ResolvePackageUrl(feedUrl As String, packageUrl As String) As String
        Dim absoluteUri As Uri = Nothing
        If Uri.TryCreate(packageUrl.Trim(), UriKind.Absolute, absoluteUri) Then
            Return absoluteUri.AbsoluteUri
        End If

        Dim baseUri As New Uri(feedUrl)
        Dim resolvedUri As New Uri(baseUri, packageUrl.Trim())
        Return resolvedUri.AbsoluteUri
    End Function

    ''' <summary>
    ''' Key lookup is a linear, case-insensitive scan, so "URL" and "url" both match. Non-string
    ''' values are converted with the invariant culture, so a number 2.1 becomes "2.1". A missing
    ''' key or a null value gives an empty string.
    ''' </summary>
    Private Shared Function ReadString(values As Dictionary(Of String, Object), key As String) As String
        For Each item In values
            If String.Equals(item.Key, key, StringComparison.OrdinalIgnoreCase) Then
                If item.Value Is Nothing Then Return String.Empty
                Return Convert.ToString(item.Value, CultureInfo.InvariantCulture)
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Accepts a JSON boolean, or the string "true" or "false" in any case. Other values such as 1
    ''' or "yes" do not parse and fall through to False.
    ''' </summary>
    Private Shared Function ReadBoolean(values As Dictionary(Of String, Object), key As String) As Boolean
        For Each item In values
            If String.Equals(item.Key, key, StringComparison.OrdinalIgnoreCase) Then
                If TypeOf item.Value Is Boolean Then Return DirectCast(item.Value, Boolean)
                Dim parsed As Boolean
                If Boolean.TryParse(Convert.ToString(item.Value, CultureInfo.InvariantCulture), parsed) Then Return parsed
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Writability is decided by creating and deleting a uniquely named probe file. An empty path,
    ''' a missing folder or any exception gives False.
    ''' </summary>
    Private Shared Function CanWriteDirectory(directoryPath As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(directoryPath) OrElse Not Directory.Exists(directoryPath) Then Return False
            Dim probePath = Path.Combine(directoryPath, ".calrilio_update_probe_" & Guid.NewGuid().ToString("N"))
            File.WriteAllText(probePath, "test", New UTF8Encoding(False))
            File.Delete(probePath)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the batch script. It checks that the staging exe and the target folder exist (exit
    ''' codes 20 and 21) before writing READY. It waits for the old PID, killing it if needed, then
    ''' backs up the target and copies staging over it. It verifies the exe byte for byte, writes a
    ''' success marker, restarts the app and cleans up. Failures after the backup roll back, and
    ''' every failure path restarts whatever exe is in place and exits with 1.
    ''' </summary>
    Private Shared Function BuildCmdUpdaterScript(stagingDir As String, backupDir As String, targetDir As String, exeName As String,
                    processId As Integer, expectedVersion As String, readyFile As String, logFile As String) As String
        Dim lines As New List(Of String)
        lines.Add("@echo off")
        lines.Add("setlocal EnableExtensions")
        ' Code page 65001 makes cmd read the UTF-8 script, so non-ASCII paths survive.
        lines.Add("chcp 65001 >nul")

        ' The set "NAME=value" form keeps spaces and characters such as & literal inside the
        ' value. Percent signs are doubled so they are not expanded.
        lines.Add("set " & Chr(34) & "STAGING=" & EscapeBatchSetValue(stagingDir) & Chr(34))
        lines.Add("set " & Chr(34) & "BACKUP=" & EscapeBatchSetValue(backupDir) & Chr(34))
        lines.Add("set " & Chr(34) & "TARGET=" & EscapeBatchSetValue(targetDir) & Chr(34))
        lines.Add("set " & Chr(34) & "EXENAME=" & EscapeBatchSetValue(exeName) & Chr(34))
        ' APP joins TARGET and EXENAME with a backslash, which is why the caller trimmed the
        ' trailing separator from TARGET.
        lines.Add("set " & Chr(34) & "APP=%TARGET%\%EXENAME%" & Chr(34))
        lines.Add("set " & Chr(34) & "PID=" & processId.ToString(CultureInfo.InvariantCulture) & Chr(34))
        lines.Add("set " & Chr(34) & "VERSION=" & EscapeBatchSetValue(expectedVersion) & Chr(34))
        lines.Add("set " & Chr(34) & "READY=" & EscapeBatchSetValue(readyFile) & Chr(34))
        lines.Add("set " & Chr(34) & "LOG=" & EscapeBatchSetValue(logFile) & Chr(34))

        lines.Add("echo [%date% %time%] START EngineV9 target=%TARGET% staging=%STAGING%>>" & Chr(34) & "%LOG%" & Chr(34))
        ' Both checks run before READY is written. If either fails, the app is never told to exit;
        ' its wait times out and it shows this log.
        lines.Add("if not exist " & Chr(34) & "%STAGING%\%EXENAME%" & Chr(34) & " (")
        lines.Add("  echo [%date% %time%] ERROR staging EXE missing>>" & Chr(34) & "%LOG%" & Chr(34))
        lines.Add("  exit /b 20")
        lines.Add(")")
        lines.Add("if not exist " & Chr(34) & "%TARGET%" & Chr(34) & " (")
        lines.Add("  echo [%date% %time%] ERROR target missing>>" & Chr(34) & "%LOG%" & Chr(34))
        lines.Add("  exit /b 21")
        lines.Add(")")

        ' Quan trọng: chỉ ghi READY sau khi CMD đã nằm trong TEMP. Từ điểm này app được phép exit.
        lines.Add(">" & Chr(34) & "%READY%" & Chr(34) & " echo READY")
        lines.Add("echo [%date% %time%] READY>>" & Chr(34) & "%LOG%" & Chr(34))

        ' tasklist filtered by PID lists a row containing the PID between spaces. When the process
        ' is gone it prints a message without the number, so findstr fails and control jumps to
        ' OLD_EXITED. Three one-second checks give the app about three seconds to close.
        lines.Add("set /a WAITCOUNT=0")
        lines.Add(":WAIT_OLD")
        lines.Add("tasklist /FI " & Chr(34) & "PID eq %PID%" & Chr(34) & " /NH 2>nul | findstr /R /C:" & Chr(34) & "[ ]%PID%[ ]" & Chr(34) & " >nul")
        lines.Add("if errorlevel 1 goto OLD_EXITED")
        lines.Add("timeout /t 1 /nobreak >nul")
        lines.Add("set /a WAITCOUNT+=1")
        lines.Add("if %WAITCOUNT% LSS 3 goto WAIT_OLD")
        ' After the grace period the old process is force-killed, losing unsaved work, which is
        ' why both prompts ask the user to save first. If five more checks still find it, the swap
        ' is abandoned.
        lines.Add("echo [%date% %time%] Old process still alive; forcing PID %PID% to exit>>" & Chr(34) & "%LOG%" & Chr(34))
        lines.Add("taskkill /PID %PID% /F >>" & Chr(34) & "%LOG%" & Chr(34) & " 2>&1")
        lines.Add("set /a KILLWAIT=0")
        lines.Add(":WAIT_AFTER_KILL")
        lines.Add("tasklist /FI " & Chr(34) & "PID eq %PID%" & Chr(34) & " /NH 2>nul | findstr /R /C:" & Chr(34) & "[ ]%PID%[ ]" & Chr(34) & " >nul")
        lines.Add("if errorlevel 1 goto OLD_EXITED")
        lines.Add("timeout /t 1 /nobreak >nul")
        lines.Add("set /a KILLWAIT+=1")
        lines.Add("if %KILLWAIT% LSS 5 goto WAIT_AFTER_KILL")
        lines.Add("echo [%date% %time%] ERROR unable to stop old process PID %PID%>>" & Chr(34) & "%LOG%" & Chr(34))
        lines.Add("goto RESTART_EXISTING")

        lines.Add(":OLD_EXITED")
        lines.Add("echo [%date% %time%] Old process exited>>" & Chr(34) & "%LOG%" & Chr(34))
        ' The backup folder is cleared and recreated, so it holds only the current install.
        lines.Add("if exist " & Chr(34) & "%BACKUP%" & Chr(34) & " rmdir /s /q " & Chr(34) & "%BACKUP%" & Chr(34) & " >nul 2>&1")
        lines.Add("mkdir " & Chr(34) & "%BACKUP%" & Chr(34) & " >nul 2>&1")
        ' robocopy exit codes below 8 mean the copy succeeded with various outcomes, and 8 or
        ' above means failures. A failed backup skips the update and leaves the target untouched.
        lines.Add("robocopy " & Chr(34) & "%TARGET%" & Chr(34) & " " & Chr(34) & "%BACKUP%" & Chr(34) & " /E /COPY:DAT /DCOPY:DAT /R:2 /W:1 /NFL /NDL /NJH /NJS /NP >>" & Chr(34) & "%LOG%" & Chr(34) & " 2>&1")
        ' RC is captured on the very next line, because any later command would overwrite
        ' ERRORLEVEL.
        lines.Add("set " & Chr(34) & "RC=%ERRORLEVEL%" & Chr(34))
        lines.Add("if %RC% GEQ 8 (")
        lines.Add("  echo [%date% %time%] ERROR backup robocopy rc=%RC%>>" & Chr(34) & "%LOG%" & Chr(34))
        lines.Add("  goto RESTART_EXISTING")
        lines.Add(")")
        lines.Add("echo [%date% %time%] Backup complete>>" & Chr(34) & "%LOG%" & Chr(34))

        ' /E copies subfolders but does not purge, so files that exist only in the old install
        ' remain after the update.
        lines.Add("robocopy " & Chr(34) & "%STAGING%" & Chr(34) & " " & Chr(34) & "%TARGET%" & Chr(34) & " /E /COPY:DAT /DCOPY:DAT /R:5 /W:1 /NFL /NDL /NJH /NJS /NP >>" & Chr(34) & "%LOG%" & Chr(34) & " 2>&1")
        lines.Add("set " & Chr(34) & "RC=%ERRORLEVEL%" & Chr(34))
        lines.Add("if %RC% GEQ 8 (")
        lines.Add("  echo [%date% %time%] ERROR update robocopy rc=%RC%>>" & Chr(34) & "%LOG%" & Chr(34))
        lines.Add("  goto ROLLBACK")
        lines.Add(")")
        lines.Add("if not exist " & Chr(34) & "%APP%" & Chr(34) & " (")
        lines.Add("  echo [%date% %time%] ERROR updated EXE missing>>" & Chr(34) & "%LOG%" & Chr(34))
        lines.Add("  goto ROLLBACK")
        lines.Add(")")
        ' fc /b compares the installed exe with the staged one byte by byte. An errorlevel of 1 or
        ' more means a difference or a failure, and triggers rollback.
        lines.Add("fc /b " & Chr(34) & "%STAGING%\%EXENAME%" & Chr(34) & " " & Chr(34) & "%APP%" & Chr(34) & " >nul 2>&1")
        lines.Add("if errorlevel 1 (")
        lines.Add("  echo [%date% %time%] ERROR updated EXE binary mismatch>>" & Chr(34) & "%LOG%" & Chr(34))
        lines.Add("  goto ROLLBACK")
        lines.Add(")")

        ' Xóa updater cũ trong thư mục bản mới nếu còn tồn tại.
        lines.Add("if exist " & Chr(34) & "%TARGET%\CALRILIOPdfUpdater.exe" & Chr(34) & " del /f /q " & Chr(34) & "%TARGET%\CALRILIOPdfUpdater.exe" & Chr(34) & " >nul 2>&1")
        lines.Add("echo [%date% %time%] SUCCESS copy verified version=%VERSION%>>" & Chr(34) & "%LOG%" & Chr(34))
        ' The first echo uses > and overwrites the marker file; the next two append with >>.
        lines.Add("echo Version=%VERSION%>" & Chr(34) & "%TARGET%\CALRILIO_UPDATE_LAST_SUCCESS.txt" & Chr(34))
        lines.Add("echo Engine=" & UpdateEngineName & ">>" & Chr(34) & "%TARGET%\CALRILIO_UPDATE_LAST_SUCCESS.txt" & Chr(34))
        lines.Add("echo UpdatedAt=%date% %time%>>" & Chr(34) & "%TARGET%\CALRILIO_UPDATE_LAST_SUCCESS.txt" & Chr(34))

        lines.Add("echo [%date% %time%] Starting updated app>>" & Chr(34) & "%LOG%" & Chr(34))
        ' The empty "" is the window title argument; without it start would treat the quoted exe
        ' path as the title. /D sets the new process's working folder.
        lines.Add("start " & Chr(34) & Chr(34) & " /D " & Chr(34) & "%TARGET%" & Chr(34) & " " & Chr(34) & "%APP%" & Chr(34))
        lines.Add("timeout /t 3 /nobreak >nul")
        ' After three seconds the script looks for any process with that image name, not only the
        ' new one. If none is listed, it retries through explorer.exe.
        lines.Add("tasklist /FI " & Chr(34) & "IMAGENAME eq %EXENAME%" & Chr(34) & " /NH 2>nul | find /I " & Chr(34) & "%EXENAME%" & Chr(34) & " >nul")
        lines.Add("if errorlevel 1 (")
        lines.Add("  echo [%date% %time%] First restart not detected; fallback explorer.exe>>" & Chr(34) & "%LOG%" & Chr(34))
        lines.Add("  explorer.exe " & Chr(34) & "%APP%" & Chr(34) & " >>" & Chr(34) & "%LOG%" & Chr(34) & " 2>&1")
        lines.Add("  timeout /t 3 /nobreak >nul")
        lines.Add(")")
        lines.Add("tasklist /FI " & Chr(34) & "IMAGENAME eq %EXENAME%" & Chr(34) & " /NH 2>nul | find /I " & Chr(34) & "%EXENAME%" & Chr(34) & " >nul")
        lines.Add("if errorlevel 1 echo [%date% %time%] WARNING restart still not detected>>" & Chr(34) & "%LOG%" & Chr(34))
        ' Staging and backup are removed only on this success path. Failure paths end at exit /b 1
        ' and leave them, along with the zip and log, in the temp folder.
        lines.Add("rmdir /s /q " & Chr(34) & "%STAGING%" & Chr(34) & " >nul 2>&1")
        lines.Add("rmdir /s /q " & Chr(34) & "%BACKUP%" & Chr(34) & " >nul 2>&1")
        lines.Add("exit /b 0")

        ' Restores the backup over the target. There is again no purge, so files that exist only
        ' in the new package stay. The robocopy result is only logged, and control falls through
        ' to the restart block.
        lines.Add(":ROLLBACK")
        lines.Add("echo [%date% %time%] ROLLBACK begin>>" & Chr(34) & "%LOG%" & Chr(34))
        lines.Add("robocopy " & Chr(34) & "%BACKUP%" & Chr(34) & " " & Chr(34) & "%TARGET%" & Chr(34) & " /E /COPY:DAT /DCOPY:DAT /R:5 /W:1 /NFL /NDL /NJH /NJS /NP >>" & Chr(34) & "%LOG%" & Chr(34) & " 2>&1")
        lines.Add("echo [%date% %time%] ROLLBACK finished rc=%ERRORLEVEL%>>" & Chr(34) & "%LOG%" & Chr(34))

        ' Reached after a rollback, a failed backup, or a process that could not be stopped. It
        ' starts whatever exe is currently at APP.
        lines.Add(":RESTART_EXISTING")
        lines.Add("if exist " & Chr(34) & "%APP%" & Chr(34) & " (")
        lines.Add("  echo [%date% %time%] Restart existing app>>" & Chr(34) & "%LOG%" & Chr(34))
        lines.Add("  start " & Chr(34) & Chr(34) & " /D " & Chr(34) & "%TARGET%" & Chr(34) & " " & Chr(34) & "%APP%" & Chr(34))
        lines.Add("  timeout /t 3 /nobreak >nul")
        lines.Add("  tasklist /FI " & Chr(34) & "IMAGENAME eq %EXENAME%" & Chr(34) & " /NH 2>nul | find /I " & Chr(34) & "%EXENAME%" & Chr(34) & " >nul")
        lines.Add("  if errorlevel 1 explorer.exe " & Chr(34) & "%APP%" & Chr(34) & " >>" & Chr(34) & "%LOG%" & Chr(34) & " 2>&1")
        lines.Add(") else (")
        lines.Add("  echo [%date% %time%] FATAL app missing after rollback>>" & Chr(34) & "%LOG%" & Chr(34))
        lines.Add(")")
        lines.Add("exit /b 1")
        ' Environment.NewLine is CRLF on Windows, the line ending cmd expects.
        Return String.Join(Environment.NewLine, lines.ToArray())
    End Function

    ''' <summary>
    ''' Only % needs escaping inside a quoted set in a batch file: a folder named 50%off is written
    ''' as 50%%off and read back as 50%off.
    ''' </summary>
    Private Shared Function EscapeBatchSetValue(value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("%", "%%")
    End Function

    Private Shared Function ReadUpdateLogTail(logFile As String) As String
        Try
            If String.IsNullOrWhiteSpace(logFile) OrElse Not File.Exists(logFile) Then Return String.Empty
            Dim lines = File.ReadAllLines(logFile)
            If lines.Length = 0 Then Return String.Empty
            Dim start As Integer = Math.Max(0, lines.Length - 12)
            Dim tail As New List(Of String)()
            For i As Integer = start To lines.Length - 1
                tail.Add(lines(i))
            Next
            Return String.Join(Environment.NewLine, tail.ToArray())
        Catch
            Return String.Empty
        End Try
    End Function

    Private Shared Function PowerShellLiteral(value As String) As String
        If value Is Nothing Then value = String.Empty
        Return "'" & value.Replace("'", "''") & "'"
    End Function

    Private Shared Function GetCurrentVersion() As Version
        Dim assemblyVersion = Assembly.GetExecutingAssembly().GetName().Version
        If assemblyVersion Is Nothing Then Return New Version(1, 0, 0, 0)
        Return assemblyVersion
    End Function

    ''' <summary>
    ''' Streams the file through SHA-256 and formats the digest as lowercase hex without dashes, the
    ''' same form NormalizeHash produces.
    ''' </summary>
    Private Shared Function ComputeSha256(filePath As String) As String
        Using stream = File.OpenRead(filePath)
            Using sha = SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", String.Empty).ToLowerInvariant()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' For example, "AB CD-EF" becomes "abcdef".
    ''' </summary>
    Private Shared Function NormalizeHash(value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("-", String.Empty).Replace(" ", String.Empty).Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Returns the trimmed appSettings value. A missing key and a configuration error both give an
    ''' empty string, so callers treat them the same way.
    ''' </summary>
    Private Shared Function GetSetting(key As String) As String
        Try
            Dim value = ConfigurationManager.AppSettings(key)
            If value Is Nothing Then Return String.Empty
            Return value.Trim()
        Catch
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Raw field values from the manifest. CheckForUpdatesAsync replaces Url with the resolved
    ''' absolute URL before the download.
    ''' </summary>
    Private NotInheritable Class UpdateManifest
        Public Property Version As String
        Public Property Url As String
        Public Property Sha256 As String
        Public Property Notes As String
        Public Property Mandatory As Boolean
    End Class

    ''' <summary>
    ''' Modal progress window without a control box, so the user cannot close it; only the download
    ''' handler closes it. DownloadError carries the handler's exception back to the code after
    ''' ShowDialog.
    ''' </summary>
    Private NotInheritable Class UpdateDownloadDialog
        Inherits Form

        Private ReadOnly _label As New Label()
        Private ReadOnly _progress As New ProgressBar()

        Public Property DownloadError As Exception

        Public Sub New(versionText As String)
            Text = BilingualUi.L("Cập nhật CALRILIO PDF Studio", "更新 CALRILIO PDF Studio")
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            ClientSize = New Size(480, 126)
            Font = New Font("Segoe UI", 9.0!)
            BackColor = Color.White
            ControlBox = False

            _label.AutoSize = False
            _label.Text = BilingualUi.L("Đang chuẩn bị tải CALRILIO PDF Studio ", "正在准备下载 CALRILIO PDF Studio ") & versionText & "..."
            _label.Location = New Point(22, 22)
            _label.Size = New Size(435, 36)

            _progress.Location = New Point(24, 74)
            _progress.Size = New Size(432, 22)
            _progress.Minimum = 0
            _progress.Maximum = 100

            Controls.Add(_label)
            Controls.Add(_progress)
        End Sub

        ''' <summary>
        ''' When called off the UI thread, BeginInvoke re-posts the call to that thread. The
        ''' percentage is clamped to 0 to 100, because ProgressBar.Value throws outside its range.
        ''' </summary>
        Public Sub SetProgress(percent As Integer, text As String)
            If InvokeRequired Then
                BeginInvoke(New Action(Of Integer, String)(AddressOf SetProgress), percent, text)
                Return
            End If
            _progress.Value = Math.Max(_progress.Minimum, Math.Min(_progress.Maximum, percent))
            _label.Text = text
        End Sub
    End Class

    ''' <summary>
    ''' Backslashes are counted and written only when a non-backslash follows. A quote preceded by n
    ''' backslashes gets 2n+1, so a"b becomes "a\"b". Trailing backslashes are doubled so they do
    ''' not escape the closing quote: ab\ becomes "ab\\".
    ''' </summary>
    Private Shared Function Quote(value As String) As String
        If value Is Nothing Then value = String.Empty
        Const BackSlash As Char = ChrW(92)
        Const QuoteChar As Char = ChrW(34)
        ' Quote đúng chuẩn CommandLineToArgvW: đủ số dấu chéo trước dấu nháy.
        Dim builder As New System.Text.StringBuilder()
        builder.Append(QuoteChar)
        Dim backslashes As Integer = 0
        For Each ch As Char In value
            If ch = BackSlash Then
                backslashes += 1
            ElseIf ch = QuoteChar Then
                builder.Append(New String(BackSlash, backslashes * 2 + 1))
                builder.Append(QuoteChar)
                backslashes = 0
            Else
                If backslashes > 0 Then
                    builder.Append(New String(BackSlash, backslashes))
                    backslashes = 0
                End If
                builder.Append(ch)
            End If
        Next
        If backslashes > 0 Then
            builder.Append(New String(BackSlash, backslashes * 2))
        End If
        builder.Append(QuoteChar)
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Uses binary units with one decimal; for example, 1,572,864 bytes gives "1.5 MB". The decimal
    ''' forms follow the current culture, while plain byte counts use the invariant culture. A
    ''' negative value, such as an unknown total, gives "?".
    ''' </summary>
    Private Shared Function FormatBytes(value As Long) As String
        If value < 0 Then Return "?"
        If value >= 1024L * 1024L * 1024L Then
            Return (value / (1024.0 * 1024.0 * 1024.0)).ToString("0.0") & " GB"
        End If
        If value >= 1024L * 1024L Then
            Return (value / (1024.0 * 1024.0)).ToString("0.0") & " MB"
        End If
        If value >= 1024L Then
            Return (value / 1024.0).ToString("0.0") & " KB"
        End If
        Return value.ToString(CultureInfo.InvariantCulture) & " B"
    End Function

End Class
End Namespace
