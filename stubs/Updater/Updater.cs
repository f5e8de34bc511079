// Stand-in for the downloaded setup program (the updater): records that it ran, with its arguments, by
// appending a line to UPDATER_LOG (default: <temp>/updater-ran.txt), and exits 0.
using System;
using System.IO;

namespace StandIns
{
    static class Updater
    {
        static int Main(string[] args)
        {
            string log = Environment.GetEnvironmentVariable("UPDATER_LOG");
            if (string.IsNullOrEmpty(log)) log = Path.Combine(Path.GetTempPath(), "updater-ran.txt");
            File.AppendAllText(log, string.Format("{0:s} updater ran: {1}{2}", DateTime.Now, string.Join(" ", args), Environment.NewLine));
            return 0;
        }
    }
}
