// Stand-in for NLog.Windows.Forms' RichTextBoxTarget (only the members the programs use): writes
// each event's rendered layout as a line into the RichTextBox named ControlName on the open form
// named FormName, coloured by level when UseDefaultRowColoringRules is set.
using System;
using System.Drawing;
using System.Windows.Forms;
using NLog.Targets;

namespace NLog.Targets
{
    [Target("RichTextBox")]
    public sealed class RichTextBoxTarget : TargetWithLayout
    {
        public string FormName { get; set; }
        public string ControlName { get; set; }
        public bool UseDefaultRowColoringRules { get; set; }

        protected override void Write(LogEventInfo logEvent)
        {
            RichTextBox box = FindControl();
            if (box == null || box.IsDisposed) return;
            string text = Layout.Render(logEvent);
            Color color = UseDefaultRowColoringRules ? LevelColor(logEvent.Level) : box.ForeColor;
            Action append = () =>
            {
                box.SelectionStart = box.TextLength;
                box.SelectionLength = 0;
                box.SelectionColor = color;
                box.AppendText(text + Environment.NewLine);
                box.ScrollToCaret();
            };
            if (box.InvokeRequired) box.BeginInvoke(append); else append();
        }

        private RichTextBox FindControl()
        {
            foreach (Form form in Application.OpenForms)
            {
                if (form.Name != FormName) continue;
                foreach (Control c in form.Controls.Find(ControlName, true))
                {
                    var box = c as RichTextBox;
                    if (box != null) return box;
                }
            }
            return null;
        }

        /// <summary>
        /// Only the text colour is chosen here, with Fatal and Error alike in plain red; NLog's
        /// default row colouring rules also set font styles and give Fatal its own background.
        /// </summary>
        private static Color LevelColor(LogLevel level)
        {
            if (level >= LogLevel.Error) return Color.Red;
            if (level == LogLevel.Warn) return Color.DarkOrange;
            if (level == LogLevel.Info) return Color.Black;
            return Color.Gray;
        }
    }
}
