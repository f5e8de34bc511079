/*
 * Stands in for a real IConnection without talking to any device. Open and Close only flip a flag,
 * reads always report zero bytes, and each Write raises DataReceived with an empty string, so a
 * caller waiting for a reply after writing gets one at once.
 */
using MelbeLia;

namespace MelbeLia
{
    /// <summary>
    /// Dummy connection used when debugging.
    /// </summary>
    public class DummyConnection : IConnection
    {
        public event DataReceivedEventHandler DataReceived;
        /// <summary>
        /// The only state kept here: Open sets it, Close clears it, and IsOpen reports it.
        /// </summary>
        bool _isOpen = false;

        public string Name
        {
            get { return "Dummy Connection"; }
            // Assigned names are ignored, so Name always reads back the fixed text.
            set {}
        }

        public string ConnectionString
        {
            get { return ""; }
            set {}
        }

        public bool IsOpen
        {
            get { return _isOpen; }
        }

        public bool Open()
        {
            _isOpen = true;
            return true;
        }

        public void Close()
        {
            _isOpen = false;
        }

        public int ReadTimeout
        {
            get { return 0; }
            set {}
        }

        public int WriteTimeout
        {
            get { return 0; }
            set {}
        }

        public int ReadByte()
        {
            return 0;
        }

        public long BytesToRead
        {
            get { return 0; }
        }


        public void DiscardInBuffer()
        {
        }

        public int Read(byte[] buffer, int offset, int count)
        {
            return 0;
        }

        /// <summary>
        /// The written bytes are discarded, and the event is raised on the caller's thread before
        /// Write returns.
        /// </summary>
        public void Write(byte[] buffer, int offset, int count)
        {
            OnDataReceived("");
        }

        void OnDataReceived(string data)
        {
            // With no handler attached, nothing is raised.
            if (DataReceived != null) { DataReceived(this, new DataReceivedEventArgs(data)); }
        }
    }
}
