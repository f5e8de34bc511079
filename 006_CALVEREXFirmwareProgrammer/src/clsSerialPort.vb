#Region "Imports"
Imports System
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Collections
Imports System.Threading
Imports System.Runtime.CompilerServices
Imports System.IO.Ports
Imports ELLARIO.Utility
Imports ELLARIO.Utility.StringHelper
#End Region

''' <summary>
''' Wraps one SerialPort. Settings are kept as strings until Open applies them. Received data goes
''' to IncomingString or IncomingLines depending on the modes, and traffic is echoed to a DisplayBox
''' and, if enabled, to a capture file.
''' </summary>
Public Class clsSerialPort
    Implements IDisposable

    Const DELAY_TIME As Integer = 300   'Min delay time between port opening and closing actions.
    ' Mono's SerialPort never raises DataReceived and throws NotImplementedException for
    ' DiscardNull and ReceivedBytesThreshold.
    Private Shared ReadOnly _isMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
    Private _poller As Thread

#Region "Enumerations"
    Public Enum TransmissionType
        Text
        Hex
        Normal
    End Enum

    Public Enum ReadType
        Bytes
        Lines
    End Enum
#End Region

#Region "Delegates"
    Public Delegate Sub ProgressTickHandler()
#End Region

#Region "Class Variables"
    '// Components
    Private _PortNames() As String
    '//invariant fields
    Private _isInstance As Boolean = False ' False means just serve as container to read port enumerations
    Private _echoTransmit As Boolean = True
    Private _echoReceive As Boolean = True
    Private _autoNewLine As Boolean = True
    Private _transType As TransmissionType
    Private _readMethod As ReadType
    Private _box As DisplayBox
    Private _msg As String = String.Empty
    Private _type As IMessageType
    '/// Incoming data
    Private _incomingBytes As String
    Private _incomingLines As WaitableQueue(Of String)
    Private _sendBytes() As Byte
    Private _inputArray() As Byte
    Private _incomingString As New WaitableQueue(Of String)

    '//static fields
    Private _useModem As Boolean = False
    Private _portNumber As Integer = 1
    Private _portName As String = "COM1"
    Private _baudRate As String = "57600"
    Private _dataBits As String = "8"
    Private _stopBits As String = IO.Ports.StopBits.One.ToString
    Private _parity As String = IO.Ports.Parity.None.ToString
    Private _handshake As String = IO.Ports.Handshake.None.ToString
    Private _portOpen As Boolean = False
    Private _RTSEnable As Boolean = True
    Private _DTREnable As Boolean = True
    Private _maxInputLen As Integer = 4096
    Private _timeout As Integer = -1 'No timeout
    Private _enableOnComm As Boolean = False

    '/// Serial Port
    Private _serialError As IO.Ports.SerialError
    Public SerialError As IO.Ports.SerialError
    Private _sync As ISynchronizeInvoke
    Private _syncObject As Object = New Object
    Private _writeEnabled As Boolean = True
    Private _abort As Boolean = True
    Private _port As SerialPort
    Private _panelEventMessage As New MessageType(Color.DarkCyan, FontFamily.GenericMonospace)
    '/// SerialFileLogger
    Private _SerialFileLog As SerialFileLogger
    Private _captureReceivedToFile As Boolean
    Private _bInitialized As Boolean = False
#End Region

#Region "Constructors"
    Public Sub New(ByVal name As String, ByVal baud As String, ByVal par As String, ByVal sBits As String, ByVal dBits As String, ByVal display As DisplayBox)

        _isInstance = True

        'Setup and create an instance of a COM port
        '  object using the parameters passed to this
        '  constructor.
        Me.Initialize(name, baud, par, sBits, dBits)
        _box = display
        _incomingLines = New WaitableQueue(Of String)
        ' The queue is named after Initialize, so its name carries the requested port.
        _incomingLines.Name = PortName & " IncomingLines"
        _incomingLines.Debugging = False
        _bInitialized = True
    End Sub

    Public Sub New(ByVal display As DisplayBox)
        'Setup for an instance of a COM port
        '  object that will not actually be
        '  physically configured during this
        '  constructor. The class can then by
        '  configured in realtime at a later 
        '  date.
        _abort = False
        _isInstance = True
        _box = display
        _incomingLines = New WaitableQueue(Of String)
        _incomingLines.Name = PortName & " IncomingLines"
        _incomingLines.Debugging = False
    End Sub

    Public Sub New(ByVal name As String, ByVal display As DisplayBox)

        'Setup for an instance of a COM port
        '  object that will not actually be
        '  physically configured during this
        '  constructor. The class can then by
        '  configured in realtime at a later 
        '  date.
        Me.New(display)
        ' Initialize stores empty strings for baud, parity, stop bits and data bits. These must be
        ' set through their properties before Open, or Integer.Parse or Enum.Parse fails there.
        Me.Initialize(name, String.Empty, String.Empty, String.Empty, String.Empty)

    End Sub

    Public Sub New()
        'If this constructor used. Create the new serial port, but -- Setup for an instance of a COM port
        ' object that will not actually be
        '  physically configured during this
        '  constructor. The class can then by
        '  configured in realtime at a later 
        '  date.
        _isInstance = False 'So we don't save anything
        ' With _box Nothing this instance only serves to enumerate ports. Anything that writes to
        ' the display box needs DisplayBox set first.
        _box = Nothing
        _incomingLines = Nothing
        Dim sPortName As String = Nothing
        Dim availablePorts() As String = SerialPort.GetPortNames
        If availablePorts.Length > 0 Then sPortName = availablePorts(0)
        ' With no ports present, sPortName stays Nothing and no SerialPort is created. Members
        ' that use _port fail until Initialize gets a name.
        Me.Initialize(sPortName, String.Empty, String.Empty, String.Empty, String.Empty)
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property IsInstance() As Boolean
        Get
            Return _isInstance
        End Get
    End Property

    Public Property IncomingString() As String
        Get
            Dim builder As New StringBuilder
            SyncLock _incomingString
                ' Reading drains the queue. Every chunk queued so far is joined and removed, so a
                ' second read returns only what arrived since.
                While _incomingString.Count > 0
                    builder.Append(_incomingString.Dequeue())
                End While
            End SyncLock
            Return builder.ToString()
        End Get
        Set(ByVal value As String)
            SyncLock _incomingString
                _incomingString.Enqueue(value)
            End SyncLock
        End Set
    End Property

    Public Property IncomingLines() As WaitableQueue(Of String)
        Get
            If _incomingLines Is Nothing Then
                SyncLock New Object
                    _incomingLines = New WaitableQueue(Of String)
                End SyncLock
            End If
            Return _incomingLines
        End Get
        Set(ByVal value As WaitableQueue(Of String))
            SyncLock New Object
                _incomingLines = value
            End SyncLock
        End Set
    End Property

    Public Property EchoTransmit() As Boolean
        Get
            Return _echoTransmit
        End Get
        Set(ByVal value As Boolean)
            _echoTransmit = value
        End Set
    End Property

    Public Property EchoReceive() As Boolean
        Get
            Return _echoReceive
        End Get
        Set(ByVal value As Boolean)
            _echoReceive = value
        End Set
    End Property

    Public Property AutoNewLine() As Boolean
        Get
            Return _autoNewLine
        End Get
        Set(ByVal value As Boolean)
            _autoNewLine = value
        End Set
    End Property

    Public Property SerialFileLog() As SerialFileLogger
        Get
            Return _SerialFileLog
        End Get
        Set(ByVal value As SerialFileLogger)
            _SerialFileLog = value
        End Set
    End Property

    Public Property CaptureReceivedToFile() As Boolean
        Get
            Return _captureReceivedToFile
        End Get
        Set(ByVal value As Boolean)
            ' Ignored until Initialize has run, so the flag stays False. SerialFileLog must be set
            ' before capture is turned on.
            If Not _bInitialized Then Return
            If value Then
                ' The header is written only on a False-to-True change and the end message only on
                ' True-to-False with an existing file, so repeated sets write neither again.
                If Not _captureReceivedToFile Then SerialFileLog.InsertHeader()
            ElseIf _captureReceivedToFile AndAlso File.Exists(SerialFileLog.Filename) Then
                SerialFileLog.InsertMessage("Ending serial port capture")
            End If
            _captureReceivedToFile = value
        End Set
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return PortWatcher.GetPortNameDescription(PortName)
        End Get
    End Property

    Public Property PortName() As String
        Get
            Return _portName
        End Get
        Set(ByVal value As String)
            ' Only "COM" plus digits is kept, so "COM12 (Silabser0)" becomes "COM12" and
            ' _portNumber 12. A value without that pattern gives an empty match, and Integer.Parse
            ' throws FormatException. _port takes the new name at the next Open.
            _portName = Regex.Match(value, "COM(\d)+").Value
            _portNumber = Integer.Parse(_portName.Replace("COM", ""))
        End Set
    End Property

    Public Property BaudRate() As String
        Get
            ' Once _port exists, the getters read the SerialPort, not the field. After Initialize
            ' and before Open, that is the SerialPort default (9600 for BaudRate), since
            ' Initialize only stores the requested value.
            If _port IsNot Nothing Then
                Return _port.BaudRate.ToString
            Else
                Return _baudRate
            End If
        End Get
        Set(ByVal value As String)
            _baudRate = value
            If _port IsNot Nothing Then _port.BaudRate = Integer.Parse(_baudRate)
        End Set
    End Property

    Public Property DataBits() As String
        Get
            If _port IsNot Nothing Then
                Return _port.DataBits.ToString
            Else
                Return _dataBits
            End If
        End Get
        Set(ByVal value As String)
            _dataBits = value
            If _port IsNot Nothing Then _port.DataBits = Integer.Parse(value)
        End Set
    End Property

    Public Property StopBits() As String
        Get
            If _port IsNot Nothing Then
                Return _port.StopBits.ToString
            Else
                Return _stopBits
            End If
        End Get
        Set(ByVal value As String)
            _stopBits = value
            If _port IsNot Nothing Then _port.StopBits = CType([Enum].Parse(GetType(IO.Ports.StopBits), _stopBits), IO.Ports.StopBits)
        End Set
    End Property

    Public Property Parity() As String
        Get
            If _port IsNot Nothing Then
                Return _port.Parity.ToString
            Else
                Return _parity
            End If
        End Get
        Set(ByVal value As String)
            _parity = value
            If _port IsNot Nothing Then _port.Parity = CType([Enum].Parse(GetType(IO.Ports.Parity), _parity), IO.Ports.Parity)
        End Set
    End Property

    Public Property Handshake() As String
        Get
            If _port IsNot Nothing Then
                Return _port.Handshake.ToString
            Else
                Return _handshake
            End If
        End Get
        Set(ByVal value As String)
            _handshake = value
            If _port IsNot Nothing Then _port.Handshake = CType([Enum].Parse(GetType(IO.Ports.Handshake), _handshake), IO.Ports.Handshake)
        End Set
    End Property

    Public ReadOnly Property IsOpen() As Boolean
        Get
            ' False when no SerialPort has been created.
            Return Not (_port Is Nothing OrElse Not _port.IsOpen)
        End Get
    End Property

    Public Property RTSEnable() As Boolean
        Get
            If _port IsNot Nothing Then
                Return _port.RtsEnable
            Else
                Return _RTSEnable
            End If
        End Get
        Set(ByVal value As Boolean)
            _RTSEnable = value
            If _port IsNot Nothing Then _port.RtsEnable = value
        End Set
    End Property

    Public Property DTREnable() As Boolean
        Get
            If _port IsNot Nothing Then
                Return _port.DtrEnable
            Else
                Return _DTREnable
            End If
        End Get
        Set(ByVal value As Boolean)
            _DTREnable = value
            If _port IsNot Nothing Then _port.DtrEnable = value
        End Set
    End Property

    Public ReadOnly Property DSRHolding() As Boolean
        Get
            ' These three read the SerialPort directly and need _port to exist.
            Return _port.DsrHolding
        End Get
    End Property

    Public ReadOnly Property CTSHolding() As Boolean
        Get
            Return _port.CtsHolding
        End Get
    End Property

    Public ReadOnly Property CDHolding() As Boolean
        Get
            Return _port.CDHolding
        End Get
    End Property

    Public ReadOnly Property InputString() As String
        Get
            Dim inBytes() As Byte
            Dim count As Integer
            Dim builder As New StringBuilder(4096)
            count = _port.BytesToRead
            ' Reads everything buffered at this moment, decoded with code page 1252, and echoes it
            ' to the display box. With nothing waiting it returns an empty string.
            inBytes = New Byte(count - 1) {}
            _port.Read(inBytes, 0, count)
            Dim s As String = Encoding.GetEncoding(1252).GetString(inBytes)
            _box.Display(s)
            Return s
        End Get
    End Property

    Public ReadOnly Property InBufferCount() As Integer
        Get
            Return _port.BytesToRead
        End Get
    End Property

    Public Property MaxInputLen() As Integer
        Get
            Return _maxInputLen
        End Get
        Set(ByVal value As Integer)
            _maxInputLen = value
        End Set
    End Property

    Public Property Timeout() As Integer
        Get
            Return _timeout
        End Get
        Set(ByVal value As Integer)
            _timeout = value
            ' Needs _port to exist. Open resets both timeouts to -1 (infinite), so a value set
            ' before Open does not last past it.
            _port.WriteTimeout = value
            _port.ReadTimeout = value
        End Set
    End Property

    Public Property EnableOnComm() As Boolean
        Get
            Return _enableOnComm
        End Get
        Set(ByVal value As Boolean)
            Dim lockObject As Object = New Object
            If value Then
                ' With no port yet, only the flag is recorded and Open attaches the handler. The
                ' flag check keeps the handler from being attached twice.
                If _port IsNot Nothing AndAlso Not _enableOnComm Then
                    SyncLock lockObject
                        If Not _enableOnComm Then AddHandler _port.DataReceived, AddressOf comPort_DataReceived
                    End SyncLock
                End If
            ElseIf _port IsNot Nothing AndAlso _enableOnComm Then
                SyncLock lockObject
                    RemoveHandler _port.DataReceived, AddressOf comPort_DataReceived
                End SyncLock
            End If
            _enableOnComm = value
        End Set
    End Property

    Public Property TransmissionMode() As TransmissionType
        Get
            Return _transType
        End Get
        Set(ByVal value As TransmissionType)
            _transType = value
        End Set
    End Property

    Public Property DisplayBox() As DisplayBox
        Get
            Return _box
        End Get
        Set(ByVal value As DisplayBox)
            _box = value
        End Set
    End Property

    Public Property ReadMethod() As ReadType
        Get
            Return _readMethod
        End Get
        Set(ByVal value As ReadType)
            _readMethod = value
        End Set
    End Property

    Public Property UseModem() As Boolean
        Get
            Return _useModem
        End Get
        Set(ByVal value As Boolean)
            _useModem = value
        End Set
    End Property

    Public ReadOnly Property CommErrorFlags() As IO.Ports.SerialError
        Get
            Return _serialError
        End Get
    End Property

    Public WriteOnly Property EventHandler() As ISynchronizeInvoke
        Set(ByVal value As ISynchronizeInvoke)
            _sync = value
        End Set
    End Property
#End Region

#Region "Initialize, Open, Close, Dispose, Unload"

    ''' <summary>
    ''' Replaces _port with a new, unopened SerialPort for name, or none when name is Nothing. The
    ''' other settings are stored unchecked and parsed only in Open.
    ''' </summary>
    Public Sub Initialize(ByVal name As String, ByVal baud As String, ByVal par As String, ByVal sBits As String, ByVal dBits As String)
        _abort = False
        'Set the local variables
        _portName = name
        'Set varibles that can have the defaults
        If name Is Nothing Then
            _port = Nothing
        Else
            SerialPortFixer.Execute(name)
            _port = New SerialPort(name)
        End If

        _baudRate = baud
        _parity = par
        _stopBits = sBits
        _dataBits = dBits
        _bInitialized = True
    End Sub

    Public Sub Abort()
        _abort = True
        _msg = ""
    End Sub

    ''' <summary>
    ''' Waits nMSecs milliseconds on the calling thread while its message loop keeps running.
    ''' </summary>
    Private Sub Delay(ByVal nMSecs As Integer)
        Dim t As New Timers.Timer
        t.Interval = nMSecs
        t.AutoReset = False
        t.Start()
        ' Elapsed fires once because AutoReset is False, and then Enabled turns False. UI events
        ' and other handlers can re-enter this class during the wait.
        While t.Enabled
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' Applies all stored settings to _port, opens it, waits DELAY_TIME and reports the result in
    ''' the display box. Parse errors from empty or bad settings land in the catches below.
    ''' </summary>
    Public Function Open(Optional ByVal suppressErrorMessages As Boolean = False) As Boolean
        'Handles SuppedErrorMessages status

        Dim bStatus As Boolean = False
        Dim sOptions As String = _
            "If the port is in use by another program, " & _
            "either close the port in the other program or close the other program."

        _msg = ""

        Dim lockObject As Object = New Object

        '/// Open COM port

        SyncLock lockObject
            Try
                'Check to see if port needs to be created.
                If _port Is Nothing Then
                    Logging.Log.Trace("Creating new port")
                    SerialPortFixer.Execute(_portName)
                    _port = New SerialPort(_portName)
                End If

                With _port
                    'Close (i.e. Reset ) Port
                    If .IsOpen Then 'make sure never closing twice.
                        .Close()
                        Delay(DELAY_TIME) 'Give class time to initialize.
                    End If

                    ' These are applied while the port is closed, because SerialPort refuses
                    ' changes to PortName and the buffer sizes on an open port. That is why an
                    ' open port is closed first.
                    .PortName = _portName
                    .BaudRate = Integer.Parse(_baudRate)
                    .DataBits = Integer.Parse(_dataBits)
                    .Parity = CType([Enum].Parse(GetType(IO.Ports.Parity), _parity), IO.Ports.Parity)
                    .StopBits = CType([Enum].Parse(GetType(IO.Ports.StopBits), _stopBits), IO.Ports.StopBits)
                    .DtrEnable = _DTREnable
                    .RtsEnable = _RTSEnable
                    If Not _isMono Then .DiscardNull = False 'Don't discard nulls in transmission
                    .Handshake = CType([Enum].Parse(GetType(IO.Ports.Handshake), _handshake), IO.Ports.Handshake)
                    .ReadBufferSize = _maxInputLen   'Set maximum input length
                    .ReadTimeout = -1                'Set the read time out
                    ' A threshold of 1 makes DataReceived fire as soon as any byte is waiting.
                    If Not _isMono Then .ReceivedBytesThreshold = 1
                    .WriteBufferSize = 2048           'Set the size of write buffer
                    .WriteTimeout = -1                'Set the write time out
                    ' SerialPort's default ASCII encoding turns every byte above 0x7F into '?'.
                    ' Code page 1252 is single-byte, so one received byte gives one character and
                    ' byte counts match character counts in the receive handler.
                    .Encoding = Encoding.GetEncoding(1252) 'Note that with firmware transmisions this matters a lot
                End With

                ' Removing before adding keeps exactly one handler attached when Open runs again
                ' on a port that already had it.
                If _enableOnComm Then
                    SyncLock lockObject
                        RemoveHandler _port.DataReceived, AddressOf comPort_DataReceived
                        AddHandler _port.DataReceived, AddressOf comPort_DataReceived 'handles capturing data
                    End SyncLock
                End If

                _abort = False
                _port.Open()
                If _isMono Then
                    _poller = New Thread(AddressOf PollDataReceived)
                    _poller.IsBackground = True
                    _poller.Start()
                End If
                ' Gives the port DELAY_TIME (300 ms) to settle before the result is checked and
                ' reported.
                Delay(DELAY_TIME)

                Try
                    ' This pairs with ReRegisterForFinalize in Close. The base stream's finalizer
                    ' stays off while the port is in use and is turned back on just before the
                    ' stream is disposed. Errors are ignored so that a port that did open is still
                    ' reported as opened.
                    System.GC.SuppressFinalize(_port.BaseStream)
                Catch ex As Exception 'Requires InvalidOperationException and AccessViolationException
                End Try

                If _port.IsOpen Then
                    _portOpen = True
                    _type = MessageTypes.Normal
                    _msg = "Port " & _portName & " opened"
                    ' With the defaults this reads "Port COM3 opened (57600 8N1 None)". Parity
                    ' keeps its first letter and StopBits prints its enum number, so OnePointFive
                    ' shows as 3.
                    _msg = String.Format("Port {0} opened ({1} {2}{3}{4} {5})", PortName, BaudRate, DataBits, Parity.Substring(0, 1), CInt(_port.StopBits), Handshake) 'Gives info on port status
                Else
                    _portOpen = False
                    If Not suppressErrorMessages Then
                        _type = MessageTypes.Error
                        _msg = sOptions
                    End If
                End If

                _box.DisplayLineIfNeeded()
                _box.DisplayLine(_type, _msg)
                ' True means no exception was thrown, not that the port is open. A port that
                ' failed to open without an exception still returns True.
                bStatus = True
                OnOpened(Nothing, EventArgs.Empty)
            Catch sysEx As System.AppDomainUnloadedException
                If Not suppressErrorMessages Then
                    _box.DisplayLinesIfNeeded(0)
                    _box.DisplayLine(MessageTypes.Error, sysEx.Message & sOptions)
                End If
                Logging.Log.TraceException("Could not open the port.", sysEx)
            Catch uaEx As System.UnauthorizedAccessException
                If Not suppressErrorMessages Then
                    _box.DisplayLinesIfNeeded(0)
                    _box.DisplayLine(MessageTypes.Error, uaEx.Message & sOptions)
                    ' Only this path returns early, so an access failure shown to the user is not
                    ' traced. When messages are suppressed, it is traced and False is returned at
                    ' the end.
                    Return False
                End If
                Logging.Log.TraceException("Could not open the port.", uaEx)
            Catch systemException As System.Exception
                If Not suppressErrorMessages Then
                    _box.DisplayLinesIfNeeded(0)
                    _box.DisplayLine(MessageTypes.Error, systemException.Message)
                End If
                Logging.Log.TraceException("Could not open the port.", systemException)
            Finally
            End Try
        End SyncLock

        Return bStatus

    End Function

    Public Sub Reset()
        Me.Open()
    End Sub

    Public Sub Unload()
        Me.Dispose()
    End Sub

    Public Sub Close()
        'Attemps to close the port
        Dim sErrorMsg As String = "Could not close " & _portName & ": "
        Dim lockObject As Object = New Object
        Try
            'Set the status variables to closed
            _abort = True
            _msg = ""
            _type = MessageTypes.Normal

            'Remove the com port from the com port event handler
            If _enableOnComm Then
                SyncLock lockObject
                    RemoveHandler _port.DataReceived, AddressOf Me.comPort_DataReceived
                End SyncLock
            End If

            ' This is a hack.  The BaseStream.Close should not hang.
            If _port.IsOpen Then
                SyncLock lockObject
                    Try 'Requires IO permission
                        _port.DiscardInBuffer()
                        _port.DiscardOutBuffer()
                        System.GC.ReRegisterForFinalize(_port.BaseStream)
                        'Dispose even if exceeds timeout (the method still runs in the background.
                        _port.BaseStream.Dispose()
                        'Unless we call System.GC. Collect(), we can't reopen the port
                        System.GC.Collect() 'Make sure we have forced it to release the handler
                    Catch naEx As System.AppDomainUnloadedException
                        _msg = sErrorMsg & naEx.Message
                        Logging.Log.TraceException("Could not close the port (section 1a).", naEx)
                    Catch uaex As System.UnauthorizedAccessException
                        _msg = sErrorMsg & uaex.Message
                        Logging.Log.TraceException("Could not close the port (section 1a).", uaex)
                    Catch sysEx As System.Exception
                        _msg = sErrorMsg & sysEx.Message
                        Logging.Log.TraceException("Could not close the port (section 1a).", sysEx)
                    End Try
                End SyncLock
            End If
            ' Closed after the cleanup above, which needs the port still open, and inside the Try,
            ' so a close error is shown and the Finally still follows.
            _port.Close()

        Catch appEx As System.AppDomainUnloadedException
            _msg = sErrorMsg & appEx.Message
            Logging.Log.TraceException("Could not close the port (section 1).", appEx)
        Catch uaEx As System.UnauthorizedAccessException  'Requires IO permissions (both), Security Permission PathDiscovery 
            _msg = sErrorMsg & uaEx.Message
            Logging.Log.TraceException("Could not close the port (section 1).", uaEx)
        Catch sysException As System.Exception
            _msg = sErrorMsg & sysException.Message
            Logging.Log.TraceException("Could not close the port (section 1).", sysException)
        Finally
            SyncLock lockObject
                Try
                    ' This Finally block always runs: the port is closed once more, only the last
                    ' error text is shown, and the "closed" line and the Closed event always
                    ' follow.
                    _port.Close()
                Catch appEx As System.AppDomainUnloadedException
                    _msg = sErrorMsg & appEx.Message
                    Logging.Log.TraceException("Could not close the port (section 2).", appEx)
                Catch ioEx As InvalidOperationException
                    _msg = sErrorMsg & ioEx.Message
                    Logging.Log.TraceException("Could not close the port (section 2).", ioEx)
                Catch ioEx As System.IO.IOException
                    _msg = sErrorMsg & ioEx.Message
                    Logging.Log.TraceException("Could not close the port (section 2).", ioEx)
                Catch uaEx As System.UnauthorizedAccessException
                    _msg = sErrorMsg & uaEx.Message
                    Logging.Log.TraceException("Could not close the port (section 2).", uaEx)
                End Try
            End SyncLock
            _portOpen = False
            _box.DisplayLinesIfNeeded(0)
            If _msg <> "" Then
                _type = MessageTypes.Error
                _box.DisplayLine(_type, _msg)
            End If
            _msg = "Port " & _portName & " closed"
            _box.DisplayLine(_msg)
            OnClosed(Nothing, EventArgs.Empty)
        End Try
    End Sub

    Public Sub ClearData()
        '  Discard data in transit
        Dim lockObject As Object = New Object
        SyncLock lockObject
        End SyncLock
    End Sub

#End Region

#Region "Serial Data Functions"
    'Functions to navigate data when it is in transit through the
    ' serial port. Deals with data in a COM port.
    Public Sub WriteData(ByVal msg As String)
        'WriteData can trigger a serialfilelogger so keep in mind issues with timing and filenames
        If _abort Then Return

        ' A write after Close or Abort has already returned silently above. Any exception except a
        ' FormatException in Hex or Normal mode reaches the caller wrapped in
        ' InvalidOperationException.
        Try
            'Write data to the COM port
            Select Case _transType
                Case TransmissionType.Text
                    ' Opens with whatever settings _port holds now. This does not go through Open,
                    ' so there is no configuration, display message or Opened event.
                    If Not _port.IsOpen Then _port.Open()
                    _port.Write(msg)

                    If _echoTransmit Then
                        _type = MessageTypes.Outgoing
                        _msg = msg
                        _box.DisplayLine(_type, _msg)
                    End If
                Case TransmissionType.Hex, TransmissionType.Normal
                    Try
                        Dim dataBytes() As Byte

                        If _transType = TransmissionType.Hex Then
                            ' An odd digit count returns Nothing and clears _writeEnabled, so the
                            ' check below shows HexToByte's "Invalid format" and nothing is sent.
                            ' Non-hex digits throw FormatException, which is handled below.
                            dataBytes = Me.HexToByte(msg)
                        Else
                            dataBytes = Me.StringToBytes(msg)
                        End If

                        ' HexToByte is the only code that sets _writeEnabled, so the flag is
                        ' read in Hex mode only.
                        If _transType = TransmissionType.Hex AndAlso Not _writeEnabled Then
                            _box.Display(_type, _msg)
                            Exit Sub
                        End If

                        _port.Write(dataBytes, 0, dataBytes.Length)
                        If _echoTransmit Then
                            _type = MessageTypes.Outgoing
                            ' The echo is shown as hex in Normal mode too, so "AB" echoes as "41
                            ' 42 ".
                            _msg = Me.ByteToHex(dataBytes)
                            _box.DisplayLine(_type, _msg)
                        End If
                    Catch fEx As FormatException
                        _type = MessageTypes.Error
                        _msg = fEx.Message
                        _box.DisplayLinesIfNeeded(0)
                        _box.DisplayLine(_type, _msg)
                        Logging.Log.TraceException("Could not format the data for writing to the port.", fEx)
                    Finally
                    End Try
                Case Else
                    If Not _port.IsOpen Then _port.Open()
                    If _echoTransmit Then
                        _port.Write(msg)
                        _type = MessageTypes.Outgoing
                        _msg = msg
                        _box.DisplayLine(MessageTypes.Outgoing, msg)
                    End If
            End Select

        Catch ex As Exception
            Dim message As String = String.Format("Could not write to port {0}.", Me._portName)
            Logging.Log.WarnException(message, ex)
            Throw New InvalidOperationException(message, ex)
        End Try

    End Sub

    Public Sub WriteDataAndWait(ByVal msg As String)
        '/// Write command

        '//Clear Message.
        _msg = ""
        WriteData(msg)
        ' Waits, pumping messages, until something sets _msg to a non-empty string, such as the echo
        ' in WriteData or a received chunk, or until 5000 ms pass, as ReadLine does.
        Dim waitTimer As New Timers.Timer(5000.0)
        waitTimer.AutoReset = False
        waitTimer.Start()
        While _msg = "" And waitTimer.Enabled
            Application.DoEvents()
        End While
    End Sub

    Public Sub TranslateData(ByVal msg As String)
        '  Info used to translate the data.
        _type = MessageTypes.Normal

        Select Case _transType
            Case TransmissionType.Text
                _msg = msg
            Case TransmissionType.Hex
                Try
                    ' An odd digit count gives no bytes and leaves HexToByte's "Invalid format" error.
                    If HexToByte(msg) IsNot Nothing Then _msg = HexToString(msg)
                Catch fEx As FormatException
                    _type = MessageTypes.Error
                    _msg = fEx.Message
                    Logging.Log.TraceException("Could not format the data for translation.", fEx)
                Finally
                End Try
            Case Else
                ' In Normal mode a line break is appended before display.
                _msg = msg & "" & Environment.NewLine & ""
        End Select

        _box.DisplayLine(_type, _msg)
    End Sub

    ''' <summary>
    ''' Returns the oldest queued line, waiting up to 5000 ms for one while the message loop runs.
    ''' </summary>
    Public Function ReadLine() As String
        Dim bytes As New StringBuilder

        'If something is returned the com port reads it, sets a timer to make sure it isn't the last line.
        Dim readTimer As New Timers.Timer(5000.0)
        readTimer.AutoReset = False
        readTimer.Start()

        'Go until the timer goes past its limit
        While _incomingLines.Count = 0 And readTimer.Enabled
            Application.DoEvents()
        End While

        'If a line has arrived, get it
        If _incomingLines.Count > 0 Then
            bytes.Append(_incomingLines.Dequeue) 'IMPORTANT This removes the line from IncomingLines
        Else
            ' Nothing arrived within the 5 s.
            Return ""
        End If

        Return bytes.ToString()
    End Function
#End Region

#Region "Data Translation to and from hex from a string of bytes"

    ''' <summary>
    ''' Spaces are ignored and two hex digits give one byte. Side effects: _msg holds the spaceless
    ''' text or the error, and _writeEnabled tells whether the result can be sent.
    ''' </summary>
    Private Function HexToByte(ByVal msg As String) As Byte()
        'Convert string in either hexidecimal numerals or ASCII to a 
        '  single byte
        Dim tempMsg As String = msg.Replace(" ", "")

        'If the length of the string is even, continue, otherwise place an error message into the class
        If tempMsg.Length Mod 2 = 0 Then
            'assign the message to the msg variable
            _msg = msg
            ' Get rid of all space characters
            _msg = msg.Replace(" ", "")

            ' "0A FF" becomes "0AFF" and then {&H0A, &HFF}. The even-length check above makes the
            ' array size exact.
            Dim data(_msg.Length \ 2 - 1) As Byte
            For i As Integer = 0 To _msg.Length - 1 Step 2
                data(i \ 2) = System.Convert.ToByte(_msg.Substring(i, 2), 16)
            Next
            _writeEnabled = True
            Return data
        Else
            ' An odd length, such as "0A F" giving "0AF", returns Nothing.
            _msg = "Invalid format"
            _type = MessageTypes.Error
            _writeEnabled = False
        End If
        Return Nothing
    End Function

    'Turn bytes into a hexidecimal string 
    Public Function ByteToHex(ByVal comByte() As Byte) As String
        ' Each byte becomes two uppercase digits plus a space. {&H0A, &HFF} gives "0A FF ", three
        ' characters per byte including the last.
        Dim builder As New StringBuilder(comByte.Length * 3)
        '  Loop through each byte in the string
        For Each data As Byte In comByte
            'Convert the byte to a string and add to the stringbuilder
            builder.Append(Convert.ToString(data, 16).PadLeft(2, "0"c).PadRight(3, " "c))
        Next
        Return builder.ToString().ToUpper()
    End Function

    Public Function CharToHex(ByVal chars() As Char) As String
        Return Me.ByteToHex(Encoding.GetEncoding(1252).GetBytes(chars))
    End Function

    Public Function StringToBytes(ByVal comString As String) As Byte()
        'Convert a string to its byte array
        Return Encoding.GetEncoding(1252).GetBytes(comString)
    End Function

    Public Function BytesToString(ByVal comBytes() As Byte) As String
        'Convert the byte array into a regular string
        Return Encoding.GetEncoding(1252).GetString(comBytes)
    End Function

    Public Function StringToHex(ByVal comString As String) As String
        ' copy inputLine of hex characters into string.
        Dim retString As String = Me.ByteToHex(Me.StringToBytes(comString))
        ' Drops ByteToHex's trailing space, so "AB" gives "41 42". With an empty input the length
        ' here would be -1, so the input must not be empty.
        retString = retString.Substring(0, retString.Length - 1)
        Return retString
    End Function

    Public Function HexToString(ByVal comHex As String) As String
        ' copy inputLine of hex characters into string.
        Return Me.BytesToString(Me.HexToByte(comHex))
    End Function
#End Region

#Region "Serial Port Initialization Functions"
    'Fills a combo box will the parity values for COM ports
    Public Sub SetParityValues(ByVal obj As Object)
        For Each s As String In [Enum].GetNames(GetType(IO.Ports.Parity))
            CType(obj, ComboBox).Items.Add(s)
        Next s
    End Sub

    'Fills a combo box will the handshake values for COM ports
    Public Sub SetHandshakeValues(ByVal obj As Object)
        For Each s As String In [Enum].GetNames(GetType(IO.Ports.Handshake))
            CType(obj, ComboBox).Items.Add(s)
        Next s
    End Sub

    'Fills a combo box will the stop bit values for COM ports
    Public Sub SetStopBitValues(ByVal obj As Object)
        For Each s As String In [Enum].GetNames(GetType(IO.Ports.StopBits))
            CType(obj, ComboBox).Items.Add(s)
        Next s
    End Sub

    'Read port names
    Public Function FindPorts() As String()

        Try
            _PortNames = SerialPort.GetPortNames()
            If _PortNames.Length > 0 Then
                For i As Integer = 0 To _PortNames.Length - 1
                    Dim s As String = _PortNames(i)
                    ' Entries become "COMn (description)". The PortName setter cuts them back to
                    ' the COM part.
                    _PortNames(i) = s & " (" & GetPortNameDescription(s) & ")"
                Next
                Array.Sort(_PortNames, New clsNaturalOrder())
            End If

        Catch ex As Exception
            _msg = "Error: Cannot retrieve serial port enumeration"
            _box.DisplayLinesIfNeeded(0)
            _box.DisplayLine(MessageTypes.Error, _msg)
            Logging.Log.WarnException(_msg, ex)
        End Try

        ' If enumeration fails, whatever _PortNames already held is returned, which is Nothing
        ' when no earlier call succeeded.
        Return _PortNames

    End Function

    '   'Fills a combo box will the available COM ports
    Public Shared Sub SetPortNameValues(ByVal obj As Object, ByVal selected As String)
        Dim box As ComboBox = CType(obj, ComboBox)
        box.Items.Clear()
        For Each s As String In SerialPort.GetPortNames()
            s &= " (" & GetPortNameDescription(s) & ")"
            ' FindString returns -1 when no item starts with s, which keeps duplicates out.
            If (box.FindString(s)) = -1 Then
                box.Items.Add(s)
            End If

            ' Every name contains the empty string, so the one-argument overload ends up selecting
            ' the last port listed.
            If s.Contains(selected) Then
                box.SelectedIndex = box.Items.IndexOf(s)
            End If
        Next
    End Sub

    Public Shared Sub SetPortNameValues(ByVal obj As Object)
        'Fills a combo box will the available COM ports
        SetPortNameValues(obj, "")
    End Sub
#End Region

    Private Shared Function GetPortNameDescription(ByVal portName As String) As String


        'http://www.codeproject.com/KB/system/ComPortInfo.aspx
        Dim PortDescription As String = ""

        Dim rpComm As New Security.Permissions.RegistryPermission(Security.Permissions.RegistryPermissionAccess.Read, "HARDWARE\\DEVICEMAP\\SERIALCOMM")
        rpComm.Assert()

        Try
            Dim PortKey As Microsoft.Win32.RegistryKey
            Dim PortKeyValueNames As String()
            Dim PortKeyValueName As String
            Dim PortKeyIndex As Integer

            PortKey = My.Computer.Registry.LocalMachine
            PortKey = PortKey.OpenSubKey("HARDWARE\\DEVICEMAP\\SERIALCOMM")
            PortKeyValueNames = PortKey.GetValueNames()

            For PortKeyIndex = 0 To PortKeyValueNames.Length - 1
                PortKeyValueName = PortKeyValueNames(PortKeyIndex)
                ' SERIALCOMM holds one value per port: the value name is the device path and the
                ' data is the port name. If several paths match, the last one wins.
                If (PortKey.GetValue(PortKeyValueName).ToString = portName) Then
                    PortDescription = PortKeyValueName
                End If
            Next

            'Serial port names under Windows 95/98/ME are formated as VCPn while in any other version of Windows it is like \Device\Silabser0
            If Environment.OSVersion.Platform = PlatformID.Win32Windows And Environment.OSVersion.Version.MajorRevision < 5 Then
                Dim USBNames As System.Collections.ArrayList = GetUSBFriendlyNames()
                If USBNames.Contains(PortDescription) Then PortDescription = "VCP"
            Else
                ' Keeps the last path segment, so "\Device\Silabser0" gives "Silabser0". Without a
                ' match the description stays empty.
                PortKeyValueNames = PortDescription.Split("\"c)
                If PortKeyValueNames.Length > 0 Then PortDescription = PortKeyValueNames(PortKeyValueNames.Length - 1)
            End If

        Catch ex As Exception
            ' If a key is missing, OpenSubKey returns Nothing and the next call throws. The user
            ' then sees a message box and gets whatever description was found so far.
            MessageBox.Show(ex.Message)
            Logging.Log.WarnException("Could not get port information.", ex)
        End Try
        Return PortDescription
    End Function

    Private Shared Function GetUSBFriendlyNames() As ArrayList
        Dim PortDescription As String = ""
        Dim rpEnum As New Security.Permissions.RegistryPermission(Security.Permissions.RegistryPermissionAccess.Read, "Enum\\FTDIBUS")
        rpEnum.Assert()
        Dim USBFriendlyNames As New ArrayList
        Dim USBHardwareIDKey, USBDeviceIDKey, PortKey As Microsoft.Win32.RegistryKey

        Try
            USBHardwareIDKey = My.Computer.Registry.LocalMachine
            USBHardwareIDKey = USBHardwareIDKey.OpenSubKey("Enum\\FTDIBUS")
            For Each ss As String In USBHardwareIDKey.GetSubKeyNames()
                'Which device plugged into still difficult to detect - but at worst, the user will see as select which port to use.
                USBDeviceIDKey = USBHardwareIDKey.OpenSubKey(ss)
                For Each sssDevice As String In USBDeviceIDKey.GetSubKeyNames()
                    PortKey = USBDeviceIDKey.OpenSubKey(sssDevice)
                    PortDescription = PortKey.GetValue("DeviceDesc").ToString
                    If PortDescription.Contains("COM") Then
                        ' Takes the first "COM" plus digits in DeviceDesc, and each name is added
                        ' only once.
                        PortDescription = Regex.Match(PortDescription, "COM(\d)*").Value
                        If Not USBFriendlyNames.Contains(PortDescription) Then USBFriendlyNames.Add(PortDescription)
                    End If
                Next
            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Logging.Log.WarnException("Could not get USB port information.", ex)
        End Try
        Return USBFriendlyNames
    End Function

#Region "Polling function"
    ''' <summary>
    ''' Waits for nBytes buffered bytes, the timeout or Abort, then reads the port through the
    ''' receive handler and returns the drained IncomingString.
    ''' </summary>
    Public Function PollReceive(ByVal nBytes As Integer, Optional ByVal nTimeout As Integer = 1000) As String
        '/// PollReceive
        'nBytes = number of bytes to wait for, -1 means don't look at nBytes
        'nTimeout = number of milleseconds to wait 
        'Poll the serial port and return when a number of bytes have arrived or 
        '  when a sTimeout has expired. Only if enableOnComm = false.
        Dim sDone As Boolean = False
        _msg = ""
        Try
            ' A closed port returns "" at once, with the reason left in _msg.
            If Not _port.IsOpen Then
                _msg = "Error: " & _portName & " is not open"
                Return ""
            End If

            Dim startTime As Double = System.DateTime.Now.TimeOfDay.TotalMilliseconds
            Dim currentTime As Double = startTime

            Dim stopTime As Double = currentTime + nTimeout

            Dim elapsedTime As Long = 0
            Dim lastElapsedTime As Long = 0
            While Not sDone
                currentTime = DateTime.Now.TimeOfDay.TotalMilliseconds
                If currentTime >= stopTime Then
                    _msg = "Error: Com port timed out"
                    sDone = True
                Else
                    elapsedTime = CLng(currentTime - startTime)

                    'If elapsedTime exceeds the last elapsed time by more than 1000 milliseconds
                    If elapsedTime > lastElapsedTime + 1000 Then
                        ' One ProgressTick per full second, so a 3500 ms timeout ticks near 1001,
                        ' 2001 and 3001 ms.
                        lastElapsedTime += 1000 'Add 1000 milliseconds
                        OnProgressTick() 'THIS CAUSES THE PROGRESS BAR to shift
                    End If
                End If
                ' An nBytes of -1 disables the count check, so the loop runs until the timeout or
                ' Abort.
                If nBytes > -1 And _port.BytesToRead >= nBytes Then sDone = True
                If _abort Then sDone = True
                Application.DoEvents()
            End While

            'Manually read port because by default the com port fires an event which reads it, but in this way we wait.
            comPort_DataReceived(Me, Nothing)

        Catch ex As Exception
            _msg = "Error: " & ex.Message
            _box.DisplayLinesIfNeeded(0)
            _box.DisplayLine(MessageTypes.Error, _msg)
            Logging.Log.WarnException(_msg, ex)
        End Try

        ' The result includes chunks queued before this call. In Text mode with ReadType.Lines the
        ' data goes to IncomingLines instead and is not included here.
        Return IncomingString
    End Function

#End Region

#Region "Events"

#Region "BaudRateChanged"

    Public Event BaudRateChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub OnBaudRateChanged(ByVal sender As System.Object, ByVal e As ELLARIO.Utility.EventArgs(Of String))
        ' Both arguments are ignored, and the event carries the current BaudRate.
        RaiseEvent BaudRateChanged(Me, New ELLARIO.Utility.EventArgs(Of String)(BaudRate))
    End Sub

#End Region

#Region "Port Open/Close"
    Public Event Opened(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub OnOpened(ByVal sender As Object, ByVal e As EventArgs)
        ' Listeners receive Nothing as e, whatever argument was passed in.
        RaiseEvent Opened(Me, Nothing)
    End Sub

    Public Event Closed(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub OnClosed(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Closed(Me, Nothing)
    End Sub
#End Region

#Region "DataReceived"

    Public Event DataReceived(ByVal sender As Object, ByVal [data] As ELLARIO.Utility.EventArgs(Of String))

    ''' <summary>
    ''' SerialPort raises DataReceived on a thread-pool thread, so this code, including the display
    ''' calls, runs off the UI thread. PollReceive also calls it directly, on its own thread, with e
    ''' Nothing.
    ''' </summary>
    Public Sub comPort_DataReceived(ByVal sender As Object, ByVal e As EventArgs)
        'Handles data sent to the com port prior to its reading.
        'This subprogram is asynchronous.
        _msg = ""

        Try
            ' Get the port data based on the transmission type
            Select Case Me._transType
                Case TransmissionType.Text
                    Dim byteIn As String = ""
                    Select Case _readMethod
                        Case ReadType.Bytes
                            byteIn = _port.ReadExisting()
                            _incomingString.Enqueue(byteIn)
                            _type = MessageTypes.Incoming
                            _msg = byteIn
                            DoReceiveData()
                        Case ReadType.Lines
                            Dim sDone As Boolean = False
                            While Not sDone
                                'Read from the bytes in the serial port
                                byteIn = ""
                                If _port.BytesToRead > 0 Then
                                    ' ReadLine blocks until the port's NewLine arrives. With the
                                    ' -1 read timeout from Open, a partial line holds this handler
                                    ' until the rest comes.
                                    byteIn = _port.ReadLine()
                                End If

                                ' Check of the string is empty
                                If byteIn = "" Then ' wandering NL
                                    ' The loop ends on the first pass that reads nothing, without
                                    ' queuing an empty line or raising DataReceived.
                                    sDone = True
                                    Exit While
                                End If

                                'Set the mType to incoming and the msg to what ever is Read from the buffer
                                _type = MessageTypes.Incoming
                                _msg = byteIn

                                'Add a line to the class
                                _incomingLines.Enqueue(byteIn)

                                DoReceiveData()
                            End While
                    End Select

                Case TransmissionType.Hex
                    ' Hex mode keeps the raw bytes as 1252 text in IncomingString and shows them
                    ' as hex.
                    Dim nCharsIn As Integer = _port.BytesToRead

                    'Create a new byte array with the size of the bytes to read
                    Dim byteIn As Byte() = New Byte(nCharsIn - 1) {}

                    'Read the bytes into the bytes array with a length of the amount of bytes in the serial buffer
                    _port.Read(byteIn, 0, nCharsIn)

                    SyncLock _incomingString
                        _incomingString.Enqueue(BytesToString(byteIn))
                    End SyncLock
                    _type = MessageTypes.Incoming
                    _msg = ByteToHex(byteIn)
                    DoReceiveData()

                Case TransmissionType.Normal
                    ' BytesToRead counts bytes but Read fills chars. The single-byte 1252 encoding
                    ' set in Open keeps the two counts equal.
                    Dim nCharsIn As Integer = _port.BytesToRead
                    Dim charIn(nCharsIn - 1) As Char
                    _port.Read(charIn, 0, nCharsIn)
                    SyncLock _incomingString
                        _incomingString.Enqueue(New String(charIn, 0, nCharsIn))
                    End SyncLock
                    _type = MessageTypes.Incoming
                    _msg = CharToHex(charIn)
                    DoReceiveData()

                Case Else
                    'Read the bytes in the buffer
                    Dim byteIn As String
                    byteIn = _port.ReadExisting()
                    _type = MessageTypes.Incoming
                    _msg = byteIn
                    DoReceiveData()
            End Select
        Catch ex As Exception
            Dim msg As String = String.Format("Could not read {0}: {1}", _port.PortName, ex.Message)
            _box.DisplayLinesIfNeeded(0)
            _box.DisplayLine(MessageTypes.Error, msg)
            Logging.Log.WarnException(msg, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Under Mono, stands in for SerialPort.DataReceived until the port closes or is opened again:
    ''' the handler runs on this thread whenever bytes are waiting and receiving is enabled.
    ''' </summary>
    Private Sub PollDataReceived()
        Try
            While Thread.CurrentThread Is _poller AndAlso _port.IsOpen
                If _enableOnComm AndAlso _port.BytesToRead > 0 Then
                    comPort_DataReceived(_port, EventArgs.Empty)
                Else
                    Thread.Sleep(10)
                End If
            End While
        Catch ex As Exception
            ' The port was closed or replaced while it was being read.
        End Try
    End Sub

    Private Sub DoReceiveData()
        Static panelEventPosition As Integer = 0
        Try
            If _msg <> "" AndAlso _echoReceive Then
                If _autoNewLine Then
                    ' The newline is added to _msg itself, so the capture file and the
                    ' DataReceived event receive it too.
                    _msg &= Environment.NewLine
                End If
                _box.Display(_type, _msg)
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("Could not display {0}: {1}", _port.PortName, ex.Message)
            _box.DisplayLinesIfNeeded(0)
            _box.DisplayLine(MessageTypes.Error, msg)
            Logging.Log.WarnException(msg, ex)
        End Try

        'Write the received data to the capture file
        Try
            If _msg <> "" And CaptureReceivedToFile Then
                _SerialFileLog.Log(_msg)
            End If
        Catch ex As Exception
            Logging.Log.WarnException("Could not write to the serial capture file.", ex)
        End Try
        ' Raised even when _msg is empty, such as after the final empty pass in Lines mode.
        RaiseEvent DataReceived(Me, New ELLARIO.Utility.EventArgs(Of String)(_msg))
    End Sub

#End Region

#Region "CommError"
    Public Event CommError(ByVal mSerialError As System.IO.Ports.SerialErrorReceivedEventArgs)

    Private Sub ErrorReceived(ByVal sender As Object, ByVal e As SerialErrorReceivedEventArgs)
        '  Print an text message to the error window.
        Dim lockObject As Object = New Object
        SyncLock lockObject
            Dim sErrorMsg As String = "Serial error: "
            ' The last error stays available through CommErrorFlags. Codes not listed below are
            ' shown as their number.
            _serialError = e.EventType

            Select Case _serialError
                Case IO.Ports.SerialError.Frame
                    sErrorMsg &= "Framing error."
                Case IO.Ports.SerialError.Overrun
                    sErrorMsg &= "Character buffer overrun."
                Case IO.Ports.SerialError.RXOver
                    sErrorMsg &= "Input buffer overflow."
                Case IO.Ports.SerialError.RXParity
                    sErrorMsg &= "Parity error."
                Case IO.Ports.SerialError.TXFull
                    sErrorMsg &= "Output buffer full."
                Case Else
                    sErrorMsg &= CInt(e.EventType)
            End Select

            _box.DisplayLinesIfNeeded(0)
            _box.DisplayLine(MessageTypes.Error, sErrorMsg)
        End SyncLock
    End Sub
#End Region

#Region "Event Name"

    Public Event ProgressTick()
    <STAThread()>
    Public Sub OnProgressTick()
        'Update animation
        RaiseEvent ProgressTick()
    End Sub

#End Region

#End Region

#Region " IDisposable "

    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Only the SerialPort is released here, and it must exist.
                _port.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

End Class
