/*
 * Grid row that, besides its column values, keeps the source NLog event, the coloring rule and the
 * property dictionary set by LogEventDataTable.
 */
using System.Data;

namespace MelbeLia
{
    public class LogEventDataRow : DataRow
    {
        public NLog.LogEventInfo LogEventInfo;
        public DataGridViewRowColoringRule ColoringRule;
        public SerializableDictionary<object, object> Properties;
        
        private LogEventDataTable _table;

        public LogEventDataRow(DataRowBuilder rowbuilder)
            : base(rowbuilder)
        {
            _table = (LogEventDataTable) base.Table;
        }
    }
}
