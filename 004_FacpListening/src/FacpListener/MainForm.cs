/*
 * Builds the listener window in code. A top bar holds the port choice, connect, options and log
 * buttons, and a tab for each of EventListsHandler's three lists shows its events in a read-only
 * grid. Connecting creates a SerialHandler and gives it to the events handler before opening it.
 * The form keeps the handler so that a second click, or closing the form, closes the port. Grid
 * rows get their text and colours in CellFormatting, and items added to the alarm and trouble
 * lists play the configured sounds.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO.Ports;
using System.Windows.Forms;
using FacpCommon;
using FacpListening;
using MelbeLia;

namespace FacpListener
{
    /// <summary>
    /// The main window: the panel's port, the main, alarm and trouble event lists, the options
    /// and the log window.
    /// </summary>
    public class MainForm : ShellForm
    {
        private readonly EventListsHandler _events;
        /// <summary>
        /// Null whenever no port is open; btnConnect_Click uses this to decide between connecting
        /// and disconnecting.
        /// </summary>
        private SerialHandler _serialHandler;

        private readonly ComboBox cboPort = new ComboBox();
        private readonly Button btnConnect = new Button();
        private readonly Button btnOptions = new Button();
        private readonly Button btnLog = new Button();
        private readonly Label lblStatus = new Label();
        private readonly TabControl tabLists = new TabControl();
        private readonly Options options = new Options();

        public MainForm()
        {
            Text = "FacpListener";
            Name = "MainForm";
            Size = new Size(900, 600);

            FlowLayoutPanel bar = new FlowLayoutPanel { Dock = DockStyle.Top, Height = 32 };
            cboPort.Name = "cboPort";
            // The DropDown style lets the user type a port name that GetPortNames did not report.
            cboPort.DropDownStyle = ComboBoxStyle.DropDown;
            cboPort.Width = 200;
            // Refreshes the list each time it opens, so ports plugged in after start-up appear.
            cboPort.DropDown += delegate { FillPorts(); };
            btnConnect.Name = "btnConnect";
            btnConnect.Text = "Connect";
            btnConnect.Click += btnConnect_Click;
            btnOptions.Name = "btnOptions";
            btnOptions.Text = "Options";
            // Options fills the same area as the tab control, and BringToFront puts it above the
            // tabs.
            btnOptions.Click += delegate { options.Visible = true; options.BringToFront(); options.Focus(); };
            btnLog.Name = "btnLog";
            btnLog.Text = "Log";
            btnLog.Click += delegate { Log.ShowDataGridView(); };
            lblStatus.Name = "lblStatus";
            lblStatus.AutoSize = true;
            lblStatus.Padding = new Padding(0, 6, 0, 0);
            lblStatus.Text = "Not connected";
            bar.Controls.AddRange(new Control[] { new Label { Text = "Port:", AutoSize = true, Padding = new Padding(0, 6, 0, 0) }, cboPort, btnConnect, btnOptions, btnLog, lblStatus });

            // Created here, on the UI thread, so the lists raise their changes on this thread.
            _events = new EventListsHandler();
            AddList("Events", _events.mainEventList);
            AddList("Alarms", _events.alarmEventList);
            AddList("Troubles", _events.troubleEventList);
            // ListChanged also fires for changes and resets, and PlayOnAdd ignores those, so a
            // sound plays only for added items.
            _events.alarmEventList.ListChanged += delegate(object s, ListChangedEventArgs e) { PlayOnAdd(e, FacpListening.Properties.Settings.Default.AlarmSound); };
            _events.troubleEventList.ListChanged += delegate(object s, ListChangedEventArgs e) { PlayOnAdd(e, FacpListening.Properties.Settings.Default.TroubleSound); };

            tabLists.Dock = DockStyle.Fill;
            options.Dock = DockStyle.Fill;
            options.Visible = false;
            Controls.Add(options);
            Controls.Add(tabLists);
            Controls.Add(bar);

            FillPorts();
            // Closes the port when the window goes away while still connected.
            FormClosed += delegate { if (_serialHandler != null) _serialHandler.Close(); };
        }

        private void FillPorts()
        {
            // Saves the current text because clearing the items can clear it. If, say, "COM3" was
            // chosen and then unplugged, the text stays "COM3". The first port is chosen only when
            // the box was empty.
            string text = cboPort.Text;
            cboPort.Items.Clear();
            cboPort.Items.AddRange(SerialPort.GetPortNames());
            cboPort.Text = text;
            if (cboPort.Text == "" && cboPort.Items.Count > 0) cboPort.SelectedIndex = 0;
        }

        private void AddList(string title, ThreadedBindingList<FACPEvent> list)
        {
            DataGridView grid = new DataGridView();
            grid.Name = "dgv" + title;
            grid.Dock = DockStyle.Fill;
            grid.ReadOnly = true;
            grid.AllowUserToAddRows = false;
            grid.RowHeadersVisible = false;
            grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells;
            // The unbound EventText column has a fixed width, while the other columns auto-size to
            // their cells.
            grid.Columns.Add(new DataGridViewTextBoxColumn { Name = "EventText", HeaderText = "Event", AutoSizeMode = DataGridViewAutoSizeColumnMode.None, Width = 200 });
            // With the data source set, the grid also adds columns for the bound items beside
            // EventText, which stays unbound and is filled in grid_CellFormatting.
            grid.DataSource = list;
            grid.CellFormatting += grid_CellFormatting;
            TabPage page = new TabPage(title);
            page.Controls.Add(grid);
            tabLists.TabPages.Add(page);
        }

        /// <summary>
        /// Gives each row its event's text and its class colours.
        /// </summary>
        private void grid_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            DataGridView grid = (DataGridView)sender;
            // Skips header cells and indexes outside the grid's rows.
            if (e.RowIndex < 0 || e.RowIndex >= grid.Rows.Count) return;
            FACPEvent ev = grid.Rows[e.RowIndex].DataBoundItem as FACPEvent;
            if (ev == null) return;
            if (grid.Columns[e.ColumnIndex].Name == "EventText")
            {
                e.Value = EventInfo.GetText(ev.EventCode, 0);
                e.FormattingApplied = true;
            }
            ColorPair colors;
            // Event classes with no entry in EventInfo.Colors keep the grid's default colours.
            if (EventInfo.Colors.TryGetValue(ev.EventClass, out colors))
            {
                e.CellStyle.ForeColor = colors.ForeColor;
                e.CellStyle.BackColor = colors.BackColor;
            }
        }

        private void PlayOnAdd(ListChangedEventArgs e, string sound)
        {
            if (e.ListChangedType != ListChangedType.ItemAdded) return;
            try
            {
                // A sound failure is only logged, so it cannot interrupt the list update that
                // raised the event.
                FacpListening.Gui.SoundPlayer.Play(sound);
            }
            catch (Exception ex)
            {
                Log.WarnException("The sound could not be played.", ex);
            }
        }

        private void btnConnect_Click(object sender, EventArgs e)
        {
            // A second click while connected closes the port and returns the form to its
            // disconnected state.
            if (_serialHandler != null)
            {
                _serialHandler.Close();
                _serialHandler = null;
                btnConnect.Text = "Connect";
                lblStatus.Text = "Not connected";
                return;
            }
            try
            {
                // If the constructor or Open throws, _serialHandler stays null and the button
                // still reads Connect. A handler already given to SetSerialListener stays
                // registered there.
                SerialHandler handler = new SerialHandler(cboPort.Text);
                _events.SetSerialListener(handler);
                handler.Open();
                _serialHandler = handler;
                btnConnect.Text = "Disconnect";
                lblStatus.Text = "Connected to " + cboPort.Text;
                Log.Info("Listening to the panel on {0}.", cboPort.Text);
            }
            catch (Exception ex)
            {
                // The failure reason goes both to the log and to the status label, so the user
                // sees why the port would not open.
                Log.WarnException("The port could not be opened.", ex);
                lblStatus.Text = "Could not open " + cboPort.Text + ": " + ex.Message;
            }
        }
    }
}
