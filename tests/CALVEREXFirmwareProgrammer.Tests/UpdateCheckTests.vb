Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports CALVEREX.FirmwareProgrammer
Imports ELLARIO.Utility.ApplicationUtility
Imports ELLARIO.Utility.WinForms.ApplicationUtility

''' <summary>
''' The update check of the started program against the update server stand-in on this machine
''' (setting UpdateRootUrl), with the updater stand-in as the downloaded setup program.
''' </summary>
Public Class UpdateCheckTests

    <Fact>
    Public Sub CheckForUpdate_SaysTheLatestVersionIsInstalled()
        ' Runs UpToDate in a new AppDomain with this assembly as its entry assembly, so the
        ' program's Shared state from one test does not reach another; a nonzero exit code fails
        ' the test with the text left in the result file.
        Ui.InProgram(Of UpdateCheckTests)(NameOf(UpToDate))
    End Sub

    Private Shared Sub UpToDate()
        ' The served version equals the program's own ProductVersion, so the checker finds nothing
        ' newer; a delay of 0 makes the server answer at once.
        RunWithServer(Application.ProductVersion, 0,
            Sub(f, statuses)
                ' Armed before the click, so a message box raised by the manual check gets OK
                ' instead of blocking the test.
                AnswerMessageBox("OK")
                f.CheckForUpdateToolStripMenuItem.PerformClick()
                ' Closed looks for a Closing status; if none arrives within 10 s, WaitFor throws
                ' TimeoutException.
                WaitFor(Function() Closed(statuses), 10000)
                ' The failure text lists every relayed status as "Status: Text", joined by " | ",
                ' so a wrong outcome shows the whole sequence.
                Assert.True(statuses.Any(Function(s) s.Text.StartsWith("You already have the latest version")), String.Join(" | ", statuses.Select(Function(s) s.Status.ToString() & ": " & s.Text)))
            End Sub)
    End Sub

    <Fact>
    Public Sub CheckForUpdate_DownloadsAndRunsANewerVersion()
        Ui.InProgram(Of UpdateCheckTests)(NameOf(NewerVersion))
    End Sub

    Private Shared Sub NewerVersion()
        ' GetTempFileName creates the file and Delete removes it, which leaves a unique path that
        ' does not exist, so File.Exists(log) turns true only once something writes there.
        Dim log = Path.GetTempFileName()
        File.Delete(log)
        ' Set in this process's environment, so processes started from here inherit UPDATER_LOG.
        Environment.SetEnvironmentVariable("UPDATER_LOG", log)
        ' The expected update offer holds only while the program's own version is below 99.0.0.0.
        RunWithServer("99.0.0.0", 0,
            Sub(f, statuses)
                AnswerMessageBox("Yes")
                f.CheckForUpdateToolStripMenuItem.PerformClick()
                Dim update As Button = Nothing
                WaitFor(Function()
                            ' The update form is looked up again on each poll because it appears
                            ' only after the version file is fetched; its private _btnUpdate is
                            ' read by reflection, and the wait ends once that button is visible,
                            ' within 15 s.
                            Dim form = Application.OpenForms.OfType(Of AutoUpdateForm)().FirstOrDefault()
                            If form IsNot Nothing Then update = CType(Ui.GetField(form, "_btnUpdate"), Button)
                            Return update IsNot Nothing AndAlso update.Visible
                        End Function, 15000)
                ' update is set here, because WaitFor returns only after the lambda found the
                ' button visible.
                update.PerformClick()
                WaitFor(Function() File.Exists(log), 10000)
                ' The log shows that the downloaded Setup.exe was started, and it must carry these
                ' silent-install switches.
                Assert.Contains("updater ran: /sp /verysilent /norestart", File.ReadAllText(log))
            End Sub)
    End Sub

    <Fact>
    Public Sub CheckNow_AnUnreachableServerGivesItsErrorAndEndsTheCheck()
        Ui.InProgram(Of UpdateCheckTests)(NameOf(Unreachable))
    End Sub

    Private Shared Sub Unreachable()
        Ui.RunProgram(New String() {},
            Sub(f)
                ' FreePort releases its port, so nothing listens there and fetching the version
                ' file fails with a connection error.
                Dim statuses = Watch(FreePort())
                ' The options dialog is modal: its Check Now button is pressed once it shows.
                Dim timer As New Timer With {.Interval = 300}
                ' The handler is attached before the click because ShowDialog does not return
                ' until the dialog closes; the timer still ticks on the dialog's message loop.
                AddHandler timer.Tick,
                    Sub()
                        Dim options = Application.OpenForms.OfType(Of frmOptions)().FirstOrDefault()
                        If options Is Nothing Then Return
                        ' Stopped first because WaitFor below pumps messages, and a re-entrant
                        ' tick would otherwise press Check Now a second time.
                        timer.Stop()
                        AnswerMessageBox("OK")
                        CType(Ui.GetField(options, "_btnCheckNow"), Button).PerformClick()
                        WaitFor(Function() Closed(statuses), 10000)
                        ' Closing the dialog ends ShowDialog, so PerformClick on btnOptions
                        ' returns and the assertion runs.
                        options.Close()
                    End Sub
                timer.Start()
                f.btnOptions.PerformClick()
                Assert.Contains(statuses, Function(s) s.Status = AutoUpdaterDownloadStatus.DownloadUpdateInfoFileFailed AndAlso s.Text.Contains(vbLf & "Error: "))
            End Sub)
    End Sub

    <Fact>
    Public Sub CheckForUpdate_ARequestThatTimesOutGivesItsStatus()
        Ui.InProgram(Of UpdateCheckTests)(NameOf(TimedOut))
    End Sub

    Private Shared Sub TimedOut()
        ' With 9000 ms of server delay, every answer arrives after the checker's timeout.
        RunWithServer(Application.ProductVersion, 9000,
            Sub(f, statuses)
                AnswerMessageBox("OK")
                Dim started = DateTime.Now
                f.CheckForUpdateToolStripMenuItem.PerformClick()
                WaitFor(Function() Closed(statuses), 8000)
                Assert.Contains(statuses, Function(s) s.Status = AutoUpdaterDownloadStatus.DownloadUpdateInfoFileTimedOut)
                ' The elapsed time between 4.5 and 8 s shows that the timeout cut the request, not
                ' the server's answer after 9 s.
                Assert.InRange((DateTime.Now - started).TotalSeconds, 4.5, 8)
                ' Pumps past the server's 9 s, so a late answer would be handled; it still must
                ' not report the latest version.
                Ui.Pump(5000)
                Assert.DoesNotContain(statuses, Function(s) s.Text.StartsWith("You already have the latest version"))
            End Sub)
    End Sub

    <Fact>
    Public Sub CheckAtStart_HonoursTheFrequencyAndStaysSilent()
        Ui.InProgram(Of UpdateCheckTests)(NameOf(AtStart))
    End Sub

    Private Shared Sub AtStart()
        RunWithServer(Application.ProductVersion, 0,
            Sub(f, statuses)
                Dim settings = CALVEREX.FirmwareProgrammer.My.MySettings.Default
                ' A check the user asked for first, with its message answered.
                AnswerMessageBox("OK")
                f.CheckForUpdateToolStripMenuItem.PerformClick()
                WaitFor(Function() Closed(statuses), 10000)

                settings.CheckForUpdatesFrequency = UpdateFrequency.Monthly
                ' Ten days ago is within a month, so the start check is not due and must relay no
                ' status within 1 s.
                settings.LastCheckedForUpdate = Date.Today.AddDays(-10)
                statuses.Clear()
                AutoUpdateChecker.CheckForApplicationUpdates()
                Ui.Pump(1000)
                Assert.Empty(statuses)

                ' Forty days ago is more than a month, so the check now runs.
                settings.LastCheckedForUpdate = Date.Today.AddDays(-40)
                AutoUpdateChecker.CheckForApplicationUpdates()
                WaitFor(Function() Closed(statuses), 10000)
                ' The extra pumping lets a duplicate status arrive before the count.
                Ui.Pump(500)
                ' Silent: no message box, and each status relayed once.
                Assert.Equal(1, statuses.Where(Function(s) s.Text.StartsWith("You already have the latest version")).Count())
                Assert.DoesNotContain(Application.OpenForms.Cast(Of Form)(), Function(form) form.GetType().Name.Contains("MessageBox"))
                Assert.Equal(Date.Today, settings.LastCheckedForUpdate)
            End Sub)
    End Sub

    ''' <summary>
    ''' Serves a folder with the version file (version|Setup.exe), the changelog and the updater
    ''' stand-in as Setup.exe, through the update server stand-in, waiting delayMs before each answer;
    ''' starts the program pointed at it and runs body with the statuses the checker relays.
    ''' </summary>
    Private Shared Sub RunWithServer(ByVal version As String, ByVal delayMs As Integer, ByVal body As Action(Of frmMain, List(Of AutoUpdaterMessage)))
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        ' A GUID-named root keeps runs from sharing or clashing with old folders.
        Dim root = Path.Combine(Path.GetTempPath(), "updates" & Guid.NewGuid().ToString("N"))
        Dim folder = Path.Combine(root, "updates", "firmwareprogrammer_client")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "_update.txt"), version & "|Setup.exe")
        File.WriteAllText(Path.Combine(folder, "_changelog.txt"), "v" & version)
        File.Copy(Path.Combine(here, "Updater.exe"), Path.Combine(folder, "Setup.exe"))
        Dim port = FreePort()
        ' The root is quoted, so a temp path with spaces reaches the server as one argument.
        Dim server = Process.Start(New ProcessStartInfo(Path.Combine(here, "UpdateServer.exe"),
            String.Format("""{0}"" {1} autoupdate_client PASSWORD_PLACEHOLDER {2}", root, port, delayMs)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            ' Blocks until the server prints its first line, so the program starts only after the
            ' server has written output.
            server.StandardOutput.ReadLine()
            ' Watch runs inside body, after RunProgram's idle handler has set the settings, so its
            ' UpdateRootUrl is the one the checks read.
            Ui.RunProgram(New String() {}, Sub(f) body(f, Watch(port)))
        Finally
            ' The Finally kills the server even when body or an assertion throws.
            server.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Points the update check at the port on this machine and collects the statuses it relays.
    ''' </summary>
    Private Shared Function Watch(ByVal port As Integer) As List(Of AutoUpdaterMessage)
        CALVEREX.FirmwareProgrammer.My.MySettings.Default.UpdateRootUrl = String.Format("http://127.0.0.1:{0}/updates/", port)
        Dim statuses As New List(Of AutoUpdaterMessage)
        AddHandler AutoUpdateChecker.AutoUpdaterStatusChanged,
            Sub(sender, e)
                ' Locks the list itself, the same lock Closed takes, so an add cannot break an
                ' enumeration that is running.
                SyncLock statuses
                    statuses.Add(e.Data)
                End SyncLock
            End Sub
        Return statuses
    End Function

    ''' <summary>
    ''' Whether the check has closed, read under the lock the statuses are added with.
    ''' </summary>
    Private Shared Function Closed(ByVal statuses As List(Of AutoUpdaterMessage)) As Boolean
        SyncLock statuses
            Return statuses.Any(Function(s) s.Status = AutoUpdaterDownloadStatus.Closing)
        End SyncLock
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free loopback port, and Stop releases it again for the
        ' caller.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Clicks the button with the given text on each message box that shows while the test runs.
    ''' </summary>
    Private Shared Sub AnswerMessageBox(ByVal buttonText As String)
        ' This timer is never stopped, so every 300 ms it answers each message box until the
        ' program closes.
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick,
            Sub()
                ' ToList takes a copy because clicking a button closes its form and changes
                ' OpenForms.
                For Each form In Application.OpenForms.Cast(Of Form)().ToList()
                    If Not form.GetType().Name.Contains("MessageBox") Then Continue For
                    ' Ampersands are removed, so a mnemonic caption such as "&Yes" matches "Yes".
                    Dim button = AllControls(form).OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = buttonText)
                    If button IsNot Nothing Then button.PerformClick()
                Next
            End Sub
        timer.Start()
    End Sub
End Class
