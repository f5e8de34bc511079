Imports System.IO
Imports CALVEREX.FirmwareProgrammer

''' <summary>
''' One test a job of the main window, each in a started program (Ui.RunProgram).
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Several tests open this hex file, and its contents set the expected values below: version
    ''' 5.00.60, the build date and time, "112" and CRC "8CE3".
    ''' </summary>
    Private Shared ReadOnly McFile As String = Path.Combine(Ui.DataFolder, "mc-5.00.60.hex")

    <Fact>
    Public Sub Start_ShowsVersionPortsAndReady_DevModeInTitle()
        ' Each test hands over its body by NameOf, so renaming the body Sub keeps this call in
        ' step.
        Ui.InProgram(Of JobTests)(NameOf(StartBody))
    End Sub

    Private Shared Sub StartBody()
        ' "--dev" is the only argument. The asserts expect it to put "(dev mode)" into the title
        ' and set the log level to Trace.
        Ui.RunProgram(New String() {"--dev"},
            Sub(f)
                Assert.Equal("CALVEREX Firmware Programmer (dev mode)", f.Text)
                Assert.Matches(" v\d+\.\d+\.\d+\.\d+", f.rtbOutput.Text)
                Assert.Matches("\d+ ports? found", f.rtbOutput.Text)
                Assert.Contains("Ready", f.rtbOutput.Text)
                Assert.Equal(Logging.LogLevel.Trace, Logging.Log.LogLevel)
            End Sub)
    End Sub

    <Fact>
    Public Sub Start_CarriesTheSettingsOfAnEarlierVersionOver()
        Ui.InProgram(Of JobTests)(NameOf(UpgradeBody))
    End Sub

    Private Shared Sub UpgradeBody()
        Dim earlier = Path.Combine(Path.GetDirectoryName(ELLARIO.Utility.ApplicationUtility.ApplicationInfo.LocalUserAppDataPath), "4.9.0.0")
        Directory.CreateDirectory(earlier)
        File.WriteAllText(Path.Combine(earlier, "user.config"), "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>" &
            "<add key=""UpdateRootUrl"" value=""http://127.0.0.1:1/old/"" /><add key=""PortWatcherInterval"" value=""900"" />" &
            "<add key=""LastCheckedForUpdate"" value=""2020-01-02"" /></appSettings></configuration>")
        Try
            Ui.RunProgram(New String() {},
                Sub(f)
                    Assert.Equal("http://127.0.0.1:1/old/", CALVEREX.FirmwareProgrammer.My.MySettings.Default.UpdateRootUrl)
                    Assert.Equal(900, CALVEREX.FirmwareProgrammer.My.MySettings.Default.PortWatcherInterval)
                    Assert.Equal(New Date(2020, 1, 2), CALVEREX.FirmwareProgrammer.My.MySettings.Default.LastCheckedForUpdate)
                End Sub)
        Finally
            ' The folder is deleted even when an assert fails, so later runs do not start with the
            ' old settings.
            Directory.Delete(earlier, True)
        End Try
    End Sub

    <Fact>
    Public Sub OpenFile_DroppedFileIsShownAndReloadedWhenChanged_BadFileReported()
        Ui.InProgram(Of JobTests)(NameOf(OpenFileBody))
    End Sub

    Private Shared Sub OpenFileBody()
        ' A temp copy is opened because it is rewritten below to make the program reload it, which
        ' leaves McFile unchanged.
        Dim copy = Path.Combine(Path.GetTempPath(), "fp-open-test.hex")
        File.Copy(McFile, copy, True)
        Ui.RunProgram(New String() {},
            Sub(f)
                ' A bad first file is reported and gives the controls back.
                f.frmMain_DragDrop(f.txtFile, New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {Path.Combine(Ui.DataFolder, "bad-checksum.hex")}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
                ' A bad first file must be reported and must leave Open File and Connect enabled
                ' again.
                Ui.PumpUntil(Function() f.rtbOutput.Text.Contains("checksum"))
                Assert.True(f.btnOpenFile.Enabled AndAlso f.btnConnect.Enabled)
                ' The output is cleared before each step, so each wait and Contains check sees
                ' only that step's output.
                f.rtbOutput.Clear()
                f.frmMain_DragDrop(f.txtFile, New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {copy}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
                Ui.PumpUntil(Function() f.lblLoadFile.Text = "Success")
                Assert.Equal("Success", f.lblLoadFile.Text)
                ' Each of these is a piece of the loaded file's description: the module label, the
                ' chip, the version, the build date and time, "112" and the CRC.
                For Each shown In {"Module:", "(C8051F130)", "5.00.60", "01/15/2020 10:00:00", "112", "8CE3"}
                    Assert.Contains(shown, f.rtbOutput.Text)
                Next
                f.rtbOutput.Clear()
                ' Writing the same content back changes only the file's write time. Because the
                ' output was cleared, "8CE3" showing up again means the file was loaded again
                ' after the change.
                File.WriteAllText(copy, File.ReadAllText(McFile))
                Ui.PumpUntil(Function() f.rtbOutput.Text.Contains("8CE3"))
                Assert.Contains("8CE3", f.rtbOutput.Text)
                f.rtbOutput.Clear()
                ' A bad file dropped after a good one must also be reported, with the full
                ' checksum message.
                f.frmMain_DragDrop(f.txtFile, New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {Path.Combine(Ui.DataFolder, "bad-checksum.hex")}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
                Ui.PumpUntil(Function() f.rtbOutput.Text.Contains("checksum"))
                Assert.Contains("The checksum is not correct", f.rtbOutput.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Export_WritesTheOpenFilesMemoryAsText()
        Ui.InProgram(Of JobTests)(NameOf(ExportBody))
    End Sub

    Private Shared Sub ExportBody()
        ' With McFile as the only argument, the program starts with that file open.
        Ui.RunProgram(New String() {McFile},
            Sub(f)
                ' The toolbar's Export asks for a file name in a save dialog, then does this.
                Dim text = Path.GetTempFileName()
                CType(Ui.GetField(f, "_target"), ITarget).Chip.ExportToText(text)
                Dim dump = File.ReadAllText(text)
                ' The regex ties the hex bytes at 0000 0013 to the text on the same line, which
                ' must read "Firmware v5.00.6". The second check expects a row at 8000 under the
                ' leading group 0001.
                Assert.Matches("0000 0013: 46 69 72 6D.*Firmware v5.00.6", dump)
                Assert.Contains("0001 8000: 00 01 02 03", dump)
            End Sub)
    End Sub

    <Fact>
    Public Sub OutputTools_ClearWordwrapEchoCommands()
        Ui.InProgram(Of JobTests)(NameOf(OutputToolsBody))
    End Sub

    Private Shared Sub OutputToolsBody()
        Ui.RunProgram(New String() {},
            Sub(f)
                Dim comm = CType(Ui.GetField(f, "comm"), clsSerialPort)
                Dim echo = comm.EchoTransmit
                ' A click must flip the port's EchoTransmit and leave the button's Checked equal
                ' to it, whatever the starting value.
                f.tbrEcho_Transmit.PerformClick()
                Assert.Equal(Not echo, comm.EchoTransmit)
                Assert.Equal(comm.EchoTransmit, f.tbrEcho_Transmit.Checked)
                Dim wrap = f.rtbOutput.WordWrap
                f.tbrWordwrap.PerformClick()
                Assert.Equal(Not wrap, f.rtbOutput.WordWrap)
                ' ReceiveAll must leave EchoReceive on, not merely toggled.
                f.tbrEcho_ReceiveAll.PerformClick()
                Assert.True(comm.EchoReceive)
                ' New output leaves the text the user has selected in the box.
                f.DisplayBox.DisplayLine("keep-me")
                ' "keep-me" is 7 characters. Selecting it and then adding a line checks that new
                ' output does not push out the selected text.
                f.rtbOutput.Select(f.rtbOutput.Text.IndexOf("keep-me"), 7)
                f.DisplayBox.DisplayLine("more")
                Assert.Contains("keep-me", f.rtbOutput.Text)
                f.tbrClear.PerformClick()
                Assert.Equal("", f.rtbOutput.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Options_OkOnlyWhenChanged_CancelRestores_AssociationSet()
        Ui.InProgram(Of JobTests)(NameOf(OptionsBody))
    End Sub

    Private Shared Sub OptionsBody()
        Ui.RunProgram(New String() {},
            Sub(f)
                ' Cancel must leave ShowMemoryMap as it was, even though the checkbox was flipped
                ' in the dialog.
                Dim settings = Global.CALVEREX.FirmwareProgrammer.My.MySettings.Default
                Dim showMap = settings.ShowMemoryMap
                Dim okAtStart, okAfterChange As Boolean
                ' The handler is set up before the click that opens frmOptions, so it is ready
                ' when that form appears.
                Ui.OnForm("frmOptions",
                    Sub(o)
                        Dim opt = CType(o, frmOptions)
                        okAtStart = opt.btnOk.Enabled
                        opt.chkShowMemoryMap.Checked = Not opt.chkShowMemoryMap.Checked
                        okAfterChange = opt.btnOk.Enabled
                        ' The association button is pressed only when no association exists, so
                        ' the check after it holds either way. The association is then removed,
                        ' and the last check confirms the removal.
                        If Not FileAssociations.CheckFileAssociation() Then CType(Ui.GetField(opt, "_btnSetDefaultAssociation"), Button).PerformClick()
                        opt.btnCancel.PerformClick()
                    End Sub)
                f.btnOptions.PerformClick()
                Assert.False(okAtStart)
                Assert.True(okAfterChange)
                Assert.Equal(showMap, settings.ShowMemoryMap)
                Assert.True(FileAssociations.CheckFileAssociation())
                FileAssociations.RemoveFileAssociation()
                Assert.False(FileAssociations.CheckFileAssociation())
            End Sub)
    End Sub

    <Fact>
    Public Sub ViewLog_ShowsTheGridAndExportsXml()
        Ui.InProgram(Of JobTests)(NameOf(ViewLogBody))
    End Sub

    Private Shared Sub ViewLogBody()
        Ui.RunProgram(New String() {McFile},
            Sub(f)
                f.mnuViewLog.PerformClick()
                Ui.Pump(300)
                ' Single() fails if no log view is open, or if more than one is.
                Dim view = Application.OpenForms.OfType(Of DataGridViewTargetView)().Single()
                Assert.True(view.GetDataGrid().Rows.Count > 0)
                Dim xml = Path.GetTempFileName()
                ' The XML export must name the opened hex file, so opening a file has to reach
                ' this log target.
                Logging.Log.FindTargetByName(Of DataGridViewTarget)("DataGridViewLogTarget").Export(xml)
                Dim doc As New Xml.XmlDocument()
                doc.Load(xml)
                Assert.Contains("mc-5.00.60.hex", doc.DocumentElement.InnerText)
            End Sub)
    End Sub

    <Fact>
    Public Sub Help_ContentsUsbHelpTerminalLinkAndF1OpenTheHelpFiles()
        Ui.InProgram(Of JobTests)(NameOf(HelpBody))
    End Sub

    Private Shared Sub HelpBody()
        Dim log = Path.GetTempFileName()
        ' The viewer variable points at a stub script six folders up from the data folder.
        ' HELP_VIEWER_LOG is where the test reads back the help requests.
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", Path.GetFullPath(Path.Combine(Ui.DataFolder, "../../../../../../stubs/HelpViewer/help-viewer.sh")))
        Environment.SetEnvironmentVariable("HELP_VIEWER_LOG", log)
        Ui.RunProgram(New String() {},
            Sub(f)
                f.tbrHelpContents.PerformClick()
                f.tbrUSBHelpContents.PerformClick()
                ' F1 and the terminal-mode link reach the form's handlers directly, not through
                ' real input.
                Ui.CallMethod(f, "OnKeyDown", New KeyEventArgs(Keys.F1))
                Ui.CallMethod(f, "linkHelpTerminalMode_LinkClicked", f.linkHelpTerminalMode, Nothing)
                ' Four help actions are fired, so the wait is for at least four lines in the log.
                Ui.PumpUntil(Function() File.ReadAllLines(log).Length >= 4)
                Dim asked = File.ReadAllText(log)
                ' Splitting and subtracting one counts occurrences. Three requests must name the
                ' main .chm, one the USB driver help, and the terminal link must reach page
                ' ar01s07.html.
                Assert.Equal(3, asked.Split({"Firmware Programmer.chm"}, StringSplitOptions.None).Length - 1)
                Assert.Contains("USBDriverHelp.chm", asked)
                Assert.Contains("ar01s07.html", asked)
            End Sub)
    End Sub

    <Fact>
    Public Sub About_ShowsTheAboutBox()
        Ui.InProgram(Of JobTests)(NameOf(AboutBody))
    End Sub

    Private Shared Sub AboutBody()
        Ui.RunProgram(New String() {},
            Sub(f)
                Dim shown As String = Nothing
                Ui.OnForm("frmSplashScreen",
                    Sub(about)
                        ' Only visible controls count. Since the OK button stays hidden until
                        ' ShowAboutControls, "OK" in this text shows the form opened as the About
                        ' box rather than the bare splash.
                        shown = String.Join("|", (From c As Control In about.Controls Where c.Visible Select c.Text).ToArray())
                        about.Close()
                    End Sub)
                f.tbrAbout.PerformClick()
                Assert.Contains("Version ", shown)
                Assert.Contains("OK", shown)
            End Sub)
    End Sub

    <Fact>
    Public Sub NoGui_PrintsOneLinePerFile()
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CALVEREX.FirmwareProgrammer.exe")
        ' The exe runs under mono as its own process with --no-gui: McFile is a bare argument and
        ' the UDACT file follows --filename. One line per file is expected, giving version, date
        ' and CRC.
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" --no-gui ""{1}"" --filename ""{2}""", exe, McFile, Path.Combine(Ui.DataFolder, "udact-2.10.hex"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(start)
            ' Standard output is read to the end before waiting, so the child cannot block on a
            ' full pipe. The wait allows 60 s.
            Dim output = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(60000))
            Assert.Contains("MC: v.5.00.60 (01/15/2020 10:00:00), CRC:8CE3", output)
            Assert.Contains("UDACT: v.2.10 (01/15/2020), CRC:2CD4", output)
        End Using
    End Sub

    <Fact>
    Public Sub UnhandledError_ReachesTheReportDialogWhichMailsTheLog()
        Ui.InProgram(Of JobTests)(NameOf(UnhandledErrorBody))
    End Sub

    Private Shared Sub UnhandledErrorBody()
        ' A new folder name for each run, so Single() below cannot pick up mail from an earlier
        ' run.
        Dim outbox = Path.Combine(Path.GetTempPath(), "fp-outbox-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MAIL_OUTBOX", outbox)
        Dim reported As String = Nothing
        Dim main As frmMain = Nothing
        Ui.RunProgram(New String() {},
            Sub(f)
                main = f
                Ui.OnForm("ExceptionReportView",
                    Sub(report)
                        reported = report.Controls.Find("lblMessage", True)(0).Text
                        ' Two handlers are set up before Email is pressed, one nested in the
                        ' other. Each returns without doing anything.
                        Ui.OnMessageBox(Sub(text) Ui.OnMessageBox(Sub(again) Return))
                        CType(report.Controls.Find("btnEmail", True)(0), Button).PerformClick()
                        report.Close()
                    End Sub)
                ' An error in a UI event (a timer's tick) that nothing catches.
                Dim failing As New Timer With {.Interval = 10}
                AddHandler failing.Tick,
                    Sub()
                        ' The timer stops before throwing, so the error is raised only once.
                        failing.Stop()
                        Throw New InvalidOperationException("Unhandled test error")
                    End Sub
                failing.Start()
            End Sub,
            Function() reported IsNot Nothing AndAlso main.Visible)
        Assert.Equal("Unhandled test error", reported)
        ' Exactly one mail is expected. It must carry both the log as XML and an image of the
        ' report.
        Dim mail = File.ReadAllText(Directory.GetFiles(outbox, "*.eml").Single())
        Assert.Contains("Subject: Error report for ", mail)
        Assert.Contains("Content-Disposition: attachment; filename=""Log.xml""", mail)
        Assert.Contains("Content-Disposition: attachment; filename=""ExceptionReport.png""", mail)
    End Sub
End Class
