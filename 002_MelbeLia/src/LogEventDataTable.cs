/*
 * DataTable that holds NLog events for the grid log view. The constructor derives columns from
 * LogEventInfo by reflection, and Add fills one LogEventDataRow per event, moving the "stack" or
 * "exception-stack" text that Log attaches into the StackTrace column. The row overrides make
 * every row a LogEventDataRow that carries the original event and its coloring rule. The typed
 * indexer reads rows back by position.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Text;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using ELLARIO.Utility;
using NLog;

namespace MelbeLia
{
    /// <summary>
    /// Columns are built from LogEventInfo's public properties by reflection, so they follow the
    /// NLog build in use. Level, StackTrace, TimeStamp and Exception are stored as text, and
    /// Properties as a dictionary. The listed names get no column; any other property gets a
    /// column of its own type.
    /// </summary>
    [Serializable]
    [XmlRootAttribute("LogEvent")]
    public class LogEventDataTable : DataTable
    {
        /// <summary>
        /// Hides DataTable.ReadXml(XmlReader) with an empty body: calls through a LogEventDataTable
        /// reference read nothing, while calls through a DataTable reference reach the base method.
        /// WriteXml below works the same way.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
        }

        public void WriteXml(XmlWriter writer)
        {
        }

        public LogEventDataTable()
        {
            // The instance only supplies its runtime type; no property values are read here.
            LogEventInfo ev = new LogEventInfo();
            foreach (PropertyInfo pi in ev.GetType().GetProperties())
            {
                switch (pi.Name)
                {
                    case "Level":
                        Columns.Add(pi.Name, typeof (string));
                        break;

                    case "StackTrace":
                        Columns.Add(pi.Name, typeof (string));
                        break;

                    case "TimeStamp":
                        Columns.Add(pi.Name, typeof (string));
                        break;

                    // Kept as text, because the XML export cannot write an exception object.
                    case "Exception":
                        Columns.Add(pi.Name, typeof (string));
                        break;

                    case "FormatProvider":
                        break;

                    case "Properties":
                        Columns.Add(pi.Name, typeof (SerializableDictionary<object, object>));
                        break;

                    case "Context":
                        break;

                    case "Message":
                        break;

                    case "Parameters":
                        break;

                    case "HasStackTrace":
                        break;

                    case "UserStackFrame":
                        break;

                    case "UserStackFrameNumber":
                        break;

                    case "LoggerName":
                        break;

                    case "LoggerShortName":
                        break;

                    // NLog 4 adds a delegate and a parameter list, which the XML export cannot
                    // write.
                    case "MessageFormatter":
                        break;

                    case "MessageTemplateParameters":
                        break;

                    default:
                        Columns.Add(pi.Name, pi.PropertyType);
                        break;
                }
            }
        }

        public void Add(LogEventInfo logEvent, DataGridViewRowColoringRule rule)
        {
            LogEventDataRow row = (LogEventDataRow) NewRow();

            try
            {
                row.LogEventInfo = logEvent;
                row.ColoringRule = rule;

                foreach (PropertyInfo pi in logEvent.GetType().GetProperties())
                {
                    // Only properties that got a column are copied, so the names skipped in the
                    // constructor are never written.
                    if (!Columns.Contains(pi.Name)) continue;
                    switch (pi.Name)
                    {
                        // StackTrace is filled by AddProperties from the logged stack text, not
                        // from the event's own property.
                        case "StackTrace":
                            break;
                        case "Properties":
                            AddProperties(row, logEvent);
                            break;
                        case "Level":
                            row[pi.Name] = pi.GetValue(logEvent, null).ToString();
                            break;
                        case "Exception":
                            // Convert.ToString stores an empty string for a null exception and the
                            // exception's ToString text otherwise.
                            row[pi.Name] = Convert.ToString(pi.GetValue(logEvent, null));
                            break;
                        case "TimeStamp":
                            DateTime timestamp = (DateTime) pi.GetValue(logEvent, null);
                            // Stored as text with millisecond precision in a year-first form that
                            // sorts correctly as a string.
                            row[pi.Name] = timestamp.ToString("yyyy-MM-dd HH:mm:ss.fff");
                            break;

                        default:
                            row[pi.Name] = pi.GetValue(logEvent, null);
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("An error occurred adding an event to the grid.", ex);
            }
            finally
            {
                // The row is added even when filling it threw, so the table keeps a partly filled
                // row while the wrapped InvalidOperationException reaches the caller.
                Rows.Add(row);
            }
        }

        /// <summary>
        /// Copies every event property except "stack" and "exception-stack" into a new dictionary
        /// for the Properties column; those two are written to StackTrace as text, and if both
        /// exist the one met last wins.
        /// </summary>
        public void AddProperties(LogEventDataRow row, LogEventInfo logEvent)
        {
            SerializableDictionary<object, object> newProps = new SerializableDictionary<object, object>();
            foreach (KeyValuePair<object, object> entry in logEvent.Properties)
            {
                string strKey = Convert.ToString(entry.Key);

                if (strKey == "exception-stack" || strKey == "stack")
                {
                    row["StackTrace"] = entry.Value.ToString();
                    continue;
                }

                newProps.Add(entry.Key, entry.Value);
            }

            row["Properties"] = newProps;

            StringBuilder sb = new StringBuilder();

            foreach (KeyValuePair<object, object> entry in logEvent.Properties)
            {
                sb.AppendLine(string.Format("{0}: {1}", entry.Key, entry.Value));
            }
        }

        /// <summary>
        /// This override and GetRowType make NewRow create a LogEventDataRow, which the cast in Add
        /// relies on.
        /// </summary>
        protected override DataRow NewRowFromBuilder(DataRowBuilder builder)
        {
            return new LogEventDataRow(builder);
        }

        protected override Type GetRowType()
        {
            return typeof (LogEventDataRow);
        }

        public LogEventDataRow this[int index]
        {
            get
            {
                // Valid indexes run from 0 to Rows.Count - 1; with 3 rows, index 3 or -1 throws
                // ArgumentOutOfRangeException.
                if (index >= 0 & index <= Rows.Count - 1)
                {
                    return (LogEventDataRow) Rows[index];
                }
                else throw new ArgumentOutOfRangeException("Index '", index, "' isn't in your " + TableName + " table.");
            }
        }
    }
}
