/*
 * Adapts a TCP socket to IConnection. Open connects a TcpClient and starts a background thread
 * that copies each received chunk into an in-memory ProducerConsumerStream, then raises
 * DataReceived with that chunk as code-page-437 text. Read, ReadByte, BytesToRead and ReadTimeout
 * all work on that stream, while Write and WriteTimeout go to the socket directly. The thread ends
 * when the peer closes or a read fails, which also marks the connection closed.
 */
using System;
using System.Threading;
using System.Net;
using System.Net.Sockets;
using System.IO;
using System.Windows.Forms;
using System.Text;


namespace MelbeLia
{
   public class IpConnection : IConnection
   {
      public delegate void DataReceivedCallback(string data);

      /// <summary>
      /// Falls back to the address text when no name has been set.
      /// </summary>
      public string Name
      {
         // To use this internally, must distinguish site name from address display
         get { return _name ?? _address.ToString(); }
         set { _name = value; }
      }
      public string ConnectionString { get; set; }
      public bool IsOpen { get; private set; }

      private const int BUFFER_SIZE = 4096;

      private IPAddress _address;
      private int _port;

      private TcpClient _tcpClient;
      private ProducerConsumerStream _tcpStream;
      private Thread _thread;
      private string _name;

      public IpConnection(IPAddress address, int port)
      {
         Initialize(address, port);
      }

      public IpConnection(string address, int port)
         : this(IPAddress.Parse(address), port)
      { }

      public IpConnection(string address, string port)
          : this(IPAddress.Parse(address), Int32.Parse(port))
      { }

      /// <summary>
      /// Accepts "address:port", the same form ToString produces for an IPv4 address; a malformed
      /// string raises ArgumentException.
      /// </summary>
      public IpConnection(string ipConnectionString)
      {
         ParseConnectionString(ipConnectionString);
         Initialize(_address, _port);
      }

      private void Initialize(IPAddress address, int port)
      {
         _address = address;
         _port = port;
         // The stream exists from construction, so ReadTimeout can be set before Open, unlike
         // WriteTimeout, which needs the client.
         _tcpStream = new ProducerConsumerStream(BUFFER_SIZE);
      }

      public int ReadByte()
      {
         //  IOException, OperationCanceledException
         return _tcpStream.ReadByte();
      }

      public long BytesToRead
      {
         get { return _tcpStream.BytesAvailable; }
      }

      /// <summary>
      /// Reads come from the in-memory stream, so its read timeout is the one that counts. The
      /// write timeout maps to the TcpClient, which exists only after Open.
      /// </summary>
      public int ReadTimeout
      {
         get { return _tcpStream.ReadTimeout; }
         set { _tcpStream.ReadTimeout = value; }
      }

      public int WriteTimeout
      {
         get { return _tcpClient.SendTimeout; }
         set { _tcpClient.SendTimeout = value; }
      }

      public int Read(byte[] buffer, int offset, int count)
      {
         // IOException, IndexOutOfRangeException, OperationCanceledException
         return _tcpStream.Read(buffer, offset, count);
      }

      /// <summary>
      /// Requires Open to have created the client first.
      /// </summary>
      public void Write(byte[] buffer, int offset, int count)
      {
         // IOException, ObjectDisposedException
         _tcpClient.GetStream().Write(buffer, offset, count);
      }

      public void DiscardInBuffer()
      {
         _tcpStream.Flush();
      }

      /// <summary>
      /// Runs on its own thread until Close aborts it or the peer closes the connection, which
      /// closes this side too.
      /// </summary>
      private void ListenForData()
      {
         NetworkStream stream = _tcpClient.GetStream();
         byte[] b = new byte[BUFFER_SIZE];

         while (IsOpen)
         {
            try
            {
               int length;
               // NetworkStream.Read blocks until data arrives and returns 0 once the peer closes,
               // which ends this loop.
               while ((length = stream.Read(b, 0, b.Length)) > 0)
               {
                  // Bytes are queued before DataReceived fires, so a handler that checks
                  // BytesToRead already counts this chunk.
                  _tcpStream.Write(b, 0, length);

                  if (DataReceived != null)
                  {
                      string str = Encoding.GetEncoding(437).GetString(b, 0, length);
                      DataReceived(this, new DataReceivedEventArgs(str));
                  }
               }
            }
            catch
            {}
            // Read returned 0 or failed: the connection is gone.
            IsOpen = false;
            // With IsOpen now false, the outer loop exits and the thread ends.
            _tcpClient.Close();
         }
      }

      private void OnDataReceived(string data)
      {
          if (DataReceived != null)
          {
              DataReceived(this, new DataReceivedEventArgs(data));
          }
      }   
   

      /// <summary>
      /// Raised on the listener thread, so handlers do not run on the UI thread.
      /// </summary>
      public event DataReceivedEventHandler DataReceived;
      

      public bool Open()
      {
          // Reopening first closes any existing socket and listener thread.
          if (IsOpen) Close();
          try
          {
              IPEndPoint endPoint = new IPEndPoint(_address, _port);
              _tcpClient = new TcpClient();
              _tcpClient.Connect(_address, _port);
              IsOpen = true;
              _thread = new Thread(ListenForData);
              // As a background thread it does not keep the process running on its own.
              _thread.IsBackground = true;
              _thread.Start();
          }
          catch
          {
              IsOpen = false;
          }

          return IsOpen;
      }

      public void Close()
      {
         // The listener is aborted only while the socket is still connected; once the peer has
         // closed, the thread has already left its loop. Exceptions from Abort are ignored.
         if (_tcpClient != null && _tcpClient.Client != null && _tcpClient.Client.Connected)
         {
            try
            {
               _thread.Abort();
            }
            catch
            {}

            _tcpClient.Close();
         }

         IsOpen = false;
      }

      private void ParseConnectionString(string ipConnectionString)
      {
         try
         {
            // Splits on ':' and uses the first two parts; anything that fails to parse becomes an
            // ArgumentException naming the input.
            string[] raw = ipConnectionString.Split(":".ToCharArray());
            _address = IPAddress.Parse(raw[0]);
            _port = Int32.Parse(raw[1]);
         }
         catch
         {
            throw new ArgumentException("The connection string '" + ipConnectionString + "' could not be parsed. Check the IP address and port number.");
         }
      }

      public static IpConnection Parse(string ipConnectionString)
      {
         return new IpConnection(ipConnectionString);
      }

      public override string ToString()
      {
         return string.Format("{0}:{1}", _address, _port);
      }
   }
}
