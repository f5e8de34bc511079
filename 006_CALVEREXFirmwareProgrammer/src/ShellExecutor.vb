' Runs one ShellCommand as a hidden child process with redirected output, on a BackgroundWorker so
' the calling thread stays free. Start builds a fresh Process, applies the command's timeout,
' starts the optional one-shot timer and launches the worker. The worker starts the process, polls
' for exit every 100 ms and reports progress 100 at the end; the progress handler then stops the
' timer and raises Exited. Output is delivered line by line through the data events, or in one
' block through the Get...String functions after exit. Elapsed only signals a timeout; stopping
' the process is left to Kill.
Imports System.ComponentModel
Imports System.Text
Imports System.Timers
Public Class ShellExecutor

    #Region "Members"

    Public Path As String
    Public Arguments As String
    Public Command As ShellCommand
    Public EnableRealTimeStandardOutput As Boolean
    Public EnableRealTimeErrorOutput As Boolean
    WithEvents _bgw As BackgroundWorker
    WithEvents _process As Process
    Private _box As DisplayBox
    ''' <summary>
    ''' Assigned by the Timeout setter, and Nothing when there is no timeout. WithEvents attaches
    ''' _tmr_Elapsed to every new timer assigned here.
    ''' </summary>
    WithEvents _tmr As System.Timers.Timer
    Private _successExitCode As Integer = 0
    Private _timeout As Integer = 0
    ''' <summary>
    ''' Set by the Process Exited event, which fires only when EnableRaisingEvents is on. The
    ''' polling loop also checks HasExited, so it ends in either case.
    ''' </summary>
    Private _hasExited As Boolean
    ''' <summary>
    ''' Pending ReadToEndAsync results, used only when real-time output is off.
    ''' </summary>
    Private _standardOutputText As Threading.Tasks.Task(Of String)
    Private _standardErrorText As Threading.Tasks.Task(Of String)

    #End Region


    #Region "Events"

    Public Shadows Event Exited As EventHandler
    Public Shadows Event OutputDataReceived As DataReceivedEventHandler
    Public Shadows Event ErrorDataReceived As DataReceivedEventHandler
    Public Shadows Event Elapsed As ElapsedEventHandler

    #End Region


    #Region "Properties"

    Public Property SuccessExitCode As Integer
        Get
            Return _successExitCode
        End Get
        Set(value As Integer)
            _successExitCode = value
        End Set
    End Property

    ''' <summary>
    ''' Process.ExitCode is only available once the process has exited.
    ''' </summary>
    Public ReadOnly Property ExitCode As Integer
        Get
            Return _process.ExitCode
        End Get
    End Property

    Public ReadOnly Property StandardError As IO.StreamReader
        Get
            Return _process.StandardError
        End Get
    End Property

    Public ReadOnly Property StandardOutput As IO.StreamReader
        Get
            Return _process.StandardOutput
        End Get
    End Property

    Public Property Timeout As Integer
        Get
            Return _timeout
        End Get
        Set(value As Integer)
            ' A positive value replaces any existing timer with a new one of that interval. Zero
            ' or less removes the timer, so Elapsed can no longer occur.
            If value > 0 Then
                If Not _tmr Is Nothing Then
                    _tmr.Dispose()
                End If
                _tmr = New System.Timers.Timer(value)
            Else
                If Not _tmr Is Nothing Then
                    _tmr.Dispose()
                    _tmr = Nothing
                End If
            End If
            _timeout = value
        End Set
    End Property

    #End Region


    #Region "Constructors"

    Public Sub New(ByVal cmd As ShellCommand, box As DisplayBox)
        Path = cmd.Path
        Arguments = cmd.Arguments
        Me.Command = cmd
        _box = box
        _bgw = New BackgroundWorker
    End Sub

    #End Region


    #Region "Methods"

    Public Sub Start()

        ' Start can be called again, and each call replaces the previous Process.
        If Not _process Is Nothing Then
            _process.Dispose()
        End If
        _process = New Process()
        ' Shell execution must be off for the standard streams to be redirected.
        _process.StartInfo.UseShellExecute = False
        _process.StartInfo.RedirectStandardOutput = True
        _process.StartInfo.CreateNoWindow = True
        _process.StartInfo.RedirectStandardError = True
        AddHandler _process.Exited, AddressOf _process_Exited
        If EnableRealTimeStandardOutput Then
            RemoveHandler _process.OutputDataReceived, AddressOf _process_Output
            AddHandler _process.OutputDataReceived, AddressOf _process_Output
        End If
        If EnableRealTimeErrorOutput Then
            RemoveHandler _process.ErrorDataReceived, AddressOf _process_Error
            AddHandler _process.ErrorDataReceived, AddressOf _process_Error
        End If
        If EnableRealTimeStandardOutput Or EnableRealTimeErrorOutput Then
            _process.EnableRaisingEvents = True
        End If
        ' The full path starts the file that the callers found relative to the current folder (Mono
        ' does not look for a bare file name there).
        _process.StartInfo.FileName = IO.Path.GetFullPath(Path)
        _process.StartInfo.Arguments = Arguments

        ' Goes through the property setter, so the timer is rebuilt on every run from the
        ' command's value.
        Timeout = Me.Command.Timeout

        If Not _tmr Is Nothing Then
            ' AutoReset False makes the timer fire only once. Output lines push it back by
            ' assigning Interval in the data handlers.
            _tmr.AutoReset = False
            _tmr.Start()
        End If
        ' ReportProgress in DoWork throws unless progress reporting is enabled.
        _bgw.WorkerReportsProgress = True
        _bgw.RunWorkerAsync()

    End Sub

    Private Sub _tmr_Elapsed(
            sender As Object, e As ElapsedEventArgs) Handles _tmr.Elapsed

        ' The timer is stopped first so no further tick can follow. Elapsed is skipped if the
        ' process has already ended.
        _tmr.Stop()
        If Not _process.HasExited Then
            RaiseEvent Elapsed(sender, e)
        End If
        _tmr.Stop()

    End Sub

    Private Sub _bgw_DoWork(
            sender As Object, e As System.ComponentModel.DoWorkEventArgs) _
            Handles _bgw.DoWork

        ' The process starts on the worker thread, after the timer is already running.
        _process.Start()
        If EnableRealTimeStandardOutput Then
            _process.BeginOutputReadLine()
        Else
            ' Without real-time output the streams are still read while the process runs, so a
            ' full pipe never blocks it.
            _standardOutputText = _process.StandardOutput.ReadToEndAsync()
        End If
        If EnableRealTimeErrorOutput Then
            _process.BeginErrorReadLine()
        Else
            _standardErrorText = _process.StandardError.ReadToEndAsync()
        End If

        ' Example: a process that runs for one second produces about ten ReportProgress(1) calls
        ' before the final 100.
        Dim WaitForExitTimeInMilliseconds As Integer = 100
        While Not _process.HasExited And Not _hasExited
            _process.WaitForExit(WaitForExitTimeInMilliseconds)
            _bgw.ReportProgress(1)
        End While
        ' 100 marks the end of the run. ProgressChanged is delivered to the thread that called
        ' RunWorkerAsync when that thread has a synchronization context, such as a WinForms UI
        ' thread.
        _bgw.ReportProgress(100)
    End Sub

    Private Sub _bgw_Progress(
            sender As Object,
            e As System.ComponentModel.ProgressChangedEventArgs) Handles _bgw.ProgressChanged
        ' Pumps pending window messages on every heartbeat report.
        Application.DoEvents()
        If e.ProgressPercentage = 100 Then
            If Not _tmr Is Nothing Then
                _tmr.Stop()
                _tmr.Enabled = False
            End If
            ' Exited is raised here, after the polling loop, rather than from Process.Exited. The
            ' sender is the BackgroundWorker.
            RaiseEvent Exited(sender, EventArgs.Empty)
        End If
    End Sub

    Public Sub Kill()
        ' After a kill the worker loop notices the exit on its next poll, so Exited is still
        ' raised as usual.
        If Not _process.HasExited() Then
            _process.Kill()
        End If
        If Not _tmr Is Nothing Then
            _tmr.Enabled = False
        End If
    End Sub

    Private Sub _process_Exited(sender As Object, e As EventArgs) Handles _process.Exited
        _hasExited = True
    End Sub

    Private Sub _process_Output(
            sender As Object, e As DataReceivedEventArgs) Handles _process.OutputDataReceived
        Try
            If Not _tmr Is Nothing Then
                ' Assigning Interval on a running System.Timers.Timer restarts its countdown, so
                ' each output line pushes the timeout back. Errors from the timer here are
                ' ignored.
                _tmr.Interval = Timeout
            End If
        Catch
        End Try

        ' A Nothing Data value marks the end of the stream and is not passed on.
        If Not e.Data Is Nothing Then
            RaiseEvent OutputDataReceived(sender, e)
        End If

    End Sub

    ''' <summary>
    ''' This handler has no Handles clause, so it is attached only by AddHandler in Start.
    ''' </summary>
    Public Sub _process_Error(sender As Object, e As DataReceivedEventArgs)
        Try
            If Not _tmr Is Nothing Then
                _tmr.Interval = Timeout
            End If
        Catch
        End Try
        If Not e.Data Is Nothing Then
            RaiseEvent ErrorDataReceived(sender, e)
        End If
    End Sub

    Public Function GetStandardOutputString() As String
        If EnableRealTimeStandardOutput Then
            Return ""
        Else
            Dim output As New StringBuilder
            Dim line As String = ""
            ' Result blocks until the process closes its output stream.
            Dim reader As New IO.StringReader(_standardOutputText.Result)
            line = reader.ReadLine()
            ' The loop also appends the final Nothing as an empty line, so the text ends with an
            ' extra blank line. Example: output "a" gives "a" followed by a blank line.
            output.AppendLine(line)
            ' ReadLine returns Nothing at the end of the stream, and VB treats that as equal to
            ' "", so the loop tests for Nothing explicitly. Reading therefore continues through
            ' empty lines until end of stream.
            While line IsNot Nothing
                line = reader.ReadLine()
                output.AppendLine(line)
            End While
            Return output.ToString()
        End If
    End Function

    ''' <summary>
    ''' Does the same as GetStandardOutputString for the error stream, including the trailing blank
    ''' line.
    ''' </summary>
    Public Function GetStandardErrorString() As String
        If EnableRealTimeErrorOutput Then
            Return ""
        Else
            Dim output As New StringBuilder
            Dim reader As New IO.StringReader(_standardErrorText.Result)
            Dim line As String = reader.ReadLine()
            output.AppendLine(line)
            While line IsNot Nothing
                line = reader.ReadLine()
                output.AppendLine(line)
            End While
            Return output.ToString()
        End If
    End Function

    Public Shared Function RemoveBlankLines(ByVal input As String) As String

        ' CRLF is listed before CR so that a CRLF pair does not leave an empty piece. A lone LF is
        ' not a separator.
        Dim separators As String() = {vbCrLf, ControlChars.Cr}
        ' Example: " a \r\n\r\nb" gives the pieces " a " and "b", and the result is "a\r\nb".
        Dim lines As String() = input.Split(separators,
                                            StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To lines.Length - 1
            lines(i) = lines(i).Trim()
        Next
        Return String.Join(ControlChars.CrLf, lines).Trim

    End Function

    #End Region

End Class
