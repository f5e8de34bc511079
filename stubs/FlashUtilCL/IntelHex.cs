// Stand-in support: reads and writes Intel HEX files for the programmer-tool stand-ins
// (FlashUtilCL.exe, PK3CMD.exe and its sibling names). Memory is a sparse map of byte address to byte.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace ToolStandIns
{
    static class IntelHex
    {
        public static SortedDictionary<int, byte> Read(string path)
        {
            var memory = new SortedDictionary<int, byte>();
            int upper = 0;
            int lineNumber = 0;
            foreach (string raw in File.ReadAllLines(path))
            {
                lineNumber++;
                string line = raw.Trim();
                if (line.Length == 0) continue;
                if (line[0] != ':' || line.Length < 11 || (line.Length - 1) % 2 != 0)
                    throw new FormatException(string.Format("Line {0}: not an Intel HEX record", lineNumber));
                byte[] b = new byte[(line.Length - 1) / 2];
                for (int i = 0; i < b.Length; i++)
                    b[i] = byte.Parse(line.Substring(1 + 2 * i, 2), NumberStyles.HexNumber);
                int count = b[0];
                if (b.Length != count + 5)
                    throw new FormatException(string.Format("Line {0}: wrong record length", lineNumber));
                int sum = 0;
                foreach (byte x in b) sum += x;
                if ((sum & 0xFF) != 0)
                    throw new FormatException(string.Format("Line {0}: bad checksum", lineNumber));
                int address = (b[1] << 8) | b[2];
                // Record types 3 and 5 match no case, so the start addresses they carry are
                // dropped. Only data records (type 0) go into the map, placed through the type 2
                // or type 4 base in force.
                switch (b[3])
                {
                    case 0:
                        for (int i = 0; i < count; i++) memory[upper + address + i] = b[4 + i];
                        break;
                    case 1:
                        return memory;
                    case 2:
                        upper = ((b[4] << 8) | b[5]) << 4;
                        break;
                    case 4:
                        upper = ((b[4] << 8) | b[5]) << 16;
                        break;
                }
            }
            return memory;
        }

        /// <summary>Writes the given bytes as 16-byte records, with a type-04 record where the upper address changes.</summary>
        public static void Write(string path, SortedDictionary<int, byte> memory)
        {
            var text = new StringBuilder();
            int upper = 0;
            var keys = new List<int>(memory.Keys);
            int k = 0;
            while (k < keys.Count)
            {
                int start = keys[k];
                if ((start >> 16) != upper)
                {
                    upper = start >> 16;
                    AppendRecord(text, 0, 4, new byte[] { (byte)(upper >> 8), (byte)upper });
                }
                var data = new List<byte>();
                while (k < keys.Count && keys[k] == start + data.Count && data.Count < 16 && (keys[k] >> 16) == upper)
                {
                    data.Add(memory[keys[k]]);
                    k++;
                }
                AppendRecord(text, start & 0xFFFF, 0, data.ToArray());
            }
            AppendRecord(text, 0, 1, new byte[0]);
            File.WriteAllText(path, text.ToString());
        }

        static void AppendRecord(StringBuilder text, int address, int type, byte[] data)
        {
            int sum = data.Length + (address >> 8) + (address & 0xFF) + type;
            text.AppendFormat(":{0:X2}{1:X4}{2:X2}", data.Length, address, type);
            foreach (byte x in data)
            {
                text.AppendFormat("{0:X2}", x);
                sum += x;
            }
            text.AppendFormat("{0:X2}\r\n", (-sum) & 0xFF);
        }
    }
}
