Imports System.IO
Imports System.Threading
Imports CALVEREX.FirmwareProgrammer

''' <summary>
''' The jobs of the programming and terminal tabs, each in a started program (Ui.RunProgram) joined
''' to the target-module stand-in (stubs/TargetModule) behind a socat pseudo-terminal on
''' /dev/ttyUSB_COMnn (nn, 10-94, from the process id, so test runs side by side keep apart and
''' clear of MelbeLia.Tests' COM95), which Mono's registry names VCP0. Needs socat; the project
''' preloads the pty shim (stubs/ptyserial).
''' </summary>
Public Class TargetModuleTests

    Private Shared ReadOnly Port As String = "COM" & (10 + Process.GetCurrentProcess().Id Mod 85)
    Private Shared ReadOnly Device As String = "/dev/ttyUSB_" & Port
    Private Shared ReadOnly Samples As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "TargetModule", "samples"))
    Private Shared ReadOnly Mc60 As String = Path.Combine(Samples, "MC_5.00.60.hex")
    Private Shared ReadOnly Mc61 As String = Path.Combine(Samples, "MC_5.00.61.hex")
    Private Shared ReadOnly Udact As String = Path.Combine(Samples, "UDACT_2.10.hex")

    ''' <summary>
    ''' The target module on Device: socat links a pty there and runs the stand-in (or another
    ''' command) behind it; Port in the working folder points at it and the registry describes it
    ''' as a VCP port, as stubs/run-with-target.sh and 006/start.sh do. Dispose unplugs it.
    ''' </summary>
    Private NotInheritable Class StandIn
        Implements IDisposable
        Private ReadOnly _socat As Process

        Public Sub New(ByVal command As String)
            _socat = Process.Start(New ProcessStartInfo("socat", String.Format("PTY,link={0},raw,echo=0 ""EXEC:{1}""", Device, command)) With {.UseShellExecute = False})
            Dim until As DateTime = DateTime.Now.AddSeconds(5)
            While Not File.Exists(Device) AndAlso DateTime.Now < until
                Thread.Sleep(20)
            End While
            Process.Start("ln", "-sfn " & Device & " " & Port).WaitForExit()
            Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
                key.SetValue("\Device\VCP0", Device)
            End Using
        End Sub

        Public Shared Function Target(ByVal ParamArray args As String()) As StandIn
            Return New StandIn(("mono " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TargetModule.exe") & " " & String.Join(" ", args)).TrimEnd())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Process.Start("kill", _socat.Id.ToString()).WaitForExit()
            _socat.WaitForExit()
        End Sub
    End Class

    Private Shared Sub Click(ByVal f As frmMain, ByVal handler As String, ByVal button As Control)
        Ui.CallMethod(f, handler, button, EventArgs.Empty)
    End Sub

    Private Shared Sub Connect(ByVal f As frmMain)
        f.lblConnect.Text = ""
        f.btnConnect.PerformClick()
        Assert.Equal("Success", f.lblConnect.Text)
    End Sub

    ''' <summary>Answers the next save dialog with path: Mono's dialog form, its file name box and Save.</summary>
    Private Shared Sub OnSaveDialog(ByVal path As String, Optional ByVal suggested As String = ".hex")
        Ui.OnForm(Function(frm) frm.GetType().Name = "DialogForm",
            Sub(frm)
                Dim all As New List(Of Control)
                Dim collect As Action(Of Control) = Sub(c)
                                                        all.Add(c)
                                                        For Each child As Control In c.Controls
                                                            collect(child)
                                                        Next
                                                    End Sub
                collect(frm)
                all.OfType(Of ComboBox)().First(Function(c) c.Text.EndsWith(suggested)).Text = path
                all.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "Save").PerformClick()
            End Sub)
    End Sub

    <Fact>
    Public Sub Ports_TheStandInsPortIsReportedConnectedListedAndRemoved_AutoRunsOnConnect()
        Ui.InProgram(Of TargetModuleTests)(NameOf(PortsBody))
    End Sub

    Private Shared Sub PortsBody()
        Ui.RunProgram(New String() {Mc60},
            Sub(f)
                f.chkAuto.Checked = True
                Using StandIn.Target()
                    Ui.PumpUntil(Function() f.lblVerify.Text = "Skipped")
                    Assert.Contains(Device & " (VCP0) connected", f.rtbOutput.Text)
                    Assert.Equal(Port, CType(Ui.GetField(f, "comm"), clsSerialPort).PortName)
                    Assert.Equal("Success", f.lblProgram.Text)
                    f.rtbOutput.Clear()
                    Click(f, "btnPortRefresh_Click", f.btnPortRefresh)
                    Assert.Contains("ports found, including a VCP port.", f.rtbOutput.Text)
                End Using
                Ui.PumpUntil(Function() f.rtbOutput.Text.Contains(Device & " (VCP0) removed"))
                Assert.Contains(Device & " (VCP0) removed", f.rtbOutput.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Connect_IdentifiesTargetAndBootloader_NoAnswerTimesOut()
        Ui.InProgram(Of TargetModuleTests)(NameOf(ConnectBody))
        Ui.InProgram(Of TargetModuleTests)(NameOf(ConnectTimeoutBody))
    End Sub

    Private Shared Sub ConnectBody()
        Using StandIn.Target("--chip", "DS89C450")
            Ui.RunProgram(New String() {},
                Sub(f)
                    Connect(f)
                    Assert.Contains("DS89C450 Loader V2.1", f.rtbOutput.Text)
                    Dim connected = CType(Ui.GetField(f, "_connectedTarget"), ITarget)
                    Assert.IsType(Of TargetDS89C450)(connected)
                    Assert.Equal(New Version("2.1"), connected.BootloaderVersion)
                    Assert.True(f.btnCheckCRC.Enabled And f.btnErase.Enabled)
                    ' Each click connects again; with "Connect toggles port", a click on the pressed button disconnects.
                    Connect(f)
                    CALVEREX.FirmwareProgrammer.My.MySettings.Default.ToggleConnect = True
                    Connect(f)
                    Assert.Equal("Connected", f.btnConnect.Text)
                    f.btnConnect.PerformClick()
                    CALVEREX.FirmwareProgrammer.My.MySettings.Default.ToggleConnect = False
                    Assert.Equal("Connect", f.btnConnect.Text)
                    Assert.False(CType(Ui.GetField(f, "comm"), clsSerialPort).IsOpen)
                End Sub)
        End Using
    End Sub

    Private Shared Sub ConnectTimeoutBody()
        Using New StandIn("sleep 60")
            Ui.RunProgram(New String() {},
                Sub(f)
                    f.btnConnect.PerformClick()
                    Assert.Contains("Communications timed out", f.rtbOutput.Text)
                    Assert.Contains("Connection failed", f.rtbOutput.Text)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub CheckCRC_OtherFirmwareShowsItsHeader_ThenMatchesAfterProgramming()
        Ui.InProgram(Of TargetModuleTests)(NameOf(CheckCrcBody))
    End Sub

    Private Shared Sub CheckCrcBody()
        Using StandIn.Target("--load", Mc61)
            Ui.RunProgram(New String() {Mc60},
                Sub(f)
                    Connect(f)
                    Click(f, "btnCheckCRC_Click", f.btnCheckCRC)
                    Assert.Contains("Target is already programmed with non-matching firmware.", f.rtbOutput.Text)
                    Assert.Contains("5.00.61", f.rtbOutput.Text)
                    Assert.Contains("(doesn't match open file)", f.rtbOutput.Text)
                    Click(f, "btnErase_Click", f.btnErase)
                    Click(f, "btnProgram_Click", f.btnProgram)
                    Click(f, "btnCheckCRC_Click", f.btnCheckCRC)
                    Assert.Equal("Matched", f.lblCheckCRC.Text)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Erase_LeavesTheBlankCRC_OtherwiseFails()
        Ui.InProgram(Of TargetModuleTests)(NameOf(EraseBody))
        Ui.InProgram(Of TargetModuleTests)(NameOf(EraseFailsBody))
    End Sub

    Private Shared Sub EraseBody()
        Using StandIn.Target("--load", Mc61)
            Ui.RunProgram(New String() {Mc60},
                Sub(f)
                    Connect(f)
                    Click(f, "btnErase_Click", f.btnErase)
                    Assert.Equal("Success", f.lblErase.Text)
                    Assert.Contains("Erased", f.rtbOutput.Text)
                End Sub)
        End Using
    End Sub

    Private Shared Sub EraseFailsBody()
        ' A bootloader of the old layout keeps 0x00B7-0x00B9 in the CRC: not the blank value of 5.00.60.
        Using StandIn.Target("--layout", "old")
            Ui.RunProgram(New String() {Mc60},
                Sub(f)
                    Connect(f)
                    Click(f, "btnErase_Click", f.btnErase)
                    Assert.Equal("", f.lblErase.Text)
                    Assert.Contains("Erase failed (target CRC = FB92)", f.rtbOutput.Text)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Program_EveryRecordAnswered_ProtectedAddressListedAsError()
        Ui.InProgram(Of TargetModuleTests)(NameOf(ProgramBody))
    End Sub

    Private Shared Sub ProgramBody()
        Using StandIn.Target()
            Ui.RunProgram(New String() {Path.Combine(Samples, "MC_5.00.60_protected.hex")},
                Sub(f)
                    Connect(f)
                    Click(f, "btnErase_Click", f.btnErase)
                    Click(f, "btnProgram_Click", f.btnProgram)
                    Assert.Equal("Success", f.lblProgram.Text)
                    Assert.Contains("Program successful (CRC = E193)", f.rtbOutput.Text)
                    Assert.Equal(272, CInt(Ui.GetField(f, "_numPacketsReceived")))
                    Assert.Contains("Attempt to access protected address", f.rtbOutput.Text)
                    Assert.Contains("Record address range: 00AB-00BA", f.rtbOutput.Text)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Verify_SucceedsOnTheSameFirmware_ReportsOtherData()
        Ui.InProgram(Of TargetModuleTests)(NameOf(VerifyBody))
        Ui.InProgram(Of TargetModuleTests)(NameOf(VerifyMismatchBody))
    End Sub

    Private Shared Sub VerifyBody()
        Using StandIn.Target("--chip", "DS89C450", "--load", Udact)
            Ui.RunProgram(New String() {Udact},
                Sub(f)
                    Connect(f)
                    Click(f, "btnVerify_Click", f.btnVerify)
                    Assert.Equal("Success", f.lblVerify.Text)
                    Assert.Contains("Verify successful (CRC = 707E)", f.rtbOutput.Text)
                End Sub)
        End Using
    End Sub

    Private Shared Sub VerifyMismatchBody()
        Using StandIn.Target("--chip", "DS89C450", "--load", Mc61)
            Ui.RunProgram(New String() {Udact},
                Sub(f)
                    Connect(f)
                    Click(f, "btnVerify_Click", f.btnVerify)
                    Assert.Equal("Failed", f.lblVerify.Text)
                    Assert.Contains("Verify error", f.rtbOutput.Text)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Start_RunsTheTargetsProgramAndShowsItsOutput_Stop()
        Ui.InProgram(Of TargetModuleTests)(NameOf(StartBody))
    End Sub

    Private Shared Sub StartBody()
        Using StandIn.Target("--load", Mc60)
            Ui.RunProgram(New String() {Mc60},
                Sub(f)
                    Connect(f)
                    Click(f, "btnStart_Click", f.btnStart)
                    Ui.PumpUntil(Function() f.rtbOutput.Text.Contains("running"))
                    Assert.Contains("MC Firmware v5.00.60 Built Jan 15 2020 10:00:00 running", f.rtbOutput.Text)
                    Assert.Equal("Stop", f.btnStart.Text)
                    Click(f, "btnStart_Click", f.btnStart)
                    Assert.Equal("Start", f.btnStart.Text)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub ReadSave_SavesTheTargetAsHexThatLoadsWithTheSameCRC()
        Ui.InProgram(Of TargetModuleTests)(NameOf(ReadBody))
    End Sub

    Private Shared Sub ReadBody()
        Dim saved = Path.Combine(Path.GetTempPath(), "fp-read-test.hex")
        File.Delete(saved)
        Using StandIn.Target("--chip", "DS89C450", "--load", Udact)
            Ui.RunProgram(New String() {Udact},
                Sub(f)
                    Connect(f)
                    OnSaveDialog(saved)
                    Click(f, "btnRead_Click", f.btnRead)
                    Assert.Contains("CRC matches: 707E", f.rtbOutput.Text)
                    Assert.Contains("Data saved to " & saved, f.rtbOutput.Text)
                    Assert.Equal("Success", f.lblRead.Text)
                End Sub)
        End Using
        Assert.Equal(File.ReadAllLines(Udact).Length, File.ReadAllLines(saved).Length)
    End Sub

    <Fact>
    Public Sub Auto_SkipsWhenTheCRCMatches()
        Ui.InProgram(Of TargetModuleTests)(NameOf(AutoBody))
    End Sub

    Private Shared Sub AutoBody()
        Using StandIn.Target("--load", Mc60)
            Ui.RunProgram(New String() {Mc60},
                Sub(f)
                    Click(f, "btnAuto_Click", f.btnAuto)
                    Assert.Equal("Success", f.lblConnect.Text)
                    Assert.Equal("Matched", f.lblCheckCRC.Text)
                    Assert.Equal("Skipped", f.lblErase.Text)
                    Assert.Equal("Skipped", f.lblProgram.Text)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Escape_CancelsARunningProgramming()
        Ui.InProgram(Of TargetModuleTests)(NameOf(EscapeBody))
    End Sub

    Private Shared Sub EscapeBody()
        ' At 1200 baud the target's answers take seconds, so Esc comes while they are awaited.
        Using StandIn.Target("--baud", "1200")
            Ui.RunProgram(New String() {Mc60},
                Sub(f)
                    Connect(f)
                    Click(f, "btnErase_Click", f.btnErase)
                    Dim esc As New System.Windows.Forms.Timer With {.Interval = 1000}
                    AddHandler esc.Tick, Sub()
                                             esc.Stop()
                                             Ui.CallMethod(f, "frmMain_KeyDown", f, New KeyEventArgs(Keys.Escape))
                                         End Sub
                    esc.Start()
                    Click(f, "btnProgram_Click", f.btnProgram)
                    Assert.Contains("Aborting...", f.rtbOutput.Text)
                    Assert.NotEqual("Success", f.lblProgram.Text)
                    Assert.DoesNotContain("Program successful", f.rtbOutput.Text)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Terminal_KeystrokesReachTheDevice_RepliesShownAndCapturedWhereBrowsedTo_CaptureOffAndDelete()
        Ui.InProgram(Of TargetModuleTests)(NameOf(TerminalBody))
    End Sub

    Private Shared Sub TerminalBody()
        Using StandIn.Target()
            Ui.RunProgram(New String() {Mc60},
                Sub(f)
                    f.tabPages.SelectedTab = f.tabTerminal
                    Dim comm = CType(Ui.GetField(f, "comm"), clsSerialPort)
                    Dim capture = Path.Combine(Path.GetTempPath(), "fp-capture-test.txt")
                    OnSaveDialog(capture, "SerialCapture.txt")
                    Click(f, "btnTerminalFileCaptureBrowser_Click", f.btnTerminalFileCaptureBrowse)
                    Assert.Equal(capture, comm.SerialFileLog.Filename)
                    f.ctlCommPort.btnOpen.Checked = True
                    Ui.CallMethod(f.ctlCommPort, "btnOpen_Click", f.ctlCommPort.btnOpen, EventArgs.Empty)
                    Assert.True(comm.IsOpen)
                    For Each key As Char In "C" & vbCr
                        Ui.CallMethod(f, "frmMain_KeyPress", f, New KeyPressEventArgs(key))
                    Next
                    Ui.PumpUntil(Function() f.rtbOutput.Text.Contains("CRC = 858C"))
                    Assert.Contains("CRC = 858C", f.rtbOutput.Text)
                    ' After a hex write with an odd digit count, Normal mode still sends. Replies show as hex.
                    comm.TransmissionMode = clsSerialPort.TransmissionType.Hex
                    comm.WriteData("4")
                    comm.TransmissionMode = clsSerialPort.TransmissionType.Normal
                    comm.WriteData("C" & vbCr)
                    Ui.PumpUntil(Function() f.rtbOutput.Text.Contains("43 52 43 20 3D 20 38 35 38 43"))
                    Assert.Contains("43 52 43 20 3D 20 38 35 38 43", f.rtbOutput.Text)
                    f.rdoTerminalFileCaptureOff.Checked = True
                    Assert.Contains("CRC = 858C", File.ReadAllText(capture))
                    Assert.Contains("Capturing to file is OFF", f.rtbOutput.Text)
                    Click(f, "btnTerminalCaptureDelete_Click", f.btnTerminalCaptureDelete)
                    Assert.False(File.Exists(capture))
                End Sub)
        End Using
    End Sub

End Class
