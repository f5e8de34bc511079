/*
 * Polls the serial port list on a Windows Forms timer and raises PortConnected and
 * PortDisconnected with display keys of the form "NAME (description)", where the description comes
 * from the registry SERIALCOMM map. Each tick runs a mark-and-sweep over _ports: ports seen now
 * are marked true, then a sweep over a copy clears the marks and removes entries that were not
 * re-marked. The constructor starts the timer, so detection begins without calling Start. The
 * static helpers fill a ComboBox with the same display keys, so a selection matches the event
 * payloads.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO.Ports;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using ELLARIO.Utility;

namespace MelbeLia
{
    public class PortWatcher
    {
        private const int DEFAULT_INTERVAL = 1000;

        /// <summary>
        /// The setter moves the Tick handler from the old timer to the new one, so replacing the
        /// timer never leaves CheckForPortName attached twice.
        /// </summary>
        private System.Windows.Forms.Timer _timer
        {
            get { return __timer; }
            set
            {
                if (__timer != null)
                {
                    __timer.Tick -= CheckForPortName;
                }
                __timer = value;
                if (__timer != null)
                {
                    __timer.Tick += CheckForPortName;
                }
            }
        }

        public event System.EventHandler<EventArgs<string>> PortConnected;

        public event System.EventHandler<EventArgs<string>> PortDisconnected;

        /// <summary>
        /// Setting Interval restarts the timer even after Stop.
        /// </summary>
        public int Interval
        {
            get { return _interval; }
            set
            {
                _interval = value;
                _timer.Stop();
                _timer.Interval = value;
                _timer.Start();
            }
        }

        private int _interval = DEFAULT_INTERVAL;

        /// <summary>
        /// The key is the display key. The value is true when the port has been seen since the last
        /// sweep.
        /// </summary>
        private Dictionary<string, bool> _ports = new Dictionary<string, bool>();

        private System.Windows.Forms.Timer __timer;

        public PortWatcher() : this(DEFAULT_INTERVAL)
        {
        }

        /// <summary>
        /// The first tick finds _ports empty, so every port present at that time raises
        /// PortConnected.
        /// </summary>
        public PortWatcher(int interval)
        {
            _timer = new System.Windows.Forms.Timer();
            _timer.Interval = interval;
            _timer.Start();
            _interval = interval;

            string[] ports = SerialPort.GetPortNames();
            Log.Debug("Initializing port watcher. Found {0} ports: {1}", ports.Length, string.Join(", ", ports));
        }

        public void Start()
        {
            _timer.Start();
        }

        public void Stop()
        {
            _timer.Stop();
        }

        /// <summary>
        /// A Windows Forms Timer raises Tick on the UI thread, and both events fire synchronously
        /// inside this call.
        /// </summary>
        public void CheckForPortName(object sender, System.EventArgs e)
        {
            try
            {
                string[] currentPorts = SerialPort.GetPortNames();

                bool portsChanged = false;
                for (int i = 0; i <= currentPorts.Length - 1; i++)
                {
                    string displayName = GetPortKeyFromName(currentPorts[i]);
                    if (_ports.ContainsKey(displayName))
                    {
                        _ports[displayName] = true;
                    }
                    else
                    {
                        Log.Debug("Adding watched port: {0}", displayName);
                        portsChanged = true;
                        _ports.Add(displayName, true);
                        if (PortConnected != null)
                        {
                            PortConnected(this, new EventArgs<string>(displayName));
                        }
                    }
                }

                // The sweep removes entries, and removing from a Dictionary while enumerating its
                // own Keys throws InvalidOperationException, hence the copy.
                Dictionary<string, bool> checkingPorts = ClonePortsList(_ports);
                if (checkingPorts.Count != _ports.Count)
                {
                    Log.Warn("Watching {0} ports, but {1} ports were cloned for disconnection check.", _ports.Count, checkingPorts.Count);
                }

                foreach (var p in checkingPorts.Keys)
                {
                    string displayName = p;
                    // Trace: tick 1 adds COM3 as true and raises PortConnected, then this sweep
                    // sets it false. On tick 2 it is re-marked true, then set false again. Tick 3
                    // misses it, so it is still false here and is removed with PortDisconnected on
                    // the first tick it is absent. Because the key includes the description, a
                    // changed description shows up as a disconnect of the old key and a connect of
                    // the new one.
                    if (_ports[displayName])
                    {
                        _ports[displayName] = false;
                    }
                    else
                    {
                        Log.Debug("Removing watched port: {0}", displayName);
                        portsChanged = true;
                        _ports.Remove(displayName);
                        if (PortDisconnected != null)
                        {
                            PortDisconnected(this, new EventArgs<string>(displayName));
                        }
                    }
                }

                if (portsChanged)
                {
                    if (_ports.Keys.Count > 0)
                    {
                        string[] ports = new string[_ports.Keys.Count];
                        _ports.Keys.CopyTo(ports, 0);
                        Log.Debug("Ports were changed. Watching {0} of {1} ports: {2}", ports.Length, currentPorts.Length, string.Join(", ", ports));
                    }
                    else
                    {
                        Log.Debug("Ports were changed. Watching 0 of {0} ports.", currentPorts.Length);
                    }
                }
            }
            catch (System.Exception ex)
            {
                Log.DebugException("Could not check for port changes.", ex);
                // After this reset, the next successful tick reports every present port as newly
                // connected, with no PortDisconnected for the dropped entries.
                _ports = new Dictionary<string, bool>();
            }
        }

        private static Dictionary<string, bool> ClonePortsList(Dictionary<string, bool> ports)
        {
            var result = new Dictionary<string, bool>();
            foreach (string p in ports.Keys)
            {
                result[p] = ports[p];
            }
            return result;
        }

        private static string GetPortKeyFromName(string name)
        {
            // A port with no registry match becomes "COM3 ()".
            return name + " (" + GetPortNameDescription(name) + ")";
        }

        public static void SetPortNameValues(object obj, string selected)
        {
            // If obj is not a ComboBox, the cast throws InvalidCastException. Items are only
            // added, never removed. FindString matches by prefix, so any existing item that begins
            // with the display key suppresses the add.
            var cbo = (System.Windows.Forms.ComboBox)obj;

            string[] ports = SerialPort.GetPortNames();
            for (int i = 0; i <= ports.Length - 1; i++)
            {
                string p = ports[i];
                string displayName = GetPortKeyFromName(p);
                if (cbo.FindString(displayName) == -1) cbo.Items.Add(displayName);
                // The last port whose name contains selected wins. With the empty string every
                // port matches, so the last listed port ends up selected.
                if (p.Contains(selected))
                {
                    cbo.SelectedIndex = cbo.Items.IndexOf(displayName);
                }
            }
        }

        public static void SetPortNameValues(object obj)
        {
            SetPortNameValues(obj, "");
        }

        /// <summary>
        /// Searches the SERIALCOMM values for one whose data equals portName and takes that value's
        /// name. The last match wins, and with no match the result is an empty string.
        /// </summary>
        public static string GetPortNameDescription(string portName)
        {
            RegistryKey rk = null;
            string description = null;

            description = "";
            var registryPermission = new System.Security.Permissions.RegistryPermission(
                System.Security.Permissions.RegistryPermissionAccess.Read,
                "HARDWARE\\\\DEVICEMAP\\\\SERIALCOMM");
            registryPermission.Assert();

            try
            {
                rk = Registry.LocalMachine;
                rk = rk.OpenSubKey("HARDWARE\\\\DEVICEMAP\\\\SERIALCOMM");

                string[] s = rk.GetValueNames();

                foreach (var portNumber in s)
                {
                    if (rk.GetValue(portNumber).ToString() == portName)
                    {
                        description = portNumber;
                    }
                }

                // On all but NT versions below 5, only the part after the last backslash is kept,
                // so a name a\b\c yields c and a name without a backslash stays whole.
                if ((System.Environment.OSVersion.Platform == System.PlatformID.Win32NT) & (System.Environment.OSVersion.Version.Major < 5))
                {
                    // do nothing for Windows NT      
                }
                else
                {
                    s = description.Split('\\');
                    description = s[s.Length - 1];
                }
            }
            catch (System.Exception ex)
            {
                // Any failure, such as a missing key or null value data, is shown in a message
                // box, and the description found so far is returned.
                System.Windows.Forms.MessageBox.Show(ex.Message);
            }

            return description;
        }
    }
}
