' Exchanges text commands with the target device over a serial link, reports programming progress,
' and runs the bootloader utility and the bootloader/firmware merge. SendAndWait writes a command
' and pumps the message loop until the accumulated reply matches a pattern, a one-shot timer
' lapses, or the user cancels. During programming, the wProgramming worker pairs _qResponses with
' _qOps in FIFO order and moves each pair into _qStatus; ProgressChanged, on the UI thread, drains
' _qStatus into error counts, the tally, the echo and the progress bar. Bootloader programming
' runs a ShellCommandQueue one command per RunAShellCommand call, and each started process has its
' Exited event wired to Executor_Exited. EndShellCommandQueue reports the outcome from
' _bootloaderFailures and the download link's visibility, which UpdateBootloaderUtilityState sets.
Imports System.Text
Imports System.IO
Imports System.Threading
Imports CALVEREX.Components
Imports CALVEREX.FirmwareProgrammer.Actions
Imports CALVEREX.FirmwareProgrammer.HexRecords
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports CALVEREX.FirmwareProgrammer.Conversions
Imports CALVEREX.FirmwareProgrammer.Logging
Imports System.Resources
Imports System.ComponentModel
Imports CALVEREX.ELLARIO.Utility.WinForms.Net20
Imports CALVEREX.ELLARIO.Utility
Imports CALVEREX.ELLARIO
Imports CALVEREX.FirmwareProgrammer.Enums
Imports CALVEREX.RichTextBoxEx

Partial Public Class frmMain
    Inherits Form

#Region "Communications"

    ''' <summary>
    ''' Sends the given message, waiting for a match and returning a value.
    ''' </summary>
    ''' <param name="msg">The message to send to the serial port.</param>
    ''' <param name="strMatch">The regex pattern to use when verifying the response is a match. It will match everything if set to empty string.</param>
    ''' <param name="strReturn">The regex pattern to use when returning a value. It will return the entire response if set to empty string.</param>
    ''' <param name="waitTime">The time in milliseconds (not 100% accurate) to stop waiting for a match.</param>
    ''' <returns>The value matched or response; empty string on timeout.</returns>
    Public Function SendAndWait(msg As String, strMatch As String, strReturn As String, waitTime As Long, Optional ByVal suppressMessages As Boolean = False) As String
        ' Blocks the caller without freezing the UI: it loops on Application.DoEvents instead of
        ' sleeping. The one-shot timer's Enabled flag is the only timeout signal. An empty result
        ' means any of three things: a cancel before sending, a timeout with an empty reply, or a
        ' caught exception.
        Dim timer As New System.Timers.Timer
        Dim endWait As DialogResult
        Try
            ' An escape or cancel returns "" before anything is written, which callers see the
            ' same as a timeout.
            If gbEscapeKey Or _programState = ProgrammingState.Cancel Then Return ""

            Dim retval As String = ""
            ' Clears input left over from earlier exchanges so it cannot satisfy this command's
            ' match pattern.
            comm.IncomingString = "" 'empty the input buffer

            ' Character code 3 is sent bare, without a trailing newline. A lone newline and a 250
            ' ms pause go ahead of it. Every other message gets a newline appended.
            If msg = System.Convert.ToChar(3) Then
                comm.WriteData(vbNewLine)
                Delay(250)
                comm.WriteData(msg)
            Else
                comm.WriteData(msg & vbNewLine)
            End If

            Log.Trace("tx:" & Conversions.Convert.StringToAscii(msg))

            ' Retry means "keep waiting". Only the timer lapsing changes it to Cancel, and later
            ' code uses Cancel to decide whether to warn about a timeout.
            endWait = Windows.Forms.DialogResult.Retry
            timer.Interval = waitTime
            ' With AutoReset off, the timer fires once and then reports Enabled = False, and the
            ' loop polls that flag.
            timer.AutoReset = False
            timer.Start()
            While endWait = Windows.Forms.DialogResult.Retry
                retval = retval & comm.IncomingString
                ' An empty strMatch matches any text, so with an empty pattern the loop exits on
                ' its first pass, whether or not a reply has arrived.
                Dim rx As New TimedRegex(strMatch)
                ' Only CR+LF pairs are flattened to spaces, so a pattern can span reply lines. A
                ' lone LF is left in place.
                Dim vv As String = retval.Replace(vbCrLf, " ")
                Try
                    If (rx.Match(vv).Success) Then
                        'match successful!
                        Exit While
                    End If
                Catch timedOutException As TimeoutException
                    ' Only the start of the text goes into the log. For example, a 25-character
                    ' reply is logged as its first 20 characters followed by "...".
                    Dim patternToDisplay As String = vv.Substring(0, Math.Min(vv.Length, 20))
                    If vv.Length > 20 Then patternToDisplay &= "..."
                    Log.Error("Timed out while processing RegEx on '" & patternToDisplay & "'")
                    Exit While
                End Try
                ' Once the interval lapses, the loop still finishes this pass and then ends at the
                ' While test.
                If Not timer.Enabled Then
                    endWait = Windows.Forms.DialogResult.Cancel
                End If
                ' A cancel ends the wait early but leaves endWait at Retry, so no timeout warning
                ' is shown for it.
                If gbEscapeKey Or _programState = ProgrammingState.Cancel Then Exit While
                Application.DoEvents()
            End While
            ' When receive echo is on, the reply is held for an extra 250 ms after the match.
            If comm.EchoReceive Then
                timer.Interval = 250
                timer.Start()
                While timer.Enabled
                    Application.DoEvents()
                End While
            End If
            ' The warning is shown only on timeout. A match or a cancel shows nothing, and
            ' suppressMessages hides the warning too.
            If endWait = Windows.Forms.DialogResult.Cancel AndAlso suppressMessages = False Then
                _box.DisplayLineIfNeeded()

                _box.DisplayLine(MessageTypes.Warning, "Communications timed out while waiting for a valid response.")
            End If

            ' With an extraction pattern, a failed match gives Match.Empty, whose Value is "". So
            ' a non-matching reply also returns "".
            If strReturn = "" Then
                strReturn = retval
            Else
                Dim r As Match = Regex.Match(retval, strReturn)
                strReturn = r.Value
            End If
            Log.Trace("tx:" & Conversions.Convert.StringToAscii(strReturn))
            Return strReturn
        Catch ex As Exception
            ' Any exception is logged, shown unless suppressed, and turned into "" by the Return
            ' below.
            Log.ErrorException("The serial port has encountered a problem", ex)

            If Not suppressMessages Then DisplaySerialPortError(ex)
        End Try
        Return ""
    End Function

    Private Sub DisplaySerialPortError(ex As Exception)
        Dim msg As String = "The serial port has encountered a problem: " & ex.Message
        _box.DisplayLineIfNeeded()
        _box.DisplayLine(MessageTypes.Error, msg)
        _box.DisplayLine(MessageTypes.Help, "To resume communications, try the following, pressing the Connect button after each, until communication is restored.")
        _box.StartBulletPoints()
        _box.DisplayLine(MessageTypes.Help, "Disconnect and reconnect the USB cable.")
        _box.DisplayLine(MessageTypes.Help, "Disconnect the USB cable, exit and restart the program, reconnect the cable.")
        _box.DisplayLine(MessageTypes.Help, "Disable and enable the COM port in Windows Device Manager.")
        _box.DisplayLine(MessageTypes.Help, "Restart your computer.")
        _box.EndBulletPoints()
    End Sub

    ''' <summary>
    ''' Waits while still processing window messages. The timer elapses on a thread-pool thread and
    ''' clears Enabled. nMSecs must be positive, because a zero or negative Interval makes
    ''' System.Timers.Timer throw ArgumentException.
    ''' </summary>
    Public Shared Sub Delay(nMSecs As Integer)
        Dim timer As New System.Timers.Timer
        timer.Interval = nMSecs
        timer.AutoReset = False
        timer.Start()
        While timer.Enabled
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' Upper-cases only the first character, so "port open" becomes "Port open". An empty string
    ''' throws, because Substring(0, 1) needs at least one character.
    ''' </summary>
    Private Function Capitalize(text As String) As String
        Return text.ToUpper().Substring(0, 1) & text.Substring(1, text.Length - 1)
    End Function

#End Region

#Region "Output Textbox"

    ''' <summary>
    ''' The output box is display-only. The caret is hidden again after every text change, click,
    ''' resize and layout of the box.
    ''' </summary>
    Private Sub rtbOutput_TextChanged(sender As Object, e As EventArgs) Handles rtbOutput.TextChanged
        HideCaret(rtbOutput.Handle)
    End Sub

    Private Sub rtbOutput_Click(sender As Object, e As EventArgs) Handles rtbOutput.Click
        HideCaret(rtbOutput.Handle)
    End Sub

    Private Sub rtbOutput_Resize(sender As Object, e As EventArgs) Handles rtbOutput.Resize
        HideCaret(rtbOutput.Handle)
    End Sub

    Private Sub rtbOutput_Layout(sender As Object, e As LayoutEventArgs) Handles rtbOutput.Layout
        HideCaret(rtbOutput.Handle)
    End Sub

#End Region

#Region "Drag'n'Drop"

    ''' <summary>
    ''' Shared by the output box and both file text boxes. A drop is accepted only if every dropped
    ''' path ends in ".hex", compared case-insensitively; one other file rejects the whole drop.
    ''' </summary>
    Public Sub frmMain_DragEnter(sender As Object, e As DragEventArgs) Handles rtbOutput.DragEnter, txtFile.DragEnter, txtBootloaderFile.DragEnter
        Dim good As Boolean = True
        ' Non-file data, such as dragged text, is always refused.
        If e.Data.GetDataPresent(DataFormats.FileDrop, True) = True Then
            Dim fileList As [String]() = TryCast(e.Data.GetData(DataFormats.FileDrop, True), [String]())
            For Each s As [String] In fileList
                If Path.GetExtension(s).ToLower() <> ".hex" Then
                    good = False 'it's not an hex file
                    Exit For
                End If
            Next
        Else
            good = False ' it's not a file
        End If

        If good Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Passes every dropped path to OpenFiles. For the three wired controls, DragEnter has already
    ''' limited drops to sets made entirely of .hex files.
    ''' </summary>
    Public Sub frmMain_DragDrop(sender As Object, e As DragEventArgs) Handles rtbOutput.DragDrop, txtFile.DragDrop, txtBootloaderFile.DragDrop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim FileList As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
            OpenFiles(FileList)
        End If
    End Sub

#End Region

#Region "Help"

    Private Sub SetHelpFiles()
        Me.SetFirmwareProgrammerHelpFile()
        SetUSBHelpFile()
    End Sub
    ''' <summary>
    ''' If the configured help path is missing, it is derived from the executable's path. For
    ''' example, "C:\Tools\Prog.exe" becomes "c:\tools\prog.chm". The result is lower-cased, and
    ''' every ".exe" in the path is replaced.
    ''' </summary>
    Private Sub SetFirmwareProgrammerHelpFile()
        If Not File.Exists(hlp.HelpNamespace) Then
            hlp.HelpNamespace = Application.ExecutablePath.ToLower().Replace(".exe", ".chm")
        End If
        If Not File.Exists(hlp.HelpNamespace) Then
            MessageBox.Show("The help file could not be found at " & vbCrLf & hlp.HelpNamespace)
        End If
    End Sub

    Private Sub SetUSBHelpFile()
        If Not File.Exists(hlpUSB.HelpNamespace) Then
            ' The executable's file name is lower-cased so that it matches the lower-cased full
            ' path it is replaced in.
            Dim chmFilename As String = System.IO.Path.GetFileName(Application.ExecutablePath).ToLower()
            hlpUSB.HelpNamespace = Application.ExecutablePath.ToLower().Replace(chmFilename, hlpUSB.HelpNamespace)
        End If
        If Not File.Exists(hlpUSB.HelpNamespace) Then
            MessageBox.Show("The help file could not be found at " & vbCrLf & hlpUSB.HelpNamespace)
        End If
    End Sub

    Private Sub tbrHelpContents_Click(sender As Object, e As EventArgs) Handles tbrHelpContents.Click
        Help.ShowHelp(Me, hlp.HelpNamespace)
    End Sub

    Private Sub tbrUSBHelpContents_Click(sender As Object, e As EventArgs) Handles tbrUSBHelpContents.Click
        Help.ShowHelp(Me, hlpUSB.HelpNamespace)
    End Sub

    ''' <summary>
    ''' Only F1 is handled here; it opens the main program help, not the USB help.
    ''' </summary>
    Private Sub frmMain_HelpKeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.F1
                Help.ShowHelp(Me, hlp.HelpNamespace)
        End Select
    End Sub

#End Region

#Region "Exception-Generation Techniques"

    ''' <summary>
    ''' Test hook that throws on the calling thread, normally the UI thread, to exercise the
    ''' exception handling.
    ''' </summary>
    Private Sub GenerateException()
        Throw New Exception("This is a test of the exception system.")
    End Sub

    ''' <summary>
    ''' Throws on a new thread. Application.ThreadException does not catch such exceptions; they
    ''' reach AppDomain.UnhandledException instead.
    ''' </summary>
    Private Sub GenerateNonUIException()
        Dim newThread As New Threading.Thread(AddressOf GenerateNonUIException_newThread_Execute)
        newThread.Start()
    End Sub

    Private Sub GenerateNonUIException_newThread_Execute()
        Throw New Exception("This is a test of the exception system for an exception occuring on the non-UI thread.")
    End Sub

#End Region

#Region "Exception Display"

    ''' <summary>
    ''' Shared, so it works through the default form instance My.Forms.frmMain rather than through
    ''' Me.
    ''' </summary>
    Public Shared Sub DisplayException(moduleName As String, ByVal e As Exception)

        ' A minimized main window is restored and brought forward first, so the message box
        ' appears over a visible window.
        If My.Forms.frmMain.WindowState = FormWindowState.Minimized Then
            With My.Forms.frmMain
                .WindowState = FormWindowState.Normal
                .Show()
                .Activate()
                .BringToFront()
            End With
        End If

        ' The message names the reporting module and the method that threw, taken from the
        ' exception's TargetSite.
        Dim msg As String = "Exception: " & e.Message _
                & ControlChars.CrLf & "Module: " & moduleName _
                & ControlChars.CrLf & "Method: " & e.TargetSite.Name

        Dim caption As String = "Unexpected Exception"

        MessageBox.Show(msg, caption, MessageBoxButtons.OK)
        Log.ErrorException(caption, e)
    End Sub

#End Region

#Region "Copy Selected Text"

    ''' <summary>
    ''' An empty SelectedText also covers having no selection at all, and in that case the whole
    ''' output text is copied.
    ''' </summary>
    Private Sub CopyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToolStripMenuItem.Click, CopyToolStripButton.Click
        ' This fixes the bug in the RichEditBox that if you select all the text, but do not select the entire last line of text, the clipboard is set to an empty string.
        If String.IsNullOrEmpty(rtbOutput.SelectedText) Then

            ' The user's selection is saved here and restored after SelectAll, so copying does not
            ' visibly change what is selected.
            Dim ss As Integer = rtbOutput.SelectionStart
            Dim sl As Integer = rtbOutput.SelectionLength
            rtbOutput.SuspendLayout()
            rtbOutput.SelectAll()
            rtbOutput.Copy()
            rtbOutput.SelectionStart = ss
            rtbOutput.SelectionLength = sl
            rtbOutput.ResumeLayout()

        Else
            rtbOutput.Copy()
        End If
    End Sub

#End Region

#Region "Check for Update"

    Private Sub CheckForUpdateToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CheckForUpdateToolStripMenuItem.Click
        AutoUpdateChecker.CheckForApplicationUpdatesNow()
    End Sub

#End Region

#Region "Background Workers"

    ''' <summary>
    ''' Runs on the worker thread. The i-th queued response is assumed to belong to the i-th queued
    ''' operation. Pairs move to _qStatus, and only ProgressChanged on the UI thread consumes them.
    ''' The Boolean result is read by RunWorkerCompleted.
    ''' </summary>
    Private Sub wProgramming_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles wProgramming.DoWork
        Dim didReceiveNonSkippedPacket As Boolean
        Dim done As Boolean
        Try

            ' DateTime ticks wrapped in a TimeSpan serve as a timestamp. timeLastResponseReceived
            ' is updated after each pair to measure gaps.
            Dim progressRate As TimeSpan = New TimeSpan(DateTime.Now.Ticks)
            ' Progress is reported only when more than 100 ms have passed since the previous pair.
            ' For example, pairs arriving every 20 ms produce no reports inside this loop; the
            ' drain loop below covers them.
            Dim progressRateMax As TimeSpan = New TimeSpan(0, 0, 0, 0, 100) '0.1 seconds
            Dim timeExpired As TimeSpan = New TimeSpan(0, 0, 5) '5 seconds
            Dim timeLastResponseReceived As TimeSpan = progressRate


            While Not done
                If _programState = ProgrammingState.Cancel Then Exit While

                ' Pairs are formed only while both queues hold items. An unmatched response or
                ' operation waits for its partner on a later pass.
                While _qResponses.Count > 0 AndAlso _qOps.Count > 0
                    If _programState = ProgrammingState.Cancel Then Exit While

                    Dim response As String = _qResponses.Dequeue()
                    Dim queuedOp As Op = _qOps.Dequeue()
                    queuedOp.Response = response

                    _qStatus.Enqueue(queuedOp)

                    ' Send a signal telling the UI thread to redraw.
                    If (DateTime.Now.Ticks - timeLastResponseReceived.Ticks) > progressRateMax.Ticks Then wProgramming.ReportProgress(0, e.Argument)


                    ' The end-of-file record's response is the only path that sets the result to
                    ' True.
                    If queuedOp.Record.IsEndOfFileRecord Then
                        done = True
                        didReceiveNonSkippedPacket = True
                        Exit While
                    End If

                    timeLastResponseReceived = New TimeSpan(DateTime.Now.Ticks)
                End While

                ' If no pair arrives for 5 seconds, the loop ends with the result still False.
                ' Otherwise the worker polls every 200 ms.
                If (DateTime.Now.Ticks - timeLastResponseReceived.Ticks) > timeExpired.Ticks Then
                    done = True
                Else
                    If _programState = ProgrammingState.Cancel Then Exit While
                    Thread.Sleep(200)
                End If
            End While

            ' while stats remain to be updated...
            While _qStatus.Count > 0
                ' Send a signal telling the UI thread to redraw.
                If _programState = ProgrammingState.Cancel Then Exit While

                ' Keeps posting progress events until the UI thread has drained _qStatus, so every
                ' paired response is counted before completion.
                wProgramming.ReportProgress(0, e.Argument)
            End While
            ' CancelAsync only raises CancellationPending; the worker is already finishing at this
            ' point.
            If _programState = ProgrammingState.Cancel Then wProgramming.CancelAsync()

        Catch ex As Exception
            Log.ErrorException("Error while pairing programming responses.", ex)
        End Try

        ' True only when the end-of-file response arrived. Any exception above is logged and
        ' leaves False.
        e.Result = didReceiveNonSkippedPacket
    End Sub

    ''' <summary>
    ''' Each event drains the whole of _qStatus, so one call can process many operations. _qStatus
    ''' may also already be empty when an event arrives.
    ''' </summary>
    Private Sub wProgramming_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles wProgramming.ProgressChanged
        ' This is executed on the UI thread, and can modify the UI.

        Try

            Dim nBytesReceived As Integer = 0

            ' The bar's maximum is refreshed on every event, in case _numBytesTotal was set after
            ' the bar was last sized.
            pbar.Maximum = _numBytesTotal
            If _programState = ProgrammingState.Cancel Then wProgramming.CancelAsync()

            While _qStatus.Count > 0
                If gbEscapeKey Or _programState = ProgrammingState.Cancel AndAlso Not wProgramming.CancellationPending Then wProgramming.CancelAsync()

                Dim queuedOp As Op = _qStatus.Dequeue()

                Dim r As HexRecord = queuedOp.Record
                Dim rrc As HexRecordResponseCode = Nothing
                ' The target's own protocol turns the raw reply for this record type into a status
                ' and a response code.
                rrc = _target.GetHexRecordResponse(r.Type, queuedOp.Response)

                nBytesReceived = r.NumDataBytes

                ' Skipped responses do not count as received, but they still count as errors
                ' below, because Skipped is not Ok.
                If rrc.Status <> HexRecordStatus.Skipped Then
                    _numPacketsReceived += 1
                End If
                If rrc.Status <> HexRecordStatus.Ok Then
                    _numProgrammingErrors += 1
                End If
                ' The tally covers the half-open range from the record's address up to address
                ' plus data length. For example, 16 bytes at 0x100 cover 0x100 to 0x110.
                _programmingResponses.AddToTally(rrc.Response, queuedOp.Record.Address32, queuedOp.Record.Address32 + queuedOp.Record.NumDataBytes)

                If tbrEcho_ReceiveNone.Checked Then
                    ' do not echo anything
                Else
                    rrc.Display(_box, queuedOp.Response)
                End If

                ' Only types "00" and "01" advance the byte count; type "04" records add nothing.
                If nBytesReceived > 0 Then
                    If r.Type = "00" Or r.Type = "01" Then
                        _numBytesReceived = _numBytesReceived + nBytesReceived

                        ' Value is left unchanged once the running count passes the maximum,
                        ' because a ProgressBar value above Maximum throws.
                        If _numBytesReceived <= _numBytesTotal Then
                            pbar.Value = _numBytesReceived
                        End If

                        Dim sbt As String = String.Format("{0}/{1}", _numBytesReceived, _numBytesTotal)
                        ' UserState is the worker argument passed through ReportProgress. It
                        ' decides whether the Program or the Verify label shows text such as
                        ' "512/4096".
                        If CType(e.UserState, ProgrammingType) = ProgrammingType.Program Then
                            lblProgram.Text = sbt
                        Else
                            lblVerify.Text = sbt
                        End If
                    ElseIf r.Type = "04" Then
                    End If
                End If
            End While
        Catch x  As AbortRetryIgnoreOperationException
            ' This exception ends the current drain quietly. Operations still in _qStatus remain
            ' queued for the next progress event.
            Exit Sub
        Catch ex As Exception
            Log.ErrorException("Error while updating programming progress.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' A second handler on ProgressChanged. It has no effect beyond the check on
    ''' CancellationPending.
    ''' </summary>
    Private Sub wProgramming_Cancel(sender As Object, e As EventArgs) Handles wProgramming.ProgressChanged
        If wProgramming.CancellationPending Then
            ' break and end the worker thread if we ever get a cancel message
            Dim myint As Integer = 0 ' set breakpoint on this line
        End If
    End Sub

    ''' <summary>
    ''' Success here requires both the end-of-file response (a True result) and a zero error count.
    ''' Whatever the outcome, ReceiveDone runs.
    ''' </summary>
    Private Sub wProgramming_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles wProgramming.RunWorkerCompleted
        ' This is executed on the UI thread, and can modify the UI.

        If (CBool(e.Result) And _numProgrammingErrors = 0) Then
            ' display result as progress (complete)
        ElseIf e.Cancelled Then
            ' indicate an incomplete process, not successful, not aborted either

        Else
            ' anything else!
        End If

        ReceiveDone()
    End Sub

#End Region

#Region "text export code"

    ''' <summary>
    ''' The clicked item decides which chip is exported. The bootloader button uses the bootloader
    ''' target; other item names containing "Pic" use the controller's target; anything else uses
    ''' the main target.
    ''' </summary>
    Private Sub btnExportToText_Click(sender As Object, e As EventArgs) Handles btnExportProgramToText.Click, btnExportBootloaderToText.Click
        Dim initialFilePath As String
        Dim controlName As String = DirectCast(sender, ToolStripItem).Name
        Dim isBootloaderFile As Boolean = (controlName = btnExportBootloaderToText.Name)
        ' GetCurrentFilePath returns a path without an extension, so c:\fw\board.hex suggests
        ' c:\fw\board.txt.
        initialFilePath = GetCurrentFilePath(isBootloaderFile) & ".txt"
        dlgSave.Filter = "Text files (*.txt)|*.txt"
        dlgSave.FileName = initialFilePath
        dlgSave.DefaultExt = "txt"
        If dlgSave.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            initialFilePath = dlgSave.FileName
            If isBootloaderFile Then
                _bootloaderTarget.Chip.ExportToText(initialFilePath)
            Else
                If controlName.Contains("Pic") Then
                    _picController.Target.Chip.ExportToText(initialFilePath)

                Else
                    _target.Chip.ExportToText(initialFilePath)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gets the path suitable for a save dialog filename.
    ''' </summary>
    Friend Function GetCurrentFilePath(ByVal isBootloader As Boolean) As String
        ' Chooses a folder and base name in this order: the current _filepath, then the bootloader
        ' file (only when isBootloader is True), then the hex file, then My Documents. In the last
        ' case the name keeps ".hex", so the export above would suggest "hexfile.hex.txt".
        Dim initialFilePath As String = ""
        Dim initialFilename As String = ""
        If File.Exists(_filepath) Then
            initialFilePath = Path.GetDirectoryName( _filepath)
            initialFilename = Path.GetFileNameWithoutExtension(_filepath)
        Else
            If isBootloader AndAlso File.Exists(_bootloaderFile.FileName) Then
                initialFilePath = Path.GetDirectoryName(_bootloaderFile.FileName)
                initialFilename = Path.GetFileNameWithoutExtension(_bootloaderFile.FileName)
            ElseIf File.Exists(_hexfile.FileName) Then
                initialFilePath = Path.GetDirectoryName(_hexfile.FileName)
                initialFilename = Path.GetFileNameWithoutExtension(_hexfile.FileName)
            Else
                initialFilePath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                initialFilename = "hexfile.hex"
            End If
        End If
        Return Path.Combine(initialFilePath, initialFilename)
    End Function

    ''' <summary>
    ''' Gets the path suitable for a save dialog filename including the suggestedFilename.
    ''' </summary>
    ''' <returns>The path including the filename.</returns>
    Friend Function GetCurrentFilePath(ByVal filename As String) As String
        ' Uses the folder of _filepath only when that file exists; otherwise it uses My Documents.
        ' The given name is appended as-is.
        Dim initialFilePath As String = Path.GetDirectoryName(_filepath)
        If _filepath Is Nothing OrElse _filepath = "" OrElse File.Exists(_filepath) = False Then
            initialFilePath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        End If
        Return Path.Combine(initialFilePath, filename)
    End Function

    ''' <summary>
    ''' Builds a file-name-friendly base from the chip name. A missing target, or a name containing
    ''' "FF FF ", gives "hexfile".
    ''' </summary>
    Friend Function GetChipName(target As ITarget) As String
        Dim chipFilenameBase As String = ""
        If target Is Nothing Then
            chipFilenameBase = "hexfile"
        Else
            If target.Chip.Name.Contains("FF FF ") Then
                chipFilenameBase = "hexfile"
            Else
                chipFilenameBase = target.Chip.Name
            End If
        End If
        Try
            ' The greedy group keeps everything before the last whitespace. For example, "ABC123
            ' Rev B" becomes "ABC123 Rev", and a name with no whitespace stays whole.
            Dim chipMatch As Match = Regex.Match(chipFilenameBase, "(.*)\s.*")
            If chipMatch.Success Then chipFilenameBase = chipMatch.Groups.Item(1).Value
        Catch ex As Exception
            chipFilenameBase = "hexfile"
        End Try
        ' Removes characters that are invalid or awkward in file names, such as "/", ":", "*" and
        ' "#".
        chipFilenameBase = Regex.Replace(chipFilenameBase, "[\/:*?""<>|#{}%~&]", "")
        Return chipFilenameBase
    End Function

#End Region

#Region "Bootloader Utility Link"

    Private Sub lnkBLDownloadUtility_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkBLDownloadUtility.LinkClicked
        OpenUrl("http://www.silabs.com/products/mcu/Pages/FlashProgrammingUtilities.aspx")
    End Sub

#End Region

#Region "Bootloader Utility"

    ''' <summary>
    ''' The bootloader group is enabled only for the bootloader target type. The utility path is
    ''' resolved from the stored path, then a guessed default, then (when not quiet) the browse
    ''' handler. Other methods read the download link's visibility as the "utility missing" flag.
    ''' </summary>
    Private Sub UpdateBootloaderUtilityState(quiet As Boolean)
        If _bootloaderTarget Is Nothing OrElse Not TypeOf _bootloaderTarget Is TargetC8051F130Bootloader Then
            grpBootloader.Enabled = False
            txtBLPath.Text = ""
        Else
            grpBootloader.Enabled = True
            Dim target As TargetC8051F130Bootloader = TryCast(_bootloaderTarget, TargetC8051F130Bootloader)
            ' Keeps the stored path when the file is still there; otherwise it falls back to the
            ' guessed default.
            If File.Exists(target.BootLoaderUtilityPath) Then
                target.BootLoaderUtilityPath = target.BootLoaderUtilityPath
            Else
                If File.Exists(target.GuessDefaultBootloaderPath()) Then
                    target.BootLoaderUtilityPath = target.GuessDefaultBootloaderPath()
                Else
                    If Not quiet Then
                        btnOpenBootloaderUtility_Click(btnOpenBootloaderUtility, EventArgs.Empty)
                    End If
                End If
            End If

            ' The path box and the hidden link reflect whether a utility file exists after all the
            ' fallbacks above.
            If File.Exists(target.BootLoaderUtilityPath) Then
                txtBLPath.Text = target.BootLoaderUtilityPath
                lnkBLDownloadUtility.Visible = False
            Else
                lnkBLDownloadUtility.Visible = True
                If Not quiet Then
                    Dim msg As String = "The bootloader utility could not be found. " & vbCrLf & "Bootloader programming cannot continue."
                    MessageBox.Show(msg, "Bootloader error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the command queue for the bootloader file and starts it. A missing target, a rejected
    ''' file name, or a Nothing queue stops before anything runs.
    ''' </summary>
    Private Sub btnExecuteBootloaderUtility_Click(sender As Object, e As EventArgs) Handles btnBLProgram.Click
        If _bootloaderTarget Is Nothing Then Return
        If CheckBootloaderFilename(_bootloaderFile.FileName) = False Then Exit Sub
        Try
            If TypeOf _bootloaderTarget Is TargetC8051F130Bootloader Then
                Dim target As TargetC8051F130Bootloader = TryCast(_bootloaderTarget, TargetC8051F130Bootloader)
                Dim shellCommands As ShellCommandQueue = target.GetBootloaderProgramCommands(_bootloaderFile)

                If shellCommands Is Nothing Then Exit Sub
                ' Not quiet, so a missing utility can prompt for a path or show an error before
                ' the commands start.
                UpdateBootloaderUtilityState(False)

                lblBLProgram.Text = "Running..."

                StartShellCommandQueue(shellCommands)
            End If
        Catch ex As Exception ' some exceptional event occurred
            _box.DisplayLine(MessageTypes.Error, String.Format("Could not start the bootloader: {0}", ex.Message))
            Log.ErrorException("Could not start the bootloader.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The suggested name joins the firmware and bootloader chip names, with "-" changed to "_" in
    ''' the firmware part. For example, chips "AB-12" and "CD" give "AB_12_CD.hex".
    ''' </summary>
    Protected Friend Sub btnBLMerge_Click(sender As Object, e As EventArgs) Handles btnBLMerge.Click
        Dim bootloaderFilename As String = GetChipName(_bootloaderTarget)
        Dim firmwareFilename As String = GetChipName(_target)
        firmwareFilename = firmwareFilename.Replace("-", "_")
        Dim intendedFilePath As String = GetCurrentFilePath(firmwareFilename & "_" & bootloaderFilename) & ".hex"
        dlgSave.Filter = "Hex files (*.hex)|*.hex"
        dlgSave.FileName = intendedFilePath
        dlgSave.DefaultExt = "hex"
        If (dlgSave.ShowDialog(Me) = Windows.Forms.DialogResult.OK) Then
            ' The merge button stays disabled during the merge. It is re-enabled after the Try, so
            ' a failure also restores it.
            enableControls(btnBLMerge, False)

            Try
                lblBLMerge.Text = "Merging..."
                _box.DisplayLine(MessageTypeBold, "Merging...")
                _box.StartBulletPoints()
                _box.DisplayLine("Bootloader: " & _bootloaderFile.FileName)
                _box.DisplayLine("Firmware  : " & _hexfile.FileName)
                _box.DisplayLine(" --->     : " & intendedFilePath)
                _box.EndBulletPoints()
                ' DoMerge writes into the bootloader chip's memory, so the export that follows
                ' contains both images.
                DoMerge()
                intendedFilePath = dlgSave.FileName
                ' The file written is the one chosen in the dialog, not the suggested path shown
                ' in the output above.
                _bootloaderTarget.Chip.ExportToHex(intendedFilePath)

                lblBLMerge.Text = strDone
                _box.DisplayLine(MessageTypes.Success, "Merged")
                _box.DisplayLine()
                _box.DisplayLine(MessageTypeBold, "Loading merged file...")
                ' Reads the merged file back from disk, so later steps work from the saved result.
                Dim mergedFile As New clsIntelHexFile(intendedFilePath)
                LoadFileToChip(_bootloaderTarget.Chip, mergedFile)

                ' A 0x000 to 0x1FF probe memory with 0xFF fill is used only to look for a build
                ' header in the merged file.
                Dim mergedHeader As New ChipMemory(&H0, &H1FF, &HFF, BitArchitecture.Bits8)
                mergedHeader.Header = New HeaderDefinition(0, 0, &H1FF)
                LoadFileHeader(mergedHeader, mergedFile)
                ' When no build description is found, _bootloaderFile keeps pointing at the
                ' original file and "Loaded" is not shown.
                If mergedHeader.BuildDescription = mergedHeader.NotDetected Then
                    ' no header detected, cannot load the file into the chip memory
                Else
                    LoadFileToChip(_bootloaderTarget.Chip, mergedFile)
                    _bootloaderFile = mergedFile
                    ' merged OK
                    _box.DisplayLine(MessageTypes.Success, "Loaded")
                End If
            Catch ex As Exception
                _box.DisplayLine(MessageTypes.Error, "The merge failed.")
                Log.ErrorException("The merge failed.", ex)
                lblBLMerge.Text = ""
            End Try

            enableControls(btnBLMerge, True)
        End If
    End Sub

    ''' <summary>
    ''' Copies firmware regions into the bootloader chip and writes per-region byte counts to the
    ''' console. The totals are kept only locally.
    ''' </summary>
    Private Sub DoMerge()
        Dim nBytes As Integer = 0
        Dim nTotalBytes As Integer = 0
        Dim nCopy As Integer = 0
        Dim nTotalCopied As Integer = 0

        For Each bank As MemoryBank In _target.Banks
            For Each region As MemoryRegion In bank.Regions
                ' The permission test is exact equality. A region with any extra or missing flag,
                ' such as a read-only one, is not copied.
                If region.Permissions = (MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable) Then
                    ' copy to the bootloader what belongs in bootloader space
                    If region.StartAddress = 229376 Then
                        Dim pause As Integer = 0
                    End If
                    nCopy = region.Size
                    nTotalBytes += nCopy
                    Console.WriteLine(String.Format("Copying {0:X4}-{1:X4}, size: {2} bytes", region.StartAddress, region.EndAddress, nCopy))
                    nBytes = _bootloaderTarget.Chip.Copy(region)
                    nTotalCopied += nBytes
                    Console.WriteLine(String.Format("Copied {0} bytes", nBytes))
                    If nCopy <> nBytes Then
                        Dim myint As Integer = 0
                    End If
                End If
            Next
        Next
    End Sub

#Region "Shell Commands"

    ''' <summary>
    ''' Resets the failure count, stores the queue, disables the program button, and runs the first
    ''' command.
    ''' </summary>
    Private Sub StartShellCommandQueue(shellCommands As ShellCommandQueue)
        _bootloaderFailures = 0

        _box.DisplayLinesIfNeeded(1)

        _box.DisplayLine(MessageTypeBold, "Running bootloader utility...")
        Try
            ' The queue is kept in a field so that later RunAShellCommand calls can take the next
            ' command from it.
            _shellCommandQueue = shellCommands
            _showBootloaderHelp = True
            enableControls(btnBLProgram, False)
            RunAShellCommand()
        Catch target As TargetException
            ' A target error during the first command is displayed and counted. Help text is
            ' turned off, and the queue is ended at once.
            target.DisplayDelegate.Invoke(_box)
            _bootloaderFailures += 1
            _showBootloaderHelp = False
            EndShellCommandQueue()
        End Try
    End Sub

    ''' <summary>
    ''' Runs at most one command per call. When the queue is empty, the sequence is finished through
    ''' EndShellCommandQueue.
    ''' </summary>
    Private Sub RunAShellCommand()
        If _shellCommandQueue.Count > 0 Then
            Dim commandAction As ShellCommand = _shellCommandQueue.Dequeue
            ' run the command
            If Not File.Exists(commandAction.Path) Then
                ' A missing executable discards all remaining commands, so none of them run.
                _box.DisplayLine(MessageTypes.Error, "The bootloader utility was not found. Aborting.")
                _shellCommandQueue.Clear()
                EndShellCommandQueue()
            Else
                _box.DisplayLine(commandAction.Message)
                Application.DoEvents()
                If tbrEcho_BootloaderCommands.Checked Then
                    ' typeCommand starts as a copy of the outgoing style and switches to a
                    ' monospace font, so the path and arguments line up.
                    Dim typeMessage As New MessageType(MessageTypes.Outgoing)
                    Dim typeCommand As New MessageType(typeMessage)
                    typeCommand.Family = FontFamily.GenericMonospace

                    _box.DisplayLine(typeMessage, "Executing command")
                    _box.StartBulletPoints()
                    _box.Display(typeMessage, "Path: ")
                    _box.DisplayLine(typeCommand, commandAction.Path)
                    _box.Display(typeMessage, "Args: ")
                    If commandAction.Arguments = "" Then
                        _box.DisplayLine(typeCommand, "(none)")
                    Else
                        _box.DisplayLine(typeCommand, commandAction.Arguments)
                    End If

                    _box.EndBulletPoints()
                    _box.DisplayLineIfNeeded()
                End If


                ' Standard output is not streamed in real time for this process.
                _process = New ShellExecutor(commandAction, _box)
                AddHandler _process.Exited, AddressOf Executor_Exited
                _process.EnableRealTimeStandardOutput = False
                _process.Start()
            End If
        Else
            EndShellCommandQueue()
        End If
    End Sub

    ''' <summary>
    ''' Reports the outcome of the bootloader run and restores the controls. _bootloaderTarget must
    ''' be the bootloader target type for the cast to succeed.
    ''' </summary>
    Private Sub EndShellCommandQueue()
        'Process the response
        Dim bootloaderTarget As TargetC8051F130Bootloader = CType(_bootloaderTarget, TargetC8051F130Bootloader)
        ' A visible download link means the utility was missing, so no success or failure message
        ' is written.
        If lnkBLDownloadUtility.Visible = True Then
            ' the bootloader utility was not found, do nothing
            lblBLProgram.Text = ""
        Else
            ' With no recorded failures, the run is reported as programmed, followed by the
            ' target's success text.
            If _bootloaderFailures = 0 Then
                lblBLProgram.Text = strDone
                _box.DisplayLine(MessageTypes.Success, "Programmed")
                _box.DisplayLine()
                bootloaderTarget.PrintBootloaderSucceededMessage(_box)
            Else
                lblBLProgram.Text = ""
                _box.DisplayLine(MessageTypes.Error, "Programing failed.")
                _box.DisplayLine()

                ' _showBootloaderHelp is cleared when the run ends on a target exception, so the
                ' target's failure help is shown only for other failures.
                If _showBootloaderHelp Then
                    bootloaderTarget.PrintBootloaderFailedMessage(_box)
                End If
            End If
        End If
        ' Quiet refresh, so finishing a run never triggers a browse prompt or a message box.
        UpdateBootloaderUtilityState(True)

        lblConnect.Text = ""
        enableControls(btnBLProgram, True)
        _box.DisplayLine()
    End Sub

#End Region

#End Region

End Class
