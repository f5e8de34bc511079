' Turns unhandled exceptions from the application domain and from Windows Forms threads into an
' error report shown to the user. Both handlers log the exception and pass it to ReportException.
' ReportException captures a screenshot of the main form and its owned forms, hides them, and
' hands a prepared ExceptionReporter to DisplayExceptionReporter. That method fills in contact and
' email settings, attaches an exported log file and shows the report, on a separate STA thread
' when called off the UI thread. Shell must be assigned the main form beforehand, both for
' screenshots and for restoring the windows afterwards.
Imports ExceptionReporting
Imports ExceptionReporting.Core
Imports CALVEREX.CompanyInfo
Imports NLog.Targets
Imports System.Threading
Imports NLog

Public Class ExceptionReporting
    ''' <summary>
    ''' Main form shared by all handlers. When it is Nothing, the screenshot block fails inside its
    ''' Try and the step that shows the windows again is skipped.
    ''' </summary>
    Friend Shared Property Shell As frmMain

    Friend Shared Sub AppDomainUnhandledException(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
        ' Access-denied exceptions are only logged as warnings and never reach the report dialog.
        ' A non-Exception object becomes Nothing through TryCast, which ReportException ignores.
        If TypeOf ex Is UnauthorizedAccessException Then
            CALVEREX.FirmwareProgrammer.Logging.Log.WarnException("An application domain exception occurred.", ex)
            Return
        End If
        CALVEREX.FirmwareProgrammer.Logging.Log.FatalException("An application domain exception occurred.", ex)
        ReportException(ex, e.IsTerminating)
    End Sub

    Friend Shared Sub ApplicationThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        CALVEREX.FirmwareProgrammer.Logging.Log.FatalException("An application thread exception occurred.", e.Exception)
        ' Thread exceptions are passed as non-terminating, so the user is afterwards told they may
        ' continue.
        ReportException(e.Exception, False)
    End Sub

    Public Shared Sub ReportException(ByVal ex As Exception, ByVal isTerminating As Boolean)
        If ex Is Nothing Then Return

        Dim reporter As New ExceptionReporter()
        Dim screenshots As New List(Of Bitmap)()
        Dim b As Bitmap
        Dim rect As Rectangle
        ' Any failure while capturing or hiding, for example Shell not yet assigned, is swallowed.
        ' The report is then shown without a screenshot, because TakeScreenshot is set only after
        ' every step succeeds.
        Try
            rect = New Rectangle(Shell.Location, Shell.Size)
            b = SCapture.ScreenRectangle(rect, False)
            screenshots.Add(b)

            For Each form As Form In Shell.OwnedForms
                rect = New Rectangle(form.Location, form.Size)
                b = SCapture.ScreenRectangle(rect, False)
                screenshots.Add(b)

                ' Hiding goes through Invoke when called from another thread, since a Windows
                ' Forms control may only be changed on the thread that created it.
                If form.InvokeRequired Then
                    form.Invoke(New HideFormDelegate(AddressOf HideForm), New Object() {form})
                Else
                    form.Hide()
                End If
            Next

            If Shell.InvokeRequired Then
                Shell.Invoke(New HideFormDelegate(AddressOf HideForm), New Object() {Shell})
            Else
                Shell.Hide()
            End If
            ' All captured bitmaps, main form first, are combined into one image for the report.
            reporter.Config.ScreenshotImage = SCapture.ArrangeImages(screenshots)
            reporter.Config.TakeScreenshot = True
        Catch
        End Try

        DisplayExceptionReporter(reporter, ex, isTerminating)

        ' After a terminating exception the windows stay hidden, as the process is ending.
        If Not isTerminating Then
            ' If the main form was already closing, this thread's message loop is ended instead of
            ' restoring the UI.
            If Shell IsNot Nothing AndAlso Shell.IsClosing Then
                CALVEREX.FirmwareProgrammer.Logging.Log.Info("The application thread is being forced closed.")
                Application.ExitThread()
                Return
            End If
            MessageBox.Show("You may continue using the program, but it is recommended that you save your work and restart it.", "Error detected", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' Shows the windows hidden before the report again, the main form first and then each
            ' owned form.
            If Shell IsNot Nothing Then
                If Shell.InvokeRequired Then
                    Shell.Invoke(New ShowFormDelegate(AddressOf ShowForm), New Object() {Shell})
                Else
                    Shell.Show()
                End If
                For Each form As Form In Shell.OwnedForms
                    If form.InvokeRequired Then
                        form.Invoke(New ShowFormDelegate(AddressOf ShowForm), New Object() {form})
                    Else
                        form.Show()
                    End If
                Next form
            End If
        End If
    End Sub

    Private Shared Sub ShowForm(ByVal form As Form)
        form.Show()
    End Sub

    Private Shared Sub HideForm(ByVal form As Form)
        form.Hide()
    End Sub

    Private Shared Sub DisplayExceptionReporter(ByVal reporter As ExceptionReporter, ByVal e As Exception, ByVal isTerminating As Boolean)
        Dim info As ExceptionReportInfo = reporter.Config


        ' Email settings
        info.MailMethod = ExceptionReportInfo.EmailMethod.SimpleMAPI
        info.EmailReportAddress = "errors@vendor.example"

        ' Contact settings
        info.ContactMessageTop = "The numbers below may be used to contact support"
        info.CompanyName = "Example Company"
        info.Fax = "(555) 010-0199"
        info.ContactEmail = "support@vendor.example"
        info.Phone = "(555) 010-0100"
        info.WebUrl = "www.vendor.example"

        ' Appearance settings
        Dim emailBodyHeader As String = "Please describe what you were doing when the error occurred in the area below."
        ' Appends four line breaks so the user gets empty lines to type into below the prompt.
        emailBodyHeader = String.Format("{0}{1}{1}{1}{1}", emailBodyHeader, Environment.NewLine)
        info.EmailBodyHeader = emailBodyHeader
        info.EmailSubject = String.Format("Error report for {0}: {1}", Company.ProductName, e.Message)
        info.ShowFullDetail = False
        info.ShowLessMoreDetailButton = True
        info.ShowFlatButtons = False
        info.ShowContactTab = True
        info.ShowConfigTab = False
        info.TitleText = "Error report"

        Dim logExportSuccess As Boolean = False
        Try
            ' The lookup result is cast to the grid log target. If the target is missing or of
            ' another type, the exception lands in the Catch and the fallback attachment below is
            ' used.
            Dim target As DataGridViewTarget = LogManager.Configuration.FindTargetByName(Constants.ObjectNames.DataGridViewLogTarget)
            Dim filename As String = target.Filename
            ' Deleting first means the later existence check proves that this export wrote the
            ' file, not an earlier run.
            If IO.File.Exists(filename) Then IO.File.Delete(filename)
            target.Export(filename)
            If IO.File.Exists(filename) Then
                info.AddFileAttachment(filename)
                logExportSuccess = True
            End If
        Catch ex As Exception
        End Try

        ' Falls back to the regular log file when the export produced no file.
        If Not logExportSuccess Then
            Try
                info.AddFileAttachment(Logging.Log.FileName)
            Catch
            End Try
        End If

        info = Nothing
        ' Off the UI thread, the report is shown on a new STA thread, which Windows Forms dialogs
        ' need. This caller polls once a second until that thread ends, so it stays blocked as
        ' with a modal call.
        If _shell IsNot Nothing AndAlso _shell.InvokeRequired Then
            Dim report As New ExceptionReport(reporter, e)
            Dim ts As New ThreadStart(AddressOf report.Show)
            Dim t As New Thread(ts)
            t.SetApartmentState(ApartmentState.STA)
            t.Start()

            While t.IsAlive
                Thread.Sleep(1000)
            End While
        Else
            reporter.Show(e)
        End If
    End Sub

    ''' <summary>
    ''' Holds the reporter and the exception so that the parameterless Show can serve as a
    ''' ThreadStart target.
    ''' </summary>
    Private Class ExceptionReport
        Private _exception As Exception
        Private _reporter As ExceptionReporter
        Sub New(ByVal reporter As ExceptionReporter, ByVal e As Exception)
            _exception = e
            _reporter = reporter
        End Sub

        Public Sub Show()
            _reporter.Show(_exception)
        End Sub

        Public Property Exception As Exception
            Get
                Return _exception
            End Get
            Set(ByVal value As Exception)
                _exception = value
            End Set
        End Property

        Public Property Reporter As ExceptionReporter
            Get
                Return _reporter
            End Get
            Set(ByVal value As ExceptionReporter)
                _reporter = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Delegates matching HideForm and ShowForm, used with Control.Invoke to run them on the form's
    ''' own thread.
    ''' </summary>
    Private Delegate Sub HideFormDelegate(form As Form)

    Private Delegate Sub ShowFormDelegate(form As Form)
End Class
