/*
 * Turns a byte count into a number followed by a unit. It picks the first binary unit at which the
 * scaled value is at most 999 and passes that value to Numbers.ThreeNonZeroDigits. The
 * one-argument overload uses DefaultSeparator. Both separators are public static fields, so
 * changing one affects every later call.
 */
namespace MelbeLia
{
    /// <summary>
    /// Formats a byte count with a binary (1024-based) unit suffix.
    /// </summary>
    public class FileSize
    {
        /// <summary>
        /// Each constant is 1024 times the previous one; EB is 2^60 and still fits in a long.
        /// </summary>
        public const long KB = 1024;
        public const long MB = 1048576;
        public const long GB = 1073741824;
        public const long TB = 1099511627776;
        public const long PB = 1125899906842624;
        public const long EB = 1152921504606846976;

        public static string DefaultSeparator = " ";
        public static string DefaultBytesSeparator = " ";

        public static string FormatBytes(double numBytes)
        {
            return FormatBytes(numBytes, DefaultSeparator);
        }

        /// <summary>
        /// Zero and negative counts both print as "0 bytes". The byte branches use
        /// DefaultBytesSeparator and ignore the separator argument.
        /// </summary>
        public static string FormatBytes(double numBytes, string separator)
        {
            if (numBytes <= 0) return "0" + DefaultBytesSeparator + "bytes";
            if (numBytes == 1) return "1" + DefaultBytesSeparator + "byte";
            // The "0" format prints counts from 2 to 999 without decimals, rounding any fraction
            // to a whole number.
            if (numBytes <= 999) return numBytes.ToString("0") + DefaultBytesSeparator + "bytes";
            // The 999 limits switch units before the number reaches four digits. For example, 1000
            // bytes fails the 999 test and prints as 1000 / 1024 ≈ 0.977 KB.
            if (numBytes <= 999.0 * KB) return Numbers.ThreeNonZeroDigits(numBytes / KB) + separator + "KB";
            if (numBytes <= 999.0 * MB) return Numbers.ThreeNonZeroDigits(numBytes / MB) + separator + "MB";
            if (numBytes <= 999.0 * GB) return Numbers.ThreeNonZeroDigits(numBytes / GB) + separator + "GB";
            if (numBytes <= 999.0 * TB) return Numbers.ThreeNonZeroDigits(numBytes / TB) + separator + "TB";
            if (numBytes <= 999.0 * PB) return Numbers.ThreeNonZeroDigits(numBytes / PB) + separator + "PB";
            // Anything above 999 PB ends here, so the figure can be under one: 1000 PB gives 1000
            // / 1024 ≈ 0.977 EB.
            return Numbers.ThreeNonZeroDigits(numBytes / EB) + separator + "EB";
        }
    }
}
