// Stand-in for the Microchip/embedinc PIC programmer command-line tools (PK3CMD.exe, PK2CMD.exe, ICD3CMD.exe,
// pic_prog.exe: one program copied under each name). Command line: [-B] [-V5] -P<part> -F<hex> <ops> [-L|-H]
// with ops -E (erase), -M (program the -F file), -Y (verify against it), -GF<file> (read to an Intel HEX file).
// The target's memory is kept in an Intel HEX state file: PICTOOL_STATE (default: <temp>/pictool-device.hex).
// PICTOOL_TOOL=none simulates a programmer that is not connected; PICTOOL_SILENT_MS=n stays silent n ms first.
// Exit codes: 0 success, 1 invalid argument, 2 communication failed, 3 verify failed, 5 invalid device.
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;

namespace ToolStandIns
{
    static class PicTool
    {
        // Part -> program memory size in words (14-bit parts, 2 bytes a word) or bytes (18F parts).
        static readonly Dictionary<string, int> Parts14 = new Dictionary<string, int>
        {
            { "16F73", 4096 }, { "16F84A", 1024 }, { "16F628A", 2048 }, { "16F716", 2048 }, { "16F877A", 8192 },
            { "16F882", 2048 }, { "16F883", 4096 }, { "16F884", 4096 }, { "16F886", 8192 }, { "16F887", 8192 },
        };
        static readonly Dictionary<string, int> Parts16 = new Dictionary<string, int>
        {
            { "18F2458", 24576 }, { "18F4550", 32768 },
        };
        const int ConfigWordByteAddress = 0x2007 * 2;

        static int Main(string[] args)
        {
            string exe = Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().Location);
            string tool;
            switch (exe.ToUpperInvariant())
            {
                case "PK2CMD": tool = "PICkit 2"; break;
                case "ICD3CMD": tool = "MPLAB ICD 3"; break;
                case "PIC_PROG": tool = "USBProg"; break;
                default: tool = "PICkit 3"; break;
            }
            int silent;
            if (int.TryParse(Environment.GetEnvironmentVariable("PICTOOL_SILENT_MS"), out silent)) Thread.Sleep(silent);
            Console.WriteLine("{0} command-line utility (stand-in)", exe);

            string part = null, hexPath = null, readPath = null, reset = null;
            bool erase = false, program = false, verify = false, power = false;
            // Only the options listed below are understood, each as one whole argument, so any
            // other switch the real command-line tools accept ends here with exit code 1.
            foreach (string arg in args)
            {
                string a = arg.ToUpperInvariant();
                if (a == "") continue;
                else if (a == "-B") { }
                else if (a == "-V5") power = true;
                else if (a.StartsWith("-P")) part = a.Substring(2).Replace("PIC", "");
                else if (a.StartsWith("-F")) hexPath = arg.Substring(2);
                else if (a.StartsWith("-GF")) readPath = arg.Substring(3);
                else if (a == "-E") erase = true;
                else if (a == "-M") program = true;
                else if (a == "-Y") verify = true;
                else if (a == "-H" || a == "-L") reset = a;
                else return Fail(1, "Invalid command line argument: " + arg);
            }
            if (string.IsNullOrEmpty(part)) return Fail(1, "No device given (-P<part>).");
            if (!erase && !program && !verify && readPath == null && reset == null) return Fail(1, "No operation given.");
            if (Environment.GetEnvironmentVariable("PICTOOL_TOOL") == "none")
            {
                Console.WriteLine("No {0} Connected.", tool);
                return 2;
            }
            // Only the twelve parts in the two tables are known, so any other part ends with exit
            // code 5 and "Invalid Device", even one the real programmers support.
            bool bits14 = Parts14.ContainsKey(part);
            if (!bits14 && !Parts16.ContainsKey(part))
            {
                Console.WriteLine("Invalid Device: PIC{0} is not supported by the {1}.", part, tool);
                return 5;
            }
            int programBytes = bits14 ? Parts14[part] * 2 : Parts16[part];
            Console.WriteLine("Device: PIC{0}", part);
            if (power) Console.WriteLine("Target powered at 5.0V.");

            SortedDictionary<int, byte> file = null;
            if (program || verify)
            {
                if (string.IsNullOrEmpty(hexPath) || !File.Exists(hexPath)) return Fail(1, "Cannot open hex file: " + hexPath);
                try { file = IntelHex.Read(hexPath); }
                catch (FormatException ex) { return Fail(1, hexPath + ": " + ex.Message); }
            }
            string statePath = Environment.GetEnvironmentVariable("PICTOOL_STATE");
            if (string.IsNullOrEmpty(statePath)) statePath = Path.Combine(Path.GetTempPath(), "pictool-device.hex");
            var device = File.Exists(statePath) ? IntelHex.Read(statePath) : new SortedDictionary<int, byte>();
            Func<int, byte> blank = address => (byte)(bits14 && address % 2 == 1 ? 0x3F : 0xFF);
            Func<int, byte> read = address => { byte b; return device.TryGetValue(address, out b) ? b : blank(address); };

            if (erase)
            {
                device.Clear();
                Console.WriteLine("Erasing Device...");
                Console.WriteLine("Erase Succeeded");
            }
            if (program)
            {
                Console.WriteLine("Programming...");
                // Flash cells only change bits from 1 to 0 until the next erase.
                foreach (var cell in file) device[cell.Key] = (byte)(read(cell.Key) & cell.Value);
                Console.WriteLine("Program Succeeded");
            }
            IntelHex.Write(statePath, device);
            if (verify)
            {
                Console.WriteLine("Verifying...");
                foreach (var cell in file)
                {
                    if (read(cell.Key) != cell.Value)
                    {
                        Console.WriteLine("Verify Failed at address 0x{0:X4}: read 0x{1:X2}, expected 0x{2:X2}", bits14 ? cell.Key / 2 : cell.Key, read(cell.Key), cell.Value);
                        return 3;
                    }
                }
                Console.WriteLine("Verify Succeeded");
            }
            if (readPath != null)
            {
                Console.WriteLine("Reading Device...");
                var image = new SortedDictionary<int, byte>();
                for (int address = 0; address < programBytes; address++) image[address] = read(address);
                if (bits14)
                {
                    image[ConfigWordByteAddress] = read(ConfigWordByteAddress);
                    image[ConfigWordByteAddress + 1] = read(ConfigWordByteAddress + 1);
                }
                foreach (var cell in device) image[cell.Key] = cell.Value;
                try { IntelHex.Write(readPath, image); }
                catch (Exception ex) { return Fail(1, "Cannot write " + readPath + ": " + ex.Message); }
                Console.WriteLine("Read successfully to {0}", readPath);
            }
            if (reset == "-H") Console.WriteLine("Target held in reset.");
            if (reset == "-L") Console.WriteLine("Target released from reset.");
            Console.WriteLine("Operation Succeeded");
            return 0;
        }

        static int Fail(int exitCode, string message)
        {
            Console.Error.WriteLine(message);
            return exitCode;
        }
    }
}
