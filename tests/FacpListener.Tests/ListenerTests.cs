using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using FacpListening;
using MelbeLia;
using NLog;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace FacpListener.Tests
{
    /// <summary>
    /// The panel's event output stand-in behind a pseudo-terminal, and FacpListener's main window
    /// connected to it as a user connects it.
    /// </summary>
    public sealed class PanelFixture : IDisposable
    {
        public readonly string Events = Path.GetTempFileName();
        /// <summary>
        /// The process id in the link name gives two test runs on one machine different device
        /// paths.
        /// </summary>
        public readonly string Port = "/dev/ttyUSB_FT" + Process.GetCurrentProcess().Id;
        private readonly Process _socat;
        public readonly MainForm Form;

        /// <summary>
        /// Sets up logging with the grid log target that the bad-packet test reads back, starts
        /// socat, and waits up to 50 × 100 ms = 5 s for the link. If the link never appears, the
        /// form is still shown and the connect in ListenerTests is what fails.
        /// </summary>
        public PanelFixture()
        {
            NLoggerService.Initialize();
            Log.AddDgvTarget();
            string standin = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FacpPanel.exe");
            _socat = Process.Start(new ProcessStartInfo("socat", string.Format("PTY,link={0},raw,echo=0 \"EXEC:mono {1} --events {2}\"", Port, standin, Events)) { UseShellExecute = false });
            for (int i = 0; i < 50 && !File.Exists(Port); i++) Thread.Sleep(100);
            Form = new MainForm();
            Form.Show();
            // Lets the newly shown form handle its pending messages before any test looks at its
            // controls.
            Application.DoEvents();
        }

        /// <summary>
        /// Searches all nested controls. Single throws when no control or more than one has the
        /// name, and the cast throws when the type differs.
        /// </summary>
        public T Find<T>(string name) where T : Control
        {
            return (T)Form.Controls.Find(name, true).Single();
        }

        public void Send(string line)
        {
            File.AppendAllText(Events, line + "\n");
        }

        /// <summary>
        /// Polls every 20 ms for up to 10 s, pumping messages before each check so work queued to
        /// the UI thread can run. It returns false on timeout, and callers assert on that.
        /// </summary>
        public static bool WaitFor(Func<bool> condition)
        {
            Stopwatch sw = Stopwatch.StartNew();
            while (sw.ElapsedMilliseconds < 10000)
            {
                Application.DoEvents();
                if (condition()) return true;
                Thread.Sleep(20);
            }
            return false;
        }

        public void Dispose()
        {
            Form.Close();
            // SIGTERM, so that socat removes its link and closes the stand-in's port.
            if (!_socat.HasExited) Process.Start("kill", _socat.Id.ToString()).WaitForExit();
        }
    }

    /// <summary>
    /// xUnit builds one PanelFixture for all tests here and a new ListenerTests for every test.
    /// </summary>
    public class ListenerTests : IClassFixture<PanelFixture>
    {
        private readonly PanelFixture _panel;

        public ListenerTests(PanelFixture panel)
        {
            _panel = panel;
            // Clicks connect only while the button still reads Connect, so a connection made for
            // an earlier test is kept, not clicked again.
            if (_panel.Find<Button>("btnConnect").Text == "Connect")
            {
                _panel.Find<ComboBox>("cboPort").Text = _panel.Port;
                _panel.Find<Button>("btnConnect").PerformClick();
            }
        }

        private DataGridView Grid(string list)
        {
            return _panel.Find<DataGridView>("dgv" + list);
        }

        /// <summary>
        /// Rows are read back through DataBoundItem, so the cast fails if a grid is bound to
        /// anything but FACPEvent objects.
        /// </summary>
        private static FACPEvent[] Items(DataGridView grid)
        {
            return grid.Rows.Cast<DataGridViewRow>().Select(r => (FACPEvent)r.DataBoundItem).ToArray();
        }

        /// <summary>
        /// Counts lines in the .log file kept beside the file named by FACP_SOUND_FILE; a missing
        /// log counts as 0. Tests compare before and after, so sounds from earlier tests don't
        /// matter.
        /// </summary>
        private static int Sounds()
        {
            string log = Environment.GetEnvironmentVariable("FACP_SOUND_FILE") + ".log";
            return File.Exists(log) ? File.ReadAllLines(log).Length : 0;
        }

        [Fact]
        public void StartShowsEmptyListsAndThePanelsPort()
        {
            using (var form = new MainForm())
            {
                form.Show();
                var cbo = (ComboBox)form.Controls.Find("cboPort", true).Single();
                Assert.Contains(_panel.Port, cbo.Items.Cast<string>());
                Assert.Equal(0, ((DataGridView)form.Controls.Find("dgvEvents", true).Single()).Rows.Count);
                form.Close();
            }
        }

        [Fact]
        public void EachPacketAppearsInTheMainListWithItsTextAndColour()
        {
            DataGridView grid = Grid("Events");
            var colours = new List<Color>();
            // Collects the back colour of every EventText cell as it is formatted; the test takes
            // the last one collected as the new row's colour.
            grid.CellFormatting += (s, e) => { if (grid.Columns[e.ColumnIndex].Name == "EventText") colours.Add(e.CellStyle.BackColor); };
            // Counting from the rows already present lets this test run after others have added
            // events.
            int before = grid.Rows.Count;

            // The test expects this SP line to become a Supervisory event on circuit 7, device 11,
            // with its descriptor (trimmed, as it may be padded), the text Device in Alarm and a
            // Thistle background.
            _panel.Send("SP 07:0011 62 Valve tamper north");

            Assert.True(PanelFixture.WaitFor(() => grid.Rows.Count == before + 1));
            DataGridViewRow row = grid.Rows[before];
            FACPEvent ev = (FACPEvent)row.DataBoundItem;
            Assert.Equal(EventClasses.Supervisory, ev.EventClass);
            Assert.Equal(new[] { 7, 11 }, new[] { ev.CktID, ev.DevID });
            Assert.Equal("Valve tamper north", ev.PointDescriptor.Trim());
            Assert.Equal("Device in Alarm", row.Cells["EventText"].FormattedValue);
            Assert.Equal(Color.Thistle, colours.Last());
        }

        [Fact]
        public void AlarmIsListedAndSoundedAndStartupClearsIt()
        {
            int sounds = Sounds();

            // An AL line should add device 23 to the Alarms grid and one line to the sound log.
            // The ST line after it should empty the Alarms grid.
            _panel.Send("AL 01:0023 62 Smoke detector lobby");

            Assert.True(PanelFixture.WaitFor(() => Items(Grid("Alarms")).Any(e => e.DevID == 23)));
            Assert.True(PanelFixture.WaitFor(() => Sounds() == sounds + 1));
            _panel.Send("ST - 1 System startup");
            Assert.True(PanelFixture.WaitFor(() => Grid("Alarms").Rows.Count == 0));
        }

        [Fact]
        public void TroubleIsListedAndSoundedAndReturnToNormalRemovesIt()
        {
            int sounds = Sounds();

            // Two troubles on circuit 2 should give two Troubles rows and two sounds. The RN for
            // device 5 should then leave only device 6.
            _panel.Send("TR 02:0005 70 Heat detector hall");
            _panel.Send("TR 02:0006 70 Heat detector stair");

            Assert.True(PanelFixture.WaitFor(() => Items(Grid("Troubles")).Count(e => e.CktID == 2) == 2));
            Assert.True(PanelFixture.WaitFor(() => Sounds() == sounds + 2));
            _panel.Send("RN 02:0005 71 Heat detector hall");
            // Waiting for the return-to-normal row in the main list makes sure the RN line has
            // been handled before the Troubles grid is checked.
            Assert.True(PanelFixture.WaitFor(() => Items(Grid("Events")).Any(e => e.EventClass == EventClasses.ReturnToNormal)));
            Assert.Equal(new[] { 6 }, Items(Grid("Troubles")).Where(e => e.CktID == 2).Select(e => e.DevID));
        }

        [Fact]
        public void BadDateAndBadDigitsAreLoggedAndReceptionGoesOn()
        {
            var target = (DataGridViewTarget)LogManager.Configuration.FindTargetByName(ObjectNames.DataGridViewLogTarget);

            // Two full-width RAW packets. The test expects the first, whose date reads 13/45/26,
            // to still be listed on circuit 5, device 1 with its time 10:11:12. It expects the
            // second, with an X in its digits, to be dropped. Each should leave a warning in the
            // log grid.
            _panel.Send("RAW AL 0101      05:000113/45/26    10:11:12  062 ALARM                                 Bad date");
            _panel.Send("RAW AL 01X1      05:000212/15/26    10:11:12  062 ALARM                                 Bad digits");
            // Seeing this later IN event shows reception goes on, and that both bad lines before
            // it have been handled.
            _panel.Send("IN 05:0003 128 After the bad ones");

            Assert.True(PanelFixture.WaitFor(() => Items(Grid("Events")).Any(e => e.CktID == 5 && e.DevID == 3)));
            FACPEvent badDate = Items(Grid("Events")).Single(e => e.CktID == 5 && e.DevID == 1);
            Assert.Equal(new TimeSpan(10, 11, 12), badDate.TimeStamp.TimeOfDay);
            Assert.DoesNotContain(Items(Grid("Events")), e => e.CktID == 5 && e.DevID == 2);
            // Warnings are read from the DataTable behind the log target's binding source, using
            // its Level and FormattedMessage columns.
            string[] warnings = target.BindingSource.Rows.Cast<DataRow>().Where(r => (string)r["Level"] == "Warn").Select(r => (string)r["FormattedMessage"]).ToArray();
            Assert.Contains(warnings, w => w.Contains("Event date was not recognized (13/45/26)"));
            Assert.Contains(warnings, w => w.Contains("Event packet was not recognized (AL 01X1"));
        }

        [Fact]
        public void OptionsSaveTheChosenSoundAndRestoreItAtTheNextStart()
        {
            // The Options form is looked up by name among the main window's child controls, then
            // btnOptions is clicked.
            var options = _panel.Find<Options>("Options");
            _panel.Find<Button>("btnOptions").PerformClick();
            var cbo = (ComboBox)options.Controls.Find("cboAlarmSound", true).Single();
            // Items are KeyValuePair<string, string>; this picks the one keyed SystemSounds.Hand.
            // If no item matches, FindIndex gives -1 and the selection is cleared.
            cbo.SelectedIndex = cbo.Items.Cast<object>().ToList().FindIndex(i => i is KeyValuePair<string, string> && ((KeyValuePair<string, string>)i).Key == "SystemSounds.Hand");
            int sounds = Sounds();
            ((Button)options.Controls.Find("btnPlayAlarmSound", true).Single()).PerformClick();
            Assert.True(PanelFixture.WaitFor(() => Sounds() == sounds + 1));
            // Calls the protected OnDropDown through reflection, raising DropDown as opening the
            // list would.
            typeof(ComboBox).GetMethod("OnDropDown", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(cbo, new object[] { EventArgs.Empty });

            ((Button)options.Controls.Find("btnClose", true).Single()).PerformClick();

            Assert.False(options.Visible);
            // Reload rereads the stored settings, so the assert sees what btnClose saved, not a
            // value only held in memory. A new Options must then show the display text for that
            // key.
            FacpListening.Properties.Settings.Default.Reload();
            Assert.Equal("SystemSounds.Hand", FacpListening.Properties.Settings.Default.AlarmSound);
            using (var next = new Options())
                Assert.Equal("System Hand", next.Controls.Find("cboAlarmSound", true).Single().Text);
        }
    }
}
