Imports System.Runtime.InteropServices

''' <summary>
''' Console for the --no-gui run of the windowed exe: on Windows it attaches to the console of the
''' process that started it; elsewhere (Mono) the console is already there.
''' </summary>
Friend Class Win32
    Private Const ATTACH_PARENT_PROCESS As Integer = -1
    Private Shared _attached As Boolean

    <DllImport("kernel32.dll")> _
    Private Shared Function AttachConsole(ByVal processId As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll")> _
    Private Shared Function FreeConsole() As Boolean
    End Function

    Private Shared ReadOnly Property IsWindows As Boolean
        Get
            Return Environment.OSVersion.Platform = PlatformID.Win32NT
        End Get
    End Property

    Public Shared Sub InitConsoleHandles()
        If Not IsWindows Then Return
        _attached = AttachConsole(ATTACH_PARENT_PROCESS)
        If _attached Then
            ' Re-opens the standard streams on the attached console.
            Console.SetOut(New IO.StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
            Console.SetError(New IO.StreamWriter(Console.OpenStandardError()) With {.AutoFlush = True})
        End If
    End Sub

    Public Shared Sub ReleaseConsoleHandles()
        Console.Out.Flush()
        If _attached Then
            FreeConsole()
            _attached = False
        End If
    End Sub
End Class
