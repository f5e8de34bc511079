Imports System.IO
Imports System.Linq
Imports CALVEREX.FirmwareProgrammer

''' <summary>
''' The Bootloader and PIC tabs' jobs, run through the started program with the tool stand-ins
''' (FlashUtilCL.exe, PK3CMD.exe and its sibling names) next to the program, as a user finds them.
''' </summary>
Public Class ToolStandInJobsTests

    <Fact>
    Public Sub Bootloader_ProgramsAndVerifiesEveryBank()
        ' NameOf ties the string passed to Ui.InProgram to the private routine, so renaming the
        ' routine keeps the Fact pointing at it.
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(BootloaderProgram))
    End Sub

    Private Shared Sub BootloaderProgram()
        RunWithTools("bootloader-1.2.hex",
            Sub(f)
                ' The path comes from the SiLabsBootloaderLocation setting that RunWithTools
                ' stores before the body runs.
                Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FlashUtilCL.exe"), f.txtBLPath.Text)
                ' Loading the file alone has already written this range to the output, before any
                ' button is clicked.
                Assert.Contains("0010 to 1800F", f.rtbOutput.Text)
                f.tbrEcho_BootloaderCommands.Checked = True
                f.btnBLProgram.PerformClick()
                ' The label reads "Running..." while the job runs, so a change away from it marks
                ' the end; all banks get up to 60 seconds.
                WaitFor(Function() f.lblBLProgram.Text <> "Running...", 60000)
                Dim text = f.rtbOutput.Text
                Assert.Contains("Version 3.40", text)
                Assert.Contains("Verifying (bank 3)...", text)
                Assert.Contains("Programmed", text)
                ' The tool's output goes on past its blank lines.
                Assert.Contains("Usage: FlashUtilCL flasheraseusb", text)
                Assert.Contains(":10800000000102030405060708090A0B0C0D0E0FF8", File.ReadAllText(Environment.GetEnvironmentVariable("FLASHUTIL_STATE")))
                ' A utility that writes more than a pipe holds before it exits still finishes.
                Dim loud = Path.Combine(Path.GetDirectoryName(Environment.GetEnvironmentVariable("FLASHUTIL_STATE")), "loud", "FlashUtilCL.exe")
                Directory.CreateDirectory(Path.GetDirectoryName(loud))
                ' The script prints 20000 lines to stdout and 20000 to stderr, more than a pipe
                ' buffer holds, and its last line exits 0 only when a first argument was passed.
                File.WriteAllText(loud, "#!/bin/sh" & vbLf & "seq 1 20000; seq 1 20000 >&2" & vbLf & "[ -n ""$1"" ]" & vbLf)
                ' WaitForExit makes sure the execute bit is set before the program tries to start
                ' the script.
                Process.Start("chmod", "+x " & loud).WaitForExit()
                ' Sets the path on the private target object through reflection, so the script is
                ' run without typing it into the path box.
                CType(Ui.GetField(f, "_bootloaderTarget"), TargetC8051F130Bootloader).BootLoaderUtilityPath = loud
                f.tbrEcho_BootloaderCommands.Checked = False
                f.btnBLProgram.PerformClick()
                WaitFor(Function() f.lblBLProgram.Text <> "Running...", 60000)
                ' Success means both streams were drained while the script ran; a reader that
                ' waited for exit first would stall on the full pipe and leave the label at
                ' "Running...".
                Assert.Equal("Success", f.lblBLProgram.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Bootloader_AFailingStepShowsItsExitCodeAndOutput()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(BootloaderFailingStep))
    End Sub

    Private Shared Sub BootloaderFailingStep()
        RunWithTools("bootloader-1.2.hex",
            Sub(f)
                f.btnBLProgram.PerformClick()
                WaitFor(Function() f.lblBLProgram.Text <> "Running...", 30000)
                Dim text = f.rtbOutput.Text
                Assert.Contains("Erasing...", text)
                Assert.Contains("Command finished with exit code 1 (failed)", text)
                Assert.Contains("No USB Debug Adapter connected.", text)
                ' No bank 0 programming line shows the job stops at the first failed step.
                Assert.DoesNotContain("Programming (bank 0)...", text)
            End Sub, adapter:="none")
    End Sub

    <Fact>
    Public Sub Bootloader_DownloadLinkOpensTheUtilityPage()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(BootloaderDownloadLink))
    End Sub

    ''' <summary>
    ''' Prepending the folder to PATH makes the recording script the xdg-open that is found first;
    ''' the change lasts for the rest of this process.
    ''' </summary>
    Private Shared Sub BootloaderDownloadLink()
        ' The desktop's opener here is a script that records what it was asked to open.
        Dim folder = Path.Combine(Path.GetTempPath(), "opener" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim opened = Path.Combine(folder, "opened.txt")
        ' The script writes its first argument, the address it was asked to open, into opened.txt.
        File.WriteAllText(Path.Combine(folder, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > " & opened & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(folder, "xdg-open")).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", folder & ":" & Environment.GetEnvironmentVariable("PATH"))
        RunWithTools("bootloader-1.2.hex",
            Sub(f)
                ' Calls the click handler through reflection with no event arguments, as a click
                ' on the link would.
                Ui.CallMethod(f, "lnkBLDownloadUtility_LinkClicked", f.lnkBLDownloadUtility, Nothing)
                ' Checking the length as well as existence avoids reading the file between its
                ' creation and the echo's write.
                WaitFor(Function() File.Exists(opened) AndAlso New FileInfo(opened).Length > 0, 10000)
                Assert.Contains("FlashProgrammingUtilities", File.ReadAllText(opened))
            End Sub)
    End Sub

    <Fact>
    Public Sub Pic_ProgramErasesFirstAndReleasesTheReset()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicProgram))
    End Sub

    Private Shared Sub PicProgram()
        RunWithTools("ptum-1.00.hex",
            Sub(f)
                Dim pic = PicControl.GetInstance()
                pic.btnProgram.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Programmed"), 30000)
                Assert.Contains("Erase Succeeded", f.rtbOutput.Text)
                Assert.Contains("Target released from reset.", f.rtbOutput.Text)
                Assert.Contains(":100020005034543455344D342034463469347234A9", File.ReadAllText(Environment.GetEnvironmentVariable("PICTOOL_STATE")))
                ' A button clicked while the queued program step runs waits for the run to end. The
                ' step's own line is the third "Programming...", as the tool prints one too.
                pic.btnProgram.PerformClick()
                ' Splitting on the text gives one more piece than it has occurrences, so 4 pieces
                ' means 3 "Programming..." lines: the first step's, the tool's, and the queued
                ' step's.
                WaitFor(Function() f.rtbOutput.Text.Split({"Programming..."}, StringSplitOptions.None).Length = 4, 30000)
                pic.btnHoldReset.PerformClick()
                ' The multiline anchors match "Holding in reset" only as a whole line, with
                ' trailing whitespace or a carriage return allowed, not inside a longer message.
                WaitFor(Function() Text.RegularExpressions.Regex.IsMatch(f.rtbOutput.Text, "(?m)^Holding in reset\s*$"), 30000)
                ' 3 pieces means exactly two "Running utility..." lines have been written at this
                ' point.
                Assert.Equal(3, f.rtbOutput.Text.Split({"Running utility..."}, StringSplitOptions.None).Length)
            End Sub, silentMs:=1000)
    End Sub

    <Fact>
    Public Sub Pic_VerifyPassesOnTheProgrammedTargetAndFailsAfterErase()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicVerify))
    End Sub

    Private Shared Sub PicVerify()
        RunWithTools("ptum-1.00.hex",
            Sub(f)
                Dim pic = PicControl.GetInstance()
                pic.btnVerify.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Verified"), 20000)
                pic.btnErase.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Erased"), 20000)
                pic.btnVerify.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Verify failed"), 20000)
                Assert.Contains("Verify Failed at address 0x0010", f.rtbOutput.Text)
                Assert.Contains("If programming a device that is already programmed, erase it first.", f.rtbOutput.Text)
            End Sub, programmed:=True)
    End Sub

    <Fact>
    Public Sub Pic_ReadSavesTheTargetAsAHexFile()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicRead))
    End Sub

    ''' <summary>
    ''' The dialog answer is armed before the click, because the click opens a modal dialog and
    ''' doesn't return until the dialog closes.
    ''' </summary>
    Private Shared Sub PicRead()
        RunWithTools("ptum-1.00.hex",
            Sub(f)
                Dim saved = Path.Combine(Path.GetDirectoryName(Environment.GetEnvironmentVariable("PICTOOL_STATE")), "read.hex")
                AnswerFileDialog(saved, "Save")
                PicControl.GetInstance().btnRead.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Done reading"), 20000)
                Dim lines = File.ReadAllLines(saved)
                ' 4096 words of 2 bytes make 8192 bytes; at 16 bytes per record that gives 512
                ' data records, plus 2 more lines, so 514 lines. The backslash is integer
                ' division.
                Assert.Equal(4096 * 2 \ 16 + 2, lines.Length)
                ' Assert.Contains on the array of lines needs one line equal to the record, not
                ' just containing it.
                Assert.Contains(":100020005034543455344D342034463469347234A9", lines)
            End Sub, programmed:=True)
    End Sub

    <Fact>
    Public Sub Pic_ReadInfoShowsTheFirmwareOnTheTarget()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicReadInfo))
    End Sub

    Private Shared Sub PicReadInfo()
        RunWithTools("ptum-1.00.hex",
            Sub(f)
                PicControl.GetInstance().btnReadInfo.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Done reading info"), 20000)
                ' Taking the text from the last "Reading file..." keeps the checks to the newest
                ' info block; if the text were absent, LastIndexOf would return -1 and Substring
                ' would throw.
                Dim info = f.rtbOutput.Text.Substring(f.rtbOutput.Text.LastIndexOf("Reading file..."))
                Assert.Contains("temp.hex", info)
                Assert.Contains("PTUM", info)
                Assert.Contains("1.00", info)
            End Sub, programmed:=True)
    End Sub

    <Fact>
    Public Sub Pic_TheTabOpenedWithNoFileErasesAndReadsInfoOfTheTypedPart()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicNoFile))
    End Sub

    Private Shared Sub PicNoFile()
        RunWithTools(Nothing,
            Sub(f)
                f.tabPages.SelectedTab = f.tabPic
                Dim pic = PicControl.GetInstance()
                pic.txtCusomPic.Text = "16F883"
                pic.btnErase.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Erased"), 20000)
                pic.btnReadInfo.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Done reading info"), 20000)
                ' The typed "16F883" is reported back with the PIC prefix.
                Assert.Contains("Device: PIC16F883", f.rtbOutput.Text)
            End Sub, programmed:=True)
    End Sub

    <Fact>
    Public Sub Pic_TheHexFileButtonOpensTheChosenFileOnThePicTab()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicOpenFile))
    End Sub

    Private Shared Sub PicOpenFile()
        RunWithTools(Nothing,
            Sub(f)
                f.tabPages.SelectedTab = f.tabPic
                Dim hex = Path.Combine(Ui.DataFolder, "ptum-1.00.hex")
                AnswerFileDialog(hex, "Open")
                PicControl.GetInstance().btnOpenHexFile.PerformClick()
                Assert.Equal(hex, PicControl.GetInstance().txtHexFile.Text)
                ' A control built apart from the shared one shows its own file.
                Dim other As New PicControl(f, f.DisplayBox)
                other.HexFile = PicControl.GetInstance().HexFile
                Assert.Equal(hex, other.txtHexFile.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Pic_HoldAndReleaseButtonsDriveTheReset()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicHoldRelease))
    End Sub

    Private Shared Sub PicHoldRelease()
        RunWithTools("ptum-1.00.hex",
            Sub(f)
                Dim pic = PicControl.GetInstance()
                ' The hold run's own line must appear before release is clicked; otherwise the two
                ' runs' lines could not be told apart.
                pic.btnHoldReset.PerformClick()
                ' Release is clicked once the hold has ended, so each run reports its own line.
                WaitFor(Function() Text.RegularExpressions.Regex.IsMatch(f.rtbOutput.Text, "(?m)^Holding in reset\s*$"), 20000)
                Assert.Contains("Target held in reset.", f.rtbOutput.Text)
                pic.btnReleaseReset.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Target released from reset."), 20000)
                ' Pumping for 500 ms after the release message lets the release run write its
                ' final line before both lines are checked.
                Ui.Pump(500)
                Assert.Matches("(?m)^Holding in reset\s*$", f.rtbOutput.Text)
                Assert.Matches("(?m)^Released from reset\s*$", f.rtbOutput.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Pic_TheChosenToolIsTheOneRun()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicToolChoice))
    End Sub

    Private Shared Sub PicToolChoice()
        RunWithTools("ptum-1.00.hex",
            Sub(f)
                Dim pic = PicControl.GetInstance()
                ' Choosing this tool points the utility path at pic_prog.exe, which RunWithTools
                ' copied from PK3CMD.exe.
                pic.cboTools.SelectedValue = PicProgrammerTools.UsbProg
                Assert.Equal("pic_prog.exe", Path.GetFileName(pic.txtUtilityPath.Text))
                pic.btnErase.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Erased"), 20000)
                ' The output names pic_prog, showing the chosen copy was the one started.
                Assert.Contains("pic_prog command-line utility", f.rtbOutput.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Pic_ACustomPartTheToolDoesNotKnowIsAnInvalidDevice()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicCustomPart))
    End Sub

    Private Shared Sub PicCustomPart()
        RunWithTools("ptum-1.00.hex",
            Sub(f)
                Dim pic = PicControl.GetInstance()
                pic.txtCusomPic.Text = "pic16f999"
                pic.btnErase.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Erase failed"), 20000)
                Assert.Contains("PIC16F999 is not supported", f.rtbOutput.Text)
                Assert.Contains("The operation did not finish successfully: Invalid Device Detected", f.rtbOutput.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Pic_AChangedFileIsProgrammedAgain()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicFileChanged))
    End Sub

    Private Shared Sub PicFileChanged()
        RunWithTools("ptum-1.00.hex",
            Sub(f)
                Dim hex = PicControl.GetInstance().HexFile.FileName
                ' Rewriting the same content updates the file's write time, which alone makes the
                ' program reload the file and program it again with no click.
                File.WriteAllText(hex, File.ReadAllText(hex))
                WaitFor(Function() f.rtbOutput.Text.Contains("Programmed"), 30000)
                Assert.Contains("has been changed and is being reloaded", f.rtbOutput.Text)
                Assert.Contains(":100020005034543455344D342034463469347234A9", File.ReadAllText(Environment.GetEnvironmentVariable("PICTOOL_STATE")))
            End Sub)
    End Sub

    <Fact>
    Public Sub Pic_AToolSilentPastItsTimeoutIsStopped()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicTimeout))
    End Sub

    Private Shared Sub PicTimeout()
        RunWithTools("ptum-1.00.hex",
            Sub(f)
                Dim started = DateTime.Now
                PicControl.GetInstance().btnErase.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Erase failed"), 15000)
                Assert.Contains("The operation has exceeded the allotted amount of time; it is being aborted.", f.rtbOutput.Text)
                Assert.InRange((DateTime.Now - started).TotalSeconds, 4.5, 15)
            End Sub, silentMs:=30000)
    End Sub

    <Fact>
    Public Sub Pic_EscapeStopsTheRunningTool()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicEscape))
    End Sub

    Private Shared Sub PicEscape()
        RunWithTools("ptum-1.00.hex",
            Sub(f)
                Dim started = DateTime.Now
                ' Verify is started, and pumping for a second lets the tool begin before Escape is
                ' sent through the window's KeyDown handler by reflection.
                PicControl.GetInstance().btnVerify.PerformClick()
                Ui.Pump(1000)
                Ui.CallMethod(f, "frmMain_KeyDown", f, New KeyEventArgs(Keys.Escape))
                WaitFor(Function() f.rtbOutput.Text.Contains("Verify failed"), 5000)
                ' The missing timeout message and the 1 to 6 second range show that Escape stopped
                ' the tool, not the timeout.
                Assert.DoesNotContain("allotted amount of time", f.rtbOutput.Text)
                Assert.InRange((DateTime.Now - started).TotalSeconds, 1, 6)
            End Sub, silentMs:=30000)
    End Sub

    <Fact>
    Public Sub Pic_AToolNotConnectedIsShownInRed()
        Ui.InProgram(Of ToolStandInJobsTests)(NameOf(PicNotConnected))
    End Sub

    Private Shared Sub PicNotConnected()
        RunWithTools("ptum-1.00.hex",
            Sub(f)
                PicControl.GetInstance().btnErase.PerformClick()
                WaitFor(Function() f.rtbOutput.Text.Contains("Erase failed"), 20000)
                Assert.Contains("Communication failed", f.rtbOutput.Text)
                ' Selects the first 5 characters of the message so SelectionColor reads the color
                ' it was written in.
                f.rtbOutput.Select(f.rtbOutput.Text.IndexOf("No PICkit 3 Connected."), 5)
                Assert.Equal(Color.Red.ToArgb(), f.rtbOutput.SelectionColor.ToArgb())
            End Sub, tool:="none")
    End Sub

    ''' <summary>
    ''' Puts the tool stand-ins next to the program and their device memories in a new folder
    ''' (blank, or holding the file when programmed), then starts the program, opens the Data file
    ''' (copied there) and runs body on the main window.
    ''' </summary>
    Private Shared Sub RunWithTools(ByVal dataFile As String, ByVal body As Action(Of frmMain), Optional ByVal programmed As Boolean = False,
                                    Optional ByVal silentMs As Integer = 0, Optional ByVal tool As String = Nothing,
                                    Optional ByVal adapter As String = Nothing)
        ' Each PIC tool choice needs an executable of its own name, so PK3CMD.exe is copied under
        ' the other names, overwriting copies left by earlier tests.
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        For Each name In {"PK2CMD", "ICD3CMD", "pic_prog"}
            File.Copy(Path.Combine(here, "PK3CMD.exe"), Path.Combine(here, name & ".exe"), True)
        Next
        ' The SiLabs utility cannot take a path with dashes, so the file goes to a folder without.
        Dim folder = Path.Combine(Path.GetTempPath(), "tools" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' With no file to open, the tool's memory may still hold the PIC file.
        Dim source = If(dataFile, "ptum-1.00.hex")
        ' Dashes in the file name are replaced too, since the utility gets this path.
        Dim hex = Path.Combine(folder, source.Replace("-", "_"))
        File.Copy(Path.Combine(Ui.DataFolder, source), hex)
        If programmed Then File.Copy(hex, Path.Combine(folder, "pic.hex"))
        Environment.SetEnvironmentVariable("PICTOOL_STATE", Path.Combine(folder, "pic.hex"))
        Environment.SetEnvironmentVariable("FLASHUTIL_STATE", Path.Combine(folder, "flash.hex"))
        ' The variables are set before the program starts any tool. Setting one to Nothing removes
        ' it, so a value left by an earlier test in this process doesn't carry over.
        Environment.SetEnvironmentVariable("PICTOOL_SILENT_MS", If(silentMs > 0, silentMs.ToString(), Nothing))
        Environment.SetEnvironmentVariable("PICTOOL_TOOL", tool)
        Environment.SetEnvironmentVariable("FLASHUTIL_ADAPTER", adapter)
        Ui.RunProgram(New String() {},
            Sub(f)
                ' Where the program's folder is not this folder (Mono's ExecutablePath names the test
                ' host), the utility is chosen as the user does, which stores the setting.
                CALVEREX.FirmwareProgrammer.My.MySettings.Default.SiLabsBootloaderLocation = Path.Combine(here, "FlashUtilCL.exe")
                If dataFile IsNot Nothing Then f.LoadFile(hex)
                ' Gives the window 200 ms after loading before the body starts clicking.
                Ui.Pump(200)
                body(f)
            End Sub)
    End Sub

    ''' <summary>
    ''' Answers the next file dialog as a user would: types the file name and clicks the button.
    ''' </summary>
    Private Shared Sub AnswerFileDialog(ByVal fileName As String, ByVal button As String)
        ' A Windows Forms timer ticks on the UI thread, including inside a modal dialog's message
        ' loop, so it can answer the dialog that the click opened.
        Dim timer As New Timer With {.Interval = 500}
        AddHandler timer.Tick,
            Sub()
                ' The newest open form is taken as the dialog.
                Dim dialog = Application.OpenForms(Application.OpenForms.Count - 1)
                Dim all = AllControls(dialog)
                ' The ampersand is stripped because it marks the button's access key, for example
                ' "&Save".
                Dim found = all.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = button)
                ' Until the dialog is up, no matching button exists, and the next tick tries again
                ' after 500 ms.
                If found Is Nothing Then Return
                ' The timer stops before the click, so the handler answers only one dialog.
                timer.Stop()
                ' The file name box is the visible combo box of DropDown style, which can be typed
                ' into.
                all.OfType(Of ComboBox)().First(Function(c) c.Visible AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                found.PerformClick()
            End Sub
        timer.Start()
    End Sub
End Class
