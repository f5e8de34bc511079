' Holds a device's memory image as an ordered list of MemoryRegion objects and routes each
' address-based read, write, erase and checksum to the region that contains that address. Most
' operations walk addresses one at a time and call GetRegion for each, so gaps between regions are
' skipped (reads there give 0) and each region's own permission flags decide what happens. The
' bank's BitArchitecture sets how many bytes one location stands for: Bits14 packs two bytes, low
' byte first, into each location, and other values use one byte. WriteOp records its successes and
' errors on the WriteOp passed in, while the plain Write and Copy calls return a count.
Imports System.Text.RegularExpressions
Imports CALVEREX.FirmwareProgrammer.Conversions

Public Class MemoryBank

    ''' <summary>
    ''' Regions are kept in the order added; GetRegion, StartAddress and EndAddress all depend on
    ''' this order.
    ''' </summary>
    Private ReadOnly _regions As New List(Of MemoryRegion)
    ''' <summary>
    ''' The default blank value; the BlankLocationValue setter copies any change to the regions
    ''' present at that moment.
    ''' </summary>
    Private _blankLocationValue As Integer = &HFF
    Private ReadOnly _bitArchitecture As BitArchitecture

    ''' <summary>
    ''' Creates a bank with no regions, so no address maps until AddRegion is called.
    ''' </summary>
    Public Sub New()
        _regions.Clear()
    End Sub

    ''' <summary>
    ''' Creates a bank with one region covering startAddress through endAddress inclusive, with all
    ''' four permissions.
    ''' </summary>
    Public Sub New(startAddress As Integer, endAddress As Integer, bitArchitecture As BitArchitecture)
        _regions.Clear()
        _bitArchitecture = bitArchitecture
        AddRegion(startAddress, endAddress, bitArchitecture, MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable)
    End Sub

    Public Sub New(startAddress As Integer, endAddress As Integer, bitArchitecture As BitArchitecture, permissions As MemoryRegionPermissions)
        _regions.Clear()
        _bitArchitecture = bitArchitecture
        AddRegion(startAddress, endAddress, bitArchitecture, permissions)
    End Sub

    ''' <summary>
    ''' A single-region bank of 8-bit locations with all four permissions.
    ''' </summary>
    Public Sub New(startAddress As Integer, endAddress As Integer)
        _regions.Clear()
        _bitArchitecture = BitArchitecture.Bits8
        AddRegion(startAddress, endAddress, BitArchitecture.Bits8, MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable)
    End Sub

    Public Sub New(startAddress As Integer, endAddress As Integer, permissions As MemoryRegionPermissions)
        _regions.Clear()
        _bitArchitecture = BitArchitecture.Bits8
        AddRegion(startAddress, endAddress, BitArchitecture.Bits8, permissions)
    End Sub

    ''' <summary>
    ''' Scans every region and keeps the last one that contains the address, so when regions
    ''' overlap, the one added later wins. Returns Nothing for an address that no region covers.
    ''' </summary>
    Public Function GetRegion(address As Integer) As MemoryRegion
        Dim rv As MemoryRegion = Nothing
        For Each region As MemoryRegion In _regions
            If region.Contains(address) Then rv = region
        Next
        Return rv
    End Function

    ''' <summary>
    ''' This check and the three that follow return False for an address outside every region,
    ''' rather than throwing.
    ''' </summary>
    Public Function IsWritable(address As Integer) As Boolean
        Dim region = GetRegion(address)
        If region IsNot Nothing Then
            Return region.IsWritable
        End If
        Return False
    End Function

    Public Function IsReadable(address As Integer) As Boolean
        Dim region = GetRegion(address)
        If region IsNot Nothing Then
            Return region.IsReadable
        End If
        Return False
    End Function

    Public Function IsErasable(address As Integer) As Boolean
        Dim region = GetRegion(address)
        If region IsNot Nothing Then
            Return region.IsErasable
        End If
        Return False
    End Function

    Public Function IsCheckable(address As Integer) As Boolean
        Dim region = GetRegion(address)
        If region IsNot Nothing Then
            Return region.IsCheckable
        End If
        Return False
    End Function

    ''' <summary>
    ''' This overload builds an 8-bit region whatever the bank's BitArchitecture is.
    ''' </summary>
    Public Sub AddRegion(range As String, Optional permissions As MemoryRegionPermissions = MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable)
        Dim mr As New MemoryRegion(range, BitArchitecture.Bits8, permissions)
        _regions.Add(mr)
    End Sub

    Public Sub AddRegion(startAddress As Integer, endAddress As Integer, bitArchitecture As BitArchitecture, Optional permissions As MemoryRegionPermissions = MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable)
        _regions.Add(New MemoryRegion(startAddress, endAddress, bitArchitecture, permissions))
    End Sub

    Public Sub AddRegion(range As String, bitArchitecture As BitArchitecture, Optional permissions As MemoryRegionPermissions = MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable)
        Dim mr As New MemoryRegion(range, bitArchitecture, permissions)
        _regions.Add(mr)
    End Sub

    ''' <summary>
    ''' Returns the live list, so changes made through it change the bank directly.
    ''' </summary>
    Public ReadOnly Property Regions As List(Of MemoryRegion)
        Get
            Return _regions
        End Get
    End Property

    ''' <summary>
    ''' Taken from the first region added, not the lowest address of all regions; 0 when the bank is
    ''' empty.
    ''' </summary>
    Public ReadOnly Property StartAddress As Integer
        Get
            If _regions.Count > 0 Then
                Return _regions.Item(0).StartAddress
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Taken from the last region added, not the highest address of all regions; 0 when the bank is
    ''' empty.
    ''' </summary>
    Public ReadOnly Property EndAddress As Integer
        Get
            If _regions.Count > 0 Then
                Return _regions.Item(_regions.Count - 1).EndAddress
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sums the region sizes, so an overlapping span is counted once for each region that holds it.
    ''' </summary>
    Public ReadOnly Property Size As Integer
        Get
            Dim total = 0
            For Each region In Regions
                total += region.Size
            Next
            Return total
        End Get
    End Property

    ''' <summary>
    ''' The setter pushes the new value to every existing region; regions added afterwards start
    ''' with 0xFF instead.
    ''' </summary>
    Public Property BlankLocationValue As Integer
        Get
            Return _blankLocationValue
        End Get
        Set(value As Integer)
            _blankLocationValue = value
            For Each region As MemoryRegion In _regions
                region.BlankLocationValue = value
            Next
        End Set
    End Property

    Public ReadOnly Property BitArchitecture As BitArchitecture
        Get
            Return _bitArchitecture
        End Get
    End Property

    ''' <summary>
    ''' Erases address by address, so gaps are skipped and each region's Erasable flag decides
    ''' whether its locations are reset to that region's BlankLocationValue. Both bounds are
    ''' inclusive.
    ''' </summary>
    Public Sub [Erase](start As Integer, [end] As Integer)
        Dim region As MemoryRegion = Nothing
        For j = start To [end]
            region = GetRegion(j)
            If region IsNot Nothing Then
                region.Erase(j, j)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Erases each region's full span; a region without Erasable is left untouched.
    ''' </summary>
    Public Sub [Erase]()
        For Each region As MemoryRegion In Regions
            [Erase](region.StartAddress, region.EndAddress)
        Next
    End Sub

    ''' <summary>
    ''' Reads each address of source and writes it, with allowOverwrite True, into whichever bank
    ''' region holds it; addresses the bank does not cover are skipped. The result is the sum of the
    ''' first Write result at each address.
    ''' </summary>
    Public Function Copy(source As MemoryRegion) As Integer
        Dim region As MemoryRegion = Nothing
        Dim writes = 0
        Dim successes = 0

        For i = source.StartAddress To source.EndAddress
            region = GetRegion(i)
            If region IsNot Nothing Then
                Dim data = source.ReadData(i)

                ' For addresses below 511, the byte is echoed to the console as two hex digits
                ' before each write attempt.
                If i < 511 Then Console.Write(String.Format("{0:X2} ", data))
                writes = region.Write(i, data, True)
                ' When the first write reports 0, the same write is tried once more, but only the
                ' first attempt's count is added.
                If writes = 0 Then
                    If i < 511 Then Console.Write(String.Format("{0:X2} ", data))
                    region.Write(i, data, True)
                End If
                successes += writes
            End If
        Next
        Return successes
    End Function


    ''' <summary>
    ''' Writes bytes(i) to startAddress + i without overwrite, so a location that already holds
    ''' non-blank data keeps it. The result sums the region results.
    ''' </summary>
    Public Function Write(startAddress As Integer, bytes() As Integer) As Integer
        Dim region As MemoryRegion = Nothing
        Dim successes = 0
        For i = 0 To bytes.Length - 1
            region = GetRegion(startAddress + i)
            If region IsNot Nothing Then
                successes += region.Write(startAddress + i, bytes(i))
            End If
        Next
        Return successes
    End Function

    ''' <summary>
    ''' Walks op.Data one location at a time. With Bits14, two bytes make one location, so 6 bytes
    ''' at MappedAddress 0x100 go to 0x100, 0x101 and 0x102 from data indexes 0, 2 and 4. A location
    ''' with no region adds one AddressOutOfRange error to op; otherwise the region records its own
    ''' success or error on op.
    ''' </summary>
    Public Sub WriteOp(op As WriteOp)
        Dim numBytesPerLoc = 1
        If BitArchitecture = BitArchitecture.Bits14 Then numBytesPerLoc = 2
        Dim region As MemoryRegion = Nothing
        For i = 0 To op.Data.Length - 1 Step numBytesPerLoc
            region = GetRegion(op.MappedAddress + (i \ numBytesPerLoc))
            If region IsNot Nothing Then
                region.WriteOp(op, i)
            Else
                op.AddError(WriteErrorCode.AddressOutOfRange)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parses the hex text with the converter that matches the bank's architecture, then stores it
    ''' through the non-overwriting Write above.
    ''' </summary>
    Public Function Write(startAddress As Integer, sHex As String) As Integer
        If BitArchitecture = BitArchitecture.Bits14 Then
            Return Write(startAddress, HexToB14(sHex))
        End If
        Return Write(startAddress, HexToInts(sHex))
    End Function

    ''' <summary>
    ''' An unmapped address reads as 0, which cannot be told apart from a stored zero.
    ''' </summary>
    Public Function ReadData(address As Integer) As Integer
        Dim region As MemoryRegion = Nothing

        region = GetRegion(address)
        If region IsNot Nothing Then
            Return region.ReadData(address)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns numBytesPerLoc bytes per location in the inclusive range, low byte first; for
    ''' Bits14, a location holding 0x3FA5 gives A5 then 3F. Bytes for unmapped locations stay 0.
    ''' </summary>
    Public Function ReadBytes(start As Integer, [end] As Integer) As Byte()
        Dim numBytesPerLoc = 1
        If BitArchitecture = BitArchitecture.Bits14 Then
            numBytesPerLoc = 2
        End If

        ' The range is inclusive: start 0x10 and end 0x13 on Bits14 give (3 + 1) * 2 = 8 bytes.
        Dim rv As Byte() = New Byte((([end] - start + 1) * numBytesPerLoc) - 1) {}
        Dim region As MemoryRegion = Nothing
        Dim data As Integer
        For i = 0 To [end] - start
            region = GetRegion(start + i)
            If region IsNot Nothing Then
                data = region.ReadData(start + i)
                For j = 0 To numBytesPerLoc - 1
                    rv(i * numBytesPerLoc + j) = CByte(data And 255)
                    data = data >> 8
                Next
            End If
        Next
        Return rv
    End Function

    ''' <summary>
    ''' Returns the raw location values for an inclusive range; unmapped addresses stay 0.
    ''' </summary>
    Public Function ReadData(start As Integer, [end] As Integer) As Integer()
        Dim rv As Integer() = New Integer(([end] - start)) {}

        Dim region As MemoryRegion = Nothing
        For i = 0 To rv.Length - 1
            region = GetRegion(start + i)
            If region IsNot Nothing Then
                rv(i) = region.ReadData(start + i)
            End If
        Next

        Return rv
    End Function

    ''' <summary>
    ''' Sums the sizes of the regions that share at least one permission bit with permissions.
    ''' </summary>
    Public Function CalculateSizeOfOperation(permissions As MemoryRegionPermissions) As Integer
        Dim total = 0
        For Each region As MemoryRegion In Regions
            total += region.CalculateSizeOfOperation(permissions)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Builds the same byte layout as ReadBytes and decodes it with code page 1252, where each byte
    ''' becomes one character. For Bits14, the high byte of each location therefore appears as a
    ''' character of its own.
    ''' </summary>
    Public Function GetString(startAddress As Integer, endAddress As Integer) As String
        Dim numBytesPerLoc = 1
        If BitArchitecture = BitArchitecture.Bits14 Then
            numBytesPerLoc = 2
        End If
        Dim count As Integer
        Dim data As Integer
        Dim region As MemoryRegion = Nothing

        count = (endAddress - startAddress + 1) * numBytesPerLoc
        Dim buffer As Byte() = New Byte((count - 1)) {}

        For i = 0 To endAddress - startAddress
            'store character
            region = GetRegion(startAddress + i)
            If region IsNot Nothing Then
                data = region.ReadData(startAddress + i)
                For j = 0 To numBytesPerLoc - 1
                    buffer(i * numBytesPerLoc + j) = CByte(data And 255)
                    data = data >> 8
                Next
            End If
        Next

        Dim rv = Text.Encoding.GetEncoding(1252).GetString(buffer)
        Return rv
    End Function

    ''' <summary>
    ''' Matches pattern case-insensitively, in multiline mode, against the text of the range. Text
    ''' longer than maxLength is cut to its first maxLength - 1 characters, so maxLength 10 on a
    ''' 20-character text searches 9 characters. Returns the first match, or an empty string when
    ''' there is none.
    ''' </summary>
    Public Function FindRegEx(pattern As String, maxLength As Integer, startAddress As Integer, endAddress As Integer) As String
        Dim s = ""

        Dim regex = New System.Text.RegularExpressions.Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        s = Me.GetString(startAddress, endAddress)
        If s.Length > maxLength Then s = s.Substring(0, maxLength - 1)

        s = regex.Match(s).Value
        Return s

    End Function

    ''' <summary>
    ''' Feeds each location from StartAddress to EndAddress that lies in a checkable region into
    ''' crc, in address order, initializing crc first if needed. The same object is returned.
    ''' </summary>
    Public Function GetCrc(crc As Crc) As Crc
        Dim region As MemoryRegion = Nothing
        If Not crc.Initialized Then crc.Init()

        For i = Me.StartAddress To Me.EndAddress
            region = GetRegion(i)
            If region IsNot Nothing Then
                If region.IsCheckable Then
                    crc.Add(region.ReadData(i))
                End If
            End If
        Next
        Return crc
    End Function

    ''' <summary>
    ''' Adds up the values of checkable locations from StartAddress to EndAddress, keeping only the
    ''' low 16 bits after each add: a sum of 0xFFFF plus 0x0002 becomes 0x0001.
    ''' </summary>
    Public Function GetChecksumTotal() As Integer
        Dim region As MemoryRegion = Nothing
        Dim rv = 0
        For i = Me.StartAddress To Me.EndAddress
            region = GetRegion(i)
            If region IsNot Nothing Then
                If region.IsCheckable Then
                    Dim data = Me.ReadData(i)
                    rv += data
                    rv = rv And &HFFFF
                End If
            End If
        Next
        Return rv
    End Function

    ''' <summary>
    ''' Computes the same 16-bit sum over an explicit inclusive range, starting from currentSum, so
    ''' several ranges can be chained by passing each result into the next call.
    ''' </summary>
    Public Function GetChecksum(currentSum As Integer, start As Integer, [end] As Integer) As Integer
        Dim region As MemoryRegion = Nothing
        Dim rv = currentSum
        For i = start To [end]
            region = GetRegion(i)
            If region IsNot Nothing Then
                If region.IsCheckable Then
                    Dim data = Me.ReadData(i)
                    rv += data
                    rv = rv And &HFFFF
                End If
            End If
        Next
        Return rv
    End Function

End Class
