namespace MelbeLia
{
    public class Formatting
    {
        /// <summary>
        /// Pads only on the left and never fills the right, so width 10 and "abc" give three spaces
        /// plus "abc".
        /// </summary>
        public static string CenterText(int maxLength, string text)
        {
            string centeredString = "";
            if (text.Length < maxLength)
            {
                // We need to add some padding to the front so that we can
                // center the text
                int paddingLength = (maxLength - text.Length) / 2;
                if (paddingLength > 0)
                {
                    centeredString = text.PadLeft(paddingLength + text.Length);
                }
                else
                {
                    centeredString = text;
                }
                return centeredString;
            }
            // Text as long as maxLength or longer is cut to maxLength.
            return text.Substring(0, maxLength);
        }
    }
}
