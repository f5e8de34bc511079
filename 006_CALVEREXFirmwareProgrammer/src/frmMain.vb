' Holds the main form's disposal logic, its designer-declared controls and the private state the
' rest of the partial class works on. That state includes two Intel HEX file objects, several
' target references, port and file watchers, waitable queues of operations, responses and status,
' and byte and packet counters. Dispose releases the designer's component container and then
' disposes the base form. HideCaret wraps the user32 call so that the form does not call into
' user32 on non-Windows platforms.
Imports System.Threading
Imports System.Management
Imports System.IO
Imports ELLARIO.IO.Text

Imports CALVEREX.Utility
Imports CALVEREX.Reporting
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base form's Dispose run even if disposing the component
        ' container throws.
        Try
            ' Components are released only on an explicit Dispose, when disposing is True, and not
            ' on the finalizer path. The container is Nothing if the designer never created any
            ' components.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declaring these controls WithEvents lets Handles clauses elsewhere in the partial class bind
    ''' to their events.
    ''' </summary>
    Friend WithEvents txtBootloaderFile As System.Windows.Forms.TextBox
    Friend WithEvents lblBootloaderFile As System.Windows.Forms.Label
    Friend WithEvents btnOpenBootloaderFile As System.Windows.Forms.Button
    Friend WithEvents ToolStripDropDownButton1 As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents btnExportProgramToText As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnExportBootloaderToText As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnOptions As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnPortRefresh As System.Windows.Forms.Button
    Friend WithEvents mnuViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEmailLogFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tbrEcho_BootloaderCommands As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblBLMerge As System.Windows.Forms.Label
    Friend WithEvents btnBLMerge As System.Windows.Forms.Button
    Friend WithEvents tabTerminal As System.Windows.Forms.TabPage
    Friend WithEvents ToolStripContainer2 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents lblKeyStrokeInstruction As Label
    Friend WithEvents ctlCommPort As CommPortControl
    Friend WithEvents linkHelpTerminalMode As System.Windows.Forms.LinkLabel
    Friend WithEvents tbrUSBHelpContents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents hlpUSB As System.Windows.Forms.HelpProvider
    Friend WithEvents btnTerminalEmailCaptureFile As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents rdoTerminalFileCaptureOff As System.Windows.Forms.RadioButton
    Friend WithEvents rdoTerminalFileCaptureOn As System.Windows.Forms.RadioButton
    Friend WithEvents lblTerminalFileLog As System.Windows.Forms.Label
    Friend WithEvents btnTerminalFileCaptureBrowse As System.Windows.Forms.Button
    Friend WithEvents txtTerminalFileCaptureFilename As System.Windows.Forms.TextBox
    Friend WithEvents lblKeystrokeCapture As System.Windows.Forms.Label
    Friend WithEvents rdoKeyStrokeCaptureOff As System.Windows.Forms.RadioButton
    Friend WithEvents rdoKeyStrokeCaptureOn As System.Windows.Forms.RadioButton
    Friend WithEvents pnlCapturing As System.Windows.Forms.Panel
    Friend WithEvents btnTerminalCaptureDelete As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents tabPic As System.Windows.Forms.TabPage

    ''' <summary>
    ''' 5000 ms is five seconds.
    ''' </summary>
    Private Const defaultDelay As Integer = 5000 'ms
    Private Const strDone As String = "Success"
    Private Const strMatch As String = "Matched"
    Private Const strSkipped As String = "Skipped"
    Private Const strFailed As String = "Failed"
    Private Const strLoaded As String = "File opened."

    ''' <summary>
    ''' Because this field is Shared, one DisplayBox is shared by every instance of the form rather
    ''' than each form having its own.
    ''' </summary>
    Private Shared _box As DisplayBox

    ''' <summary>
    ''' The bootloader image and the program image (_hexfile, below) are separate objects. Both are
    ''' created when the form object is constructed, so neither is Nothing unless reassigned.
    ''' </summary>
    Private _bootloaderFile As New clsIntelHexFile
    Private _target As ITarget
    Private _bootloaderTarget As ITarget
    Private _module As TargetModule
    Private _connectedTarget As ITarget
    Private grpBootloader As ControlGroup
    Private bInitialized As Boolean
    Private comm As clsSerialPort
    Private _hexfile As New clsIntelHexFile

    Private _numDataBytes As Integer

    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread-pool thread, so any handler that touches
    ''' controls must marshal back to the UI thread.
    ''' </summary>
    Private _tmr As New System.Timers.Timer
    Private _filepath As String
    Private gbEscapeKey As Boolean
    Private gbAuto As Boolean
    ''' <summary>
    ''' WithEvents allows Handles clauses to bind to this watcher. ManagementEventWatcher raises
    ''' EventArrived on a background thread, not on the form's thread.
    ''' </summary>
    Private WithEvents w As ManagementEventWatcher

#Region " WMI class for listening for windows event messages "
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'for listening to WMI windows messages
    Private WithEvents _picController As PicControl

    Private Const WMCLOSE As String = "WmClose"
    Private _isClosing As Boolean
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
#End Region

    ''' <summary>
    ''' This field initializer reads My.Settings.PortWatcherInterval once, when the form object is
    ''' constructed. A later change to the setting does not affect this watcher.
    ''' </summary>
    Private _portWatcher As New PortWatcher(My.Settings.PortWatcherInterval)
    Private _hexfileWatcher As FileSystemWatcher
    Private _bootloaderfileWatcher As FileSystemWatcher
    Private _filesToLoad As Queue(Of String)

    ''' <summary>
    ''' The waitable queues here and below are created at construction, so code can enqueue or wait
    ''' on them without a Nothing check.
    ''' </summary>
    Private _qOps As New WaitableQueue(Of Op)

    ''' <summary>
    ''' These byte and packet counters start at zero, the Integer default, and nothing in this part
    ''' resets them.
    ''' </summary>
    Private _numBytesTotal As Integer
    Private _numBytesSent As Integer
    Private _numBytesReceived As Integer
    Private _numPacketsTotal As Integer
    Private _numPacketsSent As Integer
    Private _numPacketsReceived As Integer

    Private _programType As ProgrammingType

    Private _programState As ProgrammingState
    Private tsUpdate As TimeSpan
    Private tsStart As TimeSpan
    Private tsLastUpdate As TimeSpan
    Private _targetRunning As Boolean
    Private _preRunFilterSetting As EchoSetting
    Private _receiveEchoSetting As EchoSetting
    Private _qResponses As New WaitableQueue(Of String)
    Private _qStatus As New WaitableQueue(Of Op)
    Private _numProgrammingErrors As Integer
    Private _programmingResponses As New ResponseResultTally

    Private _process As ShellExecutor
    Private _shellCommandQueue As ShellCommandQueue


    Private _bootloaderFailures As Integer
    Private _showBootloaderHelp As Boolean

    ''' <summary>
    ''' The Alias binds this private name to the HideCaret export of user32. Calls go through the
    ''' Shared HideCaret wrapper below, which skips this call when the platform is not Win32NT.
    ''' </summary>
    Private Declare Function HideCaretWin32 Lib "user32" Alias "HideCaret" (ByVal hwnd As IntPtr) As Long

    ''' <summary>
    ''' Only Windows has user32; elsewhere (Mono) the caret is left as it is.
    ''' </summary>
    Public Shared Function HideCaret(ByVal hwnd As IntPtr) As Long
        ' Win32NT is the platform value for NT-based Windows. On any other platform the function
        ' returns 0 without touching user32, so the library is never loaded there.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return 0
        Return HideCaretWin32(hwnd)
    End Function
    Private _currentTab As TabPage

    Private _oldEchoReceive As EchoSetting
    Private _oldTerminalBaud As String

End Class
