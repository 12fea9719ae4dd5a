Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Services
    ''' <summary>
    ''' Trial and licence state for this machine. The state is one plain key=value file,
    ''' license_state.txt, in the DraviTec folder under the roaming application data folder. Only
    ''' the startup call records the time and asks the licence server; every other call reads the
    ''' file and the clock.
    ''' </summary>
    Public NotInheritable Class LicenseService
        Private Const TrialDays As Integer = 30
        ''' <summary>A clock this far behind the last recorded time counts as rolled back.</summary>
        Private Shared ReadOnly ClockTolerance As TimeSpan = TimeSpan.FromMinutes(10)
        Private Shared ReadOnly SyncRoot As New Object()

        Private Const KeyTrialStart As String = "TrialStartUtc"
        Private Const KeyLastSeen As String = "LastSeenUtc"
        Private Const KeyLicenseKey As String = "LicenseKey"
        Private Const KeyCustomerName As String = "CustomerName"
        Private Const KeyLicenseId As String = "LicenseId"
        Private Const KeyExpiryDate As String = "ExpiryDate"
        Private Const KeyServerBlocked As String = "ServerBlocked"
        Private Const KeyServerMessage As String = "ServerMessage"

        Private Shared _machineCode As String

        Private Sub New()
        End Sub

        Private Shared ReadOnly Property StoragePath As String
            Get
                Dim root As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                Return Path.Combine(root, "DraviTec", "license_state.txt")
            End Get
        End Property

        ''' <summary>
        ''' Reads the state, creating the trial record when there is none. With isStartup the call
        ''' also records the current time (never moving it back) and, for a stored licence with a
        ''' configured server, verifies the licence online; otherwise no network is used.
        ''' </summary>
        Public Shared Function GetCurrentStatus(isStartup As Boolean) As LicenseStatus
            SyncLock SyncRoot
                Dim nowUtc = DateTime.UtcNow
                Dim state = LoadState()
                Dim isFirstRun = False
                If state Is Nothing OrElse Not ReadDate(state, KeyTrialStart).HasValue Then
                    state = If(state, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
                    state(KeyTrialStart) = FormatDate(nowUtc)
                    state(KeyLastSeen) = FormatDate(nowUtc)
                    isFirstRun = True
                    TrySaveState(state)
                End If

                ' The trial start also counts as a time seen, in case the last-seen entry is lost.
                Dim lastSeen = ReadDate(state, KeyLastSeen)
                Dim trialStart = ReadDate(state, KeyTrialStart)
                If Not lastSeen.HasValue OrElse trialStart.Value > lastSeen.Value Then lastSeen = trialStart
                Dim rolledBack = nowUtc < lastSeen.Value - ClockTolerance

                If isStartup Then
                    Dim changed = False
                    If nowUtc > lastSeen.Value Then
                        state(KeyLastSeen) = FormatDate(nowUtc)
                        changed = True
                    End If
                    If Not rolledBack AndAlso HasLicenseKey(state) AndAlso LicenseServerService.IsConfigured() Then
                        changed = VerifyStoredLicense(state) OrElse changed
                    End If
                    If changed Then TrySaveState(state)
                End If

                Return BuildStatus(state, nowUtc, rolledBack, isFirstRun)
            End SyncLock
        End Function

        ''' <summary>
        ''' Activates the key on the licence server for this machine. On success the key and the
        ''' server's details are stored and any server block is cleared; on failure errorMessage
        ''' holds the reason and nothing is stored.
        ''' </summary>
        Public Shared Function ActivateLicense(licenseKey As String, ByRef errorMessage As String) As Boolean
            If String.IsNullOrWhiteSpace(licenseKey) Then
                errorMessage = BilingualUi.L("Vui lòng nhập License Key.", "请输入 License Key。")
                Return False
            End If

            Dim key = licenseKey.Trim()
            Dim result = LicenseServerService.Activate(MachineCode, key)
            If result Is Nothing OrElse Not result.Ok Then
                errorMessage = If(result Is Nothing OrElse String.IsNullOrWhiteSpace(result.Message),
                                  BilingualUi.L("License Key không hợp lệ.", "License Key 无效。"),
                                  result.Message)
                Return False
            End If

            Dim expiry = ParseExpiry(result.ExpiryDate)
            If expiry.HasValue AndAlso IsPast(expiry.Value, DateTime.Now) Then
                errorMessage = BilingualUi.L("License Key đã hết hạn.", "License Key 已过期。")
                Return False
            End If

            SyncLock SyncRoot
                Dim state = LoadState()
                If state Is Nothing Then state = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                If Not ReadDate(state, KeyTrialStart).HasValue Then state(KeyTrialStart) = FormatDate(DateTime.UtcNow)
                state(KeyLicenseKey) = key
                state(KeyCustomerName) = If(result.CustomerName, String.Empty)
                state(KeyLicenseId) = If(result.LicenseId, String.Empty)
                state(KeyExpiryDate) = If(result.ExpiryDate, String.Empty)
                state.Remove(KeyServerBlocked)
                state.Remove(KeyServerMessage)
                If Not TrySaveState(state) Then
                    errorMessage = BilingualUi.L("Không lưu được trạng thái bản quyền.", "无法保存许可证状态。")
                    Return False
                End If
            End SyncLock

            errorMessage = String.Empty
            Return True
        End Function

        ''' <summary>One short line describing the current state, for labels and captions.</summary>
        Public Shared Function GetLicenseSummary() As String
            Dim status = GetCurrentStatus(False)
            If status.IsServerBlocked Then
                Return BilingualUi.L("Bị máy chủ bản quyền khóa", "已被许可证服务器锁定")
            End If
            If status.IsClockRollback Then
                Return BilingualUi.L("Đồng hồ hệ thống bị chỉnh lùi", "系统时钟被回调")
            End If
            If status.IsLicensed Then
                Dim text = BilingualUi.L("Đã kích hoạt", "已激活")
                If Not String.IsNullOrWhiteSpace(status.CustomerName) Then text &= " - " & status.CustomerName
                If status.ExpiryDate.HasValue Then
                    text &= " - " & BilingualUi.L("hạn đến ", "有效期至 ") & status.ExpiryDate.Value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                Else
                    text &= " - " & BilingualUi.L("vĩnh viễn", "永久")
                End If
                Return text
            End If
            If status.IsTrial Then
                Return BilingualUi.L("Dùng thử - còn ", "试用 - 剩余 ") & status.DaysRemaining.ToString(CultureInfo.InvariantCulture) & BilingualUi.L(" ngày", " 天")
            End If
            If status.IsExpired AndAlso status.ExpiryDate.HasValue Then
                Return BilingualUi.L("Bản quyền đã hết hạn", "许可证已过期")
            End If
            Return BilingualUi.L("Hết hạn dùng thử", "试用已结束")
        End Function

        ''' <summary>
        ''' 16 hex digits in four groups, from a hash of the machine name, the user name and the
        ''' OS platform, so it stays the same from one start to the next.
        ''' </summary>
        Private Shared ReadOnly Property MachineCode As String
            Get
                If _machineCode Is Nothing Then
                    Dim source = String.Join("|", "DraviTec", Environment.MachineName, Environment.UserName,
                                             Environment.OSVersion.Platform.ToString()).ToUpperInvariant()
                    Dim hash As Byte()
                    Using sha = SHA256.Create()
                        hash = sha.ComputeHash(Encoding.UTF8.GetBytes(source))
                    End Using
                    Dim hex = BitConverter.ToString(hash, 0, 8).Replace("-", String.Empty)
                    _machineCode = String.Join("-", hex.Substring(0, 4), hex.Substring(4, 4), hex.Substring(8, 4), hex.Substring(12, 4))
                End If
                Return _machineCode
            End Get
        End Property

        ''' <summary>
        ''' Asks the server about the stored key. Returns True when the state changed. An
        ''' unreachable server, or a reply that is not the server's JSON, leaves the state as it is.
        ''' </summary>
        Private Shared Function VerifyStoredLicense(state As Dictionary(Of String, String)) As Boolean
            Dim result = LicenseServerService.Verify(MachineCode, GetValue(state, KeyLicenseKey))
            If result Is Nothing OrElse Not result.IsReachable Then Return False
            If String.Equals(result.Code, "invalid_response", StringComparison.OrdinalIgnoreCase) Then Return False

            If result.Ok Then
                If Not String.IsNullOrWhiteSpace(result.CustomerName) Then state(KeyCustomerName) = result.CustomerName
                If Not String.IsNullOrWhiteSpace(result.LicenseId) Then state(KeyLicenseId) = result.LicenseId
                If Not String.IsNullOrWhiteSpace(result.ExpiryDate) Then state(KeyExpiryDate) = result.ExpiryDate
                state.Remove(KeyServerBlocked)
                state.Remove(KeyServerMessage)
            Else
                state(KeyServerBlocked) = "1"
                state(KeyServerMessage) = If(result.Message, String.Empty)
            End If
            Return True
        End Function

        Private Shared Function BuildStatus(state As Dictionary(Of String, String), nowUtc As DateTime, rolledBack As Boolean, isFirstRun As Boolean) As LicenseStatus
            Dim status As New LicenseStatus() With {
                .MachineCode = MachineCode,
                .IsFirstRun = isFirstRun,
                .IsClockRollback = rolledBack
            }

            If HasLicenseKey(state) Then
                status.CustomerName = GetValue(state, KeyCustomerName)
                status.LicenseId = GetValue(state, KeyLicenseId)
                status.ExpiryDate = ParseExpiry(GetValue(state, KeyExpiryDate))
                status.IsServerBlocked = GetValue(state, KeyServerBlocked) = "1"
                status.IsExpired = status.ExpiryDate.HasValue AndAlso IsPast(status.ExpiryDate.Value, nowUtc.ToLocalTime())
                status.IsLicensed = Not status.IsBlocked
            Else
                Dim trialEnd = ReadDate(state, KeyTrialStart).Value.AddDays(TrialDays)
                Dim left = trialEnd - nowUtc
                status.DaysRemaining = If(left > TimeSpan.Zero, CInt(Math.Ceiling(left.TotalDays)), 0)
                status.IsExpired = status.DaysRemaining = 0
                status.IsTrial = Not status.IsExpired
            End If

            If status.IsServerBlocked Then
                Dim serverMessage = GetValue(state, KeyServerMessage)
                status.Message = If(String.IsNullOrWhiteSpace(serverMessage),
                                    BilingualUi.L("Máy chủ bản quyền đã khóa License Key này.", "许可证服务器已锁定此 License Key。"),
                                    serverMessage)
            ElseIf status.IsClockRollback Then
                status.Message = BilingualUi.L("Ngày giờ hệ thống sớm hơn lần chạy trước. Hãy chỉnh lại đồng hồ cho đúng.", "系统日期时间早于上次运行时间。请校正系统时钟。")
            ElseIf status.IsExpired AndAlso status.ExpiryDate.HasValue Then
                status.Message = BilingualUi.L("License Key đã hết hạn. Vui lòng gia hạn hoặc nhập License Key mới.", "License Key 已过期。请续期或输入新的 License Key。")
            ElseIf status.IsExpired Then
                status.Message = BilingualUi.L("Đã hết 30 ngày dùng thử. Vui lòng nhập License Key để tiếp tục.", "30 天试用已结束。请输入 License Key 以继续使用。")
            ElseIf status.IsLicensed Then
                status.Message = BilingualUi.L("Bản quyền đã được kích hoạt.", "许可证已激活。")
            Else
                status.Message = BilingualUi.L("Đang dùng thử. Số ngày còn lại: ", "试用中。剩余天数： ") & status.DaysRemaining.ToString(CultureInfo.InvariantCulture)
            End If
            Return status
        End Function

        ''' <summary>
        ''' A date-only expiry (no time of day) stays valid through the whole of that day.
        ''' </summary>
        Private Shared Function IsPast(expiry As DateTime, nowLocal As DateTime) As Boolean
            If expiry.TimeOfDay = TimeSpan.Zero Then Return nowLocal.Date > expiry.Date
            Return nowLocal > expiry
        End Function

        Private Shared Function ParseExpiry(value As String) As Date?
            If String.IsNullOrWhiteSpace(value) Then Return Nothing
            Dim parsed As DateTime
            Dim formats = New String() {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ssK", "dd/MM/yyyy"}
            ' Values without an offset are local time; values with one are converted to local time.
            If DateTime.TryParseExact(value.Trim(), formats, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, parsed) Then
                Return parsed
            End If
            Return Nothing
        End Function

        Private Shared Function HasLicenseKey(state As Dictionary(Of String, String)) As Boolean
            Return Not String.IsNullOrWhiteSpace(GetValue(state, KeyLicenseKey))
        End Function

        Private Shared Function GetValue(state As Dictionary(Of String, String), key As String) As String
            Dim value As String = Nothing
            If state.TryGetValue(key, value) AndAlso value IsNot Nothing Then Return value
            Return String.Empty
        End Function

        Private Shared Function ReadDate(state As Dictionary(Of String, String), key As String) As DateTime?
            Dim parsed As DateTime
            If DateTime.TryParseExact(GetValue(state, key), "o", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsed) Then
                Return parsed.ToUniversalTime()
            End If
            Return Nothing
        End Function

        Private Shared Function FormatDate(value As DateTime) As String
            Return value.ToUniversalTime().ToString("o", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Returns Nothing when the file is missing or cannot be read.</summary>
        Private Shared Function LoadState() As Dictionary(Of String, String)
            Try
                If Not File.Exists(StoragePath) Then Return Nothing
                Dim state As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each line As String In File.ReadAllLines(StoragePath, Encoding.UTF8)
                    Dim separator = line.IndexOf("="c)
                    If separator <= 0 Then Continue For
                    state(line.Substring(0, separator).Trim()) = line.Substring(separator + 1).Trim()
                Next
                Return state
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Line breaks inside values (a server message, say) become spaces so every entry stays
        ''' on one line. Returns False on any write error.
        ''' </summary>
        Private Shared Function TrySaveState(state As Dictionary(Of String, String)) As Boolean
            Try
                Dim dir As String = Path.GetDirectoryName(StoragePath)
                If Not String.IsNullOrWhiteSpace(dir) Then Directory.CreateDirectory(dir)
                Dim lines = state.Select(Function(item) item.Key & "=" & If(item.Value, String.Empty).Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c))
                File.WriteAllLines(StoragePath, lines, New UTF8Encoding(False))
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class
End Namespace
