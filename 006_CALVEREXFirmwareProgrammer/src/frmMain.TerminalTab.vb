' Handles the terminal tab and the end of each queued bootloader shell command for the main form.
' When a command exits, Executor_Exited checks its exit code. A failure shows and logs the output
' and ends the queue, while a success echoes or filters the output and then calls
' RunAShellCommand, so commands run one after another. Switching tabs reconfigures the shared
' serial port `comm`: entering the terminal tab saves the echo setting and switches to text mode
' at the remembered baud rate, and leaving restores the echo setting and sets 38400. The
' capture-file handlers all work on comm.SerialFileLog and finish by refreshing the email and
' delete buttons from whether the capture file exists.
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords
Imports ELLARIO.Utility
Imports CALVEREX.FirmwareProgrammer.Logging
Imports System.Text.RegularExpressions
Imports System.Configuration

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds a record and its record number and the response received after the record has been transfered to the
    ''' programming hardware.
    ''' </summary>
    Private Class Op
        ''' <summary>
        ''' Parsed Intel hex record object
        ''' </summary>
        Public Record As CALVEREX.FirmwareProgrammer.IntelHexRecords.HexRecord
        Public RecordNumber As Integer
        ''' <summary>
        ''' Starts as an empty string rather than Nothing, so it can be compared or concatenated
        ''' before any response has been stored.
        ''' </summary>
        Public Response As String = ""

        Public Sub New(ByVal record As CALVEREX.FirmwareProgrammer.IntelHexRecords.HexRecord, ByVal recordNumber As Integer)
            Me.Record = record
            Me.RecordNumber = recordNumber
        End Sub

    End Class


#Region "Terminal"

#End Region


    'Set by Executor_Exited when a command fails.


#Region "Terminal Tab"

    Delegate Sub InvokeLoadFileDelegate(ByVal fullpath As String)

    ''' <summary>
    ''' Values for ReceiveEchoSetting; entering the terminal tab forces All, and leaving it restores
    ''' the value saved on entry.
    ''' </summary>
    Private Enum EchoSetting
        Selective
        All
        None
    End Enum

#End Region

    ''' <summary>
    ''' A pair of Int32 bounds stored in a tally each time a response is recorded.
    ''' </summary>
    Private Structure StartEnd
        Public Start As Int32
        Public [End] As Int32

        Public Sub New(ByVal start As Int32, ByVal [end] As Int32)
            Me.Start = start
            Me.End = [end]
        End Sub

    End Structure

    ''' <summary>
    ''' Maps each response string to a Tally of StartEnd pairs. MaxItems is copied into a tally only
    ''' when AddResponseCode creates it, so set it before registering codes; changing it later
    ''' leaves existing tallies as they are.
    ''' </summary>
    Private Class ResponseResultTally
        Inherits Dictionary(Of String, Tally(Of StartEnd))
        Public MaxItems As Integer = 5

        Public Sub New()

        End Sub

        Public Sub AddResponseCode(ByVal key As String)
            Dim t As New Tally(Of StartEnd) With {.MaxItems = MaxItems}
            ' Dictionary.Add throws if the key is already registered, so register each response
            ' code once.
            Me.Add(key, t)
        End Sub

        Public Sub AddToTally(ByVal response As String, ByVal start As Int32, ByVal [end] As Int32)
            ' Item throws KeyNotFoundException for a response that was never registered with
            ' AddResponseCode; GetTally has the same requirement.
            Dim tally As Tally(Of StartEnd) = Me.Item(response)
            Dim record As StartEnd = New StartEnd(start, [end])
            tally.Add(record)
        End Sub

        Public Function GetTally(ByVal response As String) As Integer
            Return Me.Item(response).Count
        End Function

    End Class


    ''' <summary>
    ''' Holds whether PIC Programming option is for programming or for verifying.
    ''' </summary>
    Private Enum ProgrammingType
        Program
        Verify
    End Enum

    ''' <summary>
    ''' Holds the current state of programming, either Working, Idle, or Cancel.
    ''' </summary>
    Private Enum ProgrammingState
        Idle
        Working
        Cancel
    End Enum

    Public Sub Executor_Exited(ByVal sender As Object, ByVal e As EventArgs)
        ' Detaches itself, so this handler runs once for each time it is attached to the process.
        RemoveHandler _process.Exited, AddressOf Executor_Exited
        Dim command As ShellCommand
        Dim errorOutput As String
        Dim standardOutput As String = ""
        errorOutput = ""
        command = _process.Command
        Dim displayText As String
        Dim incoming As MessageType
        ' Success is judged against the command's own SuccessExitCode rather than zero.
        If _process.ExitCode <> command.SuccessExitCode Then
            _bootloaderFailures += 1
            _showBootloaderHelp = True
            ' Lets pending window messages be processed before the warning text is written.
            Application.DoEvents()
            _box.DisplayLine(MessageTypes.Warning, "Command finished with exit code " & CStr(_process.ExitCode) & " (failed)")
            _box.StartBulletPoints()
            errorOutput = ShellExecutor.RemoveBlankLines(_process.GetStandardErrorString())
            standardOutput = ShellExecutor.RemoveBlankLines(_process.GetStandardOutputString())
            If errorOutput <> "" OrElse standardOutput <> "" Then
                ' Argument {0} is the line break, {1} the command message and {2} the error output
                ' followed by the standard output; the log entry is written only when there is
                ' some output.
                Log.Warn("{1}...{2}{0}Path: {3}{0}Args: {4}", vbCrLf, command.Message, errorOutput & standardOutput, command.Path, command.Arguments)
            End If
            If errorOutput <> "" Then _box.DisplayLine(MessageTypes.Warning, errorOutput)
            If standardOutput <> "" Then _box.DisplayLine(MessageTypes.Warning, standardOutput)
            _box.EndBulletPoints()
            ' A failure stops the queue here, so the remaining commands are not run.
            EndShellCommandQueue()
        Else
            ' The raw output is kept for the log, and a copy with blank lines removed is used for
            ' display.
            standardOutput = _process.GetStandardOutputString()
            displayText = ShellExecutor.RemoveBlankLines(standardOutput)
            If tbrEcho_BootloaderCommands.Checked Then
                incoming = New MessageType(MessageTypes.Incoming)
                _box.DisplayLine(incoming, "Command finished with exit code " & CStr(_process.ExitCode) & " (success)")
                If displayText <> "" Then
                    _box.StartBulletPoints()
                    _box.DisplayLine(incoming, displayText)
                    _box.EndBulletPoints()
                End If
            End If
            If command.DisplayPattern <> "" Then
                ' Only the first regex match is kept. For example, pattern "Version \d+" on
                ' "Bootloader Version 3 ready" leaves "Version 3". With no match the value is
                ' empty, nothing is shown, and only that empty text is logged before the raw
                ' output.
                displayText = Regex.Match(displayText, command.DisplayPattern).Value
                If displayText <> "" Then
                    _box.StartBulletPoints()
                    _box.DisplayLine(displayText)
                    _box.EndBulletPoints()
                End If
            End If
            If tbrEcho_BootloaderCommands.Checked Then _box.DisplayLine()
            Log.Info(command.Message & "... " & displayText & vbCrLf & standardOutput)
            ' On success, control moves to the next queued command.
            RunAShellCommand()
        End If
    End Sub

    Private Sub btnOptions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOptions.Click
        ' The setting is read before and after the dialog, so the port watcher is started or
        ' stopped only when the user actually changed it.
        Dim wasDisabled As Boolean = My.Settings.DisableUSBWatcher
        My.Forms.frmOptions.ShowDialog(Me)
        Dim isDisabled As Boolean = My.Settings.DisableUSBWatcher
        If wasDisabled <> isDisabled Then
            If isDisabled Then
                StopWatchingPorts()
            Else
                StartWatchingPorts()
            End If
        End If
    End Sub

    Private Sub mnuViewLog_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuViewLog.Click
        Try
            Log.ShowDataGridView()
        Catch ex As Exception
            Dim msg As String = "The log viewer could not be opened." & vbCrLf & vbCrLf & "The 'Email log' option attaches the log as an XML file to the email. " & vbCrLf & "Then you can either send the email or detach and view the XML attachment."
            MessageBox.Show(msg, "Error opening log viewer", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub mnuEmailLogFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuEmailLogFile.Click
        Log.EmailLogFile()
    End Sub

    Private Sub tabPages_Selected(ByVal sender As Object, ByVal e As TabControlEventArgs) Handles tabPages.Selected
        ' On the first tab change there is no previous tab yet, so the Program tab is treated as
        ' the old one.
        If _currentTab Is Nothing Then _currentTab = tabProgram
        If e.TabPage Is _currentTab Then Return
        Dim newTab As TabPage
        Dim oldTab As TabPage = _currentTab
        newTab = e.TabPage
        _currentTab = e.TabPage
        If newTab Is tabTerminal Then
            ' Saved here and restored when the user leaves the terminal tab.
            _oldEchoReceive = ReceiveEchoSetting
            ' With no port selected, the terminal control is initialized without a port and an
            ' error explains where to choose one.
            If cboPort.SelectedItem Is Nothing Then
                ctlCommPort.Initialize(Me, _box, Nothing)
                _box.DisplayLineIfNeeded()
                _box.Display(MessageTypes.Error, "You need to select a port in the Programming tab.")
            Else
                ' The port is closed before its baud rate and transmission mode are changed.
                If comm.IsOpen Then comm.Close()
                ReceiveEchoSetting = EchoSetting.All
                comm.EchoTransmit = True
                comm.TransmissionMode = clsSerialPort.TransmissionType.Text
                ' Baud rate priority: the rate last used in the terminal, then the module's
                ' diagnostic rate, otherwise the current setting is left unchanged.
                If _oldTerminalBaud IsNot Nothing Then
                    comm.BaudRate = CommPortControl.ConvertBaudRate(_oldTerminalBaud).ToString()
                ElseIf _module IsNot Nothing Then
                    comm.BaudRate = CommPortControl.ConvertBaudRate(_module.DiagnosticBaudRate).ToString()
                End If
                ctlCommPort.Initialize(Me, _box, comm)
            End If
            ' Makes sure each radio pair has one option checked, defaulting to On, before the
            ' capture flag is read from it.
            If Not rdoKeyStrokeCaptureOn.Checked And Not rdoKeyStrokeCaptureOff.Checked Then rdoKeyStrokeCaptureOn.Checked = True
            If Not rdoTerminalFileCaptureOn.Checked And Not rdoTerminalFileCaptureOff.Checked Then rdoTerminalFileCaptureOn.Checked = True
            comm.CaptureReceivedToFile = rdoTerminalFileCaptureOn.Checked
        ElseIf newTab Is tabPic Then
            GuardPicController()
            ' The PIC controller gets the current target each time its tab is opened.
            _picController.Target = _target
        End If
        If oldTab Is tabTerminal AndAlso newTab IsNot tabTerminal Then
            If comm.IsOpen Then comm.Close()
            ReceiveEchoSetting = _oldEchoReceive
            ' Remembered so that the next visit to the terminal restores the same rate.
            _oldTerminalBaud = ctlCommPort.BaudRate
            ' Other tabs always get 38400 baud with file capture turned off.
            comm.BaudRate = "38400"
            comm.CaptureReceivedToFile = False
        End If
    End Sub

    Private Sub linkHelpTerminalMode_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles linkHelpTerminalMode.LinkClicked
        Help.ShowHelp(Nothing, hlp.HelpNamespace, "ar01s07.html")
    End Sub

    Private Sub rdoKeyStrokeCaptureOn_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rdoKeyStrokeCaptureOn.CheckedChanged
        ' Skips the message while the form is still initializing, when setting the radio buttons
        ' would otherwise print status text.
        If Not bInitialized Then Return
        _box.DisplayLineIfNeeded()
        If rdoKeyStrokeCaptureOn.Checked Then
            _box.DisplayLine("Keystroke capturing is ON")
            lblKeyStrokeInstruction.Visible = True
        Else
            _box.DisplayLine("Keystroke capturing is OFF")
            lblKeyStrokeInstruction.Visible = False
        End If
    End Sub

    Private Sub rdoTerminalFileCaptureOn_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rdoTerminalFileCaptureOn.CheckedChanged
        If Not bInitialized Then Return
        _box.DisplayLineIfNeeded()
        comm.CaptureReceivedToFile = rdoTerminalFileCaptureOn.Checked
        If rdoTerminalFileCaptureOn.Checked Then
            _box.DisplayLine("Capturing to file is ON")
            ' Assumes SerialFileLog is already set whenever capture is switched on.
            _box.DisplayLine("Capturing to: " & comm.SerialFileLog.Filename)
        Else
            _box.DisplayLine("Capturing to file is OFF")
        End If
        UpdateTerminalFileCaptureButtons()
    End Sub

    Private Sub UpdateTerminalFileCaptureButtons()
        Dim fileExists As Boolean = False
        ' With no logger or no file on disk, both email and delete stay disabled.
        If comm.SerialFileLog IsNot Nothing Then fileExists = IO.File.Exists(comm.SerialFileLog.Filename)
        btnTerminalEmailCaptureFile.Enabled = fileExists
        btnTerminalCaptureDelete.Enabled = fileExists
    End Sub

    Private Sub btnTerminalFileCaptureBrowser_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTerminalFileCaptureBrowse.Click
        Dim dlg As New SaveFileDialog()
        With dlg
            .Title = "Set capture file"
            .DefaultExt = ".txt"
            If comm.SerialFileLog IsNot Nothing Then .InitialDirectory = IO.Path.GetDirectoryName(comm.SerialFileLog.Filename)
            .FileName = "SerialCapture.txt"
            .Filter = "Text files (*.txt)|*.txt"
            ' Allows naming a capture file that does not exist yet; only its folder has to exist.
            .CheckFileExists = False
            .CheckPathExists = True
            If .ShowDialog(Me) = DialogResult.Cancel Then Return
            ' The logger is created in plain-text mode the first time a file is chosen; afterwards
            ' only its file name changes.
            If comm.SerialFileLog Is Nothing Then
                comm.SerialFileLog = New SerialFileLogger(dlg.FileName, SerialFileLogger.FileCaptureModes.PlainText)
            Else
                comm.SerialFileLog.Filename = .FileName
            End If
            txtTerminalFileCaptureFilename.Text = .FileName
            _box.DisplayLineIfNeeded()
            _box.DisplayLine("Changed serial capture file: " & .FileName)
        End With
        UpdateTerminalFileCaptureButtons()
    End Sub

    Private Sub btnTerminalEmailCaptureFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTerminalEmailCaptureFile.Click
        If comm.SerialFileLog Is Nothing Then Return
        comm.SerialFileLog.Email()
        _box.DisplayLineIfNeeded()
        _box.DisplayLine("Opening email to send capture file. The capture file is attached to the email.")
        UpdateTerminalFileCaptureButtons()
    End Sub

    Private Sub btnTerminalCaptureDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTerminalCaptureDelete.Click
        If comm.SerialFileLog Is Nothing Then Return
        Dim captureFile As New IO.FileInfo(comm.SerialFileLog.Filename)
        Dim deleted As Boolean = False
        Try
            If captureFile.Exists Then captureFile.Delete()
            ' Refresh re-reads the file state, so deleted is true only if the file is gone
            ' afterwards, including when it never existed. Any exception leaves deleted False and
            ' shows the "could not be deleted" message.
            captureFile.Refresh()
            deleted = Not captureFile.Exists
        Catch ex As Exception
        End Try
        If deleted Then
            _box.DisplayLine("The capture file was deleted.")
        Else
            _box.DisplayLine("The capture file could not be deleted.")
        End If
        UpdateTerminalFileCaptureButtons()
    End Sub

    Private Sub txtTerminalFileCaptureFilename_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtTerminalFileCaptureFilename.TextChanged
        ' The tooltip shows the full path, which may be too long for the text box.
        ToolTip1.SetToolTip(txtTerminalFileCaptureFilename, txtTerminalFileCaptureFilename.Text)
    End Sub

End Class
