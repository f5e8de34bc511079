''' <summary>
''' Chip kinds a target reports through ITarget.TargetChip, including a Header entry.
''' </summary>
Public Enum TargetChips
	Header
	DS89C450
	C8051F130
	C8051F130Bootloader
	W78E58
	W78E54
	W77E516
	PIC
	PIC16F716
	PIC16F883
End Enum
