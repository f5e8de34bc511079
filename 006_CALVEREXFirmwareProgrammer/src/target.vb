' Describes each programmable target: its memory banks, address mappings, blank values and check
' type, plus the text commands and reply patterns used to connect to, erase, program, verify, dump
' and check it. TargetBase builds a ChipMemory lazily from its overridable Banks, Mappings and
' Header properties, so subclasses change the layout by overriding those properties, which
' ResetChip reads. The blank check value is the CRC16 or checksum total of a freshly reset chip
' unless a subclass supplies a fixed value. TargetC8051F130 adds a banked layout whose protected
' regions depend on the target version. Its bootloader subclass removes those regions and builds a
' queue of external utility runs that erase, program and verify every bank.
#Region "Target Base Class"

Public Class TargetBase
    Implements ITarget

    ''' <summary>
    ''' Reported through BitArchitecture; nothing here changes it.
    ''' </summary>
    Private _bitArchitecture As BitArchitecture = BitArchitecture.Bits8
    ''' <summary>
    ''' _version is the version given to the constructor and is read by subclasses while they build
    ''' their banks; _bootloaderVersion stays Nothing until SetBootloaderVersion runs.
    ''' </summary>
    Protected _version, _bootloaderVersion As Version
    ''' <summary>
    ''' Used both in the connect reply pattern and in IsConnectSuccessful; subclasses declare their
    ''' own constant and override Identifier to change the result.
    ''' </summary>
    Private Const _identifier As String = "DS89C450"
    ''' <summary>
    ''' Stays Nothing until Chip is first read or ResetChip runs; while Nothing, Banks works from
    ''' its own array.
    ''' </summary>
    Private _chip As ChipMemory
    Private _banks() As MemoryBank
    Private _mappings As MappingCollection
    ''' <summary>
    ''' An empty string means the value has not been computed yet; ResetChip and IsErasedCRC fill it
    ''' from the current banks.
    ''' </summary>
    Private _blankCheckValue As String = ""
    ''' <summary>
    ''' Fill value that ResetChip passes to ChipMemory for unwritten locations.
    ''' </summary>
    Private _blankLocationValue As Integer = &HFF
    Private _header As HeaderDefinition
    Private _supportedHexRecordTypes As List(Of String)
    Private _hexRecordResponses As New IntelHexRecords.DefaultHexRecordStatusCollection
    ''' <summary>
    ''' Holds the last command built by GetCheckCRCCommand; it is reassigned on every call.
    ''' </summary>
    Private _checkCRCCommand As Command

#Region "Properties"
    Public Overridable ReadOnly Property BitArchitecture() As BitArchitecture Implements ITarget.BitArchitecture
        Get
            Return _bitArchitecture
        End Get
    End Property

    Public Overridable ReadOnly Property IsBootloader() As Boolean Implements ITarget.IsBootloader
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Reports the build version held by the chip memory, not the constructor's _version. If there
    ''' is no chip, or its BuildVersion text does not parse as a Version, 0.0 is returned instead of
    ''' an exception.
    ''' </summary>
    Public Overridable ReadOnly Property Version() As Version Implements ITarget.Version
        Get
            If _chip Is Nothing = False Then
                Try
                    Return New Version(Chip.BuildVersion)
                Catch
                    Return New Version()
                End Try
            Else
                Return New Version()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Nothing until SetBootloaderVersion has parsed a connect reply.
    ''' </summary>
    Public Overridable ReadOnly Property BootloaderVersion() As Version Implements ITarget.BootloaderVersion
        Get
            Return _bootloaderVersion
        End Get
    End Property

    Public Overridable ReadOnly Property TargetChip() As TargetChips Implements ITarget.TargetChip
        Get
            Return TargetChips.DS89C450
        End Get
    End Property

    ''' <summary>
    ''' Text comes from the description of the TargetChip enum value, so a subclass that overrides
    ''' TargetChip gets its own name from this same code.
    ''' </summary>
    Public Overridable ReadOnly Property Name() As String Implements ITarget.Name
        Get
            Return ELLARIO.Utility.EnumUtility.EnumDescriptionConverter.GetEnumDescription(TargetChip)
        End Get
    End Property

    Public Overridable ReadOnly Property Identifier() As String Implements ITarget.Identifier
        Get
            ' Qualified with the class name, so the base constant is returned even in subclasses
            ' that declare their own _identifier; those subclasses get their own value only by
            ' overriding Identifier.
            Return TargetBase._identifier
        End Get
    End Property

    ''' <summary>
    ''' Chooses the reply prefix ('CRC = ' or 'CHK = ') in every command and match below, and the
    ''' algorithm used for the blank check value.
    ''' </summary>
    Public Overridable ReadOnly Property CheckType() As CheckTypes Implements ITarget.CheckType
        Get
            Return CheckTypes.CRC16
        End Get
    End Property

#Region "Memory Map / Chip"
    Public Overridable Property Chip() As ChipMemory Implements ITarget.Chip
        Get
            ' Reading Chip before anything was assigned builds a default chip through ResetChip,
            ' so callers get a chip without resetting first.
            If _chip Is Nothing Then
                ResetChip()
            End If
            Return _chip
        End Get
        Set(ByVal value As ChipMemory)
            _chip = value
        End Set
    End Property

    Public Overridable Property Banks() As MemoryBank() Implements ITarget.Banks
        Get
            ' With no chip, the array is kept here. Once a chip exists, its banks are the real
            ' copy and _banks is refreshed from them on every read.
            If _chip Is Nothing Then
                ' The default memory bank, if the chip is not defined, is 64K.
                If _banks Is Nothing Then
                    ReDim _banks(0 To 0)
                    ' One bank from 0x0000 to 0xFFFF, 65536 locations.
                    Dim defaultBank As New MemoryBank(&H0, &HFFFF)
                    _banks(0) = defaultBank
                End If
            Else
                _banks = _chip.Banks
            End If

            Return _banks
        End Get
        Set(ByVal value As MemoryBank())
            ' Before a chip exists, an assigned array is kept locally and becomes the chip's banks
            ' at the next ResetChip; after that, assignments go straight into the chip.
            If _chip Is Nothing Then
                _banks = value
            Else
                _chip.Banks = value
                _banks = _chip.Banks
            End If

        End Set
    End Property

    Public Overridable ReadOnly Property Mappings() As MappingCollection Implements ITarget.Mappings
        Get
            ' Built once from whatever Banks returns at first read; later changes to Banks do not
            ' rebuild it.
            If _mappings Is Nothing Then
                If _mappings Is Nothing Then _mappings = New MappingCollection(Banks)
                Return _mappings
            End If
            Return _mappings
        End Get
    End Property

    Public Overridable ReadOnly Property BlankCheckValue() As String Implements ITarget.BlankCheckValue
        Get
            Return _blankCheckValue
        End Get
    End Property

    Public Overridable ReadOnly Property BlankLocationValue() As Integer Implements ITarget.BlankLocationValue
        Get
            Return _blankLocationValue
        End Get
    End Property
#End Region

    Public Overridable ReadOnly Property Header() As HeaderDefinition Implements ITarget.Header
        Get
            ' Cached on first read, so every caller shares one header object.
            If _header Is Nothing Then _header = New HeaderDefinition(0, 0, &HFF)
            Return _header
        End Get
    End Property

    Public Overridable ReadOnly Property SupportedHexRecordTypes() As List(Of String) Implements ITarget.SupportedHexRecordTypes
        Get
            ' Only record types 00 and 01 are listed, so GetHexRecordResponse rejects any other
            ' type before it looks at the reply.
            If _supportedHexRecordTypes Is Nothing Then
                _supportedHexRecordTypes = New List(Of String)
                _supportedHexRecordTypes.Add("00")
                _supportedHexRecordTypes.Add("01")
            End If
            Return _supportedHexRecordTypes
        End Get
    End Property

    ''' <summary>
    ''' Read through this overridable property by GetHexRecordResponse, so a subclass table replaces
    ''' this default collection.
    ''' </summary>
    Public Overridable ReadOnly Property HexRecordResponses() As IntelHexRecords.HexRecordStatusCollection Implements ITarget.HexRecordResponses
        Get
            Return _hexRecordResponses
        End Get
    End Property

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Chains to the Version constructor with version 0.0.
    ''' </summary>
    Public Sub New()
        Me.New("0.0")
    End Sub

    Public Sub New(ByVal version As String)
        Me.New(New Version(version))
    End Sub

    Public Sub New(ByVal version As Version)
        ' Stored before ResetChip because overridden Banks getters read _version to choose their
        ' region layout.
        _version = version

        ' All targets have a map of memory. Default values will be assigned based on the blankLocationValue.
        If BlankCheckValue = "" Then
            ' A subclass whose BlankCheckValue is never empty skips this call and must reset the
            ' chip itself, as TargetC8051F130's constructors do.
            ResetChip()
        End If
    End Sub


#End Region

#Region "Functions"

#Region "Memory Map / Chip"
    ' Reset methods are defaults for TargetBase. They allow you to reset the chip memory bank.
    Public Overridable Sub ResetChip() Implements ITarget.ResetChip
        ' Passes the current BlankLocationValue property, so an override of that property sets the
        ' fill value.
        ResetChip(BlankLocationValue)
    End Sub

    Public Overridable Sub ResetChip(ByVal blankLocationValue As Integer)
        ' Banks is evaluated before the new chip is assigned. It therefore comes from the previous
        ' chip or, if there was none, from the local array; for the base class that is the single
        ' 64K bank.
        Chip = New ChipMemory(Banks, Me.BlankLocationValue)
        ' Mappings and Header are read through the overridable properties, so subclass layouts
        ' reach the chip here; the chip is already assigned, so reading Chip does not re-enter
        ' ResetChip.
        Chip.MemoryMappings = Mappings
        Chip.Header = Header

        ' All chips have a blank check value. If the blank check value is not assigned in the class,
        ' assign it here. The blank check value is set automatically based on memory values.
        If BlankCheckValue = "" Then
            ' Computed only once, right after the chip is rebuilt; later resets keep the first
            ' value. Example: a total of 0x3A formats as "003A", the four-digit upper-case form
            ' that replies show after the prefix.
            If CheckType = CheckTypes.Checksum Then
                _blankCheckValue = Me.GetChecksumTotal().ToString("X4")
            Else
                _blankCheckValue = Me.GetCrcTotal().ToString("X4")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the blank check value from the current Banks; IsErasedCRC calls it when no value
    ''' is cached.
    ''' </summary>
    Private Sub UpdateBlankCheckValue()
        Dim c As New ChipMemory(Banks, BlankLocationValue)
        If CheckType = CheckTypes.Checksum Then
            _blankCheckValue = Me.GetChecksumTotal().ToString("X4")
        Else
            _blankCheckValue = Me.GetCrcTotal().ToString("X4")
        End If
    End Sub

    ''' <summary>
    ''' Address rules live in ChipMemory; reading Chip builds the chip first if needed.
    ''' </summary>
    Public Function CanMap(ByVal address As Integer) As Boolean Implements ITarget.CanMap
        Return Chip.CanMap(address)
    End Function

    Public Function CanWrite(ByVal address As Integer) As Boolean Implements ITarget.CanWrite
        Return Chip.CanWrite(address)
    End Function

#End Region

    ' Commands section
    Public Overridable Function GetConnectCommand() As Command Implements ITarget.GetConnectCommand
        ' Sends character code 3 and waits for a reply matched by patterns built around
        ' Identifier; IsConnectSuccessful then applies a plain substring test for the same
        ' identifier.
        Dim cmd As New Command(Convert.ToChar(3), ".*" & Identifier & ".*\n\>.*", "(\s|.)*", "\s*DS89C450.*", 5000)
        Return cmd
    End Function

    Public Overridable Function GetEraseCommand() As Command Implements ITarget.GetEraseCommand
        ' The reply must show K, optional whitespace, then the '>' character.
        Return New Command("K", "(\s)*K(\s)*>.*", "", 5000)
    End Function

    Public Overridable Function GetCheckCRCCommand() As Command Implements ITarget.GetCheckCRCCommand
        ' Example: Command "C DAC0 DAC7", Success "CRC = C95F" or "CRC = 59DA"
        Dim startStr As String = Banks(0).StartAddress.ToString("X4")
        Dim endStr As String = Banks(0).EndAddress.ToString("X4")

        If CheckType = CheckTypes.Checksum Then
            ' The reply pattern needs exactly four upper-case hex digits after the prefix, the
            ' same form as the X4 values compared later.
            _checkCRCCommand = New Command("C " & startStr & " " & endStr, "CHK = .{4}", "CHK = ([A-F]|\d){4}", 5000)
        Else
            _checkCRCCommand = New Command("C " & startStr & " " & endStr, "CRC = .{4}", "CRC = ([A-F]|\d){4}", 5000)
        End If

        Return _checkCRCCommand
    End Function

    Public Overridable Function GetProgramCommand() As Command Implements ITarget.GetProgramCommand
        ' Program and verify only require the echoed letter to appear somewhere in the reply.
        Return New Command("L", "(\s|.)*L(\s|.)*", "", 5000)
    End Function

    Public Overridable Function GetVerifyCommand() As Command Implements ITarget.GetVerifyCommand
        Return New Command("V", "(\s|.)*V(\s|.)*", "", 5000)
    End Function

    Public Overridable Function GetDumpCommand(ByVal start As Integer, ByVal [end] As Integer) As Command Implements ITarget.GetDumpCommand
        ' Send D start end in hex, as the check command does, and response Example "CRC = 623D" or
        ' "CHK = 623D"
        Dim cmd As String = String.Format("D {0:X4} {1:X4}", start, [end])

        ' Example: start 0 and end 255 send 'D 0000 00FF'. The reply is matched with the same CRC
        ' or CHK pattern as the check command.
        If CheckType = CheckTypes.Checksum Then
            Return New Command(cmd, "CHK = .{4}", "CHK = ([A-F]|\d){4}", 5000)
        Else
            Return New Command(cmd, "CRC = .{4}", "CRC = ([A-F]|\d){4}", 5000)
        End If
    End Function

    Public Overridable Function IsConnectSuccessful(ByVal response As String) As Boolean Implements ITarget.IsConnectSuccessful
        ' Case-sensitive substring test; a reply containing the identifier anywhere counts as
        ' connected.
        Return response.Contains(Identifier)
    End Function

    ''' <summary>
    ''' Only the expected value for the current CheckType is used, and Nothing there gives False.
    ''' Example: a CRC16 target with expectedCRC 'C95F' matches the reply 'CRC = C95F' but not 'CRC
    ''' = c95f'. An empty expected string matches any reply that contains the prefix.
    ''' </summary>
    Public Overridable Function IsCRCMatch(ByVal response As String, ByVal expectedCRC As String, ByVal expectedChksum As String) As Boolean Implements ITarget.IsCRCMatch
        If CheckType = CheckTypes.Checksum Then
            If expectedChksum Is Nothing Then
                Return False
            Else
                Return response.Contains("CHK = " & expectedChksum)
            End If
        Else
            If expectedCRC Is Nothing Then
                Return False
            Else
                Return response.Contains("CRC = " & expectedCRC)
            End If
        End If
    End Function

    ''' <summary>
    ''' The blank check value is computed first if it is still empty. The empty string passed for
    ''' the other check type is ignored by IsCRCMatch.
    ''' </summary>
    Public Overridable Function IsErasedCRC(ByVal response As String) As Boolean Implements ITarget.IsErasedCRC
        If BlankCheckValue = "" Then
            UpdateBlankCheckValue()
        End If

        If CheckType = CheckTypes.Checksum Then
            Return IsCRCMatch(response, "", BlankCheckValue)
        Else
            Return IsCRCMatch(response, BlankCheckValue, "")
        End If
    End Function

    ''' <summary>
    ''' Only the presence of the prefix is tested; IsCRCMatch is what compares the value.
    ''' </summary>
    Public Overridable Function IsCheckCRCSuccessful(ByVal response As String) As Boolean Implements ITarget.IsCheckCRCSuccessful
        ' Chksum is now part of CRC.  They both update the CRC variable with their current values.
        If CheckType = CheckTypes.Checksum Then
            Return response.Contains("CHK")
        Else
            Return response.Contains("CRC")
        End If
    End Function

    ''' <summary>
    ''' Nothing means this target has no start command, so callers must test for Nothing.
    ''' </summary>
    Public Overridable Function GetStartCommand() As Command Implements ITarget.GetStartCommand
        Return Nothing
    End Function

    Public Overridable Sub SetBootloaderVersion(ByVal connectionResponse As String) Implements ITarget.SetBootloaderVersion
        _bootloaderVersion = ParseVersion(connectionResponse)
    End Sub

    Public Function ParseVersion(ByVal connectionResponse As String) As Version
        ' The pattern matches the identifier, any text, whitespace, V or v with an optional dot,
        ' then 1-2 digits, a dot, 1-2 digits, an optional dot with up to 3 digits, and trailing
        ' whitespace. Example: with identifier X, 'X v1.2.3 ' gives 1.2.3. A version at the very
        ' end of the reply, with nothing after it, does not match.
        Dim pattern As String = Me.Identifier & "\s*.*\s[Vv][.]?(\d{1,2}[.]\d{1,2}[.]{0,1}\d{0,3})\s"
        Dim match As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(connectionResponse, pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' A successful match always has two groups, the whole match and the one capture. A failed
        ' match returns VersionRange.MinValue rather than Nothing.
        If match.Success AndAlso match.Groups.Count = 2 Then
            Return New Version(match.Groups(1).Value)
        Else
            Return VersionRange.MinValue
        End If
    End Function

    ''' <summary>
    ''' The base target lists no compatible bootloader versions.
    ''' </summary>
    Public Overridable Function GetCompatibleBootloaderVersions() As CALVEREX.FirmwareProgrammer.VersionRangeSet Implements ITarget.GetCompatibleBootloaderVersions
        Return New VersionRangeSet()
    End Function

    Public Function IsCompatibleWithBootloader(ByVal version As Version) As Boolean Implements ITarget.IsCompatibleWithBootloader
        ' Bootloader targets accept any version; other targets defer to their
        ' GetCompatibleBootloaderVersions set.
        If IsBootloader Then Return True

        Dim versionSet As VersionRangeSet = GetCompatibleBootloaderVersions()
        Return versionSet.Contains(version)
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first failure is reported: missing type, missing reply,
    ''' unsupported type, unknown reply code. Example: type '04' with reply 'G' is rejected as
    ''' unsupported on the base target, but on TargetC8051F130 it returns the 'Record ok' entry.
    ''' </summary>
    Public Function GetHexRecordResponse(ByVal recordType As String, ByVal response As String) As IntelHexRecords.HexRecordResponseCode Implements ITarget.GetHexRecordResponse
        If recordType Is Nothing Then
            Return New IntelHexRecords.HexRecordResponseCode("", IntelHexRecords.HexRecordStatus.Error, "Could not determine record type")
        ElseIf response Is Nothing Then
            Return New IntelHexRecords.HexRecordResponseCode("", IntelHexRecords.HexRecordStatus.Error, "No response received")
        ElseIf SupportedHexRecordTypes.Contains(recordType) = False Then
            Return New IntelHexRecords.HexRecordResponseCode("", IntelHexRecords.HexRecordStatus.Error, String.Format("Unsupported record type '{0}'", recordType))
        ElseIf HexRecordResponses.Contains(response) = False Then
            Return New IntelHexRecords.HexRecordResponseCode("", IntelHexRecords.HexRecordStatus.Error, String.Format("Unrecognized response code '{0}'", response))
        Else
            ' The reply text itself is the key into the code table, so it must equal a key
            ' exactly.
            Return HexRecordResponses(response)
        End If
    End Function

    Public Function GetMemoryMap() As String Implements ITarget.GetMemoryMap
        Return Chip.GetMemoryMap()
    End Function

    Public Overridable Function GetCrcTotal() As Int64 Implements ITarget.GetCrcTotal
        Return TargetBase.GetCRCTotal(Banks)
    End Function

    ''' <summary>
    ''' One Crc object is passed from bank to bank, each GetCrc returning the updated object, so a
    ''' single total covers all banks in array order. An empty array returns the total of the fresh
    ''' Crc.
    ''' </summary>
    Public Shared Function GetCRCTotal(ByRef banks() As MemoryBank) As Int64
        Dim crc As New Crc(16, &H8005, 0, True, True, &H0)
        For i As Integer = 0 To banks.Length - 1
            crc = banks(i).GetCrc(crc)
        Next
        Return crc.Total
    End Function

    Public Overridable Function GetChecksumTotal() As Int64 Implements ITarget.GetChecksumTotal
        Return TargetBase.GetChecksumTotal(Banks)
    End Function

    Public Shared Function GetChecksumTotal(ByRef banks() As MemoryBank) As Int64
        ' Each bank's sum is added and the running total is masked to 16 bits after every bank, so
        ' the result stays within 0 to 65535. Example: 0xFFF0 followed by 0x0020 gives 0x10010,
        ' which is kept as 0x0010.
        Dim sum As Integer = 0
        For i As Integer = 0 To banks.Length - 1
            sum += banks(i).GetChecksumTotal()
            sum = sum And &HFFFF
        Next
        Return sum
    End Function

#End Region

End Class

#End Region

#Region "Target Classes"
''' <summary>
''' Target with four banks, version-dependent protected regions in bank 0, a page mapping and a
''' fixed blank check value. Because that blank check value is never empty, each constructor calls
''' ResetChip itself.
''' </summary>
Public Class TargetC8051F130
    Inherits TargetBase

    ''' <summary>
    ''' Declared separately from the base field; once built, the array is stored in the base through
    ''' MyBase.Banks.
    ''' </summary>
    Private _banks() As MemoryBank
    ''' <summary>
    ''' Set once the layout is built; after that Banks only forwards to the base, which holds either
    ''' the array or the chip's copy.
    ''' </summary>
    Private _banksInitialized As Boolean
    Private _mappings As MappingCollection
    Private Const _identifier As String = "C8051F130"
    Private _supportedHexRecordTypes As List(Of String)
    Private _hexrecordResponses As IntelHexRecords.HexRecordStatusCollection

#Region "Properties"
    Public Overrides ReadOnly Property TargetChip() As TargetChips
        Get
            Return TargetChips.C8051F130
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return ELLARIO.Utility.EnumUtility.EnumDescriptionConverter.GetEnumDescription(TargetChip)
        End Get
    End Property

    Public Overrides Property Banks() As MemoryBank()
        Get
            ' First read happens inside ResetChip during construction, after the base constructor
            ' has stored _version.
            If _banksInitialized = False Then
                Dim read As MemoryRegionPermissions = MemoryRegionPermissions.Readable
                Dim rw As MemoryRegionPermissions = MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable
                Const rwcp As MemoryRegionPermissions = MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable

                ReDim _banks(0 To 3)

                ' Bank 0, the internal program memory
                _banks(0) = New MemoryBank
                ' Bank 0 covers 0x0000-0x7FFF in contiguous regions. Address 0 is read only, and
                ' 0x0001-0x0002 can be written but not erased or checked.
                _banks(0).AddRegion("0x0000-0x0000", read)
                _banks(0).AddRegion("0x0001-0x0002", rw)
                _banks(0).AddRegion("0x0003-0x00AA", rwcp)

                ' Versions below 5.00.56 protect 0xAB-0xB6 (12 bytes); 5.00.56 and later protect
                ' 0xAB-0xB9 (15 bytes), and the erasable region starts after it. Because the test
                ' is strict, version 5.00.56 itself takes the second branch.
                If _version < New Version("5.00.56") Then
                    _banks(0).AddRegion("0x00AB-0x00B6", read)
                    _banks(0).AddRegion("0x00B7-0x7FFF", rwcp)
                Else
                    _banks(0).AddRegion("0x00AB-0x00B9", read)
                    _banks(0).AddRegion("0x00BA-0x7FFF", rwcp)
                End If

                ' Bank 1 and 2, the internal program memory
                _banks(1) = New MemoryBank(&H18000, &H1FFFF)
                ' Banks 1 and 2 are built from address ranges alone; no region permissions are set
                ' for them here.
                _banks(2) = New MemoryBank(&H28000, &H2FFFF)

                ' Bank 3, the shadow program memory
                _banks(3) = New MemoryBank
                _banks(3).AddRegion("0x38000-0x3F3FF", rwcp)
                ' The top of bank 3, 0x3F400-0x3FBFF, gets no permission flags at all, and the
                ' bank ends at 0x3FBFF, not 0x3FFFF.
                _banks(3).AddRegion("0x3F400-0x3FBFF", CType(0, MemoryRegionPermissions))

                ' Goes through the base setter, so before a chip exists the array is kept locally
                ' and the next ResetChip hands it to the new chip.
                MyBase.Banks = _banks
                _banksInitialized = True
            End If

            Return MyBase.Banks
        End Get
        Set(ByVal value As MemoryBank())
            MyBase.Banks = value
        End Set
    End Property

    Public Overrides ReadOnly Property Mappings() As MappingCollection
        Get
            ' Seven 32 KB pairs of source range and target range. The lower half of each 64 KB
            ' page (0x00000, 0x10000, 0x20000, 0x30000) pairs with 0x00000-0x07FFF, and each upper
            ' half pairs with itself. Unlike the base mapping, these pairs do not depend on Banks.
            If _mappings Is Nothing Then
                _mappings = New MappingCollection
                _mappings.Add("0x00000-0x07FFF", "0x00000-0x07FFF")
                _mappings.Add("0x10000-0x17FFF", "0x00000-0x07FFF")
                _mappings.Add("0x18000-0x1FFFF", "0x18000-0x1FFFF")
                _mappings.Add("0x20000-0x27FFF", "0x00000-0x07FFF")
                _mappings.Add("0x28000-0x2FFFF", "0x28000-0x2FFFF")
                _mappings.Add("0x30000-0x37FFF", "0x00000-0x07FFF")
                _mappings.Add("0x38000-0x3FFFF", "0x38000-0x3FFFF")
            End If
            Return _mappings
        End Get
    End Property

    Public Overrides ReadOnly Property Identifier() As String
        Get
            Return _identifier
        End Get
    End Property

    Public Overrides ReadOnly Property BlankCheckValue() As String
        Get
            ' Fixed per version rather than computed, which is why the base constructor skips
            ' ResetChip. This tests the chip's build version (0.0 before any chip exists) with <=,
            ' while the bank layout tests _version with <.
            If MyBase.Version <= New Version("5.00.56") Then
                Return "FB92"
            Else
                Return "858C"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property BlankLocationValue() As Integer
        Get
            Return &HFF
        End Get
    End Property

    Public Overrides ReadOnly Property CheckType() As CheckTypes
        Get
            Return CheckTypes.CRC16
        End Get
    End Property

    Public Overrides ReadOnly Property Header() As HeaderDefinition
        Get
            ' A new header object is returned on every read, with &H1FF where the base uses &HFF.
            Return New HeaderDefinition(0, 0, &H1FF)
        End Get
    End Property

    Public Overrides ReadOnly Property SupportedHexRecordTypes() As System.Collections.Generic.List(Of String)
        Get
            If _supportedHexRecordTypes Is Nothing Then
                _supportedHexRecordTypes = New List(Of String)
                _supportedHexRecordTypes.Add("00")
                _supportedHexRecordTypes.Add("01")
                ' Adds type 04 to the 00 and 01 that the base accepts.
                _supportedHexRecordTypes.Add("04")
            End If
            Return _supportedHexRecordTypes
        End Get
    End Property

    Public Overrides ReadOnly Property HexRecordResponses() As IntelHexRecords.HexRecordStatusCollection
        Get
            ' Built once. G and E succeed, 0-3 acknowledge a bank selection, K marks a record
            ' skipped, and every other code is an error. Only E and the bank replies are given the
            ' fourth text argument.
            If _hexrecordResponses Is Nothing Then
                _hexrecordResponses = New IntelHexRecords.HexRecordStatusCollection

                _hexrecordResponses.Add("G", IntelHexRecords.HexRecordStatus.Ok, "Record ok")
                _hexrecordResponses.Add("E", IntelHexRecords.HexRecordStatus.Ok, "End of file ok", "\nEnd of file.")

                Dim bankMessage As String = "\nBank {response}: "
                _hexrecordResponses.Add("0", IntelHexRecords.HexRecordStatus.Ok, "Select bank 0 ok", bankMessage)
                _hexrecordResponses.Add("1", IntelHexRecords.HexRecordStatus.Ok, "Select bank 1 ok", bankMessage)
                _hexrecordResponses.Add("2", IntelHexRecords.HexRecordStatus.Ok, "Select bank 2 ok", bankMessage)
                _hexrecordResponses.Add("3", IntelHexRecords.HexRecordStatus.Ok, "Select bank 3 ok", bankMessage)

                _hexrecordResponses.Add("K", IntelHexRecords.HexRecordStatus.Skipped, "Skipped due to address not in writable memory")
                _hexrecordResponses.Add("X", IntelHexRecords.HexRecordStatus.Error, "Attempt to access protected address")
                _hexrecordResponses.Add("P", IntelHexRecords.HexRecordStatus.Error, "Failure to write to memory")
                _hexrecordResponses.Add("V", IntelHexRecords.HexRecordStatus.Error, "Verify error")
                _hexrecordResponses.Add("R", IntelHexRecords.HexRecordStatus.Error, "Invalid record type")
                _hexrecordResponses.Add("L", IntelHexRecords.HexRecordStatus.Error, "Invalid record length")
                _hexrecordResponses.Add("H", IntelHexRecords.HexRecordStatus.Error, "Invalid record format")
                _hexrecordResponses.Add("S", IntelHexRecords.HexRecordStatus.Error, "Invalid record checksum")
            End If
            Return _hexrecordResponses
        End Get
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
        Me.New(VersionRange.MinValue)
        ResetChip()
    End Sub

    ''' <summary>
    ''' The base constructor does not reset the chip here, so ResetChip is called explicitly; by
    ''' then _version is set, and the Banks override can build the versioned layout.
    ''' </summary>
    Public Sub New(ByVal version As Version)
        MyBase.New(version)
        ResetChip()
    End Sub

    Public Sub New(ByVal version As String)
        MyBase.New(version)
        ResetChip()
    End Sub

#End Region

#Region "Functions"

    Public Overrides Function GetConnectCommand() As Command
        ' Unlike the base pattern, the reply does not need to be followed by a '>' line.
        Dim cmd As New Command(Convert.ToChar(3), ".*" & Identifier & ".*\n", "(\s|.)*", "\s*" & Identifier & ".*", 5000)
        Return cmd
    End Function

    Public Overrides Function GetDumpCommand(ByVal start As Integer, ByVal [end] As Integer) As Command
        ' Start and end both 0 select the 'F' command, but only when the bootloader version is 1.1
        ' or later. Otherwise Nothing is returned, including when SetBootloaderVersion has not
        ' run, because comparing Nothing with >= gives False. Any other range sends a bare 'D'
        ' that accepts any reply, and start and end are not sent.
        If start = 0 AndAlso [end] = 0 Then
            If BootloaderVersion >= New Version("1.1") Then
                Return New Command("F", "CRC = .{4}", "CRC = ([A-F]|\d){4}", 5000)
            Else
                Return Nothing
            End If
        Else
            Return New Command("D", ".*", ".*", 5000)
        End If
    End Function

    Public Overrides Function GetCheckCRCCommand() As Command
        ' A bare 'C' with no address range, given 10000 rather than the 5000 used elsewhere.
        Return New Command("C", "CRC = .{4}", "CRC = ([A-F]|\d){4}", 10000)
    End Function

    Public Overrides Function GetStartCommand() As Command
        Dim cmd As New Command("S", "(\s|.)*S(\s|.)*", "", 5000)
        cmd.SuccessPattern = "S"
        Return cmd
    End Function

    Public Overrides Function GetCompatibleBootloaderVersions() As VersionRangeSet
        Dim range As String = ""
        If Me.Chip.BuildVersion <> CALVEREX.FirmwareProgrammer.ChipMemory.NotDetected Then
            Dim buildVersion As New Version(Me.Chip.BuildVersion)
            If buildVersion <= New Version("5.00.56") Then
                range = "1.0 - 1.1"
            ElseIf buildVersion >= New Version("5.00.57") Then
                range = "1.2+"
            End If
        End If
        Return New VersionRangeSet(range)
    End Function

#End Region

End Class

''' <summary>
''' Bootloader variant of the same chip. It uses plain banks without the parent's protected regions
''' and an 'F' dump command for any bootloader version, and it builds a queue of external utility
''' runs that erase, program and verify a hex file. IsBootloader being True makes
''' IsCompatibleWithBootloader accept every version.
''' </summary>
Public Class TargetC8051F130Bootloader
    Inherits TargetC8051F130

    ''' <summary>
    ''' This class keeps its own flag, separate from the parent's, so its layout is built
    ''' independently.
    ''' </summary>
    Private _banksInitialized As Boolean
    Private Const _identifier As String = "C8051F130"
    Private _supportedHexRecordTypes As List(Of String)
    Private _hexrecordResponses As IntelHexRecords.HexRecordStatusCollection
    Private _bootloaderUtilityPath As String
    ''' <summary>
    ''' Tried first by GuessDefaultBootloaderPath, which also looks for this file name next to the
    ''' executable.
    ''' </summary>
    Public Const DefaultBootLoaderUtilityPath As String = "C:\SiLabs\MCU\Utilities\FLASH Programming\Static Programmers\Command-Line\FlashUtilCL.exe"

#Region "Properties"
    Public Overrides ReadOnly Property IsBootloader() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property TargetChip() As TargetChips
        Get
            Return TargetChips.C8051F130Bootloader
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' Uses the enum member name rather than its description, unlike the parent.
            Return [Enum].GetName(GetType(TargetChips), TargetChip)
        End Get
    End Property

    Public Overrides Property Banks() As MemoryBank()
        Get
            If _banksInitialized = False Then
                ' Reading MyBase.Banks runs the parent getter, which builds and stores its own
                ' layout and marks itself initialized. Without this read, the parent getter
                ' reached at the Return below would build that layout then and replace the four
                ' banks set here.
                If MyBase.Banks Is Nothing Then
                End If
                ' Same address ranges as the parent, with bank 0 covering all of 0x0000-0x7FFF and
                ' no regions added, so none of the parent's protected regions apply.
                Dim newBanks(0 To 3) As MemoryBank
                newBanks(0) = New MemoryBank(0, &H7FFF)
                newBanks(1) = New MemoryBank(&H18000, &H1FFFF)
                newBanks(2) = New MemoryBank(&H28000, &H2FFFF)
                newBanks(3) = New MemoryBank(&H38000, &H3FBFF)
                MyBase.Banks = newBanks
                _banksInitialized = True
            End If

            Return MyBase.Banks
        End Get
        Set(ByVal value As MemoryBank())
            MyBase.Banks = value
        End Set
    End Property

    Public Overrides ReadOnly Property Identifier() As String
        Get
            Return _identifier
        End Get
    End Property

    Public Overrides ReadOnly Property SupportedHexRecordTypes() As System.Collections.Generic.List(Of String)
        Get
            If _supportedHexRecordTypes Is Nothing Then
                _supportedHexRecordTypes = New List(Of String)
                _supportedHexRecordTypes.Add("00")
                _supportedHexRecordTypes.Add("01")
                _supportedHexRecordTypes.Add("04")
            End If
            Return _supportedHexRecordTypes
        End Get
    End Property

    Public Overrides ReadOnly Property HexRecordResponses() As IntelHexRecords.HexRecordStatusCollection
        Get
            If _hexrecordResponses Is Nothing Then
                _hexrecordResponses = New IntelHexRecords.HexRecordStatusCollection

                _hexrecordResponses.Add("G", IntelHexRecords.HexRecordStatus.Ok, "Record ok")
                _hexrecordResponses.Add("E", IntelHexRecords.HexRecordStatus.Ok, "End of file ok", "\nEnd of file.")

                Dim bankMessage As String = "\nBank {response}: "
                _hexrecordResponses.Add("0", IntelHexRecords.HexRecordStatus.Ok, "Select bank 0 ok", bankMessage)
                _hexrecordResponses.Add("1", IntelHexRecords.HexRecordStatus.Ok, "Select bank 1 ok", bankMessage)
                _hexrecordResponses.Add("2", IntelHexRecords.HexRecordStatus.Ok, "Select bank 2 ok", bankMessage)
                _hexrecordResponses.Add("3", IntelHexRecords.HexRecordStatus.Ok, "Select bank 3 ok", bankMessage)

                _hexrecordResponses.Add("K", IntelHexRecords.HexRecordStatus.Skipped, "Skipped due to address not in writable memory")
                _hexrecordResponses.Add("X", IntelHexRecords.HexRecordStatus.Error, "Attempt to access protected address")
                _hexrecordResponses.Add("P", IntelHexRecords.HexRecordStatus.Error, "Failure to write to memory")
                _hexrecordResponses.Add("V", IntelHexRecords.HexRecordStatus.Error, "Verify error")
                _hexrecordResponses.Add("R", IntelHexRecords.HexRecordStatus.Error, "Invalid record type")
                _hexrecordResponses.Add("L", IntelHexRecords.HexRecordStatus.Error, "Invalid record length")
                _hexrecordResponses.Add("H", IntelHexRecords.HexRecordStatus.Error, "Invalid record format")
                _hexrecordResponses.Add("S", IntelHexRecords.HexRecordStatus.Error, "Invalid record checksum")
            End If
            Return _hexrecordResponses
        End Get
    End Property

    ''' <summary>
    ''' Nothing and an empty string both count as unset, so the stored setting is loaded on first
    ''' read; the setter writes the new path into the same setting.
    ''' </summary>
    Public Property BootLoaderUtilityPath() As String
        Get
            ' This path is used for loading the bootloader into flash memory (recovering a damaged bootloader
            If _bootloaderUtilityPath = "" Then _bootloaderUtilityPath = My.Settings.SiLabsBootloaderLocation
            Return _bootloaderUtilityPath
        End Get
        Set(ByVal value As String)
            _bootloaderUtilityPath = value
            My.Settings.SiLabsBootloaderLocation = value
        End Set
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Implicitly runs the parent's parameterless constructor, which resets the chip and so builds
    ''' it through this class's Banks override.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Functions"

    Public Overrides Function GetConnectCommand() As Command
        Dim cmd As New Command(Convert.ToChar(3), ".*" & Identifier & ".*\n", "(\s|.)*", "\s*" & Identifier & ".*", 5000)
        Return cmd
    End Function

    Public Overrides Function GetDumpCommand(ByVal start As Integer, ByVal [end] As Integer) As Command
        If start = 0 AndAlso [end] = 0 Then
            ' Always 'F' for 0 to 0, without the parent's bootloader-version check; other ranges
            ' fall back to the parent's bare 'D'.
            Return New Command("F", "CRC = .{4}", "CRC = ([A-F]|\d){4}", 5000)
        Else
            Return MyBase.GetDumpCommand(start, [end])
        End If
    End Function

    Public Overrides Function GetCheckCRCCommand() As Command
        Return New Command("C", "CRC = .{4}", "CRC = ([A-F]|\d){4}", 10000)
    End Function

    Public Overrides Function GetStartCommand() As Command
        Dim cmd As New Command("S", "(\s|.)*S(\s|.)*", "", 5000)
        cmd.SuccessPattern = "S"
        Return cmd
    End Function

    ''' <summary>
    ''' Tries the default path first, then the same file name in the executable's folder, and the
    ''' first existing file becomes _bootloaderUtilityPath. If neither exists, the previous value is
    ''' returned unchanged, which may be Nothing.
    ''' </summary>
    Public Function GuessDefaultBootloaderPath() As String
        ' The default path is a Windows path: its "\" separators are made this system's first.
        Dim filename As String = System.IO.Path.GetFileName(DefaultBootLoaderUtilityPath.Replace("\"c, System.IO.Path.DirectorySeparatorChar))
        ' Now look for the utility in a couple places
        ' The Default Path
        ' The Program Executable folder
        Dim locations As New List(Of String)
        locations.Add(DefaultBootLoaderUtilityPath)
        locations.Add(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), filename))

        For Each path As String In locations
            If IO.File.Exists(path) Then
                _bootloaderUtilityPath = path
                Exit For
            End If
        Next

        Return _bootloaderUtilityPath
    End Function

    ' 9-16-2011: Siliconlabs Flash utility cannot parse a path with dashes in it.
    '            This method warns the user.
    Public Sub DisplayError_FilenameContainsDash(ByVal box As CALVEREX.FirmwareProgrammer.DisplayBox)
        ' Passed as a delegate to TargetException when the hex file name contains a dash; warnings
        ' give the cause and help lines give the remedy.
        box.DisplayLine(MessageTypes.Warning, "The bootloader utility cannot continue because...")
        box.StartBulletPoints()
        box.DisplayLine(MessageTypes.Warning, "The path or filename to the hex file contains dash characters. ")
        box.EndBulletPoints()
        box.DisplayLine(MessageTypes.Help, "The SiliconLabs utility cannot parse a path that contains dashes.")
        box.StartBulletPoints()
        box.DisplayLine(MessageTypes.Help, "Save the file in a folder so that no parent folders contain any dashes")
        box.DisplayLine(MessageTypes.Help, "and/or rename the file so it does not contain any dashes.")
        box.EndBulletPoints()
    End Sub

    Public Function GetBootloaderProgramCommands(ByVal bootloaderFile As CALVEREX.FirmwareProgrammer.IntelHexRecords.clsIntelHexFile) As ShellCommandQueue
        ' Any '-' anywhere in FileName stops this before a command is queued.
        If bootloaderFile.FileName.Contains("-") Then Throw New TargetException("", AddressOf DisplayError_FilenameContainsDash)

        Dim buffer As ShellCommandQueue = New CALVEREX.FirmwareProgrammer.ShellCommandQueue()
        Dim quotedHexFile As String
        Dim cpuType As String
        Dim usbAddress As String
        Dim bankNumbers As New List(Of Integer)
        Dim cmd As ShellCommand

        quotedHexFile = String.Concat("""", bootloaderFile.FileName, """")
        ' Two quote characters, so the utility receives an explicitly empty argument; configFile
        ' below does the same.
        cpuType = """"""
        usbAddress = "0"
        Dim configFile As String = """"""

        ' Check SiliconLabs Utility Version
        cmd = New ShellCommand(Me.BootLoaderUtilityPath)
        ' Runs with no arguments, so its exit code is expected to be UnknownCommandExitCode;
        ' DisplayPattern picks version text such as 'Version 4.10' out of the output.
        cmd.Arguments = ""
        cmd.Message = "Checking version of utility..."
        cmd.Delay = 500
        cmd.SuccessExitCode = FirmwareProgrammer.ShellCommand.UnknownCommandExitCode
        cmd.DisplayPattern = "([Vv]|Version).?\s?\d{0,2}[.]?\d{1,2}[.]?\d{0,3}"
        buffer.Enqueue(cmd)

        cmd = New ShellCommand(Me.BootLoaderUtilityPath)
        ' Example: the arguments become 'flasheraseusb "" 0'.
        cmd.Arguments = String.Format("flasheraseusb {0} {1}", configFile, usbAddress)
        cmd.Message = "Erasing..."
        buffer.Enqueue(cmd)

        ' All four banks are programmed, then all four are verified, so the queue holds ten
        ' commands in total with the version check and erase.
        bankNumbers = New List(Of Integer)(New Integer() {0, 1, 2, 3})

        For Each bank As Integer In bankNumbers
            cmd = New ShellCommand(Me.BootLoaderUtilityPath)
            ' If we program immediately after erase, it does not appear to work.
            ' We need to either delay, or check that it's erased
            cmd.Delay = 500
            ' Bank 0 omits -B, so String.Format ignores the bank argument. Example for bank 2:
            ' 'downloadusb -B2 "name.hex" "" "" 0'.
            If bank = 0 Then
                cmd.Arguments = String.Format("downloadusb {0} {1} {2} {3}", quotedHexFile, configFile, cpuType, usbAddress, bank)
            Else
                cmd.Arguments = String.Format("downloadusb -B{4} {0} {1} {2} {3}", quotedHexFile, configFile, cpuType, usbAddress, bank)
            End If
            cmd.Message = String.Format("Programming (bank {0})...", bank)
            buffer.Enqueue(cmd)
        Next

        For Each bank As Integer In bankNumbers
            cmd = New ShellCommand(Me.BootLoaderUtilityPath)
            cmd.Delay = 500
            If bank = 0 Then
                ' Verify passes no CPU type, so the bank number is argument {3} here instead of
                ' {4}.
                cmd.Arguments = String.Format("verifyusb {0} {1} {2}", quotedHexFile, configFile, usbAddress)
            Else
                cmd.Arguments = String.Format("verifyusb -B{3} {0} {1} {2}", quotedHexFile, configFile, usbAddress, bank)
            End If
            cmd.Message = String.Format("Verifying (bank {0})...", bank)
            buffer.Enqueue(cmd)
        Next

        Return buffer
    End Function

    Public Sub PrintBootloaderSucceededMessage(ByVal box As DisplayBox)
        ' Text only: tells the user to power-cycle the board and reconnect from the Programming
        ' tab.
        box.DisplayLineIfNeeded()
        box.DisplayLine(MessageTypes.Help, "To continue with this target, cycle power on the target board, then select the Programming tab and press the Connect button.")
        box.DisplayLine()
    End Sub

    Public Sub PrintBootloaderFailedMessage(ByVal box As DisplayBox)
        ' Text only: lists the power and adapter connections to check.
        box.DisplayLineIfNeeded()
        box.DisplayLine(MessageTypes.Help, "Please check the following")
        box.StartBulletPoints()
        box.DisplayLine(MessageTypes.Help, "Target board is powered up")
        box.DisplayLine(MessageTypes.Help, "SiliconLabs USB Debug Adapter is connected to target board")
        box.DisplayLine(MessageTypes.Help, "SiliconLabs USB Debug Adapter is connected to PC")
        box.EndBulletPoints()
    End Sub

    Public Sub SetBootloaderPermissions(ByVal banks() As MemoryBank)
        ' The loader interacts with production hex files, the bootloader is exempt from these production
        ' permissions. The hex files are erased by the programmer, if they are erased from the loader, then
        ' the production hex wouldn't be able to be programmed.
        ' All regions of all banks of the bootload target are set to readable, writable, erasable and checkable.
        For Each bank As MemoryBank In banks
            ' Each region's flags are overwritten whatever they held before, including regions
            ' that had no permissions.
            For Each region As MemoryRegion In bank.Regions
                region.Permissions = MemoryRegionPermissions.Readable Or MemoryRegionPermissions.Writable Or _
                                     MemoryRegionPermissions.Erasable Or MemoryRegionPermissions.Checkable
            Next
        Next
    End Sub
#End Region

End Class

#End Region
