/*
 * Drives a request/reply protocol with a panel over an IConnection, which may be serial or TCP.
 * Each request builds a packet in the shared WriteBuffer and sends it through Write_Packet. The
 * packet is a five-byte header (sync byte, command code, 16-bit argument low byte first, additive
 * checksum), optionally followed by a payload and a payload checksum. Read_Packet, sometimes after
 * ReadSyncPacketHeader, then fills the shared ReadBuffer with the reply. Serial reads block on
 * RXFlag until the DataReceived handler sees RXLength bytes buffered, while TCP reads block inside
 * the connection's own read timeout. Init must run before any request, and overlapping calls would
 * share the same buffers and RXLength.
 */
using System;
using System.IO;
using System.IO.Ports;
using System.Threading;
using System.Text;
using System.Diagnostics;
using System.Windows.Forms;

namespace MelbeLia
{
   public class Communication
   {
      // Max packet sizes for receive and transmit
      private static int RXBufferSize = 68;
      /// <summary>
      /// WriteFlash always sends exactly this many bytes: 5 header bytes, 67 payload bytes (data
      /// plus zero padding) and one payload checksum.
      /// </summary>
      private static int TXBufferSize = 73;

	  // Number of times to retry when an error occurs
	  private static int ErrorMax = 5;

      /// <summary>
      /// Milliseconds; the reply timeout most requests use, while device scans, drift and discovery
      /// requests pass their own waits.
      /// </summary>
      private static int DefaultTimeout = 3000;

      /// <summary>
      /// Both buffers are allocated once and reused by every request, so each command overwrites
      /// the previous packet and each read overwrites the last reply; a caller holding ReadBuffer
      /// holds this live array.
      /// </summary>
      public byte[] WriteBuffer;
      public byte[] ReadBuffer;

      /// <summary>
      /// Bytes of the last packet Read_Packet received into ReadBuffer.
      /// </summary>
      public int ReceivedLength { get; private set; }

      /// <summary>
      /// Byte count a serial read is waiting for; the DataReceived handler signals RXFlag once that
      /// many bytes are buffered and resets it to zero, so zero means no wait is pending.
      /// </summary>
      private int RXLength;
      /// <summary>
      /// Auto-reset, so each Set releases one WaitOne and the event re-arms itself.
      /// </summary>
      private AutoResetEvent RXFlag;

      /// <summary>
      /// Set by Abort, possibly from another thread, and checked between retry attempts; each
      /// retrying method clears it on entry so an earlier Abort does not cancel a new request.
      /// </summary>
      private bool _abort;

      /// <summary>
      /// Encapsulates an active serial or TCP/IP connection.
      /// </summary>
      public IConnection Connection {get; private set; }

      public Communication()
      {
         RXLength = 0;
         RXFlag = new AutoResetEvent(false);
         WriteBuffer = new byte[TXBufferSize];
         ReadBuffer = new byte[RXBufferSize];
      }

      /// <summary>
      /// Attaches the receive handler and opens the connection; returns false when Open throws one
      /// of the three caught exception types or leaves the connection closed, while other exception
      /// types propagate.
      /// </summary>
      public bool Init(IConnection connection)
      {
         Connection = connection;

         // Removing before adding keeps the handler attached once even when Init is called again
         // with the same connection.
         Connection.DataReceived -= _connection_DataReceived;
         Connection.DataReceived += _connection_DataReceived;

         try
         {
            Connection.Open();
         }
         catch (IOException)
         {
            return false;
         }
         catch (UnauthorizedAccessException)
         {
            return false;
         }
         catch (InvalidOperationException)
         {
             UsbConnection.SafeDisconnect();
             return false;
         }

         return Connection.IsOpen;
      }

      /// <summary>
      /// Unlike Close, this closes only a connection that reports itself open.
      /// </summary>
      public void Reset()
      {
         if (Connection == null)
            return;

         if (Connection.IsOpen)
            Connection.Close();
      }

      public void Close()
      {
          if (Connection == null) return;
          Connection.Close();
      }
      /// <summary>
      /// Runs on the connection's receive thread and never reads data itself, leaving that to the
      /// waiting method. Example: with RXLength 7 and 5 bytes buffered it does nothing; the next
      /// chunk bringing the total to 7 clears RXLength and wakes the waiter.
      /// </summary>
      private void _connection_DataReceived(object sender, DataReceivedEventArgs e)
      {
          if (RXLength > 0)
          {
              if (Connection.BytesToRead >= RXLength)
              {
                  RXLength = 0;
                  RXFlag.Set();
              }
          }
      }
      /// <summary>
      /// Reads the five-byte reply header into ReadBuffer[0..4] and accepts it when byte 0 is the
      /// sync byte and byte 4 equals the low 8 bits of the sum of bytes 0 to 3. It returns false if
      /// fewer than five bytes arrive within the timeout; on a bad header the five bytes are
      /// already consumed. Callers then use header byte 2.
      /// </summary>
      private bool ReadSyncPacketHeader(int timeout)
      {
          byte Checksum = 0;

          // Waits only when the header is still incomplete, since with five bytes already buffered
          // the handler might never fire again.
          if (Connection.BytesToRead < 5)
          {
              RXLength = 5;
              RXFlag.WaitOne(timeout, false);
          }

          try
          {
              if (Connection.BytesToRead >= 5)
              {
                  Connection.Read(ReadBuffer, 0, 5);
                  LogInfo("Sync", true, ReadBuffer, 0, 5);
                  if (ReadBuffer[0] != Command.SyncByte)
                  {
                      return false;
                  }

                  // Byte addition wraps, so bytes summing to 300 give a checksum of 44.
                  for (ushort i = 0; i < 4; i++) Checksum += ReadBuffer[i];
                  if (Checksum != ReadBuffer[4])
                  {
                      return false;
                  }
                  return true;
              }
          }
          catch (IOException)
          {
              return false;
          }
          catch (UnauthorizedAccessException)
          {
              MessageBox.Show("The USB port could not be used due to an UnauthorizedAccessException. \nWhen this happens, unplugging it and then plugging it back in sometimes helps.\n" +
                  "If that doesn't help, save your work and try restarting the program.");
              return false;
          }
          catch (InvalidOperationException)
          {
              return false;
          }
          return false;
      }

      /// <summary>
      /// Logs a packet in one of four layouts chosen by hasHeader and length. With a header and
      /// more than 5 bytes, the first 5 bytes are shown as hex and the rest as ASCII and hex.
      /// Otherwise the whole range is shown as hex, with ASCII added for headerless packets.
      /// </summary>
      private void LogInfo(string msg, bool hasHeader, byte[] data, int offset, int length)
      {
          length = Math.Min(data.Length, length);
          if (hasHeader && length > 5)
          {
              // Example: a 73-byte write flash packet gives dataOffset 5 and length min(73, 68) =
              // 68, so bytes 5 to 72 are logged as the body.
              var dataOffset = offset + 5;
              length = Math.Min(length, data.Length - dataOffset);
              Log.Info("{0}: {1}\r\n(ASCII): {2}\r\n  (Hex): {3}", msg, 
                                Hex.ByteToHex(data, offset, 5), 
                                Hex.BytesToAscii(data, dataOffset, length), 
                                Hex.ByteToHex(data, dataOffset, length));
          }
          else if (hasHeader)
          {
              Log.Info("{0}: {1}", msg, Hex.ByteToHex(data, offset, length));
          }
          else if (length <= 5)
              Log.Info("{0}: {1} [{2}]", msg, Hex.ByteToHex(data, offset, length), Hex.BytesToAscii(data, offset, length));
          else
          {
              Log.Info("{0}:\r\n(ASCII): {1}\r\n  (Hex): {2}", msg, Hex.BytesToAscii(data, offset, length), Hex.ByteToHex(data, offset, length));
          }
      }

      /// <summary>
      /// Reads a reply of length bytes into ReadBuffer and checks its last byte against the
      /// wrapping sum of all earlier bytes; on success ReceivedLength holds the byte count. Length
      /// 0 means the size is not known beforehand: over TCP it comes from the first byte, and over
      /// serial whatever is buffered after the wait is taken. Lengths outside 0 to 68 are rejected
      /// before any read.
      /// </summary>
      private bool Read_Packet(int length, int timeout)
      {
          int retries = 0;
          int totalBytesRead = 0;
          byte Checksum = 0;

          if (length < 0 || length > RXBufferSize)
          {
              Log.Warn("Requested packet length {0} exceeds the receive buffer size {1}.", length, RXBufferSize);
              return false;
          }

          // TCP replies are pulled from the connection's stream under its own read timeout, so
          // RXFlag and RXLength play no part on this path.
          if (Connection is IpConnection)
          {
              Connection.ReadTimeout = timeout; // ms
              if (length == 0)
              {
                  // The first read takes whatever has arrived, up to the whole buffer, and the
                  // packet size is then computed from its first byte.
                  totalBytesRead = (byte)Connection.Read(ReadBuffer, 0, RXBufferSize);
                  if (totalBytesRead < 1) return false;
                  // Example: a first byte of 9 gives (9 + 1) * 2 = 20 expected bytes, and the loop
                  // below reads until 20 are in the buffer.
                  length = (byte)((ReadBuffer[0] + 1) * 2);
                  if (length > RXBufferSize)
                  {
                      Log.Warn("Packet length {0} exceeds the receive buffer size {1}.", length, RXBufferSize);
                      return false;
                  }
              }

              // Up to four reads in all, each asking only for the bytes still missing; an
              // exception from a read just spends one attempt.
              do
              {
                  try
                  {
                      totalBytesRead += Connection.Read(ReadBuffer, totalBytesRead, length - totalBytesRead);
                  }
                  catch
                  {}
              } while (totalBytesRead != length && retries++ < 3);
              if (totalBytesRead != length)
              {
                  Log.Warn("Data is not the correct length {0}\n{1}", Hex.BytesToAscii(ReadBuffer, 0, totalBytesRead), Hex.ByteToHex(ReadBuffer, 0, totalBytesRead));
                  return false;
              }

              // The checksum byte itself is excluded from the sum. A one-byte reply is a bare
              // status byte, as on serial.
              for (int i = 0; i < totalBytesRead-1; i++)
                      Checksum += ReadBuffer[i];
              if (totalBytesRead == 1) Checksum = ReadBuffer[0];
              if (Checksum != ReadBuffer[totalBytesRead-1])
              {
                  Log.Warn("Checksum was incorrect: {0}\n{1}", Hex.BytesToAscii(ReadBuffer, 0, totalBytesRead), Hex.ByteToHex(ReadBuffer, 0, totalBytesRead));
                  return false;
              }
              ReceivedLength = totalBytesRead;
              LogInfo("Received", false, ReadBuffer, 0, totalBytesRead);
              return true;
          }

          // The following code here is for serial connections.
           
          if (length > 0 && Connection.BytesToRead < length )
          {
              // Asks the handler to signal once length bytes are buffered; if they are already
              // there, no wait is needed, since the handler may not run again.
              RXLength = length;
              RXFlag.WaitOne(timeout, false);
          }
          else if (length == 0)
          {
              // With an unknown length, the handler signals only if RXLength is still above zero
              // from an earlier request; otherwise the wait lasts the full timeout and the
              // buffered bytes are then taken as the packet.
              RXFlag.WaitOne(timeout, false);
          }
          try
          {
              if (length > 0)
              {
                  // WaitOne also returns when the timeout expires, so the buffered count, not the
                  // wait, decides success.
                  if (Connection.BytesToRead >= length)
                  {
                      totalBytesRead = Connection.Read(ReadBuffer, 0, length);
                      // Sums bytes 0 to length-2; a one-byte reply is then treated as its own
                      // checksum, so any single status byte passes.
                      for (int i = 0; i < length - 1; i++)
                          Checksum += ReadBuffer[i];
                      if (totalBytesRead == 1) Checksum = ReadBuffer[0];
                      if (Checksum != ReadBuffer[length - 1])
                      {
                          Log.Warn("Checksum was incorrect: {0}\n{1}", Hex.BytesToAscii(ReadBuffer, 0, totalBytesRead), Hex.ByteToHex(ReadBuffer, 0, totalBytesRead));
                          return false;
                      }
                      ReceivedLength = totalBytesRead;
                      LogInfo("Received", false, ReadBuffer, 0, totalBytesRead);
                      return true;
                  }
                  else
                  {
                      Log.Warn("Data receive timed out: {0} bytes available, {1} expected.", Connection.BytesToRead, length);
                      return false;
                  }
              }
              else   //  receiving data of variable length
              {
                  // Takes every buffered byte as the packet, whose last byte must be the checksum
                  // of the rest.
                  length = (byte)Connection.BytesToRead;
                  if (length == 0) return false;
                  if (length > RXBufferSize)
                  {
                      Log.Warn("Packet length {0} exceeds the receive buffer size {1}.", length, RXBufferSize);
                      return false;
                  }
                  totalBytesRead = Connection.Read(ReadBuffer, 0, length);
                  for (int i = 0; i < length - 1; i++)
                      Checksum += ReadBuffer[i];
                  if (Checksum != ReadBuffer[length - 1])
                  {
                      Log.Warn("Checksum was incorrect: {0}\n{1}", Hex.BytesToAscii(ReadBuffer, 0, totalBytesRead), Hex.ByteToHex(ReadBuffer, 0, totalBytesRead));
                      return false;
                  }
                  ReceivedLength = totalBytesRead;
                  LogInfo("Received", false, ReadBuffer, 0, totalBytesRead);
                  return true;
              }
          }
          catch (IndexOutOfRangeException)
          {
              // Clearing byte 0 keeps callers that test ReadBuffer[0] for an ACK or sync byte from
              // seeing the previous reply's first byte.
              ReadBuffer[0] = 0;
              return false;
          }
          catch (IOException)
          {
              ReadBuffer[0] = 0;
              return false;
          }
          catch (UnauthorizedAccessException)
          {
              ReadBuffer[0] = 0;
              MessageBox.Show("The USB port could not be used due to an UnauthorizedAccessException. \nWhen this happens, unplugging it and then plugging it back in sometimes helps.\n" +
                  "If that doesn't help, save your work and try restarting the program.");
              return false;
          }
          catch (InvalidOperationException)
          {
              ReadBuffer[0] = 0;
              return false;
          }
      }

      /// <summary>
      /// Returns the builder's text, or a placeholder when it is empty.
      /// </summary>
      private string PrintHex(System.Text.StringBuilder sb)
      {
          if (sb.Length > 0) return sb.ToString();
          return "(nothing received)";
      }


      /// <summary>
      /// This method sends the given number of bytes from WriteBuffer.
      /// </summary>
      /// <param name="length"></param>
      /// <returns></returns>
      private bool Write_Packet(int length)
      {
         // Over TCP the write goes straight to the socket and any exception gives false; pending
         // input is not discarded on this path.
         if (Connection is IpConnection)
         {
             try
             {

                 Connection.Write(WriteBuffer, 0, length);
                 Log.Trace(Hex.ByteToHex(WriteBuffer));
             }
             catch
             {
                 return false;
             }
         }
         else if (Connection == null || !Connection.IsOpen)
         {
             MessageBox.Show("The serial port is not properly set.\r\nPlease reconnect to the panel.", "Serial Port Not Open", MessageBoxButtons.OK, MessageBoxIcon.Error);
             return false;
         }
         else
         {
             // Discards unread serial input first, so the next read sees only bytes that arrive
             // after this command.
             Connection.DiscardInBuffer();
             try
             {

                 Connection.Write(WriteBuffer, 0, length);
             }
             catch (InvalidOperationException)
             {
                 return false;
             }
             catch (IOException)
             {
                 return false;
             }
         }
         return true; //  no errors
      }


      /// <summary>
      /// Sends the five-byte header alone: sync, command code, argument low byte, argument high
      /// byte, and the wrapping sum of those four. Example: arg 0x0301 puts 0x01 in byte 2 and 0x03
      /// in byte 3.
      /// </summary>
      private bool LegacyCommand(Command command, ushort arg)
      {
          byte Checksum = 0;

          WriteBuffer[0] = Command.SyncByte;
          Checksum       += WriteBuffer[0];
          WriteBuffer[1] = command.Code;
          Checksum += WriteBuffer[1];
          WriteBuffer[2] = (byte)(arg & 0xFF);
          Checksum += WriteBuffer[2];
          WriteBuffer[3] = (byte)(arg >> 8);
          Checksum += WriteBuffer[3];
          WriteBuffer[4] = Checksum;

          LogInfo("Sent command", true, WriteBuffer, 0, 5);

          return Write_Packet(5);
      }

      /// <summary>
      /// Sends the header as above, then the extension bytes and one more checksum over the
      /// extension only. Example: SetTime's five bytes leave nOfs at 10 after the loop, so the
      /// checksum goes to index 10 and 11 bytes are sent. The extension must fit in TXBufferSize -
      /// 6 = 67 bytes.
      /// </summary>
      private bool LegacyCommand(Command command, ushort arg, byte[] ExtensionWithoutChecksum)
      {
          byte Checksum = 0;
          int nOfs = 0;
          WriteBuffer[nOfs++] = Command.SyncByte;
          Checksum += WriteBuffer[0];
          WriteBuffer[nOfs++] = command.Code;
          Checksum += WriteBuffer[1];
          WriteBuffer[nOfs++] = (byte)arg;
          Checksum += WriteBuffer[2];
          WriteBuffer[nOfs++] = (byte)(arg>>8);
          Checksum += WriteBuffer[3];
          WriteBuffer[nOfs++] = Checksum;
          Checksum = 0;
          foreach (byte data in ExtensionWithoutChecksum)
          {
              WriteBuffer[nOfs++] = data;
              Checksum += data;
          }
          WriteBuffer[nOfs] = Checksum;

          LogInfo("Sent command", true, WriteBuffer, 0, nOfs + 1);

          return Write_Packet(nOfs + 1);
      }

      /// <summary>
      /// Sends the read flash record command for the given record to the panel.
      /// </summary>
      /// <param name="recordIndex">Index of the record to read.</param>
      /// <param name="recordType"></param>
      /// <returns></returns>
      private bool ReadFlash(ushort recordIndex, RecordType recordType)
      {
          byte Checksum = 0;
          WriteBuffer[0] = Command.SyncByte;
          Checksum += WriteBuffer[0];
          WriteBuffer[1] = Command.ReadFlashRecord.Code;
          Checksum += WriteBuffer[1];
          WriteBuffer[2] = (byte)recordIndex;
          Checksum += WriteBuffer[2];
          WriteBuffer[3] = (byte)(recordIndex >> 8);
          Checksum += WriteBuffer[3];
          WriteBuffer[4] = Checksum;
          WriteBuffer[5] = recordType.Code;
          // The record type code is a one-byte payload, and a one-byte sum is the byte itself, so
          // its checksum is a copy; seven bytes go out in all.
          WriteBuffer[6] = WriteBuffer[5];

          string msg = string.Format("Sent read flash command, {0} #{1}", recordType, recordIndex);
          LogInfo(msg, true, WriteBuffer, 0, 7);

          return Write_Packet(7);
      }

      /// <summary>
      /// Sends a fixed 73-byte packet: header with the record index, buffer as payload, zeros up to
      /// index 71, and at index 72 the payload checksum, which the padding does not change.
      /// Example: a 20-byte buffer fills indexes 5 to 24 and pads 25 to 71. buffer must hold 1 to
      /// 67 bytes: byte 0 is read as the record type for the log, and a longer buffer reaches the
      /// checksum slot or the array end.
      /// </summary>
      private bool WriteFlash(ushort recordIndex, byte[] buffer)
      {
          byte Checksum = 0;
          var i = 0;
          WriteBuffer[i] = Command.SyncByte;
          Checksum += WriteBuffer[i++];

          WriteBuffer[i] = Command.WriteFlashRecord.Code;
          Checksum += WriteBuffer[i++];

          WriteBuffer[i] = (byte)recordIndex;       //  Index low byte
          Checksum += WriteBuffer[i++];
          WriteBuffer[i] = (byte)(recordIndex >> 8);//  Index high byte
          Checksum += WriteBuffer[i++];
          WriteBuffer[i++] = Checksum;

          Checksum = 0;
          foreach (byte data in buffer)
          {
              Checksum += data;
              WriteBuffer[i++] = data;
          }

          while (i < TXBufferSize - 1)
              WriteBuffer[i++] = 0;

          WriteBuffer[TXBufferSize - 1] = Checksum;
          
          var type = RecordType.Get(buffer[0]);
          string msg = string.Format("Sent write flash command, {0} #{1}", type, recordIndex);
          LogInfo(msg, true, WriteBuffer, 0, TXBufferSize);

          return Write_Packet(TXBufferSize);
      }

      /// <summary>
      /// Only sets the flag; a retry loop sees it before its next attempt, not during a wait
      /// already in progress.
      /// </summary>
      public void Abort()
      {
          _abort = true;
      }

      /// <summary>
      /// Returns FirmwareInfo.Empty when the connection is closed or the reply fails its length or
      /// checksum check; the send result is not tested, so a failed send shows up as a failed read.
      /// </summary>
      public FirmwareInfo GetFirmwareInfo()
      {
          if (!Connection.IsOpen) return FirmwareInfo.Empty;

          LegacyCommand(Command.GetFirmwareInfo, 0);

          if (Read_Packet(Command.GetFirmwareInfo.Length, DefaultTimeout))
          {
              return new FirmwareInfo(ReadBuffer);
          }

          return FirmwareInfo.Empty;
      }

	  /// <param name="response"></param>
	  /// <returns></returns>
      public bool GetRecordTypeTable(out byte[] response)
      {
          // On success, response is ReadBuffer itself, so the next request overwrites it;
          // ReceivedLength tells how many of its bytes form the table, sized by Read_Packet's
          // length-0 handling.
          response = null;
          if (LegacyCommand(Command.GetRecordTypeTable, 0))
          {
              if (Read_Packet(0, DefaultTimeout))
              {
                  response = ReadBuffer;
                  return true;
              }
              MessageBox.Show("The request for the record type table failed.\n");
              return false;
          }
          MessageBox.Show("An error occurred while formulating \nthe transmit packet.");
          return false;
      }

      public bool GetPassword(out string level1Password, out string level2Password)
      {
          // These defaults stay in the out values whenever the method returns false.
          level1Password = "11111111";
          level2Password = "22222222";

          if (LegacyCommand(Command.GetSystemInfo, Command.SubGetPassword))
          {
              if (Read_Packet(Command.GetSystemInfo.Length, DefaultTimeout))
              {
                  // The reply must carry at least 16 bytes: level 1 text from bytes 0 to 7 and
                  // level 2 from bytes 8 to 15, each decoded as ASCII.
                  if (ReceivedLength >= 16)
                  {
                      level1Password = Encoding.ASCII.GetString(ReadBuffer, 0, 8);
                      level2Password = Encoding.ASCII.GetString(ReadBuffer, 8, 8);

                      return true;
                  }
                  MessageBox.Show(string.Format("The password response was too short ({0} bytes).", ReceivedLength));
                  return false;
              }
              MessageBox.Show("The password request failed.");
              return false;
          }
          MessageBox.Show("An error occurred while formulating\nthe transmit packet.");
          return false;
      }

      /// <summary>
      /// This method retrieves the given record from the connected FACP.
      /// </summary>
      /// <param name="recordType"></param>
      /// <param name="recordIndex"></param>
      /// <returns></returns>
      public bool GetRecord(RecordType recordType, int recordIndex)
      {
          // Repeats the read-flash command up to ErrorMax times while the reply is missing or
          // fails its checksum; a failed send stops at once with a message box. On success the
          // record is in ReadBuffer.
          _abort = false;
          for (int errors = 0; errors < ErrorMax && !_abort; )
          {
            
              if (ReadFlash((ushort) recordIndex, recordType))
              {
                  if (Read_Packet(Command.ReadFlashRecord.Length, Communication.DefaultTimeout))
                  {
                      // Received
                      return true;
                  }
                  errors++;
              }
              else
              {
                  MessageBox.Show("An error occurred while sending the command.");
                  return false;
              }
          }  
          // Error occured abort
          return false;
      }
      

      /// <summary>
      /// Reads one seven-byte progress packet and returns its fourth byte, or 0 on timeout, error
      /// or a packet of another kind, so 0 does not tell no progress from failure. No command is
      /// sent first; it only reads what is already arriving.
      /// </summary>
      public int GetLoopScanProgress()
      {
          int totalBytesRead = 0;
          int retries = 0;

          if (Connection is IpConnection)
          {
              // Two seconds per read, with up to four reads until seven bytes are collected.
              Connection.ReadTimeout = 2000; // ms
              try
              {

                  do
                  {
                      try
                      {
                          totalBytesRead += Connection.Read(ReadBuffer, totalBytesRead, 7 - totalBytesRead);
                      }
                      catch
                      {}
                  } while (totalBytesRead != 7 && retries++ < 3);
                  if (totalBytesRead == 7)
                  {
                      if (ReadBuffer[0] == Command.SyncByte && ReadBuffer[1] == (byte)'E')
                      {
                          return ReadBuffer[3];
                      }
                  }
                  return 0;

              }
              catch
              {
                  return 0;
              }
          }
         
          // The following code is for serial connections
          RXLength = 7;
          // Waits even when seven bytes are already buffered, until a new chunk makes the handler
          // signal or two seconds pass.
          RXFlag.WaitOne(2000, false);
          try
          {
              // Needs at least 7 buffered bytes and reads the oldest 7. A packet that does not
              // start 'Z','E' returns 0 and drops the rest of the input.
              if (Connection.BytesToRead >= 7)
              {
                  Connection.Read(ReadBuffer, 0, 7);
                  if (ReadBuffer[0] == Command.SyncByte && ReadBuffer[1] == (byte)'E')
                  {
                      return ReadBuffer[3];
                  }
                  Connection.DiscardInBuffer();
                  return 0;
              }
              return 0;
          }
          catch (TimeoutException)
          {
              ReadBuffer[0] = 0;
              return 0;
          }
          catch (IOException)
          {
              ReadBuffer[0] = 0;
              return 0;
          }
          catch (InvalidOperationException)
          {
              ReadBuffer[0] = 0;
              return 0;
          }
      }

      /// <summary>
      /// Method to command the FACP to identify a device.
      /// </summary>
      /// <param name="CktID">The circuit ID/loop number of the device.</param>
      /// <param name="DevID">The device ID.</param>
      /// <param name="BlinkLED">True to activate the LED, false to retrieve device liveness.</param>
      /// <returns></returns>
      public bool GetDeviceLiveCommand(int CktID, int DevID, bool BlinkLED)
      {
          // Packs the circuit into the low byte and the device into the high byte. Example: CktID
          // 1 and DevID 3 give 0x0301 = 769; values above 255 carry into the other byte.
          ushort addr = (ushort) ((DevID << 8) + CktID);
          _abort = false;
          for (int errors = 0; errors < ErrorMax && !_abort; )
          {
              if (LegacyCommand(BlinkLED ? Command.BlinkDevice : Command.ScanDevice, addr))
              {
                  // Blinking waits up to 4 seconds for the reply header and a liveness scan 1
                  // second; a missing or bad header counts as one error and the command is sent
                  // again. After a good header, header byte 2 gives the length of the rest, read
                  // with Read_Packet.
                  if (ReadSyncPacketHeader(BlinkLED ? 4000 : 1000))
                  {
                      // Read remainder
                      if (Read_Packet(ReadBuffer[2], DefaultTimeout))
                      {
                          // Received
                          return true;
                      }
                      errors++;
                  }
                  else  errors++;
              }
              else
              {
                  MessageBox.Show("An error occurred while sending the command.");
                  return false;
              }
          }
          return false;
      }

      public bool GetDriftCompensationCommand(int CktID, int DevID)
      {
          ushort addr = (ushort)((DevID << 8) + CktID);
          _abort = false;
          for (int errors = 0; errors < ErrorMax && !_abort; )
          {
              if (LegacyCommand(Command.GetDrift, addr))
              {
                  // Allows up to 12 seconds for the header. Header byte 2 is the length of the
                  // data that follows, and zero ends the call with false at once instead of
                  // retrying.
                  if (ReadSyncPacketHeader(12000))
                  {
                      // Read remainder
                      if (ReadBuffer[2] > 0)
                      {
                          if (Read_Packet(ReadBuffer[2], DefaultTimeout))
                          {
                              // Received
                              return true;
                          }
                          errors++;
                      }
                      else
                      {
                          // No data to receive
                          return false;
                      }
                  }
                  else errors++;
              }
              else
              {
                  MessageBox.Show("An error occurred while sending the command.");
                  return false;
              }
          }
          return false;
      }

      /// <param name="RecordIndex"></param>
      /// <returns></returns>
      public bool SetRecord(ref AsyncRecordResult async, int RecordIndex, byte[] ExtCommandBuf)
      {
          // Each attempt rewrites the whole record and reads a one-byte status. PanelACK succeeds,
          // PanelNACK fails at once, and anything else, including a timeout, counts as one error.
          // After ErrorMax errors, or on Abort, async.Error reports a response failure.
          _abort = false;
          for (int errors = 0; errors < ErrorMax && !_abort; )
          {
              // Write Record
              if (WriteFlash((ushort) RecordIndex, ExtCommandBuf))
              {
                  // A failed read zeroes byte 0 so it cannot match a status left in the buffer by
                  // an earlier reply.
                  if (!Read_Packet(1, Communication.DefaultTimeout)) ReadBuffer[0] = 0;
                  if (ReadBuffer[0] == Command.PanelACK)
                  {
                      //  FACP responded that the operation was successful
                      return true;
                  }
                  else if (ReadBuffer[0] == Command.PanelNACK)
                  {
                      //  FACP responded with an error
                      async.Error = "The panel reported the operation was not successful.";
                      return false;
                  }

                  errors++;
                  //  receive timeout or "please retry" message, continue waiting for error limit
              }
              else
              {
                  async.Error = "An error occurred while sending data to the panel.";
                 return false;
              }
          }
          async.Error = "An error occurred while reading the panel's response.";
          return false;
      }

      /// <param name="dateTime"></param>
      /// <returns></returns>
      public bool SetTime(DateTime dateTime)
      {
          // Convert the datetime to legacy BCD format
          byte[] TimeBCD = new byte[5];
          // Year % 100 keeps the year within two digits, so the byte cast cannot wrap before
          // Command.Num2BCD.
          TimeBCD[0] = Command.Num2BCD((byte)(dateTime.Year % 100));
          TimeBCD[1] = Command.Num2BCD((byte)dateTime.Month);
          TimeBCD[2] = Command.Num2BCD((byte)dateTime.Day);
          TimeBCD[3] = Command.Num2BCD((byte)dateTime.Hour);
          TimeBCD[4] = Command.Num2BCD((byte)dateTime.Minute);
          
          // Sent as a header with argument 0 plus the five time bytes and their checksum, 11 bytes
          // in all; success is a one-byte reply equal to the sync byte.
          if (LegacyCommand(Command.SetTime, 0, TimeBCD))
          {
              if (!Read_Packet(1, DefaultTimeout)) ReadBuffer[0] = 0;
              if (ReadBuffer[0] == Command.SyncByte)
                  return true;
              return false;
          }

          MessageBox.Show("An error occurred while formulating \nthe transmit packet.");
          return false;
      }

      public bool ResetPanel()
      {
          // Same one-byte reply check as SetTime: any other byte or a timeout gives false.
          if (LegacyCommand(Command.Reset, 0))
          {
              if (!Read_Packet(1, DefaultTimeout)) ReadBuffer[0] = 0;
              if (ReadBuffer[0] == Command.SyncByte)
                  return true;
              return false;
          }
          MessageBox.Show("An error occurred while formulating \nthe transmit packet.");
          return false;
      }

      /// <param name="loopNo"></param>
      /// <returns></returns>
      public bool ManualLoopScan(int loopNo)
      {
          // loopNo goes into the argument low byte first; the ushort cast keeps only its low 16
          // bits.
          if (LegacyCommand(Command.ManualLoopScan, (ushort)loopNo))
          {
              if (!Read_Packet(1, DefaultTimeout)) ReadBuffer[0] = 0;
              if (ReadBuffer[0] == Command.SyncByte)
                  return true;
              return false;
          }
          MessageBox.Show("An error occurred while formulating \nthe transmit packet.");
          return false;
      }

      public bool SetDiscoveryAndDriftRecalc(int cktID, int devID, byte[] discSettingAndDriftRecalc)
      {
          // Same address packing as GetDeviceLiveCommand; the settings bytes follow the header
          // with their own checksum.
          ushort addr = (ushort)((devID << 8) + cktID);

          if (LegacyCommand(Command.GetSetDiscParams, addr, discSettingAndDriftRecalc))
          {
              // Allows 30 seconds for a seven-byte reply that must pass its checksum; only its
              // first byte is then compared with the sync byte.
              if (!Read_Packet(7, 30000)) ReadBuffer[0] = 0;
              if (ReadBuffer[0] == Command.SyncByte)
                  return true;
              return false;
          }
          MessageBox.Show("An error occurred while formulating \nthe transmit packet.");
          return false;
      }

   }
}
