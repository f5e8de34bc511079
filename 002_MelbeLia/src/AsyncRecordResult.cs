using System.Windows.Forms;

namespace MelbeLia
{
    /// <summary>
    /// Contains data an asynchronous operation (ie reading an individual record from a panel
    /// over serial) should return after the operation is complete.
    /// </summary>
    public class AsyncRecordResult
    {
        /// <summary>
        /// Gets/sets the address of the record.
        /// </summary>
        public string Address { get; set; }

        /// <summary>
        /// Gets/sets the description of the record.
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Gets/sets the record type.
        /// </summary>
        public RecordType RecordType { get; set; }

        /// <summary>
        /// Gets/sets the record index.
        /// </summary>
        public int RecordIndex { get; set; }

        /// <summary>
        /// Gets/sets whether this record was cancelled by the operator. If true,
        /// Retry is automatically set to DialogResult.Cancel
        /// </summary>
        public bool Cancel
        {
            // Cancel is derived from Retry, so it reads true whenever Retry is
            // DialogResult.Cancel, even when Retry was assigned directly.
            get { return Retry == DialogResult.Cancel; }
            // Assigning false does nothing, so it never clears a cancel; only setting Retry to
            // another value does.
            set { if (value) Retry = DialogResult.Cancel; }
        }

        /// <summary>
        /// Gets/sets the error message for the record.
        /// </summary>
        public string Error { get; set; }

        /// <summary>
        /// Gets/sets a message about this record from the operation.
        /// </summary>
        public string Message { get; set; }

        /// <summary>
        /// Gets/sets what the operator selected to do about the record. This is only used
        /// if there was an error reading the record.
        /// </summary>
        public DialogResult Retry { get; set; }
    }
}
