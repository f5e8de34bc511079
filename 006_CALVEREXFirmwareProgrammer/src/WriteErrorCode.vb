' Reasons a memory write can fail, each with a Description text for display; Unknown is 0.
Imports System.ComponentModel

Public Enum WriteErrorCode
	<Description("Unknown")>Unknown
	<Description("Bank out of range")> BankOutOfRange
	<Description("Address out of range")> AddressOutOfRange
	<Description("Not blank (attempt to write a location that was already written)")> NonBlank
	<Description("Not writeable")> NonWriteablePermission
End Enum
