''' <summary>
''' Bit flags for region permissions and operations; matching members share the values 1, 2, 4 and
''' 8.
''' </summary>
<Flags()> Public Enum MemoryRegionPermissions
	Readable = 1
	Writable = 2
	Erasable = 4
	Checkable = 8
End Enum

<Flags()> Public Enum MemoryRegionOperations
	Read = 1
	Write = 2
	[Erase] = 4
	Check = 8
End Enum
