' Parses, validates and builds single Intel HEX text records of the form colon, length, 16-bit
' address, type, data and checksum, all in hex digits. Parsed fields are kept as hex strings in a
' LineData structure. _upperAddress, supplied by the caller or taken from a type 04 record, turns
' the 16-bit address into a full address. The parsing constructor runs ProcessLine, which checks
' character set, pattern, length, header and checksum, while the byte-array constructor goes the
' other way through BuildRecord. The shared checksum and extended-address helpers produce
' standalone record lines.
Imports CALVEREX.FirmwareProgrammer.Conversions
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace IntelHexRecords
Public Class HexRecord

#Region "Private types"

    ''' <summary>
    ''' Each field holds the hex text exactly as it appears in the line, without conversion.
    ''' </summary>
    Private Structure LineData
        Public Header As String
        Public Length As String
        Public Address As String
        Public Type As String
        Public Data As String
        Public Checksum As String
    End Structure

    ''' <summary>
    ''' Also serves as the size of a record with no data: colon, 2 length, 4 address, 2 type and 2
    ''' checksum characters make 11. The number of data characters is therefore line length minus
    ''' 11.
    ''' </summary>
    Private Const _endOfFile As String = ":00000001FF"

#End Region

#Region "Private data"

    ''' <summary>
    ''' Upper part of the full address, stored already shifted (bank * 65536) and added to the
    ''' 16-bit field in Address32.
    ''' </summary>
    Dim _upperAddress As Integer
    Dim _checksum As String = ""
    Dim _lineText As String = ""
    Private _lineData As LineData
    Private _numDataBytes As Integer
    Private _isValid As Boolean
    Private _isEndOfFileRecord As Boolean
    Private _bank As Integer

#End Region

#Region "Properties"

    Property Header() As String
        Get
            Return _lineData.Header
        End Get
        Set(ByVal value As String)
            _lineData.Header = value
        End Set
    End Property

    Property Length() As String
        Get
            Return _lineData.Length
        End Get
        Set(ByVal value As String)
            _lineData.Length = value
        End Set
    End Property

    Property Address16() As String
        Get
            Return _lineData.Address
        End Get
        Set(ByVal value As String)
            _lineData.Address = value
        End Set
    End Property

    Property Address32() As Integer

        Get
            Dim address As Integer
            Dim offset As Integer
            ' Example: with _upperAddress &H10000 and address field "2345", the result is &H12345.
            offset = Integer.Parse(_lineData.Address, NumberStyles.HexNumber)
            address = _upperAddress + offset
            Return address
        End Get
        Set(ByVal value As Integer)
            ' Splits the value: &H12345 stores &H10000 as the upper part and "2345" as the address
            ' field.
            _upperAddress = value And &HFFFF0000
            Dim address As Integer = value And &HFFFF
            _lineData.Address = address.ToString("X4")
        End Set
    End Property

    Property Type() As String
        Get
            Return _lineData.Type
        End Get
        Set(ByVal value As String)
            _lineData.Type = value
        End Set
    End Property

    Property Data() As String
        Get
            Return _lineData.Data
        End Get
        Set(ByVal value As String)
            _lineData.Data = value
        End Set
    End Property

    ReadOnly Property DataBytes() As Byte()
        Get
            Return Convert.HexToBytes(Data)
        End Get
    End Property

    Property Checksum() As String
        Get
            Return _lineData.Checksum
        End Get
        Set(ByVal value As String)
            _lineData.Checksum = value
        End Set
    End Property

    Property NumDataBytes() As Integer
        Get
            Return _numDataBytes
        End Get

        Set(ByVal value As Integer)
            _numDataBytes = value
        End Set
    End Property

    Property LineText() As String
        Get
            Return _lineText
        End Get
        Set(ByVal value As String)
            _lineText = value
        End Set
    End Property

    ReadOnly Property IsValid() As Boolean
        Get
            Return _isValid
        End Get
    End Property

    ReadOnly Property IsEndOfFileRecord() As Boolean
        Get
            Return _isEndOfFileRecord
        End Get
    End Property

    Property Bank() As Integer
        Get
            Return _bank
        End Get
        Set(ByVal value As Integer)
            _bank = value
        End Set
    End Property
    Public Function IsEmptyData() As Boolean
        ' True when the data is only 'F' characters, so every byte is FF, or when there is no data
        ' at all.
        Return Regex.Match(Data, "^[F]*$").Success
    End Function
#End Region

#Region "Public methods"

    Public Sub New()
        Clear()
    End Sub

    ''' <summary>
    ''' Parses at once. IsValid is False for non-ASCII or pattern failures, while structural errors
    ''' throw from ProcessLine.
    ''' </summary>
    Public Sub New(data As String, upperAddress As Integer)
        _lineText = data
        _upperAddress = upperAddress
        _isValid = ProcessLine(data)
    End Sub

    Public Sub New(type As Integer, address As Integer, data As Byte())
        BuildRecord(type, address, data)
    End Sub

    Public Sub Clear()
        _lineText = ""
        _lineData.Header = ""
        _lineData.Length = ""
        _lineData.Address = ""
        _lineData.Type = ""
        _lineData.Data = ""
        _lineData.Checksum = ""
    End Sub

    Public Function BuildRecord(type As Integer, address As Integer, data As Byte()) As String
        Dim temp As String
        _lineData.Length = data.Length.ToString("X2")
        ' Only the low 16 bits of the address go into the record; the upper part belongs in an
        ' extended-address record such as GetExtendedAddressRecord builds.
        _lineData.Address = (&HFFFF And address).ToString("X4")
        _lineData.Type = type.ToString("X2")
        Dim sb As New System.Text.StringBuilder()
        For i = 0 To data.Length - 1
            sb.Append(data(i).ToString("X2"))
        Next
        _lineData.Data = sb.ToString
        ' Example: type 0, address &H0010 and data {1, 2} give "020010000102". Its bytes sum to
        ' &H15, so the checksum is &HEB and the line is ":020010000102EB".
        temp = _lineData.Length & _lineData.Address & _lineData.Type & _lineData.Data
        _lineData.Checksum = ComputeTwosComplement8(temp).ToString("X2")
        _lineText = ":" & temp & _lineData.Checksum
        Return _lineText
    End Function

    Public Shared Function GetEndOfFileRecord() As String
        Return _endOfFile
    End Function

    Public Shared Function GetExtendedAddressRecord(address As Integer) As String
        Dim sline As String = "02000004"
        ' Integer division keeps only the upper 16 bits: &H20000 gives "0002". The bytes 02 00 00
        ' 04 00 02 sum to 8, so the line is ":020000040002F8".
        Dim temp As Integer = address \ 65536
        sline &= temp.ToString("X4")
        Dim checksum As Integer = ComputeTwosComplement8(sline)
        Return ":" & sline & checksum.ToString("X2")
    End Function

    Public Shared Function IsValidPattern(line As String) As Boolean
        ' The pattern is not anchored and accepts only uppercase hex digits. A line passes if any
        ' part of it holds a colon followed by at least ten such characters.
        Return Regex.IsMatch(line, ":([A-F|\d]{2})([A-F|\d]{4})([A-F|\d]{2})([A-F|\d]*)([A-F|\d]{2})")
    End Function

    Public Function ProcessLine(line As String) As Boolean
        Dim length, address, type, data, checksum As String
        Dim header As String

        ' Make sure the line contains only ascii characters
        If Not Regex.IsMatch(line, "^[\x09\x0A\x0D\x20-\x7E]*$") Then
            ' Only tab, line feed, carriage return and printable ASCII are allowed; failing this
            ' returns False rather than throwing.
            Return False
        End If

        ' Now check that the line matches the Intel hex pattern
        If Not IsValidPattern(line) Then
            Return False
        End If

        ' Trim the line
        line = line.Trim()

        ' Check for minimum length
        If (line.Length > _endOfFile.Length + 255 * 2) Then
            ' The maximum is 11 overhead characters plus 255 data bytes of two characters each,
            ' 521 in total.
            Throw New InvalidDataException("The line was too long for an Intel hex record")
        End If
        If (line.Length < _endOfFile.Length) Then
            Throw New InvalidDataException("The line was too short for an Intel hex record")
        End If

        ' The first char should be a colon
        header = line.Substring(0, 1)
        If (header <> ":") Then
            Throw New InvalidDataException("An Intel hex record must begin with ':'")
        End If

        ' Chars 1-2 contain the length
        length = line.Substring(1, 2)
        ' The declared byte count must match the data characters. A length of "10" (16 bytes)
        ' needs exactly 32 data characters, so a 43-character line.
        If ((ParseHex(length) * 2) <> (line.Length - _endOfFile.Length)) Then
            Throw New InvalidDataException("The length does not match the number of bytes in the record")
        End If

        ' Chars 3-6 contain the address
        address = line.Substring(3, 4)

        ' Chars 7-8 contain the type
        type = line.Substring(7, 2)

        ' Chars 9 - (9+(length*2)) contain the data
        data = line.Substring(9, line.Length - 11)

        ' Chars (9+(length*2))-l4 contain the checksum
        checksum = line.Substring(line.Length - 2, 2)

        ' Compare with the checksum that is calculated from the data.
        If (Not IsChecksumGood(line)) Then
            ' The message shows the checksum found in the line and the one recomputed from its
            ' content.
            Dim message As String = String.Format("The checksum is not correct (is {0}, expected {1}).", checksum, GetChecksum(line))
            Throw New InvalidDataException(message)
        End If

        ' OK, so far so good. Set internal data with the parsed values.
        _lineText = line
        ' Fields are stored only after every check has passed, so a line that throws leaves the
        ' earlier field values in place.
        _lineData.Address = address
        _lineData.Header = header
        _lineData.Length = length
        _lineData.Data = data
        _lineData.Type = type
        _lineData.Checksum = checksum

        ' If this is the EOF line, return true
        If line = _endOfFile Then
            ' Only a line exactly equal to the standard end-of-file record sets this flag.
            _isEndOfFileRecord = True
            Return True
        Else
            ' Get the number of data bytes if we are not at the EOF line
            If type = "00" Or type = "01" Then
                ' Data and end-of-file type records take their length field as the data byte
                ' count.
                _numDataBytes = ParseHex(length)
            ElseIf type = "04" Then
                ' Type 04 data holds the upper 16 address bits. Data "0002" sets bank 2 and
                ' _upperAddress &H20000, which Address32 then adds to this record's own address
                ' field.
                _bank = ParseHex(data)
                _upperAddress = _bank * 65536
            End If
            Return True
        End If
    End Function

    Public Function IsChecksumGood(s As String) As Boolean
        Dim computedChecksum As String
        Dim lineChecksum As String
        computedChecksum = GetChecksum(s)
        lineChecksum = s.Substring(s.Length - 2, 2)
        ' Exact match first, then a case-insensitive retry, since GetChecksum always returns
        ' uppercase digits.
        If (lineChecksum = computedChecksum) Then
            Return True
        Else
            If lineChecksum.ToUpper = computedChecksum Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Function GetChecksum(line As String) As String
        ' Drops the leading colon and the two trailing checksum characters, leaving the hex text
        ' the checksum covers.
        Dim sline As String = line.Substring(1, line.Length - 3)
        Dim lChecksum As Integer = ComputeTwosComplement8(sline)
        Return lChecksum.ToString("X2")
    End Function

    Public Function SetChecksum() As String
        ' Recomputes the checksum from the current fields, so it matches again after they are
        ' edited through the properties.
        Dim checksum As Integer = ComputeTwosComplement8(_lineData.Length _
                                                         & _lineData.Address _
                                                         & _lineData.Type _
                                                         & _lineData.Data)
        _lineData.Checksum = checksum.ToString("X2")
        Return _lineData.Checksum
    End Function

    Public Shared Function ComputeTwosComplement8(bytes As Byte()) As Byte
        Dim sum As Byte
        Dim longSum As Long
        Dim i As Integer
        For i = 0 To bytes.Length - 1
            ' Adds the two's complement of each byte to a running 8-bit sum, so the result is the
            ' negated byte sum modulo 256. Adding it to the record's byte sum gives zero.
            longSum = CByte(Not bytes(i))
            longSum += 1
            longSum += sum
            sum = longSum And &HFF
        Next i
        Return sum
    End Function

    Public Shared Function ComputeTwosComplement8(sHex As String) As Byte
        ' The string must hold hex digits in pairs for the conversion to bytes.
        Dim bytes() As Byte = Convert.HexToBytes(sHex)
        Dim sum As Byte = ComputeTwosComplement8(bytes)
        Return sum
    End Function

    Private Function ParseHex(data As String) As Integer
        Return Integer.Parse(data, NumberStyles.HexNumber)
    End Function

    Public Function GetDataBytes() As Byte()
        Return Convert.HexToBytes(_lineData.Data)
    End Function

    Public Sub ExportLine(ByVal stream As StreamWriter)
        ' Writes one dump line: bank (upper 16 address bits), 16-bit address, data bytes in hex
        ' and the same bytes as ASCII.
        Dim bankTag As String = (Address32 >> 16).ToString("X4")
        stream.WriteLine(String.Format("{0} {1}: {2}     {3}", bankTag, Address16, Convert.ByteToHex(DataBytes), Convert.BytesToAscii(DataBytes)))
    End Sub

#End Region

End Class
End Namespace
