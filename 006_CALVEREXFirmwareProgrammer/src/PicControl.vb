' This user control drives an external PIC programmer command-line utility. It builds argument
' strings for erase, program, verify, read and hold/release-reset operations and queues each one
' as a shell command. Each button handler calls RunCommand, which enqueues the command and asks
' StartShellCommandQueue to begin a run if none is active. RunAShellCommand then dequeues and
' starts one executor at a time, and Executor_Exited retries it, moves on to the next command, or
' finishes the run through EndShellCommandQueue. The queue, the current executor, the failure
' count and the running flag are shared by all of these steps, so a run must end through
' EndShellCommandQueue before another can start.
Imports System.Text.RegularExpressions
Imports ELLARIO.Utility
Imports ELLARIO.Utility.WinForms
Imports ELLARIO.Utility.WindowsUtility
Imports CALVEREX.FirmwareProgrammer.Formatting
Imports CALVEREX.FirmwareProgrammer.Logging
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords
Imports ELLARIO.Utility.ApplicationUtility

Partial Public Class PicControl

#Region "PIC Helper Class"

    ''' <summary>
    ''' Shared instance built lazily by GetInstance through the private constructor; the public
    ''' constructor compares itself with it.
    ''' </summary>
    Private Shared _instance As PicControl
    ''' <summary>
    ''' Shared across every instance, so the last form assigned by any constructor or by the Main
    ''' property is the one all instances forward to.
    ''' </summary>
    Public Shared _frmMain As frmMain
    ''' <summary>
    ''' Shown in lblProgram only when a run ends with no failed attempts and the download link
    ''' hidden.
    ''' </summary>
    Private Const strDone As String = "Success"

    Public Property Main() As frmMain

        Get
            Return _frmMain
        End Get
        Set(ByVal value As frmMain)
            _frmMain = value
        End Set
    End Property
    ''' <summary>
    ''' Bold black style used for headings such as "Running utility..." and "Reading file...".
    ''' </summary>
    Private MessageTypeBold As New MessageType(Color.Black, FontStyle.Bold)
    ''' <summary>
    ''' Executor for the command attempt now running; it is replaced on every attempt, and
    ''' EndShellCommandQueue reads its command, so the final success or failure line belongs to the
    ''' last command executed.
    ''' </summary>
    Private _process As ShellExecutor
    ''' <summary>
    ''' Becomes True only at the end of Initialize; until then cboTools_SelectedIndexChanged ignores
    ''' selection changes.
    ''' </summary>
    Private _initialized As Boolean
#End Region 'Pic Helper Class Declarations

#Region "Pic Helper Class Properties"

    Private _box As New DisplayBox()
    Public Property DisplayBox() As DisplayBox

        Get
            Return _box
        End Get
        Set(ByVal value As DisplayBox)
            _box = value
        End Set
    End Property

    Private _target As ITarget
    ''' <summary>
    ''' A value that is not a TargetPic, Nothing included, makes GuardTargetType assign a new
    ''' TargetPic through this same setter, so the stored target always ends as a TargetPic before
    ''' its identifier is read.
    ''' </summary>
    Public Property Target() As ITarget

        Get
            Return _target
        End Get
        Set(ByVal value As ITarget)
            _target = value
            GuardTargetType()
            ' Every "PIC" and then every "P" is removed after upper-casing, e.g. "p18f2458"
            ' becomes "P18F2458" and then "18F2458".
            Dim deviceName = _target.Identifier.ToUpper
            deviceName = deviceName.Replace("PIC", "").Replace("P", "") 'support p18f2458 or PIC18F2458 or 18F2458 formats
            txtCusomPic.Text = deviceName
        End Set
    End Property

    Private _hexfile As clsIntelHexFile
    ''' <summary>
    ''' The value must not be Nothing, because the setter reads its FileName to fill txtHexFile.
    ''' </summary>
    Public Property HexFile() As clsIntelHexFile

        Get
            Return _hexfile
        End Get
        Set(ByVal value As clsIntelHexFile)
            _hexfile = value
            txtHexFile.Text = _hexfile.FileName
        End Set
    End Property

    Private _utilityPath As String = ""

    Public Const DefaultUtilityPath As String = "C:\Program Files\Microchip\MPLAB IDE\Programmer Utilities\ICD3\ICD3CMD.exe"
    ''' <summary>
    ''' The getter falls back to the PICkit3CmdLocation setting whenever the field is empty,
    ''' whatever tool is selected.
    ''' </summary>
    Public Property UtilityPath() As String

        Get
            If _utilityPath = "" Then _utilityPath = My.Settings.PICkit3CmdLocation
            Return _utilityPath
        End Get
        Set(ByVal value As String)
            ' The old value is read from the field, so an unloaded path compares as "".
            Dim oldPath As String = _utilityPath
            ' A path to a missing file is not stored, but if it differs from the old path
            ' UpdateToolInfo still runs and writes the old stored path back into txtUtilityPath.
            If IO.File.Exists(value) Then
                _utilityPath = value
            End If

            If value <> oldPath Then
                UpdateToolInfo()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Mirrors the combo selection; the DirectCast in the getter needs a selected value, so it
    ''' relies on Initialize having filled cboTools.
    ''' </summary>
    Public Property ProgrammingTool() As PicProgrammerTools
        Get
            Return DirectCast(cboTools.SelectedValue, PicProgrammerTools)
        End Get
        Set(ByVal value As PicProgrammerTools)
            cboTools.SelectedValue = value
        End Set
    End Property

#End Region 'Pic Helper Class Properties

#Region "Pic Helper Class Construction and Initialization"

    ''' <summary>
    ''' Created lazily by RunCommand and emptied by EndShellCommandQueue at the end of every run.
    ''' </summary>
    Private _shellCommandQueue As ShellCommandQueue
    ''' <summary>
    ''' Reset to 0 when a run starts and raised once per failed attempt, so a command that fails
    ''' once and then succeeds on retry still leaves the count at 1 and the run ends with the
    ''' failure message.
    ''' </summary>
    Private _bootloaderFailures As Integer
    Private _showBootloaderHelp As Boolean = True
    ''' <summary>
    ''' A value above 0 means a run is active, so StartShellCommandQueue returns at once and later
    ''' RunCommand calls only add to the queue.
    ''' </summary>
    Private _shellCommandsRunning As Integer = 0

    ''' <summary>
    ''' Will attempt to return a safe instance, but use with GetInstance() if possible
    ''' </summary>
    Private Sub New()
        MyBase.New()
        InitializeComponent()
        Initialize()
    End Sub

    ''' <summary>
    ''' The public constructor never assigns _instance, so the comparison below always finds the
    ''' shared instance differs from Me and InitializeComponent runs. Initialize is not called here,
    ''' so the combo, labels and checkboxes keep their designer state until the caller runs it.
    ''' </summary>
    Public Sub New(ByVal frm As frmMain, ByVal box As DisplayBox)
        MyBase.New()
        ' On the first call this also builds and initializes the shared private instance.
        GetInstance()
        If _instance IsNot Me Then
            InitializeComponent()
        End If

        _frmMain = frm
        _box = box
    End Sub

    ''' <summary>
    ''' Builds the shared instance on the first call and returns the same object afterwards.
    ''' </summary>
    Public Shared Function GetInstance() As PicControl
        If _instance Is Nothing Then
            _instance = New PicControl
        End If
        Return _instance
    End Function

    ''' <summary>
    ''' The order matters: the tool list is filled with PicKit3 selected, the utility path is read
    ''' for that tool, and only then is _initialized set so later combo changes reload the path.
    ''' </summary>
    Public Sub Initialize()
        lblProgram.Text = ""
        lblProgram.Visible = False
        EnumLib.FillListControl(GetType(PicProgrammerTools), cboTools, PicProgrammerTools.PicKit3)
        UtilityPath = PicProgrammerToolManager.GetUtilityPath(DirectCast(cboTools.SelectedValue, PicProgrammerTools))
        _initialized = True
        UpdateToolInfo()
        chkEraseBeforeProgramming.Checked = True
        ' Checking this box clears chkHoldInReset through its CheckedChanged handler, so releasing
        ' from reset is the starting choice.
        chkReleaseReset.Checked = True
    End Sub
#End Region 'Pic Helper Class Construction and Initialization

#Region "Pic Programmer Functions, Subs, Events"
#End Region
    ''' <summary>
    ''' Drag events over the control or the hex file box go to the main form, which decides how a
    ''' dropped file is handled.
    ''' </summary>
    Private Sub PicControl_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragEnter, txtHexFile.DragEnter
        _frmMain.frmMain_DragEnter(sender, e)
    End Sub

    Private Sub PicControl_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop, txtHexFile.DragDrop
        _frmMain.frmMain_DragDrop(sender, e)
    End Sub

    ''' <summary>
    ''' Files are opened by the main form, which hands a PIC file on to this control.
    ''' </summary>
    Private Sub btnOpenHexFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpenHexFile.Click
        _frmMain.btnOpenFile_Click(sender, e)
    End Sub

    Private Sub GuardTargetType()
        If Not TypeOf Target Is TargetPic Then Target = New TargetPic
    End Sub

    ''' <summary>
    ''' Returns True at once when HexFile names an existing file. Otherwise it prompts with the main
    ''' form's open dialog and returns False on cancel or on a missing file; a chosen file becomes
    ''' the new HexFile, which also updates txtHexFile.
    ''' </summary>
    Private Function GuardFilename() As Boolean
        If HexFile Is Nothing OrElse HexFile.FileName = String.Empty Then
            'do nothing, later path will handle
        ElseIf Not IO.File.Exists(HexFile.FileName) Then
            'do nothing, later path will handle
        Else
            Return True
        End If

        'To arrive here, the file isn't specified so let's prompt for one
        With frmMain.GetHexFileOpenDialog
            If (.ShowDialog(_frmMain) = DialogResult.Cancel) Then
                Return False
            ElseIf Not IO.File.Exists(.FileName) Then
                Return False
            Else
                HexFile = New clsIntelHexFile(.FileName)

            End If
        End With

        ' The check is repeated after the dialog so the result always reflects the HexFile that
        ' RunCommand will use.
        If HexFile Is Nothing OrElse HexFile.FileName = String.Empty Then
            Return False
        ElseIf Not IO.File.Exists(HexFile.FileName) Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Always erases and then programs, whatever chkEraseBeforeProgramming says. Retries = 2 allows
    ''' up to three attempts per command. The first RunCommand starts the run; the second only
    ''' enqueues, because _shellCommandsRunning is already 1, so programming waits for the erase to
    ''' finish.
    ''' </summary>
    Public Sub OnFileChanged()
        If GuardFilename() Then
            Dim eraseCommand As New ShellCommand
            With eraseCommand
                .Retries = 2
                .Message = "Erasing..."
                .SuccessMessage = "Erased"
                .FailureMessage = "Erase failed"
                ' The arguments end in "-H", so RunCommand adds no reset option from the
                ' checkboxes; the timeout is 5000 ms.
                RunCommand(eraseCommand, "-E -H", 5000)
            End With

            Dim programCommand As New ShellCommand
            With programCommand
                .Retries = 2
                .Message = "Programming..."
                .SuccessMessage = "Programmed"
                .FailureMessage = "Programming failed"
                ' Uses the 10000 ms default timeout from the two-argument RunCommand overload.
                RunCommand(programCommand, "-M")
            End With
        Else
            _box.DisplayLine(MessageTypes.Error, "Cannot program unless a hex file is specified.")
        End If
    End Sub

    Private Sub chkReleaseReset_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkReleaseReset.CheckedChanged
        ' The two reset checkboxes exclude each other, but both may be unchecked, in which case
        ' RunCommand adds no reset option.
        If chkReleaseReset.Checked Then chkHoldInReset.Checked = False
    End Sub

    Private Sub chkHoldInReset_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkHoldInReset.CheckedChanged
        If chkHoldInReset.Checked Then chkReleaseReset.Checked = False
    End Sub

    Private Sub btnHoldReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHoldReset.Click
        Dim holdCommand As New ShellCommand
        With holdCommand
            .Message = "Holding in reset..."
            .SuccessMessage = "Holding in reset"
            .FailureMessage = "Hold failed"
            ' Because the arguments end in "-H", the reset option from the checkboxes is dropped
            ' so it cannot clash with this command.
            RunCommand(holdCommand, "-H", 5000)
        End With
    End Sub

    Private Sub btnReleaseReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReleaseReset.Click
        Dim releaseCommand As New ShellCommand
        With releaseCommand
            .Message = "Releasing from reset..."
            .SuccessMessage = "Released from reset"
            .FailureMessage = "Release failed"
            ' Likewise ends in "-L", so no second reset option is appended.
            RunCommand(releaseCommand, "-L", 5000)
        End With

    End Sub
#Region "PIC Helper Class Command Functions and Subroutines"
    ''' <summary>
    ''' The erase is queued only when the checkbox is set; no Retries value is assigned to either
    ''' command here, unlike OnFileChanged.
    ''' </summary>
    Private Sub btnProgram_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProgram.Click
        If GuardFilename() Then
            Dim eraseCommand As New ShellCommand
            If chkEraseBeforeProgramming.Checked Then
                With eraseCommand
                    .Message = "Erasing..."
                    .SuccessMessage = "Erased"
                    .FailureMessage = "Erase failed"
                    RunCommand(eraseCommand, "-E -H", 5000)
                End With
            End If

            Dim programCommand As New ShellCommand
            With programCommand
                .Message = "Programming..."
                .SuccessMessage = "Programmed"
                .FailureMessage = "Programming failed"
                RunCommand(programCommand, "-M")
            End With
        Else
            _box.DisplayLine(MessageTypes.Error, "Cannot program unless a hex file is specified.")
        End If
    End Sub

    Private Sub btnErase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnErase.Click
        Dim eraseCommand As New ShellCommand
        With eraseCommand
            .Message = "Erasing..."
            .SuccessMessage = "Erased"
            .FailureMessage = "Erase failed"
            RunCommand(eraseCommand, "-E -H", 5000)
        End With
    End Sub

    Private Sub btnVerify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnVerify.Click
        ' Verification needs a hex file to compare against, so the same file guard as for
        ' programming is used.
        If GuardFilename() Then
            Dim verifyCommand As New ShellCommand
            With verifyCommand
                .Message = "Verifying..."
                .SuccessMessage = "Verified"
                .FailureMessage = "Verify failed"
                RunCommand(verifyCommand, "-Y")
            End With
        Else
            _box.DisplayLine(MessageTypes.Error, "Cannot verify unless a hex file is specified.")
        End If
    End Sub

    Private Sub btnReadInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadInfo.Click
        ' Unlike the other handlers, the utility path is checked here before the temporary file is
        ' created.
        If Not CheckUtilityPath() Then Exit Sub
        Dim readCommand As New ShellCommand
        With readCommand
            .Message = "Reading info from target to temporary file..."
            .SuccessMessage = "Done reading info"
            .FailureMessage = "Reading info failed"
            ' Completed is raised from Executor_Exited only after a successful exit, so the file
            ' is parsed only when the read worked.
            AddHandler .Completed, AddressOf btnReadInfo_Completed
            Dim path = System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "temp.hex")
            ' The file is created empty if absent so that it exists before its short path is
            ' taken.
            If Not IO.File.Exists(path) Then IO.File.Create(path).Dispose()
            ' The path is appended directly after "-GF" with no space between.
            RunCommand(readCommand, "-GF" & PathUtility.GetShortPath(path))
        End With
    End Sub

    Private Sub btnReadInfo_Completed(ByVal sender As Object, ByVal e As System.EventArgs)
        _box.DisplayLineIfNeeded()
        _box.DisplayLine(MessageTypeBold, "Reading file...")
        ' Must build the same temp.hex path that btnReadInfo_Click passed to the utility.
        Dim path = System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "temp.hex")
        ' This runs inside the Try of Executor_Exited, so if Load or DisplayInfo throws, Dispose
        ' is skipped and that Try shows an error and ends the run.
        Dim chipLoader As New ChipLoader(_box) : chipLoader.Load(path) : chipLoader.DisplayInfo() : chipLoader.Dispose()
    End Sub

    ''' <summary>
    ''' Reads the target into a file chosen through the main form's save dialog; cancelling queues
    ''' nothing.
    ''' </summary>
    Private Sub btnRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRead.Click
        Dim shlBrowse As SaveFileDialog = frmMain.GetHexFileSaveLocationDialog("")
        With shlBrowse
            If .ShowDialog(_frmMain) = DialogResult.Cancel Then Exit Sub
            Dim path = .FileName
            ' The chosen file is created empty so that a short path can be taken for it.
            If Not IO.File.Exists(path) Then IO.File.Create(path).Dispose()
            Dim shortPath = PathUtility.GetShortPath(path)

            Dim readCommand As New ShellCommand
            With readCommand
                .Message = "Reading to " & path
                .SuccessMessage = "Done reading"
                .FailureMessage = "Reading failed"
                RunCommand(readCommand, "-GF" & shortPath)
            End With
        End With

    End Sub

    ''' <summary>
    ''' Default timeout of 10000 ms for commands that do not give one.
    ''' </summary>
    Private Sub RunCommand(ByVal c As ShellCommand, ByVal args As String)
        RunCommand(c, args, 10000)
    End Sub

    ''' <summary>
    ''' Composes the full command line, enqueues the command and asks for the queue to run; a
    ''' missing utility file stops it before anything is queued.
    ''' </summary>
    Private Sub RunCommand(ByVal c As ShellCommand, ByVal args As String, ByVal timeout As Integer)

        Dim hexFilePath As String = ""
        If Me.UtilityPath = "" Then PicProgrammerToolManager.GetUtilityPath(ProgrammingTool)
        If Not IO.File.Exists(Me.UtilityPath) Then
            _box.DisplayLine(MessageTypes.Error, "The PIC utility was not found at the given path. Please set the path.")
            Exit Sub
        End If
        ' With no hex file loaded, an embedded dummy.hex is extracted so the "-F" argument always
        ' names a file, even for erase or reset commands.
        If HexFile Is Nothing Then
            hexFilePath = ELLARIO.Utility.ApplicationUtility.EmbeddedResources.ExtractResource("dummy.hex", "dummy.hex")
        Else
            hexFilePath = HexFile.FileName
        End If
        hexFilePath = PathUtility.GetShortPath(hexFilePath)

        If _shellCommandQueue Is Nothing Then _shellCommandQueue = New ShellCommandQueue
        Dim voltageCmdArg As String = ""
        Dim silentBackgroundModeCommandArg As String = ""
        Dim resetWorkAroundArg As String = ""

        If chk5VPower.Checked Then voltageCmdArg = "-V5"
        If chkBatchMode.Checked Then silentBackgroundModeCommandArg = "-B"
        If chkReleaseReset.Checked Then resetWorkAroundArg = "-L"
        ' Checked after release, so hold would win if both boxes were ever set together.
        If chkHoldInReset.Checked Then resetWorkAroundArg = "-H"

        ' Commands that already end in "-H" or "-L" (hold, release and erase "-E -H") get no extra
        ' reset option.
        If args.ToUpper.EndsWith("-H") Or _
            args.ToUpper.EndsWith("-L") Then
            resetWorkAroundArg = ""
        End If

        c.Path = PathUtility.GetShortPath(UtilityPath)

        ' Example: batch mode on, 5V off, device "18F2458", args "-M" and release checked give "-B
        ' -P18F2458 -F<short path> -M -L"; options left empty leave extra spaces.
        c.Arguments = String.Format("{0} {1} -P{2} -F{3} {4} {5}", silentBackgroundModeCommandArg, _
                                    voltageCmdArg, GetCustomPicName(), PathUtility.GetShortPath(hexFilePath), _
                                    args, resetWorkAroundArg)
        c.Timeout = timeout
        _shellCommandQueue.Enqueue(c)

        RunCommands()
    End Sub

    ''' <summary>
    ''' If starting the queue throws, the failure is counted and the run is ended so the program
    ''' button comes back.
    ''' </summary>
    Private Sub RunCommands()
        Try
            StartShellCommandQueue(_shellCommandQueue)
        Catch ex As Exception
            _box.DisplayLine(MessageTypes.Error, String.Format("Could not start the external utility: {0}", ex.Message))
            _bootloaderFailures += 1
            EndShellCommandQueue()
        End Try
    End Sub


    ''' <summary>
    ''' The text box wins when it has text; otherwise the hosting form's target identifier is used
    ''' with only an exact "PIC" removed, without the upper-casing and "P" removal applied to typed
    ''' names. The fallback needs the control to be hosted on a frmMain.
    ''' </summary>
    Private Function GetCustomPicName() As String
        If String.IsNullOrEmpty(txtCusomPic.Text) Then
            Dim frmMain As frmMain = DirectCast(Me.FindForm, frmMain)
            Return frmMain.Target.Identifier.Replace("PIC", "")
        Else
            Dim deviceName = txtCusomPic.Text.Trim.ToUpper
            deviceName = deviceName.Replace("PIC", "").Replace("P", "") 'support p18f2458 or PIC18F2458 or 18F2458 formats
            Return deviceName
        End If

    End Function


    ''' <summary>
    ''' Only one run may be active at a time; a second call while one runs returns at once and
    ''' leaves its commands in the queue for the active run.
    ''' </summary>
    Private Sub StartShellCommandQueue(ByVal shellCommands As ShellCommandQueue)
        If _shellCommandsRunning > 0 Then Exit Sub
        _shellCommandsRunning += 1

        ' Failures are counted per run, so they are cleared before the first command starts.
        _bootloaderFailures = 0
        _box.DisplayLinesIfNeeded(1)
        _box.DisplayLine(MessageTypeBold, "Running utility...")
        Try
            _shellCommandQueue = shellCommands
            _showBootloaderHelp = True
            ' The program button stays disabled until EndShellCommandQueue enables it again.
            frmMain.enableControls(btnProgram, False)
            RunAShellCommand()
        Catch ex As TargetException
            ' A TargetException carries its own display routine, which writes its message to the
            ' box.
            ex.DisplayDelegate.Invoke(_box)
            _bootloaderFailures += 1
            _showBootloaderHelp = False
            EndShellCommandQueue()
        Finally

        End Try
    End Sub

    Private Function CheckUtilityPath() As Boolean
        If Not IO.File.Exists(UtilityPath) Then
            _box.DisplayLine(MessageTypes.Error, "The external utility was not found. Aborting.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Each call takes the next queued command; an empty queue ends the run.
    ''' </summary>
    Private Sub RunAShellCommand()
        If _shellCommandQueue.Count > 0 Then
            Dim shellCommand = _shellCommandQueue.Dequeue()
            RunAShellCommand(shellCommand)
        Else
            EndShellCommandQueue()
        End If
    End Sub
    Private Sub RunAShellCommand(ByVal c As ShellCommand)
        ' A missing utility drops all remaining commands and ends the run, so nothing else is
        ' attempted.
        If Not IO.File.Exists(c.Path) Then
            _box.DisplayLine(MessageTypes.Error, "The bootloader utility was not found. Aborting.")
            _shellCommandQueue.Clear()
            EndShellCommandQueue()
            Exit Sub
        End If

        _box.DisplayLine(c.Message)
        ' Lets the form repaint so the status line is visible before the process starts.
        Application.DoEvents()
        ' In dev mode the exact path and arguments are echoed so a failing command line can be
        ' reproduced by hand.
        If Startup.RunningInDevMode Then
            Dim m As New MessageType(MessageTypes.Outgoing)
            Dim arg As New MessageType(m) With {.Family = Drawing.FontFamily.GenericMonospace}
            _box.DisplayLine(m, "Executing command")
            _box.StartBulletPoints()
            Me._box.Display(m, "Path: ")
            Me._box.DisplayLine(arg, c.Path)
            Me._box.Display(m, "Args: ")
            If "" = c.Arguments Then Me._box.DisplayLine(arg, "(none)") Else _box.DisplayLine(arg, c.Arguments)
            _box.EndBulletPoints()
            _box.DisplayLineIfNeeded()
        End If

        ' A new executor is made for every attempt, retries included, and its events are wired
        ' before Start so no exit or output is missed.
        _process = New ShellExecutor(c, _box)
        'Adding handles to the event handlers'
        AddHandler _process.Exited, AddressOf Executor_Exited
        AddHandler _process.ErrorDataReceived, AddressOf Executor_DisplayError
        AddHandler _process.OutputDataReceived, AddressOf Executor_DisplayOutput
        AddHandler _process.Elapsed, AddressOf Executor_Elapsed
        _process.EnableRealTimeStandardOutput = True
        _process.EnableRealTimeErrorOutput = True
        _process.Start()
    End Sub

    ''' <summary>
    ''' While the download link is shown, neither the success nor the failure line is printed and
    ''' the status label is cleared. Ending the queue ends the run, so the next one can start.
    ''' </summary>
    Private Sub EndShellCommandQueue()
        ' Cleared first so a new run can start even if later steps here throw.
        _shellCommandsRunning = 0
        'Notify if Done or Error has occurred
        If lnkDownloadUtility.Visible Then
            lblProgram.Text = ""
        ElseIf _bootloaderFailures = 0 Then
            lblProgram.Text = strDone
            ' The message comes from the command of the last executor that ran.
            _box.DisplayLine(MessageTypes.Success, _process.Command.SuccessMessage)
            _box.DisplayLine()
        Else
            lblProgram.Text = ""
            _box.DisplayLine(MessageTypes.Error, _process.Command.FailureMessage)
            _box.DisplayLine()
        End If

        ' Clearing the queue drops commands left over after a failure, so they cannot run in the
        ' next run.
        _shellCommandQueue.Clear()
        frmMain.enableControls(btnProgram, True)
        _box.DisplayLine()
    End Sub

#End Region 'Pic Helper Class Functions and Subroutines

#Region "Pic Helper Class Command Functions and Subroutines"
    Public Sub CancelOperation()
        ' Does nothing if no command has been started yet.
        If _process IsNot Nothing Then _process.Kill()
    End Sub
#End Region 'Pic Helper Class Command Functions and Subroutines
#Region "ShellCommandEventHandlers"
    ''' <summary>
    ''' Raised by the executor when the command's Timeout (5000 or 10000 ms here) is exceeded; the
    ''' process is killed.
    ''' </summary>
    Public Sub Executor_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        _box.DisplayLine(MessageTypes.Warning, "The operation has exceeded the allotted amount of time; it is being aborted.")
        _process.Kill()
    End Sub

    Public Sub Executor_DisplayError(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        _box.DisplayLine(MessageTypes.Error, e.Data)
    End Sub

    Public Sub Executor_DisplayOutput(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        ' The .NET Process output events send a Nothing Data at the end of the stream, which is
        ' skipped.
        If e.Data Is Nothing Then Exit Sub
        ' Lines reporting that nothing is connected, e.g. "No device connected", are shown as
        ' errors instead of plain output.
        If Regex.IsMatch(e.Data, "No .* Connected", RegexOptions.IgnoreCase) Then
            _box.DisplayLine(MessageTypes.Error, e.Data)
        Else
            _box.DisplayLine(e.Data)
        End If
    End Sub


    Public Sub Executor_Exited(ByVal sender As Object, ByVal e As EventArgs)
        ' The handler is removed first so the exit of this executor is handled once.
        RemoveHandler _process.Exited, AddressOf Executor_Exited

        Dim logOutput As String = ""
        Dim searchStr As String = ""
        Dim c As ShellCommand = _process.Command
        ' Any exit code other than the command's SuccessExitCode counts as a failed attempt.
        If _process.ExitCode <> c.SuccessExitCode Then
            _bootloaderFailures += 1
            _showBootloaderHelp = True
            Application.DoEvents()
            DisplayErrorMessage(_process)
            If c.RetriesRemaining > 0 Then
                _box.DisplayLine()
                ' Example: with Retries = 2 and RetriesRemaining still 2 at the first failure, it
                ' drops to 1 and the line reports attempt 2 of 3.
                c.RetriesRemaining -= 1
                _box.DisplayLine(String.Format("Retrying command... ({0} of {1} attempts)", Numbers.Th(c.Retries - c.RetriesRemaining + 1), c.Retries + 1))
                ' The retry reruns the same command object without putting it back in the queue.
                RunAShellCommand(c)
            Else
                _box.DisplayLine(MessageTypes.Error, "Command failed after {0} attempts.", c.Retries + 1)
                _shellCommandsRunning = 0
                EndShellCommandQueue()
            End If

        Else
            Try
                logOutput = ""
                Dim s As String = ShellExecutor.RemoveBlankLines(logOutput)

                Dim m As New MessageType(MessageTypes.Incoming)
                _box.DisplayLine(m, "Command finished with exit code " & _process.ExitCode & " (success)")

                If s <> "" Then
                    _box.StartBulletPoints()
                    _box.DisplayLine(m, s)
                    _box.EndBulletPoints()
                End If

                If c.DisplayPattern <> "" Then
                    s = Regex.Match(s, c.DisplayPattern).Value
                    If s <> "" Then
                        _box.StartBulletPoints()
                        _box.DisplayLine(s)
                        _box.EndBulletPoints()
                    End If
                End If

                Log.Info(c.Message & "... " & s & vbNewLine & logOutput)

                ' Raises the command's Completed event, which for the read info command loads and
                ' shows the read file.
                c.OnCompleted(c, Nothing)


                If _shellCommandQueue.Count > 0 Then
                    ' A 2000 ms pause comes before the next queued command starts.
                    _box.DisplayLine() : frmMain.Delay(2000) : RunAShellCommand()
                Else
                    _shellCommandsRunning = 0
                    EndShellCommandQueue()
                End If
            Catch ex As Exception
                Dim errorMessage As String = "An error occurred while trying to display the information."
                _box.DisplayLine(errorMessage)
                Log.ErrorException(errorMessage, ex)
                EndShellCommandQueue()
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Turns the executor's exit code into a reason line, prints its captured error and output, and
    ''' adds hints for exit code 3. It is called with _process, so the parameter and _process name
    ''' the same executor.
    ''' </summary>
    Public Sub DisplayErrorMessage(ByVal process As ShellExecutor)
        Dim reason As String = ""
        Dim solutions As New List(Of String)

        Dim errorPart As String = ShellExecutor.RemoveBlankLines(_process.GetStandardErrorString())
        Dim outputPart As String = ShellExecutor.RemoveBlankLines(_process.GetStandardOutputString())

        Select Case process.ExitCode
            Case 0 'All of the selected operations complete successfully
                reason = "All of the selected operations complete successfully"

            Case 1 'Invalid command line argument
                reason = "Invalid command line argument"

            Case 2 'Communication failed
                reason = "Communication failed"

            ' This case sets no reason, so the generic warning line is shown and the hints below
            ' explain it.
            Case 3 'Verify operation failed [first address/location]
                solutions.Add("See if the command execution responded with any messages (above).")
                solutions.Add("If programming a device that is already programmed, erase it first.")
                solutions.Add("Sometimes a board needs to have power applied even if you have provided 5V via the USB programming cable.")

            Case 4 'Unknown Runtime Failure
                reason = "Unknown Runtime Failure"

            Case 5 'Invalid Device Detected
                reason = "Invalid Device Detected"

            Case 6 'SQTP Failed
                reason = "SQTP Failed"

            ' Unlisted exit codes are echoed as a raw warning, followed by the generic line.
            Case Else
                _box.DisplayLine(MessageTypes.Warning, "Command finished with exit code " & _process.ExitCode & " (failed)")
        End Select

        If reason <> "" Then
            _box.DisplayLine(MessageTypes.Help, "The operation did not finish successfully: " & reason)
        Else
            _box.DisplayLine(MessageTypes.Warning, "The operation did not finish successfully")
        End If
        _box.StartBulletPoints()

        If errorPart <> "" OrElse outputPart <> "" Then
            Dim c As ShellCommand = _process.Command
            ' Logged only when there is captured text; {0} is the line break, giving e.g.
            ' "Erasing...<text>", then the path and the arguments on separate lines.
            Log.Warn("{1}...{2}{0}Path: {3}{0}Args: {4}", vbNewLine, c.Message, errorPart & outputPart, c.Path, c.Arguments)
        End If

        If errorPart <> "" Then
            _box.DisplayLine(MessageTypes.Warning, errorPart)
        End If
        If outputPart <> "" Then _box.DisplayLine(MessageTypes.Warning, outputPart)
        If solutions.Count > 0 Then
            For Each s In solutions
                _box.DisplayLine(MessageTypes.Help, s)
            Next
        End If

        _box.EndBulletPoints()
    End Sub
#End Region

#Region "Pic Programmer Utilities Methods"

    ''' <summary>
    ''' Lets the user browse to the utility; choosing a file stores it, hides the download hints and
    ''' saves it for the selected tool.
    ''' </summary>
    Private Sub btnOpenUtility_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenUtility.Click
        Dim oDialog As New OpenFileDialog
        With oDialog
            ' An existing file or folder in the text box sets the starting folder; otherwise the
            ' tool manager's file name is offered, falling back to the default executable name
            ' when that file does not exist.
            If (IO.File.Exists(txtUtilityPath.Text)) Then
                .InitialDirectory = IO.Path.GetDirectoryName(txtUtilityPath.Text)
                .FileName = IO.Path.GetFileName(DefaultUtilityPath)

            ElseIf (IO.Directory.Exists(txtUtilityPath.Text)) Then
                .InitialDirectory = txtUtilityPath.Text
                .FileName = IO.Path.GetFileName(DefaultUtilityPath)

            Else
                .FileName = PicProgrammerToolManager.GetFilename(ProgrammingTool)
                If Not IO.File.Exists(.FileName) Then .FileName = IO.Path.GetFileName(DefaultUtilityPath)
            End If

            .Title = "Set Utility Path (" & cboTools.SelectedText & ")"
            .DefaultExt = ".exe"
            .Filter = String.Format("Executable files (*.{0})|*.{0}", .DefaultExt)
            .CheckFileExists = True
            .CheckPathExists = True
            .Multiselect = False
            If .ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then Exit Sub
            ' The dialog has CheckFileExists set, so the setter always accepts this path.
            UtilityPath = .FileName
            txtUtilityPath.Text = UtilityPath
            lnkDownloadUtility.Visible = False
            lblUtilityMessage.Visible = False
            Call SaveUtilityPath()
        End With


    End Sub

    Private Sub txtUtilityPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUtilityPath.TextChanged
        ' Only text naming an existing file replaces the stored path; the tool info is refreshed
        ' either way.
        If (IO.File.Exists(txtUtilityPath.Text)) Then
            UtilityPath = txtUtilityPath.Text
        End If
        UpdateToolInfo()
    End Sub

    Private Sub cboTools_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTools.SelectedIndexChanged
        ' Ignored during Initialize, which sets the path itself once the list is filled.
        If Not _initialized Then Exit Sub
        UtilityPath = PicProgrammerToolManager.GetUtilityPath(DirectCast(cboTools.SelectedValue, PicProgrammerTools))
        UpdateToolInfo()
    End Sub

    ''' <summary>
    ''' Refreshes the link texts and the path box for the selected tool and warns when the path is
    ''' empty or points at a missing file; in those cases both links are shown so the utility can be
    ''' fetched.
    ''' </summary>
    Private Sub UpdateToolInfo()
        Dim t As PicProgrammerToolInfo = PicProgrammerToolManager.GetInfo(ProgrammingTool)
        lnkDownloadUtility.Text = t.UtilityLinkText
        lnkProduct.Text = t.ToolProductLinkText
        lblUtilityMessage.Text = t.UtilityInfoMessage
        ' Writes the stored field, not the getter, so an empty field shows empty here even when
        ' the setting holds a path.
        txtUtilityPath.Text = _utilityPath

        If _utilityPath = "" Then
            _box.DisplayLinesIfNeeded(1)
            _box.DisplayLine(MessageTypes.Warning, "The path is not set for the {0}'s external utility.", cboTools.Text)
            lnkDownloadUtility.Visible = True
            lnkProduct.Visible = True
        ElseIf Not IO.File.Exists(UtilityPath) Then
            _box.DisplayLinesIfNeeded(1)
            _box.DisplayLine(MessageTypes.Warning, "The external utility was not found at {0}.", UtilityPath)
            lnkDownloadUtility.Visible = True
            lnkProduct.Visible = True
        Else
            lnkDownloadUtility.Visible = False
        End If

        ' PicKit2 gets an extra warning on Windows versions older than Vista.
        If t.Tool = PicProgrammerTools.PicKit2 Then
            If ELLARIO.Utility.WindowsUtility.WindowsVersion.IsLessThanWindowsVista Then
                _box.DisplayLinesIfNeeded(1)
                _box.DisplayLine(MessageTypes.Warning, "The {0} may not work on this version of Windows", cboTools.Text)
            End If
        End If
    End Sub

    Private Sub SaveUtilityPath()
        ' Saves the path under the selected tool, then persists the settings file.
        PicProgrammerToolManager.SetUtilityPath(ProgrammingTool, UtilityPath)
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Opens the utility download page for the selected tool.
    ''' </summary>
    Private Sub lnkUtility_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkDownloadUtility.LinkClicked
        Dim toolInfo As PicProgrammerToolInfo = PicProgrammerToolManager.GetInfo(ProgrammingTool)
        OpenUrl(toolInfo.UtilityLinkUrl)
    End Sub

    ''' <summary>
    ''' Opens the product page for the selected tool.
    ''' </summary>
    Private Sub lnkProduct_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkProduct.LinkClicked
        Dim toolInfo As PicProgrammerToolInfo = PicProgrammerToolManager.GetInfo(ProgrammingTool)
        OpenUrl(toolInfo.ToolProductLinkUrl)
    End Sub

#End Region

End Class
