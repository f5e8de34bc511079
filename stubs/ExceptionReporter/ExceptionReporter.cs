// Stand-in for the ExceptionReporter library (only the members the programs call): a dialog that
// shows the exception, its detail and the contact data, and sends the report with its attachments
// (and the screenshot) by mail through the mail client stand-in (MailClient.Outbox).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text;
using System.Windows.Forms;
using ExceptionReporting.Core;
using ExceptionReporting.Providers;

namespace ExceptionReporting
{
    public class ExceptionReporter
    {
        public ExceptionReporter()
        {
            Config = new ExceptionReportInfo();
        }

        public ExceptionReportInfo Config { get; private set; }

        /// <summary>Shows the report dialog for the exceptions; returns when it is closed.</summary>
        public void Show(params Exception[] exceptions)
        {
            // Show takes no screenshot itself, so a report carries one only if the caller has
            // already set ScreenshotImage; the ExceptionReporter library captures the screen on
            // its own when TakeScreenshot is set.
            using (var view = new ExceptionReportView(Config, exceptions))
                view.ShowDialog();
        }
    }

    internal class ExceptionReportView : Form
    {
        private readonly ExceptionReportInfo _info;
        private readonly Exception[] _exceptions;
        private readonly TextBox _userText = new TextBox { Multiline = true, Dock = DockStyle.Fill, ScrollBars = ScrollBars.Vertical };
        private readonly TabControl _tabs = new TabControl { Dock = DockStyle.Fill };
        private readonly TabPage _detailTab = new TabPage("Exceptions") { Name = "tabExceptions" };
        private readonly Button _btnDetail = new Button { Name = "btnDetail", AutoSize = true };
        private bool _showDetail;

        public ExceptionReportView(ExceptionReportInfo info, Exception[] exceptions)
        {
            _info = info;
            _exceptions = exceptions ?? new Exception[0];
            Name = "ExceptionReportView";
            Text = string.IsNullOrEmpty(info.TitleText) ? "Error report" : info.TitleText;
            Size = new Size(640, 480);
            StartPosition = FormStartPosition.CenterScreen;

            var message = new Label { Dock = DockStyle.Top, Height = 48, Name = "lblMessage" };
            message.Text = _exceptions.Length > 0 && _exceptions[0] != null ? _exceptions[0].Message : "";
            var general = new TabPage("General") { Name = "tabGeneral" };
            _userText.Name = "txtUserExplanation";
            general.Controls.Add(_userText);
            general.Controls.Add(new Label { Dock = DockStyle.Top, Text = "What were you doing when the error occurred?" });
            general.Controls.Add(message);
            _tabs.TabPages.Add(general);
            _detailTab.Controls.Add(new TextBox { Multiline = true, ReadOnly = true, Dock = DockStyle.Fill, ScrollBars = ScrollBars.Both, Text = ExceptionText(), Name = "txtExceptions" });
            if (info.ShowContactTab)
            {
                var contact = new TabPage("Contact") { Name = "tabContact" };
                contact.Controls.Add(new TextBox { Multiline = true, ReadOnly = true, Dock = DockStyle.Fill, Text = ContactText(), Name = "txtContact" });
                _tabs.TabPages.Add(contact);
            }
            if (info.ShowConfigTab)
            {
                var config = new TabPage("Configuration") { Name = "tabConfig" };
                config.Controls.Add(new TextBox { Multiline = true, ReadOnly = true, Dock = DockStyle.Fill, Text = EnvironmentText(), Name = "txtConfig" });
                _tabs.TabPages.Add(config);
            }

            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            var close = new Button { Text = "Close", Name = "btnClose", AutoSize = true, DialogResult = DialogResult.Cancel };
            var email = new Button { Text = "Email", Name = "btnEmail", AutoSize = true };
            var copy = new Button { Text = "Copy", Name = "btnCopy", AutoSize = true };
            email.Click += (s, e) => SendEmail();
            copy.Click += (s, e) => Clipboard.SetText(ReportText());
            _btnDetail.Click += (s, e) => ShowDetail(!_showDetail);
            _btnDetail.Visible = info.ShowLessMoreDetailButton;
            foreach (Button b in new[] { close, email, copy, _btnDetail })
            {
                b.FlatStyle = info.ShowFlatButtons ? FlatStyle.Flat : FlatStyle.Standard;
                buttons.Controls.Add(b);
            }
            CancelButton = close;
            Controls.Add(_tabs);
            Controls.Add(buttons);
            ShowDetail(info.ShowFullDetail);
        }

        private void ShowDetail(bool show)
        {
            _showDetail = show;
            _btnDetail.Text = show ? "Less detail" : "More detail";
            if (show && !_tabs.TabPages.Contains(_detailTab)) _tabs.TabPages.Insert(1, _detailTab);
            if (!show && _tabs.TabPages.Contains(_detailTab)) _tabs.TabPages.Remove(_detailTab);
        }

        /// <summary>Hands the report to the mail client: to EmailReportAddress, with the files.</summary>
        internal string SendEmail()
        {
            var files = new List<string>(_info.FileAttachments);
            if (_info.TakeScreenshot && _info.ScreenshotImage != null)
            {
                string shot = Path.Combine(Path.GetTempPath(), "ExceptionReport.png");
                _info.ScreenshotImage.Save(shot, ImageFormat.Png);
                files.Add(shot);
            }
            string body = _info.EmailBodyHeader + _userText.Text + Environment.NewLine + Environment.NewLine + ReportText();
            string sent = MailSender.Send(_info.EmailReportAddress, _info.EmailSubject, body, files);
            MessageBox.Show(this, "The report was handed to the mail client.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
            return sent;
        }

        private string ReportText()
        {
            return ExceptionText() + Environment.NewLine + EnvironmentText();
        }

        private string ExceptionText()
        {
            var sb = new StringBuilder();
            foreach (Exception ex in _exceptions)
                if (ex != null) sb.AppendLine(ex.ToString()).AppendLine();
            return sb.ToString();
        }

        private string ContactText()
        {
            var sb = new StringBuilder();
            sb.AppendLine(_info.ContactMessageTop).AppendLine();
            sb.AppendLine(_info.CompanyName);
            sb.AppendLine("Phone: " + _info.Phone);
            sb.AppendLine("Fax: " + _info.Fax);
            sb.AppendLine("Email: " + _info.ContactEmail);
            sb.AppendLine("Web: " + _info.WebUrl);
            return sb.ToString();
        }

        private static string EnvironmentText()
        {
            var sb = new StringBuilder();
            sb.AppendLine("Date: " + DateTime.Now.ToString("u"));
            sb.AppendLine("Application: " + Application.ProductName + " " + Application.ProductVersion);
            sb.AppendLine("OS: " + Environment.OSVersion);
            sb.AppendLine("CLR: " + Environment.Version);
            sb.AppendLine("Machine: " + Environment.MachineName);
            return sb.ToString();
        }
    }
}

namespace ExceptionReporting.Core
{
    public class ExceptionReportInfo
    {
        public enum EmailMethod
        {
            SimpleMAPI
        }

        private readonly List<string> _files = new List<string>();

        /// <summary>
        /// MailMethod is stored but never read: SendEmail hands every report to MailSender, while
        /// the library picks between SMTP and Simple MAPI by this setting. Its enum here has only
        /// SimpleMAPI, unlike the library's, which also has SMTP.
        /// </summary>
        public EmailMethod MailMethod { get; set; }
        public string EmailReportAddress { get; set; }
        public string ContactMessageTop { get; set; }
        public string CompanyName { get; set; }
        public string Fax { get; set; }
        public string ContactEmail { get; set; }
        public string Phone { get; set; }
        public string WebUrl { get; set; }
        public string EmailBodyHeader { get; set; }
        public string EmailSubject { get; set; }
        public bool ShowFullDetail { get; set; }
        public bool ShowLessMoreDetailButton { get; set; }
        public bool ShowFlatButtons { get; set; }
        public bool ShowContactTab { get; set; }
        public bool ShowConfigTab { get; set; }
        public string TitleText { get; set; }
        public Bitmap ScreenshotImage { get; set; }
        public bool TakeScreenshot { get; set; }

        public IList<string> FileAttachments { get { return _files; } }

        public void AddFileAttachment(string path)
        {
            _files.Add(path);
        }
    }

    /// <summary>Screen capture for the report.</summary>
    public static class SCapture
    {
        /// <summary>Copies a rectangle of the screen; with the cursor drawn in when asked.</summary>
        public static Bitmap ScreenRectangle(Rectangle rect, bool captureCursor)
        {
            var bmp = new Bitmap(Math.Max(1, rect.Width), Math.Max(1, rect.Height));
            using (Graphics g = Graphics.FromImage(bmp))
            {
                g.CopyFromScreen(rect.Location, Point.Empty, rect.Size);
                if (captureCursor && Cursor.Current != null)
                {
                    Point p = Cursor.Position;
                    Cursor.Current.Draw(g, new Rectangle(p.X - rect.X, p.Y - rect.Y, Cursor.Current.Size.Width, Cursor.Current.Size.Height));
                }
            }
            return bmp;
        }

        /// <summary>Stacks the images top to bottom into one.</summary>
        public static Bitmap ArrangeImages(List<Bitmap> images)
        {
            int width = 1, height = 0;
            foreach (Bitmap b in images)
            {
                width = Math.Max(width, b.Width);
                height += b.Height;
            }
            var result = new Bitmap(width, Math.Max(1, height));
            using (Graphics g = Graphics.FromImage(result))
            {
                int y = 0;
                foreach (Bitmap b in images)
                {
                    g.DrawImage(b, 0, y, b.Width, b.Height);
                    y += b.Height;
                }
            }
            return result;
        }
    }
}

namespace ExceptionReporting.Providers
{
    /// <summary>Sends a report by mail: Simple MAPI here means the user's mail client.</summary>
    public static class MailSender
    {
        public static string Send(string to, string subject, string body, IEnumerable<string> attachments)
        {
            return MailClient.Outbox.Send(new[] { to }, new string[0], subject, body, attachments);
        }
    }
}
