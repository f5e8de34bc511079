' Entry point: checks that the referenced assemblies resolve, parses the command line, then runs
' either a console batch that opens the given files or the main window. On the window path the
' order matters: exception handlers and visual settings come before any form exists, logging and
' settings come next, and the main form runs last, in dev or release mode. The joined arguments
' are also registered for application restart.
Imports System.Management
Imports ELLARIO.Utility.WinForms.ApplicationUtility
Imports System.Reflection
Imports CALVEREX.FirmwareProgrammer.Logging
Imports System.Text

Friend Class Startup

    Private Shared Arguments As String()
    Public Shared RunningInDevMode As Boolean
    Private Shared _app As frmMain

    Private WM_QUERYENDSESSION As Integer = &H11
    Private ENDSESSION_CLOSEAPP As Integer = &H1
    Private WM_ENDSESSION As Integer = &H16


    <STAThread()> _
    Public Shared Sub Main(args As String())

        Console.WriteLine("CloseSplash")

        ' Dependencies are checked before anything else, so a missing assembly ends the run here
        ' with a message box.
        If Not CheckDependencies() Then

            Return

        End If

        Arguments = args

        CommandLineParser.Options.Add("dev")
        CommandLineParser.Options.Add("filename", True)
        CommandLineParser.Options.Add("no-gui", False)

        CommandLineParser.ParseCommandLine(args)

        Dim cmdArgs As String = String.Join(" ", args)

        RestartManager.RegisterForApplicationRestart(cmdArgs, 0)

        AbortService.CreateRegistry("UserCancel")

        Dim no_gui_option As CommandLineOption = CommandLineParser.Options.GetOption("no-gui")

        ' Any value for no-gui selects the console path, and the form, logging setup and exception
        ' handlers below are then skipped.
        If no_gui_option.Value IsNot Nothing Then

            Win32.InitConsoleHandles()

            Dim filename_option As CommandLineOption = CommandLineParser.Options.GetOption("filename")

            If filename_option IsNot Nothing Then
                Dim filenames As String() = filename_option.MultiValue

                Dim t As TargetManager = New TargetManager(Nothing)

                t.OpenFiles(filenames)
            End If

            Win32.ReleaseConsoleHandles()

        Else

            '  Command Line Options:
            Dim dev_mode_option As CommandLineOption
            dev_mode_option = CommandLineParser.Options.Item("dev")
            ' Dev mode is on for any value other than "0", so a value of "0" keeps release mode.
            If dev_mode_option.Value IsNot Nothing Then
                If dev_mode_option.Value <> "0" Then
                    RunningInDevMode = True
                End If
            End If

            ' Error handling:
            SetUpExceptionHandlers()
            '
            ' Application Settings:
            SetVisualApplicationSettings()
            '
            ' Logging:
            Log.AddDgvTarget()
            Log.LogApplicationInfo()
            Log.LogEnvironmentInfo()
            Dim ftdi_info As New StringBuilder
            Log.LogFtdiInfo(ftdi_info)
            Log.Info(ftdi_info.ToString)
            '
            ' Startup:
            Dim appName As String = ELLARIO.Utility.ApplicationUtility.ApplicationInfo.GetAssembly.GetName.Name


            Try
                ' Failures while upgrading the settings are ignored so that startup continues.
                My.Settings.Upgrade()
            Catch ex As Exception

            End Try

            Log.LogSettingsInfo()

            ' Dev mode also lowers the log level to Trace; release mode uses Debug.
            If RunningInDevMode Then
                Log.LogLevel = LogLevel.Trace
                Log.Debug("Starting (dev mode)...")
                RunInDebugMode()
            Else
                Log.LogLevel = LogLevel.Debug
                Log.Debug("Starting...")
                RunInReleaseMode()
            End If

            Log.Debug("Exiting application.")

        End If

    End Sub

    ''' <summary>
    ''' This must run before the first control is created, or SetUnhandledExceptionMode throws;
    ''' afterwards, UI-thread exceptions reach ExceptionReporting through
    ''' Application.ThreadException.
    ''' </summary>
    Private Shared Sub SetUpExceptionHandlers()

        ' Set this so that Application.ThreadException gets raised:
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException, True)

        ' Now, any form which inherits from the standard Form class 
        ' handles exceptions thrown on the UI thread. This means that 
        ' the only places you need to use try-catch now are in worker
        ' threads, tasks, timers, etc.

        ' Catch exceptions generated on non-UI threads:
        AddHandler AppDomain.CurrentDomain.UnhandledException,
            New UnhandledExceptionEventHandler(
                AddressOf ExceptionReporting.AppDomainUnhandledException)

        ' Catch exceptions generated on the UI thread:
        AddHandler Application.ThreadException,
            New Threading.ThreadExceptionEventHandler(
                AddressOf ExceptionReporting.ApplicationThreadException)

    End Sub

    Private Shared Sub RunInDebugMode()

        RunningInDevMode = True

        _app = My.Forms.frmMain
        ExceptionReporting.Shell = _app

        ' There is no Try here, so in dev mode an exception escaping the message loop is not
        ' routed to ReportException.
        Application.Run(_app)

    End Sub

    Private Shared Sub RunInReleaseMode()

        Try

            RunningInDevMode = False
            _app = My.Forms.frmMain
            ExceptionReporting.Shell = _app

            Application.Run(_app)

        Catch ex As System.Exception

            ' Exceptions escaping the message loop are reported here, and Main then logs its exit
            ' message as usual.
            ExceptionReporting.ReportException(ex, False)

        End Try

    End Sub

    Private Shared Sub SetVisualApplicationSettings()

        ' SetCompatibleTextRenderingDefault must come before the first window is created, which is
        ' why this runs before the form exists.
        Application.SetCompatibleTextRenderingDefault(False)
        Application.EnableVisualStyles()

        Dim r As New ToolStripProfessionalRenderer
        r.ColorTable.UseSystemColors = True
        ToolStripManager.Renderer = r

    End Sub

    Private Shared Function CheckDependencies() As Boolean

        Dim a As Assembly = Assembly.GetEntryAssembly
        Dim asmName As AssemblyName = Nothing
        Dim asmInfo As String = ""

        Dim missingDependencies As New List(Of AssemblyName)

        For Each asmName In a.GetReferencedAssemblies
            Try
                ' ReflectionOnlyLoad resolves each reference without executing it; any failure
                ' marks that assembly as missing while the remaining references are still checked.
                asmInfo &= String.Concat(asmName.Name, " : ", Assembly.ReflectionOnlyLoad(asmName.ToString).Location, vbCrLf)
            Catch ex As Exception
                missingDependencies.Add(asmName)
            End Try
        Next

        If missingDependencies.Count > 0 Then

            asmInfo = String.Format("Some required dependencies were missing.{0}{0}This is usually caused by an incorrect installation of{0}the program or the .Net framework.{0}{0}The missing dependencies are:{0}", _
                                    Environment.NewLine)

            Dim n As Integer = 0

            For Each d As AssemblyName In missingDependencies
                n += 1
                ' At most ten are named: with twelve missing, ten lines are added, the eleventh
                ' adds "(more)", and the loop stops.
                If n <= 10 Then
                    asmInfo &= String.Format("  {0}, v{1}{2}", d.Name, d.Version, Environment.NewLine)
                Else
                    asmInfo &= "  (more)"
                    Exit For
                End If
            Next
            asmInfo &= String.Format("{0}The program will exit.{0}", Environment.NewLine)

            MessageBox.Show(asmInfo, "Installation error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End If

        ' Returns True only when every reference resolved; otherwise Main returns straight away.
        Return missingDependencies.Count = 0

    End Function

End Class
