''' <summary>
''' A user control that shows one serial port wrapper's name, open state and baud rate, and lets the
''' user pick or type a rate and open or close the port. Initialize links it to the main form,
''' display box and port, fills the rate list from DiagnosticBaudRates and subscribes to the port's
''' Opened, BaudRateChanged and Closed events so RefreshInfo redraws after each change. Typed rates
''' may use a "k" suffix and are turned into numbers by the parse and convert functions before being
''' written to the port. Opening goes through the main form's ReOpenPort. Enter validates the combo
''' box and Escape restores the last accepted text.
''' </summary>
Public Class CommPortControl

    Public Property CommPort() As clsSerialPort
        Get
            Return _comm
        End Get
        Set(ByVal value As clsSerialPort)
            _comm = value
            ' Assigning a port redraws at once; RefreshInfo does nothing while the port is
            ' Nothing.
            RefreshInfo()
        End Set
    End Property
    Private _comm As clsSerialPort

    Public Property BaudRate() As String
        Get
            ' The getter reads the combo box rather than the stored field, so the field only
            ' matters before Initialize applies it.
            _baud = GetSelectedBaud()
            Return _baud
        End Get
        Set(ByVal value As String)
            _baud = ParseBaudRateInternal(value)
        End Set
    End Property

    Private _baud As String = Nothing
    Public Main As frmMain
    Public Box As DisplayBox

    Public Sub Initialize(ByVal main As frmMain, ByVal box As DisplayBox, ByVal comm As clsSerialPort)
        Me.Main = main
        ' Setting CommPort refreshes before the rate list exists, so the refresh after filling is
        ' what selects the port's rate in the list.
        Me.CommPort = comm
        Me.Box = box
        FillBaudRateSelector()
        RefreshInfo()
        ' Captured after the refresh, so Escape first restores the port's current rate.
        _lastValidated = cboBaud.Text
        ' A rate assigned through BaudRate before Initialize replaces the port's rate in the
        ' selector.
        If _baud IsNot Nothing Then SetBaudRate(_baud)

        AddHandler comm.Opened, AddressOf comm_Changed
        AddHandler comm.BaudRateChanged, AddressOf comm_Changed
        AddHandler comm.Closed, AddressOf comm_Changed
    End Sub

    Private Sub FillBaudRateSelector()
        ELLARIO.Utility.WinForms.EnumLib.FillListControl(GetType(DiagnosticBaudRates), cboBaud)
    End Sub

    Private Sub comm_Changed(ByVal sender As Object, ByVal e As EventArgs)
        RefreshInfo()
    End Sub

    Private Sub SetBaudRate(ByVal baud As String)
        Dim dBaud As DiagnosticBaudRates = Nothing
        Try

            ' Member names are "B" plus the number, so "19200" parses to B19200. A failed parse
            ' leaves dBaud at the enum's zero value.
            dBaud = [Enum].Parse(GetType(DiagnosticBaudRates), "B" & baud)
            cboBaud.SelectedValue = dBaud

        Catch ex As Exception

        End Try

        ' With no matching member, for example "12345", the zero value's name is not "B12345", so
        ' the raw number is written as free text.
        If dBaud.ToString <> "B" & baud Then cboBaud.Text = baud
    End Sub
    Public Sub RefreshInfo()
        If _comm Is Nothing Then Return
        SetBaudRate(_comm.BaudRate.ToString)
        txtPortName.Text = CommPort.PortName
        btnOpen.Checked = CommPort.IsOpen
        ' The rate can only be edited while the port is closed.
        cboBaud.Enabled = Not CommPort.IsOpen

    End Sub

    Private Sub btnOpen_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.CheckedChanged

    End Sub
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        If _comm Is Nothing Then Return
        ' Unchecked is a close request. If closing fails, RefreshInfo sets the button back to the
        ' port's real state.
        If Not btnOpen.Checked Then
            Try
                If _comm.IsOpen Then
                    GC.Collect()
                    _comm.Close()
                End If
            Catch ex As Exception
                MsgBox("The port could not be closed: " & ex.Message)
                RefreshInfo()
            End Try
        Else
            ' The selected rate is written before opening, so the port opens at that rate.
            _comm.BaudRate = ConvertBaudRate(GetSelectedBaud).ToString
            If Not _comm.IsOpen Then Main.ReOpenPort(False)
        End If
    End Sub

    Private Function GetSelectedBaud() As String
        Dim Baud As String = ""
        ' SelectedValue is set when a list item is chosen. Otherwise the typed text is used.
        If cboBaud.SelectedValue IsNot Nothing Then
            Baud = ParseBaudRateInternal(cboBaud.SelectedValue)
        Else
            Baud = ParseBaudRateInternal(cboBaud.Text)
        End If
        Return Baud
    End Function

    ''' <summary>
    ''' Enum input returns its description. String input has "k" removed and is scaled, for example
    ''' "19.2k" becomes 19.2 * 1000 = "19200", which is also pushed into the selector. Non-numeric
    ''' text is returned unchanged.
    ''' </summary>
    Private Function ParseBaudRateInternal(ByVal input As Object) As String
        If TypeOf input Is DiagnosticBaudRates Then
            Return ELLARIO.Utility.EnumUtility.EnumDescriptionConverter.GetEnumDescription(CType(input, DiagnosticBaudRates))
        End If
        Dim str As String = DirectCast(input, String)
        Dim multiplier As Integer = 1
        If str.Contains("k") Then
            str = str.Replace("k", "")
            multiplier = 1000
        End If
        Dim value As Double

        If Double.TryParse(str, value) Then
            value = value * multiplier
            str = value.ToString
            SetBaudRate(str)
        End If

        Return str
    End Function

    ''' <summary>
    ''' Returns the member name for enum input or for a matching description string, the scaled
    ''' number for numeric text, and the integer value for a "B" name. An unknown "B" name makes
    ''' Enum.Parse throw.
    ''' </summary>
    Public Shared Function ParseBaudRate(ByVal input As Object) As String
        If TypeOf input Is DiagnosticBaudRates Then
            Return input.ToString
        End If
        Dim str As String = DirectCast(input, String)
        Dim enumvalue As Object = ELLARIO.Utility.EnumUtility.EnumDescriptionConverter.GetEnumValue(GetType(DiagnosticBaudRates), str)
        If enumvalue IsNot Nothing Then Return enumvalue.ToString
        Dim multiplier As Integer = 1
        If str.Contains("k") Then
            str = str.Replace("k", "")
            multiplier = 1000
        End If
        Dim value As Double

        If Double.TryParse(str, value) Then
            value = value * multiplier
            str = value.ToString
        Else
            If str.StartsWith("B") Then
                enumvalue = [Enum].Parse(GetType(DiagnosticBaudRates), str)
                str = CType(enumvalue, Int32).ToString
            End If
        End If

        Return str
    End Function


    ''' <summary>
    ''' Follows the same path as ParseBaudRate but yields an integer. Text that is neither numeric
    ''' nor a "B" name gives 0.
    ''' </summary>
    Public Shared Function ConvertBaudRate(ByVal input As Object) As Int32
        If TypeOf input Is DiagnosticBaudRates Then
            Return input
        End If
        Dim valuebaud As Int32 = 0

        Dim str As String = DirectCast(input, String)
        Dim enumvalue As Object = ELLARIO.Utility.EnumUtility.EnumDescriptionConverter.GetEnumValue(GetType(DiagnosticBaudRates), str)
        If enumvalue IsNot Nothing Then Return enumvalue
        Dim multiplier As Integer = 1
        If str.Contains("k") Then
            str = str.Replace("k", "")
            multiplier = 1000
        End If
        Dim value As Double

        If Double.TryParse(str, value) Then
            value = value * multiplier
            str = value.ToString
            valuebaud = CInt(value)
        Else
            If str.StartsWith("B") Then
                enumvalue = [Enum].Parse(GetType(DiagnosticBaudRates), str)
                valuebaud = enumvalue
            End If
        End If

        Return valuebaud
    End Function

    Private Sub ValidateBaudRate(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim baud As String = GetSelectedBaud()
        Dim value As Integer
        ' The value is rejected if an exception is thrown, either by an unknown "B" name or
        ' by a number outside the Int32 range in CInt, or if the conversion gives no positive rate.
        Try
            value = ConvertBaudRate(baud)
            ' Zero, from unrecognised text, and negative numbers are both rejected here.
            If value <= 0 Then Throw New ArgumentOutOfRangeException("baud")

        Catch ex As Exception
            MsgBox("Please enter a valid value for the baud rate (e.g. 19200)")
            e.Cancel = True
        End Try

    End Sub
    Dim _lastValidated As String

    Private Sub cboBaud_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cboBaud.Validating
        ' Skipped while the main form closes, so no message box or cancelled focus change can
        ' interrupt closing.
        If frmMain.IsClosing Then Return

        ValidateBaudRate(sender, e)
        ' Only accepted text becomes the value that Escape restores.
        If Not e.Cancel Then _lastValidated = cboBaud.Text
    End Sub

    Private Sub cboBaud_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cboBaud.KeyPress

        ' Enter runs the validation directly with its own CancelEventArgs. Its result only decides
        ' whether _lastValidated is updated.
        If e.KeyChar = ControlChars.Cr Then
            e.KeyChar = ControlChars.Tab
            Dim ce As New System.ComponentModel.CancelEventArgs
            cboBaud_Validating(sender, ce)
            e.Handled = True
            Me.Focus()
        ElseIf e.KeyChar = Convert.ToChar(27) Then
            cboBaud.Text = _lastValidated
            e.Handled = True
            Me.Focus()
        End If
    End Sub
End Class
