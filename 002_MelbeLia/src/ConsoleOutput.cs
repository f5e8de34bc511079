using System;

namespace MelbeLia
{
    public class ConsoleOutput
    {
        /// <summary>
        /// Messages are dropped unless this flag is set.
        /// </summary>
        private static bool _hasConsole = false;
        
        public static void WriteLine(string message)
        {
            if (_hasConsole)
            {
                Console.WriteLine(message);
            }
        }

        public static void WriteLine(string format, params object[] objects)
        {
            // Formatting runs even when the message is then dropped.
            string message = string.Format(format, objects);
            WriteLine(message);
        }

    }
}
