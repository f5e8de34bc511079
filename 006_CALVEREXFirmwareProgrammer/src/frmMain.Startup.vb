' Runs the main form's startup and lifecycle work. On load it sets up the output display box,
' creates the serial port object and starts the USB port watcher, then opens any files named on
' the command line. Watcher events for devices whose name contains "VCP" refresh the port list and
' status labels. A connect can start the auto sequence, and removing the open port's device closes
' that port. After the form is first shown, two one-shot Application.Idle handlers run the update
' check and the file-association check. _box is created before comm, which receives it in its
' constructor.
Imports ELLARIO.Utility
Imports ELLARIO.Utility.Serial
Imports ELLARIO.Utility.IO
Imports ELLARIO.Utility.WinForms
Imports CALVEREX.Utility.Crypto
Imports System.Management
Imports System.ComponentModel
Imports ELLARIO.Utility.xml.Ini
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports CALVEREX.FirmwareProgrammer.Logging
Imports CALVEREX.FirmwareProgrammer.CommandLineParser
Imports System.Runtime.InteropServices
Imports ExceptionReporting.ReportGenerators
Imports ExceptionReporting
Imports System.Reflection
Imports ELLARIO.Utility.ApplicationUtility
Imports CALVEREX.CompanyInfo
Imports CALVEREX.About
Imports CALVEREX.FirmwareProgrammer.Devices.Pic

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These shared fields shadow the Visual Basic constants of the same names inside this class.
    ''' vbNewLine is Environment.NewLine here, and it is also used to strip line breaks from
    ''' exception text.
    ''' </summary>
    Private Shared vbNewLine As String = System.Environment.NewLine
    Private Shared vbTab As Char = ControlChars.Tab
    Private Shared MessageTypeBold As New MessageType(Color.Black, FontStyle.Bold)

    ''' <summary>
    ''' The getter latches. Once _isClosing is true it stays true until the setter clears it.
    ''' Otherwise it scans the current call stack and sets the flag when any frame's method name
    ''' equals WMCLOSE, so reading the property from inside that call chain marks the form as
    ''' closing.
    ''' </summary>
    Public Property IsClosing() As Boolean
        Get
            Dim sf As StackFrame
            Dim st As StackTrace

            If _isClosing Then
                Return True
            Else
                st = New StackTrace

                ' Every frame is checked with no early exit, so the result only depends on whether
                ' a match exists.
                For Each sf In st.GetFrames()
                    If sf.GetMethod().Name = WMCLOSE Then
                        _isClosing = True
                    End If
                Next
                Return _isClosing
            End If
        End Get
        Set(ByVal value As Boolean)
            _isClosing = value
        End Set
    End Property

    ''' <summary>
    ''' When DisableUSBWatcher is set, neither the handlers nor Start are applied, so no connect or
    ''' disconnect events reach the form. StopWatchingPorts still calls Stop either way.
    ''' </summary>
    Private Sub StartWatchingPorts()
        If My.Settings.DisableUSBWatcher Then
            ' Don't start the watcher
        Else
            Log.Info("Started watching ports")
            AddHandler _portWatcher.PortConnected, AddressOf OnPortConnected
            AddHandler _portWatcher.PortDisconnected, AddressOf OnPortDisconnected
            _portWatcher.Start()
        End If
    End Sub

    Private Sub StopWatchingPorts()
        _portWatcher.Stop()
        Log.Info("Stopped watching ports")

        ' The handlers are removed after Stop so that no later event reaches the form, and any
        ' error raised during removal is swallowed.
        Try
            RemoveHandler _portWatcher.PortConnected, AddressOf OnPortConnected
            RemoveHandler _portWatcher.PortDisconnected, AddressOf OnPortDisconnected
        Catch
            ' Ignore
        End Try
    End Sub

    ''' <summary>
    ''' Devices whose name lacks "VCP" are ignored. Controls stay disabled while the list is
    ''' rebuilt, and the port name is taken from the selected item, which relies on LoadPortList
    ''' leaving an entry selected.
    ''' </summary>
    Private Sub OnPortConnected(ByVal sender As Object, ByVal e As EventArgs(Of String))

        If e.Data.Contains("VCP") Then
            enableControls(Nothing, False)

            _box.DisplayLinesIfNeeded(1)
            _box.DisplayLine(e.Data & " connected")

            Log.Debug("Port connected: " & e.Data)

            LoadPortList()
            comm.PortName = cboPort.SelectedItem.ToString()
            lblConnect.Text = ""
            lblCheckCRC.Text = ""
            lblErase.Text = ""
            lblProgram.Text = ""
            lblVerify.Text = ""

            enableControls(Nothing, True)
            ' The auto sequence runs through the same handler as the Auto button, only after
            ' controls have been re-enabled.
            If chkAuto.Checked Then
                btnAuto_Click(Me, EventArgs.Empty)
            End If

            ' Share the Comm port
            ctlCommPort.CommPort = comm
        End If

    End Sub

    Private Sub OnPortDisconnected(ByVal sender As Object, ByVal e As EventArgs(Of String))

        If e.Data.Contains("VCP") Then
            enableControls(Nothing, False)
            _box.DisplayLinesIfNeeded(1)
            _box.DisplayLine(e.Data & " removed")
            Log.Debug("USB device disconnected: " & e.Data)

            ' The combo text and the removed device are matched against the open port's name, and
            ' the open port is torn down only when both match. Removing an unrelated VCP device
            ' just refreshes the controls.
            If cboPort.Text.Contains(comm.PortName) AndAlso e.Data.Contains(comm.PortName) Then
                ' The port is closed, the labels are cleared and the connect button is released
                ' before the 500 ms wait and Dispose.
                comm.Close()

                lblConnect.Text = ""
                lblCheckCRC.Text = ""
                lblErase.Text = ""
                lblProgram.Text = ""
                lblVerify.Text = ""

                UnpressConnect()

                Delay(500)
                comm.Dispose()
            End If

            ' This runs whether or not the removed device was the open port, so controls always
            ' come back after a VCP removal.
            enableControls(Nothing, True)
        End If

    End Sub

    Protected Friend Property SelectedPortName() As String
        Get
            ' Reads the combo's selection directly; there is no cached copy of the port name.
            Return cboPort.SelectedItem.ToString
        End Get
        Set(ByVal value As String)
            cboPort.SelectedItem = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the current target
    ''' </summary>
    Public ReadOnly Property Target() As ITarget
        Get
            Return _target
        End Get
    End Property

    ''' <summary>
    ''' Gets the current bootloader target
    ''' </summary>
    Public ReadOnly Property BootloaderTarget() As ITarget
        Get
            Return _bootloaderTarget
        End Get
    End Property

    Public ReadOnly Property DisplayBox() As DisplayBox
        Get
            Return _box
        End Get
    End Property

    ''' <summary>
    ''' The order matters. The display box must exist before comm is constructed with it, and the
    ''' port setup precedes SetControlState so the controls reflect the configured port.
    ''' </summary>
    Protected Friend Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim frm As System.Windows.Forms.Form

        Icon = Company.Icon

        Text = clsAssemblyInfo.Title
        If Startup.RunningInDevMode Then
            Text &= " (dev mode)"
        End If

        ' apply any common settings 
        SetHelpFiles()

        ' re-size form according to user's previous settings
        frm = Me
        ELLARIO.Utility.WinForms.Settings.FormSettingsManager.ApplySettings(frm)

        ' set up terminal mode
        If _box Is Nothing Then
            _box = New DisplayBox(rtbOutput)
            _box.UseCustomFonts = True
        End If

        _box.DisplayLine(Application.ProductName & " v" & clsAssemblyInfo.Version)

        Dim strMessage As String = ""

        DisplayBox.DisplayLineIfNeeded()
        DisplayBox.DisplayLine(MessageTypes.Help, strMessage)

        ' create the serial port 
        Dim strPortNames() As String = System.IO.Ports.SerialPort.GetPortNames
        ' Only the first enumerated port is tried. If opening it throws, a portless object is
        ' created and a warning is shown; in the format, {0} is a newline, {1} is the port name
        ' and {2} is the error message with its line breaks removed.
        If strPortNames.Length > 0 Then
            Dim ex As Exception
            Try
                comm = New clsSerialPort(strPortNames(0), _box)
            Catch ex
                comm = New clsSerialPort(_box)
                Me.DisplayBox.DisplayLine()
                Me.DisplayBox.DisplayLine(MessageTypes.Warning, "The serial port {1} could not be initialized. This may indicate that it is busy." & _
                                         "If you don't intend to use this port, you can ignore this warning.{0}The reported error was '{2}'", _
                                         vbNewLine, strPortNames(0), ex.Message.Replace(vbNewLine, ""))
            End Try

        Else
            comm = New clsSerialPort(_box)
        End If

        comm.EnableOnComm = True

        ' The watcher starts before the initial port list and defaults are loaded, so a device
        ' plugged in during startup also triggers a refresh.
        StartWatchingPorts()
        LoadPortList()
        SetPortDefaults()

        ' Make sure to set the control state 
        SetControlState()

        ' Only allow comm port control the first time 
        bInitialized = True

        ' The bootloader controls are grouped so they can be enabled or disabled as one unit, and
        ' they start disabled.
        grpBootloader = New ControlGroup(New Control() {lblBLProgram, btnBLProgram, _
                lblBLPath, txtBLPath, btnOpenBootloaderUtility, lnkBLDownloadUtility})
        grpBootloader.Enabled = False

        DisplayBox.DisplayLineIfNeeded()
        DisplayBox.DisplayLine(MessageTypes.Success, "Ready")

        ' bring form forward 
        With Me
            ' Restores the window and brings it in front of other windows, since settings applied
            ' above may have left it minimized or behind.
            .WindowState = FormWindowState.Normal
            .Show()
            .Activate()
            .BringToFront()
        End With

        ' show target and blank check info 
        If Startup.RunningInDevMode Then
            DisplayBox.DisplayLine()
            RunBlankCheckTest(New TargetC8051F130())
            RunBlankCheckTest(New TargetDS89C450())
            RunBlankCheckTest(New TargetW77E516())
            RunBlankCheckTest(New TargetW78E54())
            RunBlankCheckTest(New TargetW78E58())
            RunBlankCheckTest(New TargetPic())
        End If

        ' The "filename" option can carry several values, and they are all opened last, once the
        ' port and display are ready.
        Dim fileCmdLineFile As CommandLineOption = CommandLineParser.Options.GetOption("filename")

        If fileCmdLineFile IsNot Nothing Then
            Dim filenames() As String = fileCmdLineFile.MultiValue
            OpenFiles(filenames)

        End If

    End Sub

    ''' <summary>
    ''' Parses RangeA into a RangeSet and subtracts RangeSetB. It shows "(error)" when Difference
    ''' returns Nothing; otherwise each range is printed as a four-digit hex pair joined by commas,
    ''' so 0 to 255 prints as 0000-00FF.
    ''' </summary>
    Private Sub ShowRangeDiff(ByVal RangeA As String, ByVal RangeSetB As RangeSet)
        Dim rA As RangeSet
        Dim rDiff As RangeSet

        rA = New RangeSet(RangeA)

        rDiff = rA.Difference(RangeSetB)

        If rDiff Is Nothing Then
            _box.DisplayLine("(error)")
        Else
            _box.DisplayLine(rDiff.GetRangeString(",", "{0:X4}-{1:X4}"))
        End If
    End Sub

    Private Sub RunBlankCheckTest(ByVal target As ITarget)
        Dim TargetIDMessageType As MessageType
        TargetIDMessageType = New MessageType(MessageTypes.Help.Color, MessageTypes.Help.Family, FontStyle.Bold)
        TargetIDMessageType.Style = FontStyle.Bold

        Dim TerminalMessageType As MessageType
        Dim TerminalMessageTypeAlerted As MessageType

        TerminalMessageType = New MessageType(MessageTypes.Help.Color, Drawing.FontFamily.GenericMonospace)
        TerminalMessageTypeAlerted = New MessageType(MessageTypes.Help.Color, Drawing.FontFamily.GenericMonospace, FontStyle.Bold)

        _box.DisplayLineIfNeeded()
        _box.Display(MessageTypes.Help, "Target info for ")
        _box.DisplayLine(TargetIDMessageType, target.Identifier)

        _box.DisplayLine(TerminalMessageType, target.Chip.GetMemoryMap())

        _box.DisplayLine(TerminalMessageType, "    Blank check value...")

        ' Checksum targets are labelled CHK and all other check types CRC. The value is printed
        ' bold after a tab, followed by the chip's checksum range.
        If target.CheckType = CheckTypes.Checksum Then
            _box.Display(TerminalMessageType, "    CHK:")
        Else
            _box.Display(TerminalMessageType, "    CRC:")
        End If

        _box.Display(TerminalMessageTypeAlerted, vbTab & target.BlankCheckValue)

        _box.DisplayLine(TerminalMessageType, " (" & target.Chip.GetChecksumRangeString() & ")")

        _box.DisplayLine()
    End Sub


    Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Both checks are deferred until the form is visible and the message queue goes idle.
        AddHandler Application.Idle, AddressOf AutoUpdateCheck_ApplicationIdle
        AddHandler Application.Idle, AddressOf FileAssociationsCheck_ApplicationIdle
    End Sub

    Private Sub AutoUpdateCheck_ApplicationIdle(sender As Object, e As EventArgs)
        ' The handler detaches itself first so it runs on the first idle only, even though Idle
        ' fires repeatedly.
        RemoveHandler Application.Idle, AddressOf AutoUpdateCheck_ApplicationIdle

        ' Forcing a daily frequency in dev mode makes the check happen on every run during
        ' testing.
        If Startup.RunningInDevMode Then
            ' Force an update check to make testing easier
            My.Settings.CheckForUpdatesFrequency = UpdateFrequency.Daily
        End If

        ' Subscribing before the check starts ensures that early status events are not missed.
        AddHandler AutoUpdateChecker.AutoUpdaterStatusChanged, AddressOf AutoUpdater_StatusChanged

        ' Now check for updates
        AutoUpdateChecker.CheckForApplicationUpdates()
    End Sub

    Private Sub FileAssociationsCheck_ApplicationIdle(sender As Object, e As EventArgs)
        RemoveHandler Application.Idle, AddressOf FileAssociationsCheck_ApplicationIdle
        ' Check file associations
        Try
            ' Any exception here, such as one caused by missing rights, becomes a message in the
            ' box instead of stopping startup.
            FileAssociations.CheckFileAssociationAndPrompt()
        Catch ex As Exception
            _box.DisplayLine("The .hex file association could not be checked. You may need administrative privileges to change it.")
        End Try
    End Sub


    ''' <summary>
    ''' Every status is logged, and dev mode echoes all of them to the box.
    ''' </summary>
    Private Sub AutoUpdater_StatusChanged(sender As Object, e As EventArgs(Of AutoUpdaterMessage))
        Log.Debug(e.Data.Text)

        If Startup.RunningInDevMode Then
            _box.DisplayLine(e.Data.Text)
        Else

            Select Case e.Data.Status
                ' Visual Basic cases do not fall through. The five empty cases do nothing and
                ' FileInUse exits, so all six statuses show nothing; Checking shows a fixed line,
                ' and every other status shows its own text.
                Case AutoUpdaterDownloadStatus.CheckingFirst24
                Case AutoUpdaterDownloadStatus.CheckingForUpdate
                Case AutoUpdaterDownloadStatus.UpdateAvailable
                Case AutoUpdaterDownloadStatus.DownloadFinishedError
                Case AutoUpdaterDownloadStatus.ApplicationUpdated
                Case AutoUpdaterDownloadStatus.FileInUse
                    Exit Sub

                Case AutoUpdaterDownloadStatus.Checking
                    _box.DisplayLinesIfNeeded(1)
                    _box.DisplayLine("The autoupdater is checking for availble updates.")
                Case Else
                    _box.DisplayLine(e.Data.Text)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Gets the embedded resources for this Assembly
    ''' </summary>
    ''' <returns>An Array Object containing filenames of embedded resources</returns>
    Public Function GetListOfEmbeddedResources() As System.Array
        ' Returns the manifest resource names of the executing assembly, which are the names
        ' GetEmbeddedIcon expects.
        Dim CurrAssembly As [Assembly] = [Assembly].GetExecutingAssembly()
        Return CurrAssembly.GetManifestResourceNames()
    End Function

    ''' <summary>
    ''' Gets an embedded icon from the assembly
    ''' </summary>
    ''' <param name="strName">Name of Icon to retrieve.  Do not use a .ico extension</param>
    ''' <returns>Icon object</returns>
    Public Function GetEmbeddedIcon(ByVal strName As String) As Icon
        Dim _assm As [Assembly] = [Assembly].GetExecutingAssembly()
        ' The prefix is the first dotted segment of the entry point's declaring type. For example,
        ' an entry type Foo.Bar.Program with strName "Main" loads the resource "Foo.Main".
        Dim _namespace As String = _assm.EntryPoint.DeclaringType.FullName()
        _namespace = _namespace.Split(New Char() {"."c})(0)
        Return New Icon(_assm.GetManifestResourceStream(_namespace & "." & strName))
    End Function
End Class
