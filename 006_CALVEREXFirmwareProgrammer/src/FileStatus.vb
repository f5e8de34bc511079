''' <summary>
''' Load state of a file: none yet, loading, loaded or failed.
''' </summary>
Public Enum FileStatus
	None
	Loading
	Loaded
	[Error]
End Enum
