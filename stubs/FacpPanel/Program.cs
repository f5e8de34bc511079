// Stand-in for the fire alarm panel's event output (a device, not rebuilt here). It sends one
// event packet per event given to it, in the panel's format (shared/notes/facp-packet.md), with
// the current date and time, on its standard output: the start script puts it behind a socat
// pseudo-terminal that FacpListener opens as the panel's serial port. Each packet is 124
// characters ended by CR LF.
//
// Events come one per line from the file named by --events, which is followed like "tail -f"
// (append a line to send an event), or from the command line after "--":
//   TYPE LOCATION CODE [DESCRIPTOR]     e.g.  AL 01:0023 62 Smoke detector lobby
// TYPE is AL, TR, RN, ST, PA, SP, UA or IN; LOCATION is CC:DDDD (circuit:device), "Ckt NN",
// "Grp NNN" or "-"; CODE is the event code (decimal). "RAW text" sends the text as it is (padded
// to 124 characters), to try malformed packets. --node N marks the packets as from network node N.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;

namespace FacpPanel
{
    public static class Program
    {
        private const int PacketLength = 124;
        private static int _sequence;
        private static int _node = -1;

        public static int Main(string[] args)
        {
            string events = null;
            List<string> given = new List<string>();
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--events") events = args[++i];
                else if (args[i] == "--node") _node = int.Parse(args[++i]);
                else if (args[i] == "--") { given.Add(string.Join(" ", args, i + 1, args.Length - i - 1)); break; }
            }
            // The listener's port is the standard input; the panel ignores what comes in and stops
            // when the port is closed.
            Thread input = new Thread(delegate()
            {
                Stream stdin = Console.OpenStandardInput();
                byte[] buffer = new byte[256];
                while (stdin.Read(buffer, 0, buffer.Length) > 0) { }
                Environment.Exit(0);
            });
            input.IsBackground = true;
            input.Start();
            Stream stdout = Console.OpenStandardOutput();
            foreach (string line in given) Send(stdout, line);
            if (events == null) return 0;

            // The file is followed like "tail -f": lines appended to it later are sent as well.
            using (StreamReader reader = new StreamReader(new FileStream(events, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
            {
                while (true)
                {
                    string line = reader.ReadLine();
                    if (line == null) Thread.Sleep(100);
                    else Send(stdout, line);
                }
            }
            return 0;
        }

        private static void Send(Stream port, string line)
        {
            line = line.Trim();
            if (line.Length == 0 || line.StartsWith("#")) return;
            string packet;
            try
            {
                packet = line.StartsWith("RAW ") ? line.Substring(4) : Format(line);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine("FacpPanel: cannot send '{0}': {1}", line, ex.Message);
                return;
            }
            byte[] bytes = Encoding.ASCII.GetBytes(packet.PadRight(PacketLength) + "\r\n");
            port.Write(bytes, 0, bytes.Length);
            port.Flush();
            Console.Error.WriteLine("FacpPanel: sent {0}", packet.TrimEnd());
        }

        /// <summary>
        /// Lays an event out at the packet's fixed offsets.
        /// </summary>
        private static string Format(string line)
        {
            string[] parts = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            string type = parts[0].ToUpperInvariant();
            int rest = 1;
            string location = parts[rest++];
            if (location == "Ckt" || location == "Grp") location += " " + parts[rest++];
            int code = int.Parse(parts[rest++]);
            string descriptor = string.Join(" ", parts, rest, parts.Length - rest);

            if (location == "-") location = "";
            else if (location.StartsWith("Ckt ")) location = "Ckt  " + int.Parse(location.Substring(4)).ToString("00");
            else if (location.StartsWith("Grp ")) location = "Grp " + int.Parse(location.Substring(4)).ToString("000");
            else
            {
                string[] cd = location.Split(':');
                location = int.Parse(cd[0]).ToString("00") + ":" + int.Parse(cd[1]).ToString("0000");
            }

            DateTime now = DateTime.Now;
            _sequence = (_sequence + 1) % 10000;
            StringBuilder sb = new StringBuilder();
            sb.Append(type.PadRight(2).Substring(0, 2)).Append(' ');
            sb.Append(_sequence.ToString("0000")).Append(' ');
            sb.Append(_node >= 0 ? "N" + _node.ToString("000") : "    ").Append(' ');
            sb.Append(location.PadRight(7));
            sb.Append(now.ToString("MM'/'dd'/'yy")).Append("    ");
            sb.Append(now.ToString("HH':'mm':'ss")).Append("  ");
            sb.Append(code.ToString("000"));
            sb.Append(TypeText(type).PadRight(39).Substring(0, 39));
            sb.Append(descriptor.PadRight(40).Substring(0, 40));
            return sb.ToString();
        }

        private static string TypeText(string type)
        {
            switch (type)
            {
                case "AL": return " ALARM";
                case "TR": return " TROUBLE";
                case "RN": return " NORMAL";
                case "ST": return " SYSTEM STARTUP";
                case "PA": return " PREALARM";
                case "SP": return " SUPERVISORY";
                case "UA": return " USER ACTION";
                case "IN": return " INFORMATION";
                default: return "";
            }
        }
    }
}
