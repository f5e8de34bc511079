' Hex record response codes held in a string-keyed dictionary, filled by either Add overload.
Namespace IntelHexRecords
	Public Interface IHexRecordResponseCollection
		Sub Clear()
		Sub Add(response As HexRecordResponseCode)
		Sub Add(response As String, status As HexRecordStatus, message As String)

		Property Responses As Dictionary(Of String, HexRecordResponseCode)
	End Interface
End Namespace
