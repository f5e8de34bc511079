' Models a target device's memory as an array of MemoryBank objects and routes address-based
' reads, writes, copies and erases to the bank whose start-end range holds the address. The
' integer-array Write, WriteOp and ReadLocation first translate the address through
' MemoryMappings, which by default maps each bank's range onto itself. The same bank array feeds a
' text dump, a hex-record export, the memory-map strings and the checksum range string. Firmware
' name, version and build date are parsed with regular expressions from the header range of one
' bank and cached in the build fields.
Imports System.Text
Public Class ChipMemory
    ''' <summary>
    ''' Placeholder stored in any parsed firmware field that could not be found; also exposed
    ''' through the shared NotDetected property.
    ''' </summary>
    Private Const _strNotDetected As String = "(not detected)"
    Private _buildVersion As String
    Private _buildDate As String
    Private _buildDescription As String
    ''' <summary>
    ''' Banks in array order; StartAddress and EndAddress read the first and last element, and bank
    ''' numbers are indexes into this array.
    ''' </summary>
    Private _banks() As MemoryBank
    Private _ranges As RangeSet
    ''' <summary>
    ''' Set only by GetInfo, when header text matches a version only after the repeat-stripping
    ''' replacement, so it stays False until firmware detection has run.
    ''' </summary>
    Private _isPic As Boolean
    Private _bitArchitecture As BitArchitecture = BitArchitecture.Bits8
    Private _mappings As MappingCollection
    Public Sub New()
        ' ReDim _banks(0) creates a one-slot array whose element is Nothing; address lookups
        ' dereference every bank, so a real bank must be assigned through Bank or Banks before
        ' use.
        ReDim _banks(0)
        _ranges = New RangeSet
        _bitArchitecture = BitArchitecture.Bits8
    End Sub
    Public Sub New(ByVal startAddress As Integer, ByVal endAddress As Integer,
                   ByVal initValue As Integer,
                    ByVal bitArchitecture As BitArchitecture)
        ReDim _banks(0)
        _bitArchitecture = bitArchitecture
        _banks(0) = New MemoryBank(startAddress, endAddress, bitArchitecture)
        ' The range string uses decimal numbers, e.g. "0-4095" for a bank from 0 to 4095.
        _ranges = New RangeSet(String.Format("{0}-{1}", startAddress, endAddress))
    End Sub
    Public Sub New(ByRef banks() As MemoryBank, ByVal initialValue As Integer)
        ' The caller's array object itself is kept, not a copy, so later changes to its elements
        ' are seen here.
        _banks = banks
        _ranges = New RangeSet
        For Each bank As MemoryBank In _banks
            ' Overwritten on each pass, so the chip takes the architecture of the last bank in the
            ' array.
            _bitArchitecture = bank.BitArchitecture
            _ranges.Ranges.Add(New Range(bank.StartAddress, bank.EndAddress))
        Next
    End Sub
    ''' <summary>
    ''' Identifies a PIC microcontroller
    ''' </summary>
    Public ReadOnly Property IsPic As Boolean
        Get
            Return _isPic
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            ' Each read reruns header parsing, because BuildDescription does.
            Return BuildDescription
        End Get
    End Property
    Public ReadOnly Property BitArchitecture As BitArchitecture
        Get
            Return _bitArchitecture
        End Get
    End Property
    Public Property MemoryMappings As MappingCollection
        Get
            ' Built lazily from the banks present at first access, one identity mapping per bank;
            ' assigning Banks later does not rebuild it unless this setter is also used.
            If _mappings Is Nothing Then _mappings = New MappingCollection(Banks)
            Return _mappings
        End Get
        Set(ByVal value As MappingCollection)
            _mappings = value
        End Set
    End Property
    Default Public Property Bank(ByVal item As Integer) As MemoryBank
        Get
            Return _banks(item)
        End Get
        Set(ByVal value As MemoryBank)
            _banks(item) = value
        End Set
    End Property
    Public Property Banks As MemoryBank()
        Get
            Return _banks
        End Get
        Set(value As MemoryBank())
            _banks = value
        End Set
    End Property
    Private _headerRange As HeaderDefinition = Nothing
    Public Property Header As HeaderDefinition
        Get
            ' Default header: bank 0, addresses 0 to &HFF (the constructor order is bank, start,
            ' end).
            If _headerRange Is Nothing Then _headerRange = New HeaderDefinition(0, 0, &HFF)
            Return _headerRange
        End Get
        Set(ByVal value As HeaderDefinition)
            _headerRange = value
        End Set
    End Property
    Public ReadOnly Property StartAddress As Integer
        Get
            ' Taken from the first bank in the array, not the lowest start among all banks.
            Return _banks(0).StartAddress
        End Get
    End Property
    Public ReadOnly Property EndAddress As Integer
        Get
            ' Taken from the last bank in the array, not the highest end among all banks.
            Return _banks(_banks.Length - 1).EndAddress
        End Get
    End Property
    Public ReadOnly Property Size As Integer
        Get
            Dim answer As Integer = 0
            For Each b As MemoryBank In Banks
                ' Only bank sizes are summed, so address gaps between banks are not counted.
                answer += b.Size
            Next
            Return answer
        End Get
    End Property

    Public Shared ReadOnly Property NotDetected As String
        Get
            Return _strNotDetected
        End Get
    End Property
    Public ReadOnly Property BuildVersion As String
        Get
            ' Detection runs only while the field is empty; after a completed run it holds a
            ' version or the NotDetected text, so later reads use the cached value.
            If _buildVersion = "" Then DetectFirmwareVersion()
            Return _buildVersion
        End Get
    End Property
    Public ReadOnly Property BuildDate As String
        Get
            ' After a completed detection this field holds at least the date placeholder, so
            ' parsing is not repeated here.
            If _buildDate = "" Then DetectFirmwareVersion()
            Return _buildDate
        End Get
    End Property

    Public ReadOnly Property BuildDescription As String
        Get
            ' Unlike the other two build properties, this reparses the header on every read, which
            ' also refreshes BuildVersion and BuildDate.
            DetectFirmwareVersion()
            Return _buildDescription
        End Get
    End Property

    Public Function GetBankForAddress(ByVal address As Integer) As MemoryBank
        ' The first bank whose range holds the address wins, so with overlapping banks the earlier
        ' array entry is returned; Nothing means no bank covers it.
        For Each b As MemoryBank In _banks
            If address >= b.StartAddress AndAlso address <= b.EndAddress Then
                Return b
            End If
        Next
        Return Nothing
    End Function

    Public Function GetBankNumber(ByVal address As Integer) As Integer
        Dim bank As MemoryBank = GetBankForAddress(address)
        ' An address outside every bank also yields 0, the same as an address in the first bank.
        If bank Is Nothing Then Return 0
        Return Array.IndexOf(Of MemoryBank)(Banks, bank)
    End Function
    Public Function CanMap(ByVal address As Integer) As Boolean
        ' Mappings are checked in list order; true as soon as any mapping accepts the address.
        For Each mapping As MemoryMapping In MemoryMappings
            If mapping.CanMap(address) Then Return True
        Next
        Return False
    End Function
    Public Function CanMap(ByVal start As Integer, ByVal [end] As Integer) As Boolean
        ' Only the two endpoints are tested, not the addresses between them, and they may fall in
        ' different mappings.
        Return CanMap(start) AndAlso CanMap([end])
    End Function
    Public Function GetMappedAddress(ByVal address As Integer) As Integer
        For Each mapping As MemoryMapping In MemoryMappings
            ' Uses the first accepting mapping in list order, whereas
            ' MappingCollection.GetMappedAddress uses the last; the two agree when mappings do not
            ' overlap.
            If mapping.CanMap(address) Then Return mapping.GetMappedAddress(address)
        Next
        Throw New ArgumentException("Cannot map to the address", "address")
    End Function
    Public Function CanWrite(ByVal address As Integer) As Boolean
        Dim bank As MemoryBank = GetBankForAddress(address)
        If bank Is Nothing Then Return False
        Return bank.IsWritable(address)
    End Function

    Public Function CanWrite(ByVal start As Integer, ByVal [end] As Integer) As Boolean
        ' True only if every address from start to end is writable, e.g. 16 writable locations for
        ' 0 to &HF; when end is exactly one less than start both sides are 0 and the result is
        ' True.
        Return GetWriteableCount(start, [end]) = [end] - start + 1
    End Function

    Public Function GetWriteableCount(ByVal start As Integer, ByVal [end] As Integer) As Integer
        Dim answer As Integer = 0
        For address As Integer = start To [end]
            ' One bank lookup per address, so the cost grows with range length times bank count.
            If CanWrite(address) Then answer += 1
        Next
        Return answer
    End Function

    Public Function Copy(ByVal source As MemoryRegion) As Integer
        Try
            Dim destBank As MemoryBank
            ' The whole region goes to the bank holding its start address; this path does not
            ' translate through MemoryMappings.
            destBank = GetBankForAddress(source.StartAddress)
            If destBank IsNot Nothing Then
                Console.WriteLine(String.Format("...destination bank: {0:X4}-{1:X4}, size {2}", destBank.StartAddress, destBank.EndAddress, destBank.Size))
                Return destBank.Copy(source)
            Else
                ' This exception is caught by the handler below, so a missing bank, like any other
                ' failure, returns 0 to the caller.
                Throw New TargetException("Could not select a bank for the region starting at " & source.StartAddress, Nothing)
            End If

        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function Write(ByVal startAddress As Integer, ByVal bytes As Integer()) As Integer
        ' Make sure we can write this address, and translate to mapped address
        Try
            If Not CanMap(startAddress) Then Return 0
            ' From here on startAddress is the mapped address, and the bank is looked up by that
            ' mapped value.
            startAddress = MemoryMappings.GetMappedAddress(startAddress)
            ' Find the memory bank for the start address
            Dim bank As MemoryBank = GetBankForAddress(startAddress)
            ' The result is whatever the bank's Write returns; 0 covers an unmappable address, no
            ' bank, or any exception.
            If bank IsNot Nothing Then Return bank.Write(startAddress, bytes)
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Public Sub WriteOp(op As WriteOp)
        Try
            Dim scale As Integer = 1
            ' For 14-bit devices the op's StartAddress32 is halved before mapping, e.g. &H400 or
            ' &H401 both become &H200 under integer division.
            If BitArchitecture = BitArchitecture.Bits14 Then scale = 2

            Dim addr As Integer = op.StartAddress32 \ scale
            If Not CanMap(addr) Then
                ' An unmappable start fails the whole op with AddressOutOfRange and returns before
                ' any bank is chosen.
                op.FailRemaining(WriteErrorCode.AddressOutOfRange)
                Exit Sub
            End If


            ' The translated address is stored on the op itself before the op is handed to the
            ' bank.
            op.MappedAddress = MemoryMappings.GetMappedAddress(addr)
            ' Find the memory bank for the start address
            Dim bank As MemoryBank = GetBankForAddress(op.MappedAddress)
            If bank IsNot Nothing Then
                bank.WriteOp(op)
            Else
                ' The mapped address lies outside every bank.
                op.FailRemaining(WriteErrorCode.BankOutOfRange)
                Exit Sub
            End If
        Catch ex As Exception
            ' Any exception, including one raised inside the bank, marks the remaining data as
            ' failed with Unknown instead of propagating.
            op.FailRemaining(WriteErrorCode.Unknown)
        End Try
    End Sub
    Public Function Write(ByVal startAddress As String, ByVal sHexBytes As String) As Integer
        ' Integer.Parse reads the address as decimal, so a hex string such as "1A" throws here;
        ' neither string overload goes through MemoryMappings, unlike the integer-array overload.
        Dim iStartAddress As Integer = Integer.Parse(startAddress)
        Dim bank As MemoryBank = GetBankForAddress(iStartAddress)
        If bank IsNot Nothing Then Return bank.Write(iStartAddress, sHexBytes)
        Return 0
    End Function
    Public Function Write(ByVal startAddress As Integer, ByVal sHex As String) As Integer
        ' The address is used as given, with no mapping translation.
        Dim bank As MemoryBank = GetBankForAddress(startAddress)
        If bank IsNot Nothing Then Return bank.Write(startAddress, sHex)
        Return 0
    End Function

    Public Function ReadLocation(ByVal address As Integer) As Integer
        ' MappingCollection turns an address no mapping accepts into 0 rather than rejecting it.
        address = MemoryMappings.GetMappedAddress(address)
        Dim bank As MemoryBank = GetBankForAddress(address)
        Return bank.ReadData(address)
    End Function
    Public Sub [Erase]()
        For Each b As MemoryBank In _banks
            b.Erase()
        Next
    End Sub

    Public Sub ExportToText(ByVal filename As String)
        ' Scale accounts for bit architecture across the target range
        ' Example PIC devices (14bit architecture) need scaling
        Dim scale As Integer = 1
        If BitArchitecture = BitArchitecture.Bits14 Then scale = 2
        ' Locations per output line: 16 normally, 8 when the chip is 14-bit.
        Dim increment As Integer = 16 \ scale
        Dim current As Integer = 0
        Dim nextAddr As Integer = 0
        Using stream As New IO.StreamWriter(filename, False)
            For Each b As MemoryBank In _banks
                For Each region As MemoryRegion In b.Regions
                    current = region.StartAddress
                    While current <= region.EndAddress
                        ' The last line of a region is clipped at the region end: with increment 8
                        ' and a region 0 to &HB, lines cover 0-7 then 8-&HB.
                        nextAddr = Math.Min(current + increment - 1, region.EndAddress)
                        Dim bytes() As Integer = region.ReadData(current, nextAddr)
                        ExportLineToText(stream, current, bytes)
                        current = nextAddr + 1
                    End While
                Next
                ' A line of 80 dashes follows each bank, including the last.
                stream.WriteLine(Space(80).Replace(" ", "-"))
            Next
        End Using
    End Sub
    Public Sub ExportLineToText(ByVal stream As IO.StreamWriter, ByVal address As Integer, ByVal bytes() As Integer)
        Dim bank As MemoryBank = GetBankForAddress(address)
        ' Lines for addresses outside every bank are dropped without output.
        If bank Is Nothing Then Exit Sub
        ' Convert to representative strings
        Dim page As String = (address >> 16).ToString("X4")
        ' The address is split into a 16-bit page and offset, four hex digits each: &H12345 prints
        ' as "0001 2345".
        Dim add As String = (address And &HFFFF).ToString("X4")
        ' Hex text is padded to 48 characters and followed by five spaces, which keeps the ASCII
        ' column aligned while the hex text fits that width.
        Dim hex As String = Conversions.Convert.DataToHex(bytes, bank.BitArchitecture)
        Dim ascii As String = Conversions.Convert.DataToAscii(bytes, bank.BitArchitecture)
        ' Write the output lines
        stream.WriteLine(String.Format("{0} {1}: {2,-48}     {3}", page, add, hex, ascii))
    End Sub
    Friend Sub ExportToHex(ByVal filename As String)
        Dim current As Integer = 0
        Dim nextAddr As Integer = 0
        Using stream As New IO.StreamWriter(filename, False)
            For Each b As MemoryBank In _banks
                current = b.StartAddress
                ' Extended address records are written only for multi-bank chips, once at each
                ' bank's start.
                If _banks.Length > 1 Then stream.WriteLine(IntelHexRecords.HexRecord.GetExtendedAddressRecord(current))
                While current <= b.EndAddress
                    ' Records cover 16 addresses each, the last one clipped at the bank end, with
                    ' no 14-bit scaling unlike the text export.
                    nextAddr = Math.Min(current + 16 - 1, b.EndAddress)
                    Dim bytes() As Byte = b.ReadBytes(current, nextAddr)
                    Dim rec As New IntelHexRecords.HexRecord(0, current, bytes)
                    ' Records the HexRecord reports as empty produce no line, so unused stretches
                    ' leave gaps in the file.
                    If Not rec.IsEmptyData Then stream.WriteLine(rec.LineText)
                    current = nextAddr + 1
                End While
            Next
            ' The end-of-file record follows all banks.
            stream.WriteLine(IntelHexRecords.HexRecord.GetEndOfFileRecord)
        End Using
    End Sub
    Public Function CalculateSizeOfOperation(ByVal permissions As MemoryRegionPermissions) As Integer
        Dim total As Integer = 0
        For Each b As MemoryBank In Banks
            ' Each bank counts for the given permission flags itself; the chip total is the plain
            ' sum.
            total += b.CalculateSizeOfOperation(permissions)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Parses firmware name, version and build date/time from the header range into the three build
    ''' fields; each regex step sits in its own Try, so a failure leaves that part empty or at the
    ''' NotDetected text.
    ''' </summary>
    Public Sub DetectFirmwareVersion()
        Const rexAssemblyVersion As String = "[a-zA-Z\xA9]" & _
                                "[\s\!-\~\xA9]*"
        ' Version number: one or two digits, a dot, one or two digits, an optional further dotted
        ' number, then whitespace, e.g. "2.10 " or "1.4.12 ".
        Const rexMajorMinor As String = "\d{1,2}\.\d{1,2}(\.\d+){0,1}\s"

        Const patBuild1 As String = "\s(\d{6}\s)"
        Const patBuild2 As String = "(\d+/\d\d/\d{2,4})"
        Const patBuild3 As String = "(\d{1,4}-\d{1,2}-\d{2,4})"
        Const patBuild4 As String = "((Jan|Feb|Mar|Apr|May|Jun|Jul|Aug|Sep|Oct|Nov|Dec)[\s\""]{0,3}\d{1,2}[\s\"",]{0,3}\d{1,4})"
        Const patBuidTime As String = "\d{1,2}:\d\d(:\d\d)?"
        ' Build date alternatives: a six-digit run after whitespace, slash-separated numbers,
        ' dash-separated numbers, or an English month abbreviation followed by two numbers.
        Const rexBuild As String = patBuild1 & "|" & _
                                   patBuild2 & "|" & _
                                   patBuild3 & "|" & _
                                   patBuild4


        ' Header.Bank indexes the bank array directly; the header range is read from that bank as
        ' text and trimmed.
        Dim bank As MemoryBank = _banks(Me.Header.Bank)
        Dim sHeader As String = bank.GetString(Header.Start, Header.End).Trim

        Dim allText As String = ""
        Dim match As String = ""
        Dim hasRepeatedFirmwareText As Boolean = False

        Try
            ' allText becomes the first printable run starting with a letter or © that contains a
            ' version number, or an empty string if none does.
            allText = GetInfo(sHeader, rexAssemblyVersion, rexMajorMinor)

            'Remove any repetitions if they exist or configure the build version from the available text
            Dim removedRepeats As String = System.Text.RegularExpressions.Regex.Replace(allText, "4??(.)4+?", "$1", System.Text.RegularExpressions.RegexOptions.Multiline)
            ' If the repeat-stripping replacement removes more than 45 percent of the characters,
            ' the text is treated as repeated and the version run is searched again in the
            ' stripped text; an empty allText gives 0/0, which is NaN as a Double, so the
            ' comparison is False and the Else branch runs.
            If (removedRepeats.Length / allText.Length < 0.55) Then  'Assume atleast half the firmware is text if exists
                hasRepeatedFirmwareText = True
                allText = System.Text.RegularExpressions.Regex.Replace(allText, "4??(.)4+?", "$1", System.Text.RegularExpressions.RegexOptions.Multiline)
                match = System.Text.RegularExpressions.Regex.Match(allText, "[a-zA-Z\xA9][\s\!-\~\xA9]*\d{1,2}\.\d{1,2}(\.\d+){0,1}\s").Value
            Else
                match = allText
            End If

            'isolate the version description
            match = System.Text.RegularExpressions.Regex.Match(match, "(.*)\sv.*\d{1,2}\.\d{1,2}(\.\d+){0,1}\s", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Value
            ' Example: for "Widget Firmware v1.2 " the previous match keeps the whole string, this
            ' replacement drops " v1.2 ", the next two lines change nothing, and the last removes
            ' " Firmware", leaving "Widget".
            match = System.Text.RegularExpressions.Regex.Replace(match, "\sv.*\d{1,2}\.\d{1,2}(\.\d+){0,1}\s", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Everything from the word "built" onward is cut off, case-insensitively.
            match = System.Text.RegularExpressions.Regex.Replace(match, "built.*", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' When a © line ends with a line break, the © line is replaced by the text of the
            ' following line.
            match = System.Text.RegularExpressions.Regex.Replace(match, "\xA9.*\r\n(.*)", "$1")
            match = System.Text.RegularExpressions.Regex.Replace(match, "[\W\s]*firmware", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim()
        Catch
        End Try

        If (match = "") Then match = _strNotDetected

        Dim buildDate As String = ""
        Try
            ' The first matching date alternative is taken from allText, which may already be the
            ' stripped text.
            buildDate = System.Text.RegularExpressions.Regex.Match(allText, rexBuild, System.Text.RegularExpressions.RegexOptions.IgnoreCase).Value.Trim()
            Try
                ' Reformatted as the current culture's short date; if Parse fails, the matched
                ' text is kept unchanged.
                buildDate = DateTime.Parse(buildDate).ToString("d")
            Catch
            End Try
        Catch
        End Try
        buildDate = buildDate.Replace("Built ", "")

        If (buildDate = "") Then buildDate = _strNotDetected

        Dim buildTime As String = ""
        Try
            buildTime = System.Text.RegularExpressions.Regex.Match(allText, patBuidTime).Value.Trim()
            Try
                ' Reformatted as the current culture's long time; unparsable text is kept
                ' unchanged.
                buildTime = DateTime.Parse(buildTime).ToString("T")
            Catch
            End Try
        Catch
        End Try

        Dim version As String = ""
        Try
            ' The first version-shaped run anywhere in allText, trimmed, e.g. "v1.4.12 " yields
            ' "1.4.12".
            version = System.Text.RegularExpressions.Regex.Match(allText, rexMajorMinor).Value.Trim()
        Catch
        End Try
        If (version = "") Then version = _strNotDetected

        _buildDescription = match
        _buildDate = buildDate + " " + buildTime
        ' With no time found the trailing space is trimmed away, leaving just the date or the
        ' NotDetected text.
        _buildDate = _buildDate.Trim()
        _buildVersion = version
    End Sub

    Private Function GetInfo(ByVal Text As String, ByVal pattern As String, ByVal matchPattern As String) As String
        ' Each printable run matched by pattern is tested in order; the first containing
        ' matchPattern is returned unchanged.
        Dim matches As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(Text, pattern, System.Text.RegularExpressions.RegexOptions.Multiline Or System.Text.RegularExpressions.RegexOptions.Compiled)
        Dim answer As String = ""
        Dim preparedText As String
        For Each mMatch As System.Text.RegularExpressions.Match In matches
            If System.Text.RegularExpressions.Regex.IsMatch(mMatch.Value, matchPattern) Then
                answer = mMatch.Value
                Exit For
            Else
                ' Otherwise the repeat-stripping replacement is applied and the result retested;
                ' success marks the chip as PIC and returns the stripped text.
                preparedText = System.Text.RegularExpressions.Regex.Replace(mMatch.Value, "4??(.)4{1}?", "$1")
                If System.Text.RegularExpressions.Regex.IsMatch(preparedText, matchPattern) Then
                    _isPic = True
                    answer = preparedText
                    Exit For
                End If
            End If
        Next
        ' Empty string when no run qualifies.
        Return answer
    End Function

    Public Function IsAddressRangeValid(ByVal start As Integer, ByVal [end] As Integer) As Boolean
        For Each bank As MemoryBank In Banks
            Dim bankRange As New Range(bank.StartAddress, bank.EndAddress)
            ' Both ends must lie in one bank's range; a range spanning two adjacent banks returns
            ' False.
            If bankRange.Contains(start) AndAlso bankRange.Contains([end]) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function GetPermissionString(ByVal region As MemoryRegion, ByVal fmt As String) As String
        ' Fills the four placeholders with "" or "no" for read, write, erase and check, so a
        ' region that is only readable gives "", "no", "no", "no".
        Return String.Format(fmt, IIf(region.IsReadable, "", "no"),
                             IIf(region.IsWritable, "", "no"),
                             IIf(region.IsErasable, "", "no"),
                             IIf(region.IsCheckable, "", "no"))
    End Function

    Public Function GetMemoryMap() As String
        Dim hasMultipleRegions As Boolean = False
        For Each bank As MemoryBank In Banks
            If bank.Regions.Count > 1 Then
                hasMultipleRegions = True
                Exit For
            End If
        Next

        ' Any bank with more than one region selects the tabular layout with permissions;
        ' otherwise a plain list of ranges is built.
        If hasMultipleRegions Then Return GetComplexMemoryMap()
        Return GetSimpleMemoryMap()
    End Function

    Public Function GetComplexMemoryMap() As String
        Dim rangeFmt As String
        Dim leader As String = String.Format("{0,7}", " ")
        Dim leader1 As String = String.Format("{0,6}", " ")
        Dim answer As New StringBuilder("    Memory map: ")
        Dim permissionFmt As String
        ' Define a default, upper-case format methodology
        rangeFmt = String.Format("#0:X{0}$-#1:X{0}$", GetMaxAddress().ToString("X4").Length)
        ' Translate to a type that (String.Format) can interpret
        rangeFmt = rangeFmt.Replace("#", "{").Replace("$", "}")
        answer.Append(vbCrLf)
        Dim bankCount As Integer = 0
        answer.AppendLine(String.Format(leader & leader & "{0,-15}{1,-6}{2,-6}{3,-6}{4,-6}", "Range (hex)", "Read", "Write", "Erase", "Check"))
        For Each bank As MemoryBank In Banks
            If _banks.Length > 1 Then
                answer.Append(String.Format("{0}bank{1}:", leader, bankCount))
            Else
                answer.Append(String.Format("{0}      ", leader))
            End If
            Dim regionCount As Integer = 1
            For Each region As MemoryRegion In bank.Regions
                Dim range As New Range(region.StartAddress, region.EndAddress)
                Dim rangeString As String = range.GetRangeString(rangeFmt)
                permissionFmt = GetPermissionString(region, "{0,-6}{1,-6}{2,-6}{3,-6}")
                ' Later regions of a bank are indented by 13 spaces, the width of the leader plus
                ' a single-digit "bankN:" label, so their ranges line up under the first.
                If regionCount > 1 Then answer.Append(leader & leader1)
                regionCount += 1
                answer.AppendLine(String.Format(" {0,-15}{1}", rangeString, permissionFmt))
            Next
            bankCount += 1
        Next
        answer.Append("    Firmware header:")
        answer.Append(vbCrLf)
        answer.Append(vbTab & "bank" & Me.Header.Bank & ":")
        ' The header range uses the same hex width as the region ranges.
        answer.Append(vbTab & String.Format(rangeFmt, Me.Header.Start, Me.Header.End))
        Return answer.ToString
    End Function
    Private Function GetMaxAddress() As Integer
        Dim answer As Integer = 0
        For Each bank As MemoryBank In Banks
            For Each region As MemoryRegion In bank.Regions
                answer = Math.Max(answer, region.EndAddress)
            Next
        Next
        Return answer
    End Function
    Private Function GetSimpleMemoryMap() As String
        Dim rangeFmt As String
        Dim answer As New StringBuilder("    Memory map: ")
        ' A single-bank map keeps its range on the label line; a multi-bank map starts each bank
        ' on its own line.
        If _banks.Length > 1 Then answer.Append(vbCrLf)
        ' Define a default, upper-case format methodology
        rangeFmt = String.Format("#0:X{0}$-#1:X{0}$", GetMaxAddress().ToString("X4").Length)
        ' Translate to a type that (String.Format) can interpret
        rangeFmt = rangeFmt.Replace("#", "{").Replace("$", "}")
        Dim bankCount As Integer = 0
        For Each bank As MemoryBank In _banks
            If _banks.Length > 1 Then answer.Append(String.Format("{0}bank {1}:", vbTab, bankCount))
            For Each region As MemoryRegion In bank.Regions
                Dim range As New Range(region.StartAddress, region.EndAddress)
                ' rangeFmt plus a line break is handed to GetRangeString, so each range ends its
                ' own line.
                answer.Append(vbTab & range.GetRangeString(rangeFmt & vbCrLf))
                bankCount += 1
            Next
        Next
        answer.Append("    Firmware header:")
        If _banks.Length > 1 Then
            answer.Append(vbCrLf)
            answer.Append(vbTab & "bank " & Me.Header.Bank & ":")
        End If
        answer.Append(vbTab & String.Format(rangeFmt, Me.Header.Start, Me.Header.End))
        Return answer.ToString
    End Function

    Public Function GetChecksumRangeString() As String
        Dim rangeFmt As String
        Dim answer As New StringBuilder
        Dim bankCount As Integer = 0
        Dim counter As Integer = -10
        Dim rangeSet As New RangeSet

        For Each bank As MemoryBank In Banks
            For Each region As MemoryRegion In bank.Regions
                ' Only regions carrying the Checkable flag contribute; the RangeSet gathers them
                ' for one joined string.
                If (region.Permissions And MemoryRegionPermissions.Checkable) > 0 Then
                    rangeSet.AddRange(New Range(region.StartAddress, region.EndAddress))
                End If
            Next
        Next

        ' Define a default, upper-case format methodology
        rangeFmt = String.Format("#0:X{0}$-#1:X{0}$", GetMaxAddress().ToString("X4").Length)
        ' Translate to a type that (String.Format) can interpret
        rangeFmt = rangeFmt.Replace("#", "{").Replace("$", "}")

        ' Ranges are separated by commas, each using the same hex width as the memory map.
        answer.Append(rangeSet.GetRangeString(",", rangeFmt))

        Return answer.ToString
    End Function

End Class
