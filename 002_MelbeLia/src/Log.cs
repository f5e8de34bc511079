/*
 * Static logging front end over NLog. The plain level methods pass straight to a lazily created
 * NLog logger. The ...Line, ...Stack, ...Frame(s) methods and most ...Exception methods instead
 * build an NLog event, attach a formatted call stack or exception chain as its "stack" or
 * "exception-stack" property, and log it through NLoggerService.Logger. Frames are written with
 * templates that use named placeholders, which FormatRewriter turns into numbered composite-format
 * indexes on first use and caches in static fields. The class also drives the grid log target,
 * writes FTDI driver details from the registry into a report, and can attach an exported log to an
 * email.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Security.Permissions;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace MelbeLia
{
    /// <summary>
    /// Names shared with the NLog configuration: the logger, the application target and the grid
    /// target are looked up by these strings, so they must match the configured names.
    /// </summary>
    public class ObjectNames
    {
        public const string ApplicationLog = "ApplicationLog";
        public const string SerialPortLog = "SerialPortLog";
        public const string DataGridViewLogTarget = "DataGridViewLogTarget";
    }

    public class Log
    {
        #region Private Fields

        private const LogLevel DEFAULT_DEBUG_LEVEL = LogLevel.Debug;

        /// <summary>
        /// Template for one live stack frame; GuardStackItemFormat rewrites it to "{0,23}
        /// ({3,4},{4,3}):   {2}", so the file name is right-aligned in 23 columns, followed by
        /// line, column and method.
        /// </summary>
        private const string STACK_ITEM_FORMAT = @"{filename,23} ({line,4},{col,3}):   {method}";

        /// <summary>
        /// Template for one exception frame, rewritten to "{0,27} ({3,4}):   {1}.{2}" and filled by
        /// ParseStackTrace with file name, module, method and line.
        /// </summary>
        private const string EXCEPTION_STACK_ITEM_FORMAT = @"{filename,27} ({line,4}):   {module}.{method}";
        /// <summary>
        /// Template for an exception header or Data line, rewritten to "{0,34}: {1}", so the
        /// exception type or Data key is right-aligned in 34 columns before its value.
        /// </summary>
        private const string DATA_ITEM_FORMAT = @"{name,34}: {value}";

        /// <summary>
        /// Rewritten copies of the three templates; an empty string means not built yet, and the
        /// Guard methods fill them on first use.
        /// </summary>
        private static string _dataItemFormat = "";
        private static string _stackItemFormat = "";
        private static string _exceptionStackItemFormat = "";
        private static LogLevel _debugLevel = DEFAULT_DEBUG_LEVEL;
        private static NLog.Logger _logger;
        private static NLog.Targets.Wrappers.SplitGroupTarget _target;
        private static string _filename;
        /// <summary>
        /// Source file of the first captured frame, which lies in this class's own file; frames
        /// from that file are left out of stack output. It stays empty while no debug symbols
        /// supply file names, and is then tried again on each trace.
        /// </summary>
        private static string _currentFileName = "";

        #endregion Private Fields

        #region Public Properties

        /// <summary>
        /// Setting the level also pushes it to NLoggerService so both hold the same value; reading
        /// returns the locally stored copy only.
        /// </summary>
        public static LogLevel LogLevel
        {
            get
            {
                return _debugLevel;
            }
            set
            {
                _debugLevel = value;
                NLoggerService.LogLevel = value;
            }
        }

        /// <summary>
        /// Created on first access and reused; the plain level methods log through this logger, not
        /// through NLoggerService.Logger.
        /// </summary>
        public static NLog.Logger Logger
        {
            get
            {
                return _logger ?? (_logger = NLog.LogManager.GetLogger(ObjectNames.ApplicationLog));
            }
        }

        /// <summary>
        /// Looked up by name once and cached. The cast throws InvalidCastException if the target
        /// with that name is not a SplitGroupTarget, and a missing target yields null, which is
        /// looked up again on the next access.
        /// </summary>
        internal static NLog.Targets.Target Target
        {
            get
            {
                if (_target == null)
                {
                    _target = (NLog.Targets.Wrappers.SplitGroupTarget) NLog.LogManager.Configuration.FindTargetByName(ObjectNames.ApplicationLog);
                }
                return _target;
            }
        }

        /// <summary>
        /// Reading returns the value set here if any, otherwise the default built by GetFileName;
        /// setting null brings the default back on the next read.
        /// </summary>
        public static string FileName
        {
            get
            {
                return GetFileName();
            }
            set
            {
                _filename = value;
            }
        }

        #endregion Public Properties

        #region Public Methods

        /// <summary>
        /// Adds the data grid view target used to see the log messages in a grid.
        /// </summary>
        public static void AddDgvTarget()
        {
            NLoggerService.AddDgvTarget();
        }

        /// <summary>
        /// Creates the data grid view.
        /// </summary>
        public static void CreateDataGridView()
        {
            NLoggerService.CreateDgvTarget();
        }

        /// <summary>
        /// Opens the data grid view.
        /// </summary>
        public static void ShowDataGridView()
        {
            NLoggerService.ShowDgvTarget();
        }

        /// <summary>
        /// Closes the data grid view.
        /// </summary>
        public static void CloseDataGridView()
        {
            NLoggerService.CloseDgvTarget();
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// Each Guard method must run before its static field is used as a format string, because
        /// the fields start empty.
        /// </summary>
        private static void GuardDataItemFormat()
        {
            if (string.IsNullOrEmpty(_dataItemFormat))
            {
                _dataItemFormat = RewriteDataItemFormatString(DATA_ITEM_FORMAT);
            }
        }

        private static void GuardStackItemFormat()
        {
            if (string.IsNullOrEmpty(_stackItemFormat))
            {
                _stackItemFormat = RewriteStackFormatString(STACK_ITEM_FORMAT);
            }
        }

        private static void GuardExceptionStackItemFormat()
        {
            if (string.IsNullOrEmpty(_exceptionStackItemFormat))
            {
                _exceptionStackItemFormat = RewriteStackFormatString(EXCEPTION_STACK_ITEM_FORMAT);
            }
        }

        /// <summary>
        /// Logs the stack event.
        /// </summary>
        /// <param name="level">The level.</param>
        /// <param name="msg">The MSG.</param>
        /// <param name="ex">The ex.</param>
        private static void LogExceptionStackEvent(NLog.LogLevel level, string msg, Exception ex)
        {
            GuardExceptionStackItemFormat();
            NLog.LogEventInfo ev = new NLog.LogEventInfo(level, ObjectNames.ApplicationLog, msg);
            ev.Message = "EXCEPTION: " + ev.Message;

            string stack = GetInnerExceptions(ex);
            // String.TrimEnd with an empty array strips trailing whitespace, so the final line
            // break of the exception text is dropped. LogEventDataTable.AddProperties later moves
            // this property into its StackTrace column.
            ev.Properties["exception-stack"] = stack.TrimEnd(new char[] { });

            NLoggerService.Logger.Log(ev);
        }

        /// <summary>
        /// -1 never equals the frame counter in GetStackTrace, so every frame outside this file is
        /// included.
        /// </summary>
        private static void LogStackEvent(NLog.LogLevel level, string msg)
        {
            LogStackEvent(level, msg, -1);
        }

        /// <summary>
        /// Logs the stack event.
        /// </summary>
        /// <param name="level">The level.</param>
        /// <param name="msg">The MSG.</param>
        /// <param name="frames">The frames.</param>
        private static void LogStackEvent(NLog.LogLevel level, string msg, int frames)
        {
            GuardStackItemFormat();
            NLog.LogEventInfo ev = new NLog.LogEventInfo(level, ObjectNames.ApplicationLog, msg);
            // The trace starts two frames up, and frames from this file are skipped anyway, so the
            // first written frame is normally the code that called the public Log method.
            string stack = GetStackTrace(_stackItemFormat, frames);
            ev.Properties["stack"] = stack.TrimEnd(new char[] { });

            NLoggerService.Logger.Log(ev);
        }

        #endregion Private Methods

        #region Public Methods

        public static void LogApplicationInfo()
        {
            NLoggerService.LogApplicationInfo();
        }

        public static void LogEnvironmentInfo()
        {
            NLoggerService.LogEnvironmentInfo();
        }
        
        /// <summary>
        /// Logs the FTDI info.
        /// </summary>
        /// <param name="sb">The sb.</param>
        public static void LogFtdiInfo(StringBuilder sb)
        {
            string id = "";
            Microsoft.Win32.RegistryKey key = null;

            // Read permission is asserted for the same registry path that is opened below.
            RegistryPermission rp = new RegistryPermission(RegistryPermissionAccess.Read,
                @"SYSTEM\\CurrentControlSet\\Enum\\USB\\Vid_0403&Pid_6001");
            rp.Assert();

            try
            {
                key = Microsoft.Win32.Registry.LocalMachine;
                key = key.OpenSubKey(@"SYSTEM\\CurrentControlSet\\Enum\\USB\\Vid_0403&Pid_6001");

                // A missing device key adds a short notice to the report instead of raising an
                // error.
                if (key == null)
                {
                    NLoggerService.AppendSeparatorLine(sb, "FTDI Info");
                    NLoggerService.AppendItem(sb, "The FTDI registry key was not found. Is the driver installed?");
                    return;
                }

                // Subkeys without a Driver value are skipped; every other subkey gets its own
                // report section.
                string[] keynames = key.GetSubKeyNames();

                foreach (string name in keynames)
                {
                    Microsoft.Win32.RegistryKey rk = key.OpenSubKey(name, false);
                    object val = rk.GetValue("Driver");

                    if (val == null)
                    {
                        continue;
                    }

                    try
                    {
                        // The Driver value names a key under Control\Class; its backslashes are
                        // doubled before it is joined to the class path below.
                        id = val.ToString().Replace("\\", @"\\");

                        NLoggerService.AppendSeparatorLine(sb, "FTDI Info");
                        NLoggerService.AppendRegistryValue(sb, rk, "Service");
                        NLoggerService.AppendRegistryValue(sb, rk, "LocationInformation");
                        NLoggerService.AppendRegistryValue(sb, rk, "HardwareID");
                        NLoggerService.AppendRegistryValue(sb, rk, "Driver");
                        NLoggerService.AppendRegistryValue(sb, rk, "DeviceDesc");
                        NLoggerService.AppendRegistryValue(sb, rk, "ConfigFlags");
                        NLoggerService.AppendRegistryValue(sb, rk, "ClassGUID");

                        // ActiveService is read only when a Control subkey exists.
                        if (rk.OpenSubKey(@"Control", false) != null)
                        {
                            NLoggerService.AppendRegistryValue(sb, rk.OpenSubKey(@"Control"), "ActiveService");
                        }

                        Microsoft.Win32.RegistryKey rkSystem =
                            Microsoft.Win32.Registry.LocalMachine.OpenSubKey(
                                @"SYSTEM\\CurrentControlSet\\Control\\Class\\" + id, false);

                        NLoggerService.AppendSeparatorLine(sb, "FTDI-" + id);
                        NLoggerService.AppendRegistryValue(sb, rkSystem, "DriverDesc");
                        NLoggerService.AppendRegistryValue(sb, rkSystem, "DriverVersion");
                        NLoggerService.AppendRegistryValue(sb, rkSystem, "DriverDate");
                        NLoggerService.AppendRegistryValue(sb, rkSystem, "DriverDesc");
                    }
                    catch (Exception ex)
                    {
                        // A failure for one subkey writes a note with its driver id and the loop
                        // moves on to the next subkey; a failure outside the loop ends the report
                        // with a single message.
                        sb.AppendLine("The FTDI driver version check failed on guid (" + id + ").");
                        sb.AppendLine("     " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                sb.AppendLine("Could not check FTDI driver version: " + ex.Message);
                return;
            }
        }

        public static void LogSettingsInfo()
        {
        }

        /// <summary>
        /// Line variants pass frames = 1, so the stack text holds only the first frame outside this
        /// file; Stack variants pass no count and keep all such frames.
        /// </summary>
        public static void FatalLine(string message)
        {
            LogStackEvent(NLog.LogLevel.Fatal, message, 1);
        }

        public static void FatalStack(string message)
        {
            LogStackEvent(NLog.LogLevel.Fatal, message);
        }

        /// <summary>
        /// Exception variants record the whole inner-exception chain as text in the
        /// "exception-stack" property; the exception object itself is not attached to the event.
        /// </summary>
        public static void FatalException(string msg, Exception ex)
        {
            LogExceptionStackEvent(NLog.LogLevel.Fatal, msg, ex);
        }

        /// <summary>
        /// Plain overloads go straight to the cached NLog logger and add no stack property; the
        /// params overload leaves the formatting of args to NLog.
        /// </summary>
        public static void Fatal(string msg)
        {
            Logger.Fatal(msg);
        }

        public static void Fatal(string msg, params object[] args)
        {
            Logger.Fatal(msg, args);
        }

        public static void Fatal<T>(T value)
        {
            Logger.Fatal(value);
        }

        public static void Fatal<T>(string msg, T arg)
        {
            Logger.Fatal(msg, arg);
        }

        public static void ErrorLine(string message)
        {
            LogStackEvent(NLog.LogLevel.Error, message, 1);
        }

        public static void ErrorStack(string message)
        {
            LogStackEvent(NLog.LogLevel.Error, message);
        }
        
        public static void ErrorException(string msg, Exception ex)
        {
            LogExceptionStackEvent(NLog.LogLevel.Error, msg, ex);
        }
                
        public static void Error(string msg)
        {
            Logger.Error(msg);
        }

        public static void Error(string msg, params object[] args)
        {
            Logger.Error(msg, args);
        }

        public static void Error<T>(T value)
        {
            Logger.Error(value);
        }

        public static void Error<T>(string msg, T arg)
        {
            Logger.Error(msg, arg);
        }

        public static void WarnLine(string message)
        {
            LogStackEvent(NLog.LogLevel.Warn, message, 1);
        }

        public static void WarnStack(string message)
        {
            LogStackEvent(NLog.LogLevel.Warn, message);
        }

        public static void WarnException(string msg, Exception ex)
        {
            LogExceptionStackEvent(NLog.LogLevel.Warn, msg, ex);
        }
        
        public static void Warn(string msg)
        {
            Logger.Warn(msg);
        }

        public static void Warn(string msg, params object[] args)
        {
            Logger.Warn(msg, args);
        }

        public static void Warn<T>(T value)
        {
            Logger.Warn(value);
        }

        public static void Warn<T>(string msg, T arg)
        {
            Logger.Warn(msg, arg);
        }

        public static void InfoLine(string message)
        {
            LogStackEvent(NLog.LogLevel.Info, message, 1);
        }

        public static void InfoStack(string message)
        {
            LogStackEvent(NLog.LogLevel.Info, message);
        }

        public static void InfoException(string msg, Exception ex)
        {
            LogExceptionStackEvent(NLog.LogLevel.Info, msg, ex);
        }

        public static void Info(string msg)
        {
            Logger.Info(msg);
        }

        public static void Info(string msg, params object[] args)
        {
            Logger.Info(msg, args);
        }

        public static void Info<T>(T value)
        {
            Logger.Info(value);
        }

        public static void Info<T>(string msg, T arg)
        {
            Logger.Info(msg, arg);
        }

        public static void DebugLine(string message)
        {
            LogStackEvent(NLog.LogLevel.Debug, message, 1);
        }

        /// <summary>
        /// Unlike the other ...Exception methods, this passes the exception to NLog directly, so no
        /// "exception-stack" text is added.
        /// </summary>
        public static void DebugException(string msg, Exception ex)
        {
            Logger.DebugException(msg, ex);
        }

        // LogLevel.Debug ////////////////////////////////
        public static void Debug(string msg)
        {
            Logger.Debug(msg);
        }

        public static void Debug(string msg, params object[] args)
        {
            Logger.Debug(msg, args);
        }

        public static void Debug<T>(T value)
        {
            Logger.Debug(value);
        }

        public static void Debug<T>(string msg, T arg)
        {
            Logger.Debug(msg, arg);
        }
        /// <summary>
        /// Logs "name = value {Type}". Strings are quoted, and the doubled braces in the format
        /// print literal braces around the type: DebugData("count", 5) logs "count = 5
        /// {System.Int32}", and DebugData("s", "ab") logs "s = 'ab' {System.String}". A null value
        /// fails the string test and takes the else branch, which passes null as the type instead
        /// of calling GetType on it.
        /// </summary>
        public static void DebugData(string name, object value)
        {
            if (value is string)
            {
                Debug(name + " = '{0}' {{{1}}}", value, value.GetType());
            }
            else
            {
                Debug(name + " = {0} {{{1}}}", value, value == null ? null : value.GetType());
            }
        }

        public static void TraceFrame(string message)
        {
            LogStackEvent(NLog.LogLevel.Trace, message, 1);
        }

        public static void TraceFrames(string message)
        {
            LogStackEvent(NLog.LogLevel.Trace, message, -1);
        }

        /// <summary>
        /// The message is formatted with string.Format before the event is built, so args never
        /// reach NLog. frames limits how many frames outside this file are kept, and 0 or a
        /// negative count keeps them all.
        /// </summary>
        public static void TraceFrames(int frames, string message, params object[] args)
        {
            LogStackEvent(NLog.LogLevel.Trace, string.Format(message, args), frames);
        }

        public static void TraceFrames(int frames, string message)
        {
            LogStackEvent(NLog.LogLevel.Trace, message, frames);
        }

        public static void TraceException(string msg, Exception ex)
        {
            LogExceptionStackEvent(NLog.LogLevel.Trace, msg, ex);
        }

        // LogLevel.Trace ////////////////////////////////
        public static void Trace(string msg)
        {
            Logger.Trace(msg);
        }

        public static void Trace(string msg, params object[] args)
        {
            Logger.Trace(msg, args);
        }

        public static void Trace<T>(T value)
        {
            Logger.Trace(value);
        }

        public static void Trace<T>(string msg, T arg)
        {
            Logger.Trace(msg, arg);
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// The default is the user app-data folder joined with the executable's name minus its
        /// extension, plus ".log", so "Tool.exe" gives "&lt;app data&gt;\Tool.log". It is built
        /// once and cached in _filename.
        /// </summary>
        private static string GetFileName()
        {
            if (_filename == null)
            {
                string filename = ELLARIO.Utility.ApplicationUtility.ApplicationInfo.UserAppDataPath;
                filename = ELLARIO.Utility.ApplicationUtility.ApplicationInfo.UserAppDataPath;
                filename = Path.Combine(filename, Path.GetFileNameWithoutExtension(ELLARIO.Utility.ApplicationUtility.ApplicationInfo.ExecutablePath));
                filename += ".log";
                _filename = filename;
            }
            return _filename;
        }

        /// <summary>
        /// Returns the configured target with that name, or a new T given that name when none
        /// exists; the new instance is not added to the configuration here. The final cast throws
        /// InvalidCastException if the configured target is of another type.
        /// </summary>
        internal static T FindTargetByName<T>(string name) where T : NLog.Targets.Target
        {
            NLog.Targets.Target target = NLog.LogManager.Configuration.FindTargetByName(name);

            if (target == null)
            {
                target = (NLog.Targets.Target) Activator.CreateInstance(typeof(T));
                target.Name = name;
            }

            return (T) target;
        }

        #endregion Private Methods

        #region Public Methods

        /// <summary>
        /// Gets the trace.
        /// </summary>
        /// <param name="format">The format. Available: filename, assembly, method, line, col, and any custom property set on the exception.Data</param>
        /// <returns></returns>
        public static string GetStackTrace(string format)
        {
            // -1 keeps every frame. Offset 2 skips the overload that captures the stack and this
            // one, so the output starts at the caller.
            return GetStackTrace(format, -1, 2);
        }

        /// <summary>
        /// Gets the trace.
        /// </summary>
        /// <param name="format">The format. Available: filename, dll, method, line, col, custom data</param>
        /// <returns></returns>
        public static string GetStackTrace(string format, int nFramesToReturn)
        {
            return GetStackTrace(format, nFramesToReturn, 2);
        }

        /// <summary>
        /// Gets the trace.
        /// </summary>
        /// <param name="format">The format. Available: filename, dll, method, line, col, custom data</param>
        /// <param name="nFramesToReturn">Zero based, 0 will return all frames.</param>
        /// <param name="nFrameOffset">The n frame offset. 0 to return from this constructor, 1 to return calling, etc.</param>
        /// <returns></returns>
        public static string GetStackTrace(string format, int nFramesToReturn, int nFrameOffset)
        {
            // The StackTrace is captured here with file information, so its frame 0 is this
            // method; file, line and column come from debug symbols.
            return GetStackTrace(new System.Diagnostics.StackTrace(true), format, nFramesToReturn, nFrameOffset);
        }

        /// <summary>
        /// Walks the frames from nFrameOffset outward and formats each remaining frame with {0}
        /// file name, {1} a fixed module string, {2} method, {3} line and {4} column. Lines are
        /// separated by line breaks, with none after the last. It returns early once
        /// nFramesToReturn frames have been written.
        /// </summary>
        private static string GetStackTrace(StackTrace st, string format, int nFramesToReturn, int nFrameOffset)
        {
            int x = 0;
            int c = 0;
            StringBuilder trace = new StringBuilder();
            c = 0;

            try
            {
                // Frame 0 of a trace from the public overload is that overload, so its file name
                // is this class's source file. Any failure here is ignored and only leaves the
                // name empty.
                if (string.IsNullOrEmpty(_currentFileName))
                {
                    StackFrame sf = st.GetFrame(0);
                    _currentFileName = sf.GetFileName();
                }
            }
            catch
            {
            }

            //Loop through each frame
            for (x = nFrameOffset; x <= (st.FrameCount - 1); x++)
            {
                // Frames without a file name, as for code without debug symbols, are skipped.
                StackFrame sf = st.GetFrame(x);

                if (sf.GetFileName() == null)
                {
                    continue;
                }

                if (sf.GetFileName() != _currentFileName)
                {
                    if (trace.Length > 0) trace.AppendLine();
                    trace.AppendFormat(format, Path.GetFileName(sf.GetFileName()), "module_dummy", sf.GetMethod(),
                        sf.GetFileLineNumber(), sf.GetFileColumnNumber());

                    c = c + 1;

                    // The counter reaches 1 after the first written frame, so nFramesToReturn = 1
                    // returns just that frame; 0 or a negative value never matches and all frames
                    // are returned.
                    if (c == nFramesToReturn)
                    {
                        return trace.ToString();
                    }
                }
            }
            return trace.ToString();
        }

        /// <summary>
        /// Walks the chain from the outer exception inward through InnerException. For each
        /// exception it writes a type-and-message line with the data template, one line for each
        /// Exception.Data entry (with "Nothing" for a null key or value), and then the parsed
        /// frames of its StackTrace. An InvalidOperationException wrapping an IOException yields
        /// two such blocks, outer first.
        /// </summary>
        public static string GetInnerExceptions(Exception ex)
        {
            GuardDataItemFormat();
            GuardExceptionStackItemFormat();

            StringBuilder sb = new StringBuilder();

            while (ex != null)
            {
                // Starts each later exception on a new line, because a block's last frame line has
                // no line break.
                if (sb.Length > 0) sb.AppendLine();
                sb.AppendLine(string.Format(_dataItemFormat, ex.GetType(), ex.Message));

                foreach (System.Collections.DictionaryEntry entry in ex.Data)
                {
                    string key = "Nothing";

                    if (entry.Key != null)
                    {
                        key = entry.Key.ToString();
                    }

                    string value = "Nothing";

                    if (entry.Value != null)
                    {
                        value = entry.Value.ToString();
                    }
                    sb.AppendLine(string.Format(_dataItemFormat, key, value));
                }

                // An exception that was never thrown has a null StackTrace, which ParseStackTrace
                // turns into "(no stacktrace found)".
                string stack = ParseStackTrace(_exceptionStackItemFormat, ex.StackTrace);
                if (!string.IsNullOrEmpty(stack)) sb.Append(stack);

                ex = ex.InnerException;
            }

            return sb.ToString();
        }

        /// <summary>
        /// Gets the trace from a stack trace string returned from an exception's StackTrace.ToString().
        /// </summary>
        /// <param name="format">The format. Available: filename, dll, method, line, col, custom data</param>
        /// <param name="stacktrace">A stack trace string returned from an exception's StackTrace.ToString().</param>
        /// <returns></returns>
        public static string ParseStackTrace(string format, string stacktrace)
        {
            StringBuilder st = new StringBuilder();

            string pattern = "\\W+ at (?<module>.*[.].*)[.](?<method>.*) in .*[\\\\|/](?<filename>.*):line (?<line>\\d+)";

            //Properly handle null values.
            if (stacktrace == null) return "(no stacktrace found)";

            // Turning every line break into a single \r lets one Split call cut the text into
            // lines.
            stacktrace = stacktrace.Replace(Environment.NewLine, "\r");

            List<string> frames = new List<string>(stacktrace.Split(Convert.ToChar("\r")));

            foreach (string line in frames)
            {
                Match m = System.Text.RegularExpressions.Regex.Match(line, pattern);
                if (!m.Success)
                {
                    continue;
                }

                string module = m.Groups["module"].Value;
                string method = m.Groups["method"].Value;
                string filename = m.Groups["filename"].Value;
                string lineNumber = m.Groups["line"].Value;
                if (st.Length > 0) st.AppendLine();
                // Arguments keep the order GetStackTrace uses ({0} file, {1} module, {2} method,
                // {3} line, {4} a fixed column string), so one rewritten template fits both
                // methods.
                st.AppendFormat(string.Format(format, filename, module, method, lineNumber, "col_dummy"));
            }

            return st.ToString();
        }

        private static string RewriteStackFormatString(string format)
        {
            format = RewriteString(format, "filename", 0);
            format = RewriteString(format, "module", 1);
            format = RewriteString(format, "method", 2);
            format = RewriteString(format, "line", 3);
            format = RewriteString(format, "col", 4);
            return format;
        }

        /// <summary>
        /// Same mapping for a log line layout: timestamp 0, category 1, message 2.
        /// </summary>
        private static string RewriteLogFormatString(string format)
        {
            format = RewriteString(format, "timestamp", 0);
            format = RewriteString(format, "category", 1);
            format = RewriteString(format, "message", 2);
            return format;
        }

        private static string RewriteDataItemFormatString(string format)
        {
            format = RewriteString(format, "name", 0);
            format = RewriteString(format, "value", 1);
            return format;
        }

        private static string RewriteString(string format, string name, int replacement)
        {
            return FormatRewriter.Replace(format, name, replacement.ToString());
        }

        #endregion Public Methods

        /// <summary>
        /// Replaces one named placeholder with an index. The pattern needs "{" right before the
        /// name and a "}" later, optionally with ":" or "," straight after the name. Its greedy
        /// parts span the whole line, so each call replaces one occurrence, the last "{name" in the
        /// line. For example, "{filename,23} ({line,4},{col,3})" with line becomes "{filename,23}
        /// ({3,4},{col,3})".
        /// </summary>
        private class FormatRewriter
        {
            /// <summary>
            /// Set by Replace and read by Replacer, because a MatchEvaluator receives only the
            /// match; Replace assigns them before calling Regex.Replace.
            /// </summary>
            private static string _find;
            private static string _replace;

            public static string Replace(string input, string find, string replacement)
            {
                string pattern = @"(?<pre>.*{)(?<find>name)(?<post>[:,]{0,1}.*}.*)".Replace("name", find);
                _find = find;
                _replace = replacement;

                string retStr = input;

                Regex re = new Regex(pattern);
                Match m = re.Match(input);

                if (m.Success)
                {
                    retStr = System.Text.RegularExpressions.Regex.Replace(input, pattern, new MatchEvaluator(Replacer));
                }

                return retStr;
            }

            private static string Replacer(Match match)
            {
                // The find group always equals _find, so the inner Regex.Replace yields the index;
                // pre and post keep the braces and any alignment or format part, such as ",23}".
                return match.Groups["pre"].Value
                    + System.Text.RegularExpressions.Regex.Replace(_find, match.Groups["find"].Value, _replace)
                    + match.Groups["post"].Value;
            }
        }

        /// <summary>
        /// Exports the grid target's contents to its Filename and hands a MailItem with that file
        /// attached to SendAsync; when nothing could be attached, the method returns without
        /// building a message.
        /// </summary>
        public static void EmailLogFile()
        {
            MailItem message = new MailItem();
            bool haslog = false;
            string filename = "";

            try
            {
                // A missing grid target makes dgvt null; the exception that follows is caught and
                // logged, and the method then returns.
                DataGridViewTarget dgvt = (DataGridViewTarget)NLog.LogManager.Configuration.FindTargetByName(ObjectNames.DataGridViewLogTarget);
                filename = dgvt.Filename;

                // Deleting first means the Exists check below sees only what Export has just
                // written, not an older file.
                if (File.Exists(filename)) File.Delete(filename);
                dgvt.Export(filename);

                if (File.Exists(filename))
                {
                    message.Attachments = new List<string>();
                    message.Attachments.Add(filename);
                    haslog = true;
                }
            }
            catch (Exception ex)
            {
                Log.ErrorException("The log could not be attached to the email.", ex);
            }

            if (!haslog) return;

            try
            {
                string messageText = "The log could not be attached to the email.";

                if (haslog)
                {
                    messageText = "The email is ready to be sent.";
                }

                messageText += string.Format("{0}{0}Please type any comments you may have below.{0}{0}", Environment.NewLine);

                message.To = "techservices@support.example";
                message.Body = messageText;
                message.Subject = ELLARIO.Utility.ApplicationUtility.ApplicationInfo.ProductName + " log file";

                // Any exception while building or sending is logged and also reported to the user
                // in a message box.
                message.SendAsync();
            }
            catch (Exception ex)
            {
                Log.ErrorException("The email could not be created.", ex);
                MessageBox.Show("The email could not be created.");
            }
        }
    }
}
