using System;
using System.IO.Ports;
using Microsoft.Win32;
using System.Collections;
using System.Windows.Forms;

/// <summary>
/// Lists serial ports with a description taken from the registry.
/// </summary>
public class SerialPortFinder
{
   private string[] _PortNames;

   /// <summary>
   /// Entries read "COMn (description)". If enumeration throws, the result is whatever an earlier
   /// call left, or null on the first call.
   /// </summary>
   public string[] FindPorts()
   {
      try
      {
          // Get available PortNames
          _PortNames = SerialPort.GetPortNames();
          // Get Available port numbers
          if (_PortNames.Length > 0)
          {
              for (int i = 0; i <= _PortNames.Length - 1; i++)
              {
                  string portName = _PortNames[i];
                  _PortNames[i] = portName + " (" + GetPortNameDescription(portName) + ")";
              }
              Array.Sort(_PortNames,new NaturalOrder());
          }
          
      }
      catch{}

      return _PortNames;
   }


    /// <summary>
    /// Strips com port part of combo control strings
    /// </summary>
    /// <param name="cbo"></param>
    /// <returns></returns>
   public static string GetSelectedPort(ComboBox cbo) 
   {
      if (cbo.SelectedItem == null)
         return "";

       return GetPortName(cbo.SelectedItem.ToString());
   }



    /// <param name="portString"></param>
    /// <returns></returns>
   public static string GetPortName(string portString)
   {
       // Takes the first "COM" plus digits, e.g. "COM12 (Serial0)" gives "COM12". Returns an empty
       // string when nothing matches.
       string port = System.Text.RegularExpressions.Regex.Match(portString, @"COM(\d)+").Value;

       return port;
         
   }



	/// <param name="cbo">
	/// </param>
	/// <returns>
	/// </returns>
   public static void SetPortNameValues(ComboBox cbo, string selected)
   {
       cbo.Items.Clear();

      string[] PortList = SerialPort.GetPortNames();
      foreach (string portString in PortList)
      {
          string port = portString;
            
          string displayText = port + " (" + GetPortNameDescription(port) + ")";
           
          // FindString matches on prefix, so a port already listed is not added twice.
          if (cbo.FindString(displayText) == -1){
              
              cbo.Items.Add(displayText);
          }

          // An empty selected string is contained in every entry, so the last port listed ends up
          // selected.
          if (displayText.Contains(selected))
          {
              cbo.SelectedIndex = cbo.Items.IndexOf(displayText);
          }
          
      }
   }


   public static void SetPortNameValues(ComboBox cbo)
   {
       SetPortNameValues(cbo, "");
   }


	/// <param name="portName">
	/// Portname string returned from system.io.SerialPort
	/// </param>
	/// <returns>
	/// The friendly part, stripped of excess variables
	/// </returns>
	private static string GetPortNameDescription(string portName)
    {
      RegistryKey rkey = null;
      string portstr = null;


      //  default value
      portstr = "";

      // device driver info is stored in the HKEY_LOCAL_MACHINE\HARDWARE\DEVICEMAP\SERIALCOMM subkey of the Regkey
      try
      {
         // get the device info from HKEY_LOCAL_MACHINE\HARDWARE\DEVICEMAP\SERIALCOMM
         rkey = Microsoft.Win32.Registry.LocalMachine;
         rkey = rkey.OpenSubKey("HARDWARE\\\\DEVICEMAP\\\\SERIALCOMM");

         // go through each value to see if there is a PortName we are interested in.
		  var vntKeys = rkey.GetValueNames();

          foreach (var vntKey in vntKeys) {
            
            if (rkey.GetValue(vntKey).ToString() == portName) {
                portstr = vntKey;
            
            }
            
		  }

          if (System.Environment.OSVersion.Platform == PlatformID.Win32Windows & System.Environment.OSVersion.Version.MajorRevision < 5)
          {
            var names = GetUSBFriendlyNames();
            if (names.Contains(portstr))             
                portstr = "VCP"; //  legacy USB driver -- keep generic description
          } else {
            // Keeps the text after the last backslash, e.g. "\Device\Serial0" gives "Serial0".
            vntKeys = portstr.Split('\\');
            if (vntKeys.Length > 0)
                portstr = vntKeys[vntKeys.Length - 1];
          }
          
      }
      catch (Exception ex)
      {
          System.Windows.Forms.MessageBox.Show(ex.Message);
      }

      return portstr;
   }



    /// <summary>
    /// Search HKLM registry key for FTDI device description entries
    /// </summary>
    /// <returns></returns>
    private static ArrayList GetUSBFriendlyNames()
    {
        RegistryKey rkey = null;
        RegistryKey rvalue = null;
        RegistryKey rsubkey = null;

        string portstr = null;

        //  default value
        portstr = "";

        ArrayList fnames = new ArrayList();

        try
        {
            // get the device info from HKEY_LOCAL_MACHINE\Enum\FTDIBUS
            rkey = Microsoft.Win32.Registry.LocalMachine;
            rkey = rkey.OpenSubKey("Enum\\\\FTDIBUS");

            var fvalues = rkey.GetSubKeyNames();
            foreach (var fvalue in fvalues)
            {
                rvalue = rkey.OpenSubKey(fvalue);
                var fsubvalues = rvalue.GetSubKeyNames();
                foreach (var fsubvalue in fsubvalues)
                {
                    rsubkey = rvalue.OpenSubKey(fsubvalue);
                    portstr = rsubkey.GetValue("DeviceDesc").ToString();
                    if (portstr.Contains("COM"))
                    {
                        portstr = System.Text.RegularExpressions.Regex.Match(portstr, @"COM(\d)*").Value;
                        if (!fnames.Contains(portstr))  fnames.Add(portstr);
                    }
                }
            }
        }
        catch (Exception ex)
        {
            System.Windows.Forms.MessageBox.Show(ex.Message);
        }

        return fnames;


    }


}
