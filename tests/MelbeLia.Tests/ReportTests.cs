using System.Drawing;
using System.Drawing.Printing;
using System.Reflection;
using System.Windows.Forms;
using MelbeLia.Reports;
using Xunit;

namespace MelbeLia.Tests
{
    public class ReportTests
    {
        /// <summary>
        /// Raises the document's events as PrintDocument.Print does (Mono's Print needs an installed
        /// printer), each page drawn on a bitmap of a letter page with one-inch margins.
        /// </summary>
        private static int PrintPages(PrintDocument document)
        {
            MethodInfo onBegin = typeof(PrintDocument).GetMethod("OnBeginPrint", BindingFlags.NonPublic | BindingFlags.Instance);
            MethodInfo onPage = typeof(PrintDocument).GetMethod("OnPrintPage", BindingFlags.NonPublic | BindingFlags.Instance);
            onBegin.Invoke(document, new object[] { new PrintEventArgs() });
            int pages = 0;
            PrintPageEventArgs e;
            do
            {
                using (var page = new Bitmap(850, 1100))
                using (Graphics g = Graphics.FromImage(page))
                {
                    e = new PrintPageEventArgs(g, new Rectangle(100, 100, 650, 900), new Rectangle(0, 0, 850, 1100), null);
                    onPage.Invoke(document, new object[] { e });
                    pages++;
                }
            } while (e.HasMorePages && pages < 50);
            return pages;
        }

        [Fact]
        public void ASectionLongerThanAPageGoesOnOverSeveralPages()
        {
            using (var form = new Form())
            {
                var grid = new DataGridView { AllowUserToAddRows = false };
                grid.Columns.Add("Device", "Device");
                grid.Columns.Add("Text", "Text");
                form.Controls.Add(grid);
                form.Show();
                for (int i = 0; i < 200; i++) grid.Rows.Add("1:" + i, "Smoke detector " + i);
                PrintedReport report = PrintedReport.Instance;
                report.Init();
                report.PageHeader = "Loop 1 devices";
                report.Sections.Add(new PrintedReportSection(grid));

                int pages = PrintPages(report.Document);

                Assert.InRange(pages, 3, 49);
                Assert.Equal(pages, report.Document.PrinterSettings.MaximumPage);
            }
        }
    }
}
