' Number-to-text helpers for display. They group digits with spaces, estimate a rough decimal
' magnitude, format a value to about three significant digits (FileSize uses this for its unit
' strings) and add English ordinal suffixes.
Namespace Formatting
Public Class Numbers
    Public Shared Function WithSpaces(ByVal value As Double) As String
        ' Negative input throws. Values under 10000 are returned unchanged, so 9999 stays
        ' ungrouped.
        If value < 0 Then
            Throw New NotImplementedException("Numbers less than 0 are not implemented yet")
        ElseIf value < 1000 * 10 Then
            Return value.ToString
        End If

        Dim retval As New System.Text.StringBuilder()

        Dim text As String = value.ToString
        Dim fraction As String = ""
        ' The fraction, including the culture's decimal separator, is split off here and appended
        ' unchanged at the end.
        Dim point As Integer = text.IndexOf(Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
        If point >= 0 Then
            fraction = text.Substring(point)
            text = text.Substring(0, point)
        End If

        ' cast off the leading set of digits as it will be partial
        Dim [partial] As Integer = text.Length Mod 3
        If [partial] <> 0 Then
            Dim leading As String = text.Substring(0, [partial])
            retval.Append(leading)
            retval.Append(" ")
            text = text.Substring([partial], text.Length - [partial])
        End If

        For index As Integer = 0 To text.Length - 1 Step 3
            If index > 0 Then retval.Append(" ")
            retval.Append(text.Substring(index, 3))
        Next
        Return retval.Append(fraction).ToString
    End Function

    Public Shared Function GetMagnitude(ByVal value As Double) As Integer
        ' CInt rounds to the nearest integer, so 50 (log 1.70) gives 2, not 1.
        Return CInt(Math.Log10(value))
    End Function

    ''' <summary>
    ''' Picks the number of decimals from the size of the value: 123.456 gives "123", 12.345 gives
    ''' "12.3" and 1 gives "1.00". The current culture's decimal separator is used, and a formatting
    ''' exception returns "0".
    ''' </summary>
    Public Shared Function ThreeNonZeroDigits(ByVal value As Double) As String
        Try
            If value >= 100 Then
                Return String.Format("{0:#}", value)
            ElseIf value >= 10 Then
                Return String.Format("{0:0.0}", value)
            Else
                Return String.Format("{0:0.00}", value)
            End If
        Catch ex As Exception

        End Try
        Return "0"
    End Function

    ''' <summary>
    ''' Writes each sample input and its ThreeNonZeroDigits output to the debug log for manual
    ''' checking.
    ''' </summary>
    Public Shared Sub Test()
        Dim input As Double
        input = 0.001
        Logging.Log.Debug("in: {0}, out: {1}", input, ThreeNonZeroDigits(input))

        input = 0.01
        Logging.Log.Debug("in: {0}, out: {1}", input, ThreeNonZeroDigits(input))

        input = 0.1
        Logging.Log.Debug("in: {0}, out: {1}", input, ThreeNonZeroDigits(input))

        input = 1
        Logging.Log.Debug("in: {0}, out: {1}", input, ThreeNonZeroDigits(input))

        input = 12
        Logging.Log.Debug("in: {0}, out: {1}", input, ThreeNonZeroDigits(input))

        input = 123
        Logging.Log.Debug("in: {0}, out: {1}", input, ThreeNonZeroDigits(input))

        input = 1234
        Logging.Log.Debug("in: {0}, out: {1}", input, ThreeNonZeroDigits(input))

        input = 123.4
        Logging.Log.Debug("in: {0}, out: {1}", input, ThreeNonZeroDigits(input))

        input = 123.456
        Logging.Log.Debug("in: {0}, out: {1}", input, ThreeNonZeroDigits(input))

        input = 12.345
        Logging.Log.Debug("in: {0}, out: {1}", input, ThreeNonZeroDigits(input))
    End Sub

    Public Shared Function Th(ByVal value As Double) As String
        ' Only 1, 2 and 3 get special suffixes; every other value gets "th" appended to its
        ' default string form.
        Select Case value
            Case 1
                Return "1st"
            Case 2
                Return "2nd"
            Case 3
                Return "3rd"
            Case Else
                Return value.ToString + "th"
        End Select
    End Function
End Class
End Namespace
