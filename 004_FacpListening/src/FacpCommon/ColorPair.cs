using System.Drawing;

namespace FacpCommon
{
    /// <summary>
    /// The text and background colours an event is shown in.
    /// </summary>
    public class ColorPair
    {
        public ColorPair(Color foreColor, Color backColor)
        {
            ForeColor = foreColor;
            BackColor = backColor;
        }

        public Color ForeColor { get; private set; }
        public Color BackColor { get; private set; }
    }
}
