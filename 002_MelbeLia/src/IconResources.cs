/*
 * Loads the toolbar bitmaps embedded in the assembly under the "MelbeLia.Resources.Icons." prefix.
 * Every property read builds a new Bitmap from the resource stream, so each caller gets its own
 * object.
 */
using System.Drawing;

namespace MelbeLia
{
    /// <summary>
    /// Toolbar and button images embedded in this library (Resources/Icons).
    /// </summary>
    public class IconResources
    {
        public static Bitmap tbrEmail_16
        {
            get { return GetImage("tbrEmail_16.png"); }
        }

        public static Bitmap tbrSave_16
        {
            get { return GetImage("tbrSave_16.png"); }
        }

        public static Bitmap button_play_green
        {
            get { return GetImage("button_play_green.png"); }
        }

        private static Bitmap GetImage(string name)
        {
            return new Bitmap(typeof(IconResources).Assembly.GetManifestResourceStream("MelbeLia.Resources.Icons." + name));
        }
    }
}
