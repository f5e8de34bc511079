namespace MelbeLia
{
    public delegate void DataReceivedEventHandler(object sender, DataReceivedEventArgs e);

    /// <summary>
    /// A byte link to a panel (serial, TCP/IP or the dummy); Communication talks through it.
    /// </summary>
    public interface IConnection
    {
        event DataReceivedEventHandler DataReceived;
        string Name { get; set; }
        string ConnectionString { get; set; }
        bool IsOpen { get; }
        bool Open();
        void Close();
        int ReadTimeout { get; set; }
        int WriteTimeout { get; set; }
        int ReadByte();
        long BytesToRead { get; }
        void DiscardInBuffer();
        int Read(byte[] buffer, int offset, int count);
        void Write(byte[] buffer, int offset, int count);
    }
}
