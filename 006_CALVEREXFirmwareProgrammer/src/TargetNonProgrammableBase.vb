''' <summary>
''' TargetNonProgrammableBase
''' </summary>
''' <remarks>TargetNonProgrammableBase doesn't provide any programming-related commands.</remarks>
Public Class TargetNonProgrammableBase
    Implements ITarget

#Region " Private Constants "

    ''' <summary>
    ''' Returned by Identifier unless a subclass overrides that property.
    ''' </summary>
    Private Const _identifier As String = "W78E58"

#End Region

#Region " Private Properties & Fields "

    Private _bitArchitecture As BitArchitecture

    ''' <summary>
    ''' Built by ResetChip; once it exists, Banks reads and writes its banks through it.
    ''' </summary>
    Private _chip As ChipMemory
    Private _banks() As MemoryBank
    Private _mappings As MappingCollection
    ''' <summary>
    ''' Kept as a Byte and widened to Integer by BlankLocationValue; the constructor sets it to 255.
    ''' </summary>
    Private _blankLocationValue As Byte

    ''' <summary>
    ''' An empty value tells ResetChip to compute it from the blank chip.
    ''' </summary>
    Private _blankCheckValue As String
    Private _header As HeaderDefinition
    Private _supportedhexrecordtypes As List(Of String)

#End Region

#Region " Public Properties "

    Public Overridable ReadOnly Property BitArchitecture() As BitArchitecture Implements ITarget.BitArchitecture
        Get
            Return _bitArchitecture
        End Get
    End Property

    ''' <summary>
    ''' Defaults for a main-firmware target: it is not a bootloader and reports no version.
    ''' </summary>
    Public Overridable ReadOnly Property IsBootloader() As Boolean Implements ITarget.IsBootloader
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property Version() As System.Version Implements ITarget.Version
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property BootloaderVersion() As System.Version Implements ITarget.BootloaderVersion
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The TargetChip that this Target represents.
    ''' </summary>
    Public Overridable ReadOnly Property TargetChip() As TargetChips Implements ITarget.TargetChip
        Get
            Return TargetChips.W78E58
        End Get
    End Property

    ''' <summary>
    ''' The name of this target.
    ''' </summary>
    Public Overridable ReadOnly Property Name() As String Implements ITarget.Name
        Get
            Return [Enum].GetName(GetType(TargetChips), TargetChip)
        End Get
    End Property

    ''' <summary>
    ''' An ASCII string used to select this Target from a list.
    ''' </summary>
    ''' <remarks>This string can include Regular Expressions.</remarks>
    Public Overridable ReadOnly Property Identifier() As String Implements ITarget.Identifier
        Get
            Return _identifier
        End Get
    End Property

    Public Overridable ReadOnly Property CheckType() As CheckTypes Implements ITarget.CheckType
        Get
            Return CheckTypes.Checksum
        End Get
    End Property

    Public Overridable Property Chip() As CALVEREX.FirmwareProgrammer.ChipMemory Implements ITarget.Chip
        Get
            If _chip Is Nothing Then
            End If

            Return _chip
        End Get
        Set(ByVal value As CALVEREX.FirmwareProgrammer.ChipMemory)
            _chip = value
        End Set
    End Property

    ''' <summary>
    ''' Before any chip exists, a single bank from &amp;H0 to &amp;H7FFF is created lazily; after
    ''' that the chip owns the array. A later ResetChip therefore builds its new chip from the old
    ''' chip's banks.
    ''' </summary>
    Public Overridable Property Banks() As MemoryBank() Implements ITarget.Banks
        Get
            If _chip Is Nothing Then
                If _banks Is Nothing Then
                    ReDim _banks(0)
                    _banks(0) = New MemoryBank(&H0, &H7FFF)
                End If
            Else
                _banks = _chip.Banks
            End If

            Return _banks
        End Get
        Set(ByVal value As CALVEREX.FirmwareProgrammer.MemoryBank())
            ' With a chip present, the value goes to the chip and is read back, so _banks stays
            ' the same as the chip's banks.
            If _chip Is Nothing Then
                _banks = value
            Else
                _chip.Banks = value
                _banks = _chip.Banks
            End If
        End Set
    End Property

    Public Overridable ReadOnly Property [Mappings]() As MappingCollection Implements ITarget.Mappings
        Get
            ' Built from Banks at first read and then cached, so banks changed later are not
            ' reflected here.
            If _mappings Is Nothing Then
                If _mappings Is Nothing Then
                    _mappings = New MappingCollection(Banks)
                End If
                Return _mappings

            Else
                Return _mappings
            End If
        End Get
    End Property

    ''' <summary>
    ''' The blank location value.  (Usually 0xFF or 0xFFFF, for many processors.)
    ''' </summary>
    Public Overridable ReadOnly Property BlankLocationValue() As Integer Implements ITarget.BlankLocationValue
        Get
            Return _blankLocationValue
        End Get
    End Property

    ''' <summary>
    ''' A string of hex digits, corresponding to the Checksum or CRC location, for a blank processor.
    ''' </summary>
    Public Overridable ReadOnly Property BlankCheckValue() As String Implements ITarget.BlankCheckValue
        Get
            Return _blankCheckValue
        End Get
    End Property

    Public Overridable ReadOnly Property Header() As HeaderDefinition Implements ITarget.Header
        Get
            ' Created on first read and reused, so ResetChip hands the same HeaderDefinition to
            ' every chip it builds.
            If _header Is Nothing Then _header = New HeaderDefinition(&H0, &H0, &HFF)

            Return _header
        End Get
    End Property

    Public Overridable ReadOnly Property SupportedHexRecordTypes() As List(Of String) Implements ITarget.SupportedHexRecordTypes
        Get
            ' Empty by default, so no hex record types are listed for this target.
            If _supportedhexrecordtypes Is Nothing Then
                _supportedhexrecordtypes = New List(Of String)
            End If

            Return _supportedhexrecordtypes

        End Get
    End Property

    Public Overridable ReadOnly Property HexRecordResponses() As IntelHexRecords.HexRecordStatusCollection Implements ITarget.HexRecordResponses
        Get
            Return Nothing
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Both defaults must be set before ResetChip, which reads them. ResetChip and the properties
    ''' it reads are Overridable, so a subclass override runs here before that subclass's own
    ''' constructor body.
    ''' </summary>
    Public Sub New()
        'Set default values.
        _blankLocationValue = 255
        _blankCheckValue = ""

        'Initialize the chip.
        ResetChip()
    End Sub

    ''' <summary>
    ''' Order matters: the chip is built first, and only then can Header, Mappings and the blank
    ''' total be taken. Once the chip exists, the totals read the new chip's banks.
    ''' </summary>
    Public Overridable Sub ResetChip() Implements ITarget.ResetChip
        'Initialize the chip.
        _chip = New ChipMemory(Banks, BlankLocationValue)

        'Set target-related properties.
        _chip.Header = Header
        _chip.MemoryMappings = Mappings

        'Set the BlankCheckValue, if needed.
        If BlankCheckValue = "" Then
            If CheckType = CheckTypes.Checksum Then
                ' X4 pads to at least four hex digits; a total of 6699 gives "1A2B", and totals
                ' above &HFFFF give more digits.
                _blankCheckValue = GetChecksumTotal.ToString("X4")
            Else
                _blankCheckValue = GetCrcTotal.ToString("X4")
            End If
        End If
    End Sub

#Region " Methods to Check Status "

    ''' <summary>
    ''' Can this memory location be mapped?
    ''' </summary>
    ''' <param name="address">The memory location.</param>
    ''' <returns>True if the given address can be mapped.</returns>
    Public Function CanMap(ByVal address As Integer) As Boolean Implements ITarget.CanMap
        ' Both checks defer to Chip, which the constructor has already built.
        Return Chip.CanMap(address)
    End Function

    ''' <summary>
    ''' Can this memory location be written to?
    ''' </summary>
    ''' <param name="address">The memory location.</param>
    ''' <returns>True if the given address can be written to.</returns>
    Public Function CanWrite(ByVal address As Integer) As Boolean Implements ITarget.CanWrite
        Return Chip.CanWrite(address)
    End Function

#End Region

#Region " Methods to Return Commands "

    ''' <summary>
    ''' Every command getter returns Nothing here, so callers must test for Nothing or use a
    ''' subclass that overrides it.
    ''' </summary>
    Public Overridable Function GetConnectCommand() As CALVEREX.FirmwareProgrammer.Command Implements ITarget.GetConnectCommand
        Return Nothing
    End Function

    Public Overridable Function GetEraseCommand() As CALVEREX.FirmwareProgrammer.Command Implements ITarget.GetEraseCommand
        Return Nothing
    End Function

    Public Overridable Function GetCheckCRCCommand() As CALVEREX.FirmwareProgrammer.Command Implements ITarget.GetCheckCRCCommand
        Return Nothing
    End Function

    Public Overridable Function GetProgramCommand() As CALVEREX.FirmwareProgrammer.Command Implements ITarget.GetProgramCommand
        Return Nothing
    End Function

    Public Overridable Function GetVerifyCommand() As CALVEREX.FirmwareProgrammer.Command Implements ITarget.GetVerifyCommand
        Return Nothing
    End Function

    Public Overridable Function GetDumpCommand(ByVal start As Integer, ByVal [end] As Integer) As CALVEREX.FirmwareProgrammer.Command Implements ITarget.GetDumpCommand
        Return Nothing
    End Function

#End Region

#Region " Response Evaluation "

    ''' <summary>
    ''' Every evaluation returns False, so no reply is ever accepted by this class.
    ''' </summary>
    Public Overridable Function IsConnectSuccessful(ByVal response As String) As Boolean Implements ITarget.IsConnectSuccessful
        Return False
    End Function

    Public Overridable Function IsErasedCRC(ByVal response As String) As Boolean Implements ITarget.IsErasedCRC
        Return False
    End Function

    Public Overridable Function IsCheckCRCSuccessful(ByVal response As String) As Boolean Implements ITarget.IsCheckCRCSuccessful
        Return False
    End Function

    Public Overridable Function IsCRCMatch(ByVal response As String, ByVal expectedCRC As String, ByVal expectedChksum As String) As Boolean Implements ITarget.IsCRCMatch
        Return False
    End Function

    ''' <summary>
    ''' Not Overridable; it always returns Nothing.
    ''' </summary>
    Public Function GetHexRecordResponse(ByVal recordType As String, ByVal response As String) As CALVEREX.FirmwareProgrammer.IntelHexRecords.HexRecordResponseCode Implements ITarget.GetHexRecordResponse
        Return Nothing
    End Function

#End Region

#Region " Bootloader-Specific Properties and Methods "

    ''' <summary>
    ''' Deprecated: Gets the command to start the main firmware.
    ''' </summary>
    Public Overridable Function GetStartCommand() As CALVEREX.FirmwareProgrammer.Command Implements ITarget.GetStartCommand
        Return Nothing
    End Function

    ''' <summary>
    ''' Does nothing, so BootloaderVersion stays Nothing.
    ''' </summary>
    Public Sub SetBootloaderVersion(ByVal connectionResponse As String) Implements ITarget.SetBootloaderVersion
    End Sub

    ''' <summary>
    ''' Returns a VersionRangeSet of versions that are compatible with the bootloader.
    ''' </summary>
    ''' <remarks>Always returns Nothing.</remarks>
    Public Function GetCompatibleBootloaderVersions() As VersionRangeSet Implements ITarget.GetCompatibleBootloaderVersions
        Return Nothing
    End Function

    ''' <summary>
    ''' Always False, whatever the version.
    ''' </summary>
    Public Function IsCompatibleWithBootloader(ByVal version As Version) As Boolean Implements ITarget.IsCompatibleWithBootloader
        Return False
    End Function

#End Region

#Region " GetMemoryMap, GetChecksumTotal and GetCrcTotal "

    ''' <summary>
    ''' Gets a string map of the memory structure.
    ''' </summary>
    Public Function GetMemoryMap() As String Implements ITarget.GetMemoryMap
        ' Delegates to Chip, so the map reflects the chip's current banks.
        Return Chip.GetMemoryMap
    End Function

    Public Overridable Function GetChecksumTotal() As Long Implements ITarget.GetChecksumTotal
        ' Both totals come from shared TargetBase helpers applied to the current Banks, which
        ' after construction are the chip's banks.
        Return TargetBase.GetChecksumTotal(Banks)
    End Function

    Public Overridable Function GetCrcTotal() As Long Implements ITarget.GetCrcTotal
        Return TargetBase.GetCRCTotal(Banks)
    End Function

#End Region

End Class
