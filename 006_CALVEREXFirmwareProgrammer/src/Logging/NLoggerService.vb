' Builds and adjusts the NLog setup for the application: a console target and a tab-delimited file
' target at startup, plus grid, rich-text and network viewer targets that can be added later.
' Initialize replaces LogManager.Configuration wholesale. The Add helpers that take no
' configuration fetch it through GetConfig, which runs Initialize only when no configuration
' exists yet. Each helper registers a named target with its own rule and also puts the target into
' a SplitGroupTarget passed in, then ReconfigExistingLoggers makes loggers already handed out see
' the change. The rest build aligned name/value text blocks and log application and environment
' details.
Imports NLog
Imports NLog.Layouts
Imports NLog.Targets
Imports NLog.Conditions
Imports NLog.Filters
Imports NLog.Config
Imports NLog.Targets.Wrappers
Imports System.Text
Imports System.Deployment.Application
Imports ELLARIO.Utility.WinForms

Namespace Logging

Public Class NLoggerService


    ''' <summary>
    ''' default level for debug logging
    ''' </summary>
    ''' <remarks></remarks>
    Private Const DEFAULT_DEBUG_LEVEL As LogLevel = LogLevel.Debug

    ''' <summary>
    ''' NLog loggerInstance - NLoggerService is responsible for setting the configuration of loggerInstance and input
    ''' loggerInstance
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _logger As Logger

    ''' <summary>
    ''' Holds the threshold last set through LogLevel; it starts at Debug but is not pushed into any
    ''' rule until the setter runs.
    ''' </summary>
    Private Shared _debugLevel As LogLevel = LogLevel.Debug

    ''' <summary>
    ''' Setting this rewrites every rule of the current configuration so levels at or above the
    ''' value are on and lower ones off; for example, setting Info turns off Trace and Debug and
    ''' turns on Info, Warn, Error and Fatal on each rule, including the Trace rules for the file
    ''' and grid.
    ''' </summary>
    Public Shared Property LogLevel As LogLevel
        Get
            Return _debugLevel
        End Get
        Set(value As LogLevel)
            _debugLevel = value
            ' LogManager.Configuration is read directly rather than through GetConfig, so a
            ' configuration must already be in place when the setter runs.
            For Each rule As LoggingRule In LogManager.Configuration.LoggingRules

                ' Levels are walked by ordinal from Trace to Fatal and turned back into NLog
                ' levels with FromOrdinal for each rule call.
                For levelOrdinal As LogLevel = LogLevel.Trace To LogLevel.Fatal
                    If levelOrdinal >= value Then
                        rule.EnableLoggingForLevel(NLog.LogLevel.FromOrdinal(levelOrdinal))
                    Else
                        rule.DisableLoggingForLevel(NLog.LogLevel.FromOrdinal(levelOrdinal))
                    End If
                Next
            Next
            ' Without this, loggers obtained earlier, such as _logger, would keep filtering with
            ' their old level masks.
            LogManager.ReconfigExistingLoggers()
        End Set
    End Property

    ''' <summary>
    ''' NLogger logger
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property Logger() As Logger
        Get
            ' Each read asks LogManager for the logger under the application log name instead of
            ' returning _logger; NLog returns the same named logger on every request.
            Return GetLogger(Constants.ObjectNames.ApplicationLog)
        End Get
    End Property

    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Dim NLogConfig As New LoggingConfiguration()
        ' This empty configuration is active only until Initialize assigns its own complete one a
        ' line later.
        LogManager.Configuration = NLogConfig
        Initialize()
    End Sub


    Public Shared Sub Initialize()

        Dim config As New LoggingConfiguration()
        ' The console target is registered under "console" and also placed in the split group,
        ' which forwards each event it receives to all of its member targets.
        Dim consoleTarget As New ConsoleTarget()
        config.AddTarget("console", consoleTarget)
        Dim multiTarget As New SplitGroupTarget
        multiTarget.Targets.Add(consoleTarget)

        ' Adds the "cfile" target with its own Trace rule and puts it into the same group.
        AddCsvFileTarget(config, multiTarget)

        ' The group is registered under the application log name, but no rule here points at it;
        ' console and file output flow through their own rules.
        config.AddTarget(Constants.ObjectNames.ApplicationLog, multiTarget)
        ' The line shows the mapped "user" value, the time, the call site, the message and the
        ' exception's message, type and stack trace.
        consoleTarget.Layout = "${mdc:user} ${date:format=HH\:mm\:ss} ${callsite} ${message} ${exception:format=message,type,stacktrace}"
        ' The console gets Debug and above from every logger, while the file rule added above
        ' takes Trace and above.
        Dim consoleRule As New LoggingRule("*", NLog.LogLevel.Debug, consoleTarget)
        config.LoggingRules.Add(consoleRule)
        ' Fills the ${mdc:user} slot of the console layout for events logged on this thread.
        MappedDiagnosticsContext.Set("user", "test")



        ' Everything up to here is built on a detached configuration; assigning it is what makes
        ' the targets and rules active.
        LogManager.Configuration = config
        _logger = LogManager.GetLogger(Constants.ObjectNames.ApplicationLog)
        ' Any exception while reading the machine's network properties is swallowed, so Initialize
        ' still reaches the final reconfigure call.
        Try
            Dim ip As Net.NetworkInformation.IPGlobalProperties = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties

            If ip.DomainName.ToLower = "corp.example" Then
            End If

        Catch

        End Try


        LogManager.ReconfigExistingLoggers()
    End Sub

    ''' <summary>
    ''' This only gets the logger, Logger is recommended but this is required to create custom named Loggers.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetLogger(name As String) As Logger
        ' Allows loggers with any name; they are routed by the "*" rules like the application
        ' logger.
        Return LogManager.GetLogger(name)
    End Function
    ''' <summary>
    ''' This is the recommeded way to get the Logger
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetApplicationLogger() As Logger
        Return LogManager.GetLogger(Constants.ObjectNames.ApplicationLog)
    End Function

    ''' <summary>
    ''' if the configuration isn't created yet, initialize logging
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetConfig() As LoggingConfiguration
        ' Lazy start: a configuration helper called before logging began also brings up the
        ' console and file targets through Initialize.
        If LogManager.Configuration Is Nothing Then
            Initialize()
        End If

        Return LogManager.Configuration
    End Function

    ''' <summary>
    ''' dgv 
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ShowDgvTarget()
        ' Looks up the grid target that AddDgvTarget registered; AddDgvTarget must have run first,
        ' otherwise there is no target whose View can be shown.
        Dim target As DataGridViewTarget = Log.FindTargetByName(Of DataGridViewTarget)(Constants.ObjectNames.DataGridViewLogTarget)
        target.View.Show()
    End Sub

    Public Shared Sub CloseDgvTarget()
        Dim target As DataGridViewTarget = Log.FindTargetByName(Of DataGridViewTarget)(Constants.ObjectNames.DataGridViewLogTarget)
        target.View.Close()
    End Sub

    ''' <summary>
    ''' This is can be called even if logging is already started. Just pass the config and logging should be overridden
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub AddDgvTarget()
        Try
            ' The group is created only to satisfy the overload and is never registered, so events
            ' reach the grid solely through the rule that the overload adds.
            Dim multitarget As New SplitGroupTarget
            AddDgvTarget(GetConfig(), multitarget)
            LogManager.ReconfigExistingLoggers()

        Catch ex As Exception
            ' Failures are written to the log instead of being raised to the caller.
            Log.ErrorException("The grid logger could not be started.", ex)
        End Try
    End Sub


    ''' <summary>
    ''' This is can be called even if logging is already started. Just pass the config and logging should be overridden
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub AddDgvTarget(config As LoggingConfiguration, multitarget As SplitGroupTarget)
        Try
            Dim dgvTarget As New DataGridViewTarget()
            ' The grid target is registered under the name that ShowDgvTarget and CloseDgvTarget
            ' look up.
            config.AddTarget(Constants.ObjectNames.DataGridViewLogTarget, dgvTarget)
            multitarget.Targets.Add(dgvTarget)
            dgvTarget.FormName = "NLog"
            dgvTarget.ControlName = "rtbLogger"
            Dim layOut As String = "${longdate}|${callsite}\${message}\${exception:format=message,type,stacktrace}"

            ' Only this layout takes effect. The "\" and "|" characters are placeholders: the next
            ' line turns each "\" into a line break and each "|" into a tab, so
            ' "${longdate}|${callsite}\${message}" becomes date TAB callsite CRLF message.
            layOut = "${longdate}|${callsite}\${message}${newline}${event-context:item=stack}${event-context:item=exception-stack}"
            layOut = layOut.Replace("\", vbCrLf).Replace("|", vbTab)
            dgvTarget.Layout = layOut
            dgvTarget.UseDefaultRowColoringRules = True
            ' A Trace rule for "*" sends every event from every logger to the grid.
            config.LoggingRules.Add(New LoggingRule("*", NLog.LogLevel.Trace, dgvTarget))

            LogManager.ReconfigExistingLoggers()
        Catch ex As Exception
            Log.ErrorException("The grid logger could not be started.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' this is not working.
    ''' its only here for reference
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddRichTextBoxTarget()

        Dim multiTarget As New SplitGroupTarget
        AddDgvTarget(GetConfig(), multiTarget)

        LogManager.ReconfigExistingLoggers()
    End Sub

    ''' <summary>
    ''' helper method that enables simplified syntax of AddRichTextBoxTarget()
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub AddRichTextBoxTarget(config As LoggingConfiguration, multiTarget As SplitGroupTarget)

        ' Sets up two targets on the same form and control: "rtb" receives only events without an
        ' exception, and "rtbException" receives only events with one.
        Dim layOut As String = ""
        Dim rtbTarget As New RichTextBoxTarget()
        config.AddTarget("rtb", rtbTarget)
        multiTarget.Targets.Add(rtbTarget)
        layOut = "${longdate}|${logger}|${level}|${callsite}|${message}|"
        Dim newLayOut = layOut
        newLayOut = newLayOut.Replace("|", vbTab).Replace("\", vbCrLf)
        rtbTarget.Layout = newLayOut
        rtbTarget.FormName = "NLog"
        rtbTarget.ControlName = "rtbLogger"
        rtbTarget.UseDefaultRowColoringRules = True
        Dim rtbRule As New LoggingRule("*", NLog.LogLevel.Trace, rtbTarget)

        ' Ignoring events that carry an exception keeps them out of this target, because the
        ' second target shows them with their details.
        Dim rtbFilter As New ConditionBasedFilter
        rtbFilter.Condition = "exception != null"
        rtbFilter.Action = FilterResult.Ignore

        rtbRule.Filters.Add(rtbFilter)
        config.LoggingRules.Add(rtbRule)

        rtbTarget = New RichTextBoxTarget()
        config.AddTarget("rtbException", rtbTarget)
        multiTarget.Targets.Add(rtbTarget)
        ' The "\" added here becomes a line break after the replacement, so the exception text
        ' starts on its own line, with the separator placing each part of it on its own line.
        newLayOut = layOut & "\${exception:format=message,type,stacktrace:separator=" & vbCrLf & "}"
        newLayOut = newLayOut.Replace("|", vbTab).Replace("\", vbCrLf)
        rtbTarget.Layout = newLayOut
        rtbTarget.FormName = "NLog"
        rtbTarget.ControlName = "rtbLogger"
        rtbTarget.UseDefaultRowColoringRules = True
        rtbRule = New LoggingRule("*", NLog.LogLevel.Trace, rtbTarget)

        rtbFilter = New ConditionBasedFilter
        ' This filter is the opposite of the first one, so each event is written by exactly one of
        ' the two targets.
        rtbFilter.Condition = "exception == null"
        rtbFilter.Action = FilterResult.Ignore

        rtbRule.Filters.Add(rtbFilter)
        ' No reconfigure call is made here; the caller must call ReconfigExistingLoggers for
        ' existing loggers to use these rules.
        config.LoggingRules.Add(rtbRule)

    End Sub

    ''' <summary>
    ''' The address is passed unchanged to an NLogViewerTarget, which sends events over the network
    ''' in the log4j XML format.
    ''' </summary>
    Public Shared Sub AddChainsawTarget(address As String)
        Dim multitarget As New SplitGroupTarget
        AddChainsawTarget(GetConfig(), multitarget, address)
        LogManager.ReconfigExistingLoggers()
    End Sub

    ''' <summary>
    ''' This overload does not reconfigure existing loggers; the single-argument overload does that
    ''' after calling it.
    ''' </summary>
    Public Shared Sub AddChainsawTarget(config As LoggingConfiguration, multitarget As SplitGroupTarget, address As String)
        Dim chainsawTarget As New NLogViewerTarget
        config.AddTarget("chainsaw", chainsawTarget)
        multitarget.Targets.Add(chainsawTarget)
        chainsawTarget.Address = address
        With chainsawTarget

            ' Adds NLog-specific fields and two extra parameters that carry the event's stack and
            ' exception-stack properties.
            .IncludeNLogData = True
            .Parameters.Add(GetStackParameter())
            .Parameters.Add(GetExceptionParameter())
        End With
        Dim chainsawRule As New LoggingRule("*", NLog.LogLevel.Trace, chainsawTarget)
        config.LoggingRules.Add(chainsawRule)
    End Sub

    Public Shared Sub AddCsvTarget()

        Dim multitarget As New SplitGroupTarget
        ' Initialize already adds "cfile", so the check prevents a second file target and a
        ' duplicate Trace rule; GetConfig returns the same configuration on both calls.
        If GetConfig().FindTargetByName("cfile") Is Nothing Then
            AddCsvFileTarget(GetConfig(), multitarget)
        End If
        LogManager.ReconfigExistingLoggers()

    End Sub

    Public Shared Sub AddCsvFileTarget(config As LoggingConfiguration, multitarget As SplitGroupTarget)
        Dim csvTarget As New FileTarget()
        config.AddTarget("cfile", csvTarget)
        multitarget.Targets.Add(csvTarget)

        ' Old log files are removed when the file is first opened in a run, so each run starts a
        ' fresh file.
        csvTarget.FileName = Log.FileName
        csvTarget.DeleteOldFileOnStartup = True


        Dim csvLayout As New CsvLayout()
        ' Each event becomes one tab-separated row; the call site is split across three columns
        ' for file, class and method.
        csvLayout.Delimiter = CsvColumnDelimiterMode.Tab
        csvLayout.Columns.Add(New CsvColumn("Timestamp", "${date:format=s}"))
        csvLayout.Columns.Add(New CsvColumn("Level", "${level}"))
        csvLayout.Columns.Add(New CsvColumn("Module", "${callsite:filename=True:classname=False:methodname=False:includesourcepath=False}"))
        csvLayout.Columns.Add(New CsvColumn("Class", "${callsite:filename=False:classname=True:methodname=False:includesourcepath=False}"))
        csvLayout.Columns.Add(New CsvColumn("Method", "${callsite:filename=False:classname=False:methodname=True:includesourcepath=False}"))
        csvLayout.Columns.Add(New CsvColumn("Message", "${message}"))
        csvLayout.Columns.Add(New CsvColumn("ExceptionMessage", "${exception:format=message}"))
        csvLayout.Columns.Add(New CsvColumn("ExceptionType", "${exception:type}"))
        ' The leading newline puts the stack text on a new line after the preceding columns.
        csvLayout.Columns.Add(New CsvColumn("StackTrace", "${newline}${event-context:item=stack}"))
        csvLayout.Columns.Add(New CsvColumn("ExceptionStackTrace", "${newline}${event-context:item=exception-stack}"))
        ' The file holds data rows only, with no header of column names.
        csvLayout.WithHeader = False
        csvTarget.Layout = csvLayout

        Dim csvRule As New LoggingRule("*", NLog.LogLevel.Trace, csvTarget)
        config.LoggingRules.Add(csvRule)

    End Sub


    ''' <summary>
    ''' appends a separator line to log message
    '''           typical this is used to put a little blank line or divider in a large log file 
    ''' </summary>
    ''' <param name="sb"></param>
    ''' <param name="caption"></param>
    ''' <remarks></remarks>
    Public Shared Sub AppendSeparatorLine(sb As StringBuilder, Optional caption As String = "")
        ' An empty caption gives a bare row of asterisks; "Application Info" gives
        ' "******************* : Application Info".
        If caption = "" Then
            sb.AppendLine("************************************************")
        Else
            sb.AppendLine("******************* : " & caption)
        End If

    End Sub

    ''' <summary>
    ''' Helper method that appends a name/value pair to a string builder
    ''' </summary>
    ''' <param name="sb">String Builder</param>
    ''' <param name="name">Thing Being Logged</param>
    ''' <param name="value">Value</param>
    ''' <remarks></remarks>
    Public Shared Sub AppendItem(sb As StringBuilder, name As String, Optional value As String = "")
        ' The name is padded on the right to 19 characters so the colons line up; "OSVersion" (9
        ' characters) gets 10 spaces before " : value", and longer names are not cut.
        sb.AppendFormat("{0,-19} : {1}", name, value)
        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' The first value goes on the named line and the rest on lines with a blank name, aligned
    ''' beneath it; a null or empty array still produces one line with an empty value.
    ''' </summary>
    Public Shared Sub AppendItems(sb As StringBuilder, name As String, values() As String)
        If values Is Nothing OrElse values.Length = 0 Then
            AppendItem(sb, name, "")
        Else
            AppendItem(sb, name, values(0))
            For i As Integer = 1 To values.Length - 1
                AppendItem(sb, "", values(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' helper method that appends data from a registry key/value store to a string builder
    ''' </summary>
    ''' <param name="sb">String Builder</param>
    ''' <param name="key">Registry Key</param>
    ''' <param name="valueName">Registry Value Name))</param>
    ''' <remarks></remarks>
    Public Shared Sub AppendRegistryValue(sb As StringBuilder, key As Microsoft.Win32.RegistryKey, valueName As String)
        Try
            ' The value is read once to test its type: a string is written as is, and a string
            ' array is joined with commas, so {"a","b"} gives "a,b". Any other type, or a missing
            ' value, adds no line.
            Dim value As Object = key.GetValue(valueName)
            If TypeOf value Is String Then
                AppendItem(sb, valueName, key.GetValue(valueName).ToString)
            ElseIf TypeOf value Is String() Then
                AppendItem(sb, valueName, String.Join(",", (TryCast(value, String()))))
            End If
        Catch ex As Exception
            ' A read failure is written as an item line with the error message, so one unreadable
            ' value does not end the report.
            AppendItem(sb, valueName, String.Format("(could not read the value: {0})", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' sends application data info to the output logger
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub LogApplicationInfo()
        ' The whole report is logged as a single Info event; if any step fails, a warning is
        ' logged instead of the report.
        Try
            Dim sb As New StringBuilder
            Dim Version As String
            ' ClickOnce (ApplicationDeployment) is not to be had under Mono: the assembly version serves.
            Version = My.Application.Info.Version.ToString()

            AppendSeparatorLine(sb, "Application Info")


            ' The machine name is added only when running in dev mode.
            If Startup.RunningInDevMode Then
                AppendItem(sb, "Computer Name", My.Computer.Name)
            End If

            AppendItem(sb, "Executable Path", Application.ExecutablePath)
            AppendItem(sb, "CommandLine", Environment.CommandLine)
            AppendItems(sb, "CommandLine Args", Environment.GetCommandLineArgs())
            AppendItem(sb, "Application Folder", My.Application.Info.DirectoryPath)
            AppendItem(sb, "Application Version", [Version])

            ' Write the output to the logger
            Logger.Info(sb.ToString())
        Catch ex As Exception
            Logger.WarnException("Couldn't log application data", ex)
        End Try



    End Sub
    Private Shared Function GetMemoryString(size As ULong) As String
        ' The grouped figure comes first, followed by the FormatBytes text in parentheses; with
        ' the "#,###" format, a size of zero leaves the figure empty.
        Dim sb As New StringBuilder(String.Format("{0:#,###}", size))
        sb.Append(" (")
        sb.Append(Formatting.FileSize.FormatBytes(size))
        sb.Append(")")
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Logs environment specific information for troubleshooting 
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub LogEnvironmentInfo()


        Dim loggingOutput As StringBuilder
        Try
            loggingOutput = New StringBuilder()

            AppendSeparatorLine(loggingOutput, "Environment Info")
            AppendItem(loggingOutput, ".NetVersion", Environment.Version.ToString())
            AppendItem(loggingOutput, "AppArchitecture", ELLARIO.Utility.WindowsUtility.WindowsVersion.GetApplicationArchitecture.ToString + "-bit")
            AppendItem(loggingOutput, "Windows (Base)", ELLARIO.Utility.WindowsUtility.WindowsVersion.Base.ToString)
            AppendItem(loggingOutput, "Windows (Full)", ELLARIO.Utility.WindowsUtility.WindowsVersion.FullString)

            AppendItem(loggingOutput, "OSFullName", My.Computer.Info.OSFullName)
            AppendItem(loggingOutput, "OSVersion", Environment.OSVersion.VersionString)
            AppendItem(loggingOutput, "InstalledUICulture", My.Computer.Info.InstalledUICulture.EnglishName)
            AppendItem(loggingOutput, "Screen.WorkingArea", My.Computer.Screen.WorkingArea.ToString())

            AppendItem(loggingOutput, "TotalPhysicalMemory", GetMemoryString(My.Computer.Info.TotalPhysicalMemory))
            AppendItem(loggingOutput, "TotalVirtualMemory", GetMemoryString(My.Computer.Info.TotalVirtualMemory))
            AppendItem(loggingOutput, "Avail Physical Mem", GetMemoryString(My.Computer.Info.AvailablePhysicalMemory))
            ' Environment.WorkingSet is a Long, so it is converted to match the helper's ULong
            ' parameter.
            AppendItem(loggingOutput, "WorkingSet", GetMemoryString(CULng(Environment.WorkingSet)))

            AppendItem(loggingOutput, "CurrentDirectory", Environment.CurrentDirectory)


            ' Write the output to the logger
            Logger.Info(loggingOutput.ToString())
        Catch ex As Exception
            Logger.WarnException("Couldn't log startup data", ex)
        End Try


    End Sub

    ''' <summary>
    ''' Gives the viewer target a parameter named "exception-stack" that carries the event property
    ''' of the same name.
    ''' </summary>
    Public Shared Function GetExceptionParameter() As NLogViewerParameterInfo
        Dim eventParam As New NLogViewerParameterInfo
        With eventParam
            .Name = "exception-stack"
            .Layout = "${event-context:item=exception-stack}"
        End With

        Return eventParam

    End Function

    Public Shared Function GetStackParameter() As NLogViewerParameterInfo
        Dim eventParam As New NLogViewerParameterInfo
        With eventParam
            .Name = "stack-param"
            ' A newline is emitted only when the message is not empty, followed by the event's
            ' stack property.
            .Layout = "${newline:when=not equals('',message )}${event-context:item=stack}"
        End With

        Return eventParam

    End Function


End Class
End Namespace
