using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

namespace MelbeLia.Tests
{
    /// <summary>
    /// Communication with the panel's command port stand-in, over TCP (IpConnection) and over a
    /// serial pseudo-terminal (UsbConnection).
    /// </summary>
    public class CommunicationTests
    {
        private static readonly string StandIn = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PanelCommands.exe");

        private static Process StartTcpPanel(out int port)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Process panel = Process.Start(new ProcessStartInfo("mono", StandIn + " --tcp " + port) { UseShellExecute = false });
            for (int i = 0; i < 100; i++)
            {
                try { using (new TcpClient("127.0.0.1", port)) return panel; }
                catch (SocketException) { Thread.Sleep(100); }
            }
            return panel;
        }

        [Fact]
        public void OverTcpReadsTheFirmwareAndRecordsAndWritesThem()
        {
            int port;
            using (Process panel = StartTcpPanel(out port))
            {
                var comm = new Communication();
                try
                {
                    // Host and port are given separately here; the next test uses the single
                    // host:port string.
                    Assert.True(comm.Init(new IpConnection("127.0.0.1", port)));

                    FirmwareInfo fw = comm.GetFirmwareInfo();
                    Assert.Equal("T2000 (R2) v22.20.1", fw.ToString());
                    Assert.Equal("Talsalix Signal", fw.GetCompanyString());
                    byte[] table;
                    Assert.True(comm.GetRecordTypeTable(out table));
                    Assert.Equal(new byte[] { 0x0C, 0x0D, 0x0E, 0x12 }, table.Skip(1).Take(4));
                    Assert.True(comm.GetRecord(RecordType.Get(0x0E), 5));
                    // ReadBuffer holds the last reply. Its first byte is skipped and the next 11
                    // ASCII bytes are compared.
                    Assert.Equal("Record 0E-5", Encoding.ASCII.GetString(comm.ReadBuffer, 1, 11));

                    var result = new AsyncRecordResult();
                    byte[] record = new byte[] { 0x0E }.Concat(Encoding.ASCII.GetBytes("Lobby zone")).ToArray();
                    // The record starts with its type byte 0x0E, followed by the text. Writing
                    // record 5 and reading it back checks the round trip.
                    Assert.True(comm.SetRecord(ref result, 5, record));
                    Assert.True(comm.GetRecord(RecordType.Get(0x0E), 5));
                    Assert.Equal("Lobby zone", Encoding.ASCII.GetString(comm.ReadBuffer, 1, 10));
                    Assert.False(comm.SetRecord(ref result, 5, new byte[] { 0x7F, 1 }));
                    Assert.Equal("The panel reported the operation was not successful.", result.Error);

                    Assert.True(comm.SetTime(new DateTime(2031, 4, 5, 6, 7, 0)));
                    string level1, level2;
                    Assert.True(comm.GetPassword(out level1, out level2));
                    Assert.Equal(new[] { "12345678", "87654321" }, new[] { level1, level2 });
                    Assert.True(comm.ResetPanel());
                }
                finally
                {
                    panel.Kill();
                }
                Assert.True(SpinWait.SpinUntil(() => !comm.Connection.IsOpen, 5000));
            }
        }

        [Fact]
        public void OverTcpWorksOnDevicesAndScansTheLoopWithProgress()
        {
            int port;
            using (Process panel = StartTcpPanel(out port))
            {
                try
                {
                    var comm = new Communication();
                    Assert.True(comm.Init(new IpConnection("127.0.0.1:" + port)));

                    Assert.True(comm.GetDeviceLiveCommand(1, 7, false));
                    Assert.Equal(new byte[] { 1, 7, 0x21, 52 }, comm.ReadBuffer.Take(4));
                    Assert.True(comm.GetDeviceLiveCommand(1, 7, true));
                    Assert.True(comm.GetDriftCompensationCommand(2, 3));
                    Assert.Equal(13, comm.ReadBuffer[3]);
                    Assert.False(comm.GetDriftCompensationCommand(3, 1));
                    Assert.True(comm.SetDiscoveryAndDriftRecalc(1, 7, new byte[] { 2, 1 }));

                    Assert.True(comm.ManualLoopScan(1));
                    // Polls at most six times and stops at the first value that is not above 0.
                    // The expected 25, 50, 75, 100 must therefore be followed by 0 or less, or the
                    // array gets a fifth value.
                    var progress = Enumerable.Range(0, 6).Select(i => comm.GetLoopScanProgress()).TakeWhile(p => p > 0).ToArray();
                    Assert.Equal(new[] { 25, 50, 75, 100 }, progress);
                    comm.Close();
                }
                finally
                {
                    panel.Kill();
                }
            }
        }

        /// <summary>
        /// Makes a pseudo-terminal linked at port, with command behind it, and waits up to 5 s for
        /// the link. The returned process is socat, not the command.
        /// </summary>
        private static Process StartSerialDevice(string port, string command)
        {
            Process socat = Process.Start(new ProcessStartInfo("socat", string.Format("PTY,link={0},raw,echo=0 \"EXEC:{1}\"", port, command)) { UseShellExecute = false });
            for (int i = 0; i < 50 && !File.Exists(port); i++) Thread.Sleep(100);
            return socat;
        }

        private static void Stop(Process socat)
        {
            // kill sends SIGTERM so socat removes its link; nothing is done when socat has already
            // exited.
            if (!socat.HasExited) Process.Start("kill", socat.Id.ToString()).WaitForExit();
        }

        [Fact]
        public void OverSerialReadsThePasswordsAndTheScanProgressAtOnce_TimesOutOnASilentPort()
        {
            // Per-process device path; the silent device uses the same name with S appended.
            string port = "/dev/ttyUSB_MT" + Process.GetCurrentProcess().Id;
            Process panel = StartSerialDevice(port, "mono " + StandIn);
            // sleep 60 never writes, so anything read from this port can only time out.
            Process silent = StartSerialDevice(port + "S", "sleep 60");
            try
            {
                var comm = new Communication();
                Assert.True(comm.Init(new UsbConnection(port, 9600)));
                string level1, level2;
                var watch = Stopwatch.StartNew();
                Assert.True(comm.GetPassword(out level1, out level2));
                // Both passwords have to arrive within 1.5 s, so the reply must be taken as soon
                // as it is complete rather than after a read timeout.
                Assert.InRange(watch.ElapsedMilliseconds, 0, 1500);
                Assert.Equal(new[] { "12345678", "87654321" }, new[] { level1, level2 });
                Assert.True(comm.ManualLoopScan(1));
                Assert.Equal(new[] { 25, 50, 75, 100 }, Enumerable.Range(0, 4).Select(i => comm.GetLoopScanProgress()));
                Assert.True(comm.ManualLoopScan(1));
                // After a 700 ms pause the same four values are expected, so time passing between
                // starting the scan and polling must not change what is read.
                Thread.Sleep(700);
                Assert.Equal(new[] { 25, 50, 75, 100 }, Enumerable.Range(0, 4).Select(i => comm.GetLoopScanProgress()));
                comm.Close();

                // The same Communication is reused after Close. On the silent port Init is
                // expected to succeed, while ResetPanel fails and GetFirmwareInfo gives an object
                // whose Version is null.
                Assert.True(comm.Init(new UsbConnection(port + "S", 9600)));
                Assert.False(comm.ResetPanel());
                Assert.Null(comm.GetFirmwareInfo().Version);
                comm.Close();
            }
            finally
            {
                Stop(panel);
                Stop(silent);
            }
        }

        [Fact]
        public void PortsAreListedWithTheirDescriptionWatchedAndOpenedByTheirComName()
        {
            // The test expects SerialPortFinder to list this device with (VCP0) appended, and
            // GetPortName to turn that entry into COM95.
            const string device = "/dev/ttyUSB_COM95";
            var watcher = new PortWatcher(100);
            var connected = new System.Collections.Generic.List<string>();
            var disconnected = new System.Collections.Generic.List<string>();
            watcher.PortConnected += (s, e) => connected.Add(e.Data);
            watcher.PortDisconnected += (s, e) => disconnected.Add(e.Data);
            Process panel = StartSerialDevice(device, "mono " + StandIn);
            // A link named COM95 in the current directory is made to point at the device before
            // UsbConnection is opened by that name.
            string link = Path.Combine(Environment.CurrentDirectory, "COM95");
            try
            {
                string entry = new SerialPortFinder().FindPorts().Single(p => p.StartsWith(device));
                Assert.Equal(device + " (VCP0)", entry);
                Assert.True(Pump(() => connected.Contains(entry)));
                string com = SerialPortFinder.GetPortName(entry);
                Assert.Equal("COM95", com);
                if (!File.Exists(link)) Process.Start("ln", "-s " + device + " " + link).WaitForExit();
                var comm = new Communication();
                Assert.True(comm.Init(new UsbConnection(com, 9600)));
                Assert.Equal(PanelModel.TwoLoopPanel, comm.GetFirmwareInfo().Model);
                comm.Close();

                // Stopping socat removes the device link, which the watcher should report as a
                // disconnect. The Stop in finally then does nothing, because socat has exited.
                Stop(panel);
                Assert.True(Pump(() => disconnected.Contains(entry)));
            }
            finally
            {
                Stop(panel);
                watcher.Stop();
                File.Delete(link);
            }
        }

        /// <summary>
        /// Polls like PanelFixture.WaitFor, but 100 times 50 ms apart, about 5 s.
        /// </summary>
        private static bool Pump(Func<bool> condition)
        {
            for (int i = 0; i < 100; i++)
            {
                System.Windows.Forms.Application.DoEvents();
                if (condition()) return true;
                Thread.Sleep(50);
            }
            return false;
        }
    }
}
