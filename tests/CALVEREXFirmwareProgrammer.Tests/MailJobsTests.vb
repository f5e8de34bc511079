Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports CALVEREX.FirmwareProgrammer

''' <summary>
''' The jobs of the started program that end at the user's mail client, read back from the .eml
''' files the mail client stand-in writes into MAIL_OUTBOX.
''' </summary>
Public Class MailJobsTests

    <Fact>
    Public Sub HelpEmailLog_AttachesTheLogExportedAsXml()
        Ui.InProgram(Of MailJobsTests)(NameOf(HelpEmailLog))
    End Sub

    Private Shared Sub HelpEmailLog()
        RunWithOutbox(
            Sub(f, outbox)
                f.mnuEmailLogFile.PerformClick()
                Dim mail = WaitForMail(outbox)
                Assert.Matches("Subject: .* log file", mail)
                Assert.Contains("<LogExport file=""Log.xml"">", Attachment(mail, "Log.xml"))
            End Sub)
    End Sub

    <Fact>
    Public Sub LogWindowEmail_AttachesTheLog()
        Ui.InProgram(Of MailJobsTests)(NameOf(LogWindowEmail))
    End Sub

    Private Shared Sub LogWindowEmail()
        RunWithOutbox(
            Sub(f, outbox)
                f.mnuViewLog.PerformClick()
                Ui.Pump(300)
                Dim view = Application.OpenForms.OfType(Of DataGridViewTargetView)().Single()
                view.mnuEmail.PerformClick()
                Dim mail = WaitForMail(outbox)
                Assert.Contains("<LogExport file=""Log.xml"">", Attachment(mail, "Log.xml"))
            End Sub)
    End Sub

    <Fact>
    Public Sub TerminalCaptureEmail_AttachesTheCaptureFile()
        Ui.InProgram(Of MailJobsTests)(NameOf(TerminalCaptureEmail))
    End Sub

    Private Shared Sub TerminalCaptureEmail()
        RunWithOutbox(
            Sub(f, outbox)
                f.tabPages.SelectedTab = f.tabTerminal
                Ui.Pump(300)
                f.btnTerminalEmailCaptureFile.PerformClick()
                Dim mail = WaitForMail(outbox)
                Assert.Contains("Subject: Serial port capture from", mail)
                Assert.Contains("Starting serial port capture", Attachment(mail, "SerialCapture.txt"))
            End Sub)
    End Sub

    <Fact>
    Public Sub ErrorReport_IsMailedWithScreenshotAndLog()
        Ui.InProgram(Of MailJobsTests)(NameOf(ErrorReport))
    End Sub

    Private Shared Sub ErrorReport()
        RunWithOutbox(
            Sub(f, outbox)
                Dim answered As New List(Of String)
                ' The user presses Email on the report, OK on the message that follows, Close on the
                ' report and OK on the last message. One timer a button: a click that opens a
                ' message waits in it while another timer answers it.
                Dim report = Function(form As Form) form.GetType().Name = "ExceptionReportView"
                Dim email = Answer("Email", Function(form) report(form) AndAlso answered.Count = 0, answered)
                Dim ok = Answer("OK", Function(form) form.GetType().Name.Contains("MessageBox"), answered)
                Dim close = Answer("Close", Function(form) report(form) AndAlso answered.Count = 2, answered)
                ' What Windows Forms does with an exception on the UI thread.
                Application.OnThreadException(New InvalidOperationException("Simulated fault"))
                email.Stop()
                ok.Stop()
                close.Stop()
                Dim mail = WaitForMail(outbox)
                Assert.Equal({"Email", "OK", "Close", "OK"}, answered)
                Assert.Contains("To: errors@vendor.example", mail)
                Assert.Contains("System.InvalidOperationException: Simulated fault", Body(mail))
                Assert.Contains("<LogExport file=""Log.xml"">", Attachment(mail, "Log.xml"))
                Assert.Equal(&H89, AscW(Attachment(mail, "ExceptionReport.png")(0)))
                Assert.True(f.Visible)
            End Sub)
    End Sub

    ''' <summary>
    ''' Clicks the button with the given text on open forms that pass the filter, noting each click.
    ''' </summary>
    Private Shared Function Answer(ByVal buttonText As String, ByVal filter As Func(Of Form, Boolean), ByVal answered As List(Of String)) As Timer
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick,
            Sub()
                For Each form In Application.OpenForms.Cast(Of Form)().ToList()
                    Dim button = AllControls(form).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = buttonText)
                    If button Is Nothing OrElse Not filter(form) Then Continue For
                    answered.Add(buttonText)
                    button.PerformClick()
                    Return
                Next
            End Sub
        timer.Start()
        Return timer
    End Function

    ''' <summary>
    ''' Starts the program with a new, empty outbox for the mail client stand-in.
    ''' </summary>
    Private Shared Sub RunWithOutbox(ByVal body As Action(Of frmMain, String))
        Dim outbox = Path.Combine(Path.GetTempPath(), "outbox" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MAIL_OUTBOX", outbox)
        Ui.RunProgram(New String() {}, Sub(f) body(f, outbox))
    End Sub

    Private Shared Function WaitForMail(ByVal outbox As String) As String
        Dim until = DateTime.Now.AddSeconds(10)
        Do Until Directory.Exists(outbox) AndAlso Directory.GetFiles(outbox, "*.eml").Length > 0
            If DateTime.Now > until Then Throw New TimeoutException("No mail in " & outbox)
            Ui.Pump(50)
        Loop
        Ui.Pump(200)
        Return File.ReadAllText(Directory.GetFiles(outbox, "*.eml").Single())
    End Function

    Private Shared Function Body(ByVal mail As String) As String
        Return Part(mail, "Content-Type: text/plain")
    End Function

    Private Shared Function Attachment(ByVal mail As String, ByVal fileName As String) As String
        Return Part(mail, "filename=""" & fileName & """")
    End Function

    ''' <summary>
    ''' The decoded (base64) content of the MIME part whose headers hold the given text.
    ''' </summary>
    Private Shared Function Part(ByVal mail As String, ByVal header As String) As String
        Dim start = mail.IndexOf(header)
        Assert.True(start >= 0, "No part with " & header)
        start = mail.IndexOf(vbCrLf & vbCrLf, start) + 4
        Dim encoded = mail.Substring(start, mail.IndexOf("--", start) - start)
        Return Encoding.GetEncoding("ISO-8859-1").GetString(Convert.FromBase64String(Regex.Replace(encoded, "\s", "")))
    End Function

    Private Shared Function AllControls(ByVal parent As Control) As List(Of Control)
        Dim found As New List(Of Control)
        For Each child As Control In parent.Controls
            found.Add(child)
            found.AddRange(AllControls(child))
        Next
        Return found
    End Function
End Class
