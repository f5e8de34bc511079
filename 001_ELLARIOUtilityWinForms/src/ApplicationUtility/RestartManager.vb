Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace ApplicationUtility
    Public Class RestartManager

        <DllImport("kernel32.dll", EntryPoint:="RegisterApplicationRestart", CharSet:=CharSet.Auto, SetLastError:=False)>
        Private Shared Function RegisterApplicationRestart(ByVal pszCommandline As String, ByVal dwFlags As Integer) As UInteger
        End Function

        Private Shared WM_QUERYENDSESSION As Integer = &H11
        Private Shared ENDSESSION_CLOSEAPP As Integer = 1
        Private Shared WM_ENDSESSION As Integer = _
        &H16
        Public Shared Sub RegisterForApplicationRestart(commandLine As String, Optional flags As Integer = 0)
            Dim wv As Utility.WindowsUtility.WindowsVersions = WindowsUtility.WindowsVersion.GetWindowsVersion()
            ' RegisterApplicationRestart exists only from Vista on, so the version check stops
            ' older Windows from failing to find the entry point. On older Windows the call is
            ' skipped without notice.
            If wv >= Utility.WindowsUtility.WindowsVersions.WindowsVista Then
                RegisterApplicationRestart(commandLine, flags)
            End If
            ' - calling RegisterApplicationRestart with a null reference or empty string for pszCommandLine removes the application from the restart list.
        End Sub


        <DebuggerStepThrough()>
        Public Shared Function RestartMessageReceived(ByRef msg As Message) As Boolean
            ' True only when LParam has the ENDSESSION_CLOSEAPP bit set, so an ordinary shutdown or
            ' logoff message returns False.
            If ((msg.Msg = WM_QUERYENDSESSION) _
                Or (msg.Msg = WM_ENDSESSION)) _
                AndAlso ((msg.LParam.ToInt64() And ENDSESSION_CLOSEAPP) <> 0) Then

                Return True
            End If

            Return False
        End Function


    End Class

End Namespace
