' Integrity check a target uses, labelled checksum or CRC for display.
Imports System.ComponentModel

Public Enum CheckTypes
	<Description("checksum")>Checksum
	<Description("CRC")>CRC16
End Enum
