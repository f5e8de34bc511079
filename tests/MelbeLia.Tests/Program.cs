using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace MelbeLia.Tests
{
    /// <summary>
    /// Entry point used when a test runs this assembly in a process of its own, where it is the
    /// entry assembly as a program's exe is: runs the job args[0] and writes what it saw to args[1].
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            var lines = new List<string>();
            if (args[0] == "company") Company(lines);
            if (args[0] == "report") Report(lines, args[2]);
            File.WriteAllLines(args[1], lines);
            return 0;
        }

        private static void Company(List<string> lines)
        {
            using (Icon icon = MelbeLia.Company.Icon)
                lines.Add("icon " + icon.Width);
            using (var rtb = new RichTextBox())
            {
                rtb.Rtf = new StreamReader(MelbeLia.Company.AboutRTF).ReadToEnd();
                MelbeLia.Company.FillInCompanyInfo(rtb);
                lines.AddRange(rtb.Text.Split('\n'));
            }
        }

        /// <summary>
        /// Reports an error with a shell window open, mails the report from its dialog and closes
        /// the dialogs as a user would.
        /// </summary>
        private static void Report(List<string> lines, string folder)
        {
            Environment.SetEnvironmentVariable("MAIL_OUTBOX", folder);
            NLoggerService.Initialize();
            Log.FileName = Path.Combine(folder, "app.log");
            Log.AddDgvTarget();
            Log.Info("before-the-error");
            var shell = new ShellForm { Name = "TestShell", Text = "Shell" };
            FacpExceptionReporting.Shell = shell;
            shell.Show();
            Application.DoEvents();
            bool emailed = false;
            var timer = new Timer { Interval = 300 };
            timer.Tick += delegate
            {
                Form report = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Name == "ExceptionReportView");
                Form other = Application.OpenForms.Cast<Form>().LastOrDefault(f => f != shell && f != report && f.Visible);
                if (other != null) other.Close();
                else if (report != null && !emailed) { emailed = true; lines.Add("dialog " + report.Text); Button email = (Button)report.Controls.Find("btnEmail", true)[0]; report.BeginInvoke((MethodInvoker)email.PerformClick); }
                else if (report != null) report.Close();
            };
            timer.Start();

            FacpExceptionReporting.ReportException(new InvalidOperationException("report-me"), false);

            timer.Stop();
            lines.Add("shell visible " + shell.Visible);
            shell.Close();
        }
    }
}
