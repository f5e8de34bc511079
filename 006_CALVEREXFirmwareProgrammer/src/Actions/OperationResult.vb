' Outcomes of an action: Pending 0, Success 1, Abort 3, Retry 4, Ignore 5.
Namespace Actions
	Public Enum OperationResult
		Pending
		Success
		Ignore = 5
		Retry = 4
		Abort = 3
	End Enum
End Namespace
