using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Forms;
using System.IO;
using System.Data;
using System.Data.Common;
using NLog;
using NLog.Layouts;
using NLog.Config;
using NLog.Targets;
using System.Drawing;

namespace MelbeLia
{
    /// <summary>
    /// Sends log message to a DataGridView
    /// </summary>
    /// <remarks>
    /// <para>
    /// To set up the target in the <a href="config.html">configuration file</a>, 
    /// use the following syntax for adding this target's assembly:
    /// <code lang="XML" src="examples/targets/Configuration File/DataGridViewTarget/NLog.config" />
    /// Then use the following syntax to configure the target:
    /// <code lang="XML">
    /// &lt;targets&gt;
    /// &lt;target name="DataGridView" </para>
    /// <para>type="DataGridView"&gt;
    /// &lt;formName v="LogForm"/&gt;
    /// &lt;controlName v="dgvLog"/&gt;
    /// &lt;/target&gt;
    /// &lt;/targets&gt;
    /// </code>
    /// </para>
    /// <para>
    /// This target automatically creates all the columns of specified target grid control.
    /// </para>
    /// <para>
    /// This target supports all common NLog parameters (like <b>layout</b>) 
    /// and following specific parameters:
    /// <ul>
    /// <li>formName : name of form that contains target control</li>
    /// <li>controlName : name of target control or grid control to display log message</li>
    /// </ul>
    /// </para>
    /// </remarks>
    /// <example>
    /// <para>
    /// This configuration expects a WinForm named 'LogForm' with a DataGridView control named 'dgvLog'.
    /// </para>
    /// </example>
    [Target("DataGridView")]
    public sealed partial class DataGridViewTarget : TargetWithLayout
    {
        private string _controlName;
        private string _formName;
        private static DataGridViewTargetView _view;
        private Queue<LogMessage> _q;

        private static LogEventDataTable _logEvents;

        /// <summary>
        /// Initializes a new instance of the <see cref="DataGridViewTarget"/> class.
        /// </summary>
        public DataGridViewTarget()
        {
            // The default rules live in a static collection shared by every target and are added
            // once. Rules are checked in order and the first match wins, so this order sets
            // precedence. Conditions are parsed here, so a bad expression throws from the
            // constructor.
            if (_defaultDataGridViewRowColoringRules.Count == 0)
            {
            _defaultDataGridViewRowColoringRules.Add(new DataGridViewRowColoringRule("level == LogLevel.Fatal", "White", "Red", FontStyle.Bold));
            _defaultDataGridViewRowColoringRules.Add(new DataGridViewRowColoringRule("level == LogLevel.Error", "Red", "Empty", FontStyle.Bold));
            _defaultDataGridViewRowColoringRules.Add(new DataGridViewRowColoringRule("level == LogLevel.Warn", "Orange", "Empty", FontStyle.Underline));
            _defaultDataGridViewRowColoringRules.Add(new DataGridViewRowColoringRule("level == LogLevel.Info", "Green", "Empty"));
            _defaultDataGridViewRowColoringRules.Add(new DataGridViewRowColoringRule("level == LogLevel.Debug", "Black", "Empty"));
            _defaultDataGridViewRowColoringRules.Add(new DataGridViewRowColoringRule("level == LogLevel.Trace", "Gray", "Empty", FontStyle.Italic));
            }
            // The table is static and shared by every instance, so it is created once and keeps
            // the events already logged.
            if (_logEvents == null)
            {
                _logEvents = new LogEventDataTable();
                _logEvents.TableName = "LogEventDataTable";
            }
            
            // The colons in the date format are escaped because an unescaped colon separates
            // layout renderer options. A rendered line starts like "14:05:09".
            Layout = "${date:format=HH\\:mm\\:ss} ${callsite} ${message} ${exception:format=message,stacktrace}";
        }
        
        public DataGridViewTargetView View{
            get{
                // The view is created lazily on first access and is shared by all targets because
                // the field is static.
                if(_view == null) _view = new DataGridViewTargetView();
                return _view;
            }
            set{
                _view = value;
            }
        }

        /// <summary>
        /// Gets or sets the name of target control.
        /// </summary>
        /// <docgen category='Grid Options' order='10' />
        [RequiredParameter]
        public string ControlName{
            get { return _controlName; }
            set { _controlName = value; }
        }

        /// <summary>
        /// Gets or sets the name of form that contains the target control.
        /// </summary>
        /// <docgen category='Grid Options' order='10' />
        public string FormName{
            get { return _formName; }
            set { _formName = value; }
        }

        private string _filename = "";
        public string Filename{
            get { return GetFilename(); }
            set { _filename = value; }
        }

        private static DataGridViewRowColoringRuleCollection _defaultDataGridViewRowColoringRules = new DataGridViewRowColoringRuleCollection();
        private bool _useDefaultRowColoringRules = false;
        [DefaultValue(false)]
        public bool UseDefaultRowColoringRules{
            get { return _useDefaultRowColoringRules; }
            set { _useDefaultRowColoringRules = value; }
        }

        private DataGridViewRowColoringRuleCollection _DataGridViewRowColoringRules = new DataGridViewRowColoringRuleCollection();
        [ArrayParameter(typeof(DataGridViewRowColoringRule), "row-coloring")]
        public DataGridViewRowColoringRuleCollection RowColoringRules
        {
            get { return _DataGridViewRowColoringRules; }
        }

        private DataGridViewWordColoringRuleCollection _DataGridViewWordColoringRules = new DataGridViewWordColoringRuleCollection();
        [ArrayParameter(typeof(DataGridViewWordColoringRule), "word-coloring")]
        public DataGridViewWordColoringRuleCollection WordColoringRules
        {
            get { return _DataGridViewWordColoringRules; }
        }

        private DataGridViewColumnCollection _columns = null;

        /// <summary>
        /// Actual target implementation.
        /// </summary>
        /// <param name="logEvent">Log event.</param>
        protected override void Write(LogEventInfo logEvent){
            // determine which rule will be applied
            DataGridViewRowColoringRule matchingRule = null;
            // Configured rules are checked first and the first match is used. Defaults are
            // consulted only when enabled and nothing matched, and Default covers the rest, so
            // matchingRule is never null below.
            foreach(DataGridViewRowColoringRule m in RowColoringRules)
            {
                if (m.CheckCondition(logEvent))
                {
                    matchingRule = m;
                    break;
                }
            }
            if (UseDefaultRowColoringRules && matchingRule == null)
            {
                // try default coloring rules
                foreach (DataGridViewRowColoringRule m in _defaultDataGridViewRowColoringRules)
                {
                    if (m.CheckCondition(logEvent))
                    {
                        matchingRule = m;
                        break;
                    }
                }
            }
            if (matchingRule == null)
            {
                matchingRule = DataGridViewRowColoringRule.Default;
            }

            // The message is rendered on the logging thread before any marshalling to the UI
            // thread.
            string logMessage = Layout.Render(logEvent);
            // Any failure adding the row is swallowed so that logging continues and the grid
            // update below still runs. Without a view the row is added here.
            try{
                if (_view != null && _view.InvokeRequired){
                    // The table may be bound to the grid, so it is changed on the view's UI
                    // thread. Invoke blocks until the row is added.
                    _view.Invoke((Action)delegate{ 
                        _logEvents.Add(logEvent, matchingRule); 
                    });
                }else{
                    _logEvents.Add(logEvent, matchingRule);
                }
            }catch { }

            FindDataGridViewAndSendTheMessage(logMessage, matchingRule);
        }

        private void FindDataGridViewAndSendTheMessage(string logMessage, DataGridViewRowColoringRule rule){
            DataGridView dgv = (_view == null) ? null : _view.GetDataGrid();
            if (_view == null || dgv == null){
            }else{
                // create columns
                if (dgv.ColumnCount == 0){
                    // Columns are only built while the grid has none. With no column templates the
                    // message is dropped.
                    if (_columns == null) return;
                    dgv.Columns.AddRange(_columns.Cast<DataGridViewColumn>().ToArray());
                    foreach (DataGridViewColumn c in dgv.Columns)
                    {
                        c.MinimumWidth = 10;
                        c.Frozen = false;
                        c.AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader;
                    }
                    // The last column takes the remaining width. The others size to their headers.
                    dgv.Columns[dgv.Columns.Count - 1].AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                }

                // Each message is queued with its grid and rule, then SendMessagesToDataGridView
                // runs on the grid's own thread.
                if (_q == null) _q = new Queue<LogMessage>();
                _q.Enqueue(new LogMessage(dgv, logMessage, rule));

                if (dgv.InvokeRequired){
                    dgv.Invoke(new MethodInvoker(SendMessagesToDataGridView));
                }else{
                    SendMessagesToDataGridView();
                }
            }
        }

        /// <summary>
        /// Holds one pending grid update until the UI thread handles it.
        /// </summary>
        private class LogMessage{
            public DataGridView Grid;
            public string Message;
            public DataGridViewRowColoringRule Rule;

            public LogMessage(DataGridView grid, string message, DataGridViewRowColoringRule rule){
                Grid = grid; Message = message; Rule = rule;
            }
        }
        
        public LogEventDataTable BindingSource{
            get { return _logEvents; }
            set { _logEvents = value; }
        }
        
        private void CreateColumns(DataGridView dgv){
            dgv.DataSource = _logEvents;
            dgv.Columns.AddRange(_columns.Cast<DataGridViewColumn>().ToArray());
        }

        /// <summary>
        /// Sizes every column to its cells. Only the last visible column is set to fill, so a
        /// hidden column never takes the spare width.
        /// </summary>
        public void AdjustColumns(){
            DataGridView dgv = _view.GetDataGrid();
            DataGridViewColumn last = null;
            foreach(DataGridViewColumn c in dgv.Columns)
            {
                if (c.Visible) last = c;
                c.MinimumWidth = 10;
                c.Frozen = false;
                c.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells;
            }
            if (last != null)
                last.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
        }

        delegate void DelSendTheMessageToDataGridView(DataGridView dgv, string logMessage, DataGridViewRowColoringRule rule);

        /// <summary>
        /// Colours the grid row that shows the newest event with its rule, when that row is shown.
        /// </summary>
        private void SendTheMessageToDataGridView(DataGridView dgv, string logMessage, DataGridViewRowColoringRule rule)
        {
            // display
            int index = dgv.Rows.Count - 1;
            if (index < 0) return;
            DataGridViewRow row = dgv.Rows[index];
            DataRowView item = row.DataBoundItem as DataRowView;
            if (item == null || ((LogEventDataRow)item.Row).ColoringRule != rule) return;
            row.DefaultCellStyle.ForeColor = GetColorFromString(rule.FontColor, dgv.DefaultCellStyle.ForeColor);
            row.DefaultCellStyle.BackColor = GetColorFromString(rule.BackgroundColor, dgv.DefaultCellStyle.BackColor);
            row.DefaultCellStyle.Font = new Font(dgv.Font, rule.Style);
        }


        private Color GetColorFromString(string color, System.Drawing.Color defaultColor)
        {
            // The "Empty" sentinel returns the caller's default so the cell keeps its color.
            if (color == "Empty")
            {
                return defaultColor;
            }
            Color c = Color.FromName(color);
            if (c == Color.Empty)
            {
                return defaultColor;
            }
            return c;
        }

        private string GetFilename(){
            if (!string.IsNullOrEmpty(_filename))
                return _filename;
            // With no filename set, the export goes next to the log file. For example,
            // C:\Logs\app.log gives C:\Logs\Log.xml.
            return Path.Combine(Path.GetDirectoryName(Log.FileName), "Log.xml");
        }

        public void Export(){
            Export(Filename);
        }

        public static StringReader GetEmbeddedStringReader(string s){
            return new StringReader(s);
        }

        public void Export(string filename){
             DataSet dsLog = null;
             try{
                 // A DataTable can belong to only one DataSet and Tables.Add throws otherwise, so
                 // an existing owner is reused and a new "Log" set is built only when there is
                 // none.
                 dsLog = _logEvents.DataSet;
                 if (dsLog == null){
                     dsLog = new DataSet("Log");
                     dsLog.Tables.Add(_logEvents);
                 }

                 System.Reflection.Assembly assembly = System.Reflection.Assembly.LoadFrom(Application.ExecutablePath);
                 if (File.Exists(filename)) File.Delete(filename);
                 StringReader sr = GetEmbeddedStringReader(Properties.Resources.log_xml);

                 // The template is copied line by line. A line that holds a marker is replaced
                 // whole: the file name, field info, CSS, or the log rows as DataSet XML. Lines
                 // from one starting with <!-- through one ending with --> are dropped.
                 using (StreamWriter writer = new StreamWriter(filename)){
                     string s = "";
                     bool isComment = false;
                     while (sr.Peek() != -1){
                         s = sr.ReadLine();
                         if (isComment){
                             if (s.Trim().EndsWith("-->"))
                                 isComment = false;
                         }else if (s.ToLower().Contains("<filename>")){
                             writer.WriteLine(s.Replace("<filename>", Path.GetFileName(filename)));
                         }else if (s.ToLower().Contains("insert field info here")){
                             writer.WriteLine(Properties.Resources.log_field_info_xml);
                         }else if (s.ToLower().Contains("insert css here")){
                             writer.WriteLine(Properties.Resources.log_css);
                         }else if (s.ToLower().Contains("insert data here")){
                             dsLog.WriteXml(writer);
                         }else if (s.Trim().StartsWith("<!--")){
                             isComment = true;
                         }else{
                             writer.WriteLine(s);
                         }
                     }
                 }
             }catch(Exception e){
                 // Failures are logged, not thrown, so callers must check that the file exists to
                 // know the export worked.
                 Log.ErrorException("An error occurred while exporting the log.", e);
             }finally{
                 if(dsLog != null) dsLog.Dispose();
             }
        }
    }
}
