Imports NLog
Imports NLog.Config
Imports NLog.Targets.Wrappers
Imports CALVEREX.FirmwareProgrammer.Logging
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Security.Permissions
Imports Microsoft.Win32

Namespace Logging
''' <summary>
''' Handles control and usage of the NLog library and its config file.
''' </summary>
Public Class Log

    Private Const DEFAULT_DEBUG_LEVEL As LogLevel = LogLevel.Debug
    ''' <summary>
    ''' Once rewritten by RewriteStackFormatString this becomes "{0,23} ({3,4},{4,3}):   {2}".
    ''' Argument 1 (module) is not used here.
    ''' </summary>
    Private Const STACK_ITEM_FORMAT As String = "{filename,23} ({line,4},{col,3}):   {method}"
    ''' <summary>
    ''' Rewritten, this becomes "{0,27} ({3,4}):   {1}.{2}". Column index 4 is not used.
    ''' </summary>
    Private Const EXCEPTION_STACK_ITEM_FORMAT As String = "{filename,27} ({line,4}):   {module}.{method}"
    ''' <summary>
    ''' Rewritten by RewriteDataItemFormatString, this becomes "{0,34}: {1}".
    ''' </summary>
    Private Const DATA_ITEM_FORMAT As String = "{name,34}: {value}"

    Private Class FormatRewriter
        Private Shared _find, _replace As String
        ''' <summary>
        ''' Replace a format item placeholder with a parameter placeholder.
        ''' </summary>
        ''' <param name="input">The string that contains the item to be replaced.</param>
        ''' <param name="find">The name of the placeholder to be replaced.</param>
        ''' <param name="replacement">The parameter index to replace with. Integer as a string.</param>
        ''' <returns>A string with a replaced format item placeholder. -- The unchanged input if the item cannot be found.</returns>
        ''' <remarks>
        ''' If the item is not found the unchanged input is returned. A format item has the pattern {0:format}
        '''</remarks>
        Public Shared Function Replace(input As String, find As String, replacement As String) As String
            ' Builds one regex per placeholder name. "pre" runs up to the "{" before the name, and
            ' "post" takes an optional ":" or "," and then the rest of the line. Because "pre" and
            ' "post" cover the whole line, a call replaces only one occurrence of the name. For
            ' example, "{filename,23} ({line,4},{col,3}):   {method}" with "filename" and "0"
            ' becomes "{0,23} ({line,4},{col,3}):   {method}".
            Dim patternReplace As String = "(?<pre>.*{)(?<find>name)(?<post>[:,]{0,1}.*}.*)".Replace("name", find)
            ' Replacer takes only a Match, so it reads the name and index from these shared
            ' fields. They must be set before Regex.Replace runs, and each call overwrites them.
            _find = find
            _replace = replacement
            Dim output As String = input

            Dim rx As New Regex(patternReplace)
            Dim m As Match = rx.Match(input)
            If m.Success Then
                output = Regex.Replace(input, patternReplace, AddressOf Replacer)
            End If

            Return output
        End Function

        Private Shared Function Replacer(match As Match) As String
            ' The captured name equals _find, so the inner replace yields the index string. The
            ' text around it, including any ",23" alignment, is kept as it was.
            Dim replacement As String = match.Groups("pre").Value + Regex.Replace(_find, match.Groups("find").Value, _replace) + match.Groups("post").Value
            Return replacement
        End Function
    End Class

    Private Shared _service As NLoggerService
    Private Shared _logger As Logger
    Private Shared _target As SplitGroupTarget
    Private Shared _filename As String
    Private Shared _dataItemFormat As String = ""
    Private Shared _stackItemFormat As String = ""
    Private Shared _exceptionStackItemFormat As String = ""

#Region " Logging level "

    Private Shared _debugLevel As LogLevel = DEFAULT_DEBUG_LEVEL

    ''' <summary>
    ''' Get or set the default log level.
    ''' </summary>
    Public Shared Property LogLevel() As LogLevel
        Get
            Return _debugLevel
        End Get
        Set(value As LogLevel)
            ' Kept in step with the service so both hold the same level.
            _debugLevel = value

            'Loglevel is also stored in the central service.
            NLoggerService.LogLevel = value
        End Set
    End Property

    ''' <summary>
    ''' The logger instance used in this library for this class.
    ''' </summary>
    Public Overloads Shared ReadOnly Property Logger() As Logger
        Get
            ' Created on first use and then reused.
            If _logger Is Nothing Then
                _logger = LogManager.GetLogger(Constants.ObjectNames.ApplicationLog)
            End If
            Return _logger
        End Get
    End Property

    Public Overloads Shared ReadOnly Property Target() As Targets.Target
        Get
            If _target Is Nothing Then
                ' If the configured target has a different type, the cast throws
                ' InvalidCastException. If the target is not found, _target stays Nothing and the
                ' lookup repeats on the next call.
                Dim found As Targets.Target = LogManager.Configuration.FindTargetByName(Constants.ObjectNames.ApplicationLog)
                _target = CType(found, SplitGroupTarget)
            End If
            Return _target
        End Get
    End Property

    ''' <summary>
    ''' gets/sets the logfile name
    ''' </summary>
    Public Shared Property FileName() As String
        Get
            Return GetFileName()
        End Get
        Set(value As String)
            _filename = value
        End Set
    End Property

#End Region '/ Logging level

#Region " Data grid view "

    Public Shared Sub AddDgvTarget()
        NLoggerService.AddDgvTarget()
    End Sub

    Public Shared Sub ShowDataGridView()
        NLoggerService.ShowDgvTarget()
    End Sub

    Public Shared Sub CloseDataGridView()
        NLoggerService.CloseDgvTarget()
    End Sub

#End Region

#Region " Formatter test "
    Private Shared Sub GuardDataItemFormat()
        If _dataItemFormat = "" Then
            _dataItemFormat = RewriteDataItemFormatString(DATA_ITEM_FORMAT)
        End If
    End Sub
    Private Shared Sub GuardStackItemFormat()
        If _stackItemFormat = "" Then
            _stackItemFormat = RewriteStackFormatString(STACK_ITEM_FORMAT)
        End If
    End Sub
    Private Shared Sub GuardExceptionStackItemFormat()
        If _exceptionStackItemFormat = "" Then
            _exceptionStackItemFormat = RewriteStackFormatString(EXCEPTION_STACK_ITEM_FORMAT)
        End If
    End Sub

    Private Shared Sub LogExceptionStackEvent(level As NLog.LogLevel, msg As String, ex As Exception)
        GuardExceptionStackItemFormat()

        Dim e As New LogEventInfo(level, Constants.ObjectNames.ApplicationLog, msg)

        ' The prefix marks exception events in the message text itself.
        e.Message = "EXCEPTION: " + e.Message
        Dim sb As String = ""
        sb = GetInnerExceptions(ex)

        e.Properties("exception-stack") = sb.TrimEnd()

        ' Events built here go through NLoggerService.Logger, not the Logger property of this
        ' class.
        NLoggerService.Logger.Log(e)
    End Sub

    Private Shared Sub LogStackEvent(level As NLog.LogLevel, msg As String, Optional frames As Integer = -1)
        GuardStackItemFormat()

        Dim e As New LogEventInfo(level, Constants.ObjectNames.ApplicationLog, msg)
        Dim stack As String = GetStackTrace(_stackItemFormat, frames)

        e.Properties("stack") = stack.TrimEnd()

        NLoggerService.Logger.Log(e)
    End Sub
#End Region '/ Formatter test

    Public Shared Sub LogApplicationInfo()
        NLoggerService.LogApplicationInfo()
    End Sub

    Public Shared Sub LogEnvironmentInfo()
        NLoggerService.LogEnvironmentInfo()
    End Sub

    ''' <summary>
    ''' Append the FTDI driver information from the registry.
    ''' </summary>
    ''' <param name="sb">The builder the information is appended to.</param>
    Public Shared Sub LogFtdiInfo(sb As System.Text.StringBuilder)
        Dim permission As RegistryPermission
        Dim driverGuid As String = ""
        Dim usbKey As RegistryKey

        permission = New RegistryPermission(RegistryPermissionAccess.Read, "SYSTEM\\CurrentControlSet\\Enum\\USB\\Vid_0403&Pid_6001")
        permission.Assert()

        Try
            usbKey = My.Computer.Registry.LocalMachine
            usbKey = usbKey.OpenSubKey("SYSTEM\\CurrentControlSet\\Enum\\USB\\Vid_0403&Pid_6001")

            ' When the key is absent, only a note is appended and no exception is raised.
            If usbKey Is Nothing Then
                NLoggerService.AppendSeparatorLine(sb, "FTDI Info")
                NLoggerService.AppendItem(sb, "The FTDI registry key was not found. Is the driver installed?", "")
            Else
                Dim subKeyNames As String() = usbKey.GetSubKeyNames()

                ' Check every installed device.
                For Each subKeyName As String In subKeyNames
                    ' Each device has its own Try below, so a failure on one device does not stop
                    ' the others from being listed.
                    Dim deviceKey As RegistryKey = usbKey.OpenSubKey(subKeyName, False)
                    Dim driver As Object = deviceKey.GetValue("Driver")

                    ' Devices without a Driver value are skipped and add nothing to the output.
                    If driver Is Nothing Then Continue For

                    Try
                        driverGuid = driver.ToString().Replace("\", "\\")

                        NLoggerService.AppendSeparatorLine(sb, "FTDI Info")
                        NLoggerService.AppendRegistryValue(sb, deviceKey, "Service")
                        NLoggerService.AppendRegistryValue(sb, deviceKey, "LocationInformation")
                        NLoggerService.AppendRegistryValue(sb, deviceKey, "HardwareID")
                        NLoggerService.AppendRegistryValue(sb, deviceKey, "Driver")
                        NLoggerService.AppendRegistryValue(sb, deviceKey, "DeviceDesc")
                        NLoggerService.AppendRegistryValue(sb, deviceKey, "ConfigFlags")
                        NLoggerService.AppendRegistryValue(sb, deviceKey, "ClassGUID")
                        If deviceKey.OpenSubKey("Control", False) IsNot Nothing Then NLoggerService.AppendRegistryValue(sb, deviceKey.OpenSubKey("Control"), "ActiveService")

                        ' The device's Driver value is used as the path under the Control\Class
                        ' key.
                        Dim classKey As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Control\\Class\\" + driverGuid, False)
                        NLoggerService.AppendSeparatorLine(sb, "FTDI-" + driverGuid)
                        NLoggerService.AppendRegistryValue(sb, classKey, "DriverDesc")
                        NLoggerService.AppendRegistryValue(sb, classKey, "DriverVersion")
                        NLoggerService.AppendRegistryValue(sb, classKey, "DriverDate")
                        NLoggerService.AppendRegistryValue(sb, classKey, "DriverDesc")
                    Catch ex As Exception
                        ' driverGuid holds the value from the device being read, or "" if none was
                        ' read yet.
                        sb.AppendLine("The FTDI driver version check failed on guid (" + driverGuid + ").")
                        sb.AppendLine("     " + ex.Message)
                    End Try
                Next
            End If
        Catch ex As Exception
            sb.AppendLine("Could not check FTDI driver version: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Log the current user settings.
    ''' </summary>
    Public Shared Sub LogSettingsInfo()
        Dim values As IDictionary = New Dictionary(Of String, String)

        ' Add throws on a duplicate name, so each setting must appear once.
        values.Add("CheckForUpdatesFrequency", My.Settings.CheckForUpdatesFrequency.ToString())
        values.Add("LastCheckedForUpdate", My.Settings.LastCheckedForUpdate.ToString())
        values.Add("SiLabsBootloaderLocation", My.Settings.SiLabsBootloaderLocation.ToString())
        values.Add("ShowMemoryMap", My.Settings.ShowMemoryMap.ToString())
        values.Add("AllowProgrammingWithoutErase", My.Settings.AllowProgrammingWithoutErase.ToString())
        values.Add("ToggleConnect", My.Settings.ToggleConnect.ToString())
        values.Add("DisableUSBWatcher", My.Settings.DisableUSBWatcher.ToString())
        values.Add("PortWatcherInterval", My.Settings.PortWatcherInterval.ToString())

        Dim sb As New System.Text.StringBuilder
        NLoggerService.AppendSeparatorLine(sb, "Settings")

        For Each key As String In values.Keys
            NLoggerService.AppendItem(sb, key, values(key).ToString())
        Next

        ' The block is logged at Info level as one entry.
        Info(sb.ToString())
    End Sub

    ''' <summary>
    ''' Log a fatal error.
    ''' </summary>
    ''' <param name="message">The fatal error low-level message</param>
    Public Shared Sub FatalLine(message As String)
        ' Records only the first caller frame outside this file. FatalStack records all of them.
        LogStackEvent(NLog.LogLevel.Fatal, message, 1)
    End Sub

    Public Shared Sub FatalStack(message As String)
        LogStackEvent(NLog.LogLevel.Fatal, message)
    End Sub

    Public Shared Sub FatalException(msg As String, ex As Exception)
        LogExceptionStackEvent(NLog.LogLevel.Fatal, msg, ex)
    End Sub

    Public Overloads Shared Sub Fatal(msg As String)
        Logger.Fatal(msg)
    End Sub

    Public Overloads Shared Sub Fatal(msg As String, ParamArray args As Object())
        Logger.Fatal(msg, args)
    End Sub

    Public Overloads Shared Sub Fatal(Of T)(value As T)
        Logger.Fatal(value)
    End Sub

    Public Overloads Shared Sub Fatal(Of T)(msg As String, arg As T)
        Logger.Fatal(msg, arg)
    End Sub

    ''' <summary>
    ''' Log a error.
    ''' </summary>
    ''' <param name="message">The error low-level message</param>
    Public Shared Sub ErrorLine(message As String)
        LogStackEvent(NLog.LogLevel.Error, message, 1)
    End Sub

    Public Shared Sub ErrorStack(message As String)
        LogStackEvent(NLog.LogLevel.Error, message)
    End Sub

    Public Shared Sub ErrorException(msg As String, ex As Exception)
        LogExceptionStackEvent(NLog.LogLevel.Error, msg, ex)
    End Sub

    Public Overloads Shared Sub [Error](msg As String)
        Logger.Error(msg)
    End Sub

    Public Overloads Shared Sub [Error](msg As String, ParamArray args As Object())
        Logger.Error(msg, args)
    End Sub

    Public Overloads Shared Sub [Error](Of T)(value As T)
        Logger.Error(value)
    End Sub

    Public Overloads Shared Sub [Error](Of T)(msg As String, arg As T)
        Logger.Error(msg, arg)
    End Sub

    ''' <summary>
    ''' Log a warning.
    ''' </summary>
    ''' <param name="message">The warning low-level message</param>
    Public Shared Sub WarnLine(message As String)
        LogStackEvent(NLog.LogLevel.Warn, message, 1)
    End Sub

    Public Shared Sub WarnStack(message As String)
        LogStackEvent(NLog.LogLevel.Warn, message)
    End Sub

    Public Shared Sub WarnException(msg As String, ex As Exception)
        LogExceptionStackEvent(NLog.LogLevel.Warn, msg, ex)
    End Sub

    Public Overloads Shared Sub Warn(msg As String)
        Logger.Warn(msg)
    End Sub

    Public Overloads Shared Sub Warn(msg As String, ParamArray args As Object())
        Logger.Warn(msg, args)
    End Sub

    Public Overloads Shared Sub Warn(Of T)(value As T)
        Logger.Warn(value)
    End Sub

    Public Overloads Shared Sub Warn(Of T)(msg As String, arg As T)
        Logger.Warn(msg, arg)
    End Sub
    ''' <summary>
    ''' Log information.
    ''' </summary>
    ''' <param name="message">The info low-level message</param>
    Public Shared Sub InfoLine(message As String)
        LogStackEvent(NLog.LogLevel.Info, message, 1)
    End Sub

    Public Shared Sub InfoStack(message As String)
        LogStackEvent(NLog.LogLevel.Info, message)
    End Sub

    Public Shared Sub InfoException(msg As String, ex As Exception)
        LogExceptionStackEvent(NLog.LogLevel.Info, msg, ex)
    End Sub

    Public Overloads Shared Sub Info(msg As String)
        Logger.Info(msg)
    End Sub

    Public Overloads Shared Sub Info(msg As String, ParamArray args As Object())
        Logger.Info(msg, args)
    End Sub

    Public Overloads Shared Sub Info(Of T)(value As T)
        Logger.Info(value)
    End Sub

    Public Overloads Shared Sub Info(Of T)(msg As String, arg As T)
        Logger.Info(msg, arg)
    End Sub

    ''' <summary>
    ''' Log debug information.
    ''' </summary>
    ''' <param name="message">The debug low-level message</param>
    Public Shared Sub DebugLine(message As String)
        LogStackEvent(NLog.LogLevel.Debug, message, 1)
    End Sub

    Public Shared Sub DebugException(msg As String, ex As Exception)
        ' This passes straight to NLog and does not use the stack formatting of the other
        ' *Exception methods.
        Logger.DebugException(msg, ex)
    End Sub
    Public Overloads Shared Sub Debug(msg As String)
        Logger.Debug(msg)
    End Sub

    Public Overloads Shared Sub Debug(msg As String, ParamArray args As Object())
        Logger.Debug(msg, args)
    End Sub

    Public Overloads Shared Sub Debug(Of T)(value As T)
        Logger.Debug(value)
    End Sub

    Public Overloads Shared Sub Debug(Of T)(msg As String, arg As T)
        Logger.Debug(msg, arg)
    End Sub

    Public Overloads Shared Sub DebugData(name As String, value As Object)
        If (TypeOf value Is String) Then
            Debug(name + " = '{0}' {{1}}", value, value.GetType())
        Else
            Debug(name + " = {0} {{1}}", value, If(value Is Nothing, Nothing, value.GetType()))
        End If
    End Sub

    ''' <summary>
    ''' Log trace information.
    ''' </summary>
    ''' <param name="message">The trace low-level message</param>
    Public Shared Sub TraceFrame(message As String)
        LogStackEvent(NLog.LogLevel.Trace, message, 1)
    End Sub

    Public Shared Sub TraceFrames(message As String)
        LogStackEvent(NLog.LogLevel.Trace, message)
    End Sub

    Public Shared Sub TraceFrames(frames As Integer, message As String, ParamArray args As Object())
        ' The message is formatted here before logging, so any braces in it must be valid format
        ' items for args.
        LogStackEvent(NLog.LogLevel.Trace, String.Format(message, args), frames)
    End Sub

    Public Shared Sub TraceFrames(frames As Integer, message As String)
        LogStackEvent(NLog.LogLevel.Trace, message, frames)
    End Sub

    Public Shared Sub TraceException(msg As String, ex As Exception)
        LogExceptionStackEvent(NLog.LogLevel.Trace, msg, ex)
    End Sub

    Public Overloads Shared Sub Trace(msg As String)
        Logger.Trace(msg)
    End Sub

    Public Overloads Shared Sub Trace(msg As String, ParamArray args As Object())
        Logger.Trace(msg, args)
    End Sub

    Public Overloads Shared Sub Trace(Of T)(value As T)
        Logger.Trace(value)
    End Sub

    Public Overloads Shared Sub Trace(Of T)(msg As String, arg As T)
        Logger.Trace(msg, arg)
    End Sub

    ''' <summary>
    ''' Used to set the base directory of the config file and default logfile.
    ''' </summary>
    Private Shared Function GetFileName() As String
        ' Setting FileName to Nothing brings back this default on the next read.
        If (_filename Is Nothing) Then
            Dim tempFileName As String = System.Windows.Forms.Application.UserAppDataPath

            ' Get global datafilepath value.
            tempFileName = System.Windows.Forms.Application.UserAppDataPath

            ' Additional modifications to file path.
            tempFileName = Path.Combine(tempFileName, Path.GetFileNameWithoutExtension(System.Windows.Forms.Application.ExecutablePath))
            ' For an executable "Programmer.exe" this gives "<UserAppDataPath>\Programmer.log".
            tempFileName = tempFileName + ".log"

            ' Set the initial log file name and return it.
            _filename = tempFileName
        End If

        Return _filename
    End Function

    ' Use to reconfigure a target, if not yet present in the originele config file.
    Public Shared Function FindTargetByName(Of T As Targets.Target)(name As String) As T
        Dim found As Targets.Target

        ' Find the target.
        found = LogManager.Configuration.FindTargetByName(name)

        ' A new target is created with a parameterless constructor and named, but it is not added
        ' to the configuration. The caller must register it.
        If (found Is Nothing) Then
            ' Create a new target if not found.
            found = CType(Activator.CreateInstance(GetType(T)), T)
            found.Name = name
        End If

        ' Throws if an existing target with this name is not of type T.
        Return DirectCast(found, T)
    End Function

    ''' <summary>
    ''' Returns the call stack matching the given format, for 'nFramesToReturn' frames. 
    ''' Optionally skipping the first 'nFramesOffset' frames.
    ''' </summary>
    ''' <param name="nFramesToReturn">The number of frames to return.  Specify -1 for all available frames.</param>
    ''' <param name="nFrameOffset">The number of initial frames to skip (starting with the most recent).</param>
    ''' <returns>A string that represents the call stack, parsed according to 'format'</returns>
    Overloads Public Shared Function GetStackTrace(format As String, Optional nFramesToReturn As Integer = -1,
                                               Optional nFrameOffset As Integer = 2) As String
        ' Built with file information, so the file name, line and column are available when debug
        ' symbols are present.
        Return GetStackTrace(New StackTrace(True), format, nFramesToReturn, nFrameOffset)
    End Function

    Private Overloads Shared Function GetStackTrace(st As StackTrace, format As String,
                                               Optional nFramesToReturn As Integer = -1, Optional nFrameOffset As Integer = 2) As String
        ' Static, so the value is shared by all calls. It holds the source file of frame 0, which
        ' is the public GetStackTrace in this file, and frames from that file are left out. If
        ' frame 0 has no file information it stays empty and is looked up again on the next call.
        Static MeAssemblyGetFileName As String = "" 'assembly name containing this (ErrorLog) class. Used to Not log frames from this class.

        Dim nStackFrame As Integer = 0  'Stack frame counter
        Dim nFrames As Integer = 0      'Number of frames to return
        Dim frame As StackFrame         'The stack frame object
        Dim rStr As New System.Text.StringBuilder

        Dim sPrefix As String = "  "           'Indent leading frames to make stacks easier to read
        ' Any runtime error from here on is ignored and execution goes on with the next statement.
        ' A frame that fails can therefore leave partial or missing output instead of an
        ' exception.
        On Error Resume Next

        'Initialize ErrorLog file name value if needed

        If (MeAssemblyGetFileName = "") Then
            frame = st.GetFrame(0)
            MeAssemblyGetFileName = frame.GetFileName
        End If

        ' The default offset of 2 starts past the frames created by the logging calls themselves.
        ' Frames from this file are skipped by name as well.
        For nStackFrame = nFrameOffset To st.FrameCount - 1 'for each frame
            frame = st.GetFrame(nStackFrame) 'get calling frame object

            'Skip frames without file information
            If frame.GetFileName Is Nothing Then Continue For

            'Skip these frames
            If frame.GetFileName = MeAssemblyGetFileName Then Continue For


            'Add the return value to any existing stack data...
            If rStr.Length > 0 Then
                rStr.AppendLine()
            End If

            'Add and count stack data
            rStr.AppendFormat(format, Path.GetFileName(frame.GetFileName), "module_dummy", frame.GetMethod.ToString(),
            frame.GetFileLineNumber().ToString(), frame.GetFileColumnNumber().ToString())

            nFrames = nFrames + 1
            ' The count covers only frames that were written. With 1, as the *Line methods pass,
            ' the first frame outside this file is returned. With -1 or 0 the count is never
            ' reached, so every remaining frame is returned.
            If nFrames = nFramesToReturn Then Return rStr.ToString()
        Next nStackFrame
        Return rStr.ToString()  'Return the stack
    End Function

    Public Shared Function GetInnerExceptions(ex As Exception) As String
        ' The formats are built lazily and are empty until these guards run.
        GuardDataItemFormat()
        GuardExceptionStackItemFormat()

        Dim exString As String
        Dim sb As New System.Text.StringBuilder

        ' Loop through the collection of exceptions.
        Do While ex IsNot Nothing
            If sb.Length > 0 Then sb.AppendLine()
            ' The chain is written outermost first. Each exception gives a type/message line, then
            ' its Data entries, then its parsed stack.
            sb.AppendLine(String.Format(_dataItemFormat, ex.GetType().ToString(), ex.Message))

            ' Enumerate the exceptions fields.
            For Each item As DictionaryEntry In ex.Data
                ' A key or value that is Nothing is written as the word "Nothing" rather than
                ' throwing.
                Dim key As String = "Nothing"
                Dim value As String = "Nothing"

                ' Process the key and value.
                If item.Key IsNot Nothing Then key = item.Key.ToString()
                If item.Value IsNot Nothing Then value = item.Value.ToString()
                sb.AppendLine(String.Format(_dataItemFormat, key, value))
            Next

            ' Parse the stacktrace.
            exString = ParseStackTrace(_exceptionStackItemFormat, ex.StackTrace)
            If exString <> "" Then sb.Append(exString)

            ex = ex.InnerException

        Loop

        Return sb.ToString()
    End Function

    Public Shared Function ParseStackTrace(format As String, stacktrace As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim pattern As String = "\W+ at (?<module>.*[.].*)[.](?<method>.*) in .*[\\|/](?<filename>.*):line (?<line>\d+)"
        Dim rx As New Regex(pattern)

        ' Always simple...
        If stacktrace Is Nothing Then
            ' Exception.StackTrace is Nothing for an exception that was never thrown. This text
            ' then takes the place of the frames.
            Return "(no stacktrace found)"
        End If

        ' Stacktrace preprocessing.
        stacktrace = stacktrace.Replace(Environment.NewLine, ControlChars.Cr)

        ' Lines in a array.
        Dim lines As List(Of String) = New List(Of String)(stacktrace.Split(ControlChars.Cr))

        ' Evaluate all lines.
        For Each line As String In lines

            ' Match it and see...
            Dim item As Match = Regex.Match(line, pattern)

            ' Only matching lines are kept, so a trace with no file information gives an empty
            ' result.
            If (item.Success) Then

                ' Get the captured values...
                Dim moduleName As String = item.Groups("module").Value
                Dim methodName As String = item.Groups("method").Value
                Dim fileName As String = item.Groups("filename").Value
                Dim lineNumber As String = item.Groups("line").Value

                If sb.Length > 0 Then sb.AppendLine()

                ' Append it.
                sb.AppendFormat(String.Format(format, fileName, moduleName, methodName, lineNumber, "col_dummy"), New Object() {})
            End If
        Next

        ' Return the values.
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' These indices must match the argument order in GetStackTrace and ParseStackTrace: filename,
    ''' module, method, line, col.
    ''' </summary>
    Private Shared Function RewriteStackFormatString(format As String) As String
        format = RewriteString(format, "filename", 0)
        format = RewriteString(format, "module", 1)
        format = RewriteString(format, "method", 2)
        format = RewriteString(format, "line", 3)
        format = RewriteString(format, "col", 4)
        Return format
    End Function

    Private Shared Function RewriteLogFormatString(format As String) As String
        format = RewriteString(format, "timestamp", 0)
        format = RewriteString(format, "category", 1)
        format = RewriteString(format, "message", 2)
        Return format
    End Function

    Private Shared Function RewriteDataItemFormatString(format As String) As String
        format = RewriteString(format, "name", 0)
        format = RewriteString(format, "value", 1)
        Return format
    End Function

    Private Shared Function RewriteString(format As String, name As String, replacement As Integer) As String
        Return FormatRewriter.Replace(format, name, replacement.ToString())
    End Function

    Public Shared Sub EmailLogFile()

        Dim emailCreatedSuccessfully As Boolean
        Dim filePath As String
        Dim handler As EmailHandler = New EmailHandler()
        filePath = ""

        ' Attempt to create the temp log file.
        Try
            ' Get the file to be attached by the email.
            Dim dgvTarget As DataGridViewTarget = CType(LogManager.Configuration.FindTargetByName(Constants.ObjectNames.DataGridViewLogTarget), DataGridViewTarget)
            ' Store the file path.
            filePath = dgvTarget.FileName

            ' Delete the file if it already exists.
            If (File.Exists(filePath)) Then File.Delete(filePath)

            ' Write the files to the temp location.
            dgvTarget.Export(filePath)

            ' Attach the temp log file.
            If File.Exists(filePath) Then
                ' Add the attachment.
                handler.Attachments.Add(filePath)
                ' Set only after the export actually produced the file.
                emailCreatedSuccessfully = True
            End If
        Catch ex As Exception
            ErrorException("The log could not be attached to the email.", ex)
        End Try

        ' The email is built and sent only when the log file was attached.
        If emailCreatedSuccessfully = False Then
        Else

            Try
                ' Possibly change the default body.
                Dim body As String = "The log could not be attached to the email."
                If emailCreatedSuccessfully = True Then body = "The email is ready to be sent."
                body += String.Format("{0}{0}Please type any comments you may have below.{0}{0}", Environment.NewLine)

                ' Make the email.
                handler.Body = body
                ' The subject is the product name followed by " log file".
                handler.Subject = CALVEREX.CompanyInfo.Company.ProductName + " log file"

                ' Launch the email.
                handler.Send()
            Catch ex As Exception
                ErrorException("The email could not be created.", ex)
                ' The user sees a message box here, because creating the email failed after
                ' logging.
                MessageBox.Show("The email could not be created.")
            End Try

        End If

    End Sub

End Class
End Namespace
