' Drives the programmer's work on a connected target: it reloads hex files that a
' FileSystemWatcher reports, connects over the serial port, and erases, programs, verifies, checks
' the CRC of and starts the target. Connect fills _connectedTarget and possibly _target, which
' every later button handler uses. Program and verify share one path. SendProgram_Init sends the
' command and sets _programState to Working, SendProgram_Send streams the records while the
' wProgramming worker pairs the answers, and ReceiveDone reports the outcome and sets Idle, which
' WaitForProgramming waits for. gbEscapeKey and ProgrammingState.Cancel are checked at each stage
' to stop early.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Int16
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports ELLARIO.Utility
Imports ELLARIO.Utility.EnumUtility
Imports CALVEREX.FirmwareProgrammer.Logging
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords

Partial Public Class frmMain
  Inherits System.Windows.Forms.Form

  ' Variables associated with sending out data

  ' Variables associated with receiving data

  Private Sub HexFile_OnChanged(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)
    Dim fi As New System.IO.FileInfo(e.FullPath)

    Try
      ' When AddFileToLoad returns False the event is dropped, with nothing loaded, shown or
      ' logged.
      If Not AddFileToLoad(e.FullPath) Then
        Return
      End If
      ' A 0-byte file is reported in the output box but never loaded, so a file seen half-written
      ' does not replace the loaded data.
      If fi.Length > 0 Then
        OnHexFileChanged(source, e.FullPath)
      Else
        _box.DisplayLinesIfNeeded(1)
        _box.DisplayLine(MessageTypes.Normal, "The file '{0}' has been changed. Not loading 0 byte file.", fi.Name)
      End If

      Console.WriteLine("File: " & e.FullPath & " " & e.ChangeType)

    Catch ex As Exception
      Log.ErrorException("Could not reload changed file " & e.FullPath, ex)
    End Try
  End Sub

  ''' <summary>
  ''' Unlike the change handler, a rename has no 0-byte check and no Try, so any exception leaves
  ''' this handler.
  ''' </summary>
  Private Sub HexFile_OnRenamed(ByVal source As Object, ByVal e As System.IO.RenamedEventArgs)
    If AddFileToLoad(e.FullPath) Then
      OnHexFileChanged(source, e.FullPath)
      Console.WriteLine("File: " & e.FullPath & " " & e.ChangeType)
    End If
  End Sub

  ''' <summary>
  ''' Drains _filesToLoad, dequeuing each path under SyncLock Me. The load is posted to the form
  ''' thread through the watcher's SynchronizingObject, so source must be a FileSystemWatcher whose
  ''' SynchronizingObject is a frmMain. Otherwise the CType throws, and that path is logged and
  ''' skipped.
  ''' </summary>
  Private Sub OnHexFileChanged(ByVal source As Object, ByVal fullpath As String)
    If _filesToLoad Is Nothing Then
      Return
    End If

    Do While _filesToLoad.Count > 0
      Dim s As String
      SyncLock Me
        s = _filesToLoad.Dequeue()
      End SyncLock

      Try
        Dim fi As New System.IO.FileInfo(s)
        _box.DisplayLinesIfNeeded(1)
        If System.IO.File.Exists(s) Then
          _box.DisplayLine(MessageTypes.Normal, "The file '{0}' has been changed and is being reloaded.", fi.Name)
          Dim fsw As System.IO.FileSystemWatcher = CType(source, System.IO.FileSystemWatcher)
          Dim frmMain As frmMain = CType(fsw.SynchronizingObject, frmMain)
          ' BeginInvoke returns at once, so loads run later on the UI thread in the order they
          ' were queued.
          frmMain.BeginInvoke(New InvokeLoadFileDelegate(AddressOf InvokeLoadFile), New Object() {s})
        Else
          _box.DisplayLine(MessageTypes.Warning, "The file '{0}' is no longer accessible.", fi.Name)
        End If
      Catch ex As Exception
        Log.ErrorException("Could not load file", ex)
      End Try
    Loop
  End Sub

  ''' <summary>
  ''' After the load, a PIC module waits 500 ms before _picController is told of the change. A
  ''' failure is shown in the output box rather than logged.
  ''' </summary>
  Public Sub InvokeLoadFile(ByVal fullpath As String)
    Try
      LoadFile(fullpath)
      If _module IsNot Nothing AndAlso _module.IsPic() Then
        Delay(500)
        _picController.OnFileChanged()
      End If
    Catch ex As Exception
      _box.DisplayLine(MessageTypes.Error, "Could not reload file: {0}", ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Only in ToggleConnect mode does the button latch to show "Connected". With the setting off,
  ''' Checked is never set here.
  ''' </summary>
  Protected Friend Sub PressConnect()
    If Not My.Settings.ToggleConnect Then
      Return
    End If

    btnConnect.Text = "Connected"
    btnConnect.Checked = True
  End Sub

  ''' <summary>
  ''' Closes the port before resetting the button, and only in ToggleConnect mode. A failing Close
  ''' is swallowed so the label and button are still reset.
  ''' </summary>
  Protected Friend Sub UnpressConnect()
    If Not My.Settings.ToggleConnect Then
      Return
    End If

    Try
      If comm.IsOpen Then
        GC.Collect()
        comm.Close()
      End If

    Catch
    End Try
    lblConnect.Text = ""
    btnConnect.Text = "Connect"
    btnConnect.Checked = False
  End Sub

  ''' <summary>
  ''' Tries to connect twice. The first attempt reuses an already open port quietly, and the second
  ''' forces a reopen and shows port errors, unless Escape was pressed in between. The full
  ''' troubleshooting list appears only when both fail without Escape.
  ''' </summary>
  Private Sub ConnectToTarget(ByVal sender As Object)
    Log.Debug("Connecting...")

    If cboPort.SelectedItem Is Nothing Then
      Log.Debug("No port is selected")
      MessageBox.Show("You must have a port selected", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      UnpressConnect()
      Return
    End If

    ' Step labels are cleared only for a real Connect click, so a caller passing another sender
    ' keeps earlier results shown.
    If sender.Equals(btnConnect) Then
      lblRead.Text = ""
      lblErase.Text = ""
      lblProgram.Text = ""
      lblVerify.Text = ""
      lblCheckCRC.Text = ""
      lblStart.Text = ""
    End If

    lblConnect.Text = "Connecting..."
    _box.DisplayLinesIfNeeded(1)
    _box.DisplayLine(MessageTypeBold, "Connecting to target...")
    enableControls(btnConnect, False)
    Try
      If DoConnectToTarget(False) Then
        Exit Try
      End If
      If Not gbEscapeKey Then
        If DoConnectToTarget(True) Then
          Exit Try
        End If
      End If

      ' An Escape cancel ends without the failure help, and Exit Try still runs the Finally below.
      If gbEscapeKey Then
        _box.DisplayLineIfNeeded()
        Exit Try
      End If
      Log.Error("Connection to target failed.")
      _box.DisplayLine(MessageTypes.Error, "Connection failed")
      _box.DisplayLine()
      _box.DisplayLine(MessageTypes.Help, "Please check the following:")
      ' EndBulletPoints is called again in the Finally, so bullets end even if a line throws
      ' partway through the list.
      _box.StartBulletPoints()
      rtbOutput.SelectionBullet = True
      rtbOutput.SelectionIndent = 10
      rtbOutput.BulletIndent = 10
      _box.DisplayLine(MessageTypes.Help, "correct COM port is selected")
      _box.DisplayLine(MessageTypes.Help, "if using USB, virtual COM port driver is installed")
      _box.DisplayLine(MessageTypes.Help, "cables are firmly connected to computer and target board")
      _box.DisplayLine(MessageTypes.Help, "the target board is powered up")
      _box.DisplayLine(MessageTypes.Help, "the target board is configured for firmware programming (check jumper/switch positions)")
      _box.EndBulletPoints()
      _box.DisplayLine(MessageTypes.Help, "Refer to the Troubleshooting topic in Help for more details.")
    Finally
      _box.EndBulletPoints()
      _box.DisplayLine()
      ' Runs on every Exit Try as well, so btnConnect is always re-enabled.
      enableControls(btnConnect, True)
    End Try
  End Sub

  ''' <summary>
  ''' Sends Ctrl-C (char 3) and waits up to 1000 ms for text matching a word character followed
  ''' later by '&gt;'. Each ITarget then tests the reply. The loop does not stop at a match, so the
  ''' last matching target becomes _connectedTarget.
  ''' </summary>
  Private Function DoConnectToTarget(ByVal reopen As Boolean) As Boolean
    Dim bSucceeded As Boolean
    Dim bSuppress As Boolean
    Dim strResult As String

    ' A first attempt (reopen False) suppresses messages; a retry (reopen True) shows them.
    bSuppress = Not reopen

    ' With reopen False the port is reopened only if it is closed; with True it is always closed
    ' and reopened.
    If reopen Or Not comm.IsOpen Then
      ReOpenPort(bSuppress)
    End If

    If Not comm.IsOpen Then
      Return False
    End If

    bSucceeded = False
    strResult = SendAndWait(Convert.ToChar(3), ".*(\w)+.*\>.*", "(\s|.)*", 1000, bSuppress)
    If comm.EchoReceive Then
      _box.DisplayLineIfNeeded()
    End If

    Dim cmd As Command
    For Each itm As ITarget In TargetCollection.GetAll()
      cmd = itm.GetConnectCommand()
      If itm.IsConnectSuccessful(strResult) Then
        bSucceeded = True
        _connectedTarget = itm

        If Not comm.EchoReceive Then
          ' When echo is off, strResult is replaced by the display text. Later matches and
          ' SetBootloaderVersion then see that replaced text, not the raw reply.
          strResult = cmd.GetSuccessDisplay(strResult)
          _box.DisplayLine(strResult.Trim())
        End If
      End If
    Next

    If bSucceeded Then
      _connectedTarget.SetBootloaderVersion(strResult)
      ' With no module loaded, _target simply follows the connected target. Otherwise _target
      ' stays as chosen for the module, and CheckCompatibility compares the module, the connected
      ' target and _target.
      If _module Is Nothing Then
        _target = _connectedTarget
      End If
      _target.SetBootloaderVersion(strResult)
      CheckCompatibility(_module, _connectedTarget, _target)
      Log.Debug("Connected to target.")
      _box.DisplayLine(MessageTypes.Success, "Connected")
      lblConnect.Text = strDone
      PressConnect()
    Else
      UnpressConnect()
      lblConnect.Text = ""
    End If
    Return bSucceeded
  End Function

  ''' <summary>
  ''' Always closes an open port first, so a call with no port selected leaves the port closed.
  ''' ReadMethod is set to Bytes before every Open.
  ''' </summary>
  Protected Friend Sub ReOpenPort(Optional ByVal suppressMesages As Boolean = False)
    If comm.IsOpen Then
      GC.Collect()
      Log.Debug("Closing port")
      comm.Close()
    End If

    comm.ReadMethod = clsSerialPort.ReadType.Bytes
    If cboPort.SelectedItem Is Nothing Then
      Return
    Else
      comm.PortName = cboPort.SelectedItem.ToString()
    End If
    Log.Debug("Opening port")
    comm.Open(suppressMesages)

    If comm.IsOpen Then
      Delay(500) ' Give time for PIC to transition into Bootloader Code
    Else
      ' No open port
      UnpressConnect()
      ' Must follow UnpressConnect, which clears lblConnect in ToggleConnect mode; set earlier,
      ' strFailed would be wiped.
      lblConnect.Text = strFailed
      Dim errmsg As String = "Could not open " & cboPort.SelectedItem.ToString()
      Log.Error(errmsg)
      If Not suppressMesages Then
        _box.DisplayLineIfNeeded()
        _box.DisplayLine(MessageTypes.Warning, errmsg)
      End If
    End If
  End Sub

  Private Sub btnConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConnect.Click
    ' Mono's RadioButton flips Checked on a click even with AutoCheck off: undone, so Checked is
    ' the state from before the click, as on Windows.
    If Type.GetType("Mono.Runtime") IsNot Nothing Then btnConnect.Checked = Not btnConnect.Checked
    ' Unchecked means not connected, so connect. With ToggleConnect off Checked never becomes
    ' True, so every click connects again, and the disconnect branch only acts in toggle mode.
    If Not btnConnect.Checked Then
      ConnectToTarget(sender)
    Else
      If Not My.Settings.ToggleConnect Then
        Return
      End If
      UnpressConnect()
    End If
  End Sub

  Private Sub btnConnect_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles btnConnect.CheckedChanged
  End Sub

  ''' <summary>
  ''' Assumes _target is set and returns silently when it has no erase command. The erase reply
  ''' itself is ignored; after a 250 ms pause, a CRC check decides whether the memory reads as
  ''' blank.
  ''' </summary>
  Private Sub btnErase_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnErase.Click
    Dim strResult As String

    Log.Debug("Erasing target...")

    If _target.GetEraseCommand() Is Nothing Then
      Return
    End If

    ' Only a real Erase click clears the later step labels, which the erase makes stale.
    If sender.Equals(btnErase) Then
      lblProgram.Text = ""
      lblVerify.Text = ""
      lblCheckCRC.Text = ""
    End If

    lblErase.Text = "Erasing..."
    _box.DisplayLinesIfNeeded(1)
    _box.DisplayLine(MessageTypeBold, "Erasing target memory...")

    enableControls(btnErase, False)
    strResult = SendAndWait(_target.GetEraseCommand())
    System.Windows.Forms.Application.DoEvents()
    Delay(250) ' Give it time

    strResult = SendAndWait(_target.GetCheckCRCCommand())
    If comm.EchoReceive Then
      _box.DisplayLineIfNeeded()
    End If

    ' There are three outcomes. A blank CRC means erased. A valid but non-blank CRC means the
    ' erase failed, and the value is shown. No usable CRC means either Escape or a failure to
    ' obtain the check value.
    If _target.IsErasedCRC(strResult) Then
      _box.DisplayLine(MessageTypes.Success, "Erased")
      lblErase.Text = strDone
      Log.Debug("Erase completed.")
    ElseIf _target.IsCheckCRCSuccessful(strResult) Then
      Dim msg As String = "Erase failed (target " & strResult & ")"
      Log.Error(msg)
      _box.DisplayLine(MessageTypes.Warning, msg)
      lblErase.Text = ""
    Else
      If gbEscapeKey Then
        Log.Debug("Erase cancelled.")
        _box.DisplayLineIfNeeded()
      Else
        Dim msg As String = "Could not obtain " & EnumDescriptionConverter.GetEnumDescription(_target.CheckType)
        Log.Error(msg)
        _box.DisplayLine(MessageTypes.Warning, msg)
      End If
      lblErase.Text = ""
    End If
    _box.DisplayLine()
    enableControls(btnErase, True)
  End Sub

  ''' <summary>
  ''' Pumps messages until _programState is Idle, which ReceiveDone sets as its last step, or until
  ''' Escape. Without DoEvents, the UI work that finishes the run could never execute here.
  ''' </summary>
  Private Sub WaitForProgramming()
    Dim bFinished As Boolean = False
    Do Until bFinished
      If _programState = ProgrammingState.Idle Then
        bFinished = True
      End If
      If gbEscapeKey Then
        bFinished = True
      End If
      System.Windows.Forms.Application.DoEvents()
    Loop
  End Sub

  ''' <summary>
  ''' SendProgram_Init sends the program command and SendProgram_Send streams the records. Cleanup
  ''' here covers only a cancel; a normal run is finished by ReceiveDone.
  ''' </summary>
  Private Sub btnProgram_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnProgram.Click
    Log.Debug("Programming target...")

    If _target.GetProgramCommand() Is Nothing Then
      Return
    End If

    SendProgram_Init(lblProgram, "Programming...")

    ' The same condition is tested again afterwards because SendProgram_Send can itself end in a
    ' cancel.
    If Not (gbEscapeKey Or _programState = ProgrammingState.Cancel) Then
      If SendProgram_Send(lblProgram) Then
        Log.Debug("Programming of target completed.")
      End If
    End If

    If gbEscapeKey Or _programState = ProgrammingState.Cancel Then
      Log.Debug("Programming cancelled.")
      _box.DisplayLineIfNeeded()
      _box.DisplayLine()
      pbar.Visible = False
      enableControls(btnProgram, True)
    End If
  End Sub

  ''' <summary>
  ''' Follows the same steps as btnProgram_Click, but with the verify command and lblVerify.
  ''' </summary>
  Private Sub btnVerify_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnVerify.Click
    Log.Debug("Verifying target...")

    If _target.GetVerifyCommand() Is Nothing Then
      Return
    End If

    SendProgram_Init(lblVerify, "Verifying...")

    If Not (gbEscapeKey Or _programState = ProgrammingState.Cancel) Then
      If SendProgram_Send(lblVerify) Then
        Log.Debug("Verify completed.")
      End If
    End If

    If gbEscapeKey Or _programState = ProgrammingState.Cancel Then
      Log.Debug("Verification of target cancelled.")
      _box.DisplayLineIfNeeded()
      _box.DisplayLine()
      pbar.Visible = False
      enableControls(btnProgram, True)
    End If
  End Sub

  ''' <summary>
  ''' The label text becomes the log header: "Verifying..." turns into "Verifying target memory...".
  ''' A still-cancelling previous run must reach another state, or Escape must be pressed, before a
  ''' new command is sent.
  ''' </summary>
  Private Sub SendProgram_Init(ByVal lbl As Label, ByVal s As String)
    lbl.Text = s
    s = s.Replace("...", " target memory...")
    _box.DisplayLinesIfNeeded(1)
    _box.DisplayLine(MessageTypeBold, s)
    enableControls(btnProgram, False)

    ' Wait for a cancelled operation to finish
    If _programState = ProgrammingState.Cancel Then
      _box.DisplayLine("Waiting for a previous program/verify operation to finish cancelling...")
      ' DoEvents pumps messages inside this loop, so the handlers that change _programState or
      ' gbEscapeKey get to run.
      Do While _programState = ProgrammingState.Cancel
        If gbEscapeKey Then Exit Do
        System.Windows.Forms.Application.DoEvents()
      Loop
      _box.DisplayLine("Continuing...")
    End If

    Dim strResult = ""
    ' _programType and Working are set before the command is sent. _programType is later passed to
    ' the worker and picks the button that ReceiveDone re-enables.
    If lbl.Equals(lblProgram) Then
      _programType = ProgrammingType.Program
      _programState = ProgrammingState.Working
      enableControls(btnProgram, False)
      lblVerify.Text = ""
      ' In automatic mode lblCheckCRC keeps its earlier result.
      If Not gbAuto Then
        lblCheckCRC.Text = ""
      End If
      strResult = SendAndWait(_target.GetProgramCommand())
    Else
      _programType = ProgrammingType.Verify
      _programState = ProgrammingState.Working
      enableControls(btnVerify, False)
      strResult = SendAndWait(_target.GetVerifyCommand())
    End If
    ' SendProgram_Aborted clears the step labels, and both callers then skip SendProgram_Send
    ' because they test the same condition.
    If gbEscapeKey Or _programState = ProgrammingState.Cancel Then
      SendProgram_Aborted()
    End If
  End Sub

  ''' <summary>
  ''' Streams the records of the loaded file to the target after the L or V command: each record is
  ''' queued as an Op and its line written; wProgramming pairs the answers (ReceiveByte) with the
  ''' queued records in order and ReceiveDone ends the run. True when it ran without a cancel.
  ''' </summary>
  Private Function SendProgram_Send(ByVal lbl As Label) As Boolean
    Dim cancelled As Boolean = False
    ' The progress bar's maximum is the file's total data bytes, and all counters restart at zero
    ' for this run.
    _numBytesTotal = _hexfile.NumDataBytesTotal
    _numBytesSent = 0
    _numBytesReceived = 0
    _numPacketsTotal = 0
    _numPacketsSent = 0
    _numPacketsReceived = 0
    _numProgrammingErrors = 0
    ' Every code the target can answer gets a tally, and "" for answers it does not know (the
    ' DS89C450's table already holds "").
    _programmingResponses = New ResponseResultTally()
    If Not _target.HexRecordResponses.Contains("") Then _programmingResponses.AddResponseCode("")
    For Each code As String In _target.HexRecordResponses.Keys
      _programmingResponses.AddResponseCode(code)
    Next
    ' The queues are emptied before the handler is attached and the worker started, so no answer
    ' from an earlier run is paired with these records.
    _qOps.Clear()
    _qStatus.Clear()
    _qResponses.Clear()

    pbar.Minimum = 0
    pbar.Maximum = _numBytesTotal
    pbar.Value = 0
    pbar.Visible = True
    tsStart = New TimeSpan(DateTime.Now.Ticks)

    ' The handler is attached and the worker started before the first record is written, so no
    ' early answer is lost.
    AddHandler comm.DataReceived, AddressOf ReceiveByte
    wProgramming.RunWorkerAsync(_programType)

    Dim record, lastRecord As HexRecord
    lastRecord = Nothing
    _hexfile.Open()
    Do While Not _hexfile.EOF
      If gbEscapeKey Or _programState = ProgrammingState.Cancel Then
        cancelled = True
        Exit Do
      End If
      _hexfile.ReadLine()
      ' A line that is no record (a blank line) leaves the previous record current.
      record = _hexfile.CurrentLineRecord
      If record Is lastRecord Then Continue Do
      lastRecord = record
      ' Each Op is queued before its line is written, numbered from 1 by send order; the third
      ' record sent becomes Op(record, 3). An answer can therefore always find its record.
      _qOps.Enqueue(New Op(record, _numPacketsSent + 1))
      comm.WriteData(record.LineText & vbCrLf)
      _numPacketsSent += 1
      _numPacketsTotal += 1
      _numBytesSent += record.NumDataBytes
      ' DoEvents per record lets Escape and cancel handlers run, so the check at the top of the
      ' loop can stop the stream.
      Application.DoEvents()
    Loop
    _hexfile.Close()

    WaitForProgramming()
    ' False when the loop was cancelled or Escape was pressed at any point, even after all records
    ' were sent.
    Return Not (cancelled Or gbEscapeKey)
  End Function

  ''' <summary>
  ''' Splits the incoming text into single characters, so each response code is one character.
  ''' Whitespace and the '&gt;' prompt are dropped; for data "1" CR LF "&gt;" only "1" is queued.
  ''' </summary>
  Private Sub ReceiveByte(ByVal sender As Object, ByVal e As ELLARIO.Utility.EventArgs(Of String))
    Dim bytListening As String
    For position = 0 To e.Data.Length - 1
      bytListening = e.Data.Substring(position, 1)
      Select Case bytListening.Trim()
        Case ""
          'blank character put in by buffer overflow handling
        Case ">"
          ' Ignore command response divider
        Case Else
          _qResponses.Enqueue(bytListening)
      End Select
    Next position
  End Sub

  ''' <summary>
  ''' Finishes a program or verify run. It detaches ReceiveByte, clears the queues, logs the elapsed
  ''' time and, unless cancelled, reports errors and rechecks the CRC. It then re-enables the button
  ''' chosen by _programType.
  ''' </summary>
  Private Sub ReceiveDone()
    Dim strMsg As String = ""

    Try
      RemoveHandler comm.DataReceived, AddressOf ReceiveByte

    Catch ex As Exception
      'exception thrown if already removed handler
    End Try

    _qOps.Clear()
    _qStatus.Clear()
    _qResponses.Clear()

    Dim spanTotal As TimeSpan = New TimeSpan(DateTime.Now.Ticks - tsStart.Ticks)
    Log.Debug(String.Format("Background worker completed in {0} seconds.", spanTotal.TotalSeconds))

    Try
      ' Summarize any errors or warnings or missing data
      If _programState <> ProgrammingState.Cancel Then
        _box.DisplayLineIfNeeded()
        ' Both problems can appear together. For example, 3 records with errors and 98 of 100
        ' answers received gives two lines joined by a newline.
        If _numProgrammingErrors > 0 Then
          strMsg = String.Format("There were errors or warnings on {0} records.", _numProgrammingErrors)
        End If
        If _numPacketsReceived <> _numPacketsTotal Then
          If strMsg <> "" Then
            strMsg &= vbNewLine
          End If
          strMsg &= String.Format("Expected to receive {0} packets, but received {1}.", _numPacketsTotal, _numPacketsReceived)
        End If
      End If

      If (strMsg <> "") And _programState <> ProgrammingState.Cancel Then
        Application.DoEvents()
        ' Waits 1000 ms before showing the summary. The OnIdle display calls are used throughout
        ' this method.
        Delay(1000)
        _box.DisplayLineIfNeededOnIdle()
        _box.DisplayLineOnIdle(MessageTypes.Warning, strMsg)
        Log.Error(strMsg)

        Dim tableMessageType As MessageType
        tableMessageType = New MessageType(MessageTypes.Warning)
        tableMessageType.Family = FontFamily.GenericMonospace

        _box.DisplayLineOnIdle(tableMessageType, "  Records   Resp  ")
        _box.DisplayLineOnIdle(tableMessageType, "  Affected  Code  Description")
        _box.DisplayLineOnIdle(tableMessageType, "  --------  ----  -----------")
        ' Lists only codes in the target's table whose status is not Ok and whose tally is above
        ' zero. The "" code added for unknown answers is listed only when the target's table holds
        ' it.
        For Each strResp In _programmingResponses.Keys
          If _programState = ProgrammingState.Cancel Then
            Exit For
          End If
          If Not _target.HexRecordResponses.Contains(strResp) Then
            Continue For
          End If
          If _target.HexRecordResponses(strResp).Status = HexRecordStatus.Ok Then
            Continue For
          End If
          If _programmingResponses.GetTally(strResp) > 0 Then
            strMsg = String.Format("  {0,6}     {1}    {2}", _programmingResponses.GetTally(strResp), strResp, _target.HexRecordResponses(strResp).Message)
            _box.DisplayLineOnIdle(tableMessageType, strMsg)
            For Each stse As StartEnd In _programmingResponses(strResp).Items
              ' Pads 18 spaces to align under the Description column and prints each address as 4
              ' hex digits. Start &H100 and End &H10F print as "0100-010F".
              strMsg = String.Format("{0,18}{1}{2:X4}-{3:X4}", "", "Record address range: ", stse.Start, stse.End)
              _box.DisplayLineOnIdle(tableMessageType, strMsg)
            Next
            ' The tally can exceed the stored ranges; when it is above MaxItems, "...more..."
            ' marks the unlisted ones.
            If _programmingResponses.GetTally(strResp) > _programmingResponses.MaxItems Then
              strMsg = String.Format("{0,18}{1}", "", "...more...")
              _box.DisplayLineOnIdle(tableMessageType, strMsg)
            End If
          End If
        Next
      Else
        Log.Debug("No errors were detected.")
      End If

      ' Whether there were errors or not, do a final check on the CRC
      If _programState <> ProgrammingState.Cancel Then
        SendProgram_VerifyCRC()
      End If
    Catch ex As Exception
      Log.ErrorException("An error occurred when finishing program/verify operation.", ex)
    End Try

    pbar.Visible = False
    If _programType = ProgrammingType.Program Then
      enableControls(btnProgram, True)
    Else
      enableControls(btnVerify, True)
    End If
    ' Idle is set last, so WaitForProgramming returns only after the summary, the CRC check and
    ' the button re-enable are done.
    _programState = ProgrammingState.Idle
  End Sub

  ''' <summary>
  ''' Clears every step label, the connect label included, so after an abort no earlier step shows
  ''' as done.
  ''' </summary>
  Private Sub SendProgram_Aborted()
    ' If aborted, reset connection, program and verify boxes
    lblConnect.Text = ""
    lblCheckCRC.Text = ""
    lblErase.Text = ""
    lblProgram.Text = ""
    lblVerify.Text = ""

    _box.DisplayLineIfNeeded()
  End Sub

  ''' <summary>
  ''' Rechecks the target's CRC after a run and compares it with the loaded file's Crc and Checksum.
  ''' The result is shown on lblProgram or lblVerify, depending on _programType.
  ''' </summary>
  Private Sub SendProgram_VerifyCRC()
    Dim c, w As String

    If Me.gbEscapeKey Then
      Return
    End If
    If _programState = ProgrammingState.Cancel Then
      Return
    End If

    Dim lbl As Label
    If _programType = ProgrammingType.Program Then
      lbl = lblProgram
      w = "Program"
    Else
      lbl = lblVerify
      w = "Verify"
    End If

    c = SendAndWait(_target.GetCheckCRCCommand())
    If comm.EchoReceive Then
      _box.DisplayLineIfNeededOnIdle()
    End If
    If Me.gbEscapeKey Or _programState = ProgrammingState.Cancel Then
      _box.DisplayLineIfNeededOnIdle()
    ElseIf _target.IsCRCMatch(c, _hexfile.Crc, _hexfile.Checksum) Then
      If _programState <> ProgrammingState.Cancel Then
        lbl.Text = strDone
        _box.DisplayLineIfNeededOnIdle()
        Dim msg As String = w & " successful (" & c & ")"
        Log.Debug(msg)
        _box.DisplayLineOnIdle(MessageTypes.Success, msg)
      End If
    Else
      _box.DisplayLineIfNeededOnIdle()
      Dim msg As String = w & " failed (" & c & ")"
      Log.Error(msg)
      _box.DisplayLineOnIdle(MessageTypes.Error, msg)
      lbl.Text = strFailed
    End If

    _box.DisplayLineOnIdle()
  End Sub

  ''' <summary>
  ''' _targetRunning chooses the action, making the one button act as Start and Stop.
  ''' </summary>
  Private Sub btnStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStart.Click
    If Not _targetRunning Then
      StartRunningTarget()
    Else
      StopRunningTarget()
    End If
  End Sub

  Private Sub StartRunningTarget()
    Dim cmd As Command
    Dim strResult As String

    cmd = _target.GetStartCommand()
    If cmd Is Nothing Then
      Return
    End If

    lblStart.Text = "Starting..."
    _box.DisplayLinesIfNeeded(1)
    _box.DisplayLine(MessageTypeBold, "Starting the target's main program...")
    enableControls(btnStart, False)

    ' The current echo setting is saved and echo forced on, so the running program's output shows
    ' in the box. The setting is restored on failure or on Stop.
    _preRunFilterSetting = ReceiveEchoSetting
    comm.EchoReceive = True
    MessageTypes.Incoming.Echo = True
    Delay(500)
    _box.DisplayLine(MessageTypes.Help, "By design, the target might not respond to programming commands after this point. Some programs may re-enter program mode automatically. To force the target into programming mode, reset the target by cycling power or pressing its reset button, if provided. ")
    strResult = SendAndWait(cmd)
    If comm.EchoReceive Then
      _box.DisplayLineIfNeeded()
    End If

    If cmd.IsSuccessful(strResult) Then
      _box.DisplayLine()
      lblStart.Text = strDone
      ' strDone is at once replaced, so "Running..." is what the label shows.
      lblStart.Text = "Running..."
      btnStart.Text = "Stop"
      _targetRunning = True
    Else
      _box.DisplayLine(MessageTypes.Warning, "Could not start the target's main program")
      lblStart.Text = ""
      ReceiveEchoSetting = _preRunFilterSetting
      Delay(500)
      _targetRunning = False
    End If
    _box.DisplayLine()

    enableControls(btnStart, True)
  End Sub

  ''' <summary>
  ''' Only resets local state and the echo setting; the shown code sends nothing to the target.
  ''' </summary>
  Private Sub StopRunningTarget()
    lblStart.Text = ""
    btnStart.Text = "Start"
    ReceiveEchoSetting = _preRunFilterSetting
    Delay(500)
    _targetRunning = False

    enableControls(btnStart, True)
  End Sub

  ''' <summary>
  ''' Handles four cases. A blank CRC marks both CRC and Erase as done. A CRC matching the file
  ''' shows strMatch. A valid CRC that differs leads to a read of the build information. An empty
  ''' reply shows a warning unless Escape was pressed. A non-empty reply matching none of these only
  ''' prints the final blank line.
  ''' </summary>
  Private Sub btnCheckCRC_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCheckCRC.Click
    Dim checkCommand As Command
    Dim msg As String
    Dim strResult As String

    If _target.GetCheckCRCCommand() Is Nothing Then
      Return
    End If

    _box.DisplayLinesIfNeeded(1)
    msg = "Checking " & EnumDescriptionConverter.GetEnumDescription(_target.CheckType) & " on target..."
    Log.Debug(msg)
    _box.DisplayLine(MessageTypeBold, msg)
    enableControls(btnCheckCRC, False)
    checkCommand = _target.GetCheckCRCCommand()
    strResult = SendAndWait(checkCommand)
    If comm.EchoReceive Then
      _box.DisplayLineIfNeeded()
    End If

    If _target.IsErasedCRC(strResult) Then
      _box.DisplayLine(MessageTypes.Success, strResult & " (blank)")
      lblCheckCRC.Text = strDone
      lblErase.Text = strDone
    ElseIf _target.IsCRCMatch(strResult, _hexfile.Crc, _hexfile.Checksum) Then
      Log.Debug(strResult & " (matches loaded file)")
      _box.DisplayLine(MessageTypes.Success, strResult & " (matches loaded file)")
      lblCheckCRC.Text = strMatch
    ElseIf _target.IsCheckCRCSuccessful(strResult) Then
      ' The chip image spans the target header's Start to End, so ReadTarget can fill the header
      ' region that holds the firmware information.
      Dim chip As ChipMemory = New ChipMemory(_target.Header.Start, _target.Header.End, _target.BlankLocationValue, _target.BitArchitecture)
      chip.Header = _target.Header
      ' True when a hex file is loaded that has a Crc or Checksum to compare with; false means
      ' there was nothing to compare against.
      Dim isdifferent As Boolean = (_hexfile IsNot Nothing AndAlso (_hexfile.Checksum IsNot Nothing Or _hexfile.Crc IsNot Nothing))
      If isdifferent Then
        Log.Warn("Target is already programmed with non-matching firmware.")
        _box.DisplayLine(MessageTypes.Warning, "Target is already programmed with non-matching firmware.")
      Else
        Log.Warn("Target is already programmed.")
        _box.DisplayLine(MessageTypes.Warning, "Target is already programmed.")
      End If
      _box.DisplayLinesIfNeeded(1)

      _box.DisplayLine("Reading firmware info from target...")

      If ReadTarget(chip) Then
        ' The ChipLoader is used only to print the version details and is disposed right after.
        Dim cl As ChipLoader = New ChipLoader(_box)
        cl.DisplayFirmwareVersionInfo(chip)
        cl.Dispose()
        If isdifferent Then
          Log.Warn(strResult & " (doesn't match open file)")
          _box.DisplayLine(MessageTypes.Warning, strResult & " (doesn't match open file)")
        Else
          Dim wstr As String = strResult & " (a firmware file has not been loaded to compare this against)"
          Log.Warn(wstr)
          _box.DisplayLine(MessageTypes.Warning, wstr)
        End If
        lblCheckCRC.Text = strDone
      Else
        _box.DisplayLineIfNeeded()
        _box.DisplayLine(MessageTypes.Warning, "The build information could not be read from the target.")
      End If
    ElseIf strResult = "" Then
      If (gbEscapeKey) Then
        _box.DisplayLineIfNeeded()
      Else
        Log.Error("Could not obtain " & EnumDescriptionConverter.GetEnumDescription(_target.CheckType))
        _box.DisplayLine(MessageTypes.Warning, "Could not obtain " & EnumDescriptionConverter.GetEnumDescription(_target.CheckType))
      End If
      lblCheckCRC.Text = ""
    End If
    _box.DisplayLine()

    enableControls(btnCheckCRC, True)
  End Sub

  ''' <summary>
  ''' The skip option is meaningful only when CRC checking is on, so both of its controls follow
  ''' chkCheckCRC.
  ''' </summary>
  Private Sub chkCheckCRC_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkCheckCRC.CheckedChanged
    chkSkip.Enabled = chkCheckCRC.Checked
    lblSkip.Enabled = chkCheckCRC.Checked
  End Sub

End Class
