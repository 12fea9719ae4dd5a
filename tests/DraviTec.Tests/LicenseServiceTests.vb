Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports DraviTec.Services

''' <summary>
''' Each test gets its own %APPDATA% (XDG_CONFIG_HOME under Mono), so the licence state starts
''' empty. No test creates a licensed state: everything runs in the trial or against refusals.
''' </summary>
Public Class LicenseServiceTests
    ''' <summary>
    ''' Points to license_state.txt in the ApplicationData folder isolated for this test instance.
    ''' </summary>
    Private ReadOnly _stateFile As String

    ''' <summary>
    ''' Runs before every test. XDG_CONFIG_HOME is pointed at a fresh .config folder, and
    ''' ApplicationData is then read back to confirm it follows that folder.
    ''' </summary>
    Public Sub New()
        TestSupport.Init()
        Dim config = Path.Combine(TestSupport.NewTempFolder(), ".config")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config)
        Dim appData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        ' Guard: the state must never land in the real user profile.
        If Not String.Equals(appData, config, StringComparison.Ordinal) Then
            ' Throwing here stops the test before LicenseService can read or write any state.
            Throw New InvalidOperationException("ApplicationData is not isolated: " & appData)
        End If
        _stateFile = Path.Combine(appData, "DraviTec", "license_state.txt")
    End Sub

    <Fact>
    Public Sub FirstStartupStartsThirtyDayTrialOnce()
        ' The first call finds no state and starts a 30-day trial flagged IsFirstRun. The second
        ' call reads the state just written, so it is still a trial but no longer a first run.
        Dim first = LicenseService.GetCurrentStatus(True)
        Dim second = LicenseService.GetCurrentStatus(True)
        Assert.True(first.IsFirstRun AndAlso first.IsTrial AndAlso Not first.IsBlocked)
        Assert.Equal(30, first.DaysRemaining)
        Assert.False(second.IsFirstRun)
        Assert.True(second.IsTrial)
    End Sub

    <Fact>
    Public Sub TrialOlderThanThirtyDaysIsExpired()
        ' The trial started 31 days ago and the app was last seen yesterday. That is beyond the
        ' 30-day window, so the trial is expired and blocked, neither trial nor licensed.
        WriteState(DateTime.UtcNow.AddDays(-31), DateTime.UtcNow.AddDays(-1))
        Dim status = LicenseService.GetCurrentStatus(True)
        Assert.True(status.IsExpired AndAlso status.IsBlocked)
        Assert.False(status.IsTrial OrElse status.IsLicensed)
    End Sub

    <Fact>
    Public Sub LastSeenLaterThanClockIsRollback()
        ' The trial started 2 days ago, but the app was last seen 1 day in the future. A clock
        ' earlier than the stored last-seen time counts as a rollback and blocks use.
        WriteState(DateTime.UtcNow.AddDays(-2), DateTime.UtcNow.AddDays(1))
        Dim status = LicenseService.GetCurrentStatus(True)
        Assert.True(status.IsClockRollback AndAlso status.IsBlocked)
    End Sub

    <Fact>
    Public Sub BlankKeyIsRefused()
        Dim message As String = Nothing
        ' A key of only spaces is refused, and an explanation is still returned in message.
        Assert.False(LicenseService.ActivateLicense("   ", message))
        Assert.False(String.IsNullOrWhiteSpace(message))
    End Sub

    <Fact>
    Public Sub UnconfiguredServerRefusesActivation()
        Dim message As String = Nothing
        Assert.False(LicenseService.ActivateLicense("ABCD-1234", message))
        ' This AppDomain's config has no LicenseApiBaseUrl, so activation stops with the
        ' not-configured text. L returns the text for the current language, so the expected string
        ' matches whichever language is active.
        Assert.Equal(BilingualUi.L("Máy chủ bản quyền chưa được cấu hình.", "尚未配置许可证服务器。"), message)
    End Sub

    <Fact>
    Public Sub StandInServerRefusesActivation()
        ' FreePort picks a port and StartStandIn returns only once that port accepts connections.
        Dim port = FreePort()
        Using server = StartStandIn(port)
            Try
                ' ConfigurationManager reads the AppDomain's config file once, so the activation
                ' runs in a second AppDomain whose config points at the stand-in.
                Dim configPath = Path.Combine(TestSupport.NewTempFolder(), "licence.config")
                File.WriteAllText(configPath,
                    "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>" &
                    "<add key=""LicenseApiBaseUrl"" value=""http://127.0.0.1:" & port.ToString(CultureInfo.InvariantCulture) & """ />" &
                    "</appSettings></configuration>")
                Dim setup As New AppDomainSetup() With {
                    .ApplicationBase = AppDomain.CurrentDomain.BaseDirectory,
                    .ConfigurationFile = configPath
                }
                Dim domain = AppDomain.CreateDomain("LicenceStandIn", Nothing, setup)
                Try
                    ' Runs ActivateInCurrentDomain inside the new domain. Results come back only
                    ' through SetData and GetData, as Boolean and String values.
                    domain.DoCallBack(AddressOf ActivateInCurrentDomain)
                    Assert.False(CBool(domain.GetData("ok")))
                    Assert.Contains("refused", CStr(domain.GetData("message")))
                    Assert.False(CBool(domain.GetData("licensed")))
                Finally
                    ' Unloading in Finally releases the domain even when an assertion above fails.
                    AppDomain.Unload(domain)
                End Try
            Finally
                ' The server is killed and waited for even after a failure, so the process and its
                ' port are not left behind.
                If Not server.HasExited Then server.Kill()
                server.WaitForExit(5000)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Shared, so DoCallBack has no test instance to carry into the other domain. It reads
    ''' LicenseApiBaseUrl from that domain's config.
    ''' </summary>
    Private Shared Sub ActivateInCurrentDomain()
        Dim message As String = Nothing
        Dim ok = LicenseService.ActivateLicense("ANY-KEY-0000", message)
        AppDomain.CurrentDomain.SetData("ok", ok)
        AppDomain.CurrentDomain.SetData("message", message)
        AppDomain.CurrentDomain.SetData("licensed", LicenseService.GetCurrentStatus(False).IsLicensed)
    End Sub

    ''' <summary>Writes the state file the way LicenseService does: key=value, round-trip UTC times.</summary>
    Private Sub WriteState(trialStartUtc As DateTime, lastSeenUtc As DateTime)
        ' The isolated folder starts empty, so the DraviTec directory must exist before the file
        ' is written.
        Directory.CreateDirectory(Path.GetDirectoryName(_stateFile))
        ' The "o" format writes round-trip ISO 8601 text with the UTC kind, in invariant culture.
        File.WriteAllLines(_stateFile, {
            "TrialStartUtc=" & trialStartUtc.ToString("o", CultureInfo.InvariantCulture),
            "LastSeenUtc=" & lastSeenUtc.ToString("o", CultureInfo.InvariantCulture)
        })
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the OS choose a free loopback port. Stopping the listener frees the
    ''' port again for the server to bind.
    ''' </summary>
    Friend Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>Starts the built stand-in (copied beside the tests) and waits until it accepts connections.</summary>
    Friend Shared Function StartStandIn(port As Integer) As Process
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicenseServer.exe")
        ' Type.GetType("Mono.Runtime") is non-null only on Mono. There the exe runs through "mono"
        ' with its quoted path before the port. Otherwise it starts directly with the port as its
        ' only argument.
        Dim onMono = Type.GetType("Mono.Runtime") IsNot Nothing
        Dim info As New ProcessStartInfo(If(onMono, "mono", exe), If(onMono, """" & exe & """ ", String.Empty) & port.ToString(CultureInfo.InvariantCulture)) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True
        }
        Dim server = Process.Start(info)
        ' Tries to connect every 100 ms for up to 20 s and stops early if the process exits. The
        ' first successful connection returns the running server.
        Dim deadline = DateTime.UtcNow.AddSeconds(20)
        While DateTime.UtcNow < deadline AndAlso Not server.HasExited
            Try
                Using client As New TcpClient()
                    client.Connect(IPAddress.Loopback, port)
                    Return server
                End Using
            Catch ex As SocketException
                ' A SocketException means nothing listens on the port yet, so it waits and tries
                ' again.
                Threading.Thread.Sleep(100)
            End Try
        End While
        ' On timeout or early exit, any leftover process is killed before the failure is reported.
        If Not server.HasExited Then server.Kill()
        Throw New InvalidOperationException("The stand-in licence server did not start on port " & port.ToString())
    End Function
End Class
