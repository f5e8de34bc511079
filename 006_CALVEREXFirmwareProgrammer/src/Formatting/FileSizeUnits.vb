' Units for formatting sizes, bytes through yottabytes, with default values 0 to 8.
Namespace Formatting
	Public Enum FileSizeUnits
		InBytes
		InKBytes
		InMBytes
		InGBytes
		InTBytes
		InPBytes
		InEBytes
		InZBytes
		InYBytes
	End Enum
End Namespace
