using System.Collections.Generic;

namespace MelbeLia
{
    /// <summary>
    /// A kind of flash record in the panel, known by the code the panel gives it in its record
    /// type table. One instance stands for each code.
    /// </summary>
    public class RecordType
    {
        private static readonly Dictionary<byte, RecordType> _types = new Dictionary<byte, RecordType>();

        private RecordType(byte code)
        {
            Code = code;
            IconNumber = code;
        }

        public byte Code { get; private set; }

        /// <summary>
        /// Index of the record's icon in the record icon list.
        /// </summary>
        public int IconNumber { get; private set; }

        public static RecordType Get(byte code)
        {
            lock (_types)
            {
                RecordType type;
                if (!_types.TryGetValue(code, out type))
                    _types[code] = type = new RecordType(code);
                return type;
            }
        }

        public override string ToString()
        {
            return string.Format("record type {0}", Code);
        }
    }
}
