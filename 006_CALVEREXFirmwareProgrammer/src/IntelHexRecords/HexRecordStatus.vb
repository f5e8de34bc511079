' Severity of the outcome for one Intel hex record, from Ok to Error.
Namespace IntelHexRecords
	Public Enum HexRecordStatus
		Ok
		Warning
		Skipped
		[Error]
	End Enum
End Namespace
