/*
 * Writes messages to standard output only when the process has a console stream; the format
 * overload builds the text with string.Format and passes it to the plain overload, which does that
 * check.
 */
using System;

namespace MelbeLia
{
    public class ConsoleOutput
    {
        /// <summary>
        /// Messages are dropped when the process has no standard output.
        /// </summary>
        private static bool _hasConsole = Console.OpenStandardOutput() != System.IO.Stream.Null;
        
        public static void WriteLine(string message)
        {
            if (_hasConsole)
            {
                Console.WriteLine(message);
            }
        }

        public static void WriteLine(string format, params object[] objects)
        {
            // string.Format throws a FormatException when the format names an index past the
            // supplied objects.
            string message = string.Format(format, objects);
            WriteLine(message);
        }

    }
}
