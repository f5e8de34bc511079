Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports ELLARIO.Utility
Imports ELLARIO.Utility.ApplicationUtility
Imports ELLARIO.Utility.WinForms.ApplicationUtility

''' <summary>
''' The update check's time-out, error and feedback paths, against a server on this machine that
''' never answers or a port nobody listens on.
''' </summary>
Public Class AutoUpdateFormTests

    <Fact>
    Public Sub ACheckWhoseRequestTimesOutGivesItsStatusAndEnds()
        ' Port 0 lets the system choose a free port. The listener accepts TCP connections but
        ' never reads or answers, so an HTTP request to it can only time out.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Dim statuses = Watch()
        Try
            ' Timeout is shared static state; 500 ms keeps this test short, and the Finally block
            ' sets it back to 5000 for the tests that follow.
            AutoUpdateForm.Timeout = 500
            Ui.Run(
                Sub(form)
                    AutoUpdateForm.CheckForUpdate(form, Url(silent))
                    ' Waiting for Done first means the whole check has finished, whatever order
                    ' the statuses arrive in.
                    WaitFor(Function() Seen(statuses, AutoUpdaterDownloadStatus.Done), 5000)
                    Assert.True(Seen(statuses, AutoUpdaterDownloadStatus.DownloadUpdateInfoFileTimedOut))
                End Sub)
        Finally
            AutoUpdateForm.Timeout = 5000
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AnErrorShowsItsMessageWithLineBreaks_OnlyWhenTheUserAsked()
        ' Url(Nothing) yields a port that was free a moment ago, so connections to it are refused
        ' and the download fails quickly.
        Dim nobody = Url(Nothing)
        Dim statuses = Watch()
        Ui.Run(
            Sub(form)
                Dim shown As New List(Of String)
                ' A WinForms timer on the test's UI thread plays the user: every 200 ms it records
                ' the text of any open message box, read from a private field by reflection, and
                ' closes the box.
                Dim user As New Timer With {.Interval = 200}
                AddHandler user.Tick,
                    Sub()
                        ' ToList copies the matches first, because closing a box changes OpenForms
                        ' while the loop runs.
                        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                            shown.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box)))
                            box.Close()
                        Next
                    End Sub
                user.Start()

                AutoUpdateForm.Owner = form
                ' When the user asked for feedback, exactly one message box is expected.
                AutoUpdateForm.CheckForUpdateWithUserFeedback(nobody)
                WaitFor(Function() Seen(statuses, AutoUpdaterDownloadStatus.Done), 10000)
                Assert.Single(shown)
                ' vbCr is removed so the check holds for both CRLF and LF; the message must start
                ' with the fixed prefix followed by a line break.
                Assert.StartsWith("An error occurred with the download: " & vbLf, shown(0).Replace(vbCr, ""))
                ' A literal backslash-n here would mean an escape sequence was never turned into a
                ' real line break.
                Assert.DoesNotContain("\n", shown(0))

                ' The check's thread writes to statuses, so the list is cleared under the same
                ' lock.
                SyncLock statuses
                    statuses.Clear()
                End SyncLock
                AutoUpdateForm.CheckForUpdate(form, nobody)
                WaitFor(Function() Seen(statuses, AutoUpdaterDownloadStatus.Done), 10000)
                ' The extra pump gives a stray message box time to appear; the count must still be
                ' one, because without feedback a failure is reported only as a status.
                Ui.Pump(500)
                Assert.True(Seen(statuses, AutoUpdaterDownloadStatus.DownloadUpdateInfoFileFailed))
                Assert.Single(shown)
                user.Stop()
            End Sub)
    End Sub

    Private Shared Function Watch() As List(Of AutoUpdaterDownloadStatus)
        Dim statuses As New List(Of AutoUpdaterDownloadStatus)
        ' The handler goes onto a shared static event, so the list also receives statuses from
        ' every check started after this call.
        AddHandler AutoUpdateForm.AutoUpdaterStatusChanged,
            Sub(sender As Object, e As EventArgs(Of AutoUpdaterMessage))
                SyncLock statuses
                    statuses.Add(e.Data.Status)
                End SyncLock
            End Sub
        Return statuses
    End Function

    ''' <summary>
    ''' Whether the status was reported; the list is filled from the check's own thread.
    ''' </summary>
    Private Shared Function Seen(ByVal statuses As List(Of AutoUpdaterDownloadStatus), ByVal status As AutoUpdaterDownloadStatus) As Boolean
        SyncLock statuses
            Return statuses.Contains(status)
        End SyncLock
    End Function

    ''' <summary>
    ''' The address of the listener, or of a free port when there is none.
    ''' </summary>
    Private Shared Function Url(ByVal listener As TcpListener) As String
        If listener Is Nothing Then
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            ' Stopping the probe frees the port again, but its LocalEndpoint still reports the
            ' port number, which then serves as an address nothing listens on.
            probe.Stop()
            listener = probe
        End If
        Return String.Format("http://127.0.0.1:{0}/updates", CType(listener.LocalEndpoint, IPEndPoint).Port)
    End Function

    ''' <summary>
    ''' Polls condition about every 50 ms while pumping messages, so UI-thread work keeps running;
    ''' it throws TimeoutException once the deadline has passed.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal milliseconds As Integer)
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        Do Until condition()
            If DateTime.Now > until Then Throw New TimeoutException("Not reached in " & milliseconds & " ms")
            Ui.Pump(50)
        Loop
    End Sub
End Class
