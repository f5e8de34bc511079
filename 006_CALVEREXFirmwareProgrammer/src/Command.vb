' Holds a command string with regex patterns for checking and showing its response, plus a delay
' that defaults to 5000. IsSuccessful tests a response against SuccessPattern, which neither
' constructor sets, so it must be assigned before that call. GetSuccessDisplay returns the first
' DisplayPattern match, or an empty string when nothing matches.
Imports System.Text.RegularExpressions

Public Class Command
	Private Const defaultDelay As Integer = 5000 ' five seconds
	Public CommandString As String
	Public ResponsePattern As String
	Public ReturnPattern As String
	Public SuccessPattern As String
	Public DisplayPattern As String
	Public Response As String
	Public Delay As Integer = defaultDelay

	Public Sub New(CommandString As String _
					, ResponsePattern As String _
					, ReturnPattern As String _
					, Optional Delay As Integer = defaultDelay)
		Me.CommandString = CommandString
		Me.ResponsePattern = ResponsePattern
		Me.ReturnPattern = ReturnPattern
		Me.Delay = Delay
	End Sub

	Public Sub New(CommandString As String _
					, ResponsePattern As String _
					, ReturnPattern As String _
					, DisplayPattern As String _
					, Optional Delay As Integer = defaultDelay)
		Me.CommandString = CommandString
		Me.ResponsePattern = ResponsePattern
		Me.ReturnPattern = ReturnPattern
		Me.DisplayPattern = DisplayPattern
		Me.Delay = Delay
	End Sub

	Public Function IsSuccessful(response As String) As Boolean
		If Regex.IsMatch(response, SuccessPattern) _
		Then Return True _
		Else Return False
	End Function

	Public Function GetSuccessDisplay(response As String) As String
		Return Regex.Match(response, DisplayPattern).Value
	End Function

End Class
