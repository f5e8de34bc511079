' Stores one contiguous span of device locations as an Int32 array whose index 0 is StartAddress,
' with a permission mask that gates erasing, writing and checksums. Each member that takes an
' address converts it to an index by subtracting _offset, so callers such as MemoryBank pass
' absolute addresses. Fresh and erased locations hold BlankLocationValue, and the write members
' compare against that value to decide whether a location may be written. With Bits14, each
' location holds a two-byte word whose low byte comes first in byte-level input and output.
Imports System.Text
Imports System.Text.RegularExpressions

Public Class MemoryRegion
    ''' <summary>
    ''' DefaultPermissions sets all four flags; BootloaderPermissions is 0, so none of the flag
    ''' checks pass.
    ''' </summary>
    Public Const DefaultPermissions As MemoryRegionPermissions = MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable
    Public Const BootloaderPermissions As MemoryRegionPermissions = 0

    ''' <summary>
    ''' _values(i) holds the location at address _offset + i.
    ''' </summary>
    Private _values As Int32()
    Private _offset As Integer
    Public Permissions As MemoryRegionPermissions = DefaultPermissions
    Private _bitArchitecture As BitArchitecture
    Private _blankLocationValue As Integer = 255

    Public ReadOnly Property BitArchitecture As BitArchitecture
        Get
            Return Me._bitArchitecture
        End Get
    End Property

    Public ReadOnly Property StartAddress As Integer
        Get
            Return _offset
        End Get
    End Property
    ''' <summary>
    ''' The last address is inclusive; an empty array reports StartAddress.
    ''' </summary>
    Public ReadOnly Property EndAddress As Integer
        Get
            If _values.Length > 0 Then
                Return _offset + _values.Length - 1
            Else
                Return _offset
            End If
        End Get
    End Property

    Public ReadOnly Property Size As Integer
        Get
            Return Me._values.Length
        End Get
    End Property

    Public Property BlankLocationValue As Integer
        Get
            Return _blankLocationValue
        End Get
        Set(value As Integer)
            _blankLocationValue = value
        End Set
    End Property

    ''' <summary>
    ''' Each flag property reads or sets one bit of Permissions and leaves the other bits as they
    ''' are.
    ''' </summary>
    Public Property IsReadable As Boolean
        Get
            Return (Permissions And MemoryRegionPermissions.Readable) > 0
        End Get
        Set(value As Boolean)
            If value Then
                Permissions = Permissions Or MemoryRegionPermissions.Readable
            Else
                Permissions = Permissions And Not MemoryRegionPermissions.Readable
            End If
        End Set
    End Property

    Public Property IsWritable As Boolean
        Get
            Return (Permissions And MemoryRegionPermissions.Writable) > 0
        End Get
        Set(value As Boolean)
            If value Then
                Permissions = Permissions Or MemoryRegionPermissions.Writable
            Else
                Permissions = Permissions And Not MemoryRegionPermissions.Writable
            End If
        End Set
    End Property

    Public Property IsErasable As Boolean
        Get
            Return (Permissions And MemoryRegionPermissions.Erasable) > 0
        End Get
        Set(value As Boolean)
            If value Then
                Permissions = Permissions Or MemoryRegionPermissions.Erasable
            Else
                Permissions = Permissions And Not MemoryRegionPermissions.Erasable
            End If
        End Set
    End Property

    Public Property IsCheckable As Boolean
        Get
            Return (Permissions And MemoryRegionPermissions.Checkable) > 0
        End Get
        Set(value As Boolean)
            If value Then
                Permissions = Permissions Or MemoryRegionPermissions.Checkable
            Else
                Permissions = Permissions And Not MemoryRegionPermissions.Checkable
            End If
        End Set
    End Property

    Public Sub New()
        ReDim _values(0)
    End Sub

    ''' <summary>
    ''' Stores initValue as BlankLocationValue, so Initialize fills the new region with it instead
    ''' of 0xFF.
    ''' </summary>
    Public Sub New(startAddress As Integer, endAddress As Integer, initValue As Byte, Optional permissions As MemoryRegionPermissions = MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable)
        _offset = 0
        BlankLocationValue = initValue
        _bitArchitecture = Me.BitArchitecture
        Me.Permissions = permissions

        If startAddress <> 0 Then
            _offset = startAddress
        End If

        ' ReDim takes the upper bound, so start 0x100 and end 0x1FF give 0x100 elements, covering
        ' both ends.
        ReDim _values(endAddress - _offset)
        Initialize()
    End Sub

    Public Sub New(startAddress As Integer, endAddress As Integer, bitArchitecture As BitArchitecture, Optional permissions As MemoryRegionPermissions = MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable)
        BlankLocationValue = &HFF
        _offset = 0
        BlankLocationValue = &HFF

        _bitArchitecture = bitArchitecture
        Me.Permissions = permissions

        If startAddress <> 0 Then
            _offset = startAddress
        End If

        ReDim _values(endAddress - _offset)
        Initialize()
    End Sub


    ''' <summary>
    ''' Takes the span from a Range parsed from the text; the end address is inclusive, as in the
    ''' other constructors.
    ''' </summary>
    Public Sub New(range As String, bitArchitecture As BitArchitecture, Optional permissions As MemoryRegionPermissions = MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable)

        Dim start As Integer
        Dim [end] As Integer
        BlankLocationValue = &HFF
        _offset = 0
        BlankLocationValue = &HFF

        Me._bitArchitecture = bitArchitecture
        Me.Permissions = permissions

        Dim r = New Range(range)
        start = r.Start
        If start <> 0 Then
            _offset = start
        End If
        [end] = r.End
        ReDim _values([end] - _offset)
        Initialize()
    End Sub

    ''' <summary>
    ''' Writes value into the array from index start - _offset onward. Loop indexes past the array
    ''' end are skipped, so Initialize() fills every location.
    ''' </summary>
    Public Sub Initialize(start As Integer, [end] As Integer, value As Integer, permissions As MemoryRegionPermissions)
        Dim index As Integer
        start -= _offset

        For i = 0 To [end]
            index = i + start
            If index <= _values.Length - 1 Then
                _values(i + start) = value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets every location to BlankLocationValue; the constructors call it after sizing the
    ''' array.
    ''' </summary>
    Public Sub Initialize()
        Initialize(StartAddress, EndAddress, BlankLocationValue, Permissions)
    End Sub

    ''' <summary>
    ''' True for addresses from StartAddress through EndAddress inclusive.
    ''' </summary>
    Public Function Contains(address As Integer) As Boolean
        Dim rv As Integer
        If address >= StartAddress AndAlso address <= EndAddress Then
            rv = 1
        Else : rv = 0
        End If
        Return rv <> 0
    End Function

    ''' <summary>
    ''' Does nothing when Erasable is clear. Absolute bounds become indexes: with _offset 0x100,
    ''' Erase(0x105, 0x107) resets indexes 5, 6 and 7. Indexes past the array end are skipped.
    ''' </summary>
    Public Sub [Erase](start As Integer, [end] As Integer)
        Dim index As Integer

        If Not IsErasable Then Return

        start -= _offset
        For i = 0 To [end] - _offset - start
            index = i + start
            If index <= _values.Length - 1 Then
                _values(i + start) = Me.BlankLocationValue
            End If
        Next
    End Sub

    Public Sub [Erase]()
        [Erase](StartAddress, EndAddress)
    End Sub


    ''' <summary>
    ''' Stores bytes(i) at index + i, overwriting what is there, and counts each store; returns 0
    ''' without writing when the region is not writable. Stores that fall outside the array throw
    ''' inside the Try and are dropped without being counted.
    ''' </summary>
    Public Function Write(startAddress As Integer, bytes() As Integer) As Integer
        If Not Me.IsWritable Then Return 0

        Dim index As Integer
        index = startAddress - _offset
        Dim successes = 0

        For i = 0 To bytes.Length - 1
            If index <= _values.Length - 1 Then
                Try
                    _values(i + index) = bytes(i)
                    successes += 1
                Catch ex As Exception
                End Try
            End If
        Next
        Return successes
    End Function

    ''' <summary>
    ''' Uses allowOverwrite False, so only blank locations change.
    ''' </summary>
    Public Function Write(address As Integer, [byte] As Integer) As Integer
        Return Write(address, [byte], False)
    End Function

    ''' <summary>
    ''' Returns 0 when the region is not writable, or when, without allowOverwrite, the location
    ''' holds something other than BlankLocationValue; every other path returns 1.
    ''' </summary>
    Public Function Write(startAddress As Integer, [byte] As Integer, allowOverwrite As Boolean) As Integer
        Dim index As Integer
        If Not Me.IsWritable Then Return 0
        index = startAddress - _offset

        If index <= _values.Length - 1 Then
            Try
                If Not allowOverwrite AndAlso _values(index) <> Me.BlankLocationValue Then
                    Return 0
                End If
                _values(index) = [byte]
            Catch ex As Exception
            End Try
        End If
        Return 1
    End Function

    ''' <summary>
    ''' index is a byte position in op.Data, and it is even when called from MemoryBank.WriteOp on
    ''' Bits14. The location is MappedAddress + index \ 2, so index 6 targets MappedAddress + 3,
    ''' with Data(6) as the low byte and Data(7) as the high byte.
    ''' </summary>
    Public Sub WriteOp(op As WriteOp, index As Integer)
        Dim addr As Integer
        Dim maddr As Integer
        Dim data As Integer
        Dim numBytesPerLoc = 1
        If Me.BitArchitecture = BitArchitecture.Bits14 Then
            numBytesPerLoc = 2
        End If

        ' A non-writable region records NonWriteablePermission on op and stores nothing.
        If Not Me.IsWritable Then
            op.AddError(WriteErrorCode.NonWriteablePermission)
            Return
        End If

        addr = op.MappedAddress + (index \ numBytesPerLoc)
        maddr = addr - _offset

        ' A location past the array end records neither a success nor an error.
        If maddr <= _values.Length - 1 Then
            Try
                ' A location that is blank, or that already holds the data being written (for Bits14,
                ' the word of op.Data(index) and op.Data(index + 1)), is accepted. Rewriting
                ' identical data is therefore not a NonBlank error.
                data = op.Data(index)
                If numBytesPerLoc = 2 Then data += CInt(op.Data(index + 1)) << 8
                If _values(maddr) <> Me.BlankLocationValue AndAlso _values(maddr) <> data Then
                    Console.WriteLine("Error at hex address {0} to memory location {1} with value {2}", op.MappedAddress, addr, _values(maddr))
                    op.AddError(WriteErrorCode.NonBlank)
                    Return
                End If

                'write data
                _values(maddr) = data
                ' Counts bytes, not locations, so one Bits14 word adds 2 to Successes.
                op.Successes += numBytesPerLoc
            Catch ex As Exception
                ' Any exception here, such as reading Data(index + 1) past the end of an
                ' odd-length Bits14 record, is recorded as Unknown.
                op.AddError(WriteErrorCode.Unknown)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns one location as numBytesPerLoc bytes, low byte first: a Bits14 value of 0x3FA5 gives
    ''' A5, 3F. The outer loop runs once because it steps by the array length.
    ''' </summary>
    Public Function ReadBytes(address As Integer) As Byte()
        Dim numBytesPerLoc = 1
        If Me.BitArchitecture = BitArchitecture.Bits14 Then
            numBytesPerLoc = 2
        End If
        Dim rv(numBytesPerLoc - 1) As Byte
        Dim data As Integer

        For i = 0 To rv.Length - 1 Step numBytesPerLoc
            data = Me.ReadData(address + i)
            For j = 0 To numBytesPerLoc - 1
                rv(i + j) = CByte(data And 255)
                data = data >> 8
            Next
        Next

        Return rv
    End Function

    ''' <summary>
    ''' bitArchitecture sets the bytes per location here in place of the region's own setting; the
    ''' range is inclusive.
    ''' </summary>
    Public Function ReadBytes(start As Integer, [end] As Integer, bitArchitecture As BitArchitecture) As Byte()
        Dim numBytesPerLoc = 1
        If bitArchitecture = BitArchitecture.Bits14 Then
            numBytesPerLoc = 2
        End If
        Dim data As Integer
        Dim rv As Byte() = New Byte((([end] - start + 1) * numBytesPerLoc) - 1) {}

        For i = 0 To [end] - start
            data = Me.ReadData(start + i)
            For j = 0 To numBytesPerLoc - 1
                rv(i * numBytesPerLoc + j) = CByte(data And 255)
                data = data >> 8
            Next
        Next

        Return rv
    End Function

    ''' <summary>
    ''' There is no bounds check, so an address outside the region throws IndexOutOfRangeException.
    ''' </summary>
    Public Function ReadData(address As Integer) As Integer
        Dim index As Integer
        index = address - _offset
        Return _values(index)
    End Function

    Public Function ReadData(start As Integer, [end] As Integer) As Integer()
        Dim rv As Integer() = New Integer(([end] - start)) {}
        For i = 0 To rv.Length - 1
            rv(i) = ReadData(start + i)
        Next
        Return rv
    End Function

    ''' <summary>
    ''' Returns the whole Size when the region shares any permission bit with the requested mask,
    ''' otherwise 0.
    ''' </summary>
    Public Function CalculateSizeOfOperation(permissions As MemoryRegionPermissions) As Integer
        If (permissions And Me.Permissions) > 0 Then
            Return Me.Size
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Decodes the low byte of each location in the inclusive range with code page 1252; the high
    ''' bytes of Bits14 words are dropped.
    ''' </summary>
    Public Function GetString(startAddress As Integer, endAddress As Integer) As String
        startAddress -= _offset
        endAddress -= _offset
        Dim count = endAddress - startAddress

        Dim buffer As Byte() = New Byte((count)) {}
        For i = 0 To count
            buffer(i) = CByte(_values(startAddress + i) And 255)
        Next
        Return Text.Encoding.GetEncoding(1252).GetString(buffer)
    End Function

    ''' <summary>
    ''' Slides a window of maxLength locations from startAddress up to endAddress - maxLength and
    ''' returns the first non-empty case-insensitive match, or an empty string. The buffer has
    ''' maxLength + 1 bytes, so each decoded window ends with one 0 byte.
    ''' </summary>
    Public Function FindRegEx(pattern As String, maxLength As Integer, startAddress As Long, endAddress As Integer) As String
        Dim s = ""
        startAddress -= _offset
        endAddress -= _offset
        Dim regex = New System.Text.RegularExpressions.Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Multiline)

        For i = startAddress To endAddress - maxLength
            Dim buffer As Byte() = New Byte((maxLength)) {}
            For j = 0 To maxLength - 1
                buffer(j) = CByte(_values(CInt(i + j)) And 255)
            Next
            s = Text.Encoding.GetEncoding(1252).GetString(buffer)
            s = regex.Match(s).Value
            If s <> "" Then
                Exit For
            End If
        Next
        Return s
    End Function

    ''' <summary>
    ''' A non-checkable region returns crc unchanged, without initializing it.
    ''' </summary>
    Public Function GetCrc(crc As Crc) As Crc
        If Not Me.IsCheckable Then Return crc

        If Not crc.Initialized Then crc.Init()

        For i = Me.StartAddress To Me.EndAddress
            crc.Add(Me.ReadData(i))
        Next

        Return crc
    End Function

    ''' <summary>
    ''' Returns 0 for a non-checkable region; otherwise returns the sum of all values, kept to 16
    ''' bits after each add.
    ''' </summary>
    Public Function GetChecksumTotal() As Integer
        If Not Me.IsCheckable Then Return 0
        Dim rv = 0

        For i = Me.StartAddress To Me.EndAddress
            rv += Me.ReadData(i)
            rv = rv And &HFFFF
        Next

        Return rv
    End Function

End Class
