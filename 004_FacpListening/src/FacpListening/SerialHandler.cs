using System;
using System.Collections.Generic;
using System.Threading;
using MelbeLia;

namespace FacpListening
{
    /// <summary>
    /// Reads the panel's event output from a serial port. Each packet is one line (ended by CR
    /// and/or LF) of at least PacketLength characters; it is put in BufferData and PacketReady is
    /// raised on the receive thread. The next packet waits until the listener calls ResetState.
    /// </summary>
    public class SerialHandler
    {
        public const int BaudRate = 9600;
        public const int PacketLength = 124;

        private readonly IConnection _connection;
        private readonly ManualResetEvent _ready = new ManualResetEvent(true);
        private volatile bool _running;

        public event EventHandler PacketReady;

        public SerialHandler(string portName)
            : this(new UsbConnection(portName, BaudRate))
        {
        }

        public SerialHandler(IConnection connection)
        {
            _connection = connection;
        }

        public byte[] BufferData { get; private set; }

        public string PortName
        {
            get { return _connection.Name; }
        }

        public bool IsOpen
        {
            get { return _connection.IsOpen; }
        }

        public bool Open()
        {
            if (!_connection.Open()) return false;
            _running = true;
            Thread thread = new Thread(Receive);
            thread.IsBackground = true;
            thread.Name = "Panel events";
            thread.Start();
            return true;
        }

        public void Close()
        {
            _running = false;
            _ready.Set();
            _connection.Close();
        }

        /// <summary>
        /// Lets the next packet in once the listener is done with BufferData.
        /// </summary>
        public void ResetState()
        {
            _ready.Set();
        }

        /// <summary>
        /// Polls for bytes, because Mono never raises the serial port's DataReceived event.
        /// </summary>
        private void Receive()
        {
            List<byte> line = new List<byte>();
            while (_running)
            {
                try
                {
                    if (_connection.BytesToRead == 0)
                    {
                        Thread.Sleep(20);
                        continue;
                    }
                    int b = _connection.ReadByte();
                    if (b == '\r' || b == '\n')
                    {
                        if (line.Count > 0) Frame(line.ToArray());
                        line.Clear();
                    }
                    else if (b >= 0)
                    {
                        line.Add((byte)b);
                    }
                }
                catch (Exception ex)
                {
                    if (!_running) return;
                    Log.WarnException("Reading the panel's port failed.", ex);
                    Thread.Sleep(500);
                }
            }
        }

        private void Frame(byte[] packet)
        {
            if (packet.Length < PacketLength)
            {
                Log.Warn("A packet of {0} characters was dropped: {1}", packet.Length, Hex.BytesToAscii(packet));
                return;
            }
            _ready.WaitOne();
            if (!_running) return;
            _ready.Reset();
            BufferData = packet;
            if (PacketReady != null) PacketReady(this, EventArgs.Empty);
        }
    }
}
