using System.IO.Ports;

namespace MelbeLia
{
    /// <summary>
    /// Works around serial driver faults before a port is opened, and forces ports closed. Under
    /// Mono there is nothing to fix before opening.
    /// </summary>
    public static class SerialPortFixer
    {
        public static void Execute(string portName)
        {
        }

        public static void SafeDisconnect(SerialPort port)
        {
            try
            {
                if (port.IsOpen) port.Close();
            }
            catch (System.Exception ex)
            {
                Log.WarnException("The port could not be closed.", ex);
            }
        }
    }
}
