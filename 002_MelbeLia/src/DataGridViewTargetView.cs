using System;
using System.Data;
using System.Text;
using System.Windows.Forms;
using ELLARIO.Utility.WinForms.Settings;
using NLog;
using NLog.Targets;

namespace MelbeLia
{
    public partial class DataGridViewTargetView : StandardForm
    {
    #region "Private and Internal Variables"

        private const string TAB_TITLE = "Application Log";
        private DataGridViewTarget _target;
        private string _renderedText;
        private int _selectedIndex = 0;
        private bool _ensureScrollbars;
        private string _folder;
    #endregion

    #region "Constructor"

        /// <summary>
        /// Initializes a new instance of the <see cref="DataGridViewTargetView"/> class.
        /// </summary>
        public DataGridViewTargetView()
            : base()
        {
            FormClosing += DataGridViewTargetView_FormClosing;
            Shown += dgv_Show;
            Load += DataGridViewTargetView_Load;
            InitializeComponent();
            Icon = Company.Icon;
            Text = TAB_TITLE;

            _target = Log.FindTargetByName<DataGridViewTarget>("DataGridViewLogTarget");
            // This throws if no NLog target named "DataGridViewLogTarget" exists, since
            // FindTargetByName then returns null. The grid must bind after bnd has its source, so
            // its columns exist before SetUpGridColumns looks them up by name.
            bnd.DataSource = _target.BindingSource;
            dgv.DataSource = bnd;
            SetUpGridColumns();
            // This applies the designer defaults at once: Fatal, Error, Warn and Info are checked,
            // so Debug and Trace rows start hidden.
            UpdateLevelFilter();
            // Hide is better then disposing the form, as our target holds a reference
            // to the control.
            Visible = false;
        }

        /// <summary>
        /// Handles the Load event of the DataGridViewTargetView control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void DataGridViewTargetView_Load(object sender, EventArgs e)
        {
            var form = (Form)this;
            // ApplySettings takes the form by ref, so a Form-typed local is needed.
            FormSettingsManager.ApplySettings(ref form);
        }

    #endregion

    #region "Property Definitions"

        /// <summary>
        /// Gets or sets the rendered text.
        /// </summary>
        /// <value>The rendered text.</value>
        public string RenderedText
        {
            get
            {
                return _renderedText;
            }
            set
            {
                _renderedText = value;
                // Setting the property also replaces the text shown under the grid.
                txt.Text = value;
            }
        }

#endregion

    #region "Methods"

        /// <summary>
        /// Ensures that both scroll bars appear when the datagridview has a large number of items.
        /// </summary>
        public void EnsureScrollbars()
        {
            if (!_ensureScrollbars)
            {
                // This estimate assumes every row is as tall as the first. For example, 50 rows of
                // 20 px plus a 23 px header gives 1023 px, compared with the grid's height.
                int dgvHeight = dgv.Rows[0].Height * dgv.Rows.Count + dgv.ColumnHeadersHeight;
                if (dgvHeight > dgv.Height)
                {
                    // Switching Dock to None and back to Fill forces a fresh layout. The flag
                    // makes this happen at most once per form.
                    dgv.Dock = DockStyle.None;
                    dgv.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
                    dgv.Dock = DockStyle.Fill;
                    _ensureScrollbars = true;
                }
            }
            try
            {
                dgv.PerformLayout();
                // This scrolls so the last row is at the top. Any failure is logged rather than
                // thrown.
                dgv.FirstDisplayedScrollingRowIndex = dgv.Rows[dgv.Rows.Count - 1].Index;
            }
            catch (Exception e)
            {
                Log.ErrorException("", e);
            }
        }

        /// <summary>
        /// Handles the show event of the grid view.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void dgv_Show(object sender, EventArgs e)
        {
            // Shown is raised only the first time the form is shown, so this jump to the newest
            // row does not repeat after Hide and Show.
            DeselectAllRows();
            if (dgv.Rows.Count > 0)
            {
                dgv.FirstDisplayedScrollingRowIndex = dgv.Rows.Count - 1;
                dgv.Rows[dgv.Rows.Count - 1].Selected = true;
            }
            _target.AdjustColumns();
        }

        /// <summary>
        /// Handles the FormClosing event of the Form1 control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.Forms.FormClosingEventArgs"/> instance containing the event data.</param>
        private void DataGridViewTargetView_FormClosing(object sender, FormClosingEventArgs e)
        {
            // A user close only hides the form, so the grid stays bound to the target. Other close
            // reasons let the form close.
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                Hide();
            }
        }

        /// <summary>
        /// Closes this dialog window.
        /// </summary>
        public new void Close()
        {
            // Because this method hides Form.Close with new, it runs only when called through a
            // DataGridViewTargetView reference. Window settings are saved after the close.
            base.Close();
            ELLARIO.Utility.WinForms.Settings.FormSettingsManager.SaveSettings(this);
        }

        /// <summary>
        /// Clears the selection of all selected rows.
        /// </summary>
        private void DeselectAllRows()
        {
            foreach (DataGridViewRow row in dgv.SelectedRows)
            {
                row.Selected = false;
            }
        }


        /// <summary>
        /// Renders the selected DataGridView row as text.
        /// </summary>
        public string RenderSelectedItem()
        {
            // _selectedIndex is a grid row index, so it counts only rows that pass the level
            // filter.
            var o = dgv.Rows[_selectedIndex].DataBoundItem;
            var row = o as LogEventDataRow;
            // The bound item is either the LogEventDataRow itself or a DataRowView that wraps one.
            if (row == null)
            {
                var dataRowView = o as DataRowView;
                row = (LogEventDataRow)dataRowView.Row;
            }
            var logEvent = row.LogEventInfo;
            if (logEvent == null)
                return "";
            return _target.Layout.Render(logEvent);
        }

        /// <summary>
        /// Gets the data grid view.
        /// </summary>
        public DataGridView GetDataGrid()
        {
            return dgv;
        }


        /// <summary>
        /// Sets up the grid columns.
        /// </summary>
        private void SetUpGridColumns()
        {
            foreach (DataGridViewColumn col in dgv.Columns)
            {
                col.Visible = false;
            }
            dgv.Columns["TimeStamp"].Visible = true;
            dgv.Columns["Level"].Visible = true;
            dgv.Columns["FormattedMessage"].Visible = true;
        }

        /// <summary>
        /// Handles the OnClick event of the Level filter menu items.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void LevelFilter_OnClick(object sender, EventArgs e)
        {
            UpdateLevelFilter();
        }

        /// <summary>
        /// Updates the level filter.
        /// </summary>
        private void UpdateLevelFilter()
        {
            // Each checked item adds one clause, and clauses are joined with OR. With the defaults
            // this gives four clauses, Fatal through Info. Level is converted to text so it can
            // match the menu item's Text, which must spell the level exactly.
            const string filter = "Convert(Level, 'System.String') = '{0}'";
            var sb = new StringBuilder();
            foreach (var _item in mnuLevelFilters.DropDownItems)
            {
                var item = _item as ToolStripMenuItem;
                if (item == null)
                    continue;
                if (item.Checked)
                {
                    if (sb.Length > 0)
                    {
                        sb.Append(" OR ");
                    }
                    sb.Append(string.Format(filter, item.Text));
                }
            }
            bnd.Filter = sb.ToString();
        }

        /// <summary>
        /// Handles the event of formatting the columns.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.Forms.DataGridViewCellFormattingEventArgs"/> instance containing the event data.</param>
        private void dgv_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            DataRowView rowView = null;
            // This cast requires the binding source's data source to be a LogEventDataTable. The
            // row index is checked against that table before DefaultView is read.
            var rows = (LogEventDataTable)bnd.DataSource;
            if (e.RowIndex >= 0 && e.RowIndex <= rows.Rows.Count - 1)
            {
                rowView = rows.DefaultView[e.RowIndex];
                System.Drawing.Color color = default(System.Drawing.Color);
                // The colour comes from the level's text, and any level not listed is drawn black.
                switch (rowView["Level"].ToString())
                {
                    case "Fatal":
                        color = System.Drawing.Color.Red;
                        break;
                    case "Error":
                        color = System.Drawing.Color.Purple;
                        break;
                    case "Warn":
                        color = System.Drawing.Color.Orange;
                        break;
                    case "Info":
                        color = System.Drawing.Color.Green;
                        break;
                    case "Debug":
                        color = System.Drawing.Color.Black;
                        break;
                    case "Trace":
                        color = System.Drawing.Color.Gray;
                        break;
                    default:
                        color = System.Drawing.Color.Black;
                        break;
                }
                e.CellStyle.ForeColor = color;
            }
        }

        /// <summary>
        /// Handles the SelectionChanged event of the dgv control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void dgv_SelectionChanged(object sender, EventArgs e)
        {
            // Only display the item when the selected cells all belong to one row
            int lastSelected = -1;
            bool singleRowSelected = true;
            foreach (DataGridViewCell cell in dgv.SelectedCells)
            {
                if (lastSelected == -1)
                    lastSelected = cell.RowIndex;
                if (!(cell.RowIndex == lastSelected))
                {
                    singleRowSelected = false;
                    break; 
                }
            }
            // When the selection spans several rows, the text box keeps its last content.
            if (singleRowSelected & lastSelected > -1)
            {
                _selectedIndex = lastSelected;
                txt.Text = RenderSelectedItem();
            }
        }

        /// <summary>
        /// Handles the event of any rows being added to the grid.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.Forms.DataGridViewRowsAddedEventArgs"/> instance containing the event data.</param>
        private void dgv_RowsAdded(object sender, DataGridViewRowsAddedEventArgs e)
        {
            // Select and display the new row
            if (dgv.InvokeRequired)
            {
                // InvokeRequired shows this event can arrive off the UI thread, so the handler
                // re-runs itself on the grid's thread.
                dgv.Invoke((MethodInvoker)delegate { dgv_RowsAdded(sender, e); });
            }
            else
            {
                // Each added row takes the selection and scrolls into view, replacing whatever the
                // user had selected.
                DeselectAllRows();
                dgv.Rows[e.RowIndex].Selected = true;
                // Layout is brought up to date before scrolling to the new row.
                dgv.PerformLayout();
                dgv.FirstDisplayedScrollingRowIndex = e.RowIndex;
                _selectedIndex = e.RowIndex;
                txt.Text = RenderSelectedItem();
            }
        }
        #endregion

        #region "Toolstrip event handlers"
        private void mnuSave_Click(object sender, System.EventArgs e)
        {
            using (var fileDlg = new SaveFileDialog())
            {
                fileDlg.Filter = "XML file (*.xml)|*.xml";
                fileDlg.FileName = System.IO.Path.Combine("", string.Format("FACP Log {0}.xml", DateTime.Now.ToString("yyyy-MM-dd")));
                fileDlg.DefaultExt = "xml";
                fileDlg.OverwritePrompt = true;
                DialogResult res = fileDlg.ShowDialog();
                if (res == System.Windows.Forms.DialogResult.OK)
                {
                    _folder = System.IO.Path.GetDirectoryName(fileDlg.FileName);
                    _target.Export(fileDlg.FileName);
                }
            }
        }

        private void mnuEmail_Click(object sender, System.EventArgs e)
        {
            Log.EmailLogFile();
        }
        #endregion
    }
}
