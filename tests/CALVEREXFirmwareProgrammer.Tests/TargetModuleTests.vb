Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Threading
Imports CALVEREX.FirmwareProgrammer
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords

''' <summary>
''' The jobs of the programming tab and the terminal, run against the target-module stand-in
''' (stubs/TargetModule) behind a socat pseudo-terminal, through 006's clsSerialPort, PortWatcher,
''' targets, ChipLoader and frmMain.SendAndWait. Needs socat; the project preloads the pty shim.
''' </summary>
<Collection("TargetModule")>
Public Class TargetModuleTests

    Private Const Device As String = "/dev/ttyUSB_COM96"
    Private Shared ReadOnly Samples As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "TargetModule", "samples")
    Private ReadOnly _rtb As New RichTextBox()

    Shared Sub New()
        AbortService.CreateRegistry("UserCancel")    ' as Startup does before the window opens
    End Sub

    ''' <summary>
    ''' The target module on Device: socat links a pty there and runs the stand-in (or another
    ''' command) behind it; COM96 in the working folder points at it, as stubs/run-with-target.sh does.
    ''' </summary>
    Private NotInheritable Class StandIn
        Implements IDisposable
        Private ReadOnly _socat As Process

        Public Sub New(ByVal command As String)
            _socat = Process.Start(New ProcessStartInfo("socat", String.Format("PTY,link={0},raw,echo=0 ""EXEC:{1}""", Device, command)) With {.UseShellExecute = False})
            WaitFor(Function() File.Exists(Device))
            Process.Start("ln", "-sfn " & Device & " COM96").WaitForExit()
        End Sub

        Public Shared Function Target(ByVal ParamArray args As String()) As StandIn
            Return New StandIn("mono " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TargetModule.exe") & (" " & String.Join(" ", args)).TrimEnd())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Process.Start("kill", _socat.Id.ToString()).WaitForExit()
            _socat.WaitForExit()
        End Sub
    End Class

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal ms As Integer = 5000)
        Dim until As DateTime = DateTime.Now.AddMilliseconds(ms)
        While Not condition() AndAlso DateTime.Now < until
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    Private Shared Function Sample(ByVal name As String) As String
        Return Path.GetFullPath(Path.Combine(Samples, name))
    End Function

    ''' <summary>The port as frmMain sets it up (frmMain_Load, SetPortDefaults, ReOpenPort).</summary>
    Private Function OpenPort() As clsSerialPort
        Dim comm As New clsSerialPort(Device, New DisplayBox(_rtb))
        comm.BaudRate = "38400"
        comm.Parity = IO.Ports.Parity.None.ToString
        comm.StopBits = IO.Ports.StopBits.One.ToString
        comm.DataBits = "8"
        comm.Handshake = IO.Ports.Handshake.None.ToString
        comm.EnableOnComm = True
        comm.ReadMethod = clsSerialPort.ReadType.Bytes
        comm.PortName = Device & " (VCP0)"
        comm.Open()
        Assert.True(comm.IsOpen, _rtb.Text)
        Return comm
    End Function

    ''' <summary>frmMain's communication routines on the given port, without the window.</summary>
    Private Shared Function Programmer(ByVal comm As clsSerialPort) As frmMain
        Dim main As frmMain = CType(FormatterServices.GetUninitializedObject(GetType(frmMain)), frmMain)
        GC.SuppressFinalize(main)
        GetType(frmMain).GetField("comm", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(main, comm)
        GetType(frmMain).GetField("_box", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, comm.DisplayBox)
        Return main
    End Function

    ''' <summary>Loads a HEX file as the program does and gives its target.</summary>
    Private Function LoadFile(ByVal name As String, ByRef hexfile As clsIntelHexFile) As ITarget
        Using loader As New ChipLoader(New DisplayBox(_rtb))
            loader.Load(Sample(name))
            GetType(ChipLoader).GetMethod("DisplayInfo", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, Type.EmptyTypes, Nothing).Invoke(loader, Nothing)
            hexfile = loader.Hexfile
            Return loader.Target
        End Using
    End Function

    ''' <summary>Sends L or V and then each record of the file; gives the target's answers in order.</summary>
    Private Shared Function SendRecords(ByVal main As frmMain, ByVal comm As clsSerialPort, ByVal command As Command, ByVal file As String) As List(Of String)
        Dim answers As New List(Of String)
        Dim records As New List(Of String)(IO.File.ReadAllLines(file))
        Assert.NotEqual("", main.SendAndWait(command))
        ' like frmMain.ReceiveByte: each answer character that is not blank or the prompt
        Dim receive As clsSerialPort.DataReceivedEventHandler =
            Sub(s, e)
                SyncLock answers
                    For Each c As Char In e.Data
                        If c.ToString.Trim <> "" AndAlso c <> ">"c Then answers.Add(c.ToString)
                    Next
                End SyncLock
            End Sub
        AddHandler comm.DataReceived, receive
        For Each record As String In records
            comm.WriteData(record & vbCrLf)
        Next
        WaitFor(Function() answers.Count >= records.Count)
        RemoveHandler comm.DataReceived, receive
        Return answers
    End Function

    <Fact>
    Public Sub Ports_TheStandInsPortIsListedWatchedAndAccepted()
        Dim watcher As New PortWatcher()
        watcher.Stop()
        Dim connected As New List(Of String), removed As New List(Of String)
        AddHandler watcher.PortConnected, Sub(s, e) connected.Add(e.Data)
        AddHandler watcher.PortDisconnected, Sub(s, e) removed.Add(e.Data)
        watcher.CheckForPortName(Nothing, EventArgs.Empty)
        Using StandIn.Target()
            watcher.CheckForPortName(Nothing, EventArgs.Empty)
            Assert.Contains(Device & " (VCP0)", String.Join(",", connected))
            Dim ports As New ComboBox()
            clsSerialPort.SetPortNameValues(ports, "VCP")
            Dim comm As New clsSerialPort(New DisplayBox(_rtb))
            comm.PortName = ports.SelectedItem.ToString()
            Assert.Equal("COM96", comm.PortName)
        End Using
        watcher.CheckForPortName(Nothing, EventArgs.Empty)
        Assert.Contains(Device & " (VCP0)", removed)
    End Sub

    <Fact>
    Public Sub Connect_IdentifiesTheTargetAndItsBootloader_OrTimesOut()
        Using StandIn.Target("--chip", "DS89C450")
            Dim comm As clsSerialPort = OpenPort()
            Dim reply As String = Programmer(comm).SendAndWait(Convert.ToChar(3), ".*(\w)+.*\>.*", "(\s|.)*", 1000, True)
            comm.Close()
            Dim found As ITarget = Nothing
            For Each t As ITarget In TargetCollection.GetAll()
                If t.IsConnectSuccessful(reply) Then found = t
            Next
            Assert.IsType(Of TargetDS89C450)(found)
            found.SetBootloaderVersion(reply)
            Assert.Equal(New Version("2.1"), found.BootloaderVersion)
        End Using
        Using New StandIn("sleep 30")
            Dim comm As clsSerialPort = OpenPort()
            Assert.Equal("", Programmer(comm).SendAndWait(Convert.ToChar(3), ".*(\w)+.*\>.*", "(\s|.)*", 1000, False))
            comm.Close()
            Assert.Contains("Communications timed out", _rtb.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CheckCRC_BlankMatchingAndOtherFirmware()
        Dim hexfile As clsIntelHexFile = Nothing
        Dim target As ITarget = LoadFile("MC_5.00.60.hex", hexfile)
        Using StandIn.Target()
            Dim comm As clsSerialPort = OpenPort()
            Dim blank As String = Programmer(comm).SendAndWait(target.GetCheckCRCCommand())
            comm.Close()
            Assert.True(target.IsErasedCRC(blank), blank & " " & target.BlankCheckValue)
        End Using
        Using StandIn.Target("--load", Sample("MC_5.00.60.hex"))
            Dim comm As clsSerialPort = OpenPort()
            Assert.True(target.IsCRCMatch(Programmer(comm).SendAndWait(target.GetCheckCRCCommand()), hexfile.Crc, hexfile.Checksum))
            comm.Close()
        End Using
        Using StandIn.Target("--load", Sample("MC_5.00.61.hex"))
            Dim comm As clsSerialPort = OpenPort()
            Dim reply As String = Programmer(comm).SendAndWait(target.GetCheckCRCCommand())
            comm.Close()
            Assert.True(target.IsCheckCRCSuccessful(reply))
            Assert.False(target.IsCRCMatch(reply, hexfile.Crc, hexfile.Checksum))
        End Using
    End Sub

    <Fact>
    Public Sub Erase_LeavesTheBlankCRC()
        Dim hexfile As clsIntelHexFile = Nothing
        Dim target As ITarget = LoadFile("UDACT_2.10.hex", hexfile)
        Using StandIn.Target("--chip", "DS89C450", "--load", Sample("UDACT_2.10.hex"))
            Dim comm As clsSerialPort = OpenPort()
            Dim main As frmMain = Programmer(comm)
            Assert.False(target.IsErasedCRC(main.SendAndWait(target.GetCheckCRCCommand())))
            main.SendAndWait(target.GetEraseCommand())
            Assert.True(target.IsErasedCRC(main.SendAndWait(target.GetCheckCRCCommand())))
            comm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Program_EveryRecordAnsweredAndTheCRCMatches_ProtectedRecordIsAnError()
        Dim hexfile As clsIntelHexFile = Nothing
        Dim target As ITarget = LoadFile("MC_5.00.60_protected.hex", hexfile)
        Using StandIn.Target()
            Dim comm As clsSerialPort = OpenPort()
            Dim main As frmMain = Programmer(comm)
            Dim answers As List(Of String) = SendRecords(main, comm, target.GetProgramCommand(), hexfile.FileName)
            Dim crc As String = main.SendAndWait(target.GetCheckCRCCommand())
            comm.Close()
            Dim lines As String() = File.ReadAllLines(hexfile.FileName)
            Assert.Equal(lines.Length, answers.Count)
            For i As Integer = 0 To lines.Length - 1
                Dim status As HexRecordStatus = target.GetHexRecordResponse(lines(i).Substring(7, 2), answers(i)).Status
                Assert.Equal(If(lines(i).StartsWith(":0F00AB"), HexRecordStatus.Error, HexRecordStatus.Ok), status)
            Next
            Assert.True(target.IsCRCMatch(crc, hexfile.Crc, hexfile.Checksum), crc)
        End Using
    End Sub

    <Fact>
    Public Sub Verify_SucceedsOnTheSameFirmwareAndReportsOtherData()
        Dim hexfile As clsIntelHexFile = Nothing
        Dim target As ITarget = LoadFile("UDACT_2.10.hex", hexfile)
        Using StandIn.Target("--chip", "DS89C450", "--load", Sample("UDACT_2.10.hex"))
            Dim comm As clsSerialPort = OpenPort()
            Dim answers As List(Of String) = SendRecords(Programmer(comm), comm, target.GetVerifyCommand(), hexfile.FileName)
            comm.Close()
            Assert.All(answers, Sub(a) Assert.Equal(HexRecordStatus.Ok, target.GetHexRecordResponse("00", a).Status))
        End Using
        Using StandIn.Target("--chip", "DS89C450")
            Dim comm As clsSerialPort = OpenPort()
            Dim answers As List(Of String) = SendRecords(Programmer(comm), comm, target.GetVerifyCommand(), hexfile.FileName)
            comm.Close()
            Assert.Contains("V", answers)
            Assert.Equal("Verify error", target.GetHexRecordResponse("00", "V").Message)
        End Using
    End Sub

    <Fact>
    Public Sub Start_RunsTheTargetsProgramAndShowsItsOutput()
        Dim hexfile As clsIntelHexFile = Nothing
        Dim target As ITarget = LoadFile("MC_5.00.60.hex", hexfile)
        Using StandIn.Target("--load", Sample("MC_5.00.60.hex"))
            Dim comm As clsSerialPort = OpenPort()
            MessageTypes.Incoming.Echo = True   ' as StartRunningTarget does
            Dim cmd As Command = target.GetStartCommand()
            Assert.True(cmd.IsSuccessful(Programmer(comm).SendAndWait(cmd)))
            WaitFor(Function() _rtb.Text.Contains("MC Firmware v5.00.60 Built Jan 15 2020 10:00:00 running"))
            comm.Close()
            Assert.Contains("MC Firmware v5.00.60 Built Jan 15 2020 10:00:00 running", _rtb.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Terminal_KeystrokesReachTheDeviceAndRepliesAreShownAndCaptured()
        Dim capture As String = Path.GetTempFileName()
        File.Delete(capture)
        Using StandIn.Target()
            Dim comm As clsSerialPort = OpenPort()
            comm.TransmissionMode = clsSerialPort.TransmissionType.Text
            MessageTypes.Incoming.Echo = True   ' as the terminal tab does
            If NLog.LogManager.Configuration Is Nothing Then NLog.LogManager.Configuration = New NLog.Config.LoggingConfiguration()
            comm.SerialFileLog = New SerialFileLogger(capture, SerialFileLogger.FileCaptureModes.PlainText)
            comm.CaptureReceivedToFile = True
            For Each key As Char In "C" & vbCr
                comm.WriteData(key)
            Next
            WaitFor(Function() _rtb.Text.Contains("CRC = 858C"))
            comm.CaptureReceivedToFile = False
            comm.Close()
        End Using
        Assert.Contains("CRC = 858C", _rtb.Text)
        Assert.Contains("CRC = 858C", File.ReadAllText(capture))
        File.Delete(capture)
    End Sub

End Class
