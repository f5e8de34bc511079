' Reads firmware back from the connected target over the serial port, saves it as an Intel hex
' file and checks it, and also holds the form's toolbar, echo, keyboard and control-enabling
' handlers. btnRead_Click drives the read: it checks the chip's CRC with SendAndWait, asks for a
' save location, and calls ReadTargetToFile to write the dump. When the build is not detected it
' also calls ReadTarget to fill _target.Chip. The saved file is then loaded into a second target
' so its CRC or checksum can be compared with the chip's. Both readers switch comm to line reads
' and restore byte reads afterwards, share pbar, and stop early when gbEscapeKey is set by the
' Escape handler; tmrEscapeKey clears it again.
Imports System.Threading
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords

Imports ELLARIO.Utility.Net20.Hex
Imports ELLARIO.Utility.WinForms.Controls
Imports ELLARIO.Utility
Imports CALVEREX.FirmwareProgrammer.Logging
Imports System.IO

Partial Public Class frmMain
  Inherits System.Windows.Forms.Form


#Region "Private Declarations"

#End Region

#Region "Controls"

#End Region


  ''' <summary>
  ''' Sends the dump command for the chip's header range and parses each returned line as a
  ''' HexRecord, storing data records into chip. Returns True only when Escape was not pressed and
  ''' the counted data bytes reach the expected total. The loop ends on an end-of-file record, when
  ''' the total is reached, when five seconds pass after the last non-empty line, or on Escape.
  ''' </summary>
  Private Function ReadTarget(ByRef chip As ChipMemory) As Boolean
    Dim rtn As Boolean = False
    Dim hexFile As clsIntelHexFile
    Dim numDataBytes As Integer
    Dim currentBank As Integer

    Dim bytesWritten As Integer

    ' Calculate the number of bytes in the chip to be programmed
    ' since each hex file line (record) can vary and we don't know
    ' how many lines will be in the file (it's a variable length file)
    Dim totalBytesInFile As Integer = _target.Header.End - _target.Header.Start + 1

    Dim totalBytesNotWritten As Integer

    ' Initialize the progress bar
    pbar.Value = 0
    ' The +1 makes the range inclusive: with Start &H0000 and End &H00FF the bar expects 256
    ' bytes.
    pbar.Maximum = totalBytesInFile
    pbar.Visible = True

    ' Give the chip time to settle
    Delay(500)

    ' Clear the buffer
    comm.IncomingString = ""
    comm.IncomingLines.Clear()
    ' Line mode makes comm.ReadLine return whole responses; byte mode is restored after the Try,
    ' which still runs after an exception because the Catch does not rethrow.
    comm.ReadMethod = clsSerialPort.ReadType.Lines

    Dim response As String = ""

    hexFile = New clsIntelHexFile()

    ' AutoReset False makes the timer fire once and then report Enabled = False, which the loop
    ' checks after each read as its idle timeout.
    Dim t As Timers.Timer = New Timers.Timer(5000)
    t.AutoReset = False
    t.Start()

    Dim totalBytesToRead As Integer = totalBytesInFile
    Dim bytesReadInFile As Integer = 0
    Dim lineNumber As Integer = 0

    Dim errorsCounter As WriteOp = New WriteOp()

    Try

      Dim cmd As Command

      cmd = _target.GetDumpCommand(chip.Header.Start, chip.Header.End)

      comm.WriteData(cmd.CommandString & vbCrLf)

      Do While hexFile.EOF = False
        lineNumber += 1
        ' Read the response
        response = comm.ReadLine().Trim

        If response <> "" Then
          Dim rec As HexRecord
          ' currentBank carries the base set by the most recent 04 record into each new record; it
          ' starts at 0.
          rec = New HexRecord(response, currentBank)

          numDataBytes = rec.NumDataBytes
          bytesReadInFile += numDataBytes

          ' Increment the progress bar according to how many bytes 
          ' were in the current line (record) just read from the 
          ' hex file
          pbar.Increment(numDataBytes)

          ' Type 00 data is stored into chip, 01 ends the loop, and 04 sets currentBank = Bank *
          ' &H10000, so Bank 2 gives &H20000 for later records; other types only add to the byte
          ' count.
          If rec.Type = "00" Then

            Dim writeOperation As WriteOp
            writeOperation = New WriteOp(lineNumber, rec.Address32, rec.Data)
            chip.WriteOp(writeOperation)

            ' The shortfall between record bytes and bytes the chip accepted accumulates, e.g. a
            ' 16-byte record with 12 accepted adds 4.
            bytesWritten = chip.Write(rec.Address32, rec.Data)
            ' Keep track of the data that couldn't be written
            totalBytesNotWritten += (numDataBytes - bytesWritten)

          ElseIf rec.Type = "01" Then
            '...End of file record
            Exit Do
          ElseIf rec.Type = "04" Then
            ' Extended Segment Address Record
            currentBank = rec.Bank * &H10000
          End If

          ' Restarting only after a non-empty line means blank lines do not extend the five-second
          ' wait.
          t.Stop()
          t.Start()
          ' Exact equality lets the loop stop as soon as the expected bytes arrive, even before
          ' any 01 record.
          If bytesReadInFile = totalBytesToRead Then
            Exit Do
          End If
        End If

        If t.Enabled = False Then
          Exit Do
        ElseIf gbEscapeKey Then
          Exit Do
        End If
      Loop

      ' Not binds tighter than And, so this is (Not gbEscapeKey) And (enough bytes); a timeout
      ' with fewer bytes gives False.
      rtn = Not gbEscapeKey And (bytesReadInFile >= totalBytesToRead)

    Catch ex As Exception
      rtn = False
      Log.Error("Could not read header: " & ex.Message)
    End Try

    '... Check for errors
    Dim strError As String = ""
    ' Each WriteErrorCode except NonWriteablePermission with a nonzero count in errorsCounter
    ' gives a one-time heading, a bulleted count line and an indented address list, all queued
    ' through the OnIdle display calls.
    For Each errCode As WriteErrorCode In [Enum].GetValues(GetType(WriteErrorCode))
      If errCode = WriteErrorCode.NonWriteablePermission Then
      ElseIf errorsCounter.ErrorCodes(errCode) > 0 Then
        If strError = "" Then
          strError = "Some errors occurred while loading the file."
          _box.DisplayLineIfNeededOnIdle()
          _box.DisplayLineOnIdle(MessageTypes.Error, strError)
        End If
        _box.DisplayLineIfNeededOnIdle()
        _box.StartBulletPointsOnIdle()
        ' Only arguments 1 and 2 appear in the format, producing for example "3 errors:
        ' <description>"; the addresses are shown separately below.
        strError = String.Format( _
            "{1} errors: {2}" _
            , vbCrLf _
            , errorsCounter.ErrorCodes(errCode) _
            , EnumUtility.EnumDescriptionConverter.GetEnumDescription(errCode) _
            , errorsCounter.GetErrorAddressString(errCode) _
            )
        _box.DisplayLineOnIdle(MessageTypes.Error, strError)
        _box.EndBulletPointsOnIdle()
        _box.StartIndentOnIdle()
        strError = errorsCounter.GetErrorAddressString(errCode)
        _box.DisplayLineOnIdle(MessageTypes.Error, strError)
        _box.EndIndentOnIdle()
      End If
    Next

    ' Put the comm property back for normal communications
    comm.ReadMethod = clsSerialPort.ReadType.Bytes

    ' Let chip settle
    Delay(500)

    ' Clean up
    pbar.Visible = False

    Return rtn

  End Function

  ''' <summary>
  ''' Builds a dialog limited to .hex files that insists the chosen file and path exist; it is
  ''' returned unshown for the caller to display.
  ''' </summary>
  Public Shared Function GetHexFileOpenDialog() As OpenFileDialog
    Dim dlg As New OpenFileDialog
    With dlg
      .Title = "Open programming file"
      .DefaultExt = ".hex"
      .Filter = "Hex files (*.hex)|*.hex"
      .CheckFileExists = True
      .CheckPathExists = True
    End With

    Return dlg
  End Function

  ''' <summary>
  ''' Pre-fills the suggested name; DefaultExt adds ".hex" when the user types a name with no
  ''' extension.
  ''' </summary>
  Public Shared Function GetHexFileSaveLocationDialog(ByVal filename As String) As SaveFileDialog
    Dim dlgSave As New SaveFileDialog
    dlgSave.Filter = "Hex files (*.hex)|*.hex"
    If filename IsNot String.Empty Then
      dlgSave.FileName = filename
    End If
    dlgSave.DefaultExt = "hex"
    Return dlgSave
  End Function

  ''' <summary>
  ''' Checks the chip's CRC, and unless the chip is blank or gives no answer, dumps it to a
  ''' user-chosen hex file and compares that file's CRC or checksum with the chip's value.
  ''' </summary>
  Private Sub btnRead_Click(ByVal sender As Object, ByVal e As EventArgs) _
  Handles btnRead.Click

    ' A Nothing dump command means the target cannot dump memory, so the click does nothing and no
    ' controls are disabled.
    If (_target.GetDumpCommand(0,0) Is Nothing) Then      
      Return 
    End If
    _box.DisplayLinesIfNeeded(1)
    _box.DisplayLine(MessageTypeBold, "Reading target...")
    Log.Debug("Reading target...")

    ' Every exit after this point calls enableControls(btnRead, True) so the buttons come back.
    enableControls(btnRead, False)

    Dim cmd As Command

    cmd = _target.GetCheckCRCCommand()

    If cmd Is Nothing Then
      enableControls(btnRead, True)
      Exit Sub
    End If

    ' The response is sorted into erased, successful or empty; any other response reaches only the
    ' blank line at the end.
    Dim response As String = SendAndWait(cmd)

    ' Make sure there's a blank line after the Check CRC command prompt
    If comm.EchoReceive = True Then _box.DisplayLineIfNeeded()

    If _target.IsErasedCRC(response) Then
      Log.Debug("Target is blank.")
      _box.DisplayLine(MessageTypes.Success, response & " (blank)")
      lblCheckCRC.Text = strDone
    ElseIf _target.IsCheckCRCSuccessful(response) Then
      _target.ResetChip()

      Dim useBase As Boolean = False
      If _target Is Nothing Then
        useBase = True
      End If

      ' dlgSave is kept in a form field because its FileName is used again to load and report the
      ' saved file.
      dlgSave = GetHexFileSaveLocationDialog(Me.GetCurrentFilePath(useBase) & ".hex")
      If dlgSave.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
        _box.DisplayLinesIfNeeded(1)
        _box.DisplayLine("Save was cancelled.")
        Log.Debug("Save was cancelled.")
        lblCheckCRC.Text = strDone
      Else

        _box.DisplayLine("Reading firmware info from target...")

        If ReadTargetToFile(_target.Chip, dlgSave.FileName) Then
          _box.DisplayLineIfNeeded()

          ' With no detected build, the CRC is read again and ReadTarget fills _target.Chip so
          ' ChipLoader can show version info; response now holds this newer CRC, which is the one
          ' compared below.
          If _target.Chip.BuildDescription = _target.Chip.NotDetected Then
            _box.DisplayLine("Checking target info...")
            Application.DoEvents()

            If _target.GetCheckCRCCommand() Is Nothing Then
              _box.DisplayLine("Cannot check the file against the chip... chip does not support the operation.")
              _box.DisplayLine()
              enableControls(btnRead, True)
              Return
            End If
            cmd = _target.GetCheckCRCCommand()

            response = SendAndWait(cmd)

            If Not _target.IsCheckCRCSuccessful(response) Then
              _box.DisplayLine("Could not read the CRC on the chip.")
              _box.DisplayLine()
              enableControls(btnRead, True)
              Return
            End If

            Dim isFirmwareValid As Boolean
            isFirmwareValid = ReadTarget( _target.Chip )

            If isFirmwareValid Then
              Dim loader As ChipLoader
              loader = New ChipLoader(_box)

              loader.DisplayFirmwareVersionInfo(_target.Chip)

              loader.Dispose()
            End If
          End If

          _box.DisplayLine("Checking file...")

          Application.DoEvents()

          ' Now get the crc for the file that was just dumped
          Dim fileTarget As ITarget = TargetFactory.CreateTarget(_target.TargetChip, New Version(_target.Chip.BuildVersion))
          ' A separate target of the same chip type and build version gets its own memory image
          ' from the saved file, so its CRC or checksum is computed without touching _target.
          fileTarget.ResetChip()
          LoadFileToChip( fileTarget.Chip, New clsIntelHexFile(dlgSave.FileName) )
          Dim strFileCheckSum As String = ""
          Dim strFileCRC As String = ""

          ' Only one of the two strings is filled, as four hex digits (0x1A2B gives "1A2B"); the
          ' other stays empty, so joining them shows just the computed value.
          If fileTarget.CheckType = CheckTypes.Checksum Then
            strFileCheckSum = fileTarget.GetChecksumTotal().ToString("X4")
          Else
            strFileCRC = fileTarget.GetCrcTotal().ToString("X4")
          End If

          Dim strCheckType As String
          strCheckType = EnumUtility.EnumDescriptionConverter.GetEnumDescription(_target.CheckType)

          If fileTarget.IsCRCMatch(response, strFileCRC, strFileCheckSum) Then
            _box.DisplayLine( _
                MessageTypes.Success, _
                strCheckType & " matches: " & strFileCRC & strFileCheckSum _
            )
            _box.DisplayLine( _
                MessageTypes.Success, _
                String.Format( _
                    "Data saved to {0}.", _
                    dlgSave.FileName _
                ) _
            )
          Else
            ' Placeholders are 0 = chip response, 1 = check type description, 2 = file value.
            _box.DisplayLine( _
                MessageTypes.Error, _
                String.Format( _
                    strCheckType & " mismatch. Target {0}, File {1} = {2}" _
                    , response _
                    , EnumUtility.EnumDescriptionConverter.GetEnumDescription(_target.CheckType) _
                    , strFileCRC & strFileCheckSum _
                    ) _
            )
          End If

          fileTarget = Nothing

          lblRead.Text = strDone
          Log.Debug("Read from target completed.")
        Else
          _box.DisplayLineIfNeeded()
          _box.DisplayLine(MessageTypes.Warning, "The data could not be read from the target.")
          Log.Error("Read from target failed.")
        End If
      End If
    ElseIf response = "" Then
      ' An empty CRC response after Escape is reported only as a line break; otherwise it is a
      ' warning.
      If gbEscapeKey Then
        _box.DisplayLineIfNeeded()
      Else
        _box.DisplayLine(MessageTypes.Warning, "Could not obtain data")
        Log.Error("Could not obtain CRC.")
      End If
      lblCheckCRC.Text = ""
    End If

    _box.DisplayLine()

    enableControls(btnRead, True)

  End Sub

  ''' <summary>
  ''' Sends the full dump command, skips two lines, and feeds each later line to clsIntelHexFile,
  ''' writing 04, non-empty 00 and 01 records to the file. Returns True only without Escape and when
  ''' counted bytes equal the chip's readable size. The Finally closes the writer on every path out
  ''' of the Try, including the early Return False.
  ''' </summary>
  Private Function ReadTargetToFile(ByRef chip As ChipMemory, ByVal hexFile As String) As Boolean
    Dim rtn As Boolean = False
    Dim line As clsIntelHexFile
    Dim record As HexRecord
    Dim currentBank As Integer
    Dim sw As StreamWriter
    ' Constructing the StreamWriter with a path creates the file or overwrites an existing one.
    sw = New StreamWriter(hexFile)

    ' Calculate the number of bytes in the chip to be programmed
    ' since each hex file line (record) can vary and we don't know
    ' how many lines will be in the file (it's a variable length file)
    Dim totalbytesofData As Integer = chip.CalculateSizeOfOperation(MemoryRegionPermissions.Readable)
    Dim totalBytesInFile As Integer = 0

    ' Initialize the progress bar
    pbar.Value = 0
    ' The bar measures against the readable size from CalculateSizeOfOperation, not the raw
    ' address range.
    pbar.Maximum = totalbytesofData
    pbar.Visible = True

    ' Give the chip time to settle
    Delay(500)

    ' Clear the buffer
    comm.IncomingString = ""
    comm.IncomingLines.Clear()
    comm.ReadMethod = clsSerialPort.ReadType.Lines

    Dim response As String = ""

    line = New clsIntelHexFile()

    Dim t As Timers.Timer = New Timers.Timer(5000)
    t.AutoReset = False
    t.Start()

    Try
      Dim cmd As Command

      Try

        cmd = _target.GetDumpCommand(0, 0)

        If cmd Is Nothing Then
          Return False
        End If

        comm.WriteData(cmd.CommandString & vbCrLf)

        ' Read out past the beginning of the command and past the first prompt
        response = comm.ReadLine().Trim
        response = comm.ReadLine().Trim

        ' Runs until the parser's EOF flag is set, five seconds pass after the last non-empty
        ' line, or Escape is pressed.
        Do While line.EOF = False

          ' Read the response
          response = comm.ReadLine().Trim

          If response <> "" Then
            line.ProcessLine(response)
            record = line.CurrentLineRecord

            If record.IsValid Then
              Dim totalBytesOfRecords As Integer
              totalBytesOfRecords = record.NumDataBytes
              currentBank = record.Bank * &H10000
              ' Every valid record's data bytes are counted, including empty data records that are
              ' not written, so skipping blank blocks does not stop the total from being reached.
              totalBytesInFile += totalBytesOfRecords

              ' Increment the progress bar according to how many bytes 
              ' were in the current line (record) just read from the 
              ' hex file
              pbar.Increment(totalBytesOfRecords)

              ' Shows progress as counted/expected, e.g. "4096/32768"; btnRead_Click later
              ' replaces it with strDone on success.
              lblRead.Text = String.Format("{0}/{1}", totalBytesInFile, totalbytesofData)

              Select Case record.Type
                Case "04"
                  ' Extended Segment Address Record
                  _box.DisplayLine()
                  _box.DisplayLine(MessageTypes.ProgrammedOk, "Bank " & record.Bank)
                  sw.WriteLine(response)

                ' Empty data records are left out of the file and marked "." on screen, while
                ' saved ones show "+".
                Case "00"
                  ' Data Record
                  ' Do we skip it?
                  If Not record.IsEmptyData Then
                    sw.WriteLine(response)
                    _box.Display(MessageTypes.ProgrammedOk, "+")
                  Else
                    _box.Display(MessageTypes.ProgrammedOk, ".")
                  End If

                Case "01"
                  ' End of File Record
                  _box.DisplayLine()
                  _box.DisplayLine(MessageTypes.ProgrammedOk, "End of data.")
                  sw.WriteLine(response)

              End Select

            Else
              Log.Trace("Invalid record.")
            End If

            t.Stop()
            t.Start()
          End If

          If t.Enabled = False Then
            Exit Do
          ElseIf gbEscapeKey Then
            Exit Do
          End If
        Loop

        ' Equality is required, so over-counting as well as under-counting gives False.
        rtn = Not gbEscapeKey And (totalBytesInFile = totalbytesofData)
      Catch exIO As IOException
        _box.DisplayLineIfNeeded()
        _box.DisplayLine(MessageTypes.Warning, "There was an error accessing the file: " & exIO.Message)
      Catch ex As Exception
        rtn = False
        Log.Error("Could not read target: " & ex.Message)
      End Try

    Finally
      ' Close the stream
      sw.Close()
    End Try
    ' Put the comm property back for normal communications
    comm.ReadMethod = clsSerialPort.ReadType.Bytes

    ' Let chip settle
    Delay(500)

    ' Clean up
    pbar.Visible = False

    Return rtn

  End Function

  Private Sub tbrClear_Click(sender As Object, e As EventArgs) Handles tbrClear.Click
    rtbOutput.Clear()
  End Sub

  Private Sub tbrWordwrap_Click(sender As Object, e As EventArgs) Handles tbrWordwrap.Click
    rtbOutput.WordWrap = tbrWordwrap.Checked
  End Sub

#Region "Echo Settings"

  Private Property ReceiveEchoSetting() As EchoSetting
    Get
      Return _receiveEchoSetting
    End Get
    Set(ByVal value As EchoSetting)
      _receiveEchoSetting = value
      SetReceiveEchoSetting(value)
    End Set
  End Property

  ''' <summary>
  ''' Keeps the three receive items mutually exclusive; only All turns on comm.EchoReceive and
  ''' incoming echo, while Selective and None both turn them off here.
  ''' </summary>
  Private Sub SetReceiveEchoSetting(ByVal echo As EchoSetting)

    tbrEcho_ReceiveSelective.Checked = (echo = EchoSetting.Selective)
    tbrEcho_ReceiveAll.Checked = (echo = EchoSetting.All)
    tbrEcho_ReceiveNone.Checked = (echo = EchoSetting.None)

    comm.EchoReceive = tbrEcho_ReceiveAll.Checked
    MessageTypes.Incoming.Echo = tbrEcho_ReceiveAll.Checked

  End Sub

  Private Sub tbrEcho_ReceiveSelective_Click(sender As Object, e As EventArgs) Handles tbrEcho_ReceiveSelective.Click

    ' Each receive handler flips its own item, then applies the result; unchecking Selective falls
    ' back to None, and unchecking All or None falls back to Selective, so one item stays checked.
    tbrEcho_ReceiveSelective.Checked = Not tbrEcho_ReceiveSelective.Checked

    If tbrEcho_ReceiveSelective.Checked Then
      SetReceiveEchoSetting(EchoSetting.Selective)
    Else
      SetReceiveEchoSetting(EchoSetting.None)
    End If

  End Sub

  Private Sub tbrEcho_ReceiveAll_Click(sender As Object, e As EventArgs) Handles tbrEcho_ReceiveAll.Click

    tbrEcho_ReceiveAll.Checked = Not tbrEcho_ReceiveAll.Checked

    If tbrEcho_ReceiveAll.Checked Then
      SetReceiveEchoSetting(EchoSetting.All)
    Else
      SetReceiveEchoSetting(EchoSetting.Selective)
    End If

  End Sub

  Private Sub tbrEcho_ReceivedNone_Click(sender As Object, e As EventArgs) Handles tbrEcho_ReceiveNone.Click

    tbrEcho_ReceiveNone.Checked = Not tbrEcho_ReceiveNone.Checked

    If tbrEcho_ReceiveNone.Checked Then
      SetReceiveEchoSetting(EchoSetting.None)
    Else
      SetReceiveEchoSetting(EchoSetting.Selective)
    End If

  End Sub

  ''' <summary>
  ''' Unlike the receive handlers, this reads the item's Checked state as it stands without flipping
  ''' it.
  ''' </summary>
  Private Sub tbrEcho_Transmit_Click(sender As Object, e As EventArgs) Handles tbrEcho_Transmit.Click

    comm.EchoTransmit = tbrEcho_Transmit.Checked
    MessageTypes.Outgoing.Echo = tbrEcho_Transmit.Checked

  End Sub

  Private Sub tbrEchoBootloaderCommands_Click( _
      sender As Object _
      , e As EventArgs _
      ) Handles tbrEcho_BootloaderCommands.Click

    tbrEcho_BootloaderCommands.Checked = Not tbrEcho_BootloaderCommands.Checked

  End Sub

#End Region

  Private Sub tbrAbout_Click(sender As Object, e As EventArgs) Handles tbrAbout.Click

    Dim splash As CALVEREX.About.frmSplashScreen
    splash = New CALVEREX.About.frmSplashScreen

    splash.StartPosition = FormStartPosition.CenterParent
    splash.ShowAboutControls()
    splash.ShowDialog()

  End Sub

  ''' <summary>
  ''' Returns value1 when Test is True, else value2; both arguments are evaluated before the call.
  ''' </summary>
  Private Function Iff(ByVal Test As Boolean, ByVal value1 As Object, ByVal value2 As Object) As Object
    If Test Then
      Iff = value1
    Else
      Iff = value2
    End If
  End Function

  ''' <summary>
  ''' In auto mode nothing changes, cursors included. With btnStart as sender while the target runs,
  ''' only Start stays enabled and bEnable sets only the cursors. Otherwise disabling turns off
  ''' every listed button, and enabling gates each button on connection, loaded files and target
  ''' support.
  ''' </summary>
  Public Sub enableControls(ByVal sender As Control, ByVal bEnable As Boolean)

    Dim ctrls() As Control = New Control() _
        { _
        btnAuto, _
        btnConnect, _
        btnRead, _
        btnErase, _
        btnLoadFile, _
        btnOpenFile, _
        btnProgram, _
        btnVerify, _
        btnCheckCRC, _
        btnStart, _
        btnBLProgram, _
        btnBLMerge _
        }

    If gbAuto Then
      Exit Sub
    End If

    Log.TraceFrames(2, "{0} controls.", Iff(bEnable, "Enabling", "Disabling"))

    If sender Is btnStart AndAlso _targetRunning Then
      For Each ctrl As Control In ctrls
        If ctrl.Name = btnStart.Name Then
          ctrl.Enabled = True
        Else
          ctrl.Enabled = False
        End If
      Next

      If bEnable Then
        rtbOutput.Cursor = Cursors.IBeam
        Me.Cursor = Cursors.Default
      Else
        rtbOutput.Cursor = Cursors.WaitCursor
        Me.Cursor = Cursors.WaitCursor
      End If

      Application.DoEvents()

    Else
      For Each ctrl As Control In ctrls
        If bEnable Then
          Select Case ctrl.Name
            Case btnErase.Name, btnCheckCRC.Name
              ' When not connected, these controls keep their previous state rather than being
              ' disabled.
              If lblConnect.Text = strDone Then
                ctrl.Enabled = bEnable
              End If
            Case btnProgram.Name, btnVerify.Name
              Dim bShouldEnable As Boolean = False
              bShouldEnable = (_hexfile.FileStatus = FileStatus.Loaded)
              bShouldEnable = bShouldEnable And (lblConnect.Text = strDone)
              ' Program also needs an erase first unless the setting allows skipping it; loaded
              ' and connected but not erased, with the setting off, gives disabled.
              If bShouldEnable And ctrl.Equals(btnProgram) Then
                bShouldEnable = _
                    (lblErase.Text = strDone OrElse My.Settings.AllowProgrammingWithoutErase)
              End If
              ctrl.Enabled = bShouldEnable
            Case btnRead.Name
              If lblConnect.Text = strDone Then
                If Not _target.GetDumpCommand(0,0) Is Nothing Then
                  btnRead.Enabled = bEnable
                Else
                  btnRead.Enabled = False
                End If
              End If
            Case btnStart.Name
              If lblConnect.Text = strDone Then
                If Not _target.GetStartCommand Is Nothing Then
                  ctrl.Enabled = bEnable
                Else
                  ctrl.Enabled = False
                End If
              End If
            Case btnBLProgram.Name
              Dim bShouldEnable As Boolean = False
              bShouldEnable = (_bootloaderFile.FileStatus = FileStatus.Loaded)
              ctrl.Enabled = bShouldEnable
            Case btnBLMerge.Name
              Dim bShouldEnable As Boolean = False
              bShouldEnable = (_bootloaderFile.FileStatus = FileStatus.Loaded)
              bShouldEnable = bShouldEnable AndAlso (_hexfile.FileStatus = FileStatus.Loaded)
              ' Merge needs two distinct file objects; this is a reference check, not a file-name
              ' comparison.
              bShouldEnable = bShouldEnable AndAlso (Not _hexfile Is _bootloaderFile)
              ctrl.Enabled = bShouldEnable
            Case Else
              ctrl.Enabled = bEnable
          End Select
        Else
          ctrl.Enabled = bEnable
        End If
      Next
      ' The port selector follows bEnable directly, with no gating.
      cboPort.Enabled = bEnable

      EnableNonProgrammingControls(bEnable)
    End If
  End Sub

  ''' <summary>
  ''' Toggles the file boxes, the bootloader group and the busy indicators. The group can be enabled
  ''' only when _bootloaderTarget is a TargetC8051F130Bootloader.
  ''' </summary>
  Private Sub EnableNonProgrammingControls(ByVal bEnable As Boolean)
    txtFile.Enabled = bEnable
    txtBootloaderFile.Enabled = bEnable
    If _bootloaderTarget Is Nothing OrElse Not TypeOf _bootloaderTarget Is TargetC8051F130Bootloader Then
      grpBootloader.Enabled = False
    Else
      grpBootloader.Enabled = bEnable
    End If

    If bEnable Then
      lblPressESC.Visible = False
      rtbOutput.Cursor = Cursors.IBeam
      Me.Cursor = Cursors.Default
    Else
      lblPressESC.Visible = True
      rtbOutput.Cursor = Cursors.WaitCursor
      Me.Cursor = Cursors.WaitCursor
    End If

    ' DoEvents lets the form repaint the cursor and labels before any blocking serial work that
    ' follows.
    Application.DoEvents()

  End Sub

  ''' <summary>
  ''' gbEscapeKey stays True until this first tick, so loops polling it between reads can exit;
  ''' controls are then re-enabled through the normal branch because sender is Nothing.
  ''' </summary>
  Private Sub tmrEscapeKey_Tick(sender As Object, e As EventArgs) Handles tmrEscapeKey.Tick
    tmrEscapeKey.Stop()
    gbEscapeKey = False
    enableControls(Nothing, True)
  End Sub


  ''' <summary>
  ''' Escape notifies the "UserCancel" registry, sets gbEscapeKey, moves a Working state to Cancel,
  ''' cancels any PIC controller operation and starts the reset timer. The abort messages appear
  ''' only while the wait cursor shows an operation in progress.
  ''' </summary>
  Private Sub frmMain_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

    Select Case e.KeyCode
      Case Keys.Escape
        AbortService.GetRegistry("UserCancel").Notify(Me)
        gbEscapeKey = True
        If _programState = ProgrammingState.Working Then
          _programState = ProgrammingState.Cancel
        End If
        If Not _picController Is Nothing Then
          _picController.CancelOperation()
        End If
        tmrEscapeKey.Start()
        e.Handled = True

        If Me.Cursor = Cursors.WaitCursor Then
          _box.DisplayLineIfNeeded()
          _box.DisplayLine(MessageTypes.Warning, "Aborting...")

          _box.DisplayLineIfNeededOnIdle()
          _box.DisplayLineOnIdle(MessageTypes.Warning, "Aborted by user")
        End If
    End Select

  End Sub

  ''' <summary>
  ''' On the terminal tab with the port open and capture on, each typed character is sent and marked
  ''' handled; write errors are shown instead of thrown.
  ''' </summary>
  Private Sub frmMain_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress

    If _currentTab Is tabTerminal Then
      If Not comm.IsOpen Then
        Exit Sub
      End If

      If rdoKeyStrokeCaptureOn.Checked Then
        Try
          comm.WriteData(e.KeyChar)
        Catch ex As Exception
          DisplaySerialPortError(ex)
        End Try
        e.Handled = True
      End If
    End If
  End Sub

  ''' <summary>
  ''' Keys are dropped unless the terminal tab is active with capture on; with capture on and the
  ''' port closed, the key is left unhandled.
  ''' </summary>
  Private Sub rtbOutput_KeyPress(sender As Object, e As KeyPressEventArgs) _
      Handles rtbOutput.KeyPress

    If _currentTab Is tabTerminal Then
      If rdoKeyStrokeCaptureOn.Checked Then
        If Not comm.IsOpen Then
          Exit Sub
        End If
      Else
        e.Handled = True
      End If
    Else
      e.Handled = True
    End If

  End Sub

  ''' <summary>
  ''' Removes every "&amp;" and uppercase "H", honours a leading minus, and parses the rest as hex:
  ''' "&amp;H1F" gives 31 and "-10" gives -16. On Error Resume Next turns a parse failure, such as a
  ''' lowercase "h", into a result of 0.
  ''' </summary>
  Public Function CHex(ByVal sHex As String) As Long
    On Error Resume Next
    sHex = sHex.Replace("&", "")
    sHex = sHex.Replace("H", "")
    If sHex.StartsWith("-") Then
      CHex = CLng("&H" & sHex.Substring(1)) * -1
    Else
      CHex = CLng("&H" & sHex)
    End If
  End Function

  ''' <summary>
  ''' Unpacks the Command's string, response pattern, return pattern and delay, passing False as the
  ''' last argument, into the other SendAndWait overload.
  ''' </summary>
  Public Function SendAndWait(ByVal command As Command) As String
    Return SendAndWait( _
        command.CommandString, _
        command.ResponsePattern, _
        command.ReturnPattern, _
        command.Delay, _
        False _
    )
  End Function

End Class
