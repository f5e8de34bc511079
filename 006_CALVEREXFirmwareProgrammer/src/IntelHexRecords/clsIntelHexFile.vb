' Reads an Intel HEX file line by line, turning each line into a HexRecord and collecting file
' totals: data byte count, lowest and highest data address, and line count. The upper address from
' each type 04 record is kept in _upperAddress and passed into the next HexRecord, so later
' records get full addresses. A caller either sets a file name and calls ReadFile, which opens,
' reads to the end and closes, or calls Open and then ReadLine until EOF becomes True.
Imports System.IO

Namespace IntelHexRecords
Public Class clsIntelHexFile

#Region "Private data"
    Private _filename As String = ""
    Private _fileStatus As FileStatus = FileStatus.None
    Private _isOpen As Boolean = False
    Private _eof As Boolean = False
    Private _streamreader As StreamReader
    Private _lineText As String = ""
    Private _numDataBytesTotal As Integer
    Private _numDataBytesSent As Integer
    Private _highestAddress As Integer = 0
    ''' <summary>
    ''' Starts at Integer.MaxValue so the first data record becomes the lowest address; it stays
    ''' there if the file holds no data records.
    ''' </summary>
    Private _lowestaddress As Integer = Integer.MaxValue
    Private _lineNumber As Integer = 0
    Private _upperAddress As Integer = 0
    Private _currentRecord As New HexRecord()
    Private _numDataBytesInProcess As Integer
    Private _checksum As String = Nothing
    Private _crc As String = Nothing

#End Region

#Region "Properties"
    Public Property FileName() As String
        Get
            Return _filename
        End Get
        Set(ByVal value As String)
            _filename = value
        End Set
    End Property

    Public Property FileStatus() As FileStatus
        Get
            Return _fileStatus
        End Get
        Set(ByVal value As FileStatus)
            _fileStatus = value
        End Set
    End Property

    ReadOnly Property IsOpen() As Boolean
        Get
            Return _isOpen
        End Get
    End Property

    ReadOnly Property EOF() As Boolean
        Get
            Return _eof
        End Get
    End Property

    Property NumDataBytesTotal() As Integer
        Get
            Return _numDataBytesTotal
        End Get

        Set(ByVal value As Integer)
            _numDataBytesTotal = value
        End Set
    End Property

    Public Property NumDataBytesInProcess() As Integer
        Get
            Return _numDataBytesInProcess
        End Get
        Set(ByVal value As Integer)
            _numDataBytesInProcess = value
        End Set
    End Property

    ''' <summary>
    ''' Shares its backing field with NumDataBytesInProcess, so both properties read and write the
    ''' same count.
    ''' </summary>
    Public Property numDataBytesProcessed() As Integer
        Get
            Return _numDataBytesInProcess
        End Get
        Set(ByVal value As Integer)
            _numDataBytesInProcess = value
        End Set
    End Property


    ReadOnly Property StartAddress() As Long
        Get
            Return _lowestaddress
        End Get
    End Property

    ReadOnly Property EndAddress() As Long
        Get
            Return _highestAddress
        End Get
    End Property

    Property Checksum() As String
        Get
            Return _checksum
        End Get
        Set(ByVal value As String)
            _checksum = value
        End Set
    End Property

    Property Crc() As String
        Get
            Return _crc
        End Get
        Set(ByVal value As String)
            _crc = value
        End Set
    End Property

    Property CurrentLineRecord() As HexRecord
        Get
            Return _currentRecord
        End Get
        Set(ByVal value As HexRecord)
            _currentRecord = value
        End Set
    End Property

    ReadOnly Property LineNumber() As Integer
        Get
            Return _lineNumber
        End Get
    End Property
#End Region

#Region "Public methods"
    Sub New()
        _filename = ""
        Init()
    End Sub

    ''' <summary>
    ''' The file name is kept only when the file exists; otherwise it stays empty and Open does
    ''' nothing.
    ''' </summary>
    Sub New(sFileName As String)
        Me.New()
        Init()
        If File.Exists(sFileName) Then
            _filename = sFileName
        End If
    End Sub

    Public Sub Init()
        ' Closes an open reader before clearing the parse state.
        If _isOpen Then Close()
        _fileStatus = FileStatus.None
        _streamreader = Nothing
        _currentRecord = New HexRecord()
        _lineNumber = 0
        _numDataBytesInProcess = 0
        _lowestaddress = Integer.MaxValue
        _highestAddress = 0
        _upperAddress = 0
    End Sub

    ''' <summary>
    ''' Resets the per-read counters and the upper address; the lowest and highest addresses are
    ''' reset only by Init.
    ''' </summary>
    Public Sub Open()
        If File.Exists(_filename) Then
            _lineNumber = 0
            _streamreader = File.OpenText(_filename)
            _isOpen = True
            _eof = False
            _numDataBytesInProcess = 0
            _upperAddress = 0
        End If
    End Sub

    Public Sub Close()
        If _isOpen Then _streamreader.Close()
        _isOpen = False
        _eof = True
    End Sub

    Function GetCurrentLine() As String
        Return _lineText
    End Function

    Public Sub ReadFile()
        Open()
        If Not _isOpen Then Exit Sub
        ' Loop until EOF
        Do Until _streamreader.Peek() = -1 Or _eof = True
            ProcessLine(_streamreader.ReadLine())
        Loop
        _eof = True
        Close()
    End Sub

    Function ReadLine() As String
        ProcessLine(_streamreader.ReadLine())
        ' EOF becomes True when nothing is left to read, even if no end-of-file record was seen.
        If _streamreader.Peek() = -1 Then
            _eof = True
        End If
        ' When the line fails the pattern check, the current record is unchanged, so the previous
        ' record's text is returned.
        Return _currentRecord.LineText
    End Function

    Sub ReadString(line As String)
        ProcessLine(line)
    End Sub

    Sub ClearLine()
        _currentRecord.Clear()
    End Sub

    Function ProcessLine(line As String) As Boolean
        Dim newRecord As HexRecord
        Dim address As Integer
        ' Counted before validation, so blank or rejected lines still advance the line number.
        _lineNumber += 1
        If Not HexRecord.IsValidPattern(line) Then
            Return False
        End If

        newRecord = New HexRecord(line, _upperAddress)
        _currentRecord = newRecord

        If newRecord.IsEndOfFileRecord Then
            _eof = True
            Return True
        End If

        ' Keep track of lowest and highest address
        Select Case newRecord.Type
            Case "00", "01"
                ' Example: a record at full address &H10000 with 16 data bytes lowers the lowest
                ' address to &H10000 if it was higher, and raises the highest to &H1000F.
                _numDataBytesInProcess += newRecord.NumDataBytes
                address = newRecord.Address32
                If address < _lowestaddress Then _lowestaddress = address
                address += (newRecord.NumDataBytes - 1)
                If address > _highestAddress Then _highestAddress = address
            Case "04"
                ' After a type 04 record is parsed, its Address32 already holds the new bank (bank
                ' * 65536 plus its address field), and that value becomes the base for the
                ' following records.
                _upperAddress = newRecord.Address32
        End Select
        ' The pattern was checked above and structural errors throw inside the HexRecord
        ' constructor, so False here can come only from its character-set check.
        Return newRecord.IsValid
    End Function
#End Region

End Class
End Namespace
