Imports System.IO
Imports System.Reflection

''' <summary>
''' Entry point used when a test runs this assembly in its own AppDomain (Ui.InProgram), where it
''' is the entry assembly the way the program's exe is: runs the Shared Sub args(1) of the class
''' args(0) on a UI thread in the test output folder, and writes any failure to args(2).
''' </summary>
Public Module Program
    Public Function Main(ByVal args() As String) As Integer
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' Mono's registry gets the entries Windows would have for the ports that have none yet, as
        ' the start script gives them.
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "fp-tests-registry"))
        End If
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
            Dim named = (From valueName In key.GetValueNames() Select CStr(key.GetValue(valueName))).ToList()
            For Each port In IO.Ports.SerialPort.GetPortNames().Except(named)
                key.SetValue("\Device\Serial" & key.ValueCount, port)
            Next
        End Using
        Dim body = Type.GetType(args(0)).GetMethod(args(1), BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
        Try
            Ui.Run(Sub() body.Invoke(Nothing, Nothing))
            File.WriteAllText(args(2), "")
            Return 0
        Catch ex As Exception
            File.WriteAllText(args(2), ex.ToString())
            Return 1
        End Try
    End Function
End Module
