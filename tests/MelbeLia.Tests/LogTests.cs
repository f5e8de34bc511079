using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using NLog;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MelbeLia.Tests
{
    /// <summary>
    /// Logging as a program sets it up: the file target, the log window's target and grid, the
    /// XML export and the e-mail of the log.
    /// </summary>
    public class LogTests
    {
        private static readonly string Folder = Path.Combine(Path.GetTempPath(), "MelbeLia.Tests." + Guid.NewGuid().ToString("N"));

        private static DataGridViewTarget Start()
        {
            Directory.CreateDirectory(Folder);
            NLoggerService.Initialize();
            Log.FileName = Path.Combine(Folder, "app.log");
            NLoggerService.AddCsvTarget();
            Log.AddDgvTarget();
            return (DataGridViewTarget)LogManager.Configuration.FindTargetByName(ObjectNames.DataGridViewLogTarget);
        }

        private static string[] Levels(DataGridViewTarget target, string text)
        {
            return target.BindingSource.Rows.Cast<DataRow>()
                .Where(r => Convert.ToString(r["FormattedMessage"]).Contains(text))
                .Select(r => Convert.ToString(r["Level"])).ToArray();
        }

        [Fact]
        public void EachLevelReachesTheFileAndTheGridDownToTheChosenLevel()
        {
            DataGridViewTarget target = Start();
            Log.LogLevel = LogLevel.Trace;
            Log.Trace("lvl-a"); Log.Debug("lvl-a"); Log.Info("lvl-a"); Log.Warn("lvl-a"); Log.Error("lvl-a"); Log.Fatal("lvl-a");
            Log.LogLevel = LogLevel.Warning;
            Log.Info("lvl-b"); Log.Warn("lvl-b");
            LogManager.Flush();

            Assert.Equal(new[] { "Trace", "Debug", "Info", "Warn", "Error", "Fatal" }, Levels(target, "lvl-a"));
            Assert.Equal(new[] { "Warn" }, Levels(target, "lvl-b"));
            string file = File.ReadAllText(Log.FileName);
            Assert.Contains("Trace\t", file);
            Assert.Equal(7, file.Split(new[] { "lvl-" }, StringSplitOptions.None).Length - 1);
            // A lower level reaches the loggers that exist already.
            Log.LogLevel = LogLevel.Info;
            Log.Info("lvl-c");
            LogManager.Flush();
            Assert.Equal(new[] { "Info" }, Levels(target, "lvl-c"));
            Assert.Equal(6, Levels(Start(), "lvl-a").Length);
        }

        [Fact]
        public void ExportWritesTheEventsWithTheirStackAsXml()
        {
            DataGridViewTarget target = Start();
            Log.LogLevel = LogLevel.Debug;
            try { throw new InvalidOperationException("export-boom"); }
            catch (Exception ex) { Log.ErrorException("export-failed", ex); Logger().DebugException("debug-ex", ex); }
            string file = Path.Combine(Folder, "export.xml");

            target.Export(file);

            XDocument doc = XDocument.Load(file);
            Assert.Contains("export-failed", doc.ToString());
            Assert.Contains("InvalidOperationException: export-boom", doc.ToString());
            Assert.DoesNotContain("insert data here", File.ReadAllText(file));
        }

        private static Logger Logger()
        {
            return Log.Logger;
        }

        [Fact]
        public void LogWindowFiltersByLevelAndShowsTheSelectedEvent()
        {
            DataGridViewTarget target = Start();
            Log.LogLevel = LogLevel.Debug;
            Log.Debug("window-debug");
            Log.Info("window-info");
            DataGridViewTargetView view = target.View;
            view.Show();
            Application.DoEvents();
            DataGridView grid = view.GetDataGrid();
            string[] shown = grid.Rows.Cast<DataGridViewRow>().Select(r => Convert.ToString(r.Cells["FormattedMessage"].Value)).ToArray();

            Assert.Contains("window-info", shown);
            Assert.DoesNotContain("window-debug", shown);
            Log.Warn("window-warn");
            Application.DoEvents();
            DataGridViewRow last = grid.Rows[grid.Rows.Count - 1];
            grid.CurrentCell = last.Cells["FormattedMessage"];
            Application.DoEvents();


            Assert.Contains("window-warn", view.Controls.Find("txt", true)[0].Text);
            Assert.Equal(System.Drawing.Color.Orange, last.DefaultCellStyle.ForeColor);
            view.Hide();
        }

        [Fact]
        public void EmailingTheLogHandsTheExportToTheMailClient()
        {
            DataGridViewTarget target = Start();
            string outbox = Path.Combine(Folder, "outbox");
            Environment.SetEnvironmentVariable("MAIL_OUTBOX", outbox);
            Log.Info("mail-me");

            Log.EmailLogFile();

            string eml = null;
            for (int i = 0; i < 100 && eml == null; i++)
            {
                Thread.Sleep(100);
                eml = Directory.Exists(outbox) ? Directory.GetFiles(outbox, "*.eml").FirstOrDefault() : null;
            }
            Assert.NotNull(eml);
            string text = File.ReadAllText(eml);
            Assert.Contains("To: techservices@support.example", text);
            Assert.Contains("filename=\"Log.xml\"", text);
        }
    }
}
