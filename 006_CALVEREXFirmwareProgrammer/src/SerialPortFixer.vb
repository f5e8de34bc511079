Imports System.Runtime.InteropServices

''' <summary>
''' Clears the fAbortOnError flag that some Windows serial drivers leave set, which makes every
''' later read or write fail, before the port is opened. Under Mono there is nothing to fix.
''' </summary>
Friend Class SerialPortFixer
    ''' <summary>
    ''' GENERIC_READ and GENERIC_WRITE combined into one access mask; DCB_ABORT_ON_ERROR is the
    ''' fAbortOnError bit inside the DCB's packed Flags word.
    ''' </summary>
    Private Const GENERIC_READ_WRITE As UInteger = &HC0000000UI
    Private Const OPEN_EXISTING As Integer = 3
    Private Const DCB_ABORT_ON_ERROR As Integer = &H4000

    ''' <summary>
    ''' Sequential layout matches the Win32 DCB structure, whose single-bit fields are all packed
    ''' into Flags; the field order and sizes must not change.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure Dcb
        Public DCBlength As Integer
        Public BaudRate As Integer
        Public Flags As Integer
        Public wReserved As Short
        Public XonLim As Short
        Public XoffLim As Short
        Public ByteSize As Byte
        Public Parity As Byte
        Public StopBits As Byte
        Public XonChar As Byte
        Public XoffChar As Byte
        Public ErrorChar As Byte
        Public EofChar As Byte
        Public EvtChar As Byte
        Public wReserved1 As Short
    End Structure

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function CreateFile(ByVal name As String, ByVal access As UInteger, ByVal share As Integer, ByVal security As IntPtr, ByVal creation As Integer, ByVal flags As Integer, ByVal template As IntPtr) As Microsoft.Win32.SafeHandles.SafeFileHandle
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> _
    Private Shared Function GetCommState(ByVal handle As Microsoft.Win32.SafeHandles.SafeFileHandle, ByRef dcb As Dcb) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> _
    Private Shared Function SetCommState(ByVal handle As Microsoft.Win32.SafeHandles.SafeFileHandle, ByRef dcb As Dcb) As Boolean
    End Function

    ''' <summary>
    ''' Call this before the port is opened with SerialPort: the handle opened here asks for
    ''' exclusive access and is closed at End Using, so the port must be free at that point.
    ''' </summary>
    Public Shared Sub Execute(ByVal portName As String)
        ' On platforms other than Windows NT, as under Mono on Unix, or with no port name, nothing
        ' is done.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT OrElse String.IsNullOrEmpty(portName) Then Return
        ' The "\\.\" device prefix also opens ports such as COM10 and higher; share mode 0 means
        ' the open fails if anything else holds the port.
        Using handle = CreateFile("\\.\" & portName, GENERIC_READ_WRITE, 0, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
            ' A port that cannot be opened is left to SerialPort.Open to report.
            If handle.IsInvalid Then Return
            ' GetCommState expects DCBlength to hold the structure's size before the call.
            Dim state As New Dcb With {.DCBlength = Marshal.SizeOf(GetType(Dcb))}
            ' The state is written back only when the bit is set, and only that bit is cleared;
            ' baud rate and all other settings read by GetCommState go back unchanged.
            If GetCommState(handle, state) AndAlso (state.Flags And DCB_ABORT_ON_ERROR) <> 0 Then
                state.Flags = state.Flags And Not DCB_ABORT_ON_ERROR
                SetCommState(handle, state)
            End If
        End Using
    End Sub
End Class
