/*
 * Reports unhandled exceptions from both the app domain and the Windows Forms UI thread. The
 * handlers log the exception and, except for an unauthorized-access exception from the app domain,
 * pass it to ReportException. ReportException captures the shell window and its owned forms, hides
 * them and shows the exception reporter with the exported grid log attached. For a non-terminating
 * exception it then either exits the thread or warns the user and restores the windows. Shell must
 * be set beforehand for the screenshots and the restore path to run.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using NLog;
using ExceptionReporting;
using ExceptionReporting.Providers;
using ExceptionReporting.Core;

namespace MelbeLia{
    public class FacpExceptionReporting{
        
        /// <summary>
        /// Shared by every report; ReportException reads it for screenshots, hiding, showing and
        /// the closing check.
        /// </summary>
        private static ShellForm _shell;
        public static ShellForm Shell{
            get { return FacpExceptionReporting._shell; }
            set { FacpExceptionReporting._shell = value; }
        }


        /// <summary>
        /// Sets up delegates to report on unhandled exceptions that arise.
        /// </summary>
        public static void SetUpExceptionHandlers()
        {
            // Sends UI-thread exceptions to Application.ThreadException instead of the default
            // dialog; Windows Forms requires this before any window is created.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException, true);
            AppDomain.CurrentDomain.UnhandledException += AppDomainUnhandledException;
            Application.ThreadException += ApplicationThreadException;
        }

        internal static void AppDomainUnhandledException(object sender, UnhandledExceptionEventArgs e){
            Exception ex = e.ExceptionObject as Exception;
            // An unauthorized-access exception only disconnects the USB connection and logs a
            // warning; no report is shown.
            if (ex is UnauthorizedAccessException){
                UsbConnection.SafeDisconnect();
                Log.WarnException("An application domain exception occurred.", ex);
            }else{
                Log.FatalException("An application domain exception occurred.", ex);
                // A non-Exception object thrown leaves ex null, and ReportException then returns
                // at once.
                ReportException(ex, e.IsTerminating);
            }
        }

        /// <summary>
        /// UI-thread exceptions are passed as non-terminating, so after the report the program
        /// either exits the thread or restores the windows.
        /// </summary>
        internal static void ApplicationThreadException(object sender, ThreadExceptionEventArgs e){
            Log.FatalException("An application thread exception occurred.", e.Exception);
            ReportException(e.Exception, false);
        }

        /// <summary>
        /// Reports an exception.
        /// </summary>
        /// <param name="ex">The exception.</param>
        /// <param name="isTerminating">Indicates true if the exception was terminal.</param>
        public static void ReportException(Exception ex, bool isTerminating) {
            if(ex == null)return;
            ExceptionReporting.ExceptionReporter reporter = new ExceptionReporting.ExceptionReporter();
            // Store snapshots of the form(s) to allow review of the current state
            List<Bitmap> screenShotImage = new List<Bitmap>();
            // If _shell is null, reading its Location throws here and the empty catch skips all
            // screenshots and hiding; the report is still shown without a screenshot.
            try{
                Rectangle r = new Rectangle(_shell.Location, _shell.Size);
                Bitmap screenshot = SCapture.ScreenRectangle(r, false);
                screenShotImage.Add(screenshot);
                // Each owned form is captured before it is hidden, so the images show the windows
                // as they were when the error occurred.
                foreach (Form f in _shell.OwnedForms){
                    r = new Rectangle(f.Location, f.Size);
                    screenshot = SCapture.ScreenRectangle(r, false);
                    screenShotImage.Add(screenshot);
                    // Hiding is marshalled to the form's own thread when called from another
                    // thread.
                    if (f.InvokeRequired){
                        f.Invoke(new HideFormDelegate(FacpExceptionReporting.HideForm), f);
                    }else{
                        f.Hide();
                    }
                }
                if (_shell != null){
                    if (_shell.InvokeRequired){
                        _shell.Invoke(new HideFormDelegate(FacpExceptionReporting.HideForm), _shell);
                    }else{
                        _shell.Hide();
                    }
                }
                reporter.Config.ScreenshotImage = SCapture.ArrangeImages(screenShotImage);
                reporter.Config.TakeScreenshot = true;
            }catch { }
            // End store snapshots of the form(s) to allow review of the current state
            DisplayExceptionReporter(reporter, ex, isTerminating);

            // force the application to shutdown for fatal errors.
            if (!isTerminating){
                // Reached only for non-terminating exceptions; a terminating one ends after the
                // report with nothing hidden restored.
                if (_shell == null){
                    Log.Info("The shell window was not found during an exception. The application thread is being force closed.");
                    Application.ExitThread();
                }else if (_shell.IsClosing){
                    // the shell processed an unhandled exception during closing, just exit the thread.
                    Log.Info("The application thread is being forced closed.");
                    Application.ExitThread();
                }else{
                    // The shell and its owned forms were hidden above, so they are shown again
                    // only after the user dismisses this warning.
                    MessageBox.Show("You may continue using the program, but it is recommended that you save your work and restart it.",
                        "Error detected", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    // restore the form(s)
                    if (_shell.InvokeRequired){
                        _shell.Invoke(new ShowFormDelegate(FacpExceptionReporting.ShowForm), _shell);
                    }else{
                        _shell.Show();
                    }
                    foreach (Form f in _shell.OwnedForms){
                        if (f.InvokeRequired){
                            f.Invoke(new ShowFormDelegate(FacpExceptionReporting.ShowForm), f);
                        }else{
                            f.Show();
                        }
                    }
                }
            }
        }

        private delegate void ShowFormDelegate(System.Windows.Forms.Form form);
        private static void ShowForm(System.Windows.Forms.Form form){
            form.Show();
        }

        private delegate void HideFormDelegate(System.Windows.Forms.Form form);
        private static void HideForm(System.Windows.Forms.Form form){
            form.Hide();
        }

        private static void DisplayExceptionReporter(ExceptionReporting.ExceptionReporter reporter, Exception e, bool isTerminating){
            ExceptionReportInfo ri = reporter.Config;
            ri.MailMethod = ExceptionReportInfo.EmailMethod.SimpleMAPI;
            ri.EmailReportAddress = "support@talsalix.example";
            ri.ContactMessageTop = "The numbers below may be used to contact support";
            ri.CompanyName = "Talsalix";
            ri.Fax = "(555) 555-0101";
            ri.ContactEmail = "techservices@talsalix.example";
            ri.Phone = "(555) 555-0100";
            ri.WebUrl = "www.talsalix.example";
            string s = "Please describe what you were doing when the error occurred in the area below.";
            // Appends four line breaks after the prompt, leaving blank lines for the user to type
            // below it.
            s = string.Format("{0}{1}{1}{1}{1}", s, Environment.NewLine);
            ri.EmailBodyHeader = s;
            ri.EmailSubject = string.Format("Error report for {0}: {1}",Company.ProductName, e.Message);
            ri.ShowFullDetail = false;
            ri.ShowLessMoreDetailButton = true;
            ri.ShowFlatButtons = false;
            ri.ShowContactTab = true;
            ri.ShowConfigTab = false;
            ri.TitleText = "Error report";
            bool logAttached = false;
            try{
                // If the target is missing or has another type, the lookup or cast throws and the
                // catch leaves logAttached false.
                DataGridViewTarget t = (DataGridViewTarget)NLog.LogManager.Configuration.FindTargetByName("DataGridViewLogTarget");
                string filename = t.Filename;
                if (System.IO.File.Exists(filename)) System.IO.File.Delete(filename);
                // Export catches its own errors, so success is judged by whether the file exists
                // afterwards; the file is deleted first so a stale export is not attached.
                t.Export(filename);
                if (System.IO.File.Exists(filename)){
                    ri.AddFileAttachment(filename);
                    logAttached = true;
                }
            }catch { }
            if (!logAttached){
                try{
                    // Fallback attachment: the plain log file, with any failure ignored.
                    ri.AddFileAttachment(Log.FileName);
                }catch { }
            }
            // When called off the shell's UI thread, the reporter is shown on a new STA thread,
            // which Windows Forms dialogs need. The calling thread checks once per second until
            // the user closes the report, so the caller stays blocked until then.
            if (_shell != null && _shell.InvokeRequired){
                ExceptionReport er = new ExceptionReport(reporter, e);
                ThreadStart st = new ThreadStart(er.Show);
                Thread thread = new System.Threading.Thread(st);
                thread.SetApartmentState(ApartmentState.STA);
                thread.Start();
                while(thread.IsAlive){
                    // assuming that user isn't going to let the modal sleep all day
                    Thread.Sleep(1000);
                }
            }else{
                reporter.Show(new Exception[] { e });
            }
        }

        /// <summary>
        /// Holds the reporter and exception so a parameterless ThreadStart can show them on the new
        /// thread.
        /// </summary>
        private class ExceptionReport{
            private Exception _exception;
            private ExceptionReporter _reporter;

            public ExceptionReport(ExceptionReporter reporter, Exception e){
                _exception = e; _reporter = reporter;
            }

            public void Show(){
                _reporter.Show(new Exception[] { _exception });
            }

            public Exception Exception
            {
                get { return _exception; }
                set { _exception = value; }
            }
            public ExceptionReporter Reporter
            {
                get { return _reporter; }
                set { _reporter = value; }
            }
        }
    }
}
