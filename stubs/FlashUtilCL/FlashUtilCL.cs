// Stand-in for the SiLabs command-line flash utility (FlashUtilCL.exe), which drives a USB debug adapter.
// The target's flash is kept in an Intel HEX state file: FLASHUTIL_STATE (default: <temp>/FlashUtilCL-device.hex).
// FLASHUTIL_ADAPTER=none simulates a missing debug adapter.
using System;
using System.Collections.Generic;
using System.IO;

namespace ToolStandIns
{
    static class FlashUtilCL
    {
        // Must equal CALVEREX.FirmwareProgrammer.ShellCommand.UnknownCommandExitCode.
        const int UnknownCommandExitCode = 1;
        const int FailureExitCode = 1;

        static int Main(string[] args)
        {
            if (args.Length == 0 || Array.IndexOf(new[] { "flasheraseusb", "downloadusb", "verifyusb" }, args[0].ToLowerInvariant()) < 0)
            {
                Console.WriteLine("FlashUtilCL Version 3.40 (stand-in)");
                Console.WriteLine();
                Console.WriteLine("Usage: FlashUtilCL flasheraseusb \"<config>\" <usb address>");
                Console.WriteLine("       FlashUtilCL downloadusb [-B<bank>] \"<hex file>\" \"<config>\" \"<cpu>\" <usb address>");
                Console.WriteLine("       FlashUtilCL verifyusb [-B<bank>] \"<hex file>\" \"<config>\" <usb address>");
                return UnknownCommandExitCode;
            }
            if (Environment.GetEnvironmentVariable("FLASHUTIL_ADAPTER") == "none")
                return Fail("No USB Debug Adapter connected.");

            string command = args[0].ToLowerInvariant();
            int i = 1;
            int bank = 0;
            if (i < args.Length && args[i].StartsWith("-B"))
            {
                if (!int.TryParse(args[i].Substring(2), out bank) || bank < 0 || bank > 3) return Fail("Invalid bank: " + args[i]);
                i++;
            }
            string statePath = Environment.GetEnvironmentVariable("FLASHUTIL_STATE");
            if (string.IsNullOrEmpty(statePath)) statePath = Path.Combine(Path.GetTempPath(), "FlashUtilCL-device.hex");
            var device = File.Exists(statePath) ? IntelHex.Read(statePath) : new SortedDictionary<int, byte>();

            if (command == "flasheraseusb")
            {
                device.Clear();
                IntelHex.Write(statePath, device);
                Console.WriteLine("Flash erased.");
                return 0;
            }

            if (i >= args.Length || args[i] == "") return Fail("No HEX file given.");
            string hexPath = args[i];
            if (hexPath.Contains("-")) return Fail("Cannot parse path: " + hexPath);
            if (!File.Exists(hexPath)) return Fail("File not found: " + hexPath);
            SortedDictionary<int, byte> file;
            try { file = IntelHex.Read(hexPath); }
            catch (FormatException ex) { return Fail(hexPath + ": " + ex.Message); }

            int count = 0;
            foreach (var cell in file)
            {
                if ((cell.Key >> 16) != bank) continue;
                count++;
                byte old;
                bool written = device.TryGetValue(cell.Key, out old);
                if (command == "downloadusb")
                {
                    if (written && old != cell.Value)
                        return Fail(string.Format("Flash write failed at 0x{0:X5}: location not erased.", cell.Key));
                    if (cell.Value != 0xFF) device[cell.Key] = cell.Value;
                }
                else if ((written ? old : (byte)0xFF) != cell.Value)
                {
                    return Fail(string.Format("Verify failed at 0x{0:X5}: read 0x{1:X2}, expected 0x{2:X2}.", cell.Key, written ? old : 0xFF, cell.Value));
                }
            }
            if (command == "downloadusb")
            {
                IntelHex.Write(statePath, device);
                Console.WriteLine("Bank {0}: {1} bytes downloaded.", bank, count);
            }
            else
            {
                Console.WriteLine("Bank {0}: {1} bytes verified.", bank, count);
            }
            return 0;
        }

        static int Fail(string message)
        {
            Console.Error.WriteLine(message);
            return FailureExitCode;
        }
    }
}
