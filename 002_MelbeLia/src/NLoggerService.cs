/*
 * Sets up NLog for the application in code and adds outputs to it on request: a grid window, a
 * rich text box, a network viewer and a tab-delimited file. Initialize installs an empty
 * configuration and sets the level; each Add method then registers a target and a catch-all rule
 * on the configuration returned by GetConfig, and the parameterless overloads call
 * ReconfigExistingLoggers so existing loggers use the new rule. The static level is shared by the
 * LogLevel setter, NLogLevel and Initialize. Helpers build aligned name and value text blocks for
 * application and environment details and log them at Info level.
 */
using System;
using System.Linq;
using System.Text;

using System.IO;

using System.Windows.Forms;
using System.Security.Permissions;
using NLog;
using NLog.Config;
using NLog.Targets;
using NLog.Layouts;
using NLog.Filters;
using NLog.Conditions;
using NLog.Targets.Wrappers;

namespace MelbeLia
{
    public class NLoggerService
    {
        /// <summary>
        /// Debug is the starting level held in _debugLevel until the LogLevel property is assigned.
        /// </summary>
        private const LogLevel DEFAULT_DEBUG_LEVEL = LogLevel.Debug;
        /// <summary>
        /// The single stored level that NLogLevel converts and the LogLevel setter replaces.
        /// </summary>
        private static LogLevel _debugLevel = DEFAULT_DEBUG_LEVEL;

        /// <summary>
        /// Filled by Initialize; the Logger property does not read this field and asks LogManager
        /// by name instead.
        /// </summary>
        static NLog.Logger _logger;
        /// <summary>
        /// Setting this sets the global threshold and rewrites the levels of every rule present
        /// now: levels at or above the value are enabled and lower ones disabled. Rules added later
        /// keep the levels they were created with.
        /// </summary>
        static public LogLevel LogLevel
        {
            get { return _debugLevel; }
            set
            {
                _debugLevel = value;
                LogManager.GlobalThreshold = NLogLevel;

                // LogManager.Configuration must already be set here, which Initialize ensures
                // before it assigns the property.
                foreach (LoggingRule rule in LogManager.Configuration.LoggingRules)
                {
                    // Steps through each level from Trace to Fatal by converting to int and adding
                    // one, and maps each ordinal to NLog's level of the same ordinal. For example,
                    // with value Info, Trace and Debug are disabled and Info through Fatal are
                    // enabled, provided the two level sets are numbered alike.
                    for (LogLevel i = LogLevel.Trace; i <= LogLevel.Fatal; i = (LogLevel)Convert.ToInt32(i) + 1)
                    {
                         if (i >= value)
                            rule.EnableLoggingForLevel(NLog.LogLevel.FromOrdinal(Convert.ToInt32(i)));
                            else
                            rule.DisableLoggingForLevel(NLog.LogLevel.FromOrdinal(Convert.ToInt32(i)));
                     }
                }
                // Loggers already handed out only see the changed rule levels after this call.
                LogManager.ReconfigExistingLoggers();
            }
        }

        static public NLog.LogLevel NLogLevel
        {
            // The stored level's integer value is used directly as an NLog ordinal, so this
            // depends on both level sets sharing the same numbering.
            get { return NLog.LogLevel.FromOrdinal((int)_debugLevel); }
        }
        static public NLog.Logger Logger
        {
            // Each read goes through GetLogger with the fixed name, so every caller gets the
            // logger that LogManager keeps for "ApplicationLog".
            get { return GetLogger("ApplicationLog"); }
        }

        /// <summary>
        /// The configuration assigned here is replaced at once, because Initialize creates and
        /// assigns its own.
        /// </summary>
        public NLoggerService()
        {
            LoggingConfiguration config = new LoggingConfiguration();
            LogManager.Configuration = config;

           
            Initialize(); 
            
        }

        /// <summary>
        /// Replaces the whole configuration with a new one that has no targets or rules, so any
        /// target added before is dropped. Targets have to be added through the Add methods after
        /// this.
        /// </summary>
        public static void Initialize()
        {
            LoggingConfiguration config = new LoggingConfiguration();

            // Makes the "user" item available to layouts through the mapped diagnostics context
            // for the whole process.
            MappedDiagnosticsContext.Set("user", "test");

            LogManager.Configuration = config;
            // This is read before LogLevel is reassigned below, so the threshold comes from the
            // level stored at this point; the LogLevel setter sets it again.
            LogManager.GlobalThreshold = NLogLevel;
            LogManager.ReconfigExistingLoggers();


            _logger = LogManager.GetLogger("ApplicationLog");

            // Runs the setter, which sets the global threshold to Debug; the new configuration has
            // no rules yet, so the rule loop does nothing on this call.
            LogLevel = LogLevel.Debug;

            LogManager.ReconfigExistingLoggers();
        }

        public static NLog.Logger GetLogger(string name)
        {
            return NLog.LogManager.GetLogger(name);
        }

        public static NLog.Logger GetApplicationLogger()
        {
            return NLog.LogManager.GetLogger("ApplicationLog");
        }

      
        /// <summary>
        /// Initializes on first use, when no configuration exists, so the Add methods always get a
        /// non-null configuration to extend.
        /// </summary>
        static LoggingConfiguration GetConfig()
        {
            if (LogManager.Configuration == null)
            {
                Initialize();
            }
            return LogManager.Configuration;
        }

        #region "Data Grid View"
        public static void CreateDgvTarget()
        {
            Log.FindTargetByName<DataGridViewTarget>("DataGridViewLogTarget");

        }
        /// <summary>
        /// Depends on AddDgvTarget having registered a target named "DataGridViewLogTarget"; its
        /// View is a form that is shown and brought to the front.
        /// </summary>
        public static void ShowDgvTarget()
        {
            DataGridViewTarget target = Log.FindTargetByName<DataGridViewTarget>("DataGridViewLogTarget");
            target.View.Show();
            target.View.BringToFront();

        }

        public static void CloseDgvTarget()
        {

            // Looks up the same name as ShowDgvTarget, so AddDgvTarget has to run first.
            DataGridViewTarget target = Log.FindTargetByName<DataGridViewTarget>("DataGridViewLogTarget");
            target.View.Close();


        }
        public static void AddDgvTarget()
        {
            try
            {
                // The split group is local and not added to the configuration; it only collects
                // the new target, and the rule added inside sends events to the target directly.
                SplitGroupTarget multitarget = new SplitGroupTarget();

                AddDgvTarget(GetConfig(), multitarget);

                LogManager.ReconfigExistingLoggers();
            }
            catch (Exception ex)
            {
                // A failure while adding the grid target is logged instead of thrown, so startup
                // continues without the grid.
                Log.ErrorException("The grid logger could not be started.", ex);
            }
        }
        public static void AddDgvTarget(LoggingConfiguration config, SplitGroupTarget multitarget)
        {
        
            try
            {
                DataGridViewTarget target = new DataGridViewTarget();
                // Registered under the name that ShowDgvTarget and CloseDgvTarget look up.
                config.AddTarget("DataGridViewLogTarget", target);
                 
                multitarget.Targets.Add(target);

                target.FormName = "NLog";
                target.ControlName = "rtbLogger";

                string exp = "${longdate}|${callsite}\\${message}\\${exception:format=message,type,stacktrace}";
                // Only this second layout is used. The replacements below turn each backslash into
                // a line break and each pipe into a tab, so "${longdate}|${callsite}\${message}"
                // prints the date, a tab and the call site, then the message on the next line.
                exp = "${longdate}|${callsite}\\${message}${newline}${event-context:item=stack}${event-context:item=exception-stack}";
                exp = exp.Replace("\\", Environment.NewLine).Replace("|", "\t");

                target.Layout = exp;
                target.UseDefaultRowColoringRules = true;

                // The "*" pattern with minimum Trace sends events from every logger at every
                // level, still bounded by the global threshold.
                config.LoggingRules.Add(new LoggingRule("*", NLog.LogLevel.Trace, target));
                LogManager.ReconfigExistingLoggers();
            }
            catch (Exception ex)
            {
                Log.ErrorException("The grid logger could not be started.", ex);
            }

        }

        #endregion

        #region "Rich Text Box"
        /// <summary>
        /// An instance method, unlike the other Add methods, so it needs an NLoggerService object;
        /// it uses GetConfig and then reconfigures existing loggers.
        /// </summary>
        public void AddRichTextBoxTarget()
        {

            SplitGroupTarget multiTarget = new SplitGroupTarget();
            AddRichTextBoxTarget(GetConfig(), multiTarget);
            LogManager.ReconfigExistingLoggers();

        }
        /// <summary>
        /// Adds two targets that write to the same form and control; their filters split the events
        /// so that each event is written by exactly one of them.
        /// </summary>
        public static void AddRichTextBoxTarget(LoggingConfiguration config, SplitGroupTarget multiTarget)
        {

            RichTextBoxTarget target = new RichTextBoxTarget();
            config.AddTarget("rtb", target);

            multiTarget.Targets.Add(target);
            string baseLayout = "${longdate}|${logger}|${level}|${callsite}|${message}|";
            string linesLayout = baseLayout;
            // The base layout has no backslash, so only the pipes change here and each line ends
            // with a trailing tab.
            linesLayout = linesLayout.Replace('|', '\t').Replace("\\", System.Environment.NewLine);
            target.Layout = linesLayout;
            target.FormName = "NLog";
            target.ControlName = "rtbLogger";
            target.UseDefaultRowColoringRules = true;
            LoggingRule rule = new LoggingRule("*", NLog.LogLevel.Trace, target);
            ConditionBasedFilter filter = new ConditionBasedFilter();
            // Events that carry an exception are ignored by this rule and left to the
            // "rtbException" target.
            filter.Condition = "exception != null";
            filter.Action = FilterResult.Ignore;
            rule.Filters.Add(filter);
            config.LoggingRules.Add(rule);


            target = new RichTextBoxTarget();
            config.AddTarget("rtbException", target);

            multiTarget.Targets.Add(target);
            // The C# string holds a single backslash, which the replacement below turns into a
            // line break, so the exception starts on its own line; its parts are separated by
            // newline characters.
            linesLayout = baseLayout + "\\${exception:format=message,type,stacktrace:separator=\n}";
            linesLayout = linesLayout.Replace('|', '\t').Replace("\\", System.Environment.NewLine);
            target.Layout = linesLayout;
            target.FormName = "NLog";
            target.ControlName = "rtbLogger";
            target.UseDefaultRowColoringRules = true;
            rule = new LoggingRule("*", NLog.LogLevel.Trace, target);
            filter = new ConditionBasedFilter();
            // This rule drops events without an exception, the reverse of the first filter.
            filter.Condition = "exception == null";
            filter.Action = FilterResult.Ignore;
            rule.Filters.Add(filter);
            config.LoggingRules.Add(rule);



        }
        #endregion

        #region "Chainsaw"
        public static void AddChainsawTarget(string address)
        {
            SplitGroupTarget multitarget = new SplitGroupTarget();
            AddChainsawTarget(GetConfig(), multitarget, address);
            LogManager.ReconfigExistingLoggers();
        }
        /// <summary>
        /// Sends every event from Trace up to an NLog viewer listening at the given address, with
        /// NLog's own data and two extra parameters.
        /// </summary>
        public static void AddChainsawTarget(LoggingConfiguration config, SplitGroupTarget multitarget, string address)
        {
            var target = new NLogViewerTarget();
            config.AddTarget("chainsaw", target);

            multitarget.Targets.Add(target);

 
            target.Address = address;
            
            target.IncludeNLogData = true;
            // The stack and exception-stack parameters carry event properties that callers set on
            // the event; when they are absent the parameters are empty.
            target.Parameters.Add(GetStackParameter());
            target.Parameters.Add(GetExceptionParameter());

            LoggingRule chainsawDetailedRule = new LoggingRule("*", NLog.LogLevel.Trace, target);
            config.LoggingRules.Add(chainsawDetailedRule);
        }

        #endregion
          #region "CsvFile"
        public static void AddCsvTarget(  )
        {
            SplitGroupTarget multitarget = new SplitGroupTarget();
            AddCsvFileTarget(GetConfig(), multitarget);
            LogManager.ReconfigExistingLoggers();
        }
        /// <summary>
        /// Writes one tab-delimited row per event, with no header, to the file named by
        /// Log.FileName.
        /// </summary>
        public static void AddCsvFileTarget(LoggingConfiguration config, SplitGroupTarget multitarget)
        {
            FileTarget target = new FileTarget();
            config.AddTarget("cfile", target);

            multitarget.Targets.Add(target);

            target.FileName = Log.FileName;
            // The file found at startup is deleted, so each run begins with an empty log.
            target.DeleteOldFileOnStartup = true;
            CsvLayout csvLayout = new CsvLayout();
            //Data Delimiter
            csvLayout.Delimiter = CsvColumnDelimiterMode.Tab;
            //Column headings and values
            //Format Date with Sortable DateTimePattern
            csvLayout.Columns.Add(new CsvColumn("Timestamp", "${date:format=s}"));
            // Three callsite columns each switch on one part only, file name, class or method, and
            // leave the source path out.
            csvLayout.Columns.Add(new CsvColumn("Level", "${level}"));

            //callsite
            csvLayout.Columns.Add(
                new CsvColumn("Module",
                              "${callsite:filename=True:classname=False:methodname=False:includesourcepath=False}")
                );
            csvLayout.Columns.Add(
                new CsvColumn("Class",
                              "${callsite:filename=False:classname=True:methodname=False:includesourcepath=False}"));
            csvLayout.Columns.Add(
                new CsvColumn("Method",
                              "${callsite:filename=False:classname=False:methodname=True:includesourcepath=False}"));

            csvLayout.Columns.Add(new CsvColumn("Message", "${message}"));
            // The exception columns are empty for events that have no exception.
            csvLayout.Columns.Add(new CsvColumn("ExceptionMessage", "${exception:format=message}"));
            csvLayout.Columns.Add(new CsvColumn("ExceptionType", "${exception:type}"));

            //Log Stacktrace on its own line, can get long!

            csvLayout.Columns.Add(new CsvColumn("StackTrace", "${newline}${event-context:item=stack}"));
            // Both stack columns begin with a newline, so each stack appears below its row and a
            // single record spans several lines.
            csvLayout.Columns.Add(new CsvColumn("ExceptionStackTrace", "${newline}${event-context:item=exception-stack}"));
            // Without a header the file holds only data rows, and the columns are identified by
            // their order.
            csvLayout.WithHeader = false;

            target.Layout = csvLayout;

            LoggingRule csvRule = new LoggingRule("*", NLog.LogLevel.Trace, target);
            config.LoggingRules.Add(csvRule);
        }
        #endregion
        #region "Utils"
        public static void AppendSeparatorLine(StringBuilder sb)
        {
            // Passing an empty caption selects the plain line of asterisks.
            AppendSeparatorLine(sb, "");
        }
        public static void AppendSeparatorLine(StringBuilder sb, string caption)
        {
            if (string.IsNullOrEmpty(caption))
            {
                sb.AppendLine("************************************************");
            }
            else
            {
                sb.AppendLine("******************* : " + caption);
            }
        }
        public static void AppendItem(StringBuilder sb, string name)
        {
            AppendItem(sb, name, "");
        }
        public static void AppendItem(StringBuilder sb, string name, string value)
        {
            // The name is left-aligned in a 19-character field, so values line up: "CommandLine"
            // (11 characters) gets 8 spaces of padding before " : ".
            sb.AppendFormat("{0,-19} : {1}", name, value);
            sb.AppendLine();
        }
        public static void AppendItems(StringBuilder sb, string name, string[] values)
        {
            // A null or empty array still writes one line with the name and an empty value.
            if (values == null || values.Length == 0)
            {
                AppendItem(sb, name, "");
            }
            else
            {
                // The first value goes on the line with the name; each following value gets its
                // own line with a blank name, so it lines up under the first.
                AppendItem(sb, name, values[0]);
                for (int i = 1; i <= values.Length - 1; i++)
                {
                    AppendItem(sb, "", values[i]);
                }
            }
        }
        public static void AppendRegistryValue(StringBuilder sb, Microsoft.Win32.RegistryKey key, string valueName)
        {
            try
            {
                var value = key.GetValue(valueName);
                // Only string and string-array values are written; values of other types, or a
                // missing value, add no line.
                if (value is string)
                {
                    AppendItem(sb, valueName, key.GetValue(valueName).ToString());
                }
                else if (value is string[])
                {
                    // Multi-string values are joined with commas onto one line.
                    AppendItem(sb, valueName, string.Join(",", value as string[]));
                }
            }
            catch (Exception ex)
            {
                // A read failure is written into the text as the value, so the rest of the block
                // is still built.
                AppendItem(sb, valueName, string.Format("(could not read the value: {0})", ex.Message));
            }
        }

        /// <summary>
        /// Builds one block of aligned lines and logs it as a single Info message; any failure is
        /// logged as a warning and not thrown.
        /// </summary>
        public static void LogApplicationInfo()
        {
            try
            {
                StringBuilder sbInfo = new StringBuilder();

                // ClickOnce deployment is not to be had, so the product version is used.
                string applicationVersion = ELLARIO.Utility.ApplicationUtility.ApplicationInfo.ProductVersion.ToString();

                AppendSeparatorLine(sbInfo, "Application Info");
                AppendItem(sbInfo, "Executable Path", ELLARIO.Utility.ApplicationUtility.ApplicationInfo.ExecutablePath);
                AppendItem(sbInfo, "CommandLine", Environment.CommandLine);
                // The arguments array starts with the program path, so it shows as the first
                // entry.
                AppendItems(sbInfo, "CommandLine Args", Environment.GetCommandLineArgs());
                AppendItem(sbInfo, "Application Version", applicationVersion);

                Logger.Info(sbInfo.ToString());
            }
            catch (Exception ex)
            {
                Logger.WarnException("Couldn't log application data", ex);
            }
        }
        private static string GetMemoryString(ulong size)
        {
            // The "#,###" pattern inserts group separators, so 1234567 shows as "1,234,567" under
            // a culture that uses commas, and 0 formats as an empty string; the FileSize text
            // follows in parentheses.
            StringBuilder sb = new StringBuilder(string.Format("{0:#,###}", size));
            sb.Append(" (");
            sb.Append(FileSize.FormatBytes(size));
            sb.Append(")");

            return sb.ToString();
        }
        /// <summary>
        /// Builds and logs the runtime, architecture, Windows version, memory and directory details
        /// the same way as LogApplicationInfo, warning on failure.
        /// </summary>
        public static void LogEnvironmentInfo()
        {
            try
            {
                StringBuilder sbInfo = new StringBuilder();
                AppendSeparatorLine(sbInfo, "Environment Info");
                AppendItem(sbInfo, ".NetVersion", Environment.Version.ToString());
                AppendItem(sbInfo, "AppArchitecture",
                           ELLARIO.Utility.WindowsUtility.WindowsVersion.GetApplicationArchitecture() + "-bit");
                AppendItem(sbInfo, "Windows (Base)", ELLARIO.Utility.WindowsUtility.WindowsVersion.Base.ToString());
                AppendItem(sbInfo, "Windows (Full)", ELLARIO.Utility.WindowsUtility.WindowsVersion.FullString);
                AppendItem(sbInfo, "OSVersion", Environment.OSVersion.VersionString);
                // The working set is reported in bytes and converted to an unsigned value for
                // GetMemoryString.
                AppendItem(sbInfo, "WorkingSet", GetMemoryString(Convert.ToUInt64(Environment.WorkingSet)));
                AppendItem(sbInfo, "CurrentDirectory", Environment.CurrentDirectory);


                Logger.Info(sbInfo.ToString());
            }
            catch (Exception ex)
            {
                Logger.WarnException("Couldn't log startup data", ex);
            }
        }
 

        /// <summary>
        /// Sends the "exception-stack" event property to the viewer, the same item the grid and CSV
        /// layouts print.
        /// </summary>
        public static NLogViewerParameterInfo GetExceptionParameter()
        {
            return new NLogViewerParameterInfo
            {
                Name = "exception-stack",
                Layout = "${event-context:item=exception-stack}"
            };
        }
        /// <summary>
        /// The newline is written only when the message is not empty, so the stack starts below a
        /// message but has no blank line before it when the message is empty.
        /// </summary>
        public static NLogViewerParameterInfo GetStackParameter()
        {
            return new NLogViewerParameterInfo
            {
                Name = "stack-param",
                Layout = @"${newline:when=not equals('',message )}${event-context:item=stack}"
            };
        }

        #endregion
    }
}
