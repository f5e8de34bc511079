' Color enumeration with one member, Black, which takes the default value 0.
Namespace EnumUtility
	Public Enum ColorEnum
		Black
	End Enum
End Namespace
