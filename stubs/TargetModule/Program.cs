// Stand-in for the target module that 006 (CALVEREX Firmware Programmer) talks to over a serial
// port: a C8051F130 bootloader (modules MC, MCC, LCU, NCA) or a DS89C450 loader (UDACT). It keeps
// the target's flash in memory and answers the bootloader commands on stdin/stdout (joined to a
// pseudo-terminal by socat, see stubs/run-with-target.sh):
//   Ctrl-C  banner "<chip> Bootloader/Loader V<x.y>"     C [s e]  CRC-16/ARC over the checkable cells
//   K       erase                                        L / V    load / verify Intel HEX records
//   F       dump all readable memory                     D [s e]  dump a range (default: header)
//   S       start the application (back to the bootloader with Ctrl-C)
// Each record sent after L or V gets exactly one answer character. Lines end with CRLF.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace TargetModule
{
    internal sealed class Target
    {
        private const byte Blank = 0xFF;
        private readonly bool _ds;
        private readonly bool _newLayout;
        private readonly string _banner;
        private readonly byte[] _mem;
        private readonly Stream _out;
        private readonly TextWriter _log;
        private readonly StringBuilder _line = new StringBuilder();
        private char _mode = ' ';       // ' ' commands, 'L' load, 'V' verify, 'S' application running
        private int _upper;             // upper address from the last type-04 record
        private bool _lastWasCR;

        public Target(bool ds, bool newLayout, string version, Stream output, TextWriter log)
        {
            _ds = ds;
            _newLayout = newLayout;
            _banner = ds ? "DS89C450 Loader V" + version : "C8051F130 Bootloader V" + version;
            _mem = new byte[ds ? 0x10000 : 0x40000];
            for (int i = 0; i < _mem.Length; i++) _mem[i] = Blank;
            if (!ds) _mem[0] = 0x02;    // the bootloader's LJMP at the reset vector; 0x0001-0x0002 hold the application's address
            _out = output;
            _log = log;
        }

        // ---- memory map (the same ranges as 006's TargetC8051F130 / TargetDS89C450) ----

        private bool Exists(int a)
        {
            if (_ds) return a >= 0 && a <= 0xFFFF;
            return (a >= 0 && a <= 0x7FFF) || (a >= 0x18000 && a <= 0x1FFFF) ||
                   (a >= 0x28000 && a <= 0x2FFFF) || (a >= 0x38000 && a <= 0x3F3FF);
        }

        private bool ReadOnly(int a)
        {
            if (_ds) return false;
            return a == 0 || (a >= 0xAB && a <= (_newLayout ? 0xB9 : 0xB6));
        }

        private bool Writable(int a) { return Exists(a) && !ReadOnly(a); }

        // Erasable and checkable: everything writable except 0x0001-0x0002.
        private bool Checkable(int a) { return Writable(a) && (_ds || a > 2); }

        // 0x10000-0x17FFF, 0x20000-0x27FFF and 0x30000-0x37FFF are the common area 0x0000-0x7FFF.
        private int Map(int a)
        {
            if (!_ds && a >= 0x10000 && (a & 0xFFFF) < 0x8000) return a & 0x7FFF;
            return a;
        }

        public ushort Crc(int start, int end)
        {
            int crc = 0;
            for (int a = start; a <= end && a < _mem.Length; a++)
            {
                if (!Checkable(a)) continue;
                crc ^= _mem[a];
                for (int b = 0; b < 8; b++) crc = (crc & 1) != 0 ? (crc >> 1) ^ 0xA001 : crc >> 1;
            }
            return (ushort)crc;
        }

        public void Erase()
        {
            for (int a = 0; a < _mem.Length; a++) if (Checkable(a)) _mem[a] = Blank;
        }

        // ---- input ----

        public void Receive(byte b)
        {
            if (b == 3)
            {
                // Ctrl-C: break into the bootloader (also from a running application)
                _mode = ' ';
                _line.Length = 0;
                Write("\r\n" + _banner + " \r\n>");
                return;
            }
            if (b == '\n' && _lastWasCR) { _lastWasCR = false; return; }
            _lastWasCR = b == '\r';
            if (_mode == 'S')
            {
                Write(b == '\r' || b == '\n' ? "\r\n" : ((char)b).ToString());
                return;
            }
            if (b == '\r' || b == '\n')
            {
                string line = _line.ToString();
                _line.Length = 0;
                if (_mode == ' ') { Write("\r\n"); Command(line.Trim()); }
                else if (line.Trim().Length > 0) Record(line.Trim());
                return;
            }
            if (b == 8 || b == 127)
            {
                if (_line.Length > 0) { _line.Length--; if (_mode == ' ') Write("\b \b"); }
                return;
            }
            _line.Append((char)b);
            if (_mode == ' ') Write(((char)b).ToString());     // the bootloader echoes typed commands
        }

        private void Command(string cmd)
        {
            if (_log != null) _log.WriteLine("cmd: " + cmd);
            string[] args = cmd.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            string op = args.Length > 0 ? args[0].ToUpperInvariant() : "";
            int start, end;
            switch (op)
            {
                case "":
                    Write(">");
                    break;
                case "C":
                    if (!Range(args, 0, _mem.Length - 1, out start, out end)) goto default;
                    Write(string.Format("CRC = {0:X4}\r\n>", Crc(start, end)));
                    break;
                case "K":
                    Erase();
                    Write(">");
                    break;
                case "L":
                case "V":
                    _mode = op[0];
                    _upper = 0;
                    break;
                case "F":
                    if (_ds) goto default;
                    Dump(0, 0x3FFFF);
                    break;
                case "D":
                    // a bare D dumps the firmware header: 0x000-0x1FF (C8051F130) or 0x00-0xFF (DS89C450)
                    if (!Range(args, 0, _ds ? 0xFF : 0x1FF, out start, out end)) goto default;
                    Dump(start, end);
                    break;
                case "S":
                    if (_ds) goto default;
                    _mode = 'S';
                    Write(Application() + "\r\n");
                    break;
                default:
                    Write("?\r\n>");
                    break;
            }
        }

        private static bool Range(string[] args, int defStart, int defEnd, out int start, out int end)
        {
            start = defStart;
            end = defEnd;
            if (args.Length == 1) return true;
            return args.Length == 3 &&
                   int.TryParse(args[1], NumberStyles.HexNumber, null, out start) &&
                   int.TryParse(args[2], NumberStyles.HexNumber, null, out end) && start <= end;
        }

        // What the started application prints: the firmware's own header text, if any.
        private string Application()
        {
            var sb = new StringBuilder();
            string best = "";
            for (int a = 0; a <= 0x200 && a < _mem.Length; a++)
            {
                byte c = a < 0x200 ? _mem[Map(a)] : (byte)0;
                if (c >= 0x20 && c < 0x7F) { sb.Append((char)c); continue; }
                if (sb.Length > best.Length) best = sb.ToString();
                sb.Length = 0;
            }
            best = best.Trim();
            return best.Length >= 4 ? best + " running" : "No application";
        }

        private void Dump(int start, int end)
        {
            var sb = new StringBuilder("\r\n");    // a blank line after the echoed command
            int upper = 0;
            for (int a = start; a <= end && a < _mem.Length; a++)
            {
                if (!Exists(a)) continue;
                if ((a >> 16) != upper)
                {
                    upper = a >> 16;
                    sb.Append(HexLine(0, 4, new[] { (byte)(upper >> 8), (byte)upper })).Append("\r\n");
                }
                int n = 0;
                while (n < 16 - (a & 0xF) && a + n <= end && Exists(a + n)) n++;
                var data = new byte[n];
                Array.Copy(_mem, a, data, 0, n);
                sb.Append(HexLine(a & 0xFFFF, 0, data)).Append("\r\n");
                a += n - 1;
            }
            sb.Append(":00000001FF\r\n>\r\n");
            Write(sb.ToString());
        }

        private static string HexLine(int address, int type, byte[] data)
        {
            var sb = new StringBuilder(":");
            int sum = data.Length + (address >> 8) + (address & 0xFF) + type;
            sb.AppendFormat("{0:X2}{1:X4}{2:X2}", data.Length, address, type);
            foreach (byte b in data) { sb.AppendFormat("{0:X2}", b); sum += b; }
            sb.AppendFormat("{0:X2}", (-sum) & 0xFF);
            return sb.ToString();
        }

        // One record of a load (L) or verify (V) stream: exactly one answer character.
        private void Record(string rec)
        {
            char r = Answer(rec);
            if (_log != null) _log.WriteLine(_mode + " " + rec + " -> " + r);
            Write(r.ToString());
            if (rec == ":00000001FF")
            {
                _mode = ' ';
                Write("\r\n>");
            }
        }

        private char Answer(string rec)
        {
            if (rec.Length < 11 || rec[0] != ':' || rec.Length % 2 == 0) return 'H';
            var bytes = new byte[(rec.Length - 1) / 2];
            for (int i = 0; i < bytes.Length; i++)
                if (!byte.TryParse(rec.Substring(1 + 2 * i, 2), NumberStyles.HexNumber, null, out bytes[i])) return 'H';
            int len = bytes[0];
            if (bytes.Length != len + 5) return 'L';
            int sum = 0;
            foreach (byte b in bytes) sum += b;
            if ((sum & 0xFF) != 0) return 'S';
            int address = (bytes[1] << 8) | bytes[2];
            switch (bytes[3])
            {
                case 1:
                    return _ds ? 'G' : 'E';
                case 4:
                    if (_ds) return 'R';
                    if (len != 2) return 'L';
                    _upper = (bytes[4] << 8) | bytes[5];
                    return _upper <= 3 ? (char)('0' + _upper) : 'X';
                case 0:
                    break;
                default:
                    return 'R';
            }
            bool any = false, prot = false;
            for (int i = 0; i < len; i++)
            {
                int a = (_upper << 16) | (address + i);
                if (_ds && address + i > 0xFFFF) return 'A';
                a = Map(a);
                if (!Writable(a)) { prot |= Exists(a); continue; }
                any = true;
                byte d = bytes[4 + i];
                if (_mode == 'V')
                {
                    if (_mem[a] != d) return 'V';
                }
                else if (Checkable(a) && _mem[a] != Blank && _mem[a] != d)
                {
                    return 'P';   // flash: a written cell must be erased before it takes another value
                }
                else
                {
                    _mem[a] = d;
                }
            }
            return any ? 'G' : prot ? 'X' : 'K';
        }

        private void Write(string s)
        {
            byte[] b = Encoding.ASCII.GetBytes(s);
            _out.Write(b, 0, b.Length);
            _out.Flush();
        }

        // ---- start-up image ----

        public void Load(string path)
        {
            int upper = 0;
            foreach (string raw in File.ReadAllLines(path))
            {
                string line = raw.Trim();
                if (!line.StartsWith(":") || line.Length < 11) continue;
                int len = Convert.ToInt32(line.Substring(1, 2), 16);
                int address = Convert.ToInt32(line.Substring(3, 4), 16);
                int type = Convert.ToInt32(line.Substring(7, 2), 16);
                if (type == 4) upper = Convert.ToInt32(line.Substring(9, 4), 16);
                if (type != 0) continue;
                for (int i = 0; i < len; i++)
                {
                    int a = Map((upper << 16) | (address + i));
                    if (Writable(a)) _mem[a] = Convert.ToByte(line.Substring(9 + 2 * i, 2), 16);
                }
            }
        }
    }

    internal static class Program
    {
        private static int Main(string[] args)
        {
            bool ds = false, newLayout = true, verbose = false;
            string version = null, load = null;
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--chip": ds = args[++i].ToUpperInvariant() == "DS89C450"; break;
                    case "--layout": newLayout = args[++i] != "old"; break;
                    case "--version": version = args[++i]; break;
                    case "--load": load = args[++i]; break;
                    case "-v": verbose = true; break;
                    default:
                        Console.Error.WriteLine("usage: TargetModule [--chip C8051F130|DS89C450] [--layout new|old] [--version x.y] [--load file.hex] [-v]");
                        return 2;
                }
            }
            var target = new Target(ds, newLayout, version ?? (ds ? "2.1" : "1.2"),
                                    Console.OpenStandardOutput(), verbose ? Console.Error : null);
            if (load != null) target.Load(load);
            Stream input = Console.OpenStandardInput();
            var buffer = new byte[4096];
            int n;
            while ((n = input.Read(buffer, 0, buffer.Length)) > 0)
                for (int i = 0; i < n; i++) target.Receive(buffer[i]);
            return 0;
        }
    }
}
