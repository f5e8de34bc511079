''' <summary>
''' A range of values of T that tests membership and renders itself from a caller's format string.
''' </summary>
Public Interface IRange(Of T)
	Function Contains(value As T) As Boolean
	Function GetRangeString(formatString As String) As String
End Interface
