using System.Windows.Forms;

namespace MelbeLia
{
    /// <summary>
    /// The program's main window. IsClosing latches once the window starts to close, so the
    /// exception reporting knows not to restore it.
    /// </summary>
    public class ShellForm : StandardForm
    {
        public bool IsClosing { get; set; }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            IsClosing = true;
            base.OnFormClosing(e);
            if (e.Cancel) IsClosing = false;
        }
    }
}
