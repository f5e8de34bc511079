using System;
using System.Windows.Forms;
using MelbeLia;

namespace FacpListener
{
    /// <summary>
    /// The start of FacpListener, the fire alarm panel event monitor.
    /// </summary>
    public static class Program
    {
        [STAThread]
        public static void Main()
        {
            // Error handling:
            FacpExceptionReporting.SetUpExceptionHandlers();
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // Logging:
            Log.AddDgvTarget();
            NLoggerService.AddCsvTarget();
            Log.LogLevel = LogLevel.Debug;
            Log.LogApplicationInfo();
            Log.LogEnvironmentInfo();

            Log.Debug("Starting...");
            MainForm shell = new MainForm();
            FacpExceptionReporting.Shell = shell;
            Application.Run(shell);
            Log.Debug("Exiting application.");
        }

        /// <summary>
        /// Saves the settings; a failure is logged and reported as false.
        /// </summary>
        public static bool TrySaveSettings(FacpListening.Properties.Settings settings)
        {
            try
            {
                settings.Save();
                return true;
            }
            catch (Exception ex)
            {
                Log.WarnException("The settings could not be saved.", ex);
                return false;
            }
        }
    }
}
