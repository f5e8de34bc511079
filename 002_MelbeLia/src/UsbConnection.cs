/*
 * Wraps a SerialPort as an IConnection with 8 data bits, no parity, one stop bit and no handshake.
 * Incoming data is announced through DataReceived with an empty string, either from the SerialPort
 * event or, under Mono, from a polling thread, so handlers must fetch the bytes themselves with
 * Read or ReadByte. Every opened port is kept in a static list guarded by _lock, so SafeDisconnect
 * can close all of them at once, while Close removes only its own port. Open must be called before
 * reading or writing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using System.IO.Ports;

using System.Windows.Forms;

namespace MelbeLia
{
    public class UsbConnection : IConnection
    {
        SerialPort _serialPort = null;
        int _baud = 0;
        string _portName = null;

        /// <summary>
        /// Shared by all instances. Entries are added in Open and removed in Close or cleared by
        /// SafeDisconnect, always under _lock.
        /// </summary>
        static List<SerialPort> _openPorts = null;

        /// <summary>
        /// List of open COM ports, used to force them closed.
        /// </summary>
        static List<SerialPort> OpenPorts 
        {
            get
            {
                if(_openPorts == null)
                {
                    lock(_lock)
                        _openPorts = new List<SerialPort>();
                }
                return _openPorts;
            }
        }

        public event DataReceivedEventHandler DataReceived;
        string _name = null;

        /// <summary>
        /// Only creates the port and does not open it. Reads and writes time out after 500 ms
        /// unless the timeout properties are changed.
        /// </summary>
        public UsbConnection(string portName, int baud)
        {
            _portName = portName;
            _baud = baud;
            _serialPort = new SerialPort(portName, baud);
            _serialPort.ReadTimeout = 500;
            _serialPort.WriteTimeout = 500;
        }
        #region IConnection Members

        public string Name
        {
            // Falls back to the port name, e.g. "COM3", when no name has been set.
            get { return _name ?? _portName; }
            set { _name = value; }
        }

        string _connectionString;
        public string ConnectionString 
        {
            get { return _connectionString;}
            set { _connectionString = value;}
        }

        public bool IsOpen
        {
            get { return _serialPort.IsOpen; }
        }

        public int ReadTimeout
        {
            get { return _serialPort.ReadTimeout; }
            set { _serialPort.ReadTimeout = value ; }
        }

        public int WriteTimeout
        {
            get { return _serialPort.WriteTimeout; }
            set { _serialPort.WriteTimeout = value; }
        }

        public void DiscardInBuffer()
        {
            _serialPort.DiscardInBuffer();
        }

        /// <summary>
        /// Detaching the handler before reattaching it keeps a single subscription however often
        /// Open is called. An already open port is closed first, so the line settings below take
        /// effect on a fresh open. SerialPort.Open throws if the port cannot be opened.
        /// </summary>
        public bool Open()
        {
                if (_serialPort != null)
                {
                    _serialPort.DataReceived -= _serialPort_DataReceived;
                    if (_serialPort.IsOpen)
                        _serialPort.Close();
                }

                _serialPort.BaudRate = _baud;
                _serialPort.DataBits = 8;
                _serialPort.Parity = Parity.None;
                _serialPort.StopBits = StopBits.One;
                _serialPort.Handshake = Handshake.None;

                _serialPort.DataReceived += _serialPort_DataReceived;

                // Register with serialport fixer
                SerialPortFixer.Execute(_serialPort.PortName);

                _serialPort.Open();
                if (_isMono)
                {
                    // Assigning a new thread to _poller makes the loop condition of any earlier
                    // poller false, so only the newest poller keeps running.
                    _poller = new Thread(PollDataReceived);
                    _poller.IsBackground = true;
                    _poller.Start();
                }
            lock (_lock)
            {
                if (!OpenPorts.Contains(_serialPort))
                    OpenPorts.Add(_serialPort);
            }
            return _serialPort.IsOpen;
        }

 

        void _serialPort_DataReceived(object sender, System.IO.Ports.SerialDataReceivedEventArgs e)
        {
            OnDataReceived("");
        }

        static readonly bool _isMono = Type.GetType("Mono.Runtime") != null;
        Thread _poller;

        /// <summary>
        /// Under Mono, stands in for SerialPort.DataReceived, which Mono never raises, until the
        /// port closes or is opened again: raised whenever bytes are waiting.
        /// </summary>
        void PollDataReceived()
        {
            try
            {
                while (Thread.CurrentThread == _poller && _serialPort.IsOpen)
                {
                    // Checks every 10 ms and raises the event on each pass while bytes remain
                    // unread, so a handler that does not drain the buffer is called again and
                    // again.
                    if (_serialPort.BytesToRead > 0) OnDataReceived("");
                    Thread.Sleep(10);
                }
            }
            catch (Exception)
            {
                // The port was closed while it was being read.
            }
        }

        /// <summary>
        /// Leaves the DataReceived handler attached; Open detaches and reattaches it.
        /// </summary>
        public void Close()
        {
            _serialPort.Close();
            lock (_lock)
            {
                if (OpenPorts.Contains(_serialPort))
                    OpenPorts.Remove(_serialPort);
            }
        }

        /// <summary>
        /// Close all open ports, closed or not.
        /// </summary>
        public static void SafeDisconnect()
        {
            // Holds _lock for the whole loop, so no port can be added or removed while the ports
            // are being closed.
            lock(_lock)
            {
                foreach (SerialPort port in OpenPorts)
                {
                    // Use the serial port fixer to force it closed
                    SerialPortFixer.SafeDisconnect(port);
                }
                OpenPorts.Clear();
            }
        }

        public int ReadByte()
        {
            return _serialPort.ReadByte();
        }

        public long BytesToRead
        {
            get { return _serialPort.BytesToRead; }
        }

        public int Read(byte[] buffer, int offset, int count)
        {
            return _serialPort.Read(buffer, offset, count);
        }

        public void Write(byte[] buffer, int offset, int count)
        {
            _serialPort.Write(buffer, offset, count);
        }

        #endregion

        /// <summary>
        /// Every call in this class passes an empty string, so the event carries no data itself.
        /// </summary>
        void OnDataReceived(string data)
        {
            if(DataReceived != null)
            {
                DataReceived(this, new DataReceivedEventArgs(data));
               
                
            }
        }

        public override string ToString()
        {
            // E.g. port "COM3" at 9600 baud gives "COM3 9600 8N1 None".
            return String.Format("{0} {1} 8N1 None", _portName, _baud);
        }
        #region Locking
        /// <summary>
        /// Static, so every instance and the static members lock on the same object.
        /// </summary>
        static object _lock = new object();
        #endregion
    }
}
