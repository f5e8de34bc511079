/*
 * Defines the panel protocol vocabulary as shared static data: framing byte constants, a set of
 * Command instances that pair an opcode with a name and an expected length or length range, record
 * category codes, and a table of circuit numbers to module names. It also holds small helpers for
 * BCD conversion and trimming. The Command objects are created once as public static fields and
 * read by callers; nothing here sends or parses data.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace MelbeLia
{
    public class Command
    {
        public const byte SyncByte = 0x5A;
        public const byte PanelACK = 0xA5;
        public const byte PanelNACK = 0xAA;
        /// <summary>
        /// Leaves Length, MinLength and MaxLength at zero, so commands built this way carry no
        /// length rule.
        /// </summary>
        public Command(byte code, string name)
        {
            Name = name;
            Code = code;
        }

        /// <summary>
        /// Fixed-length form; MinLength and MaxLength stay zero.
        /// </summary>
        public Command(byte code, string name, int length)
        {
            Name = name;
            Code = code;
            Length = length;
        }

        /// <summary>
        /// Range form for variable-length replies; Length stays zero, so callers must check
        /// MinLength and MaxLength instead. GetRecordTypeTable uses 0 to 40.
        /// </summary>
        public Command(byte code, string name, int minLength, int maxLength)
        {
            Name = name;
            Code = code;
            MinLength = minLength;
            MaxLength = maxLength;
        }

        /// <summary>
        /// These are public mutable fields, and the static Command instances below are shared
        /// objects, so changing a field on one changes it for every user.
        /// </summary>
        public string Name;
        public byte Code;
        public int Length;
        public int MinLength;
        public int MaxLength;

        public static Command GetRecordTypeTable = new Command(0x03, "GetRecordTypeTable", 0, 40);
        public static Command ScanDevice = new Command(0x06, "ScanDevice");
        public static Command BlinkDevice = new Command(0x07, "BlinkDevice");
        public static Command GetDrift = new Command(0x08, "GetDrift");
        // 17 total - 8 + 8 + 1
        public static Command GetSystemInfo = new Command(0x20, "GetSystemInfo", 17);
        // 15 total
        public static Command GetFirmwareInfo = new Command(0x01, "GetFirmwareInfo", 15);

        public static Command GetSetDiscParams = new Command(0x09, "GetSetDiscParams");

        // 68 total - 1 + 2 + 64 + 1
        public static Command ReadFlashRecord = new Command(0x04, "ReadFlashRecord", 68);

        /// <summary>
        /// Record category codes whose Description attributes give display text; All has no
        /// attribute, so a description lookup on it finds none.
        /// </summary>
        public enum Categories
        {
            All = 0x0B,
            [System.ComponentModel.Description("System Settings")]
            System_Settings = 0x0C,
            [System.ComponentModel.Description("Groups")]
            Groups = 0x0D,
            [System.ComponentModel.Description("Zones")]
            LDV = 0x0E,
            [System.ComponentModel.Description("LDV Points")]
            LDVPoints = 0x0F,
            [System.ComponentModel.Description("Releasing")]
            Release = 0x10,
            [System.ComponentModel.Description("MCC")]
            MCC = 0x11,
            [System.ComponentModel.Description("LC")]
            LC = 0x12,
            [System.ComponentModel.Description("CM")]
            CM = 0x13,
            [System.ComponentModel.Description("SRM")]
            SRM = 0x14,
            [System.ComponentModel.Description("Network Groups")]
            NetworkGroups = 0x15
        }
        // 17 total - 1 + 2 + 14
        public static Command WriteFlashRecord = new Command(0x05, "WriteFlashRecord", 17);
        public static Command SetTime = new Command(0x02, "SetTime");

        public const ushort SubGetPassword = 0x0200;
        public static Command Reset = new Command(0x3D, "Reset");

        public const byte GetLiveCommand_length = 9;

        /// <summary>
        /// Returns the record type's IconNumber unchanged; a null recordType throws
        /// NullReferenceException.
        /// </summary>
        public static int GetIconIndexForRecordType(RecordType recordType)
        {
            return recordType.IconNumber;
        }

        /// <summary>
        /// Keys 9 to 16 and anything above 53 are absent, so indexing with them throws
        /// KeyNotFoundException; TryGetValue avoids that.
        /// </summary>
        public static Dictionary<int, string> Ckt2Module = new Dictionary<int, string>()
        {
            { 0, "Undefined" },

            { 1, "LC 1 Loop 1" },
            { 2, "LC 1 Loop 2" },
            { 3, "LC 2 Loop 3" },
            { 4, "LC 2 Loop 4" },
            { 5, "LC 3 Loop 5" },
            { 6, "LC 3 Loop 6" },
            { 7, "LC 4 Loop 7" },
            { 8, "LC 4 Loop 8" },

            { 17, "MCC" },

            { 18, "CM 1" },
            { 19, "CM 2" },
            { 20, "CM 3" },
            { 21, "CM 4" },
            { 22, "CM 5" },
            { 23, "CM 6" },

            { 24, "UDACT" },

            { 25, "SRM 1" },
            { 26, "SRM 2" },
            { 27, "SRM 3" },
            { 28, "SRM 4" },
            { 29, "SRM 5" },
            { 30, "SRM 6" },

            { 31, "LDV 1" },
            { 32, "LDV 2" },
            { 33, "LDV 3" },
            { 34, "LDV 4" },

            { 35, "PDC 1" },
            { 36, "PDC 2" },
            { 37, "PDC 3" },
            { 38, "PDC 4" },
            { 39, "PDC 5" },
            { 40, "PDC 6" },
            { 41, "PDC 7" },
            { 42, "PDC 8" },
            { 43, "PDC 9" },
            { 44, "PDC 10" },
            { 45, "PDC 11" },
            { 46, "PDC 12" },
            { 47, "PDC 13" },
            { 48, "PDC 14" },
            { 49, "PDC 15" },
            { 50, "PDC 16" },

            { 51, "NW" },
            { 52, "PC" },
            { 53, "COMM" }
        };

        public static Command ManualLoopScan = new Command(0x4C, "ManualLoopScan");
        

        /// <summary>
        /// Holds a space and the NUL character, so Trim with this array strips both padding spaces
        /// and zero bytes from fixed-width text.
        /// </summary>
        public static char[] TrimChar = new char[]
        {
            ' ',
            (char)0
        };

        /// <summary>
        /// Puts the tens in the high nibble and the units in the low nibble. Example: 45 gives 4 *
        /// 0x10 + 5 = 0x45. Only 0 to 99 give valid BCD; 123 yields 12 * 0x10 + 3 = 0xC3.
        /// </summary>
        public static byte Num2BCD(byte num)
        {
            return (byte)((num / 10) * 0x10 + (num % 10));
        }
    }
}
