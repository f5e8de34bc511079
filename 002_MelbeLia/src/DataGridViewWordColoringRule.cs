using System.ComponentModel;
using NLog.Config;

namespace MelbeLia
{
    /// <summary>
    /// A word-coloring rule for use with <see cref="DataGridViewTarget"/>: the text to look for
    /// and the colours and style to show it in. "Empty" keeps the grid's colour.
    /// </summary>
    public class DataGridViewWordColoringRule
    {
        public DataGridViewWordColoringRule()
        {
            FontColor = "Empty";
            BackgroundColor = "Empty";
        }

        public DataGridViewWordColoringRule(string text, string fontColor, string backgroundColor)
        {
            Text = text;
            FontColor = fontColor;
            BackgroundColor = backgroundColor;
        }

        [RequiredParameter]
        public string Text { get; set; }

        [DefaultValue("Empty")]
        public string FontColor { get; set; }

        [DefaultValue("Empty")]
        public string BackgroundColor { get; set; }
    }
}
