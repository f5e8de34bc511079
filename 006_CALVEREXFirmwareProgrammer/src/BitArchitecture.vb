''' <summary>
''' Word width a target reports through ITarget.BitArchitecture: 8 or 14 bits.
''' </summary>
Public Enum BitArchitecture
	Bits8
	Bits14
End Enum
