' Describes a programmable target: its identity, application and bootloader versions, check type
' and blank values, its memory as a ChipMemory with banks, mappings and a header, and the Intel
' hex record types it accepts. Each protocol step is obtained as a Command from one of the
' Get...Command methods. The text reply is handed back to a matching Is... method or to
' GetHexRecordResponse to be judged. Only Chip and Banks are settable; every other property is
' read-only.
Imports CALVEREX.FirmwareProgrammer.IntelHexRecords

Public Interface ITarget
	ReadOnly Property BitArchitecture As BitArchitecture
	ReadOnly Property Version As Version
	ReadOnly Property BootloaderVersion As Version
	ReadOnly Property IsBootloader As Boolean
	ReadOnly Property TargetChip As TargetChips
	ReadOnly Property Name As String
	ReadOnly Property Identifier As String
	ReadOnly Property CheckType As CheckTypes
	ReadOnly Property BlankLocationValue As Integer
	ReadOnly Property BlankCheckValue As String

	Property Chip As ChipMemory
	Property Banks As MemoryBank()

	ReadOnly Property Mappings As MappingCollection
	ReadOnly Property Header As HeaderDefinition
	Sub ResetChip()

	ReadOnly Property SupportedHexRecordTypes As List(Of String)
	ReadOnly Property HexRecordResponses As HexRecordStatusCollection

	Function GetConnectCommand() As Command
	Function GetEraseCommand() As Command
	Function GetCheckCRCCommand() As Command
	Function GetProgramCommand() As Command
	Function GetVerifyCommand() As Command
	''' <summary>
	''' Takes the start and end addresses of the span to dump.
	''' </summary>
	Function GetDumpCommand(start As Integer, [end] As Integer) As Command
	Function GetStartCommand() As Command

	Function GetHexRecordResponse(recordType As String, response As String) As HexRecordResponseCode

	Sub SetBootloaderVersion(connectionResponse As String)

	Function GetCompatibleBootloaderVersions() As VersionRangeSet
	Function IsCompatibleWithBootloader(version As Version) As Boolean

	Function IsConnectSuccessful(response As String) As Boolean
	Function IsErasedCRC(response As String) As Boolean
	Function IsCheckCRCSuccessful(response As String) As Boolean
	Function IsCRCMatch(response As String, expectedCRC As String, expectedChksum As String) As Boolean

	Function GetMemoryMap() As String

	Function GetCrcTotal() As Long
	Function GetChecksumTotal() As Long

	''' <summary>
	''' CanMap and CanWrite answer per address, so a caller tests each location on its own.
	''' </summary>
	Function CanMap(address As Integer) As Boolean
	Function CanWrite(address As Integer) As Boolean
End Interface
