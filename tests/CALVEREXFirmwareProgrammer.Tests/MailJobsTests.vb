Imports System.IO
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
                ' The Help menu's email item must produce a mail whose Log.xml part is the log
                ' export.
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
                ' The terminal tab is selected and given time before its capture-file Email button
                ' is pressed.
                f.tabPages.SelectedTab = f.tabTerminal
                Ui.Pump(300)
                f.btnTerminalEmailCaptureFile.PerformClick()
                Dim mail = WaitForMail(outbox)
                Assert.Contains("Subject: Serial port capture from", mail)
                Assert.Contains("Starting serial port capture", Attachment(mail, "SerialCapture.txt"))
            End Sub)
    End Sub

    ''' <summary>
    ''' Starts the program with a new, empty outbox for the mail client stand-in.
    ''' </summary>
    Private Shared Sub RunWithOutbox(ByVal body As Action(Of frmMain, String))
        ' Each run gets a new outbox name. MAIL_OUTBOX is set before the program starts, so the
        ' program is started with it already set.
        Dim outbox = Path.Combine(Path.GetTempPath(), "outbox" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MAIL_OUTBOX", outbox)
        Ui.RunProgram(New String() {}, Sub(f) body(f, outbox))
    End Sub

    Private Shared Function WaitForMail(ByVal outbox As String) As String
        ' The loop polls every 50 ms for up to 10 s, and the folder may not exist yet. Once a mail
        ' shows up there are 200 ms more before it is read, and Single() fails if there are two.
        Dim until = DateTime.Now.AddSeconds(10)
        Do Until Directory.Exists(outbox) AndAlso Directory.GetFiles(outbox, "*.eml").Length > 0
            If DateTime.Now > until Then Throw New TimeoutException("No mail in " & outbox)
            Ui.Pump(50)
        Loop
        Ui.Pump(200)
        Return File.ReadAllText(Directory.GetFiles(outbox, "*.eml").Single())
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
        ' The part body starts after the blank line (CRLF CRLF, 4 characters) that follows the
        ' matching header. It ends at the next "--" boundary, which can't occur in base64 because
        ' its alphabet has no "-".
        start = mail.IndexOf(vbCrLf & vbCrLf, start) + 4
        Dim encoded = mail.Substring(start, mail.IndexOf("--", start) - start)
        ' Line breaks in the base64 are stripped before decoding. ISO-8859-1 maps each byte to one
        ' character, so any attachment bytes decode into a string.
        Return Encoding.GetEncoding("ISO-8859-1").GetString(Convert.FromBase64String(Regex.Replace(encoded, "\s", "")))
    End Function
End Class
