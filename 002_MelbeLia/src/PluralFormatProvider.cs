/*
 * Picks singular or plural wording for an integer in composite formatting: GetFormat hands itself
 * out as the custom formatter, and Format uses the first word for a count of 1 and the second
 * otherwise.
 */
using System;

namespace MelbeLia
{
    public class PluralFormatProvider : IFormatProvider, ICustomFormatter
    {
        public object GetFormat(Type formatType)
        {
            return formatType == typeof(ICustomFormatter) ? this : null;
        }

        public string Format(string format, object arg, IFormatProvider formatProvider)
        {
            if (!Equals(formatProvider))
                return null;

            if (string.IsNullOrEmpty(format))
                return null;

            var formats = format.Split(';');
            var count = (int)(arg);
            var index = count == 1 ? 0 : 1;
            // For example, 1200 with "#,##0;item;items" gives "1,200 items".
            if (formats.Length == 3)  // handle format of {0:#,##0;one;many}
            {
                index = index + 1;
                return count.ToString(formats[0]) + " " + formats[index];
            }
            else
            {
                return formats[index];
            }
        }
    }
}
