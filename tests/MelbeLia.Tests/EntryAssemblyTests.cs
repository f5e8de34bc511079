using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace MelbeLia.Tests
{
    /// <summary>
    /// Jobs that read the program's own attributes, run through Program in a process of its own.
    /// </summary>
    public class EntryAssemblyTests
    {
        private static string[] Run(params string[] args)
        {
            string exe = new Uri(typeof(Program).Assembly.CodeBase).LocalPath;
            string result = Path.GetTempFileName();
            string arguments = string.Join(" ", new[] { exe, args[0], result }.Concat(args.Skip(1)).Select(a => "\"" + a + "\""));
            using (Process process = Process.Start(new ProcessStartInfo("mono", arguments) { UseShellExecute = false, RedirectStandardError = true }))
            {
                string errors = process.StandardError.ReadToEnd();
                Assert.True(process.WaitForExit(60000));
                Assert.True(process.ExitCode == 0, errors);
            }
            return File.ReadAllLines(result);
        }

        [Fact]
        public void CompanyGivesItsTextsAndIcon()
        {
            string[] lines = Run("company");

            Assert.Equal("icon 16", lines[0]);
            Assert.Contains("MelbeLia.Tests", lines);
            Assert.Contains("Talsalix Signal", lines);
            Assert.Contains("Technical support: " + Company.ReportBugEmail, lines);
        }

        [Fact]
        public void ExceptionReportShowsTheDialogWithScreenshotAndLog()
        {
            string outbox = Path.Combine(Path.GetTempPath(), "MelbeLia.Tests.report." + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(outbox);

            string[] lines = Run("report", outbox);

            Assert.Equal(new[] { "dialog Error report", "shell visible True" }, lines);
            string eml = File.ReadAllText(Directory.GetFiles(outbox, "*.eml").Single());
            Assert.Contains("Subject: Error report for MelbeLia Tests: report-me", eml);
            Assert.Contains("filename=\"Log.xml\"", eml);
            Assert.Contains("filename=\"ExceptionReport.png\"", eml);
        }
    }
}
