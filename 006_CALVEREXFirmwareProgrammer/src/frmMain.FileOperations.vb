' Holds the main form's port setup, startup control state, shutdown, automatic programming
' sequence and hex-file opening. Opening a file flows from a button or PerformAuto through
' btnOpenFile_Click, OpenFiles and OpenFile, which vets each path with the user, into LoadFile.
' LoadFile parses the file with a ChipLoader and stores the result in the shared fields _target,
' _hexfile, _bootloaderFile and _module. PerformAuto chains the connect, CRC, erase, program,
' verify and start handlers, and reads each step's outcome back from its status label text. The
' status labels and FileStatus values are therefore the shared state every step checks, so
' changing the label strings changes the control flow.
#Region "Imports"
Imports System.IO.Ports
Imports CALVEREX.FirmwareProgrammer.System
Imports System.ComponentModel
Imports System.Threading.Timer
Imports System.Timers
Imports System.Management
Imports System.IO
Imports System.Runtime.CompilerServices
Imports CALVEREX.FirmwareProgrammer.Logging
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords
Imports ELLARIO.Utility.GUI
Imports ELLARIO.Utility.HexString
Imports ELLARIO.Utility.Comm
Imports ELLARIO.Utility.GUI.SerialMonitor
Imports ELLARIO.Utility.GUI.SerialMonitor.MessageType
#End Region

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Form operations"

    ''' <summary>
    ''' Fixes the serial settings at 38400 baud, 8 data bits, no parity, one stop bit and no
    ''' handshake. All of them are passed as strings, so the enum values are turned into their names
    ''' with ToString.
    ''' </summary>
    Private Sub SetPortDefaults()

        With comm
            .BaudRate = "38400"
            .Parity = IO.Ports.Parity.None.ToString
            .StopBits = IO.Ports.StopBits.One.ToString
            .DataBits = "8"
            .Handshake = IO.Ports.Handshake.None.ToString
        End With

        ' Makes the timer one-shot: it fires once, 2000 ms after being started, and does not
        ' repeat until it is restarted.
        _tmr.Interval = 2000
        _tmr.AutoReset = False

        ' Echo settings come from the toolbar check states, so the comm object and the
        ' message-type display flags start out agreeing with the visible toolbar.
        comm.EchoTransmit = tbrEcho_Transmit.Checked
        comm.EchoReceive = tbrEcho_ReceiveAll.Checked

        MessageTypes.Outgoing.Echo = tbrEcho_Transmit.Checked
        MessageTypes.Incoming.Echo = tbrEcho_ReceiveAll.Checked
        comm.AutoNewLine = False

        ' The capture log is created on the Desktop with plain-text mode but left switched off;
        ' only its file name is shown in the terminal tab so the user can see where a capture
        ' would go.
        Dim filename As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Desktop, "SerialCapture.txt")
        comm.SerialFileLog = New SerialFileLogger(filename, SerialFileLogger.FileCaptureModes.PlainText)
        comm.CaptureReceivedToFile = False
        txtTerminalFileCaptureFilename.Text = comm.SerialFileLog.Filename

    End Sub

    ''' <summary>
    ''' Fills the port combo through clsSerialPort, passing "VCP" to SetPortNameValues, and either
    ''' shows help when no port exists or restores the previous selection after sorting. It can be
    ''' rerun at any time from the refresh button.
    ''' </summary>
    Private Sub LoadPortList()

        _box.DisplayLinesIfNeeded(2)
        _box.DisplayLine(MessageTypeBold, "Reading ports...")
        ' The old selection is still in place after this refill, which is what lets the restore
        ' step below recover it.
        clsSerialPort.SetPortNameValues(cboPort, "VCP")
        If cboPort.Items.Count = 0 Then
            Log.Debug("No serial ports were found.")
            _box.DisplayLineIfNeeded()
            _box.DisplayLine(MessageTypes.Error, "No serial ports were found.")
            _box.DisplayLine()
            _box.DisplayLine(MessageTypes.Help, "Please check the following:")
            _box.StartBulletPoints()

            ' Setting the bullet and indent directly on the rich text box is needed for the bullet
            ' indent to take effect, as the inline note says.
            rtbOutput.SelectionBullet = True 'This extra code is necessary to make the bullet indent work.
            rtbOutput.SelectionIndent = 10
            rtbOutput.BulletIndent = 10

            _box.DisplayLine(MessageTypes.Help, "if using USB, virtual COM port driver is installed")
            _box.DisplayLine(MessageTypes.Help, "cables are firmly connected to computer and target board")
            _box.EndBulletPoints()
            _box.DisplayLine(MessageTypes.Help, "Refer to the Troubleshooting topic in Help for more details.")
            _box.DisplayLine()
        Else
            Dim restorePort As String = ""
            If Me.cboPort.SelectedItem IsNot Nothing Then
                restorePort = Me.cboPort.SelectedItem.ToString()
            End If
            ' A natural-order sort puts, for example, COM2 before COM10 instead of the plain text
            ' order COM10, COM2.
            clsNaturalOrder.SortComboBox(Me.cboPort)
            ' FindString returns -1 when the old port is gone or nothing was selected before,
            ' since restorePort is then empty. The next line turns that -1 into 0, so the first
            ' port in the sorted list is selected.
            Dim index As Integer = Me.cboPort.FindString(restorePort)
            If index <= 0 Then index = 0
            Me.cboPort.SelectedIndex = index
            ' Success or warning depends only on whether the selected port's text contains "VCP".
            ' A VCP port elsewhere in the list still gives the warning.
            If cboPort.Text.Contains("VCP") Then
                _box.DisplayLine(MessageTypes.Success, String.Format("{0} ports found, including a VCP port.", cboPort.Items.Count))
            Else
                _box.DisplayLine(MessageTypes.Warning, String.Format("{0} ports found, but not a VCP port.", cboPort.Items.Count))
            End If
            _box.DisplayLine()
            Log.Debug("Selected port: " + cboPort.Text)
        End If

    End Sub

    Private Sub btnPortRefresh_Click(sender As Object, e As System.EventArgs) Handles btnPortRefresh.Click
        LoadPortList()
    End Sub

    ''' <summary>
    ''' Puts the form in its start state: every target operation button is disabled until a file and
    ''' connection exist, and all step status labels are blanked. The automatic-mode checkboxes
    ''' default to connect, CRC check, skip-on-match, erase, program and start, with load file and
    ''' verify left unchecked.
    ''' </summary>
    Private Sub SetControlState()
        btnRead.Enabled = False
        btnErase.Enabled = False
        btnProgram.Enabled = False
        btnVerify.Enabled = False
        btnCheckCRC.Enabled = False
        btnStart.Enabled = False

        btnBLMerge.Enabled = False

        lblLoadFile.Text = ""
        lblConnect.Text = ""
        lblRead.Text = ""
        lblErase.Text = ""
        lblProgram.Text = ""
        lblVerify.Text = ""
        lblCheckCRC.Text = ""
        lblStart.Text = ""

        lblBLProgram.Text = ""
        ' The auto checkbox is usable only when USB watching is not disabled in the settings.
        chkAuto.Enabled = Not My.Settings.DisableUSBWatcher

        chkLoadFile.Checked = False
        chkConnect.Checked = True
        chkCheckCRC.Checked = True
        chkSkip.Checked = True
        chkErase.Checked = True
        chkProgram.Checked = True
        chkVerify.Checked = False
        chkStart.Checked = True

        tbrWordwrap.Checked = True

        pbar.Minimum = 0
        pbar.Visible = False

    End Sub

    ''' <summary>
    ''' Creates the PIC controller at most once. It takes the instance from PicControl.GetInstance,
    ''' wires it to the shared display box and this form, and places it on the PIC tab. Later calls
    ''' find the field set and do nothing, so the control is never added to the tab twice.
    ''' </summary>
    Private Sub GuardPicController()

        If _picController Is Nothing Then
            _picController = PicControl.GetInstance()
            _picController.DisplayBox = _box
            _picController.Main = Me
            tabPic.Controls.Add(_picController)
            _picController.Top = 10
        End If

    End Sub

    ''' <summary>
    ''' Each shutdown step has its own Try so a failure in one does not stop the rest. Only a
    ''' settings-save failure is logged; the others are silently ignored.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        _isClosing = True

        Try
            Log.Trace("Exiting...")
            ' Cancellation is signalled and the escape flag set before anything is disposed, so
            ' running operations can stop before the queues and port they use go away.
            AbortService.GetRegistry("UserCancel").Notify(Me)
            gbEscapeKey = True
            enableControls(Nothing, False)
        Catch
        End Try

        Try
            _box.DisplayLine()
            _box.DisplayLine(MessageTypeBold, "Exiting...")
        Catch
        End Try

        Try
            Log.Trace("  Disposing communication queues...")
            _qResponses.Dispose()
            _qOps.Dispose()
            _qStatus.Dispose()
        Catch
        End Try

        Try
            ELLARIO.Utility.WinForms.Settings.FormSettingsManager.SaveSettings(Me)
        Catch ex As Exception
            Log.ErrorException("Could not save settings.", ex)
        End Try

        Try
            Log.Trace("  Closing comm port...")
            ' Port watching stops before the port closes. After closing there is a 500 ms delay
            ' before Unload, and the inner Try lets Unload still run when Close throws.
            StopWatchingPorts()
            Try
                If comm.IsOpen Then
                    comm.Close()
                End If
            Catch
            End Try
            Delay(500)
            comm.Unload()
            Log.Trace("  Unloaded comm port")
        Catch
        End Try

        Try
            Logging.Log.CloseDataGridView()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' The base handler processes every message first. If the message is a restart-manager request,
    ''' the form is closed through the normal path, so FormClosing still saves settings and releases
    ''' the port.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef msg As Message)

        MyBase.WndProc(msg)
        If ELLARIO.Utility.WinForms.ApplicationUtility.RestartManager.RestartMessageReceived(msg) Then
            Me.Close()
        End If

    End Sub

#End Region

#Region "Automatic Operation"

    ''' <summary>
    ''' gbAuto is true only while PerformAuto runs, and all controls except btnAuto are disabled for
    ''' that time. btnAuto is passed as sender, which is how btnOpenFile_Click recognises an
    ''' automatic run.
    ''' </summary>
    Private Sub btnAuto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAuto.Click

        Log.Debug("Starting automatic mode")
        enableControls(btnAuto, False)
        gbAuto = True
        PerformAuto(sender, e)
        gbAuto = False
        enableControls(btnAuto, True)
        Log.Debug("Finished automatic mode")

    End Sub

    ''' <summary>
    ''' Runs the checked steps in a fixed order. Each handler reports through its label, and any
    ''' result other than strDone, or strSkipped for erase, program and verify, or strMatch for the
    ''' CRC check, ends the run early and logs why. The target is started only when every earlier
    ''' step passed and no skip-on-match return happened.
    ''' </summary>
    Private Sub PerformAuto(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Load, connect and erase labels are cleared only for steps that will run, so a previous
        ' result stays visible for unchecked steps; program, verify and CRC are always reset.
        If chkLoadFile.Checked Then lblLoadFile.Text = ""
        If chkConnect.Checked Then lblConnect.Text = ""
        If chkErase.Checked Then lblErase.Text = ""
        lblProgram.Text = ""
        lblVerify.Text = ""
        lblCheckCRC.Text = ""

        ' A file dialog is shown when loading is requested, when no file name is shown, or when
        ' the current hex file is not Loaded. Cancelling it resets the status to None, so the
        ' check below stops the run.
        If chkLoadFile.Checked Or txtFile.Text = "" Or _hexfile.FileStatus <> FileStatus.Loaded Then
            btnOpenFile_Click(sender, e)
            If _hexfile.FileStatus <> FileStatus.Loaded Then
                Log.Error("No file loaded.")
                Return
            End If
        End If

        If chkConnect.Checked Then
            ConnectToTarget(sender)
            If lblConnect.Text <> strDone Then
                Log.Error("Not connected")
                Return
            End If
        End If

        If chkCheckCRC.Checked Then
            btnCheckCRC_Click(sender, e)
            ' With skip enabled and a matching CRC, erase, program and verify are marked skipped
            ' and the run returns. That also bypasses StartRunningTarget, so a matching target is
            ' not restarted.
            If chkSkip.Checked And lblCheckCRC.Text = strMatch Then
                If chkErase.Checked Then lblErase.Text = strSkipped
                If chkProgram.Checked Then lblProgram.Text = strSkipped
                If chkVerify.Checked Then lblVerify.Text = strSkipped
                Log.Debug("Checksum/CRC matched, skipping remaining items.")
                Return
            ElseIf Not ((lblCheckCRC.Text = strDone) Or (lblCheckCRC.Text = strMatch)) Then
                Log.Error("Checksum/CRC failed: '{0}'.", lblCheckCRC.Text)
                Return
            End If
        End If

        If chkErase.Checked Then
            btnErase_Click(sender, e)
            Select Case lblErase.Text
                Case strDone
                Case strSkipped
                    Log.InfoLine("Target erase skipped.")
                Case Else
                    Log.Error("Target erase failed: '{0}'.", lblErase.Text)
                    Return
            End Select
        Else
            lblErase.Text = strSkipped
            Log.InfoLine("Target erase skipped (1).")
        End If

        If chkProgram.Checked Then
            btnProgram_Click(sender, e)
            ' The program and verify handlers return before their work ends, so the label is read
            ' only after WaitForProgramming. Without the wait the Select would see an unfinished
            ' label and abort.
            WaitForProgramming()
            Select Case lblProgram.Text
                Case strDone
                Case strSkipped
                    Log.InfoLine("Target programming skipped.")
                Case Else
                    Log.Error("Target programming failed: '{0}'.", lblProgram.Text)
                    Return
            End Select
        Else
            lblProgram.Text = strSkipped
            Log.InfoLine("Target programming skipped.")
        End If

        If chkVerify.Checked Then
            btnVerify_Click(sender, e)
            WaitForProgramming()
            Select Case lblVerify.Text
                Case strDone
                Case strSkipped
                    Log.InfoLine("Target verify skipped.")
                Case Else
                    Log.Error("Target verify failed: '{0}'.", lblVerify.Text)
                    Return
            End Select
        Else
            lblVerify.Text = strSkipped
            Log.InfoLine("Target verify skipped.")
        End If

        If chkStart.Checked Then StartRunningTarget()

    End Sub
#End Region

#Region "File operations"

    ''' <summary>
    ''' Lets the user point the bootloader target at its utility executable. The dialog starts in
    ''' the folder of the current path, in the path itself when it is a folder, or else at the
    ''' target's guessed default. Whenever the guess is missing, the plain default file name is
    ''' proposed instead.
    ''' </summary>
    Private Sub btnOpenBootloaderUtility_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOpenBootloaderUtility.Click

        Dim blTarget As TargetC8051F130Bootloader = _bootloaderTarget

        Dim ofd As New OpenFileDialog
        With ofd
            If IO.File.Exists(txtBLPath.Text) Then
                .InitialDirectory = IO.Path.GetDirectoryName(txtBLPath.Text)
                .FileName = IO.Path.GetFileName(TargetC8051F130Bootloader.DefaultBootLoaderUtilityPath)

            ElseIf IO.Directory.Exists(txtBLPath.Text) Then
                .InitialDirectory = txtBLPath.Text
                .FileName = IO.Path.GetFileName(TargetC8051F130Bootloader.DefaultBootLoaderUtilityPath)

            Else
                .FileName = blTarget.GuessDefaultBootloaderPath
                If Not IO.File.Exists(.FileName) Then
                    .FileName = IO.Path.GetFileName(TargetC8051F130Bootloader.DefaultBootLoaderUtilityPath)
                End If
            End If

            .Title = "Set Bootloader Utility"
            .DefaultExt = ".exe"
            .Filter = String.Format("Executable files (*.{0})|*.{0}", .DefaultExt)

            .CheckFileExists = True
            .CheckPathExists = True
            .Multiselect = False
            If .ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
                Return
            End If

            ' The chosen path is stored on the bootloader target and mirrored into the text box.
            ' Once an executable is set, the download link is hidden.
            blTarget.BootLoaderUtilityPath = .FileName
            txtBLPath.Text = blTarget.BootLoaderUtilityPath
            lnkBLDownloadUtility.Visible = False

        End With

    End Sub

    ''' <summary>
    ''' Shared by three buttons and called directly from PerformAuto. Only btnOpenBootloaderFile
    ''' selects the bootloader fields; every other sender, including btnAuto, works on _hexfile. The
    ''' status is set to Loading before the dialog, so a cancel can put it back to None.
    ''' </summary>
    Public Sub btnOpenFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenFile.Click, btnOpenBootloaderFile.Click, btnLoadFile.Click

        Dim isBootloader As Boolean = sender.Equals(btnOpenBootloaderFile)
        If Not isBootloader Then
            _hexfile.FileStatus = FileStatus.Loading
        Else
            _bootloaderFile.FileStatus = FileStatus.Loading
        End If

        Dim ofd As OpenFileDialog = GetHexFileOpenDialog()
        Dim dr As DialogResult

        With ofd
            .Title = "Open programming file"
            ' The dialog is seeded with the program file's name even when opening a bootloader
            ' file.
            .FileName = _hexfile.FileName
            ' Multiple files may be picked except in automatic mode, where one file is expected.
            If Not sender.Equals(btnAuto) Then
                .Multiselect = True
            End If

            If .ShowDialog(Me) = DialogResult.Cancel Then

                If isBootloader Then
                    _bootloaderFile.FileStatus = FileStatus.None
                Else
                    _hexfile.FileStatus = FileStatus.None
                End If
                Return
            Else
                If isBootloader Then
                    ' The result of this check is not used here. LoadFile repeats the check after
                    ' replacing _bootloaderFile, so a redirected copy name ends up on the newly
                    ' loaded object.
                    CheckBootloaderFilename(.FileName)
                End If
            End If


        End With  'with dialog


        dr = DialogResult.Retry
        OpenFiles(ofd.FileNames)

    End Sub

    ''' <summary>
    ''' Returns False when the file is missing or a dash cannot be avoided. Any path containing a
    ''' dash is copied to the temp folder under its file name with the dashes removed, overwriting
    ''' an earlier copy. For example "fw-v2.hex" becomes "fwv2.hex" in temp, and the bootloader file
    ''' name is pointed at that copy.
    ''' </summary>
    Private Function CheckBootloaderFilename(ByVal filename As String) As Boolean
        Dim fi As New FileInfo(filename)
        If Not File.Exists(filename) Then
            _box.DisplayLine("The file could not be found at: " & filename)
            Return False
        End If
        Dim s As String = ""
        If filename.Contains("-") Then
            s = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, fi.Name.Replace("-", ""))
            IO.File.Copy(filename, s, True)
            ' Only the file name had its dashes removed, so a dash that remains must come from the
            ' temp folder path itself. In that case the user is asked to move or rename the file,
            ' and the copy is not used.
            If s.Contains("-") Then
                Dim m As String = "The path to the bootloader file and the bootloader filename cannot contain " & _
                                  "dashes{0}, due to a limitation of the SiliconLabs bootloader utility.{0}{0}" & _
                                  "Please rename or move the file so there are no dashes{0} in the path(this includes any parent folders) and then reopen it."
                MessageBox.Show(m, "File rename needed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            Else
                _box.DisplayLine("Note: The path to the bootloader hex file contains a dash. " & _
                                 "Due to due to a limitation of the SiliconLabs bootloader utility, the path cannot contain any dashes." & _
                                 "The hex file has been copied to your temporary files folder and subsequent operations will use the copied file.")
                _bootloaderFile.FileName = s
            End If
        Else
            'Normal file; we do not need to change it/rename/etc.
        End If
        Return True

    End Function

    ''' <summary>
    ''' Loops over each chosen path, retrying while OpenFile returns Retry. OK or Ignore loads the
    ''' file, records it as _filepath and ends the loop. Cancel skips to the next path, and Abort
    ''' stops all remaining paths. A Nothing array loads nothing.
    ''' </summary>
    Private Sub OpenFiles(ByVal filePaths As String())

        Dim dr As DialogResult = DialogResult.Retry
        If filePaths Is Nothing Then Return
        Dim filename As String
        For Each filename In filePaths
            dr = DialogResult.Retry
            While dr = DialogResult.Retry
                dr = OpenFile(filename)
                If dr = DialogResult.Abort Then
                    Return
                End If
                If dr = DialogResult.OK Or dr = DialogResult.Ignore Then
                    Log.Debug("Loading file '" & filename & "'")
                    Me.LoadFile(filename)
                    _filepath = filename
                End If
            End While
        Next

    End Sub

    ''' <summary>
    ''' Only vets the path and size; it never reads the file. A missing file gives a Retry/Cancel
    ''' prompt whose answer is returned. A file longer than Formatting.FileSize.MB gives
    ''' Abort/Retry/Ignore, and only Ignore lets it through, so a large file the user ignores
    ''' returns Ignore and is still loaded by OpenFiles.
    ''' </summary>
    Protected Friend Function OpenFile(ByVal sFile As String) As DialogResult

        Dim dr As DialogResult = DialogResult.OK
        Dim fi As System.IO.FileInfo
        Dim sMessage As String = ""

        If Not IO.File.Exists(sFile) Then
            sMessage = "File not found " + vbNewLine + sFile
            dr = MessageBox.Show(sMessage, Me.Text, MessageBoxButtons.RetryCancel, MessageBoxIcon.Information)
            Return dr
        End If

        fi = New System.IO.FileInfo(sFile)
        Dim filelen As Long = fi.Length
        If filelen > Formatting.FileSize.MB Then
            'warn about large file
            sMessage = "This file is most likely too large to be an Intel hex file suitable for programming." _
                       & vbNewLine & vbNewLine
            dr = MessageBox.Show(sMessage, Me.Text, MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Information)
            If dr <> DialogResult.Ignore Then
                Return dr
            End If
        End If

        Return dr

    End Function

    ''' <summary>
    ''' Only forwards to LoadFileToChip with the same arguments.
    ''' </summary>
    Private Sub LoadFileHeader(ByRef chip As ChipMemory, ByVal hexfile As clsIntelHexFile)

        LoadFileToChip(chip, hexfile)

    End Sub

    ''' <summary>
    ''' The load button is disabled while the ChipLoader fills the chip memory, and the Using block
    ''' disposes the loader. A Nothing result from the loader clears the load label.
    ''' </summary>
    Private Sub LoadFileToChip(ByRef chip As ChipMemory, ByVal hexFile As clsIntelHexFile)

        enableControls(btnLoadFile, False)
        Using loader As New ChipLoader(_box)
            If loader.LoadFileToChip(chip, hexFile, True) Is Nothing Then
                lblLoadFile.Text = ""
            End If
        End Using
        enableControls(btnLoadFile, True)

    End Sub

    ''' <summary>
    ''' Warns, without blocking, when the file's module targets a different chip than the connected
    ''' hardware, and stops there. Otherwise it compares bootloader versions, except for bootloader
    ''' files or when the connected version is VersionRange.MinValue. A missing module or connected
    ''' target skips all checks. Any exception is logged instead of interrupting the file load.
    ''' </summary>
    Private Sub CheckCompatibility(ByVal [module] As TargetModule, ByVal connectedTarget As ITarget, ByVal fileTarget As ITarget)
        Try
            If [module] Is Nothing Then Return
            If connectedTarget Is Nothing Then Return
            Dim s As String = ""
            If [module].TargetChip <> connectedTarget.TargetChip Then
                s = String.Format("The loaded file is for {0} hardware, but the connected hardware is a {1}.", [module].Description, TargetModuleCollection.GetModulesForTarget(connectedTarget.TargetChip))
                Log.Warn(s)
                s &= vbNewLine & "You may continue, but results might not be as expected."
                _box.DisplayLine(MessageTypes.Warning, s)
                Return
            End If
            If fileTarget.IsBootloader Then Return
            If connectedTarget.BootloaderVersion = VersionRange.MinValue Then Return
            'Here is where we check the compatibility
            If Not fileTarget.IsCompatibleWithBootloader(connectedTarget.BootloaderVersion) Then
                s = String.Format("The hardware has bootloader version {0}, but the file is compatible with bootloader versions {1}.", _
                                  connectedTarget.BootloaderVersion, fileTarget.GetCompatibleBootloaderVersions.GetRangeString(",", "{0}"))
                Log.Warn(s)
                s &= vbNewLine & "It is recommended that you update the bootloader on the hardware before programming with this file."
                s &= vbNewLine & "You may continue, but results might not be as expected."
                _box.DisplayLine(MessageTypes.Warning, s)
            End If
        Catch ex As Exception
            Log.ErrorException("The compatibility check failed", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Parses the file with a ChipLoader and routes the result: bootloader files go to
    ''' _bootloaderTarget and _bootloaderFile, other files to _target and _hexfile. Files without a
    ''' module go to the PIC controller. It then updates labels and file watchers and selects the
    ''' matching tab. Both kinds of error are reported in the output box and log, and the Finally
    ''' block always disposes the loader and re-enables controls.
    ''' </summary>
    Protected Friend Function LoadFile(ByVal filePath As String) As Boolean

        Dim success As Boolean = False
        Dim msg As String = ""

        enableControls(btnLoadFile, False)

        lblProgram.Text = ""
        lblVerify.Text = ""
        lblCheckCRC.Text = ""
        lblLoadFile.Text = "Opening file..."

        _box.DisplayLinesIfNeeded(1)
        _box.DisplayLine(MessageTypeBold, "Opening...")

        Dim loader As New ChipLoader(_box)

        Try

            loader.Load(filePath)
            loader.DisplayInfo()

            Dim hasModule As Boolean = (loader.Module IsNot Nothing)
            Dim isBootloader As Boolean = loader.IsBootloader

            If hasModule Then
                If isBootloader Then
                    _bootloaderTarget = loader.Target
                    _bootloaderFile = loader.Hexfile
                    ' Loading a bootloader first still leaves a default C8051F130 target, so later
                    ' code that reads _target has one.
                    If _target Is Nothing Then
                        _target = New TargetC8051F130
                    End If
                Else
                    _target = loader.Target
                    _hexfile = loader.Hexfile
                    _numDataBytes = _hexfile.NumDataBytesTotal
                    lblLoadFile.Text = strDone

                    If TypeOf _target Is TargetPic Then
                        GuardPicController()
                        _picController.Target = _target
                        _picController.HexFile = _hexfile
                    End If

                    ' _numBytesReceived is set to the file's total data bytes only when the hex
                    ' file reports Loaded; otherwise the load label is cleared.
                    If _hexfile.FileStatus = FileStatus.Loaded Then
                        _numBytesReceived = _hexfile.NumDataBytesTotal
                    Else
                        lblLoadFile.Text = ""
                    End If
                End If
            Else
                ' With no module identified, the file's target is used and the PIC controller is
                ' created. The controller is given this hex file only if it has none, so an
                ' earlier file stays in place.
                _target = loader.Target
                GuardPicController()
                If _picController.HexFile Is Nothing Then
                    _picController.HexFile = loader.Hexfile
                End If
            End If

            If isBootloader Then
                _box.Display(MessageTypeBold, vbTab & "Bootloader detected: ")
                _box.DisplayLine("Use the Bootloader tab at the right.")
            End If

            ' When escape has been pressed, the compatibility check, success message, module
            ' bookkeeping, text boxes and bootloader utility state are all skipped.
            If Not gbEscapeKey Then

                If Not isBootloader Then CheckCompatibility(loader.Module, _connectedTarget, _target)

                _box.DisplayLine(MessageTypes.Success, "Opened")
                _box.DisplayLine()
                Log.Debug("File was loaded.")

                'Optional to show memory map when file opens.
                If My.Settings.ShowMemoryMap Then
                    RunBlankCheckTest(Target)
                End If

                ' Reopening a file for the same module as before keeps the other kind of file
                ' loaded. A file for a different module replaces _module and empties the other
                ' file, so a program and a bootloader from different modules are never kept
                ' together.
                If loader.Module IsNot Nothing AndAlso loader.Module.Equals(_module) Then
                    _module = loader.Module
                    'We change the member variable MODULE so that the operations run correctly.
                    If isBootloader Then
                        _bootloaderFile = loader.Hexfile
                        btnExportBootloaderToText.Enabled = True
                        If _hexfile.FileStatus = FileStatus.Loaded Then
                            lblLoadFile.Text = strDone
                        Else
                            lblLoadFile.Text = ""
                        End If
                    Else
                        _hexfile = loader.Hexfile
                        lblLoadFile.Text = strDone
                        btnExportProgramToText.Enabled = True
                    End If
                Else
                    _module = loader.Module
                    btnExportBootloaderToText.Enabled = False
                    btnExportProgramToText.Enabled = False

                    If isBootloader Then
                        'Silicon Labs bootloader utility does not care what settings
                        'are in the file.

                        _bootloaderFile = loader.Hexfile
                        ' The bootloader file is marked Loaded directly, without the other checks.
                        _bootloaderFile.FileStatus = FileStatus.Loaded
                        btnExportBootloaderToText.Enabled = True

                        _hexfile = New clsIntelHexFile
                        lblLoadFile.Text = ""
                        txtFile.Text = ""
                    Else
                        _bootloaderFile = New clsIntelHexFile
                        btnExportProgramToText.Enabled = True

                        _hexfile = loader.Hexfile
                        _hexfile.FileStatus = FileStatus.Loaded
                        _numDataBytes = _hexfile.NumDataBytesTotal
                        lblLoadFile.Text = strDone
                        txtBootloaderFile.Text = ""

                    End If

                End If
                txtBootloaderFile.Text = _bootloaderFile.FileName
                txtFile.Text = _hexfile.FileName
                UpdateBootloaderUtilityState(True)

            End If

            ' Each file kind has at most one watcher: the old one is unhooked and disposed before
            ' a new one is made for the file's folder and name. SynchronizingObject = Me makes the
            ' watcher raise its events on the form's UI thread, so HexFile_OnChanged and
            ' HexFile_OnRenamed can touch controls.
            If isBootloader Then
                Dim fi As New System.IO.FileInfo(_bootloaderFile.FileName)
                If _bootloaderfileWatcher IsNot Nothing Then
                    _bootloaderfileWatcher.EnableRaisingEvents = False
                    RemoveHandler _bootloaderfileWatcher.Changed, AddressOf HexFile_OnChanged
                    RemoveHandler _bootloaderfileWatcher.Created, AddressOf HexFile_OnChanged
                    RemoveHandler _bootloaderfileWatcher.Deleted, AddressOf HexFile_OnChanged
                    RemoveHandler _bootloaderfileWatcher.Renamed, AddressOf HexFile_OnRenamed
                    _bootloaderfileWatcher.Dispose()
                End If
                _bootloaderfileWatcher = New System.IO.FileSystemWatcher(fi.DirectoryName, fi.Name)
                AddHandler _bootloaderfileWatcher.Changed, AddressOf HexFile_OnChanged
                AddHandler _bootloaderfileWatcher.Created, AddressOf HexFile_OnChanged
                AddHandler _bootloaderfileWatcher.Deleted, AddressOf HexFile_OnChanged
                AddHandler _bootloaderfileWatcher.Renamed, AddressOf HexFile_OnRenamed
                _bootloaderfileWatcher.EnableRaisingEvents = True
                _bootloaderfileWatcher.SynchronizingObject = Me
            Else
                If _hexfileWatcher IsNot Nothing Then
                    RemoveHandler _hexfileWatcher.Changed, AddressOf HexFile_OnChanged
                    RemoveHandler _hexfileWatcher.Created, AddressOf HexFile_OnChanged
                    RemoveHandler _hexfileWatcher.Deleted, AddressOf HexFile_OnChanged
                    RemoveHandler _hexfileWatcher.Renamed, AddressOf HexFile_OnRenamed
                    _hexfileWatcher.EnableRaisingEvents = False
                    _hexfileWatcher.Dispose()
                End If
                Dim fi As New System.IO.FileInfo(_hexfile.FileName)
                _hexfileWatcher = New System.IO.FileSystemWatcher(fi.DirectoryName, fi.Name)
                AddHandler _hexfileWatcher.Changed, AddressOf HexFile_OnChanged
                AddHandler _hexfileWatcher.Created, AddressOf HexFile_OnChanged
                AddHandler _hexfileWatcher.Deleted, AddressOf HexFile_OnChanged
                AddHandler _hexfileWatcher.Renamed, AddressOf HexFile_OnRenamed
                _hexfileWatcher.SynchronizingObject = Me
                _hexfileWatcher.EnableRaisingEvents = True
            End If

            If isBootloader Then
                tabPages.SelectedTab = tabBootloader
                CheckBootloaderFilename(_bootloaderFile.FileName)
            Else
                If TypeOf loader.Target Is TargetPic Then
                    tabPages.SelectedTab = tabPic
                Else
                    tabPages.SelectedTab = tabProgram
                End If
            End If

        Catch ex As IO.IOException
            _box.DisplayLineIfNeeded()
            _box.DisplayLine(MessageTypes.Error, "The file could not be loaded: " & ex.Message)
            Log.ErrorException("The file could not be loaded.", ex)
        Catch ex As Exception
            _box.DisplayLineIfNeeded()
            _box.DisplayLine(MessageTypes.Error, "The file could not be loaded.")
            Log.ErrorException("The file could not be loaded.", ex)
        Finally
            loader.Dispose()

            ' Targets with no connect command only get the controls that do not program. With no
            ' target yet (a first file that failed to load), the controls come back as at start.
            If _target Is Nothing OrElse _target.GetConnectCommand IsNot Nothing Then
                enableControls(btnLoadFile, True)
            Else
                EnableNonProgrammingControls(True)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Queues a path for loading, creating the queue on first use. A path already queued is refused
    ''' with False. The enqueue runs under a lock on the form, and the method then waits 1000 ms
    ''' before returning True.
    ''' </summary>
    Private Function AddFileToLoad(ByVal fullPath As String) As Boolean
        If _filesToLoad Is Nothing Then
            _filesToLoad = New Queue(Of String)
        End If
        If _filesToLoad.Contains(fullPath) Then
            Return False
        End If
        SyncLock Me
            _filesToLoad.Enqueue(fullPath)
        End SyncLock

        Me.Delay(1000)
        Return True

    End Function

#End Region

End Class
