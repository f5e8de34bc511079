' Identifies which of a custom message box's three buttons is the result.
Namespace CustomMessageBox
	Enum DialogBoxResult
		Button1
		Button2
		Button3
	End Enum
End Namespace
