// Stand-in for the fire alarm panel's command port (a device, not rebuilt here). It answers the
// binary protocol of MelbeLia's Communication from a panel state it keeps in memory: commands are
// 'Z', code, argument low, argument high, then the 8-bit sum of those four bytes, some followed by
// an extension and its own sum. Replies end with the 8-bit sum of the bytes before it; a command
// it cannot carry out gets NACK 0xAA, a written record ACK 0xA5.
// Served on standard input/output (put it behind a socat pseudo-terminal for UsbConnection) or,
// with --tcp PORT, on 127.0.0.1:PORT (for IpConnection), one client at a time.
// Answered: firmware info (01), record-type table (03), read (04) and write (05) flash record, set
// time (02), reset (3D), passwords (20 with argument 0200), scan (06) and blink (07) a device,
// drift (08), discovery settings (09, a 2-byte extension) and the manual loop scan (4C), which
// reports its progress in 7-byte 'Z' 'E' packets.
// Devices: loop 1 holds devices 1-10, loop 2 devices 1-5 (argument = device << 8 | circuit).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace PanelCommands
{
    public static class Program
    {
        private const byte Sync = 0x5A, Ack = 0xA5, Nack = 0xAA;

        // Firmware 22.20.1, platform 3 (R2), company 2, two-loop panel (byte 8 = 1).
        private static readonly byte[] Firmware = { 22, 20, 1, 3, 2, 0, 0, 0, 1, 0, 0, 0, 0, 0 };
        private static readonly byte[] RecordTypes = { 0x0C, 0x0D, 0x0E, 0x12 };
        private static readonly Dictionary<int, byte[]> Records = new Dictionary<int, byte[]>();
        private static string _passwords = "12345678" + "87654321";
        private static DateTime _clock = DateTime.Now;
        private static int _resets;
        private static readonly Dictionary<int, byte[]> Discovery = new Dictionary<int, byte[]>();

        private static bool DeviceExists(int arg)
        {
            int ckt = arg & 0xFF, dev = arg >> 8;
            return (ckt == 1 && dev >= 1 && dev <= 10) || (ckt == 2 && dev >= 1 && dev <= 5);
        }

        public static int Main(string[] args)
        {
            int tcp = args.Length >= 2 && args[0] == "--tcp" ? int.Parse(args[1]) : 0;
            if (tcp == 0)
            {
                Serve(Console.OpenStandardInput(), Console.OpenStandardOutput());
                return 0;
            }
            var listener = new TcpListener(IPAddress.Loopback, tcp);
            listener.Start();
            Console.Error.WriteLine("PanelCommands: listening on 127.0.0.1:{0}", tcp);
            while (true)
            {
                using (TcpClient client = listener.AcceptTcpClient())
                {
                    NetworkStream stream = client.GetStream();
                    try { Serve(stream, stream); }
                    catch (IOException) { }
                }
            }
        }

        private static void Serve(Stream input, Stream output)
        {
            byte[] header = new byte[5];
            while (ReadExactly(input, header, 5))
            {
                if (header[0] != Sync || Sum(header, 0, 4) != header[4])
                {
                    Reply(output, Nack);
                    continue;
                }
                byte code = header[1];
                int arg = header[2] | header[3] << 8;
                byte[] reply;
                switch (code)
                {
                    case 0x01:
                        reply = WithSum(Firmware);
                        break;
                    case 0x03:
                        reply = RecordTypeTable();
                        break;
                    case 0x04:
                        byte[] type = new byte[2];
                        ReadExactly(input, type, 2);
                        reply = ReadRecord(type[0], arg);
                        break;
                    case 0x05:
                        byte[] data = new byte[68];
                        ReadExactly(input, data, 68);
                        reply = new[] { WriteRecord(data, arg) };
                        break;
                    case 0x02:
                        byte[] time = new byte[6];
                        ReadExactly(input, time, 6);
                        reply = new[] { SetTime(time) };
                        break;
                    case 0x3D:
                        _resets++;
                        reply = new[] { Sync };
                        break;
                    case 0x06:
                    case 0x07:
                    case 0x08:
                        reply = DeviceReply(code, arg);
                        break;
                    case 0x09:
                        byte[] settings = new byte[3];
                        ReadExactly(input, settings, 3);
                        reply = DiscoveryReply(arg, settings);
                        break;
                    case 0x4C:
                        Reply(output, Sync);
                        for (int progress = 25; progress <= 100; progress += 25)
                        {
                            Thread.Sleep(300);
                            Reply(output, WithSum(new byte[] { Sync, (byte)'E', (byte)arg, (byte)progress, 0, 0 }));
                        }
                        continue;
                    case 0x20:
                        reply = arg == 0x0200 ? WithSum(Encoding.ASCII.GetBytes(_passwords)) : new[] { Nack };
                        break;
                    default:
                        reply = new[] { Nack };
                        break;
                }
                Console.Error.WriteLine("PanelCommands: command {0:X2} {1:X4} -> {2} bytes", code, arg, reply.Length);
                Reply(output, reply);
            }
        }

        /// <summary>
        /// A 5-byte 'Z' header whose third byte gives the length of the rest: circuit, device,
        /// device type, analog value (scan), LED on (blink) or drift (drift), and the sum. A drift
        /// request for a missing device gets a header announcing no data; the others a NACK.
        /// </summary>
        private static byte[] DeviceReply(byte code, int arg)
        {
            bool exists = DeviceExists(arg);
            if (!exists && code != 0x08) return new[] { Nack };
            byte[] rest = exists ? WithSum(new byte[] { (byte)(arg & 0xFF), (byte)(arg >> 8), 0x21, code == 0x06 ? (byte)52 : code == 0x07 ? (byte)1 : (byte)(10 + (arg >> 8)) }) : new byte[0];
            return WithSum(new byte[] { Sync, code, (byte)rest.Length, 0 }).Concat(rest).ToArray();
        }

        /// <summary>
        /// Stores the discovery setting and drift recalculation flag and echoes them in a 7-byte
        /// reply.
        /// </summary>
        private static byte[] DiscoveryReply(int arg, byte[] settings)
        {
            if (!DeviceExists(arg) || Sum(settings, 0, 2) != settings[2]) return new[] { Nack };
            Discovery[arg] = new[] { settings[0], settings[1] };
            return WithSum(new byte[] { Sync, 0x09, (byte)(arg & 0xFF), (byte)(arg >> 8), settings[0], settings[1] });
        }

        /// <summary>
        /// The first byte gives the packet's size as (n + 1) * 2, then the record type codes, zero
        /// padding and the sum.
        /// </summary>
        private static byte[] RecordTypeTable()
        {
            int length = (RecordTypes.Length + 2 + 1) / 2 * 2;
            byte[] table = new byte[length - 1];
            table[0] = (byte)(length / 2 - 1);
            RecordTypes.CopyTo(table, 1);
            return WithSum(table);
        }

        /// <summary>
        /// 67 bytes (the record's type first, then its data) and the sum; an unknown type is
        /// refused.
        /// </summary>
        private static byte[] ReadRecord(byte type, int index)
        {
            if (!RecordTypes.Contains(type)) return new[] { Nack };
            byte[] record;
            if (!Records.TryGetValue(type << 16 | index, out record))
            {
                record = new byte[67];
                record[0] = type;
                Encoding.ASCII.GetBytes(string.Format("Record {0:X2}-{1}", type, index)).CopyTo(record, 1);
            }
            return WithSum(record);
        }

        private static byte WriteRecord(byte[] data, int index)
        {
            if (Sum(data, 0, 67) != data[67] || !RecordTypes.Contains(data[0])) return Nack;
            Records[data[0] << 16 | index] = data.Take(67).ToArray();
            return Ack;
        }

        /// <summary>
        /// Year, month, day, hour and minute in BCD, then their sum.
        /// </summary>
        private static byte SetTime(byte[] bcd)
        {
            if (Sum(bcd, 0, 5) != bcd[5]) return Nack;
            Func<byte, int> num = b => (b >> 4) * 10 + (b & 0x0F);
            try
            {
                _clock = new DateTime(2000 + num(bcd[0]), num(bcd[1]), num(bcd[2]), num(bcd[3]), num(bcd[4]), 0);
            }
            catch (ArgumentOutOfRangeException)
            {
                return Nack;
            }
            Console.Error.WriteLine("PanelCommands: clock set to {0:yyyy-MM-dd HH:mm}", _clock);
            return Sync;
        }

        private static byte[] WithSum(byte[] data)
        {
            byte[] packet = new byte[data.Length + 1];
            data.CopyTo(packet, 0);
            packet[data.Length] = Sum(data, 0, data.Length);
            return packet;
        }

        private static byte Sum(byte[] data, int offset, int count)
        {
            byte sum = 0;
            for (int i = offset; i < offset + count; i++) sum += data[i];
            return sum;
        }

        private static void Reply(Stream output, params byte[] reply)
        {
            output.Write(reply, 0, reply.Length);
            output.Flush();
        }

        private static bool ReadExactly(Stream input, byte[] buffer, int count)
        {
            int read = 0;
            while (read < count)
            {
                int n = input.Read(buffer, read, count - read);
                if (n <= 0) return false;
                read += n;
            }
            return true;
        }
    }
}
