using System.Text;

namespace MelbeLia
{
    /// <summary>
    /// Byte buffer to text conversions for log lines.
    /// </summary>
    public static class Hex
    {
        /// <summary>
        /// Each byte becomes "XX ", so the result ends with a space.
        /// </summary>
        public static string ByteToHex(byte[] bytes)
        {
            return ByteToHex(bytes, 0, bytes.Length);
        }

        public static string ByteToHex(byte[] bytes, int offset, int length)
        {
            StringBuilder result = new StringBuilder(length * 3);
            for (int i = offset; i < offset + length; i++)
                result.Append(bytes[i].ToString("X2")).Append(' ');
            return result.ToString();
        }

        /// <summary>
        /// Code page 1252 maps each byte to a single character.
        /// </summary>
        public static string BytesToAscii(byte[] bytes)
        {
            return BytesToAscii(bytes, 0, bytes.Length);
        }

        public static string BytesToAscii(byte[] bytes, int offset, int length)
        {
            return Encoding.GetEncoding(1252).GetString(bytes, offset, length);
        }
    }
}
