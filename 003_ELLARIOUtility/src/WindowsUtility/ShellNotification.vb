Namespace WindowsUtility
Public Class ShellNotification

    Private Const SHCNE_ASSOCCHANGED As Integer = &H8000000
    Private Const SHCNF_IDLIST As Integer = 0

    Private Declare Auto Sub SHChangeNotify Lib "shell32.dll" (ByVal wEventId As Integer, _
        ByVal uFlags As Integer, ByVal dwItem1 As IntPtr, ByVal dwItem2 As IntPtr)

    ''' <summary>
    ''' Tells the Windows shell that file associations changed, so it refreshes icons and open
    ''' commands. Where there is no shell32 (Mono) there is no shell to tell.
    ''' </summary>
    Public Shared Sub NotifyOfChange()
        Try
            SHChangeNotify(SHCNE_ASSOCCHANGED, SHCNF_IDLIST, IntPtr.Zero, IntPtr.Zero)
        Catch ex As DllNotFoundException
        Catch ex As EntryPointNotFoundException
        End Try
    End Sub

End Class
End Namespace
