' Polls the serial port names on a timer and raises PortConnected or PortDisconnected when a port
' appears or disappears between ticks. Ports are tracked by a key of name plus registry
' description, so one name with a new description counts as a different port. Each tick marks the
' ports that are present, then sweeps a copy of the table to reset marked keys and drop unmarked
' ones.
Imports System.IO.Ports
Imports System.Security.Permissions
Imports ELLARIO.Utility
Imports CALVEREX.FirmwareProgrammer.Logging

Public Class PortWatcher

    Private Const DEFAULT_INTERVAL As Integer = 1000

    Public Event PortConnected As EventHandler(Of EventArgs(Of String))
    Public Event PortDisconnected As EventHandler(Of EventArgs(Of String))

    Private _interval As Integer = DEFAULT_INTERVAL

    ''' <summary>
    ''' Maps each key to a seen flag, which is True only between the mark loop and the sweep of the
    ''' same tick.
    ''' </summary>
    Private _ports As New Dictionary(Of String, Boolean)


    Private WithEvents _timer As New Timer

    Public Property Interval As Integer

        Get
            Return _interval
        End Get

        Set(value As Integer)

            ' Because the timer is started again after the interval changes, setting Interval also
            ' resumes a stopped watcher.
            _interval = value

            _timer.Stop()
            _timer.Interval = value
            _timer.Start()

        End Set

    End Property

    Public Sub New()
        Me.New(DEFAULT_INTERVAL)
    End Sub
    Public Sub New(interval As Integer)

        _timer.Interval = interval
        _timer.Start()

        _interval = interval

        Dim names As String() = SerialPort.GetPortNames

        Log.Debug("Initializing port watcher. Found {0} ports: {1}",
                                        names.Length,
                                        String.Join(", ", names))

    End Sub

    Public Sub Start()
        _timer.Start()
    End Sub
    Public Sub [Stop]()
        _timer.Stop()
    End Sub

    Public Sub CheckForPortName(sender As Object, e As EventArgs) Handles _timer.Tick

        Try

            Dim names As String() = SerialPort.GetPortNames

            Dim ports_changed As Boolean = False

            For i As Integer = 0 To names.Length - 1

                Dim key = GetPortKeyFromName(names(i))

                ' A known key is marked as seen; a new key is added already marked, so the sweep
                ' resets it instead of removing it.
                If _ports.ContainsKey(key) Then
                    _ports.Item(key) = True
                Else
                    Log.Debug("Adding watched port: {0}", key)
                    ports_changed = True
                    _ports.Add(key, True)
                    RaiseEvent PortConnected(Me, New EventArgs(Of String)(key))
                End If

            Next

            ' The sweep iterates a copy because it writes to and removes from _ports, which would
            ' invalidate an enumeration of _ports itself.
            Dim checkingPorts As Dictionary(Of String, Boolean) = ClonePortsList(_ports)

            If checkingPorts.Count <> _ports.Count Then
                Log.Warn("Watching {0} ports, but {1} ports were cloned for disconnection check.", _
                                            _ports.Count, checkingPorts.Count)
            End If

            For Each key As String In checkingPorts.Keys

                ' Example: COM3 appears on tick 1 (added, then reset to False) and is present on
                ' tick 2 (True, then reset); on tick 3 it is absent, so it is still False here, is
                ' removed, and PortDisconnected is raised.
                If _ports.Item(key) = True Then
                    _ports.Item(key) = False
                Else
                    Log.Debug("Removing watched port: {0}", key)
                    ports_changed = True
                    _ports.Remove(key)
                    RaiseEvent PortDisconnected(Me, New EventArgs(Of String)(key))
                End If

            Next

            If ports_changed Then

                If _ports.Keys.Count > 0 Then

                    Dim keys(_ports.Keys.Count - 1) As String

                    _ports.Keys.CopyTo(keys, 0)

                    Log.Debug("Ports were changed. Watching {0} of {1} ports: {2}", _
                                            keys.Length, names.Length, String.Join(", ", keys))

                Else

                    Log.Debug("Ports were changed. Watching 0 of {0} ports.", _
                                            names.Length)
                End If

            End If

        Catch ex As Exception

            Log.DebugException("Could not check for port changes.", ex)

            ' After any failure the table is emptied, so the next successful tick raises
            ' PortConnected again for every port then present.
            _ports = New Dictionary(Of String, Boolean)

        End Try

    End Sub

    Private Shared Function ClonePortsList(ports As Dictionary(Of String, Boolean)) As Dictionary(Of String, Boolean)
        Dim ports_clone As New Dictionary(Of String, Boolean)

        For Each key As String In ports.Keys
            ports_clone(key) = ports(key)
        Next
        Return ports_clone
    End Function

    Private Shared Function GetPortKeyFromName(name As String) As String
        ' Builds keys such as "COM3 (VCP0)"; when the registry has no match, the key ends in empty
        ' parentheses.
        Return name & " (" & GetPortNameDescription(name) & ")"
    End Function

    Public Shared Sub SetPortNameValues(ByVal obj As Object, selected As String)

        Dim comboBox1 As ComboBox = CType(obj, ComboBox)
        Dim key As String

        Dim ports As String() = SerialPort.GetPortNames

        For Each port As String In ports
            key = GetPortKeyFromName(port)

            ' FindString is a case-insensitive prefix match, so a key is added only when no
            ' existing item starts with it.
            If comboBox1.FindString(key) = -1 Then
                comboBox1.Items.Add(key)
            End If

            ' When selected is empty, every port contains it, so each port is selected in turn and
            ' the last one listed wins.
            If port.Contains(selected) Then
                comboBox1.SelectedIndex = comboBox1.Items.IndexOf(key)
            End If
        Next

    End Sub

    Public Shared Sub SetPortNameValues(ByVal obj As Object)
        SetPortNameValues(obj, "")
    End Sub

    ' looks up the device name registered for a serial port
    Public Shared Function GetPortNameDescription(ByVal portName As String) As String

        Dim Description As String = ""
        Dim Registrypermis As New RegistryPermission(RegistryPermissionAccess.Read,
                                                     "HARDWARE\\DEVICEMAP\\SERIALCOMM")
        Registrypermis.Assert()
        Try
            ' Under SERIALCOMM each value name is a device path whose data is a port name, so the
            ' loop finds the device for portName; if several match, the last one wins.
            Dim regroot As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine
            Dim regsubKey As Microsoft.Win32.RegistryKey
            regsubKey = regroot.OpenSubKey("HARDWARE\\DEVICEMAP\\SERIALCOMM")
            Dim sK As String
            Dim sSplit As String()
            For Each sK In regsubKey.GetValueNames()
                ' if the current port # is in the registry

                ' looks like some device rename their "port name",
                ' so the original port name is extracted from the "sK" value (see example below)
                '
                ' sK: \Device\VCP0
                ' sSplit: {"", "Device", "VCP0"}
                ' sSplit last value: ---^^^^-                <-- original port name

                If regsubKey.GetValue(sK).ToString = portName Then
                    Description = sK
                End If

            Next

            ' Unless the platform is Win32Windows with MajorRevision below 5, the path is cut to
            ' its last backslash segment; an empty Description splits into one empty segment and
            ' stays empty.
            If Environment.OSVersion.Platform = PlatformID.Win32Windows And Environment.OSVersion.Version.MajorRevision < 5 Then
            Else
                sSplit = Description.Split("\"c)
                Description = sSplit(sSplit.Length - 1)
            End If
        Catch ex As Exception
            ' Any failure, such as the subkey not opening, is shown to the user, and whatever
            ' description was found so far, possibly empty, is returned.
            MessageBox.Show(ex.Message)
        End Try

        ' return the description
        Return Description

    End Function

End Class
